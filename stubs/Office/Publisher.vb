' Stand-in for Microsoft.Office.Interop.Publisher (the Publisher host program): an application that
' opens a publication and prints its file name and page range with lp.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Publisher
    Public Enum PbSaveOptions
        pbPromptToSaveChanges = 1
        pbSaveChanges = 2
        pbDoNotSaveChanges = 3
    End Enum

    Public Enum PbPrintStyle
        pbPrintStyleDefault = 0
    End Enum

    Public Class Application
        Public Function Open(Filename As String, Optional [ReadOnly] As Boolean = False, Optional AddToRecentFiles As Boolean = True,
                             Optional SaveChanges As PbSaveOptions = PbSaveOptions.pbPromptToSaveChanges) As Document
            If Not File.Exists(Filename) Then
                Throw New COMException("Publisher cannot find " & Filename & ".")
            End If
            Return New Document(FileNameOf(Filename))
        End Function
    End Class

    Public Class Document
        Private ReadOnly m_name As String

        Friend Sub New(name As String)
            m_name = name
        End Sub

        ''' <summary>
        ''' Prints on the default printer with lp, with Copies and Collate: the file name, then the
        ''' pages From..To ("Pages: all" when neither is above 0; a missing end prints as "last").
        ''' </summary>
        Public Sub PrintOutEx(Optional From As Integer = -1, Optional [To] As Integer = -1, Optional PrintToFile As String = "",
                              Optional Copies As Integer = 1, Optional Collate As Boolean = True,
                              Optional PrintStyle As PbPrintStyle = PbPrintStyle.pbPrintStyleDefault)
            Dim pages As String
            If From <= 0 AndAlso [To] <= 0 Then
                pages = "all"
            Else
                pages = CStr(Math.Max(From, 1)) & "-" & If([To] > 0, CStr([To]), "last")
            End If
            Dim options As New List(Of String) From {"-n", CStr(Copies), "-o", "collate=" & If(Collate, "true", "false")}
            PrintText(m_name & vbLf & "Pages: " & pages & vbLf, "", m_name, options)
        End Sub
    End Class
End Namespace
