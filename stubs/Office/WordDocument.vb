' Stand-in for Microsoft.Office.Interop.Word (the Word host program): the document, held as its text.
'
' The model: the text is a string of paragraphs, each ending with a paragraph mark (Chr(13)); a
' document always ends with one. Chr(11) is a manual line break and Chr(12) a page break inside a
' paragraph. Each paragraph is one sentence. Ranges are character offsets into the text and follow
' edits made elsewhere. Printing and PDF export lay the text out in pages of PageLines lines of at
' most LineWidth characters (longer lines wrap at a space); page numbers take a line of their own
' ("Page N") at the top or bottom of every page, followed or preceded by a blank line.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Word
    Public Class Document
        Friend Const LineWidth As Integer = 72
        Friend Const PageLines As Integer = 50

        Private ReadOnly m_application As Application
        Private ReadOnly m_title As String
        Private m_text As String
        Private ReadOnly m_liveRanges As New List(Of Range)
        Private ReadOnly m_window As Window
        Private ReadOnly m_pageSetup As New PageSetup()
        Private ReadOnly m_sections As New Sections()
        Private ReadOnly m_shapes As New Shapes()
        Private ReadOnly m_inlineShapes As InlineShapes
        Private ReadOnly m_tables As Tables

        Friend Sub New(application As Application, path As String, content As DocumentContent)
            m_application = application
            m_title = FileNameOf(path)
            m_text = content.Text
            m_window = New Window(Me)
            m_inlineShapes = New InlineShapes(content.ImageWidths)
            Dim tables As New List(Of Table)
            For Each t As TableContent In content.Tables
                tables.Add(New Table(New Range(Me, t.Start, t.End), t.ColumnWidths, m_pageSetup))
            Next
            m_tables = New Tables(tables)
            Saved = True
        End Sub

        ''' <summary>False once the text has been changed since it was opened or saved.</summary>
        Public Property Saved As Boolean

        Public ReadOnly Property Sentences As Sentences
            Get
                Return New Sentences(Me)
            End Get
        End Property

        ''' <summary>The text between two character offsets (the whole text when they are omitted).</summary>
        Public Function Range(Optional Start As Object = Nothing, Optional [End] As Object = Nothing) As Range
            Dim first As Integer = If(IsGiven(Start), CInt(Start), 0)
            Dim last As Integer = If(IsGiven([End]), CInt([End]), m_text.Length)
            first = Math.Max(0, Math.Min(first, m_text.Length))
            last = Math.Max(first, Math.Min(last, m_text.Length))
            Return New Range(Me, first, last)
        End Function

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return m_window
            End Get
        End Property

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return m_pageSetup
            End Get
        End Property

        Public ReadOnly Property Sections As Sections
            Get
                Return m_sections
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return m_shapes
            End Get
        End Property

        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return m_inlineShapes
            End Get
        End Property

        Public ReadOnly Property Tables As Tables
            Get
                Return m_tables
            End Get
        End Property

        ''' <summary>Selects the whole text: nothing in this model is protected.</summary>
        Public Sub SelectAllEditableRanges(Optional EditorID As Object = Nothing)
            m_window.Selection.SetSpan(0, m_text.Length)
        End Sub

        ''' <summary>Saves the document; wdFormatPDF (17) writes a PDF of the laid-out pages.</summary>
        Public Sub SaveAs(Optional FileName As Object = Nothing, Optional FileFormat As Object = Nothing, Optional LockComments As Object = Nothing,
                          Optional Password As Object = Nothing, Optional AddToRecentFiles As Object = Nothing, Optional WritePassword As Object = Nothing,
                          Optional ReadOnlyRecommended As Object = Nothing, Optional EmbedTrueTypeFonts As Object = Nothing,
                          Optional SaveNativePictureFormat As Object = Nothing, Optional SaveFormsData As Object = Nothing,
                          Optional SaveAsAOCELetter As Object = Nothing, Optional Encoding As Object = Nothing, Optional InsertLineBreaks As Object = Nothing,
                          Optional AllowSubstitutions As Object = Nothing, Optional LineEnding As Object = Nothing, Optional AddBiDiMarks As Object = Nothing)
            If Not IsGiven(FileFormat) OrElse CInt(FileFormat) <> WdSaveFormat.wdFormatPDF Then
                Throw New COMException("This stand-in of Word saves only as PDF (wdFormatPDF).")
            End If
            TextToPdf(ComposePages(m_text), CStr(FileName))
            Saved = True
        End Sub

        ''' <summary>Closes the document (it was opened read-only here, so nothing is saved).</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional OriginalFormat As Object = Nothing, Optional RouteDocument As Object = Nothing)
            m_application.Documents.Remove(Me)
        End Sub

        ''' <summary>
        ''' Prints the document's current text with lp on the Word instance's printer: the range of
        ''' pages (Range with Pages, From and To), Copies, odd or even pages (PageType) and Collate.
        ''' The job title is the document's file name.
        ''' </summary>
        Public Sub PrintOut(Optional Background As Object = Nothing, Optional Append As Object = Nothing, Optional Range As Object = Nothing,
                            Optional OutputFileName As Object = Nothing, Optional From As Object = Nothing, Optional [To] As Object = Nothing,
                            Optional Item As Object = Nothing, Optional Copies As Object = Nothing, Optional Pages As Object = Nothing,
                            Optional PageType As Object = Nothing, Optional PrintToFile As Object = Nothing, Optional Collate As Object = Nothing,
                            Optional FileName As Object = Nothing, Optional ActivePrinterMacGX As Object = Nothing, Optional ManualDuplexPrint As Object = Nothing)
            Dim text As String = m_text
            Dim pageList As String = ""
            Select Case If(IsGiven(Range), CInt(Range), WdPrintOutRange.wdPrintAllDocument)
                Case WdPrintOutRange.wdPrintSelection
                    text = m_window.Selection.Text
                    If Not text.EndsWith(vbCr) Then text &= vbCr
                Case WdPrintOutRange.wdPrintCurrentPage
                    pageList = CStr(LayOut(m_text.Substring(0, m_window.Selection.StartOffset) & vbCr).Count)
                Case WdPrintOutRange.wdPrintFromTo
                    If IsGiven(From) Then pageList = CStr(From) & "-" & If(IsGiven([To]), CStr([To]), "")
                Case WdPrintOutRange.wdPrintRangeOfPages
                    If IsGiven(Pages) Then pageList = CStr(Pages).Replace(" ", "")
            End Select

            Dim options As New List(Of String)
            If IsGiven(Copies) Then options.AddRange({"-n", CStr(CInt(Copies))})
            If pageList <> "" Then options.AddRange({"-P", pageList})
            If IsGiven(PageType) Then
                If CInt(PageType) = WdPrintOutPages.wdPrintOddPagesOnly Then options.AddRange({"-o", "page-set=odd"})
                If CInt(PageType) = WdPrintOutPages.wdPrintEvenPagesOnly Then options.AddRange({"-o", "page-set=even"})
            End If
            If IsGiven(Collate) Then options.AddRange({"-o", "collate=" & If(CBool(Collate), "true", "false")})
            PrintText(ComposePages(text), m_application.ChosenPrinter, m_title, options)
        End Sub

        ' ---- The text and its edits ----

        Friend ReadOnly Property Text As String
            Get
                Return m_text
            End Get
        End Property

        Friend Sub Register(r As Range)
            m_liveRanges.Add(r)
        End Sub

        ''' <summary>
        ''' Replaces the text between two offsets and moves the other live ranges with it. Line ends
        ''' become paragraph marks. Returns the length of the text put in.
        ''' </summary>
        Friend Function Edit(first As Integer, last As Integer, newText As String, owner As Range) As Integer
            newText = If(newText, "").Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
            m_text = m_text.Remove(first, last - first).Insert(first, newText)
            Dim delta As Integer = newText.Length - (last - first)
            For Each r As Range In m_liveRanges
                If r IsNot owner Then r.Shift(first, last, delta)
            Next
            If Not m_text.EndsWith(vbCr) Then m_text &= vbCr
            Saved = False
            Return newText.Length
        End Function

        ''' <summary>The offsets of paragraph number index (1-based), its paragraph mark included.</summary>
        Friend Function ParagraphSpan(index As Integer, ByRef first As Integer, ByRef last As Integer) As Boolean
            first = 0
            For i As Integer = 1 To index
                Dim mark As Integer = m_text.IndexOf(vbCr, first)
                If mark < 0 Then Return False
                If i = index Then
                    last = mark + 1
                    Return True
                End If
                first = mark + 1
            Next
            Return False
        End Function

        ' ---- Pages ----

        ''' <summary>The body lines of each page of the text.</summary>
        Private Function LayOut(text As String) As List(Of List(Of String))
            Dim pages As New List(Of List(Of String)) From {New List(Of String)}
            Dim paragraphs As String() = text.Split(ChrW(13))
            ' The text ends with a paragraph mark, so the last piece is empty.
            For p As Integer = 0 To paragraphs.Length - 2
                Dim parts As String() = paragraphs(p).Split(ChrW(12))
                For b As Integer = 0 To parts.Length - 1
                    If b > 0 Then pages.Add(New List(Of String))
                    For Each line As String In parts(b).Split(ChrW(11))
                        For Each piece As String In Wrap(ExpandTabs(line))
                            If pages(pages.Count - 1).Count = PageLines Then pages.Add(New List(Of String))
                            pages(pages.Count - 1).Add(piece)
                        Next
                    Next
                Next
            Next
            Return pages
        End Function

        ''' <summary>The printable text: the pages with their page numbers, a form feed between pages.</summary>
        Private Function ComposePages(text As String) As String
            Dim header As PageNumbers = m_sections(1).Headers(WdHeaderFooterIndex.wdHeaderFooterPrimary).PageNumbers
            Dim footer As PageNumbers = m_sections(1).Footers(WdHeaderFooterIndex.wdHeaderFooterPrimary).PageNumbers
            Dim pages As List(Of List(Of String)) = LayOut(text)
            Dim printed As New List(Of String)
            For n As Integer = 1 To pages.Count
                Dim lines As New List(Of String)
                If header.Count > 0 Then
                    lines.Add(header.LineFor(n))
                    lines.Add("")
                End If
                lines.AddRange(pages(n - 1))
                If footer.Count > 0 Then
                    While lines.Count < PageLines + If(header.Count > 0, 2, 0)
                        lines.Add("")
                    End While
                    lines.Add("")
                    lines.Add(footer.LineFor(n))
                End If
                printed.Add(String.Join(vbLf, lines) & vbLf)
            Next
            Return String.Join(vbFormFeed, printed)
        End Function

        Private Shared Function ExpandTabs(line As String) As String
            Dim result As New System.Text.StringBuilder
            For Each c As Char In line
                If c = vbTab Then
                    result.Append(" "c, 8 - result.Length Mod 8)
                Else
                    result.Append(c)
                End If
            Next
            Return result.ToString()
        End Function

        Private Shared Function Wrap(line As String) As List(Of String)
            Dim pieces As New List(Of String)
            line = line.TrimEnd()
            While line.Length > LineWidth
                Dim cut As Integer = line.LastIndexOf(" "c, LineWidth)
                If cut <= 0 Then cut = LineWidth
                pieces.Add(line.Substring(0, cut).TrimEnd())
                line = line.Substring(cut).TrimStart()
            End While
            pieces.Add(line)
            Return pieces
        End Function
    End Class
End Namespace
