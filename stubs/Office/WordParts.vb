' Stand-in for Microsoft.Office.Interop.Word (the Word host program): page setup, sections with
' headers, footers and page numbers, line shapes, inline pictures and tables of a document.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Word
    ''' <summary>Page size and margins in points (a US Letter page with 1-inch margins to start with).</summary>
    Public Class PageSetup
        Private m_orientation As WdOrientation = WdOrientation.wdOrientPortrait
        Private m_width As Single = 612
        Private m_height As Single = 792

        Public Property TopMargin As Single = 72
        Public Property LeftMargin As Single = 72
        Public Property RightMargin As Single = 72
        Public Property BottomMargin As Single = 72

        ''' <summary>Turning the page swaps its width and height.</summary>
        Public Property Orientation As WdOrientation
            Get
                Return m_orientation
            End Get
            Set(value As WdOrientation)
                If value <> m_orientation Then
                    Dim width As Single = m_width
                    m_width = m_height
                    m_height = width
                    m_orientation = value
                End If
            End Set
        End Property

        Public ReadOnly Property PageWidth As Single
            Get
                Return m_width
            End Get
        End Property

        Friend ReadOnly Property TextWidth As Single
            Get
                Return m_width - LeftMargin - RightMargin
            End Get
        End Property
    End Class

    ''' <summary>The sections of a document: this model has one.</summary>
    Public Class Sections
        Private ReadOnly m_section As New Section()

        Default Public ReadOnly Property Item(Index As Integer) As Section
            Get
                ' Only Sections(1) exists here, whatever the document holds. In Word a document
                ' has one section per section break plus one, so after a section break Sections(2)
                ' exists too.
                If Index <> 1 Then Throw New COMException("The requested member of the collection does not exist.")
                Return m_section
            End Get
        End Property
    End Class

    Public Class Section
        Private ReadOnly m_headers As New HeadersFooters()
        Private ReadOnly m_footers As New HeadersFooters()

        Public ReadOnly Property Headers As HeadersFooters
            Get
                Return m_headers
            End Get
        End Property

        Public ReadOnly Property Footers As HeadersFooters
            Get
                Return m_footers
            End Get
        End Property
    End Class

    ''' <summary>The headers (or footers) of a section: primary, first page and even pages.</summary>
    Public Class HeadersFooters
        Private ReadOnly m_items As HeaderFooter() = {New HeaderFooter(), New HeaderFooter(), New HeaderFooter()}

        Default Public ReadOnly Property Item(Index As WdHeaderFooterIndex) As HeaderFooter
            Get
                Return m_items(Index - 1)
            End Get
        End Property
    End Class

    Public Class HeaderFooter
        Private ReadOnly m_pageNumbers As New PageNumbers()

        Public Property LinkToPrevious As Boolean

        Public ReadOnly Property PageNumbers As PageNumbers
            Get
                Return m_pageNumbers
            End Get
        End Property
    End Class

    ''' <summary>The page numbers of a header or footer; each prints as "Page N" where its alignment puts it.</summary>
    Public Class PageNumbers
        Private ReadOnly m_list As New List(Of PageNumber)
        Private m_showFirst As Boolean = True

        ''' <summary>Adds a page number (right-aligned when no alignment is given); FirstPage False leaves page 1 without one.</summary>
        Public Function Add(Optional PageNumberAlignment As Object = Nothing, Optional FirstPage As Object = Nothing) As PageNumber
            Dim number As New PageNumber(If(IsGiven(PageNumberAlignment), CType(CInt(PageNumberAlignment), WdPageNumberAlignment), WdPageNumberAlignment.wdAlignPageNumberRight))
            m_list.Add(number)
            If IsGiven(FirstPage) Then m_showFirst = CBool(FirstPage)
            Return number
        End Function

        Friend ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        ''' <summary>The line that carries the numbers of page n.</summary>
        Friend Function LineFor(n As Integer) As String
            If n = 1 AndAlso Not m_showFirst Then Return ""
            ' Word's page number is a PAGE field that shows the number alone. This stub instead
            ' writes the text "Page N" into a line of Document.LineWidth spaces, and a later
            ' number in the list overwrites an earlier one at the same place.
            Dim label As String = "Page " & n
            Dim line As Char() = New String(" "c, Document.LineWidth).ToCharArray()
            For Each number As PageNumber In m_list
                Dim column As Integer
                Select Case number.Alignment
                    Case WdPageNumberAlignment.wdAlignPageNumberLeft
                        column = 0
                    Case WdPageNumberAlignment.wdAlignPageNumberCenter
                        column = (Document.LineWidth - label.Length) \ 2
                    Case Else
                        column = Document.LineWidth - label.Length
                End Select
                label.CopyTo(0, line, column, label.Length)
            Next
            Return New String(line).TrimEnd()
        End Function
    End Class

    Public Class PageNumber
        Private ReadOnly m_alignment As WdPageNumberAlignment

        Friend Sub New(alignment As WdPageNumberAlignment)
            m_alignment = alignment
        End Sub

        Public ReadOnly Property Alignment As WdPageNumberAlignment
            Get
                Return m_alignment
            End Get
        End Property
    End Class

    ''' <summary>The drawing shapes of a document (kept with their settings; printing is plain text).</summary>
    Public Class Shapes
        Private ReadOnly m_list As New List(Of Shape)

        Public Function AddLine(BeginX As Single, BeginY As Single, EndX As Single, EndY As Single, Optional Anchor As Object = Nothing) As Shape
            ' The coordinates and Anchor are ignored here, so the shape's position properties keep
            ' their zero defaults until they are set. Word draws the line from BeginX, BeginY to
            ' EndX, EndY in points.
            Dim line As New Shape()
            m_list.Add(line)
            Return line
        End Function
    End Class

    Public Class Shape
        Private ReadOnly m_line As New LineFormat()

        Public Property RelativeVerticalPosition As WdRelativeVerticalPosition
        Public Property TopRelative As Single
        Public Property RelativeHorizontalSize As WdRelativeHorizontalSize
        Public Property RelativeHorizontalPosition As WdRelativeHorizontalPosition
        Public Property LeftRelative As Single
        Public Property WidthRelative As Single

        Public ReadOnly Property Line As LineFormat
            Get
                Return m_line
            End Get
        End Property
    End Class

    Public Class LineFormat
        Private ReadOnly m_foreColor As New ColorFormat()

        Public ReadOnly Property ForeColor As ColorFormat
            Get
                Return m_foreColor
            End Get
        End Property

        Public Property Style As Microsoft.Office.Core.MsoLineStyle = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
        Public Property Weight As Single = 0.75
        Public Property Visible As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoTrue
    End Class

    Public Class ColorFormat
        Public Property RGB As Integer
    End Class

    ''' <summary>The pictures in the text: one per image of the file, with its width in points (0 when the file gives none).</summary>
    Public Class InlineShapes
        Private ReadOnly m_list As New List(Of InlineShape)

        Friend Sub New(widths As List(Of Single))
            For Each width As Single In widths
                m_list.Add(New InlineShape(width))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As InlineShape
            Get
                Return m_list(Index - 1)
            End Get
        End Property
    End Class

    Public Class InlineShape
        Private ReadOnly m_naturalWidth As Single
        Private m_scaleWidth As Single = 100

        Friend Sub New(width As Single)
            m_naturalWidth = width
        End Sub

        ''' <summary>
        ''' Width is read-only here and changes only through ScaleWidth; in Word, Width can also be
        ''' set directly.
        ''' </summary>
        Public ReadOnly Property Width As Single
            Get
                Return m_naturalWidth * m_scaleWidth / 100
            End Get
        End Property

        ''' <summary>The width as a percentage of the picture's own width.</summary>
        Public Property ScaleWidth As Single
            Get
                Return m_scaleWidth
            End Get
            Set(value As Single)
                m_scaleWidth = value
            End Set
        End Property
    End Class

    Public Class Tables
        Private ReadOnly m_list As List(Of Table)

        Friend Sub New(list As List(Of Table))
            m_list = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Table
            Get
                Return m_list(Index - 1)
            End Get
        End Property
    End Class

    ''' <summary>A table of the text: its range and its column widths in points.</summary>
    Public Class Table
        Private ReadOnly m_range As Range
        Private ReadOnly m_columns As Columns
        Private ReadOnly m_pageSetup As PageSetup

        Friend Sub New(range As Range, widths As List(Of Single), pageSetup As PageSetup)
            m_range = range
            m_columns = New Columns(widths)
            m_pageSetup = pageSetup
        End Sub

        Public ReadOnly Property Columns As Columns
            Get
                Return m_columns
            End Get
        End Property

        Public ReadOnly Property Range As Range
            Get
                Return m_range
            End Get
        End Property

        Public Property PreferredWidthType As WdPreferredWidthType = WdPreferredWidthType.wdPreferredWidthAuto
        Public Property PreferredWidth As Single
        Public Property AllowAutoFit As Boolean

        Public Sub [Select]()
            m_range.Select()
        End Sub

        ''' <summary>wdAutoFitWindow spreads the columns over the text width (or the preferred percentage of it).</summary>
        Public Sub AutoFitBehavior(Behavior As WdAutoFitBehavior)
            ' wdAutoFitContent and wdAutoFitFixed return without any change here. In Word the
            ' first sizes the columns to their contents and the second fixes the column widths.
            If Behavior <> WdAutoFitBehavior.wdAutoFitWindow Then Return
            Dim target As Single = m_pageSetup.TextWidth
            If PreferredWidthType = WdPreferredWidthType.wdPreferredWidthPercent Then target = target * PreferredWidth / 100
            m_columns.FitTo(target)
        End Sub

        ''' <summary>Applies the table's AutoFormat again; tables here carry no AutoFormat, so nothing changes.</summary>
        Public Sub UpdateAutoFormat()
        End Sub
    End Class

    Public Class Columns
        Private ReadOnly m_list As New List(Of Column)

        Friend Sub New(widths As List(Of Single))
            For Each width As Single In widths
                m_list.Add(New Column With {.Width = width})
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Column
            Get
                Return m_list(Index - 1)
            End Get
        End Property

        ''' <summary>Scales the columns so that together they are total points wide.</summary>
        Friend Sub FitTo(total As Single)
            Dim sum As Single = m_list.Sum(Function(c) c.Width)
            For Each c As Column In m_list
                c.Width = If(sum > 0, c.Width * total / sum, total / m_list.Count)
            Next
        End Sub
    End Class

    Public Class Column
        Public Property Width As Single
    End Class
End Namespace
