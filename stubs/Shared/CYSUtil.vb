' Stand-in for ElnetoShared.CYSUtil, the maker's shared helper functions (YSUtil_*), and for
' OutlookTypeName of the same library.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Namespace ElnetoShared
    Public Module CYSUtil
        ' The module and the print helper programs read their settings under this one title.
        Private Const AppTitle As String = "Elneto"

        ' No dialog here: the report goes to the log and the answer is Ok.
        Public Function YSUtil_MsgBox(msg As String, Optional buttons As Integer = 0, Optional title As String = "") As MsgBoxResult
            Dim myLog As New CLog
            myLog.SaveMessage("MsgBox", title, msg)
            Return MsgBoxResult.Ok
        End Function

        Public Function YSUtil_GetAppTitle() As String
            Return AppTitle
        End Function

        ' The app's data folder, created when missing, ending with a path separator.
        Public Function YSUtil_GetAppDataFolder(ByRef flag As Boolean) As String
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppTitle)
            Directory.CreateDirectory(folder)
            Return folder & Path.DirectorySeparatorChar
        End Function

        ' The app's own folder under the system temp, ending with a path separator.
        Public Function YSUtil_GetTempFolderPath() As String
            Return Path.Combine(Path.GetTempPath(), AppTitle) & Path.DirectorySeparatorChar
        End Function

        ' The same folder as YSUtil_GetTempFolderPath, created when missing.
        Public Function YSUtil_GetUserTempFolder(flag As Boolean) As String
            Dim folder As String = YSUtil_GetTempFolderPath()
            Directory.CreateDirectory(folder)
            Return folder
        End Function

        ' Creates a new empty file "<prefix>XXXX.tmp" in the temp folder and returns its path.
        Public Function YSUtil_GetTempFileName(prefix As String) As String
            Dim folder As String = YSUtil_GetUserTempFolder(False)
            Dim random As New Random()
            Do
                Dim fileName As String = folder & prefix & random.Next(&H10000).ToString("X4") & ".tmp"
                If CreateNewFile(fileName) Then Return fileName
            Loop
        End Function

        ' Creates a new empty file "<prefix><GUID>.tmp" in the temp folder and returns its path.
        Public Function YSUtil_GetTempFileNameGUID(prefix As String) As String
            Dim folder As String = YSUtil_GetUserTempFolder(False)
            Do
                Dim fileName As String = folder & prefix & Guid.NewGuid().ToString("N") & ".tmp"
                If CreateNewFile(fileName) Then Return fileName
            Loop
        End Function

        ' True when the file was made now, False when a file of that name was already there.
        Private Function CreateNewFile(fileName As String) As Boolean
            Try
                Using stream As New FileStream(fileName, FileMode.CreateNew)
                End Using
                Return True
            Catch ex As IOException When File.Exists(fileName)
                Return False
            End Try
        End Function

        ' Deletes everything inside the folder, and the folder itself unless keepFolder is True.
        Public Sub YSUtil_RecursiveDeleteFolder(folderPath As String, keepFolder As Boolean)
            If Not Directory.Exists(folderPath) Then Exit Sub
            For Each fileName As String In Directory.GetFiles(folderPath)
                File.Delete(fileName)
            Next
            For Each subFolder As String In Directory.GetDirectories(folderPath)
                Directory.Delete(subFolder, True)
            Next
            If Not keepFolder Then Directory.Delete(folderPath)
        End Sub

        Public Sub YSUtil_DestroyComObject(obj As Object)
            If obj IsNot Nothing AndAlso Marshal.IsComObject(obj) Then Marshal.ReleaseComObject(obj)
        End Sub

        ' Case-insensitive wildcard match (* and ?); a part without a wildcard matches when the text
        ' contains it. The filter may be a list separated by ";": any part matching is a match.
        ' Returns 1 for a match and 0 otherwise.
        Public Function YSUtil_CompareFilter(ByRef text As String, filter As String) As Integer
            If text Is Nothing OrElse filter Is Nothing Then Return 0
            For Each part As String In filter.Split(";"c)
                part = part.Trim()
                If part = "" Then Continue For
                If part = "*.*" Then Return 1
                If part.Contains("*") OrElse part.Contains("?") Then
                    Dim pattern As String = "^" & Regex.Escape(part).Replace("\*", ".*").Replace("\?", ".") & "$"
                    If Regex.IsMatch(text, pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline) Then Return 1
                ElseIf text.IndexOf(part, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return 1
                End If
            Next
            Return 0
        End Function

        ' The encoding the file's byte order mark names; UTF-8 when it has none.
        Public Function YSUtil_GetFileEncoding(filePath As String) As Encoding
            Dim bom(3) As Byte
            Dim count As Integer
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                count = stream.Read(bom, 0, 4)
            End Using
            If count >= 4 AndAlso bom(0) = &HFF AndAlso bom(1) = &HFE AndAlso bom(2) = 0 AndAlso bom(3) = 0 Then Return Encoding.UTF32
            If count >= 4 AndAlso bom(0) = 0 AndAlso bom(1) = 0 AndAlso bom(2) = &HFE AndAlso bom(3) = &HFF Then Return New UTF32Encoding(True, True)
            If count >= 3 AndAlso bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF Then Return Encoding.UTF8
            If count >= 2 AndAlso bom(0) = &HFF AndAlso bom(1) = &HFE Then Return Encoding.Unicode
            If count >= 2 AndAlso bom(0) = &HFE AndAlso bom(1) = &HFF Then Return Encoding.BigEndianUnicode
            Return Encoding.UTF8
        End Function

        ' Replaces the characters a Windows file name may not hold (and this system's own) with "_".
        Public Function YSUtil_MakeValidFileName(name As String) As String
            Dim invalid As String = "\/:*?""<>|" & New String(Path.GetInvalidFileNameChars())
            Dim result As New StringBuilder(name)
            For i As Integer = 0 To result.Length - 1
                If invalid.IndexOf(result(i)) >= 0 OrElse Char.IsControl(result(i)) Then result(i) = "_"c
            Next
            Return result.ToString()
        End Function

        ' The MD5 hash of the UTF-8 text taken as a Guid.
        Public Function YSUtil_GetMD5FromStringConvertToGUID(text As String) As Guid
            Using md5 As MD5 = MD5.Create()
                Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(text)))
            End Using
        End Function

        ' The host's language files are not here: the dictionary is made when missing and stays empty.
        Public Sub YSUtil_LoadLanguageStrings(ByRef strings As Dictionary(Of String, String), section As String)
            If strings Is Nothing Then strings = New Dictionary(Of String, String)
        End Sub

        ' No volume licence is installed here, so there is no licensed user name.
        Public Function YSUtil_GetUserNameFromVolumeLicenses() As String
            Return ""
        End Function

        ' The Outlook or RDO type name of an item.
        Public Function OutlookTypeName(obj As Object) As String
            Return TypeName(obj)
        End Function
    End Module
End Namespace
