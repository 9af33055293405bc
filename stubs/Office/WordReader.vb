' Stand-in for Microsoft.Office.Interop.Word (the Word host program): how Word reads a file into a
' document. Each type gives the file's text as paragraphs:
'   HTML, HTM: the text without markup (HtmlAgilityPack): entities decoded, spaces collapsed,
'     block elements start a new paragraph (an empty <p> is an empty one), <br> ends one, <pre>
'     keeps its lines, table cells are separated by tabs; <img> elements are the pictures and
'     <table> elements the tables.
'   MHT, MHTML: the same from its text/html part (MimeKit), else its plain text part.
'   XML: each piece of text between tags is a paragraph.
'   TXT: each line is a paragraph.
'   DOCX, DOCM, DOTX, DOTM: the text of word/document.xml, one paragraph per w:p.
'   RTF: the text without control words.
'   DOC, DOT, DAT and others: each line, when the file reads as plain text; else one line with the file name.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports HtmlAgilityPack

Namespace Microsoft.Office.Interop.Word
    ''' <summary>A file's content as the document model holds it.</summary>
    Friend Class DocumentContent
        Public Text As String
        Public ReadOnly Tables As New List(Of TableContent)
        Public ReadOnly ImageWidths As New List(Of Single)
    End Class

    Friend Class TableContent
        Public Start As Integer
        Public [End] As Integer
        Public ReadOnly ColumnWidths As New List(Of Single)
    End Class

    Friend Module DocumentReader
        ' Points per CSS pixel, and the width of the text on a Letter page with 1-inch margins.
        Private Const PointsPerPixel As Single = 0.75F
        Private Const TextWidth As Single = 468
        ' Width given to each character of a cell when the file gives a column no width.
        Private Const PointsPerCharacter As Single = 6

        Friend Function Read(path As String) As DocumentContent
            Dim extension As String = IO.Path.GetExtension(FileNameOf(path)).ToUpperInvariant()
            Dim content As New DocumentContent()
            Select Case extension
                Case ".HTML", ".HTM"
                    ReadHtml(DecodeHtml(File.ReadAllBytes(path)), content)
                Case ".MHT", ".MHTML"
                    ReadMhtml(path, content)
                Case ".XML"
                    content.Text = XmlText(DecodeText(File.ReadAllBytes(path)))
                Case ".TXT"
                    content.Text = LinesText(DecodeText(File.ReadAllBytes(path)))
                Case ".DOCX", ".DOCM", ".DOTX", ".DOTM"
                    ReadDocx(path, content)
                Case ".RTF"
                    ' RTF is decoded as Windows-1252 here, whatever \ansicpg code page the file
                    ' declares, and RtfText maps each \'hh escape through the same code page; Word
                    ' uses the declared code page.
                    content.Text = RtfText(Encoding.GetEncoding(1252).GetString(File.ReadAllBytes(path)))
                Case Else
                    Dim bytes As Byte() = File.ReadAllBytes(path)
                    ' Word reads the binary .doc format. Here, a file with NUL bytes (which binary
                    ' .doc files contain) or with too many control characters yields a single
                    ' paragraph holding its file name instead of its text.
                    content.Text = If(IsPlainText(bytes), LinesText(DecodeText(bytes)), FileNameOf(path) & vbCr)
            End Select
            If Not content.Text.EndsWith(vbCr) Then content.Text &= vbCr
            Return content
        End Function

        ''' <summary>Plain text: each line a paragraph.</summary>
        Private Function LinesText(text As String) As String
            Return text.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
        End Function

        ''' <summary>Plain text has no NUL bytes and few other control characters.</summary>
        Private Function IsPlainText(bytes As Byte()) As Boolean
            If bytes.Length >= 2 AndAlso ((bytes(0) = &HFF AndAlso bytes(1) = &HFE) OrElse (bytes(0) = &HFE AndAlso bytes(1) = &HFF)) Then Return True
            Dim controls As Integer = 0
            For Each b As Byte In bytes
                If b = 0 Then Return False
                If b < 32 AndAlso b <> 9 AndAlso b <> 10 AndAlso b <> 12 AndAlso b <> 13 Then controls += 1
            Next
            Return controls * 20 <= bytes.Length
        End Function

        ' ---- HTML and MHTML ----

        ''' <summary>HTML bytes decoded by their byte order mark, else the charset they declare, else as text.</summary>
        Private Function DecodeHtml(bytes As Byte()) As String
            Dim head As String = Encoding.ASCII.GetString(bytes, 0, Math.Min(bytes.Length, 2048))
            Dim declared As Match = Regex.Match(head, "charset\s*=\s*[""']?([\w-]+)", RegexOptions.IgnoreCase)
            Dim hasBom As Boolean = bytes.Length >= 2 AndAlso (bytes(0) = &HFF OrElse bytes(0) = &HFE OrElse bytes(0) = &HEF)
            If declared.Success AndAlso Not hasBom Then
                Try
                    Return Encoding.GetEncoding(declared.Groups(1).Value).GetString(bytes)
                Catch ex As ArgumentException
                End Try
            End If
            Return DecodeText(bytes)
        End Function

        Private Sub ReadMhtml(path As String, content As DocumentContent)
            Dim message As MimeKit.MimeMessage = Nothing
            Try
                Using stream As FileStream = File.OpenRead(path)
                    message = MimeKit.MimeMessage.Load(stream)
                End Using
            Catch ex As FormatException
                ' No MIME headers: handled below as plain HTML.
            End Try
            If message IsNot Nothing AndAlso message.HtmlBody IsNot Nothing Then
                ReadHtml(message.HtmlBody, content)
            ElseIf message IsNot Nothing AndAlso message.TextBody IsNot Nothing Then
                content.Text = LinesText(message.TextBody)
            Else
                ' Not a MIME file after all: read it as the HTML it then holds.
                ReadHtml(DecodeHtml(File.ReadAllBytes(path)), content)
            End If
        End Sub

        Private Sub ReadHtml(html As String, content As DocumentContent)
            Dim page As New HtmlDocument()
            page.LoadHtml(html)
            Dim builder As New HtmlTextBuilder(content)
            builder.Walk(page.DocumentNode)
            content.Text = builder.Finish()
        End Sub

        ''' <summary>Builds the paragraphs of an HTML page as a browser would lay out its text.</summary>
        Private Class HtmlTextBuilder
            Private Shared ReadOnly Skipped As New HashSet(Of String) From {"head", "title", "script", "style", "noscript", "template"}
            Private Shared ReadOnly Blocks As New HashSet(Of String) From {
                "address", "article", "aside", "blockquote", "body", "caption", "center", "dd", "div", "dl", "dt",
                "fieldset", "figcaption", "figure", "footer", "form", "h1", "h2", "h3", "h4", "h5", "h6", "header",
                "hr", "html", "li", "main", "nav", "ol", "p", "pre", "section", "table", "tbody", "tfoot", "thead",
                "tr", "ul"}

            Private ReadOnly m_content As DocumentContent
            Private ReadOnly m_text As New StringBuilder
            Private ReadOnly m_paragraph As New StringBuilder
            Private m_pendingSpace As Boolean
            Private m_preDepth As Integer
            Private m_tableDepth As Integer

            Public Sub New(content As DocumentContent)
                m_content = content
            End Sub

            Public Sub Walk(node As HtmlNode)
                Select Case node.NodeType
                    Case HtmlNodeType.Text
                        AddText(HtmlEntity.DeEntitize(node.InnerText))
                        Return
                    Case HtmlNodeType.Comment
                        Return
                End Select
                Dim name As String = node.Name.ToLowerInvariant()
                If Skipped.Contains(name) Then Return
                Select Case name
                    Case "br"
                        EndParagraph()
                        Return
                    Case "img"
                        ' A picture without a width attribute gets width 0 here; Word loads the
                        ' image and uses its own pixel size.
                        m_content.ImageWidths.Add(Length(node.GetAttributeValue("width", ""), 0))
                        Return
                    Case "td", "th"
                        ' A cell after another cell of its row is set off by a tab.
                        If node.ParentNode.ChildNodes.TakeWhile(Function(n) n IsNot node).Any(Function(n) n.Name = "td" OrElse n.Name = "th") Then
                            ' Cells are joined by tabs here. In Word's range text, each table cell
                            ' and each row ends with Chr(13) followed by Chr(7).
                            m_paragraph.Append(vbTab)
                            m_pendingSpace = False
                        End If
                End Select
                Dim isBlock As Boolean = Blocks.Contains(name)
                If isBlock Then SoftBreak()
                If name = "pre" Then m_preDepth += 1
                Dim table As TableContent = Nothing
                If name = "table" Then
                    m_tableDepth += 1
                    If m_tableDepth = 1 Then table = New TableContent With {.Start = m_text.Length}
                End If
                Dim textBefore As Integer = m_text.Length
                For Each child As HtmlNode In node.ChildNodes
                    Walk(child)
                Next
                If name = "p" AndAlso m_text.Length = textBefore AndAlso m_paragraph.Length = 0 Then
                    ' An empty <p></p> is an empty paragraph, as Word shows it (a blank line).
                    EndParagraph()
                End If
                If isBlock Then SoftBreak()
                If name = "pre" Then m_preDepth -= 1
                If name = "table" Then
                    m_tableDepth -= 1
                    If table IsNot Nothing Then
                        table.End = m_text.Length
                        table.ColumnWidths.AddRange(ColumnWidths(node))
                        m_content.Tables.Add(table)
                    End If
                End If
            End Sub

            Public Function Finish() As String
                SoftBreak()
                Return m_text.ToString()
            End Function

            Private Sub AddText(text As String)
                For Each c As Char In text
                    If m_preDepth > 0 Then
                        If c = vbLf Then
                            EndParagraph()
                        ElseIf c <> vbCr Then
                            m_paragraph.Append(If(c = ChrW(160), " "c, c))
                        End If
                    ElseIf Char.IsWhiteSpace(c) AndAlso c <> ChrW(160) Then
                        m_pendingSpace = True
                    Else
                        If m_pendingSpace AndAlso m_paragraph.Length > 0 Then m_paragraph.Append(" "c)
                        m_pendingSpace = False
                        m_paragraph.Append(If(c = ChrW(160), " "c, c))
                    End If
                Next
            End Sub

            ''' <summary>Ends the paragraph if it has text (block boundaries make no empty paragraphs).</summary>
            Private Sub SoftBreak()
                If m_paragraph.Length > 0 Then EndParagraph()
            End Sub

            Private Sub EndParagraph()
                m_text.Append(m_paragraph.ToString().TrimEnd(" "c)).Append(vbCr)
                m_paragraph.Clear()
                m_pendingSpace = False
            End Sub

            ''' <summary>
            ''' The column widths of a table: from the widest row of its own (not nested) rows, a cell's
            ''' width attribute, else its column's longest cell text at PointsPerCharacter.
            ''' </summary>
            Private Shared Function ColumnWidths(table As HtmlNode) As List(Of Single)
                Dim rows = table.Descendants("tr").Where(Function(r) r.Ancestors("table").First() Is table).ToList()
                Dim cellsOf = Function(r As HtmlNode) r.ChildNodes.Where(Function(n) n.Name = "td" OrElse n.Name = "th").ToList()
                Dim widths As New List(Of Single)
                If rows.Count = 0 Then Return widths
                Dim widest As HtmlNode = rows.OrderByDescending(Function(r) cellsOf(r).Count).First()
                Dim widestCells = cellsOf(widest)
                For c As Integer = 0 To widestCells.Count - 1
                    Dim column As Integer = c
                    Dim longest As Integer = rows.Select(Function(r) cellsOf(r)).Where(Function(cells) cells.Count > column).
                        Select(Function(cells) HtmlEntity.DeEntitize(cells(column).InnerText).Trim().Length).DefaultIfEmpty(0).Max()
                    widths.Add(Length(widestCells(c).GetAttributeValue("width", ""), longest * PointsPerCharacter))
                Next
                Return widths
            End Function
        End Class

        ''' <summary>An HTML length in points: pixels, or a percentage of the text width; fallback when absent.</summary>
        Private Function Length(value As String, fallback As Single) As Single
            Dim m As Match = Regex.Match(value, "^\s*([\d.]+)\s*(%|px)?", RegexOptions.IgnoreCase)
            If Not m.Success Then Return fallback
            Dim number As Single = Single.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
            Return If(m.Groups(2).Value = "%", TextWidth * number / 100, number * PointsPerPixel)
        End Function

        ' ---- XML ----

        Private Function XmlText(xml As String) As String
            Dim result As New StringBuilder
            Try
                For Each node As XText In XDocument.Parse(xml).DescendantNodes().OfType(Of XText)()
                    If node.Value.Trim() <> "" Then result.Append(node.Value.Trim()).Append(vbCr)
                Next
            Catch ex As Xml.XmlException
                ' Not well-formed: the text between the tags, line by line.
                For Each line As String In Regex.Replace(xml, "<[^>]*>", "").Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
                    If line.Trim() <> "" Then result.Append(Net.WebUtility.HtmlDecode(line.Trim())).Append(vbCr)
                Next
            End Try
            Return result.ToString()
        End Function

        ' ---- Word documents ----

        Private Sub ReadDocx(path As String, content As DocumentContent)
            Dim w As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
            Dim wp As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"
            Dim document As XDocument
            Using archive As ZipArchive = ZipFile.OpenRead(path)
                ' Only word/document.xml is read, so headers, footers, footnotes and comments,
                ' which Word keeps in other parts of the package, do not appear anywhere in this
                ' model.
                Using stream As Stream = archive.GetEntry("word/document.xml").Open()
                    document = XDocument.Load(stream)
                End Using
            End Using
            Dim text As New StringBuilder
            Dim starts As New Dictionary(Of XElement, Integer)
            For Each paragraph As XElement In document.Descendants(w + "p")
                starts(paragraph) = text.Length
                For Each part As XElement In paragraph.Descendants()
                    If part.Ancestors(w + "p").First() IsNot paragraph Then Continue For
                    If part.Name = w + "t" Then
                        text.Append(part.Value)
                    ElseIf part.Name = w + "tab" AndAlso part.Parent.Name = w + "r" Then
                        text.Append(vbTab)
                    ElseIf part.Name = w + "br" OrElse part.Name = w + "cr" Then
                        ' Every w:br gives Chr(11) here, including one of type page. In Word, a
                        ' page break reads as Chr(12) and a column break as Chr(14).
                        text.Append(ChrW(11))
                    End If
                Next
                ' Table cell paragraphs also end with a plain vbCr here, without the Chr(7)
                ' end-of-cell mark that Word's range text gives.
                text.Append(vbCr)
            Next
            content.Text = text.ToString()
            ' Floating pictures also carry wp:extent, inside wp:anchor, so they are counted here
            ' as inline pictures; Word lists them among the document's Shapes, not its
            ' InlineShapes.
            For Each extent As XElement In document.Descendants(wp + "extent")
                content.ImageWidths.Add(CSng(CLng(extent.Attribute("cx").Value) / 12700))
            Next
            For Each tbl As XElement In document.Descendants(w + "tbl").Where(Function(t) Not t.Ancestors(w + "tbl").Any())
                Dim paragraphs = tbl.Descendants(w + "p").ToList()
                If paragraphs.Count = 0 Then Continue For
                Dim table As New TableContent With {.Start = starts(paragraphs.First())}
                table.End = content.Text.IndexOf(vbCr, starts(paragraphs.Last())) + 1
                For Each gridCol As XElement In tbl.Elements(w + "tblGrid").Elements(w + "gridCol")
                    table.ColumnWidths.Add(CSng(CInt(gridCol.Attribute(w + "w").Value) / 20))
                Next
                content.Tables.Add(table)
            Next
        End Sub

        ''' <summary>The text of an RTF file: groups of destinations (font table, pictures...) are skipped.</summary>
        Private Function RtfText(rtf As String) As String
            Dim skippedDestinations As New HashSet(Of String) From {
                "fonttbl", "colortbl", "stylesheet", "info", "pict", "object", "header", "headerl", "headerr", "headerf",
                "footer", "footerl", "footerr", "footerf", "listtable", "listoverridetable", "rsidtbl", "generator",
                "themedata", "colorschememapping", "latentstyles", "datastore", "xmlnstbl", "fldinst", "filetbl", "revtbl"}
            Dim text As New StringBuilder
            Dim skipStack As New Stack(Of Boolean)
            Dim ucStack As New Stack(Of Integer)
            Dim skipping As Boolean = False
            Dim uc As Integer = 1
            Dim fallback As Integer = 0
            Dim ansi As Encoding = Encoding.GetEncoding(1252)
            Dim i As Integer = 0
            While i < rtf.Length
                Dim c As Char = rtf(i)
                i += 1
                Select Case c
                    Case "{"c
                        skipStack.Push(skipping)
                        ucStack.Push(uc)
                    Case "}"c
                        If skipStack.Count > 0 Then
                            skipping = skipStack.Pop()
                            uc = ucStack.Pop()
                        End If
                    Case vbCr, vbLf
                    Case "\"c
                        If i >= rtf.Length Then Exit While
                        Dim n As Char = rtf(i)
                        If Char.IsLetter(n) Then
                            Dim wordStart As Integer = i
                            While i < rtf.Length AndAlso Char.IsLetter(rtf(i))
                                i += 1
                            End While
                            Dim word As String = rtf.Substring(wordStart, i - wordStart)
                            Dim numberStart As Integer = i
                            If i < rtf.Length AndAlso rtf(i) = "-"c Then i += 1
                            While i < rtf.Length AndAlso Char.IsDigit(rtf(i))
                                i += 1
                            End While
                            Dim parameter As String = rtf.Substring(numberStart, i - numberStart)
                            If i < rtf.Length AndAlso rtf(i) = " "c Then i += 1
                            If skippedDestinations.Contains(word) Then skipping = True
                            If skipping Then Continue While
                            Select Case word
                                Case "par", "row"
                                    text.Append(vbCr)
                                Case "line"
                                    text.Append(ChrW(11))
                                Case "page"
                                    text.Append(ChrW(12))
                                ' \cell gives a tab here and \row a paragraph mark. In Word's
                                ' text, each cell and each row ends with Chr(13) followed by
                                ' Chr(7).
                                Case "tab", "cell"
                                    text.Append(vbTab)
                                Case "uc"
                                    uc = CInt(parameter)
                                Case "u"
                                    Dim code As Integer = CInt(parameter)
                                    text.Append(ChrW(If(code < 0, code + 65536, code)))
                                    fallback = uc
                                Case "emdash"
                                    text.Append(ChrW(&H2014))
                                Case "endash"
                                    text.Append(ChrW(&H2013))
                                Case "bullet"
                                    text.Append(ChrW(&H2022))
                                ' Word keeps \lquote, \rquote, \ldblquote and \rdblquote as the
                                ' curly quotation marks U+2018, U+2019, U+201C and U+201D; here
                                ' they become straight quotes.
                                Case "lquote", "rquote"
                                    text.Append("'"c)
                                Case "ldblquote", "rdblquote"
                                    text.Append(""""c)
                            End Select
                        Else
                            i += 1
                            If n = "*"c Then
                                skipping = True
                            ElseIf n = "'"c Then
                                Dim value As Byte = Convert.ToByte(rtf.Substring(i, 2), 16)
                                i += 2
                                If fallback > 0 Then
                                    fallback -= 1
                                ElseIf Not skipping Then
                                    text.Append(ansi.GetString({value}))
                                End If
                            ElseIf Not skipping Then
                                Select Case n
                                    Case "\"c, "{"c, "}"c
                                        text.Append(n)
                                    ' Word reads \~ as a non-breaking space, Chr(160), and \_ as a
                                    ' non-breaking hyphen, Chr(30). Here they become a plain space
                                    ' and a plain hyphen, and the optional hyphen \- is dropped,
                                    ' where Word gives Chr(31).
                                    Case "~"c
                                        text.Append(" "c)
                                    Case "_"c
                                        text.Append("-"c)
                                    Case vbCr, vbLf
                                        text.Append(vbCr)
                                End Select
                            End If
                        End If
                    Case Else
                        If fallback > 0 Then
                            fallback -= 1
                        ElseIf Not skipping Then
                            text.Append(c)
                        End If
                End Select
            End While
            Return text.ToString()
        End Function
    End Module
End Namespace
