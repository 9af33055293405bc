' Stand-in for Microsoft.Office.Interop.Excel (the Excel host program): an application that opens
' workbooks as their sheet names (CSV: its text) and prints them with lp, a sheet to a page.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Namespace Microsoft.Office.Interop.Excel
    Public Class Application
        Private ReadOnly m_workbooks As New Workbooks()

        Public Property DisplayAlerts As Boolean = True
        Public Property ShowStartupDialog As Boolean = True
        Public Property ShowWindowsInTaskbar As Boolean = True
        Public Property AskToUpdateLinks As Boolean = True
        Public Property Interactive As Boolean = True
        Public Property Visible As Boolean

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return m_workbooks
            End Get
        End Property

        ''' <summary>Ends this Excel instance: its workbooks are closed without saving.</summary>
        Public Sub Quit()
            m_workbooks.CloseAll()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly m_list As New List(Of Workbook)

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        ''' <summary>
        ''' Opens a workbook: CSV as one sheet named after the file, holding the file's text;
        ''' XLSX, XLSM, XLTX, XLTM with the sheets named in xl/workbook.xml; others (XLS) as one sheet
        ''' named after the file. A password cannot be checked here, so the workbook just opens.
        ''' </summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing,
                             Optional IgnoreReadOnlyRecommended As Object = Nothing, Optional Origin As Object = Nothing,
                             Optional Delimiter As Object = Nothing, Optional Editable As Object = Nothing, Optional Notify As Object = Nothing,
                             Optional Converter As Object = Nothing, Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing,
                             Optional CorruptLoad As Object = Nothing) As Workbook
            If Not File.Exists(Filename) Then
                Throw New COMException("Sorry, we couldn't find " & Filename & ". Is it possible it was moved, renamed or deleted?")
            End If
            Dim name As String = FileNameOf(Filename)
            Dim extension As String = Path.GetExtension(name).ToUpperInvariant()
            Dim sheetNames As New List(Of String)
            Dim csvText As String = Nothing
            Select Case extension
                Case ".CSV"
                    csvText = DecodeText(File.ReadAllBytes(Filename))
                    sheetNames.Add(Path.GetFileNameWithoutExtension(name))
                Case ".XLSX", ".XLSM", ".XLTX", ".XLTM"
                    Dim main As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
                    Using archive As ZipArchive = ZipFile.OpenRead(Filename)
                        Using stream As Stream = archive.GetEntry("xl/workbook.xml").Open()
                            For Each sheet As XElement In XDocument.Load(stream).Descendants(main + "sheet")
                                sheetNames.Add(sheet.Attribute("name").Value)
                            Next
                        End Using
                    End Using
                Case Else
                    sheetNames.Add(Path.GetFileNameWithoutExtension(name))
            End Select
            Dim book As New Workbook(Me, name, sheetNames, csvText)
            m_list.Add(book)
            Return book
        End Function

        Friend Sub Remove(book As Workbook)
            m_list.Remove(book)
        End Sub

        Friend Sub CloseAll()
            m_list.Clear()
        End Sub
    End Class

    Public Class Workbook
        Private ReadOnly m_workbooks As Workbooks
        Private ReadOnly m_name As String
        Private ReadOnly m_sheets As Sheets

        Friend Sub New(workbooks As Workbooks, name As String, sheetNames As List(Of String), csvText As String)
            m_workbooks = workbooks
            m_name = name
            m_sheets = New Sheets(name, sheetNames, csvText)
            Saved = True
        End Sub

        Public Property DoNotPromptForConvert As Boolean
        Public Property Saved As Boolean

        Public ReadOnly Property Sheets As Sheets
            Get
                Return m_sheets
            End Get
        End Property

        ''' <summary>Closes the workbook (nothing is changed here, so nothing is saved).</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            m_workbooks.Remove(Me)
        End Sub

        ''' <summary>Prints the whole workbook, as Sheets.PrintOutEx does for all its sheets.</summary>
        Public Sub PrintOutEx(Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional Copies As Object = Nothing,
                              Optional Preview As Object = Nothing, Optional ActivePrinter As Object = Nothing, Optional PrintToFile As Object = Nothing,
                              Optional Collate As Object = Nothing, Optional PrToFileName As Object = Nothing, Optional IgnorePrintAreas As Object = Nothing)
            m_sheets.PrintOutEx(Nothing, Nothing, Copies, Preview, ActivePrinter, PrintToFile, Collate, PrToFileName, IgnorePrintAreas)
        End Sub
    End Class

    ''' <summary>The sheets of a workbook. Each sheet prints as a page of its own.</summary>
    Public Class Sheets
        Private ReadOnly m_bookName As String
        Private ReadOnly m_names As List(Of String)
        Private ReadOnly m_csvText As String

        Friend Sub New(bookName As String, names As List(Of String), csvText As String)
            m_bookName = bookName
            m_names = names
            m_csvText = csvText
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_names.Count
            End Get
        End Property

        ''' <summary>The sheet at a 1-based index.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                If CInt(Index) < 1 OrElse CInt(Index) > m_names.Count Then Throw New COMException("Invalid index.")
                Return New Worksheet(Me, CInt(Index))
            End Get
        End Property

        ''' <summary>
        ''' Prints the sheets as one lp job on ActivePrinter (the default printer when omitted), with
        ''' Copies and Collate. From and To are pages of that print (all pages when omitted). The job
        ''' title is the workbook's file name.
        ''' </summary>
        Public Sub PrintOutEx(Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional Copies As Object = Nothing,
                              Optional Preview As Object = Nothing, Optional ActivePrinter As Object = Nothing, Optional PrintToFile As Object = Nothing,
                              Optional Collate As Object = Nothing, Optional PrToFileName As Object = Nothing, Optional IgnorePrintAreas As Object = Nothing)
            Print(String.Join(vbFormFeed, Enumerable.Range(1, m_names.Count).Select(AddressOf PageOf)), From, [To], Copies, ActivePrinter, Collate)
        End Sub

        ''' <summary>A sheet's page: a CSV's text, or the workbook's file name and the sheet's name.</summary>
        Friend Function PageOf(index As Integer) As String
            If m_csvText IsNot Nothing Then Return m_csvText
            Return m_bookName & vbLf & m_names(index - 1) & vbLf
        End Function

        Friend Sub Print(text As String, From As Object, [To] As Object, Copies As Object, ActivePrinter As Object, Collate As Object)
            Dim options As New List(Of String)
            If IsGiven(Copies) Then options.AddRange({"-n", CStr(CInt(Copies))})
            If IsGiven(From) Then options.AddRange({"-P", CInt(From) & "-" & If(IsGiven([To]), CStr(CInt([To])), "")})
            If IsGiven(Collate) Then options.AddRange({"-o", "collate=" & If(CBool(Collate), "true", "false")})
            PrintText(text, If(IsGiven(ActivePrinter), CStr(ActivePrinter), ""), m_bookName, options)
        End Sub
    End Class

    ''' <summary>One sheet of a workbook.</summary>
    Public Class Worksheet
        Private ReadOnly m_sheets As Sheets
        Private ReadOnly m_index As Integer

        Friend Sub New(sheets As Sheets, index As Integer)
            m_sheets = sheets
            m_index = index
        End Sub

        ''' <summary>Prints this sheet alone; From and To are pages of it.</summary>
        Public Sub PrintOutEx(Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional Copies As Object = Nothing,
                              Optional Preview As Object = Nothing, Optional ActivePrinter As Object = Nothing, Optional PrintToFile As Object = Nothing,
                              Optional Collate As Object = Nothing, Optional PrToFileName As Object = Nothing, Optional IgnorePrintAreas As Object = Nothing)
            m_sheets.Print(m_sheets.PageOf(m_index), From, [To], Copies, ActivePrinter, Collate)
        End Sub
    End Class
End Namespace
