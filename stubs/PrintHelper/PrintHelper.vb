' Stand-in for the maker's print helper programs PrintHelperGnostice.exe and PrintHelperAtalasoft.exe
' (one program built under both names). It takes the path of a PrinterRequest XML file, reads the
' request and the settings the module saved under the same app title and section, and prints
' FileToPrint with lp. On failure it saves the setting PrintError = "Error" and exits non-zero.
Imports System.IO
Imports System.Xml
Imports ElnetoShared

Module PrintHelper
    Function Main(args() As String) As Integer
        Dim requestPath As String = String.Join(" ", args).Trim().Trim(""""c).Trim()
        Dim request As New XmlDocument
        request.Load(requestPath)

        Dim section As String = ReadNode(request, "Section")
        Dim printStyle As String = ReadNode(request, "PrintStyle")
        Dim fileToPrint As String = ReadNode(request, "FileToPrint")
        If fileToPrint.StartsWith("CDATA[") AndAlso fileToPrint.EndsWith("]") Then
            fileToPrint = fileToPrint.Substring(6, fileToPrint.Length - 7)
        End If
        If Path.DirectorySeparatorChar = "/"c Then fileToPrint = fileToPrint.Replace("\"c, "/"c)

        ' Images take the printer from the request and their own page range settings.
        Dim printerName As String
        Dim pageFrom As Integer
        Dim pageTo As Integer
        If printStyle = "ProImagePrint" Then
            printerName = ReadNode(request, "PrinterName")
            pageFrom = CInt(Val(GetSetting(YSUtil_GetAppTitle(), section, "ImagePageFrom", "0")))
            pageTo = CInt(Val(GetSetting(YSUtil_GetAppTitle(), section, "ImagePageTo", "0")))
        Else
            printerName = GetSetting(YSUtil_GetAppTitle(), section, "SettingsPrinterName", "")
            pageFrom = CInt(Val(GetSetting(YSUtil_GetAppTitle(), section, "PDFPageFrom", "0")))
            pageTo = CInt(Val(GetSetting(YSUtil_GetAppTitle(), section, "PDFPageTo", "0")))
        End If

        Dim log As New CLog
        Try
            ' Fails here when the file is missing or cannot be read.
            Using stream As FileStream = File.OpenRead(fileToPrint)
            End Using

            Dim lpArgs As String = ""
            If printerName <> "" Then lpArgs &= "-d " & Quote(printerName) & " "
            If pageFrom > 0 OrElse pageTo > 0 Then
                lpArgs &= "-P " & Math.Max(pageFrom, 1) & "-" & If(pageTo > 0, CStr(pageTo), "") & " "
            End If
            lpArgs &= Quote(fileToPrint)

            Dim startInfo As New ProcessStartInfo("lp", lpArgs)
            startInfo.UseShellExecute = False
            startInfo.RedirectStandardOutput = True
            startInfo.RedirectStandardError = True
            Using lp As Process = Process.Start(startInfo)
                Dim output As String = lp.StandardOutput.ReadToEnd() & lp.StandardError.ReadToEnd()
                lp.WaitForExit()
                If lp.ExitCode <> 0 Then Throw New IOException("lp " & lpArgs & " failed: " & output.Trim())
                log.SaveMessage(section, "PrintHelper", "lp " & lpArgs & ": " & output.Trim())
            End Using
            Return 0
        Catch ex As Exception
            log.SaveMessage(section, "PrintHelper", "Error printing " & fileToPrint & ". Reason: " & ex.Message)
            SaveSetting(YSUtil_GetAppTitle(), section, "PrintError", "Error")
            Return 1
        End Try
    End Function

    ' The text of the request's element of that name; "" when it has none.
    Private Function ReadNode(request As XmlDocument, name As String) As String
        Dim node As XmlNode = request.DocumentElement.SelectSingleNode(name)
        If node Is Nothing Then Return ""
        Return node.InnerText
    End Function

    ' One argument for lp, quoted as Mono splits a command line.
    Private Function Quote(text As String) As String
        Return """" & text.Replace("\", "\\").Replace("""", "\""") & """"
    End Function
End Module
