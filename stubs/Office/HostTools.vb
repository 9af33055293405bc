' Shared helpers of the Office host stand-ins in this folder (they stand in for nothing themselves):
' submitting a text job with lp, rendering text to PDF with cupsfilter, and reading text files.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Microsoft.Office.Interop
    Friend Module HostTools
        ''' <summary>True when an optional argument was passed (not omitted, not Missing).</summary>
        Friend Function IsGiven(value As Object) As Boolean
            Return value IsNot Nothing AndAlso Not TypeOf value Is System.Reflection.Missing
        End Function

        ''' <summary>The file name of a path written with either kind of slash.</summary>
        Friend Function FileNameOf(path As String) As String
            Return path.Substring(Math.Max(path.LastIndexOf("/"c), path.LastIndexOf("\"c)) + 1)
        End Function

        ''' <summary>
        ''' Submits text to a printer with lp (the default printer when printer is empty). Options are
        ''' lp arguments such as "-n", "2". Raises a COMException when lp refuses the job.
        ''' </summary>
        Friend Sub PrintText(text As String, printer As String, title As String, options As List(Of String))
            Dim tempFile As String = Path.GetTempFileName()
            Try
                File.WriteAllText(tempFile, text, New UTF8Encoding(False))
                Dim args As New List(Of String)
                If Not String.IsNullOrEmpty(printer) Then args.AddRange({"-d", printer})
                args.AddRange({"-t", title, "-o", "document-format=text/plain"})
                args.AddRange(options)
                args.Add(tempFile)
                Dim errorText As String = Nothing
                If RunTool("lp", args, Nothing, errorText) <> 0 Then
                    Throw New COMException("The document could not be printed: " & errorText.Trim())
                End If
            Finally
                File.Delete(tempFile)
            End Try
        End Sub

        ''' <summary>
        ''' Writes a PDF of the text at pdfPath: cupsfilter renders it, and pdftocairo rewrites the
        ''' result so that its fonts carry their Unicode text (cupsfilter's own fonts do not).
        ''' </summary>
        Friend Sub TextToPdf(text As String, pdfPath As String)
            Dim textFile As String = Path.GetTempFileName()
            Dim rawPdf As String = textFile & ".raw.pdf"
            Dim finalPdf As String = textFile & ".pdf"
            Try
                File.WriteAllText(textFile, text, New UTF8Encoding(False))
                Dim errorText As String = Nothing
                Using output As FileStream = File.Create(rawPdf)
                    If RunTool("cupsfilter", {"-i", "text/plain", "-m", "application/pdf", textFile}, output, errorText) <> 0 Then
                        Throw New COMException("The PDF could not be written: " & errorText.Trim())
                    End If
                End Using
                If RunTool("pdftocairo", {"-pdf", rawPdf, finalPdf}, Nothing, errorText) <> 0 Then
                    Throw New COMException("The PDF could not be written: " & errorText.Trim())
                End If
                File.Copy(finalPdf, pdfPath, True)
            Finally
                For Each f As String In {textFile, rawPdf, finalPdf}
                    If File.Exists(f) Then File.Delete(f)
                Next
            End Try
        End Sub

        ''' <summary>The name of the system's default printer, "" when there is none.</summary>
        Friend Function DefaultPrinter() As String
            Dim output As New MemoryStream
            Dim errorText As String = Nothing
            RunTool("lpstat", {"-d"}, output, errorText)
            Dim answer As String = Encoding.UTF8.GetString(output.ToArray())
            Dim colon As Integer = answer.LastIndexOf(":"c)
            If answer.StartsWith("system default destination") AndAlso colon > 0 Then
                Return answer.Substring(colon + 1).Trim()
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Decodes a text file's bytes: a byte order mark decides, else UTF-8 when the bytes are
        ''' valid UTF-8, else Windows-1252.
        ''' </summary>
        Friend Function DecodeText(bytes As Byte()) As String
            If bytes.Length >= 2 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HFE Then Return Encoding.Unicode.GetString(bytes, 2, bytes.Length - 2)
            If bytes.Length >= 2 AndAlso bytes(0) = &HFE AndAlso bytes(1) = &HFF Then Return Encoding.BigEndianUnicode.GetString(bytes, 2, bytes.Length - 2)
            If bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then Return Encoding.UTF8.GetString(bytes, 3, bytes.Length - 3)
            Try
                Return New UTF8Encoding(False, True).GetString(bytes)
            Catch ex As DecoderFallbackException
                Return Encoding.GetEncoding(1252).GetString(bytes)
            End Try
        End Function

        ''' <summary>
        ''' Runs a program, copies its standard output into output (when given), and returns its exit
        ''' code; errorText receives what it wrote to standard error.
        ''' </summary>
        Private Function RunTool(program As String, args As IEnumerable(Of String), output As Stream, ByRef errorText As String) As Integer
            Dim info As New ProcessStartInfo(program, String.Join(" ", args.Select(AddressOf Quote)))
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            info.RedirectStandardError = True
            Using p As Process = Process.Start(info)
                Dim errorTask = p.StandardError.ReadToEndAsync()
                If output IsNot Nothing Then
                    p.StandardOutput.BaseStream.CopyTo(output)
                Else
                    p.StandardOutput.ReadToEnd()
                End If
                p.WaitForExit()
                errorText = errorTask.Result
                Return p.ExitCode
            End Using
        End Function

        ' Mono splits the argument string the way a POSIX shell splits a double-quoted word.
        Private Function Quote(arg As String) As String
            Dim escaped As New StringBuilder
            For Each c As Char In arg
                If c = "\"c OrElse c = """"c OrElse c = "$"c OrElse c = "`"c Then escaped.Append("\"c)
                escaped.Append(c)
            Next
            Return """" & escaped.ToString() & """"
        End Function
    End Module
End Namespace
