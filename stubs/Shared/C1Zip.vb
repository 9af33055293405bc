' Stand-in for C1.C1Zip (ComponentOne's zip library), over System.IO.Compression.
Imports System.IO
Imports System.IO.Compression

Namespace C1.C1Zip
    Public Class C1ZipFile
        Private m_archive As ZipArchive
        Private m_entries As C1ZipEntryCollection

        ' True when the file opens as a zip archive.
        Public Shared Function IsZipFile(fileName As String) As Boolean
            Try
                Using archive As ZipArchive = ZipFile.OpenRead(fileName)
                End Using
                Return True
            Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is IOException
                Return False
            End Try
        End Function

        ' Opens an existing zip file.
        Public Sub New(fileName As String)
            m_archive = ZipFile.OpenRead(fileName)
            m_entries = New C1ZipEntryCollection(m_archive, ReadEntryFlags(fileName))
        End Sub

        Public ReadOnly Property Entries As C1ZipEntryCollection
            Get
                Return m_entries
            End Get
        End Property

        Public Sub Close()
            If m_archive IsNot Nothing Then m_archive.Dispose()
            m_archive = Nothing
        End Sub

        ' The general-purpose bit flags of each entry, in the central directory's order (the order
        ' ZipArchive lists them in), read from the file's central directory.
        Private Shared Function ReadEntryFlags(fileName As String) As List(Of Integer)
            Dim data() As Byte = File.ReadAllBytes(fileName)
            Dim flags As New List(Of Integer)
            ' The end-of-central-directory record (signature PK 5 6) is within the last 64 KB + 22 bytes.
            Dim eocd As Integer = -1
            For pos As Integer = data.Length - 22 To Math.Max(0, data.Length - 22 - 65535) Step -1
                If BitConverter.ToUInt32(data, pos) = &H6054B50UI Then
                    eocd = pos
                    Exit For
                End If
            Next
            If eocd < 0 Then Return flags
            Dim count As Integer = BitConverter.ToUInt16(data, eocd + 10)
            Dim pos2 As Long = BitConverter.ToUInt32(data, eocd + 16)
            For i As Integer = 1 To count
                If pos2 + 46 > data.Length OrElse BitConverter.ToUInt32(data, CInt(pos2)) <> &H2014B50UI Then Exit For
                flags.Add(BitConverter.ToUInt16(data, CInt(pos2) + 8))
                pos2 += 46 + BitConverter.ToUInt16(data, CInt(pos2) + 28) + BitConverter.ToUInt16(data, CInt(pos2) + 30) + BitConverter.ToUInt16(data, CInt(pos2) + 32)
            Next
            Return flags
        End Function
    End Class

    Public Class C1ZipEntryCollection
        Private ReadOnly m_items As New List(Of C1ZipEntry)

        Friend Sub New(archive As ZipArchive, flags As List(Of Integer))
            For i As Integer = 0 To archive.Entries.Count - 1
                m_items.Add(New C1ZipEntry(archive.Entries(i), If(i < flags.Count, flags(i), 0)))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        ' 0-based.
        Default Public ReadOnly Property Item(index As Integer) As C1ZipEntry
            Get
                Return m_items(index)
            End Get
        End Property
    End Class

    Public Class C1ZipEntry
        Private ReadOnly m_entry As ZipArchiveEntry
        Private ReadOnly m_flags As Integer

        Friend Sub New(entry As ZipArchiveEntry, flags As Integer)
            m_entry = entry
            m_flags = flags
        End Sub

        ' The entry's path inside the archive.
        Public ReadOnly Property FileName As String
            Get
                Return m_entry.FullName
            End Get
        End Property

        ' The entry's file attributes (the low word of its external attributes; 0 when none are stored).
        Public ReadOnly Property Attributes As Integer
            Get
                Return m_entry.ExternalAttributes And &HFFFF
            End Get
        End Property

        ' Bit 0 of the entry's general-purpose flags.
        Public ReadOnly Property IsEncrypted As Boolean
            Get
                Return (m_flags And 1) <> 0
            End Get
        End Property

        ' Writes the entry's content to destFileName, replacing a file already there.
        Public Sub Extract(destFileName As String)
            m_entry.ExtractToFile(destFileName, True)
        End Sub
    End Class
End Namespace
