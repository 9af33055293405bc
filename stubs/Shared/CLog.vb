' Stand-in for ElnetoShared.CLog, the maker's shared log writer.
Imports System.IO

Namespace ElnetoShared
    Public Class CLog
        ' Printing runs on worker threads: one writer at a time.
        Private Shared ReadOnly WriteLock As New Object

        ' Appends "yyyy-MM-dd HH:mm:ss [section] functionName: msg" to Log.txt in the app's data
        ' folder. The host's log options are not here, so every line is written the same way.
        Public Sub SaveMessage(section As String, functionName As String, msg As String, Optional flag As Boolean = True)
            Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & section & "] " & functionName & ": " & msg & Environment.NewLine
            SyncLock WriteLock
                File.AppendAllText(YSUtil_GetAppDataFolder(False) & "Log.txt", line)
            End SyncLock
        End Sub
    End Class
End Namespace
