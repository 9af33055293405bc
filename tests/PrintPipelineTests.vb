Imports System.IO
Imports AutoPrintPro.AutoPrintProShared
Imports Xunit

''' <summary>CPrintItem's print kinds, each from a rule to a job in CUPS.</summary>
Public Class PrintPipelineTests
    ''' <summary>
    ''' Builds an unsaved rule that prints attachments only. The filename filter defaults to every
    ''' file, and callers may change the rule before saving it.
    ''' </summary>
    Private Shared Function AttachmentsRule(host As Harness, Optional filter As String = "*.*") As CRule
        Dim rule = host.NewRule("Attachments")
        rule.WhatToPrintAttachmentsWanted = True
        rule.WhatToPrintAttachmentsFilter = filter
        Return rule
    End Function

    ''' <summary>
    ''' Expects an even number of arguments in the order name, bytes, name, bytes. A repeated name
    ''' makes Dictionary.Add throw.
    ''' </summary>
    Private Shared Function Files(ParamArray namesAndBytes As Object()) As Dictionary(Of String, Byte())
        Dim result As New Dictionary(Of String, Byte())
        For i = 0 To namesAndBytes.Length - 1 Step 2
            result.Add(CStr(namesAndBytes(i)), CType(namesAndBytes(i + 1), Byte()))
        Next
        Return result
    End Function

    ''' <summary>A message file (EML) whose own attachment is the given PDF.</summary>
    Private Shared Function MailWithPdf(pdf As Byte()) As String
        ' The PDF is base64-encoded as the second part of a multipart/mixed body, after a short
        ' text part, and marked as an attachment.
        Return "From: Inner <inner@example.com>" & vbCrLf & "Subject: Inner" & vbCrLf & "MIME-Version: 1.0" & vbCrLf &
            "Content-Type: multipart/mixed; boundary=""i1""" & vbCrLf & vbCrLf & "--i1" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "inner body" & vbCrLf &
            "--i1" & vbCrLf & "Content-Type: application/pdf; name=""inner.pdf""" & vbCrLf & "Content-Disposition: attachment; filename=""inner.pdf""" & vbCrLf &
            "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & Convert.ToBase64String(pdf) & vbCrLf & "--i1--" & vbCrLf
    End Function

    ''' <summary>
    ''' The Print command sent through YSSendMessage answers with the strings "True" or "False". The
    ''' rule named in the message supplies the page range sent to CUPS.
    ''' </summary>
    <Fact>
    Public Sub PrintMessagePrintsThePdfByTheRuleAndAnswers()
        Using host As New Harness()
            ' The rule name contains an ampersand and spaces. It is passed verbatim after
            ' "UsingRule:" in the semicolon-separated message.
            Dim rule = host.NewRule("PDF & more")
            ' Pages 2 to 3 of the 4-page PDF must arrive as page-ranges "2-3" on the job.
            rule.OptionsPDFPageFrom = 2
            rule.OptionsPDFPageTo = 3
            host.SaveRules(rule)
            Dim pdf As String = host.MakePdf("four pages.pdf", 4)
            host.Start()

            Assert.Equal("True", host.TheModule.YSSendMessage("Print:" & pdf & ";UsingRule:PDF & more"))
            Dim job = host.Jobs(1)(0)
            ' The job's bytes equal the file's bytes. The PDF is sent unchanged, and the page
            ' choice travels only as a job attribute.
            Assert.Equal(File.ReadAllBytes(pdf), job.Document)
            Assert.Equal("2-3", job.Attribute("page-ranges"))
            ' The job must target the harness printer, seen as the end of job-printer-uri.
            Assert.EndsWith("/printers/" & Harness.Printer, job.Attribute("job-printer-uri"))

            ' A path to a file that does not exist gives "False" rather than an exception.
            Assert.Equal("False", host.TheModule.YSSendMessage("Print:" & host.Work & "missing.pdf;UsingRule:PDF & more"))
        End Using
    End Sub

    ''' <summary>
    ''' Both the PDF and the PNG reach CUPS unchanged and in attachment order. The rule's image
    ''' options are also written to the shared settings, where the checks read them back as strings.
    ''' </summary>
    <Fact>
    Public Sub PdfAndImageAttachmentsPrintThroughTheHelper()
        Using host As New Harness()
            Dim rule = AttachmentsRule(host)
            ' Vertical position 2 and scaling 1 must show up afterwards as the settings "2" and
            ' "1".
            rule.OptionsImagePagePositionVertical = 2
            rule.OptionsImagePageScaling = 1
            host.SaveRules(rule)
            Dim pdfFile As String = host.MakePdf("a.pdf", 1)
            Dim pdf As Byte() = File.ReadAllBytes(pdfFile)
            Dim png As Byte() = Harness.MakePng()
            Dim mail = host.AddMail("Scans", attachments:=Files("scan.pdf", pdf, "photo.png", png))
            host.Start()

            host.NewItemEvent(mail)

            Dim jobs = host.Jobs(2)
            Assert.Equal(pdf, jobs(0).Document)
            Assert.Equal(png, jobs(1).Document)
            Assert.Equal("2", host.Setting("ImagePagePositionVertical"))
            Assert.Equal("1", host.Setting("ImagePageScaling"))
            ' After printing, WaitForFile on the source PDF must return True.
            Assert.True(AutoPrintProShared.Files.WaitForFile(pdfFile, "AutoPrintPro", "Auto Print Pro"))
        End Using
    End Sub

    ''' <summary>
    ''' A zip attachment is unpacked and each entry printed by its own type: the PDF as bytes, the
    ''' PNG found inside the inner zip, the log as text, and the PDF attached to the message file.
    ''' </summary>
    <Fact>
    Public Sub ZipAttachmentsPrintEachEntryByItsTypeAndNestedZips()
        Using host As New Harness()
            host.SaveRules(AttachmentsRule(host))
            Dim pdf As Byte() = File.ReadAllBytes(host.MakePdf("a.pdf", 1))
            Dim png As Byte() = Harness.MakePng()
            Dim inner As Byte() = Harness.MakeZip(Files("photo.png", png))
            ' The jobs are expected in the order the entries are listed here: scan.pdf, then
            ' inner.zip's photo, then notes.log, then forwarded.eml's attachment.
            Dim mail = host.AddMail("Zipped", attachments:=Files("bundle.zip", Harness.MakeZip(Files("scan.pdf", pdf, "inner.zip", inner,
                "notes.log", Harness.Bytes("log lines"), "forwarded.eml", Harness.Bytes(MailWithPdf(pdf))))))
            host.Start()

            host.NewItemEvent(mail)

            Dim jobs = host.Jobs(4)
            Assert.Equal(pdf, jobs(0).Document)
            Assert.Equal(png, jobs(1).Document)
            Assert.Equal("log lines", jobs(2).Text)
            ' The fourth job is the PDF carried inside the forwarded message, not the message's
            ' own body text.
            Assert.Equal(pdf, jobs(3).Document)
        End Using
    End Sub

    ''' <summary>
    ''' Three mails produce one job in all. The "*.pdf" filter drops the first mail's PNG, the
    ''' exceptions list drops the second mail's only file, and the inline PDF shown by the HTML is
    ''' not printed as an attachment.
    ''' </summary>
    <Fact>
    Public Sub TheFilterTheExceptionsListAndInlineImagesChooseTheAttachments()
        Using host As New Harness()
            host.SaveRules(AttachmentsRule(host, "*.pdf"))
            Dim pdf As Byte() = File.ReadAllBytes(host.MakePdf("a.pdf", 1))
            Dim first = host.AddMail("Scans", attachments:=Files("scan.pdf", pdf, "photo.png", Harness.MakePng()))
            Dim second = host.AddMail("More scans", attachments:=Files("private-scan.pdf", pdf))
            ' The PDF part has Content-Disposition inline and a Content-ID that the HTML refers
            ' to. It is skipped even though its name fits "*.pdf".
            Dim inline = host.AddEml("From: sam@example.com" & vbCrLf & "Subject: Logo" & vbCrLf & "MIME-Version: 1.0" & vbCrLf &
                "Content-Type: multipart/related; boundary=""r1""" & vbCrLf & vbCrLf & "--r1" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf &
                "<p>Our logo <img src=""cid:logo1""></p>" & vbCrLf & "--r1" & vbCrLf & "Content-Type: application/pdf; name=""logo.pdf""" & vbCrLf &
                "Content-ID: <logo1>" & vbCrLf & "Content-Disposition: inline; filename=""logo.pdf""" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf &
                Convert.ToBase64String(pdf) & vbCrLf & "--r1--" & vbCrLf)
            ' The exceptions list is semicolon-separated with wildcards. "private*" matches
            ' "private-scan.pdf", so that PDF is skipped although the filter accepts it.
            host.Setting("ExceptionsList") = "private*; *.exe"
            host.Start()

            host.NewItemEvent(first)
            host.NewItemEvent(second)
            host.NewItemEvent(inline)

            ' The single job is the first mail's scan.pdf.
            Assert.Equal(pdf, host.Jobs(1)(0).Document)
        End Using
    End Sub

    ''' <summary>
    ''' With PrintWithOutlook set to "0", the email goes through Word. The header is removed, the
    ''' mailbox owner's name is on top, page numbers are added, pages 1 to 2 of the odd set are
    ''' printed, and two copies are made.
    ''' </summary>
    <Fact>
    Public Sub EmailThroughWordDropsTheHeaderAndPutsTheOwnerOnTop()
        ' The name given to the harness is the one that must appear as the first printed line.
        Using host As New Harness("Olivia Owner")
            host.Setting("PrintWithOutlook") = "0"
            host.Setting("NumberOfCopies") = "2"
            Dim printerSettings As New CPrinterSettings()
            ' CheckPrinterSetup stores the printer's settings before the print, so NumberOfCopies
            ' "2" can surface as the job's copies attribute.
            printerSettings.CheckPrinterSetup(Harness.Printer)
            Dim rule = host.NewRule("Email")
            rule.WhatToPrintEmailWanted = True
            rule.OptionsRemoveEmailHeaderWanted = True
            rule.OptionsMailboxOwnerNameWanted = True
            rule.OptionsAddPageNumbersToEmailsWanted = True
            rule.OptionsEmailPageFrom = 1
            rule.OptionsEmailPageTo = 2
            ' Page type 1 is expected to become page-set "odd" on the job.
            rule.OptionsEmailPageTypes = 1
            rule.SettingsSetCategoryWhenSuccessfullyPrinted = "Printed"
            host.SaveRules(rule)
            ' 150 paragraphs separated by blank lines make the body run past one page, so a "Page
            ' 2" number must appear.
            Dim mail = host.AddMail("Long letter", String.Join(vbCrLf & vbCrLf, Enumerable.Range(1, 150).Select(Function(n) "Paragraph " & n)))
            host.Start()

            host.NewItemEvent(mail)

            Dim job = host.Jobs(1)(0)
            ' Splitting on CR, LF and form feed, trimming, and dropping empty pieces gives the
            ' printed lines. The owner's name must be the very first non-empty one.
            Dim lines = job.Text.Split({vbCr, vbLf, vbFormFeed}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()).ToList()
            Assert.Equal("Olivia Owner", lines(0))
            Assert.DoesNotContain(lines, Function(l) l.StartsWith("From:") OrElse l.StartsWith("Subject:"))
            Assert.Contains("Paragraph 150", lines)
            Assert.Contains(lines, Function(l) l.Contains("Page 2"))
            Assert.Equal("1-2", job.Attribute("page-ranges"))
            Assert.Equal("odd", job.Attribute("page-set"))
            Assert.Equal("2", job.Attribute("copies"))
            ' The categories equal only "Printed", since the mail started with none.
            Assert.Equal("Printed", mail.Categories)
        End Using
    End Sub

    ''' <summary>
    ''' With the rule's HTML method set to "Word", a .docx and an .html attachment each become a job
    ''' whose text holds the document's words, in attachment order.
    ''' </summary>
    <Fact>
    Public Sub DocumentAttachmentsPrintTheirTextThroughWord()
        Using host As New Harness()
            Dim rule = AttachmentsRule(host)
            rule.OptionsHTMLPrintMethod = "Word"
            host.SaveRules(rule)
            ' A zip holding only word/document.xml with a single run of text is enough for the
            ' contract text to be printed.
            Dim docx As Byte() = Harness.MakeZip(Files("word/document.xml", Harness.Bytes(
                "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:r><w:t>Contract text</w:t></w:r></w:p></w:body></w:document>")))
            Dim html As Byte() = Harness.Bytes("<html><body><p>Menu of the day</p></body></html>")
            Dim mail = host.AddMail("Documents", attachments:=Files("contract.docx", docx, "menu.html", html))
            host.Start()

            host.NewItemEvent(mail)

            Dim jobs = host.Jobs(2)
            Assert.Contains("Contract text", jobs(0).Text)
            Assert.Contains("Menu of the day", jobs(1).Text)
        End Using
    End Sub

    ''' <summary>
    ''' With OptionsExcelWorksheetsToPrint at -1, the workbook job holds the third sheet "Gamma" but
    ''' not the first sheet "Alpha". The slides come out as a PDF, the .pub job names the file, and
    ''' the .log prints as text.
    ''' </summary>
    <Fact>
    Public Sub OtherAttachmentKindsPrintThroughTheirPrograms()
        Using host As New Harness()
            Dim rule = AttachmentsRule(host)
            rule.OptionsExcelWorksheetsToPrint = -1
            host.SaveRules(rule)
            Dim xlsx As Byte() = Harness.MakeZip(Files("xl/workbook.xml", Harness.Bytes(
                "<workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheets><sheet name=""Alpha"" sheetId=""1""/><sheet name=""Beta"" sheetId=""2""/><sheet name=""Gamma"" sheetId=""3""/></sheets></workbook>")))
            ' The .pptx holds two empty slide parts. Its job is recognised only by the "%PDF"
            ' start of its text.
            Dim pptx As Byte() = Harness.MakeZip(Files("ppt/slides/slide1.xml", Harness.Bytes("<p:sld/>"), "ppt/slides/slide2.xml", Harness.Bytes("<p:sld/>")))
            ' The .pub attachment holds three bytes of text, so its job is checked only for the
            ' file name.
            Dim mail = host.AddMail("Office", attachments:=Files("book.xlsx", xlsx, "deck.pptx", pptx, "flyer.pub", Harness.Bytes("pub"), "notes.log", Harness.Bytes("log lines")))
            host.Start()

            host.NewItemEvent(mail)

            Dim jobs = host.Jobs(4)
            Assert.Contains("Gamma", jobs(0).Text)
            Assert.DoesNotContain("Alpha", jobs(0).Text)
            Assert.StartsWith("%PDF", jobs(1).Text)
            Assert.Contains("flyer.pub", jobs(2).Text)
            Assert.Equal("log lines", jobs(3).Text)
        End Using
    End Sub

    ''' <summary>
    ''' A forwarded .eml attachment produces a job for its own PDF attachment.
    ''' </summary>
    <Fact>
    Public Sub AttachedMessagesPrintWithTheirOwnAttachments()
        Using host As New Harness()
            host.SaveRules(AttachmentsRule(host))
            Dim pdf As Byte() = File.ReadAllBytes(host.MakePdf("a.pdf", 1))
            Dim mail = host.AddMail("Forwarded", attachments:=Files("forwarded.eml", Harness.Bytes(MailWithPdf(pdf))))
            host.Start()

            host.NewItemEvent(mail)

            Assert.Equal(pdf, host.Jobs(1)(0).Document)
        End Using
    End Sub
End Class
