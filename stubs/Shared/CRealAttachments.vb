' Stand-in for ElnetoShared.CRealAttachments, the maker's list of the attachments a reader sees.
Namespace ElnetoShared
    Public Class CRealAttachments
        Private m_attachments As New List(Of Redemption.RDOAttachment)

        Public Property Section As String
        Public Property olApp As Microsoft.Office.Interop.Outlook.Application

        ' Counts the mail's attachments, leaving out hidden ones (inline images the HTML body shows
        ' by cid:), and keeps them for Item.
        Public Function Count(mail As Redemption.RDOMail) As Integer
            m_attachments = New List(Of Redemption.RDOAttachment)
            Dim attachments As Redemption.RDOAttachments = mail.Attachments
            For i As Integer = 1 To attachments.Count
                Dim attachment As Redemption.RDOAttachment = attachments.Item(i)
                If Not attachment.Hidden Then m_attachments.Add(attachment)
            Next
            Return m_attachments.Count
        End Function

        ' 0-based over the attachments Count kept.
        Public Function Item(i As Integer) As Redemption.RDOAttachment
            Return m_attachments(i)
        End Function
    End Class
End Namespace
