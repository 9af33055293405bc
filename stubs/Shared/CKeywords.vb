' Stand-in for ElnetoShared.CKeywords, the maker's keyword list splitter.
Namespace ElnetoShared
    Public Class CKeywords
        Private m_phrases As New List(Of String)
        Private m_keywordList As String = ""

        Public Property KeywordListDelimiter As String = ";"

        ' Setting the list splits it by the delimiter, trims each phrase and drops empty ones.
        Public Property KeywordList As String
            Get
                Return m_keywordList
            End Get
            Set(value As String)
                m_keywordList = If(value, "")
                m_phrases = New List(Of String)
                For Each phrase As String In m_keywordList.Split(New String() {KeywordListDelimiter}, StringSplitOptions.None)
                    phrase = phrase.Trim()
                    If phrase <> "" Then m_phrases.Add(phrase)
                Next
            End Set
        End Property

        Public Function PhraseCount() As Integer
            Return m_phrases.Count
        End Function

        ' 0-based.
        Public Function PhraseItem(i As Integer) As String
            Return m_phrases(i)
        End Function
    End Class
End Namespace
