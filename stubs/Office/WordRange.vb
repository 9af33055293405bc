' Stand-in for Microsoft.Office.Interop.Word (the Word host program): ranges of a document's text,
' its sentences, its window with the view and the selection, and fonts.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Word
    ''' <summary>A stretch of a document's text between two character offsets.</summary>
    Public Class Range
        Private ReadOnly m_document As Document
        Private m_start As Integer
        Private m_end As Integer
        Private m_font As Font

        Friend Sub New(document As Document, first As Integer, last As Integer)
            m_document = document
            m_start = first
            m_end = last
            document.Register(Me)
        End Sub

        ''' <summary>The text; setting it replaces the range's text (or inserts it, when the range is empty).</summary>
        Public Property Text As String
            Get
                Return m_document.Text.Substring(m_start, m_end - m_start)
            End Get
            Set(value As String)
                m_end = m_start + m_document.Edit(m_start, m_end, value, Me)
            End Set
        End Property

        Public Sub Delete()
            m_document.Edit(m_start, m_end, "", Me)
            m_end = m_start
        End Sub

        ''' <summary>Adds text at the end; the range grows to take it in.</summary>
        Public Sub InsertAfter(Text As String)
            m_end += m_document.Edit(m_end, m_end, Text, Me)
        End Sub

        Public Sub InsertParagraphAfter()
            InsertAfter(vbCr)
        End Sub

        Public Sub [Select]()
            m_document.ActiveWindow.Selection.SetSpan(m_start, m_end)
        End Sub

        ''' <summary>The character formatting of the range (kept, not printed: printing is plain text).</summary>
        Public Property Font As Font
            Get
                If m_font Is Nothing Then m_font = New Font()
                Return m_font
            End Get
            Set(value As Font)
                m_font = value
            End Set
        End Property

        Friend ReadOnly Property StartOffset As Integer
            Get
                Return m_start
            End Get
        End Property

        Friend Sub SetSpan(first As Integer, last As Integer)
            m_start = first
            m_end = last
        End Sub

        ''' <summary>Follows an edit that replaced first..last with text delta characters longer.</summary>
        Friend Sub Shift(first As Integer, last As Integer, delta As Integer)
            m_start = Moved(m_start, first, last, delta)
            m_end = Moved(m_end, first, last, delta)
        End Sub

        Private Shared Function Moved(offset As Integer, first As Integer, last As Integer, delta As Integer) As Integer
            If offset < first Then Return offset
            If offset >= last Then Return offset + delta
            Return first
        End Function
    End Class

    ''' <summary>Character formatting. The model keeps none from the file, so a range's font starts empty.</summary>
    Public Class Font
        Public Property Name As String = ""
        Public Property Bold As Integer
        Public Property Size As Single
    End Class

    ''' <summary>The sentences of a document: in this model, its paragraphs.</summary>
    Public Class Sentences
        Private ReadOnly m_document As Document

        Friend Sub New(document As Document)
            m_document = document
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_document.Text.Count(Function(c) c = vbCr)
            End Get
        End Property

        ''' <summary>Sentence number Index (1-based), its paragraph mark included.</summary>
        Default Public ReadOnly Property Item(Index As Integer) As Range
            Get
                Dim first, last As Integer
                If Index < 1 OrElse Not m_document.ParagraphSpan(Index, first, last) Then
                    Throw New COMException("The requested member of the collection does not exist.")
                End If
                Return New Range(m_document, first, last)
            End Get
        End Property
    End Class

    Public Class Window
        Private ReadOnly m_view As New View()
        Private ReadOnly m_selection As Selection

        Friend Sub New(document As Document)
            m_selection = New Selection(document)
        End Sub

        Public ReadOnly Property View As View
            Get
                Return m_view
            End Get
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return m_selection
            End Get
        End Property
    End Class

    Public Class View
        Public Property [Type] As WdViewType = WdViewType.wdPrintView
        Public Property ReadingLayout As Boolean
    End Class

    ''' <summary>The selection of a document's window; it starts as an empty range at the top.</summary>
    Public Class Selection
        Private ReadOnly m_document As Document
        Private ReadOnly m_span As Range

        Friend Sub New(document As Document)
            m_document = document
            m_span = New Range(document, 0, 0)
        End Sub

        ''' <summary>
        ''' Moves to the start of the story (wdStory) or of the current line (other units; a line is a
        ''' paragraph here), extending the selection with Extend 1. Returns how far the start moved.
        ''' </summary>
        Public Function HomeKey(Optional Unit As Object = Nothing, Optional Extend As Object = Nothing) As Integer
            Dim oldStart As Integer = m_span.StartOffset
            Dim oldEnd As Integer = oldStart + m_span.Text.Length
            Dim home As Integer = 0
            If Not (IsGiven(Unit) AndAlso CInt(Unit) = WdUnits.wdStory) AndAlso oldStart > 0 Then
                home = m_document.Text.LastIndexOf(vbCr, oldStart - 1) + 1
            End If
            If IsGiven(Extend) AndAlso CInt(Extend) = WdMovementType.wdExtend Then
                m_span.SetSpan(home, oldEnd)
            Else
                m_span.SetSpan(home, home)
            End If
            Return oldStart - home
        End Function

        ''' <summary>Puts a page break (Chr(12)) in place of the selection; the selection follows it.</summary>
        Public Sub InsertBreak(Optional [Type] As Object = Nothing)
            m_span.Text = ChrW(12)
            Dim after As Integer = m_span.StartOffset + 1
            m_span.SetSpan(after, after)
        End Sub

        Friend ReadOnly Property Text As String
            Get
                Return m_span.Text
            End Get
        End Property

        Friend ReadOnly Property StartOffset As Integer
            Get
                Return m_span.StartOffset
            End Get
        End Property

        Friend Sub SetSpan(first As Integer, last As Integer)
            m_span.SetSpan(first, last)
        End Sub
    End Class
End Namespace
