Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>New mail in a watched folder (YSItemEvent): rules by folder and conditions, and what follows a print.</summary>
Public Class NewMailTests
    ''' <summary>
    ''' Registry key under the current user where Word keeps its options. The failure test deletes
    ''' it before the run, then reads CheckSpellingAsYouType back afterwards to see that the user's
    ''' Word options were put back.
    ''' </summary>
    Private Const WordOptionsKey As String = "Software\Microsoft\Office\16.0\Word\Options"

    ''' <summary>
    ''' One rule drives the whole success path: the failure category is swapped for the success one,
    ''' the mail is marked read and moved. Raising the same mail again must then print nothing more.
    ''' </summary>
    <Fact>
    Public Sub MatchingMailIsPrintedOnceMarkedAndMoved()
        Using host As New Harness()
            ' The target folder is created before the rule is saved, so its EntryID and StoreID
            ' already exist when the rule stores them.
            Dim done = host.Inbox.Folders.Add("Done")
            Dim rule = host.NewRule("Orders")
            rule.WhatToPrintEmailWanted = True
            rule.SettingsSetCategoryWhenSuccessfullyPrinted = "Printed"
            rule.SettingsSetCategoryWhenFailureToPrint = "Failed"
            rule.OptionsMarkEmailAsReadWanted = True
            rule.OptionsMoveToFolderWanted = True
            rule.OptionsMoveToFolderName = "Done"
            ' The rule holds the folder by name and also by EntryID and StoreID, so the move can
            ' find the exact folder.
            rule.OptionsMoveToFolderEntryId = done.EntryID
            rule.OptionsMoveToFolderStoreId = done.StoreID
            host.SaveRules(rule)
            Dim mail = host.AddMail("Order 42", "Two boxes of paper")
            ' The mail starts with the failure category already on it. The later check can then
            ' show that a good print drops that category but keeps an unrelated one such as
            ' Urgent.
            mail.Categories = "Urgent;Failed"
            ' Saving stores the categories on the item before the add-in starts, so the event sees
            ' them as stored state.
            mail.Save()
            ' Start comes after the rules and the mail are in place. Each event is then raised by
            ' hand, so the test controls when processing happens.
            host.Start()

            host.NewItemEvent(mail)

            Assert.Contains("Two boxes of paper", host.Jobs(1)(0).Text)
            ' An empty Inbox shows the mail was moved, not copied.
            Assert.Equal(0, host.Inbox.Items.Count)
            ' Outlook collections are 1-based, so Item(1) is the first and only mail in the target
            ' folder.
            Dim moved As Outlook.MailItem = done.Items.Item(1)
            ' "Urgent;Failed" becomes "Urgent;Printed": the failure category is removed, the
            ' remaining one keeps its place, and the success category is appended.
            Assert.Equal("Urgent;Printed", moved.Categories)
            Assert.False(moved.UnRead)
            ' Each queue message is split on semicolons and its second field is trimmed. The
            ' statuses must appear in exactly this order: Processing, Busy, Done, Ready.
            Assert.Equal({"Status:Processing", "Status:Busy", "Status:Done", "Status:Ready"},
                         host.Engine.QueueMessages.Select(Function(m) m.Split(";"c)(1).Trim()))

            ' The second event uses the same item, which now sits in the target folder and is
            ' already printed. No job may be added beyond the first one.
            host.NewItemEvent(mail)
            host.NothingPrinted(1)
        End Using
    End Sub

    ''' <summary>
    ''' On the failure path, an attachment that cannot be printed sets only the failure category.
    ''' The mail stays unread, and the category change is still saved on the item.
    ''' </summary>
    <Fact>
    Public Sub MailThatFailsToPrintKeepsTheFailureCategoryAndStaysUnread()
        Using host As New Harness()
            Dim rule = host.NewRule("Attachments")
            rule.WhatToPrintAttachmentsWanted = True
            rule.WhatToPrintAttachmentsFilter = "*.*"
            rule.SettingsSetCategoryWhenFailureToPrint = "Failed"
            host.SaveRules(rule)
            ' The .docx holds plain text bytes rather than a real document, so opening it for
            ' printing cannot succeed.
            Dim mail = host.AddMail("Broken", attachments:=New Dictionary(Of String, Byte()) From {{"broken.docx", Harness.Bytes("not a document")}})
            ' Passing False lets DeleteSubKeyTree run even when the key is absent. Clearing the
            ' cached Word setting makes the add-in build it again on Start.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(WordOptionsKey, False)
            AutoPrintProShared.GlobalShared.m_WordSetting = Nothing
            host.Start()
            ' The loop polls every 100 ms for at most 10 seconds until the rebuilt setting reports
            ' check-spelling-as-you-type as on. The test goes on either way once the deadline
            ' passes.
            Dim deadline As Date = Now.AddSeconds(10)
            While Not AutoPrintProShared.GlobalShared.m_WordSetting.wordAppOptionsCheckSpellingAsYouType AndAlso Now < deadline
                Threading.Thread.Sleep(100)
            End While

            host.NewItemEvent(mail)

            host.NothingPrinted()
            ' The categories equal exactly "Failed", so no success category was added alongside
            ' it.
            Assert.Equal("Failed", mail.Categories)
            Assert.True(mail.UnRead)
            ' Saved being True means the category change was written to the item, not left
            ' pending.
            Assert.True(mail.Saved)
            ' Word was started for the document: it is closed and the user's options are put back.
            Assert.Equal(1, Microsoft.Win32.Registry.CurrentUser.OpenSubKey(WordOptionsKey).GetValue("CheckSpellingAsYouType"))
        End Using
    End Sub

    ''' <summary>
    ''' Three mails are checked against two rules whose conditions replace "all mail". The first
    ''' mail matches neither rule, the second matches the subject rule, and the third matches the
    ''' address rule. Jobs come out in event order.
    ''' </summary>
    <Fact>
    Public Sub ConditionsChooseTheMailToPrint()
        Using host As New Harness()
            Dim bySubject = host.NewRule("Subject")
            bySubject.ConditionTypeAllWanted = False
            bySubject.ConditionTypeSubjectWanted = True
            ' "*invoice*" must match the subject "Your INVOICE 7", so the subject match ignores
            ' letter case.
            bySubject.ConditionSubjectValue = "*invoice*"
            bySubject.WhatToPrintEmailWanted = True
            ' This rule sets three conditions at once: To, sender name and sender address. The
            ' third mail, added with no sender argument, must satisfy them with the harness's
            ' default sender.
            Dim byAddresses = host.NewRule("Addresses")
            byAddresses.ConditionTypeAllWanted = False
            byAddresses.ConditionTypeToWanted = True
            byAddresses.ConditionToValue = "orders@example.com"
            byAddresses.ConditionTypeSenderNameWanted = True
            ' The sender-name value mixes a literal prefix with a trailing wildcard.
            byAddresses.ConditionSenderNameValue = "sam s*"
            byAddresses.ConditionTypeSenderAddressWanted = True
            byAddresses.ConditionSenderAddressValue = "@example.com"
            byAddresses.WhatToPrintEmailWanted = True
            host.SaveRules(bySubject, byAddresses)
            ' This mail's sender domain and subject fit neither rule.
            Dim neither = host.AddMail("Hello", "first", "Someone <someone@example.org>")
            Dim invoice = host.AddMail("Your INVOICE 7", "second", "Someone <someone@example.org>")
            Dim order = host.AddMail("Hello again", "third")
            host.Start()

            host.NewItemEvent(neither)
            host.NewItemEvent(invoice)
            host.NewItemEvent(order)

            ' The invoice mail's body is expected first and the third mail's second, following the
            ' order in which the events were raised.
            Dim texts = host.Jobs(2).Select(Function(job) job.Text).ToList()
            Assert.Contains("second", texts(0))
            Assert.Contains("third", texts(1))
            ' A mail that no rule matched is left untouched: still unread and with no categories.
            Assert.True(neither.UnRead)
            Assert.Equal("", neither.Categories)
        End Using
    End Sub

    ''' <summary>
    ''' Listing "IPM.Note" in FormsList skips ordinary mail, even under a catch-all rule.
    ''' </summary>
    <Fact>
    Public Sub MessageClassesInTheFormsListAreSkipped()
        Using host As New Harness()
            host.SaveRules(host.NewRule("All"))
            ' Entries are separated by "; " with a space. " IPM.Note" must still match the mail's
            ' message class, so entries are compared without the surrounding space.
            host.Setting("FormsList") = "Custom; IPM.Note"
            Dim mail = host.AddMail("Form mail")
            host.Start()

            host.NewItemEvent(mail)

            host.NothingPrinted()
        End Using
    End Sub

    ''' <summary>
    ''' For a multipart/signed message, the printed text comes from the signed text part, not from
    ''' the signature part.
    ''' </summary>
    <Fact>
    Public Sub SignedMailPrintsItsContent()
        Using host As New Harness()
            Dim rule = host.NewRule("All")
            rule.WhatToPrintEmailWanted = True
            host.SaveRules(rule)
            ' The signature part's payload is never checked. Only the words of the text part must
            ' reach the job.
            Dim signed = host.AddEml(
                "From: Sam Sender <sam@example.com>" & vbCrLf & "To: orders@example.com" & vbCrLf & "Subject: Signed order" & vbCrLf &
                "MIME-Version: 1.0" & vbCrLf &
                "Content-Type: multipart/signed; protocol=""application/pkcs7-signature""; micalg=sha-256; boundary=""s1""" & vbCrLf & vbCrLf &
                "--s1" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "The signed words" & vbCrLf &
                "--s1" & vbCrLf & "Content-Type: application/pkcs7-signature; name=smime.p7s" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf &
                "AAAA" & vbCrLf & "--s1--" & vbCrLf)
            host.Start()

            host.NewItemEvent(signed)

            Assert.Contains("The signed words", host.Jobs(1)(0).Text)
        End Using
    End Sub
End Class
