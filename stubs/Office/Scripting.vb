' Stand-in for Scripting (the Microsoft Scripting Runtime, scrrun.dll): FileSystemObject and
' TextStream over System.IO.
Imports System.IO
Imports System.Text

Namespace Scripting
    Public Enum IOMode
        ForReading = 1
        ForWriting = 2
        ForAppending = 8
    End Enum

    Public Enum Tristate
        TristateUseDefault = -2
        TristateTrue = -1
        TristateFalse = 0
    End Enum

    Public Class FileSystemObject
        Public Function FileExists(FileSpec As String) As Boolean
            Return File.Exists(FileSpec)
        End Function

        ''' <summary>
        ''' Opens a text file to read, write (emptied first) or append. Format TristateTrue is
        ''' Unicode (UTF-16), TristateUseDefault the system's encoding, TristateFalse ANSI (Windows-1252).
        ''' A missing file is an error unless Create is True.
        ''' </summary>
        Public Function OpenTextFile(FileName As String, Optional IOMode As IOMode = IOMode.ForReading, Optional Create As Boolean = False,
                                     Optional Format As Tristate = Tristate.TristateFalse) As TextStream
            Dim textEncoding As Encoding
            Select Case Format
                Case Tristate.TristateTrue
                    textEncoding = New UnicodeEncoding(False, True)
                Case Tristate.TristateUseDefault
                    textEncoding = Encoding.Default
                Case Else
                    textEncoding = Encoding.GetEncoding(1252)
            End Select
            If Not File.Exists(FileName) AndAlso Not (Create AndAlso IOMode <> IOMode.ForReading) Then
                Throw New FileNotFoundException("File not found", FileName)
            End If
            Select Case IOMode
                Case IOMode.ForReading
                    Return New TextStream(New StreamReader(FileName, textEncoding, Format = Tristate.TristateTrue))
                Case IOMode.ForAppending
                    Return New TextStream(New StreamWriter(FileName, True, textEncoding))
                Case Else
                    Return New TextStream(New StreamWriter(FileName, False, textEncoding))
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Only ReadAll, Write and Close exist here; the Scripting Runtime's TextStream also has
    ''' ReadLine, WriteLine, AtEndOfStream and more.
    ''' </summary>
    Public Class TextStream
        Private m_reader As StreamReader
        Private m_writer As StreamWriter

        Friend Sub New(reader As StreamReader)
            m_reader = reader
        End Sub

        Friend Sub New(writer As StreamWriter)
            m_writer = writer
        End Sub

        Public Function ReadAll() As String
            If m_reader Is Nothing Then Throw New IOException("Bad file mode: the file is open for writing.")
            Return m_reader.ReadToEnd()
        End Function

        Public Sub Write(Text As String)
            If m_writer Is Nothing Then Throw New IOException("Bad file mode: the file is open for reading.")
            m_writer.Write(Text)
        End Sub

        Public Sub Close()
            If m_reader IsNot Nothing Then m_reader.Dispose()
            If m_writer IsNot Nothing Then m_writer.Dispose()
            m_reader = Nothing
            m_writer = Nothing
        End Sub
    End Class
End Namespace
