' Stand-in for ElnetoShared.CRegistry, the maker's registry reader and writer, over
' Microsoft.Win32.Registry (Mono keeps it under $HOME/.mono/registry).
Imports Microsoft.Win32

Namespace ElnetoShared
    Public Class CRegistry
        Private Const ErrorFileNotFound As Integer = 2
        Private m_key As RegistryKey

        ' Opens an existing key: 0 on success, non-zero when it is missing.
        Public Function OpenKey(keyPath As String, hive As RegistryHive, check As RegistryKeyPermissionCheck) As Integer
            CloseKey()
            m_key = RegistryKey.OpenBaseKey(hive, RegistryView.Default).OpenSubKey(keyPath, check)
            If m_key Is Nothing Then Return ErrorFileNotFound
            Return 0
        End Function

        Public Function GetLong(name As String, defaultValue As Integer) As Integer
            If m_key Is Nothing Then Return defaultValue
            Return CInt(m_key.GetValue(name, defaultValue))
        End Function

        ' 0 on success.
        Public Function PutLong(name As String, value As Integer) As Integer
            If m_key Is Nothing Then Return ErrorFileNotFound
            m_key.SetValue(name, value, RegistryValueKind.DWord)
            Return 0
        End Function

        Public Sub CloseKey()
            If m_key IsNot Nothing Then m_key.Close()
            m_key = Nothing
        End Sub
    End Class
End Namespace
