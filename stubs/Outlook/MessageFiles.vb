' Stand-in for Redemption's message file work (RDOMail.Import, SaveAs, PrintOut and the
' signed content of RDOEncryptedMessage): MSG files are read with MsgReader, EML and TNEF files
' with MimeKit; MHTML is written with MimeKit; printing goes to the default printer with lp.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports MimeKit
Imports MimeKit.Cryptography
Imports MimeKit.Text
Imports MimeKit.Tnef

Namespace Microsoft.Office.Interop.Outlook

    Friend Module MessageFiles
        ''' <summary>Redemption's import types besides olMSG (3): an RFC 822 (EML) file and a TNEF file.</summary>
        Public Const ImportEml As Integer = 1024
        Public Const ImportTnef As Integer = 1025

        Private Const HeaderNone As Integer = 0
        Private Const HeaderNames As Integer = 1
        Private Const HeaderAddresses As Integer = 2

        ''' <summary>Replaces the message's content with the message in the file.</summary>
        Public Sub Import(message As MessageData, path As String, type As Integer)
            Select Case type
                Case OlSaveAsType.olMSG
                    ImportMsg(message, path)
                Case ImportEml
                    FillFromMime(message, MimeMessage.Load(path))
                Case ImportTnef
                    Using stream As FileStream = File.OpenRead(path)
                        Dim tnef As New TnefPart()
                        tnef.Content = New MimeContent(stream)
                        FillFromMime(message, tnef.ConvertToMessage())
                    End Using
                Case Else
                    Throw New ArgumentException("Import type " & type & " is not supported.")
            End Select
        End Sub

        Private Sub ClearContent(message As MessageData)
            message.Subject = ""
            message.SenderName = ""
            message.SenderEmailAddress = ""
            message.Recipients.Clear()
            message.Body = ""
            message.HTMLBody = ""
            message.Attachments.Clear()
            message.MessageClass = "IPM.Note"
            message.PrivateFlags = 0
            message.RawMime = Nothing
        End Sub

        Private Sub ImportMsg(message As MessageData, path As String)
            Using msg As New MsgReader.Outlook.Storage.Message(path)
                ClearContent(message)
                message.Subject = If(msg.Subject, "")
                If msg.Sender IsNot Nothing Then
                    message.SenderName = If(msg.Sender.DisplayName, "")
                    message.SenderEmailAddress = If(msg.Sender.Email, "")
                End If
                For Each recipient As MsgReader.Outlook.Storage.Recipient In msg.Recipients
                    Dim kind As MsgReader.Outlook.RecipientType = recipient.Type.GetValueOrDefault(MsgReader.Outlook.RecipientType.Unknown)
                    ' Only To and Cc recipients are kept, so Bcc recipients in the file are
                    ' dropped in this stub, unlike Redemption's Import, which brings in the MSG
                    ' file's whole recipient table.
                    If kind = MsgReader.Outlook.RecipientType.To OrElse kind = MsgReader.Outlook.RecipientType.Cc Then
                        AddRecipient(message, recipient.DisplayName, recipient.Email, If(kind = MsgReader.Outlook.RecipientType.To, 1, 2))
                    End If
                Next
                If msg.SentOn.HasValue Then message.SentOn = msg.SentOn.Value.LocalDateTime
                message.ReceivedTime = If(msg.ReceivedOn.HasValue, msg.ReceivedOn.Value.LocalDateTime, message.SentOn)
                message.Body = If(msg.BodyText, "")
                message.HTMLBody = If(msg.BodyHtml, "")

                Select Case msg.Type
                    Case MsgReader.Outlook.MessageType.EmailClearSigned, MsgReader.Outlook.MessageType.EmailClearSignedReadReceipt,
                         MsgReader.Outlook.MessageType.EmailClearSignedDelivery, MsgReader.Outlook.MessageType.EmailClearSignedNonDelivery
                        ' MsgReader has already opened the signed content: body and attachments are the inner ones.
                        message.MessageClass = "IPM.Note.SMIME.MultipartSigned"
                        message.PrivateFlags = 2
                    Case MsgReader.Outlook.MessageType.EmailEncryptedAndMaybeSigned, MsgReader.Outlook.MessageType.EmailEncryptedAndMaybeSignedDelivery,
                         MsgReader.Outlook.MessageType.EmailEncryptedAndMaybeSignedNonDelivery
                        message.MessageClass = "IPM.Note.SMIME"
                        message.PrivateFlags = 1
                End Select

                For Each item As Object In msg.Attachments
                    Dim attachment As New AttachmentData()
                    If TypeOf item Is MsgReader.Outlook.Storage.Message Then
                        Dim inner As MsgReader.Outlook.Storage.Message = DirectCast(item, MsgReader.Outlook.Storage.Message)
                        Using buffer As New MemoryStream()
                            inner.Save(buffer)
                            attachment.Data = buffer.ToArray()
                        End Using
                        attachment.FileName = If(inner.FileName, SafeFileName(inner.Subject) & ".msg")
                        attachment.ContentType = "application/vnd.ms-outlook"
                        attachment.AttachmentType = Redemption.rdoAttachmentType.olEmbeddeditem
                    Else
                        Dim part As MsgReader.Outlook.Storage.Attachment = DirectCast(item, MsgReader.Outlook.Storage.Attachment)
                        attachment.Data = If(part.Data, New Byte() {})
                        attachment.FileName = If(part.FileName, "")
                        attachment.ContentId = If(part.ContentId, "")
                        attachment.ContentType = If(part.MimeType, "application/octet-stream")
                        attachment.AttachmentType = If(part.OleAttachment, Redemption.rdoAttachmentType.olOLE, Redemption.rdoAttachmentType.olByValue)
                    End If
                    attachment.DisplayName = attachment.FileName
                    message.Attachments.Add(attachment)
                Next
            End Using
            FinishContent(message)
        End Sub

        ''' <summary>Fills the message from a MIME message: headers, then its content by MIME form.</summary>
        Private Sub FillFromMime(message As MessageData, mime As MimeMessage)
            ClearContent(message)
            FillHeaders(message, mime)
            If TypeOf mime.Body Is MultipartSigned Then
                message.MessageClass = "IPM.Note.SMIME.MultipartSigned"
                message.PrivateFlags = 2
                message.RawMime = MimeBytes(mime)
                ' Outlook shows the signed content: its body and attachments.
                CollectContent(message, DirectCast(mime.Body, MultipartSigned)(0))
            ElseIf TypeOf mime.Body Is ApplicationPkcs7Mime Then
                message.MessageClass = "IPM.Note.SMIME"
                message.PrivateFlags = 1
                message.RawMime = MimeBytes(mime)
                Dim attachment As New AttachmentData()
                attachment.FileName = "smime.p7m"
                attachment.DisplayName = attachment.FileName
                attachment.ContentType = "application/pkcs7-mime"
                attachment.Data = PartBytes(DirectCast(mime.Body, MimePart))
                message.Attachments.Add(attachment)
            Else
                CollectContent(message, mime.Body)
            End If
            FinishContent(message)
        End Sub

        Private Sub FillHeaders(message As MessageData, mime As MimeMessage)
            message.Subject = If(mime.Subject, "")
            Dim sender As MailboxAddress = mime.From.Mailboxes.FirstOrDefault()
            If sender Is Nothing Then sender = mime.Sender
            If sender IsNot Nothing Then
                message.SenderName = If(sender.Name, "")
                message.SenderEmailAddress = If(sender.Address, "")
            End If
            For Each mailbox As MailboxAddress In mime.To.Mailboxes
                AddRecipient(message, mailbox.Name, mailbox.Address, 1)
            Next
            For Each mailbox As MailboxAddress In mime.Cc.Mailboxes
                AddRecipient(message, mailbox.Name, mailbox.Address, 2)
            Next
            If mime.Date <> DateTimeOffset.MinValue Then message.SentOn = mime.Date.LocalDateTime
            message.ReceivedTime = message.SentOn
        End Sub

        Private Sub AddRecipient(message As MessageData, name As String, address As String, recipientType As Integer)
            Dim recipient As New RecipientData()
            recipient.Address = If(address, "")
            ' Outlook shows the address as the name when the message gives no name.
            recipient.Name = If(String.IsNullOrEmpty(name), recipient.Address, name)
            recipient.RecipientType = recipientType
            message.Recipients.Add(recipient)
        End Sub

        ''' <summary>Takes the first plain and HTML text parts as the bodies and every other part as an attachment.</summary>
        Private Sub CollectContent(message As MessageData, entity As MimeEntity)
            If entity Is Nothing Then Return
            If TypeOf entity Is Multipart Then
                For Each child As MimeEntity In DirectCast(entity, Multipart)
                    CollectContent(message, child)
                Next
            ElseIf TypeOf entity Is MessagePart Then
                Dim inner As MimeMessage = DirectCast(entity, MessagePart).Message
                Dim attachment As New AttachmentData()
                attachment.FileName = If(entity.ContentDisposition?.FileName, SafeFileName(inner.Subject) & ".eml")
                attachment.DisplayName = attachment.FileName
                attachment.ContentType = "message/rfc822"
                attachment.Data = MimeBytes(inner)
                attachment.AttachmentType = Redemption.rdoAttachmentType.olEmbeddeditem
                message.Attachments.Add(attachment)
            ElseIf TypeOf entity Is TextPart AndAlso Not entity.IsAttachment AndAlso DirectCast(entity, TextPart).IsHtml AndAlso message.HTMLBody = "" Then
                message.HTMLBody = DirectCast(entity, TextPart).Text
            ElseIf TypeOf entity Is TextPart AndAlso Not entity.IsAttachment AndAlso DirectCast(entity, TextPart).IsPlain AndAlso message.Body = "" Then
                message.Body = DirectCast(entity, TextPart).Text
            ElseIf TypeOf entity Is MimePart Then
                Dim part As MimePart = DirectCast(entity, MimePart)
                Dim attachment As New AttachmentData()
                attachment.FileName = If(part.FileName, "")
                If attachment.FileName = "" Then
                    Dim extension As String = Nothing
                    If Not MimeTypes.TryGetExtension(part.ContentType.MimeType, extension) Then extension = ".dat"
                    attachment.FileName = "ATT" & (message.Attachments.Count + 1).ToString("00000") & extension
                End If
                attachment.DisplayName = attachment.FileName
                attachment.ContentId = If(part.ContentId, "")
                attachment.ContentType = part.ContentType.MimeType
                attachment.Data = PartBytes(part)
                message.Attachments.Add(attachment)
            End If
        End Sub

        ''' <summary>A plain body from the HTML one when there is none, and inline images marked hidden.</summary>
        Private Sub FinishContent(message As MessageData)
            If message.Body = "" AndAlso message.HTMLBody <> "" Then
                message.Body = HtmlText(message.HTMLBody)
            End If
            For Each attachment As AttachmentData In message.Attachments
                attachment.Hidden = attachment.ContentId <> "" AndAlso
                    message.HTMLBody.IndexOf("cid:" & attachment.ContentId, StringComparison.OrdinalIgnoreCase) >= 0
            Next
        End Sub

        ''' <summary>The text of an HTML body: one line per paragraph, line break, row or list item.</summary>
        Private Function HtmlText(html As String) As String
            Dim text As New StringBuilder()
            Dim hidden As Boolean
            Using reader As New StringReader(html)
                Dim tokenizer As New HtmlTokenizer(reader)
                Dim token As HtmlToken = Nothing
                While tokenizer.ReadNextToken(token)
                    If token.Kind = HtmlTokenKind.Tag Then
                        Dim tag As HtmlTagToken = DirectCast(token, HtmlTagToken)
                        Select Case tag.Id
                            Case HtmlTagId.Head, HtmlTagId.Script, HtmlTagId.Style, HtmlTagId.Title
                                hidden = Not tag.IsEndTag
                            Case HtmlTagId.Br
                                text.Append(vbLf)
                            Case HtmlTagId.P, HtmlTagId.Div, HtmlTagId.Tr, HtmlTagId.Li, HtmlTagId.H1, HtmlTagId.H2, HtmlTagId.H3, HtmlTagId.H4, HtmlTagId.H5, HtmlTagId.H6
                                If tag.IsEndTag Then text.Append(vbLf)
                        End Select
                    ElseIf token.Kind = HtmlTokenKind.Data AndAlso Not hidden Then
                        text.Append(Regex.Replace(DirectCast(token, HtmlDataToken).Data, "\s+", " "))
                    End If
                End While
            End Using
            Dim lines As New List(Of String)
            For Each line As String In text.ToString().Split(ChrW(10))
                line = line.Trim()
                If line <> "" OrElse (lines.Count > 0 AndAlso lines(lines.Count - 1) <> "") Then lines.Add(line)
            Next
            Return String.Join(vbCrLf, lines).Trim()
        End Function

        Private Function PartBytes(part As MimePart) As Byte()
            Using buffer As New MemoryStream()
                If part.Content IsNot Nothing Then part.Content.DecodeTo(buffer)
                Return buffer.ToArray()
            End Using
        End Function

        Private Function MimeBytes(mime As MimeMessage) As Byte()
            Using buffer As New MemoryStream()
                mime.WriteTo(buffer)
                Return buffer.ToArray()
            End Using
        End Function

        Private Function SafeFileName(name As String) As String
            If String.IsNullOrEmpty(name) Then Return "Untitled"
            For Each bad As Char In Path.GetInvalidFileNameChars().Concat(New Char() {"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c})
                name = name.Replace(bad, "_"c)
            Next
            Return name
        End Function

        ''' <summary>
        ''' The signed content of a signed message as a message of its own that shares the stored
        ''' message's folder, id and flags. An encrypted message raises: there is no key here.
        ''' </summary>
        Public Function ReadSignedContent(message As MessageData) As MessageData
            Dim stored As MessageData = message.Stored
            If Not stored.MessageClass.Equals("IPM.Note.SMIME.MultipartSigned", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("The message cannot be decrypted: no certificate with a private key for it is available.")
            End If
            Dim content As New MessageData(stored.Store)
            If stored.RawMime Is Nothing Then
                ' An MSG file: MsgReader opened the signed content when it was imported.
                content.Subject = stored.Subject
                content.SenderName = stored.SenderName
                content.SenderEmailAddress = stored.SenderEmailAddress
                content.Recipients.AddRange(stored.Recipients)
                content.SentOn = stored.SentOn
                content.ReceivedTime = stored.ReceivedTime
                content.Body = stored.Body
                content.HTMLBody = stored.HTMLBody
                content.Attachments.AddRange(stored.Attachments)
            Else
                Dim mime As MimeMessage
                Using buffer As New MemoryStream(stored.RawMime)
                    mime = MimeMessage.Load(buffer)
                End Using
                FillHeaders(content, mime)
                CollectContent(content, DirectCast(mime.Body, MultipartSigned)(0))
                FinishContent(content)
                content.ReceivedTime = stored.ReceivedTime
            End If
            content.Original = stored
            Return content
        End Function

        ''' <summary>
        ''' olMHTML, olMHTMLWithAddresses, olMHTMLNoHeaders: an MHTML file (header block with names,
        ''' with addresses, or none); olHTML: the same page, with names, as a plain HTML file.
        ''' </summary>
        Public Sub SaveAs(message As MessageData, path As String, type As Integer)
            Select Case type
                Case Redemption.rdoSaveAsType.olHTML
                    File.WriteAllText(path, HtmlPage(message, HeaderNames), New UTF8Encoding(False))
                Case Redemption.rdoSaveAsType.olMHTML
                    WriteMhtml(message, path, HeaderNames)
                Case Redemption.rdoSaveAsType.olMHTMLWithAddresses
                    WriteMhtml(message, path, HeaderAddresses)
                Case Redemption.rdoSaveAsType.olMHTMLNoHeaders
                    WriteMhtml(message, path, HeaderNone)
                ' Every other save type raises in this stub, olMSG and olTXT among them, whereas
                ' Redemption's SaveAs also writes MSG and plain text files.
                Case Else
                    Throw New ArgumentException("Save type " & type & " is not supported.")
            End Select
        End Sub

        ''' <summary>The header lines: From, Sent, To, Cc (only when there are Cc recipients), Subject.</summary>
        Private Function HeaderLines(message As MessageData, withAddresses As Boolean) As List(Of String)
            Dim lines As New List(Of String)
            lines.Add("From: " & MessageData.NameText(message.SenderName, message.SenderEmailAddress, withAddresses))
            lines.Add("Sent: " & message.SentOn.ToString("f", CultureInfo.CurrentCulture))
            lines.Add("To: " & message.RecipientList(1, withAddresses))
            Dim cc As String = message.RecipientList(2, withAddresses)
            If cc <> "" Then lines.Add("Cc: " & cc)
            lines.Add("Subject: " & message.Subject)
            Return lines
        End Function

        ''' <summary>The message as an HTML page: one paragraph per header line, then the body.</summary>
        Private Function HtmlPage(message As MessageData, headerStyle As Integer) As String
            Dim page As New StringBuilder()
            page.Append("<!DOCTYPE html>").Append(vbCrLf)
            page.Append("<html><head><meta charset=""utf-8""><title>").Append(WebUtility.HtmlEncode(message.Subject)).Append("</title></head>").Append(vbCrLf)
            page.Append("<body>").Append(vbCrLf)
            If headerStyle <> HeaderNone Then
                For Each line As String In HeaderLines(message, headerStyle = HeaderAddresses)
                    page.Append("<p>").Append(WebUtility.HtmlEncode(line)).Append("</p>").Append(vbCrLf)
                Next
            End If
            If message.HTMLBody <> "" Then
                Dim inner As Match = Regex.Match(message.HTMLBody, "<body[^>]*>(.*)</body>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                page.Append(If(inner.Success, inner.Groups(1).Value, message.HTMLBody)).Append(vbCrLf)
            Else
                For Each line As String In message.Body.Replace(vbCrLf, vbLf).Split(ChrW(10))
                    page.Append("<p>").Append(WebUtility.HtmlEncode(line)).Append("</p>").Append(vbCrLf)
                Next
            End If
            page.Append("</body></html>").Append(vbCrLf)
            Return page.ToString()
        End Function

        ''' <summary>An MHTML document: the page as its text/html part, with the inline images beside it.</summary>
        Private Sub WriteMhtml(message As MessageData, path As String, headerStyle As Integer)
            Dim html As New TextPart("html")
            html.SetText(Encoding.UTF8, HtmlPage(message, headerStyle))
            html.ContentTransferEncoding = ContentEncoding.QuotedPrintable

            Dim document As New MimeMessage()
            document.Subject = message.Subject
            document.Date = New DateTimeOffset(message.SentOn)
            If message.SenderEmailAddress <> "" Then document.From.Add(New MailboxAddress(message.SenderName, message.SenderEmailAddress))

            Dim related As New MultipartRelated()
            related.Root = html
            For Each attachment As AttachmentData In message.Attachments
                If attachment.Hidden Then
                    Dim image As New MimePart(attachment.ContentType)
                    image.ContentId = attachment.ContentId
                    image.ContentDisposition = New ContentDisposition(ContentDisposition.Inline)
                    image.FileName = attachment.FileName
                    image.Content = New MimeContent(New MemoryStream(attachment.Data))
                    image.ContentTransferEncoding = ContentEncoding.Base64
                    related.Add(image)
                End If
            Next
            If related.Count > 1 Then
                document.Body = related
            Else
                document.Body = html
            End If
            Using output As FileStream = File.Create(path)
                document.WriteTo(output)
            End Using
        End Sub

        ''' <summary>Prints the header lines (names) and the plain body on the default printer with lp.</summary>
        Public Sub PrintOut(message As MessageData)
            Dim text As New StringBuilder()
            For Each line As String In HeaderLines(message, False)
                text.Append(line).Append(vbLf)
            Next
            text.Append(vbLf).Append(message.Body.Replace(vbCrLf, vbLf)).Append(vbLf)

            Dim textFile As String = Path.Combine(Path.GetTempPath(), "rdo-print-" & Guid.NewGuid().ToString("N") & ".txt")
            File.WriteAllText(textFile, text.ToString(), New UTF8Encoding(False))
            Try
                Dim arguments As String = Quote(textFile)
                If message.Subject <> "" Then arguments = "-t " & Quote(message.Subject) & " " & arguments
                Dim start As New ProcessStartInfo("lp", arguments)
                start.UseShellExecute = False
                start.RedirectStandardOutput = True
                start.RedirectStandardError = True
                Using lp As Process = Process.Start(start)
                    Dim errors As String = lp.StandardError.ReadToEnd()
                    lp.StandardOutput.ReadToEnd()
                    lp.WaitForExit()
                    If lp.ExitCode <> 0 Then Throw New InvalidOperationException("lp refused the print job: " & errors.Trim())
                End Using
            Finally
                File.Delete(textFile)
            End Try
        End Sub

        Private Function Quote(value As String) As String
            Return """" & value.Replace("\", "\\").Replace("""", "\""") & """"
        End Function
    End Module

End Namespace
