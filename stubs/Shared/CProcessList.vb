' Stand-in for ElnetoShared.CProcessList, the maker's running-process lookup. Under Mono a .NET
' program runs as "mono <path>.exe", so the command line of each process is read from /proc.
Imports System.IO

Namespace ElnetoShared
    Public Class CProcessList
        ' True while a process runs whose program (or the .exe Mono runs) is named programName,
        ' compared without extension and case-insensitive.
        Public Function IsProcessRunning(programName As String) As Boolean
            For Each procFolder As String In Directory.GetDirectories("/proc")
                If Not IsNumeric(Path.GetFileName(procFolder)) Then Continue For
                Dim args() As String
                Try
                    args = File.ReadAllText(Path.Combine(procFolder, "cmdline")).Split(ChrW(0))
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    Continue For ' the process ended meanwhile
                End Try
                For i As Integer = 0 To args.Length - 1
                    Dim arg As String = args(i).Trim().Replace("\"c, "/"c)
                    If i > 0 AndAlso Not arg.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then Continue For
                    If String.Equals(Path.GetFileNameWithoutExtension(arg), programName, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            Next
            Return False
        End Function
    End Class
End Namespace
