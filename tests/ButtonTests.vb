Imports Xunit

''' <summary>The five toolbar buttons on the current folder and its selection.</summary>
Public Class ButtonTests
    ''' <summary>
    ''' Button 1 should print only the two unread mails, mark both read, report the count and return
    ''' the engine status to Ready. Jobs(2) lists the new CUPS jobs in ascending job id, so finding
    ''' the second mail's body in texts(0) means the newest unread mail is printed first.
    ''' </summary>
    <Fact>
    Public Sub PrintAllPrintsTheUnreadItemsMarksThemReadAndReportsTheCount()
        Using host As New Harness()
            Dim first = host.AddMail("First", "first body")
            Dim read = host.AddMail("Read", "read body")
            ' The mail is made read and saved before Start, so the unread-only print skips it and
            ' two jobs are expected, not three.
            read.UnRead = False
            read.Save()
            Dim second = host.AddMail("Second", "second body")
            host.Start()

            host.Button(1)

            Dim texts = host.Jobs(2).Select(Function(job) job.Text).ToList()
            Assert.Contains("second body", texts(0))
            Assert.Contains("first body", texts(1))
            Assert.False(first.UnRead)
            Assert.False(second.UnRead)
            Assert.Contains("Successfully printed 2 emails", host.Dialogs)
            ' The last queue message, with its "EngineQueue: " prefix cut off, must show the
            ' module back at Ready once the batch ends.
            Assert.Equal("AutoPrintPro; Status:Ready", host.Engine.QueueMessages.Last().Substring("EngineQueue: ".Length))
        End Using
    End Sub

    ''' <summary>
    ''' The rule carries the retry button's tag, so button 2 uses its failure and success
    ''' categories.
    ''' </summary>
    <Fact>
    Public Sub RetryPrintsOnlyItemsWithTheFailureCategoryAndRemovesIt()
        Using host As New Harness()
            Dim retry = host.NewRule("Retry Printing (toolbar button)")
            retry.WhatToPrintEmailWanted = True
            retry.SettingsSetCategoryWhenFailureToPrint = "Failed"
            retry.SettingsSetCategoryWhenSuccessfullyPrinted = "Printed"
            host.SaveRules(retry)
            Dim failed = host.AddMail("Failed before", "retry me")
            failed.Categories = "Failed"
            failed.Save()
            Dim other = host.AddMail("Other", "leave me")
            host.Start()

            host.Button(2)

            Assert.Contains("retry me", host.Jobs(1)(0).Text)
            ' Comparing the whole Categories string checks that "Failed" was removed, not just
            ' that "Printed" was added.
            Assert.Equal("Printed", failed.Categories)
            ' The other mail never had the failure category, so it must stay unprinted and
            ' uncategorised.
            Assert.Equal("", other.Categories)
            Assert.Contains("Successfully printed 1 emails", host.Dialogs)
        End Using
    End Sub

    ''' <summary>
    ''' Jobs counts every job since the harness started, so the counts add up. Button 3 makes one
    ''' job. Button 4 adds two, the email and then the PDF, for 3 in all, and Skip(1) drops the
    ''' first. Button 5 adds one more for 4, and Skip(3) leaves only that one.
    ''' </summary>
    <Fact>
    Public Sub SelectionButtonsPrintTheEmailBothOrTheAttachments()
        Using host As New Harness()
            Dim pdf As Byte() = IO.File.ReadAllBytes(host.MakePdf("report.pdf", 1))
            Dim mail = host.AddMail("With report", "see attached", attachments:=New Dictionary(Of String, Byte()) From {{"report.pdf", pdf}})
            host.Start()

            host.Button(3, mail)
            Dim emailOnly = host.Jobs(1)
            Assert.Contains("see attached", emailOnly(0).Text)

            host.Button(4, mail)
            Dim both = host.Jobs(3).Skip(1).ToList()
            Assert.Contains("see attached", both(0).Text)
            ' The spooled document must equal the PDF's bytes exactly, so the attachment reaches
            ' CUPS unchanged.
            Assert.Equal(pdf, both(1).Document)

            host.Button(5, mail)
            Dim attachmentOnly = host.Jobs(4).Skip(3).ToList()
            Assert.Equal(pdf, attachmentOnly(0).Document)
        End Using
    End Sub

    ''' <summary>
    ''' With the prompt turned on and Answer set to "No", the watcher thread clicks No on the
    ''' question.
    ''' </summary>
    <Fact>
    Public Sub DeclinedPromptPrintsNothing()
        Using host As New Harness()
            host.Setting("PromptBeforeFolderPrintingWanted") = "True"
            host.Answer = "No"
            Dim mail = host.AddMail("Not now")
            host.Start()

            host.Button(1)

            ' Only the question is recorded; a success message after it would make this list
            ' longer.
            Assert.Equal({"Do you want to print all UNREAD emails and attachments in this folder?"}, host.Dialogs)
            ' NothingPrinted waits three seconds and then expects zero new jobs.
            host.NothingPrinted()
            Assert.True(mail.UnRead)
            ' The status still goes back to Ready after the user declines.
            Assert.Equal("AutoPrintPro; Status:Ready", host.Engine.QueueMessages.Last().Substring("EngineQueue: ".Length))
        End Using
    End Sub
End Class
