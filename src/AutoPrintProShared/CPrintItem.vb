Imports System.Runtime.InteropServices
Imports System.Text
Imports Redemption
Imports C1.C1Zip
Imports ElnetoInterfaceEngine
Imports ElnetoShared
Imports ElnetoRegistration
Imports System.Windows.Forms

Namespace AutoPrintProShared
''' <summary>
''' Prints one Outlook message and its attached files, following the options in ProcessInfo.Rule.
''' PrintItem is the entry point. It records the default printer, prints the body, and saves each
''' wanted attachment to the user temp folder under a unique name. It then passes each file to a
''' printer method chosen by its extension and finally restores the printer. Word printing runs
''' between OpenWord and CloseWord inside PrintDOC. PDF, image and PowerPoint output goes to an
''' external helper executable, driven by an XML request file plus registry settings. ZIP files and
''' attached mails recurse into PrintZip and PrintItemAttachment.
''' </summary>
Public Class CPrintItem
    Private WithEvents m_ie As WebBrowser
    Public Const m_prefPageNumberPosition As String = "PageNumberPosition"
    Public Const m_prefPageNumberAlignment As String = "PageNumberAlignment"
    ''' <summary>
    ''' Win32 access mask built from standard-rights-required (&amp;HF0000), synchronize
    ''' (&amp;H100000) and all specific rights (&amp;HFFF), which gives &amp;H1F0FFF.
    ''' </summary>
    Private Const PROCESS_ALL_ACCESS As Int32 = &HF0000 + &H100000 + &HFFF
    ''' <summary>
    ''' The MAPI recipient class for a primary (To) recipient.
    ''' </summary>
    Private Const MAPI_TO As Int32 = 1
    ''' <summary>
    ''' ShellExecute signals failure with a return value of 32 or less. These are the codes that
    ''' GetFileError turns into readable text; any value above 32 means the operation started.
    ''' </summary>
    Private Const SE_ERR_FNF As Int32 = 2
    Private Const SE_ERR_PNF As Int32 = 3
    Private Const SE_ERR_ACCESSDENIED As Int32 = 5
    Private Const SE_ERR_OOM As Int32 = 8
    Private Const SE_ERR_DLLNOTFOUND As Int32 = 32
    Private Const SE_ERR_SHARE As Int32 = 26
    Private Const SE_ERR_ASSOCINCOMPLETE As Int32 = 27
    Private Const SE_ERR_DDETIMEOUT As Int32 = 28
    Private Const SE_ERR_DDEFAIL As Int32 = 29
    Private Const SE_ERR_DDEBUSY As Int32 = 30
    Private Const SE_ERR_NOASSOC As Int32 = 31
    Private Const ERROR_BAD_FORMAT As Int32 = 11
    Private m_tempPath As String
    ''' <summary>
    ''' Late-bound print object. Teardown calls FinishPrinting on it when it is set, so any object
    ''' stored here must expose that member.
    ''' </summary>
    Private m_printPDF As Object
    ''' <summary>
    ''' Name of the system default printer, captured by StoreDefaultPrinter. RestoreDefaultPrinter
    ''' puts it back only when it is non-empty and differs from the current default.
    ''' </summary>
    Private m_originalDefaultPrinter As String
    ''' <summary>
    ''' Word instance owned by this object for the span of one PrintDOC call. OpenWord creates it
    ''' and CloseWord quits and releases it, so ChangeMargins and PrependAccountName depend on it
    ''' being live.
    ''' </summary>
    Private m_myWordApp As Microsoft.Office.Interop.Word.Application
    ''' <summary>
    ''' Per-job state. The caller fills Rule, olApp, RdoSession and RDOMail before calling
    ''' PrintItem, and the print methods write HasPrinted, success, PrintFileName and
    ''' AttachmentEmail back. Because this is a field of a value type rather than a property, a
    ''' statement such as ProcessInfo.HasPrinted = True changes this instance's copy in place.
    ''' </summary>
    Public ProcessInfo As PassProccesStut

    ''' <summary>
    ''' Value type that bundles everything one print job needs. Copying it copies the fields, while
    ''' the COM and rule references inside still point at the same objects.
    ''' </summary>
    Public Structure PassProccesStut
        Dim Rule As CRule
        Dim PrintFileName As String
        Dim Engine As IEngineAPI
        Dim olApp As Microsoft.Office.Interop.Outlook.Application
        Dim RdoSession As RDOSession
        Dim RDOMail As RDOMail
        ''' <summary>
        ''' When True, the rule's email and attachment filters are bypassed. The registry exceptions
        ''' list still vetoes matching attachment names in both PrintItem and PrintItemAttachment.
        ''' </summary>
        Dim PrintEverything As Boolean
        Dim LangStrings As Dictionary(Of String, String)
        ''' <summary>
        ''' Set by PrintItem from its final print result and by PrintPDF from the helper's error
        ''' flag.
        ''' </summary>
        Dim success As Boolean
        ''' <summary>
        ''' Set True as soon as a print path is attempted, whatever the outcome. It records that
        ''' something was sent, not that it printed.
        ''' </summary>
        Dim HasPrinted As Boolean
        Dim PrintPDF As Boolean
        ''' <summary>
        ''' Holds the mail most recently rebuilt from an attached .msg, .eml or .tnef file before it
        ''' is printed.
        ''' </summary>
        Dim AttachmentEmail As RDOMail
        Dim ErrorText As String
    End Structure

    ''' <summary>
    ''' Teardown for the Word instance, the browser reference and the late-bound print object. On
    ''' Error Resume Next lets every step run even if a COM call fails. Word is quit only when it
    ''' has no open documents, so an instance still holding documents keeps running, but this object
    ''' drops its reference either way.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        On Error Resume Next

        If m_myWordApp IsNot Nothing Then
            If m_myWordApp.Documents.Count = 0 Then
                m_myWordApp.Quit(False)
                ElnetoShared.CYSUtil.YSUtil_DestroyComObject(m_myWordApp)
                WriteToLog("Terminate", "Released Word App")
            End If

            m_myWordApp = Nothing
        End If

        m_ie = Nothing

        If m_printPDF IsNot Nothing Then
            m_printPDF.FinishPrinting()
            m_printPDF = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Runs the teardown. Callers invoke it explicitly once printing is finished, to quit Word and
    ''' finish m_printPDF.
    ''' </summary>
    Public Sub Dispose()
        Class_Terminate_Renamed()
    End Sub

    ''' <summary>
    ''' Entry point for one job. It prints the body if wanted, then each attachment that passes the
    ''' rule filter and the exceptions list, and returns the result of the most recent print
    ''' attempt. A failed attachment is logged and skipped; a failed body ends the call with False.
    ''' The attribute keeps this method as its own unoptimized frame. On an untrapped error the
    ''' handler shows the current debugSection stage in a message box and the function returns
    ''' False.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function PrintItem() As Boolean
        On Error GoTo Err_Handler

        Dim myRealAttachments As CRealAttachments
        Dim j As Integer
        Dim myAttachment As Redemption.RDOAttachment
        Dim myFileName As String
        Dim myTempPath As String
        Dim strPath As String
        Dim myQuestion As MsgBoxResult
        Dim i As Integer
        Dim myNewFileName As String
        Dim myFileExtension As String
        Dim retval2 As Boolean
        Dim tempString As String
        Dim myBodyFormat As String
        Dim changeMarginsWanted As Boolean
        Dim iMargin As Integer
        Dim printSuccess As Boolean
        Dim strPathName As String
        Dim intDot As Integer
        Dim fileExt1 As String
        Dim fileExt As String
        Dim printAttachment As Boolean
        Dim myResult1 As Integer
        Dim printAttachmentsResult As Boolean
        Dim errorstring As String
        Dim nextLocationName As String
        Dim nextFileName As String
        Dim wantPrinting As Boolean
        Dim printEverything As Boolean
        Dim retval2x As Boolean
        Dim debugSection As Integer
        Dim filesToDelete As System.Collections.ArrayList
        Dim DoPrintingWithOutlook As Integer
        Dim newAtt As Redemption.RDOMail
        Dim newOlMail As Microsoft.Office.Interop.Outlook.MailItem
        Dim myPrintEmailsFileName As String = String.Empty

        StoreDefaultPrinter()
        ' debugSection marks the stage reached, and the error handler reports it as "line". The
        ' numbers are stage labels, not source lines, and they do not always rise in order.
        debugSection = 1
        tempString = ""
        printSuccess = False
        retval2 = False

        ' A missing mail is only logged here. The first member access on it later raises, and the
        ' error handler reports the stage.
        If ProcessInfo.RDOMail Is Nothing Then
            WriteToLog("PrintItem", "Print Candidate: Nothing")
        End If

        debugSection = 4
        ' PrintEverything overrides the rule's choice about printing the message body.
        If ProcessInfo.PrintEverything Then
            wantPrinting = True
        Else
            wantPrinting = ProcessInfo.Rule.WhatToPrintEmailWanted
        End If


        debugSection = 6

        If wantPrinting Then

            debugSection = 8
            ' Registry setting read with a default of 0. Any nonzero value makes Outlook print the
            ' message itself instead of using the Word route below.
            DoPrintingWithOutlook = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PrintWithOutlook", 0)
            If DoPrintingWithOutlook Then
                ' Outlook route: no temp file is written, so myPrintEmailsFileName stays empty and
                ' the later Pause call runs its fixed-length wait. myBodyFormat also stays unset,
                ' so the success log shows an empty format.
                ProcessInfo.RDOMail.PrintOut()
                printSuccess = True
                ProcessInfo.HasPrinted = True
            Else
                'Print with Gnostice 
                debugSection = 120
                myPrintEmailsFileName = ElnetoShared.CYSUtil.YSUtil_GetTempFileName("AutoPrintPro")
                debugSection = 121
                ' Any file already at the temp name is removed. Then every ".tmp" in the path
                ' becomes ".mhtml", so "X.tmp" becomes "X.mhtml" and only the renamed file gets
                ' written.
                GlobalShared.MyDeleteFile(myPrintEmailsFileName)
                debugSection = 122
                myPrintEmailsFileName = myPrintEmailsFileName.Replace(".tmp", ".mhtml")

                Dim mySaveType As Redemption.rdoSaveAsType
                ' Header handling. When headers are wanted, only the exact style text "recipient
                ' names with email addresses" adds addresses; any other style saves names only.
                ' With headers off, the MHTML is saved without them.
                If ProcessInfo.Rule.OptionsIncludeHeaderWanted Then
                    Select Case ProcessInfo.Rule.OptionsHeaderStyle
                        Case "recipient names with email addresses"
                            mySaveType = Redemption.rdoSaveAsType.olMHTMLWithAddresses
                            WriteToLog("PrintItem", "Preparing recipient names and email addresses")
                        Case Else
                            mySaveType = Redemption.rdoSaveAsType.olMHTML
                            WriteToLog("PrintItem", "Preparing recipient names")
                    End Select
                Else
                    mySaveType = Redemption.rdoSaveAsType.olMHTMLNoHeaders
                    WriteToLog("PrintItem", "Preparing to remove header")
                End If
                ' Errors are trapped inline here so that a failed MHTML save can be retried as
                ' plain HTML, with the extension switched from .mhtml to .html. Normal error
                ' handling resumes right after the retry.
                On Error Resume Next
                debugSection = 124
                Err.Clear()
                ProcessInfo.RDOMail.SaveAs(myPrintEmailsFileName, mySaveType)
                If Err.Number <> 0 Then
                    Err.Clear()
                    myPrintEmailsFileName = myPrintEmailsFileName.Replace(".mhtml", ".html")
                    ProcessInfo.RDOMail.SaveAs(myPrintEmailsFileName, Redemption.rdoSaveAsType.olHTML)
                    WriteToLog("PrintItem", "Warning: Failed to save in original format, downgrading to plain HTML")
                End If  ' This fallback to HTML may reduce quality, but failing is worse.

                On Error GoTo Err_Handler

                debugSection = 125
                Dim MailboxOwnerName As String
                ' The owner name is looked up once and cached in GlobalShared.m_mailboxOwnerName,
                ' where an empty cache means not yet fetched. Later messages reuse the first name
                ' found. If the lookup returns empty, it is tried again on the next message.
                If ProcessInfo.Rule.OptionsMailboxOwnerNameWanted Then
                    If GlobalShared.m_mailboxOwnerName.Length = 0 Then
                        GlobalShared.m_mailboxOwnerName = FetchMailboxOwnerName(ProcessInfo.RDOMail)
                        MailboxOwnerName = GlobalShared.m_mailboxOwnerName
                    Else
                        MailboxOwnerName = GlobalShared.m_mailboxOwnerName
                    End If
                Else : MailboxOwnerName = String.Empty
                End If

                debugSection = 126
                ' True marks the file as an email body. PrintDOC then applies header removal, the
                ' owner-name banner, page numbers and the email page range instead of the
                ' Word-file range.
                Dim removeHeaders As Boolean = True
                printSuccess = PrintDOC(myPrintEmailsFileName, removeHeaders, MailboxOwnerName)
                ProcessInfo.HasPrinted = True
                ' Read after printing only so the success log can name the body format.
                myBodyFormat = ProcessInfo.RDOMail.BodyFormat.ToString
            End If

            ' A failed body print returns False at once, before any attachment is examined.
            If printSuccess Then
                debugSection = 14
                WriteToLog("PrintItem", "Successfully printed email (with " & myBodyFormat & " format)")
                ' Pause waits until the temp file is released, then deletes it. When there is no
                ' file it waits a fixed time instead.
                Pause(myPrintEmailsFileName)
            Else
                '   Gnostice printing error
                PrintItem = False
                Exit Function
            End If
        End If

        debugSection = 20

        ' Section and olApp are set before Count is called. The loop then reads items 0 through
        ' Count-1, so Count is the only bound on the Item index.
        myRealAttachments = New CRealAttachments
        myRealAttachments.Section = "AutoPrintPro"
        myRealAttachments.olApp = ProcessInfo.olApp

        debugSection = 21
        Dim myNumberOfAttachments As Integer
        myNumberOfAttachments = myRealAttachments.Count(ProcessInfo.RDOMail)

        debugSection = 22

        WriteToLog("PrintItem", "Number Of Real Attachments: " & myNumberOfAttachments)
        Dim TempFolder As String
        If myNumberOfAttachments > 0 Then
            debugSection = 24

            ' The folder is joined to the file name with no separator added, so it must already
            ' end in one.
            TempFolder = CYSUtil.YSUtil_GetUserTempFolder(False)
            debugSection = 26
            For i = 0 To myNumberOfAttachments - 1
                debugSection = 28

                myAttachment = myRealAttachments.Item(i)
                debugSection = 30

                ' Embedded OLE attachments are not printed. They fall through to the release at
                ' the end of the loop body.
                If myAttachment.Type <> rdoAttachmentType.olOLE Then
                    debugSection = 32
                    'work out the myTempPath to save the file to
                    If myAttachment.FileName <> "" Then
                        ' FileName is preferred; DisplayName is used when the attachment has no
                        ' file name.
                        myFileName = myAttachment.FileName
                    Else
                        myFileName = myAttachment.DisplayName
                    End If
                    ' Only the part after the last slash or backslash is kept, so the saved file
                    ' lands directly in TempFolder.
                    myFileName = GetAttachmentFileName(myFileName)

                    myTempPath = TempFolder & myFileName


                    'form a unique file name out of the original file name
                    'e.g. image.gif -> image.gif if it doesn't exist
                    ' image -> image-0 or image-1...

                    debugSection = 34
                    ' fileExt is everything after the last dot in the full path, uppercased, so
                    ' "...\report.v2.Pdf" gives "PDF". With no dot, InStrRev returns 0 and fileExt
                    ' is the whole path, which matches no branch and falls to the shell print. A
                    ' dot that appears only in a folder name yields the rest of the path from that
                    ' dot.
                    intDot = InStrRev(myTempPath, ".")
                    fileExt = UCase(Mid(myTempPath, intDot + 1))


                    If ProcessInfo.PrintEverything Then
                        printAttachment = True
                    Else
                        ' Without PrintEverything, the name must match the rule's attachment
                        ' filter.
                        printAttachment = CheckPrintAttachmentsWanted(myFileName)
                    End If
                    debugSection = 35
                    Dim myExceptionsList As String
                    ' The exceptions list is read from the registry again for every attachment. A
                    ' match vetoes printing even when PrintEverything is set.
                    myExceptionsList = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ExceptionsList", "")
                    If myExceptionsList <> "" Then
                        Dim result As Boolean
                        result = CheckForExceptions(myFileName, myExceptionsList)
                        If result Then
                            printAttachment = False
                            WriteToLog("PrintItem", "Exception found for this attachment in " & myExceptionsList)
                        End If
                    End If

                    WriteToLog("PrintItem", "Print Attachment: " & printAttachment)

                    If printAttachment Then
                        myTempPath = TempFolder & myFileName
                        nextLocationName = myTempPath

                        '*** We need to de-dup the filename to prevent overwriting, 
                        '       due to the security change on 8/2/2021
                        '   when we JIT the file open because we dont know for sure if its attachments yet.
                        ' But only do this when needed, in case the file of that name is already in flight.
                        While Dir(nextLocationName) <> ""
                            ' De-duplication. While a file exists at the candidate path, a "-j"
                            ' suffix is inserted before the extension of the original path, so
                            ' "a.pdf" becomes "a-0.pdf", then "a-1.pdf". Each candidate is built
                            ' from myTempPath rather than the previous candidate, so suffixes do
                            ' not stack. j is declared once per call and only ever incremented, so
                            ' the numbering carries on across attachments.
                            intDot = InStrRev(myTempPath, ".")
                            If intDot = 0 Then
                                nextLocationName = myTempPath & "-" & j
                            Else
                                strPathName = Mid(myTempPath, 1, intDot - 1)
                                fileExt1 = Mid(myTempPath, intDot, Len(myTempPath) - intDot + 1)
                                nextLocationName = strPathName & "-" & j & fileExt1
                            End If
                            j = j + 1
                        End While
                        myTempPath = nextLocationName

                        ' The attachment is written only after a free name is found, so an
                        ' existing temp file with the same name is left as it is.
                        myAttachment.SaveAsFile(myTempPath)
                        debugSection = 36
                        retval2x = True
                        'it's really an attachment to our temp email object
                        WriteToLog("CheckEmailFilters", "Printing attachment " & i & ": " & myTempPath)

                        ' IsImage compares against uppercase extensions without the dot, which is
                        ' the form fileExt already has.
                        If IsImage(fileExt) = True Then
                            debugSection = 38
                            printSuccess = PrintImage(myTempPath)
                            ProcessInfo.HasPrinted = True
                            If printSuccess = True Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & fileExt & " print job")
                            Else
                                '   Gnostice printing error
                            End If
                        ElseIf UCase(fileExt) = "HTML" Or UCase(fileExt) = "HTM" Or UCase(fileExt) = "MHT" Or UCase(fileExt) = "MHTML" Or UCase(fileExt) = "XML" Or UCase(fileExt) = "TXT" Then
                            ' Text and markup files. With PrintWithOutlook at 0 they go through
                            ' Word via PrintDOC as plain files, with no email-header handling; any
                            ' other setting sends them to CPrintHTML.
                            debugSection = 40

                            DoPrintingWithOutlook = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PrintWithOutlook", 0)
                            If DoPrintingWithOutlook = 0 Then
                                printSuccess = PrintDOC(myTempPath, False, "")
                                ProcessInfo.HasPrinted = True
                            Else
                                printSuccess = PrintHTML(myTempPath)
                                ProcessInfo.HasPrinted = True
                            End If

                        ElseIf UCase(fileExt) = "DOC" Or UCase(fileExt) = "DOCM" Or UCase(fileExt) = "DOCX" Or
                            UCase(fileExt) = "DOTX" Or UCase(fileExt) = "DOT" Or UCase(fileExt) = "RTF" Or UCase(fileExt) = "DAT" Or UCase(fileExt) = "DOTM" Then
                            ' Cant print imagery embedded in docs without resorting to ProImage all the time

                            If UCase(fileExt) = "DAT" Then
                                ' A .DAT file is printed through Word only when GetFileTextUnicode
                                ' finds a plain ASCII sample. A missing, empty or non-ASCII file
                                ' shows a message instead, and printSuccess keeps whatever value
                                ' it already had.
                                If Not GetFileTextUnicode(myTempPath) Then
                                    printSuccess = PrintDOC(myTempPath, False, "")
                                    ProcessInfo.HasPrinted = True
                                Else
                                    ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: Dat File is not Acsii data. ", MsgBoxResult.Ok, "AutoPrintPro.PrintItem")
                                End If
                            Else
                                printSuccess = PrintDOC(myTempPath, False, "")

                                ProcessInfo.HasPrinted = True
                            End If

                        ElseIf UCase(fileExt) = "XLS" Or UCase(fileExt) = "CSV" Or UCase(fileExt) = "XLSM" Or UCase(fileExt) = "XLSX" Or
                            UCase(fileExt) = "XLTX" Or UCase(fileExt) = "XLTM" Then
                            ' The spreadsheet, presentation and Publisher branches each start
                            ' their own Office application inside the called method.
                            printSuccess = PrintXLS(myTempPath)
                            ProcessInfo.HasPrinted = True
                        ElseIf UCase(fileExt) = "PPT" Or UCase(fileExt) = "PPTX" Or UCase(fileExt) = "PPTM" Or
                            UCase(fileExt) = "POTX" Or UCase(fileExt) = "POTM" Or UCase(fileExt) = "PPAM" Or
                            UCase(fileExt) = "PPSX" Or UCase(fileExt) = "PPSM" Or UCase(fileExt) = "PPS" Or UCase(fileExt) = "POT" Then
                            printSuccess = PrintPPT(myTempPath)
                            ProcessInfo.HasPrinted = True
                            debugSection = 32
                        ElseIf UCase(fileExt) = "PDF" Then
                            ' PrintPDF takes its input from ProcessInfo.PrintFileName rather than
                            ' a parameter, so the path is stored there first.
                            ProcessInfo.PrintFileName = myTempPath
                            printSuccess = PrintPDF()
                            ProcessInfo.HasPrinted = True
                        ElseIf UCase(fileExt) = "PUB" Then
                            printSuccess = PrintPub(myTempPath)
                            ProcessInfo.HasPrinted = True
                        ElseIf UCase(fileExt) = "ZIP" Then
                            ' PrintZip prints each extracted entry through the per-type methods,
                            ' which set HasPrinted themselves.
                            printSuccess = PrintZip(myTempPath, ProcessInfo.PrintEverything)
                        ElseIf UCase(fileExt) = "MSG" Or UCase(fileExt) = "EML" Or UCase(fileExt) = "TNEF" Then
                            debugSection = 46
                            ' An attached mail is rebuilt inside a fresh Outlook mail item,
                            ' wrapped as an RDOMail and filled by Import from the saved file.
                            ' PrintItemAttachment then prints it and treats the nested mail's own
                            ' attachments the same way.
                            newOlMail = ProcessInfo.olApp.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
                            newAtt = ProcessInfo.RdoSession.GetRDOObjectFromOutlookObject(newOlMail)
                            debugSection = 47
                            If UCase(fileExt) = "MSG" Then
                                newAtt.Import(myTempPath, Microsoft.Office.Interop.Outlook.OlSaveAsType.olMSG)
                            ElseIf UCase(fileExt) = "EML" Then
                                newAtt.Import(myTempPath, 1024)         'RDOImportWhat.rdoImportEmail
                            ElseIf UCase(fileExt) = "TNEF" Then
                                newAtt.Import(myTempPath, 1025)         'RDOImportWhat.rdoImportTNEF
                            End If
                            debugSection = 48
                            ProcessInfo.AttachmentEmail = newAtt
                            printSuccess = PrintItemAttachment(newAtt, ProcessInfo.PrintEverything)
                            If printSuccess = True Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & fileExt & " print job")
                            Else
                                '   Gnostice printing error
                            End If
                            retval2x = False
                            newOlMail = Nothing
                            newAtt = Nothing
                        Else
                            debugSection = 50

                            WriteToLog("CheckEmailFilters", "Printing attachment with default selection at " & myTempPath)
                            Files.WaitForFile(myTempPath, "AutoPrintPro", "Auto Print Pro")
                            ' Unknown types go through the shell "print" verb once the saved file
                            ' is ready. The Integer variable holds the Boolean result, so True is
                            ' stored as -1, which converts back to True for HasPrinted and
                            ' compares equal to True below.
                            DoPrintingWithOutlook = ProcessStartPrint(myTempPath, True)
                            ProcessInfo.HasPrinted = DoPrintingWithOutlook
                            If DoPrintingWithOutlook = True Then
                                printSuccess = True
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & fileExt & " print job")
                            End If
                        End If

                        ' A failed attachment is logged and skipped, and the loop moves on, so one
                        ' bad file does not stop the rest.
                        If Not printSuccess Then
                            debugSection = 51
                            WriteToLog("CheckEmailFilters", "Skipping File: " & myTempPath)
                            ElnetoShared.CYSUtil.YSUtil_DestroyComObject(myAttachment)
                            myAttachment = Nothing
                            Continue For
                        End If


                        debugSection = 52

                    Else
                        'there is an exception
                        'the user doesnt want to print this particular attachment.
                    End If

                Else
                    'the realAttachment is an embedded item (OLE)
                End If
                ' Every attachment object is released on each pass, whether it was printed, vetoed
                ' or OLE.
                ElnetoShared.CYSUtil.YSUtil_DestroyComObject(myAttachment)
                myAttachment = Nothing
            Next
        End If
        ' The return value, the printer restore and ProcessInfo.success all take the same final
        ' print result.
        PrintItem = printSuccess
        RestoreDefaultPrinter()
        ProcessInfo.success = printSuccess
        Exit Function

' On these paths PrintItem has not been assigned, so after the message the function returns False.
Err_Handler:
        Dim errDescription As String
        Dim myErr As ErrObject = Err()

        errDescription = myErr.Description
        TempFolder = CYSUtil.YSUtil_GetUserTempFolder(False)
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " & debugSection & ".  Reason: " & errDescription, MsgBoxResult.Ok, "AutoPrintPro.PrintItem")
    End Function

    ''' <summary>
    ''' Public so that a caller can take the snapshot too; PrintItem calls it first.
    ''' </summary>
    Public Sub StoreDefaultPrinter()
        m_originalDefaultPrinter = GetTheDefaultPrinter()
        WriteToLog("GetDefaultPrinter", "Getting default printer: " & m_originalDefaultPrinter)
    End Sub

    ''' <summary>
    ''' Reads the current default printer name. The buffer only collects the name, so the 256
    ''' capacity is a starting size, not a limit. Returns Nothing if an error occurs.
    ''' </summary>
    Private Function GetTheDefaultPrinter() As String
        On Error GoTo Err_Handler

        Dim myDefaultPrinter As New StringBuilder(256)
        Dim myBufferSize As Integer = myDefaultPrinter.Capacity

        SafeNativeMethods.GetDefaultPrinter(myDefaultPrinter, myBufferSize)

        Return myDefaultPrinter.ToString

Err_Handler:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "AutoPrintPro.GetTheDefaultPrinter")
        Return Nothing
    End Function

    ''' <summary>
    ''' Puts the recorded printer back only when both names are known and differ. In VB string
    ''' comparison Nothing equals "", so a failed lookup counts as unknown and nothing is changed.
    ''' Returns True once the checks have run; the result of SetDefaultPrinter is not consulted.
    ''' </summary>
    Public Function RestoreDefaultPrinter() As Boolean
        On Error GoTo Err_Handler

        RestoreDefaultPrinter = False
        Dim myCurrentDefaultPrinter As String = GetTheDefaultPrinter()

        If m_originalDefaultPrinter <> "" Then
            If myCurrentDefaultPrinter <> "" Then
                If myCurrentDefaultPrinter <> m_originalDefaultPrinter Then
                    WriteToLog("SetDefaultPrinter", "Setting default printer back from " & myCurrentDefaultPrinter)
                    SafeNativeMethods.SetDefaultPrinter(m_originalDefaultPrinter)
                End If
            End If
        End If

        Return True

' RestoreDefaultPrinter was set to False on entry, so an error returns False.
Err_Handler:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "AutoPrintPro.PrintItem.RestoreDefaultPrinter")
        Return RestoreDefaultPrinter

    End Function

    ''' <summary>
    ''' Waits for a printed temp file to be released, then deletes it. The first 200 ms sleep and
    ''' DoEvents give the print path time to take hold of the file. PauseForSeconds scales both
    ''' branches. With the file present, the loop allows seconds × 15 polls of 200 ms: a setting of
    ''' 2 gives 30 polls, about 6 s. Without the file, it sleeps seconds × 5 times for 200 ms each,
    ''' which is exactly that many seconds.
    ''' </summary>
    Private Sub Pause(ByVal FilePath As String)
        Dim startTick As Integer
        Dim myPauseSeconds As Integer
        Dim counter As Integer

        startTick = 0

        Threading.Thread.Sleep(200)
        myPauseSeconds = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PauseForSeconds", 0)

        System.Windows.Forms.Application.DoEvents() ' this should allow the app to be responsive while running the main printing process
        If System.IO.File.Exists(FilePath) Then
            'Pause the Desired seconds or start 15 seconds into the pause and continuous checking to see if the printing stopped
            counter = myPauseSeconds * 15
            ' If the limit runs out, the method returns without deleting the file, which stays in
            ' the temp folder. With a setting of 0 the counter starts at 0, so a busy file gets a
            ' single 200 ms poll before the timeout.
            Do Until IsDone(FilePath) ' this will check to see if the file is still being accessed and wait as long as it does.
                Threading.Thread.Sleep(200)
                Application.DoEvents()
                counter = counter - 1
                If counter <= 0 Then
                    WriteToLog("PrinterPause", "Max timeout hit on " & FilePath)
                    Exit Sub
                End If
            Loop
            ' Deletion happens only after IsDone has managed an exclusive open.
            GlobalShared.MyDeleteFile(FilePath)   ' this will cleanup the temp file created to print, quickly after using it to help conserve drive space on the PC.
        Else
            'Pause for a set time if File is not found
            myPauseSeconds = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PauseForSeconds", 0)
            counter = myPauseSeconds * 5
            Do Until counter = 0
                Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()
                counter = counter - 1
            Loop
            WriteToLog("PrinterPause", "File not found " & FilePath & " running PauseForSeconds")
        End If
    End Sub

    ''' <summary>
    ''' True only when the file can be opened for reading with no sharing, meaning no other handle
    ''' is open on it; the stream is closed at once. Any failure, including a missing file, counts
    ''' as not done.
    ''' </summary>
    Public Function IsDone(ByVal ThePath As String) As Boolean
        Try
            Dim FS As IO.FileStream = IO.File.Open(ThePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
            FS.Close()
        Catch ex As IO.IOException
            Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Splits a path at its last slash or backslash into a folder part (including the separator)
    ''' and a name, returned through the ByRef arguments. The Boolean result is always True.
    ''' "C:\T\a.pdf" gives "C:\T\" and "a.pdf". An empty path leaves pointer at -1 and both parts
    ''' empty.
    ''' </summary>
    Public Shared Function PathParsing(ByRef Path As String, ByRef strPath As String, ByRef strName As String) As Boolean
        Dim length As Integer
        Dim pointer As Integer
        length = Len(Path) - 1

        For pointer = length To 1 Step -1           'parsing from right to the left till for '\' sign
            If Path.Substring(pointer, 1) = "/" Or Path.Substring(pointer, 1) = "\" Then Exit For
        Next

        strPath = Path.Substring(0, pointer + 1)
        Try
            strName = Path.Substring(pointer + 1)
        Catch ex As Exception
            strName = ""
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Reduces an attachment name to its last path segment, so "docs/sub\report.pdf" gives
    ''' "report.pdf". Nothing yields "", and a bare "." or ".." becomes "" so it cannot stand for
    ''' the folder itself or its parent.
    ''' </summary>
    Private Function GetAttachmentFileName(ByVal name As String) As String
        If name Is Nothing Then Return ""
        Dim lastSep As Integer = Math.Max(name.LastIndexOf("\"c), name.LastIndexOf("/"c))
        If lastSep >= 0 Then name = name.Substring(lastSep + 1)
        If name = "." OrElse name = ".." Then name = ""
        Return name
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match against uppercase image extensions. Callers pass an uppercased
    ''' extension without the dot.
    ''' </summary>
    Private Function IsImage(ByVal fileExt As String) As Boolean
        If fileExt = "BMP" Or fileExt = "EMF" Or fileExt = "GIF" Or fileExt = "JPEG" Or fileExt = "JPG" Or fileExt = "PNG" _
            Or fileExt = "TIFF" Or fileExt = "TIF" Or fileExt = "TGA" Or fileExt = "TLA" Or fileExt = "WBMP" Or fileExt = "WMF" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Turns a ShellExecute return code into message text; any code not listed gives "Unknown
    ''' error: " followed by the number. The declaration has no As clause, so the result is typed
    ''' Object, though every branch produces a String.
    ''' </summary>
    Private Function GetFileError(ByVal result As Integer)
        Dim ret As String
        Select Case result
            Case SE_ERR_FNF
                ret = "File not found"

            Case SE_ERR_PNF
                ret = "Path not found"

            Case SE_ERR_ACCESSDENIED
                ret = "Access Denied"

            Case SE_ERR_OOM
                ret = "Out of memory"

            Case SE_ERR_DLLNOTFOUND
                ret = "DLL not found"

            Case SE_ERR_SHARE
                ret = "A sharing violation occurred"

            Case SE_ERR_ASSOCINCOMPLETE
                ret = "Incomplete or invalid file association"

            Case SE_ERR_DDETIMEOUT
                ret = "DDE Time out"

            Case SE_ERR_DDEFAIL
                ret = "DDE transaction failed"

            Case SE_ERR_DDEBUSY
                ret = "DDE busy"

            Case SE_ERR_NOASSOC
                ret = "No association for file extension"

            Case ERROR_BAD_FORMAT
                ret = "Invalid EXE file or error in EXE image"

            Case Else
                ret = "Unknown error: " & result
        End Select
        Return ret
    End Function
    ''' <summary>
    ''' False whenever the rule does not want attachments. Otherwise the name is compared with the
    ''' rule's attachment filter text, and any nonzero comparison result means print.
    ''' </summary>
    Private Function CheckPrintAttachmentsWanted(ByVal attachmentName As String) As Boolean
        Dim myPrintAttachmentsWanted As Boolean
        Dim myAttachmentsFilterText As String
        Dim myResult As Integer
        Dim myFilterPeriod As String
        CheckPrintAttachmentsWanted = False

        myPrintAttachmentsWanted = ProcessInfo.Rule.WhatToPrintAttachmentsWanted
        WriteToLog("CheckPrintAttachmentsWanted", "PrintAttachmentsWanted: " & myPrintAttachmentsWanted)

        If myPrintAttachmentsWanted Then

            myAttachmentsFilterText = ProcessInfo.Rule.WhatToPrintAttachmentsFilter
            myFilterPeriod = Left(attachmentName, 1)

            If myFilterPeriod <> "." Then
                myFilterPeriod = "."
            Else
                myFilterPeriod = ""
            End If

            myResult = ElnetoShared.CYSUtil.YSUtil_CompareFilter(attachmentName, myAttachmentsFilterText)
            WriteToLog("CheckPrintAttachmentsWanted", "FilterAttachmentsText comparison: " _
                & myAttachmentsFilterText & " vs " & attachmentName & " = " & myResult & " (False = 0, anything else True)")

            If myResult Then
                CheckPrintAttachmentsWanted = True
            Else
                CheckPrintAttachmentsWanted = False
            End If
        End If
    End Function
    ''' <summary>
    ''' Splits the list on ";" with CKeywords and tests the name against each phrase in order,
    ''' stopping at the first match. Any error is reported and yields False, so an unreadable list
    ''' does not block printing.
    ''' </summary>
    Private Function CheckForExceptions(ByVal attachmentName As String, ByVal exceptionsList As String) As Boolean
        On Error GoTo Err_Handler
        CheckForExceptions = False
        Dim myExceptionsListDelimiter As String = ";"

        Dim myKeywordWorker As New CKeywords
        myKeywordWorker.KeywordListDelimiter = myExceptionsListDelimiter
        myKeywordWorker.KeywordList = exceptionsList
        Dim myExceptionsFilter As String
        Dim i As Integer
        Dim myResult As Integer
        For i = 0 To myKeywordWorker.PhraseCount - 1
            myExceptionsFilter = myKeywordWorker.PhraseItem(i)
            myResult = ElnetoShared.CYSUtil.YSUtil_CompareFilter(attachmentName, myExceptionsFilter)
            If myResult Then
                CheckForExceptions = True
                Exit For
            End If
        Next

        Exit Function

Err_Handler:
        Dim errDescription As String
        Dim myErr As ErrObject = Err()

        errDescription = myErr.Description
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & errDescription, MsgBoxResult.Ok, "AutoPrintPro.CheckforExceptions")
        CheckForExceptions = False

    End Function
    ''' <summary>
    ''' Opens the file in a new Publisher instance read-only, not added to recent files and set not
    ''' to save changes. It prints with the copies, collate setting and page range taken from the
    ''' rule printer's settings. success starts False and becomes True only after PrintOutEx
    ''' returns; an empty Open result or any exception leaves it False.
    ''' </summary>
    Public Function PrintPub(ByVal strPath As String) As Boolean
        Dim myPubApp As Microsoft.Office.Interop.Publisher.Application
        Dim myPubDocument As Microsoft.Office.Interop.Publisher.Document
        Dim debugSection As Integer
        Dim myPrinters As CPrinterSettings
        Dim myPrinterSettings As System.Drawing.Printing.PrinterSettings
        Dim myPrinterCollate As Boolean
        Dim myPrinterCopies As Int16
        Dim myPrinterFromPage As Integer
        Dim myPrinterToPage As Integer
        Dim myPrinterName As String
        Dim show As Boolean
        Dim Temp As Object = Nothing
        Dim success As Boolean = Nothing
        Try
            WriteToLog("PrintPub", "Entering to print the Publisher File")
            debugSection = 2
            myPubApp = New Microsoft.Office.Interop.Publisher.Application
            myPubDocument = myPubApp.Open(strPath, True, False, Microsoft.Office.Interop.Publisher.PbSaveOptions.pbDoNotSaveChanges)
            debugSection = 4
            If myPubDocument IsNot Nothing Then
                debugSection = 6
                myPrinters = New CPrinterSettings
                myPrinterSettings = myPrinters.FetchPrinterSettings(ProcessInfo.Rule.SettingsPrinterName)
                'Get the printing properties from the settings module
                myPrinters = Nothing
                myPrinterCollate = myPrinterSettings.Collate
                myPrinterCopies = myPrinterSettings.Copies
                myPrinterFromPage = myPrinterSettings.FromPage
                myPrinterToPage = myPrinterSettings.ToPage
                myPrinterName = myPrinterSettings.PrinterName
                debugSection = 8
                ' PrintOutEx argument order here: from-page, to-page, output file (Temp, left
                ' empty), copies, collate, then the default print style.
                myPubDocument.PrintOutEx(myPrinterFromPage, myPrinterToPage, Temp, myPrinterCopies, myPrinterCollate, Microsoft.Office.Interop.Publisher.PbPrintStyle.pbPrintStyleDefault)
                success = True
                WriteToLog("PrintPub", "result" & success)
            End If
        Catch x As Exception
            Dim output As String = "Error occurred at Line: " & debugSection & ".  Reason: " & x.GetBaseException.ToString()
            ElnetoShared.CYSUtil.YSUtil_MsgBox(output, MsgBoxResult.Ok, "AutoPrintPro.PrintPub")
        End Try
        WriteToLog("PrintPub", "Successfully Printed Publisher File")
        Return success
    End Function


    ''' <summary>
    ''' Exports the presentation to a PDF in the temp folder through PowerPoint, then prints that
    ''' PDF with the external helper the way PrintPDF does, but without its retry. PowerPoint opens
    ''' the file read-only and without a window, and quits afterwards only when no other
    ''' presentation remains open. Returns True once the helper has finished or the wait runs out;
    ''' an error shows a message and returns False.
    ''' </summary>
    Private Function PrintPPT(ByVal powerpointPPTFileName As String) As Boolean
        '*** JIT Copy to PDF, to print with system.
        Dim myPrintFileName As String = String.Empty
        On Error GoTo Err_Handler
        'NOTE: Use 32-bit VCOMPONENTS if in 64, or 64 if 64-bit
        Dim debugSection As Integer
        Dim myApp As Microsoft.Office.Interop.PowerPoint.Application
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation

        Dim myFixedFormatType As Microsoft.Office.Interop.PowerPoint.PpFixedFormatType
        Dim myFixedFormatIntent As Microsoft.Office.Interop.PowerPoint.PpFixedFormatIntent

        debugSection = 2
        PrintPPT = False

        myApp = New Microsoft.Office.Interop.PowerPoint.Application
        myApp.DisplayAlerts = Microsoft.Office.Interop.PowerPoint.PpAlertLevel.ppAlertsNone

        myPresentation = myApp.Presentations.Open(powerpointPPTFileName, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)
        If myPresentation IsNot Nothing Then

            ' A unique GUID-based temp name, with .tmp swapped for .pdf, becomes the export target
            ' and the file the helper prints.
            myPrintFileName = CYSUtil.YSUtil_GetTempFileNameGUID("TEMP")
            myPrintFileName = myPrintFileName.Replace(".tmp", ".pdf")
            debugSection = 4

            ' Export settings: print-intent PDF, slides only with no frames, all slides, hidden
            ' slides left out.
            myFixedFormatIntent = Microsoft.Office.Interop.PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint
            myFixedFormatType = Microsoft.Office.Interop.PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF


            ' From Selection Dialog Box
            myPresentation.ExportAsFixedFormat(myPrintFileName, myFixedFormatType, myFixedFormatIntent, Microsoft.Office.Core.MsoTriState.msoFalse,
            Microsoft.Office.Interop.PowerPoint.PpPrintHandoutOrder.ppPrintHandoutVerticalFirst,
            Microsoft.Office.Interop.PowerPoint.PpPrintOutputType.ppPrintOutputSlides, Microsoft.Office.Core.MsoTriState.msoFalse, Nothing, Microsoft.Office.Interop.PowerPoint.PpPrintRangeType.ppPrintAll, "", False, True, True, True, False)
            debugSection = 6

            ' Marking the presentation as saved lets Close proceed without a save prompt.
            myPresentation.Saved = Microsoft.Office.Core.MsoTriState.msoTrue
            myPresentation.Close()
            ElnetoShared.CYSUtil.YSUtil_DestroyComObject(myPresentation)   ' Marshal.ReleaseComObject raises for a non-COM object under Mono
            myPresentation = Nothing
        End If
        debugSection = 8
        If myApp.Presentations.Count = 0 Then
            myApp.Quit()
        End If
        myApp = Nothing

        Dim printhelperName As String
        ' The rule's PDF print style picks the helper: "BuiltIn" selects one executable and any
        ' other value selects the other.
        printhelperName = ProcessInfo.Rule.OptionsPDFPrintStyle
        If printhelperName = "BuiltIn" Then
            printhelperName = "PrintHelperGnostice"
        Else
            printhelperName = "PrintHelperAtalasoft"
        End If
        Dim mycheck As New CProcessList
        ' A helper still running from a previous job only triggers a warning; this job continues
        ' anyway.
        Dim myIsRunning As Boolean = mycheck.IsProcessRunning(printhelperName)
        If myIsRunning Then
            Dim myWarning As String = "Error occurred.  Trying to print a new file before the previous one has fully exited. Increase the delay between print jobs. Continuing anyway..."
            ElnetoShared.CYSUtil.YSUtil_MsgBox(myWarning, 0, "AutoPrintPro.PrintItem")
        End If
        mycheck = Nothing               'Destroy This VB Object

        Dim xmlFileName As String
        Dim w As System.IO.StreamWriter

        Dim retval As Boolean

        ' The request file carries the section, friendly name, print style, password, a fixed DPI
        ' of 300, and the exported PDF path wrapped in a CDATA[...] marker.
        xmlFileName = ElnetoShared.CYSUtil.YSUtil_GetUserTempFolder(False) & GlobalShared.GetUniqueXMLFileName()
        w = New System.IO.StreamWriter(xmlFileName, False) ' file name,append=true/false

        w.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        w.WriteLine("<PrinterRequest>")
        w.WriteLine("<Section>AutoPrintPro</Section>")
        w.WriteLine("<FriendlyName>Auto Print Pro</FriendlyName>")
        Dim myPrintStyle As String
        myPrintStyle = ProcessInfo.Rule.OptionsPDFPrintStyle
        w.WriteLine("<PrintStyle>" & myPrintStyle & "</PrintStyle>")
        w.WriteLine("<Password>" & ProcessInfo.Rule.OptionsPDFPassword & "</Password>")
        Dim pdfDPI As String
        pdfDPI = "300"
        w.WriteLine("<PDF_DPI>" & pdfDPI & "</PDF_DPI>")
        myPrintFileName = myPrintFileName.Replace("&", "&amp;")  ' if theres a naked & char, it blows up the XML parser on input of it at print time
        WriteToLog("PrintItem", "New strPath: " & myPrintFileName)
        w.WriteLine("<FileToPrint>" & "CDATA[" & myPrintFileName & "]" & "</FileToPrint>")

        w.WriteLine("</PrinterRequest>")

        w.Flush()
        w.Close()
        w.Dispose()
        w = Nothing

        'action to Reduce to fit. based on what ever setting is.
        If ProcessInfo.Rule.OptionsPDFPageScaling = 0 Then
            ' Scaling values 0, 1 and 2 are stored as ReduceToFit. Any other value leaves the
            ' previous registry value in place.
            SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ReduceToFit", 0)
        ElseIf ProcessInfo.Rule.OptionsPDFPageScaling = 1 Then
            SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ReduceToFit", 1)
        ElseIf ProcessInfo.Rule.OptionsPDFPageScaling = 2 Then
            SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ReduceToFit", 2)
        End If

        ' The rest of the rule's PDF options are written to the registry under the same section
        ' before launch, so they are current when the helper starts.
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFAutoCenterWanted", ProcessInfo.Rule.OptionsPDFAutoCenterWanted.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFAutoRotateWanted", ProcessInfo.Rule.OptionsPDFAutoRotateWanted.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFItemsToRender", ProcessInfo.Rule.OptionsPDFItemsToRender.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFImageColorMode", ProcessInfo.Rule.OptionsPDFImageColorMode.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFReversePageOrderWanted", ProcessInfo.Rule.OptionsPDFReversePageOrderWanted.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFPageTypes", ProcessInfo.Rule.OptionsPDFPageTypes.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFOffsetHardMarginsWanted", ProcessInfo.Rule.OptionsPDFOffsetHardMarginsWanted)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFPageFrom", ProcessInfo.Rule.OptionsPDFPageFrom)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFPageTo", ProcessInfo.Rule.OptionsPDFPageTo)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "SettingsPrinterName", ProcessInfo.Rule.SettingsPrinterName)

        WriteToLog("PrintItem", "Preparing PDF at " & ProcessInfo.PrintFileName)
        Files.WaitForFile(ProcessInfo.PrintFileName, "AutoPrintPro", "Auto Print Pro")

        Dim winstyle As Integer
        Dim winaction As String
        Dim helperExePath As String
        Dim parms As String
        Dim workingdir As String
        Dim myResult As Integer
        winstyle = 0
        winaction = "Open"

        ' The helper path is built quoted, with a space before the closing quote, as in "<app
        ' dir>\Helper.exe ". SafeNativeMethods.ShellExecute trims the spaces and quotes and
        ' converts backslashes to the platform separator before starting it.
        helperExePath = """" & My.Application.Info.DirectoryPath & "\" & printhelperName & ".exe " & """"
        parms = """" & xmlFileName & """"
        workingdir = ""

        SafeNativeMethods.ShellExecute(winstyle, winaction, helperExePath, parms, workingdir, 0)

        mycheck = New CProcessList
        myIsRunning = mycheck.IsProcessRunning(printhelperName)
        Dim myTimeout As Integer
        ' 600 polls of 200 ms cap the wait at 120 seconds. After that the loop ends even if the
        ' helper is still listed.
        myTimeout = 600 ' seconds * 5
        While myIsRunning
            Threading.Thread.Sleep(200)
            System.Windows.Forms.Application.DoEvents()
            mycheck = New CProcessList   'default seems to be freeze process list until destruction, so need to constantly recreate object
            myIsRunning = mycheck.IsProcessRunning(printhelperName)
            If myTimeout = 0 Then
                myIsRunning = False
            Else
                myTimeout = myTimeout - 1
            End If
        End While

        WriteToLog("PrintItem", "Successfully submitted Power Point print job")

        Return True

Err_Handler:
        Dim msg As String = "Error occurred at line " & debugSection & ".  Reason: " & Err.Description
        ElnetoShared.CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, "AutoPrintPro.PrintPPT")
        Exit Function
    End Function

    ''' <summary>
    ''' Prints ProcessInfo.PrintFileName through the external helper and judges success by the
    ''' PrintError registry value the helper leaves behind. If PrintError reads "Error" after the
    ''' run, one retry runs with the other print style and helper. PrintError is then read again to
    ''' set both the result and ProcessInfo.success.
    ''' </summary>
    Public Function PrintPDF() As Boolean
        'NOTE: Use 32-bit VCOMPONENTS if in 64, or 64 if 64-bit (Power Pack June 2013)
        Dim Shell As Object
        Dim myPrintFileName As String = ProcessInfo.PrintFileName

        On Error GoTo Err_Handler
        PrintPDF = False

        Dim mycheck As New CProcessList
        Dim printhelperName As String
        printhelperName = ProcessInfo.Rule.OptionsPDFPrintStyle()
        If printhelperName = "BuiltIn" Then
            printhelperName = "PrintHelperGnostice"
        Else
            printhelperName = "PrintHelperAtalasoft"
        End If
        Dim myIsRunning As Boolean = mycheck.IsProcessRunning(printhelperName)
        If myIsRunning Then
            Dim myWarning As String = "Error occurred.  Trying to print a new file before the previous one has fully exited. Increase the delay between print jobs. Continuing anyway..."
            ElnetoShared.CYSUtil.YSUtil_MsgBox(myWarning, 0, "AutoPrintPro.PrintItem")
        End If
        mycheck = Nothing               'Destroy This VB Object

        Dim xmlFileName As String
        Dim w As System.IO.StreamWriter

        Dim retval As Boolean

        ' Same request layout as PrintPPT, but the file to print is the caller's PDF, with
        ' ampersands escaped once here.
        xmlFileName = ElnetoShared.CYSUtil.YSUtil_GetUserTempFolder(False) & GlobalShared.GetUniqueXMLFileName()
        w = New System.IO.StreamWriter(xmlFileName, False) ' file name,append=true/false

        w.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        w.WriteLine("<PrinterRequest>")
        w.WriteLine("<Section>AutoPrintPro</Section>")
        w.WriteLine("<FriendlyName>Auto Print Pro</FriendlyName>")
        Dim myPrintStyle As String
        myPrintStyle = ProcessInfo.Rule.OptionsPDFPrintStyle
        w.WriteLine("<PrintStyle>" & myPrintStyle & "</PrintStyle>")
        w.WriteLine("<Password>" & ProcessInfo.Rule.OptionsPDFPassword & "</Password>")
        Dim pdfDPI As String
        pdfDPI = "300"
        w.WriteLine("<PDF_DPI>" & pdfDPI & "</PDF_DPI>")
        myPrintFileName = myPrintFileName.Replace("&", "&amp;")  ' if theres a naked & char, it blows up the XML parser on input of it at print time
        WriteToLog("PrintItem", "New strPath: " & myPrintFileName)
        w.WriteLine("<FileToPrint>" & "CDATA[" & myPrintFileName & "]" & "</FileToPrint>")

        w.WriteLine("</PrinterRequest>")

        w.Flush()
        w.Close()
        w.Dispose()
        w = Nothing

        'action to Reduce to fit. based on what ever setting is.
        If ProcessInfo.Rule.OptionsPDFPageScaling = 0 Then
            SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ReduceToFit", 0)
        ElseIf ProcessInfo.Rule.OptionsPDFPageScaling = 1 Then
            SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ReduceToFit", 1)
        ElseIf ProcessInfo.Rule.OptionsPDFPageScaling = 2 Then
            SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ReduceToFit", 2)
        End If

        ' Clearing PrintError before launch means a flag left by an earlier job cannot fail this
        ' one.
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PrintError", "")
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFAutoCenterWanted", ProcessInfo.Rule.OptionsPDFAutoCenterWanted.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFAutoRotateWanted", ProcessInfo.Rule.OptionsPDFAutoRotateWanted.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFItemsToRender", ProcessInfo.Rule.OptionsPDFItemsToRender.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFImageColorMode", ProcessInfo.Rule.OptionsPDFImageColorMode.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFReversePageOrderWanted", ProcessInfo.Rule.OptionsPDFReversePageOrderWanted.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFPageTypes", ProcessInfo.Rule.OptionsPDFPageTypes.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFOffsetHardMarginsWanted", ProcessInfo.Rule.OptionsPDFOffsetHardMarginsWanted)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFPageFrom", ProcessInfo.Rule.OptionsPDFPageFrom)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PDFPageTo", ProcessInfo.Rule.OptionsPDFPageTo)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "SettingsPrinterName", ProcessInfo.Rule.SettingsPrinterName)

        WriteToLog("PrintItem", "Preparing PDF at " & myPrintFileName)
        ' Waits for the source PDF to be ready before the helper is started.
        Files.WaitForFile(ProcessInfo.PrintFileName, "AutoPrintPro", "Auto Print Pro")

        Dim winaction As String
        Dim helperExePath As String
        Dim parms As String
        Dim workingdir As String
        Dim myResult As Integer
        Dim mywinstyle As Integer = 0
        winaction = "Open"

        helperExePath = """" & My.Application.Info.DirectoryPath & "\" & printhelperName & ".exe " & """"
        parms = """" & xmlFileName & """"
        workingdir = "" ' this is the only thing that worked to catch the random PAGE not found app errors
        SafeNativeMethods.ShellExecute(mywinstyle, winaction, helperExePath, parms, workingdir, 0)

        mycheck = New CProcessList
        myIsRunning = mycheck.IsProcessRunning(printhelperName)
        Dim myTimeout As Integer
        ' Same 120-second cap as the other helper waits: 600 polls of 200 ms.
        myTimeout = 600 ' seconds * 5
        While myIsRunning
            Threading.Thread.Sleep(200)
            System.Windows.Forms.Application.DoEvents()
            mycheck = New CProcessList   'default seems to be freeze process list until destruction, so need to constantly recreate object
            myIsRunning = mycheck.IsProcessRunning(printhelperName)
            If myTimeout = 0 Then
                myIsRunning = False
            Else
                myTimeout = myTimeout - 1
            End If
        End While

        'Wait for the printing to end.
        WriteToLog("PrintItem", "Successfully submitted PDF print job")

        Dim myAutoConvertError As String = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PrintError", "")
        If myAutoConvertError = "Error" Then
            ' The flag is cleared again so the final check reflects only the retry.
            SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PrintError", "")

            'retry with the alternate printstyle
            xmlFileName = ElnetoShared.CYSUtil.YSUtil_GetUserTempFolder(False) & GlobalShared.GetUniqueXMLFileName()
            w = New System.IO.StreamWriter(xmlFileName, False) ' file name,append=true/false

            w.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            w.WriteLine("<PrinterRequest>")
            w.WriteLine("<Section>AutoPrintPro</Section>")
            w.WriteLine("<FriendlyName>Auto Print Pro</FriendlyName>")
            ' Retry style swap: "Basic" becomes "BuiltIn" with its helper, and any other style,
            ' "BuiltIn" included, becomes "Basic" with the other helper. The path written below is
            ' the one already escaped for the first request.
            If myPrintStyle = "Basic" Then
                myPrintStyle = "BuiltIn"
                printhelperName = "PrintHelperGnostice"
            Else
                myPrintStyle = "Basic"
                printhelperName = "PrintHelperAtalasoft"
            End If
            w.WriteLine("<PrintStyle>" & myPrintStyle & "</PrintStyle>")
            w.WriteLine("<Password>" & ProcessInfo.Rule.OptionsPDFPassword & "</Password>")
            pdfDPI = "300"
            w.WriteLine("<PDF_DPI>" & pdfDPI & "</PDF_DPI>")
            WriteToLog("PrintItem", "New strPath: " & myPrintFileName)
            w.WriteLine("<FileToPrint>" & "CDATA[" & myPrintFileName & "]" & "</FileToPrint>")

            w.WriteLine("</PrinterRequest>")

            w.Flush()
            w.Close()
            w.Dispose()
            w = Nothing

            WriteToLog("Retry PrintItem", "Preparing PDF at " & myPrintFileName)
            Files.WaitForFile(ProcessInfo.PrintFileName, "AutoPrintPro", "Auto Print Pro")

            winaction = "Open"
            helperExePath = """" & My.Application.Info.DirectoryPath & "\" & printhelperName & ".exe " & """"
            parms = """" & xmlFileName & """"
            workingdir = ""
            SafeNativeMethods.ShellExecute(mywinstyle, winaction, helperExePath, parms, workingdir, 0)

            mycheck = New CProcessList
            myIsRunning = mycheck.IsProcessRunning(printhelperName)
            ' The retry gets its own fresh 120-second limit.
            myTimeout = 600 ' seconds * 5
            While myIsRunning
                Threading.Thread.Sleep(200)
                System.Windows.Forms.Application.DoEvents()
                mycheck = New CProcessList   'default seems to be freeze process list until destruction, so need to constantly recreate object
                myIsRunning = mycheck.IsProcessRunning(printhelperName)
                If myTimeout = 0 Then
                    myIsRunning = False
                Else
                    myTimeout = myTimeout - 1
                End If
            End While

        End If

        myAutoConvertError = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PrintError", "")
        ' "Error" still present after the last run means failure; anything else, including an
        ' empty value, counts as success.
        If myAutoConvertError = "Error" Then
            '   Gnostice printing error
            PrintPDF = False
            ProcessInfo.success = False

        Else
            PrintPDF = True
            ProcessInfo.success = True
        End If

        Exit Function

Err_Handler:

        Dim msg As String = "Error occurred. Reason: " & Err.Description

        ElnetoShared.CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, "AutoPrintPro.PrintPDF")
        ' PrintPDF was set to False on entry, so an error returns False and marks the job
        ' unsuccessful.
        ProcessInfo.success = False
        Exit Function

    End Function

    ''' <summary>
    ''' Replaces text in a file in place. The file is read whole through FileSystemObject as ANSI
    ''' text. The presence test is case-sensitive, but Replace uses text comparison, so once an
    ''' exact-case match exists every case variant is replaced: finding "abc" in "ABC abc" rewrites
    ''' both. The file is rewritten only when something matched, a failure during the write is
    ''' swallowed, and the method returns True whenever it completes.
    ''' </summary>
    Private Function ReplaceTextInFile(ByVal FilePath As String, ByVal FindText As String, ByVal ReplaceText As String) As Boolean
        Dim msgString As String = ""
        Dim contents As Object
        Dim filesystemobj As New Scripting.FileSystemObject()
        Dim returnVal As Boolean
        returnVal = False

        'Open with read permission
        Dim newFile As Scripting.TextStream
        If filesystemobj.FileExists(FilePath) Then
            newFile = filesystemobj.OpenTextFile(FilePath, Scripting.IOMode.ForReading, False, Scripting.Tristate.TristateFalse)
            msgString = newFile.ReadAll()  'put the txt file into a string
            newFile.Close() 'close the text file, will reopen shortly
            newFile = Nothing
        Else
            msgString = ""
        End If
        Try
            If msgString.Contains(FindText) Then
                msgString = Replace(msgString, FindText, ReplaceText, , , vbTextCompare) 'change up all instances of find with replace
                returnVal = True
            End If
            If returnVal Then 'is anything actually changed
                If filesystemobj.FileExists(FilePath) Then
                    newFile = filesystemobj.OpenTextFile(FilePath, Scripting.IOMode.ForWriting, False, Scripting.Tristate.TristateFalse)
                    newFile.Write(msgString)
                    newFile.Close()
                End If
            End If
        Catch ex As Exception  'This sometimes happens "File in use error"
        End Try
        filesystemobj = Nothing
        returnVal = True
        Return returnVal

    End Function

    ''' <summary>
    ''' PageSettings margins are in hundredths of an inch, so each one is divided by 100 and
    ''' converted with Word's InchesToPoints: a margin of 100 becomes 1 inch, or 72 points. Requires
    ''' m_myWordApp to be open. A failure shows a message and returns False.
    ''' </summary>
    Private Function ChangeMargins(ByVal myWordDoc As Microsoft.Office.Interop.Word.Document, ByVal myPageSettings As System.Drawing.Printing.PageSettings) As Boolean

        Try
            myWordDoc.PageSetup.TopMargin = m_myWordApp.InchesToPoints(myPageSettings.Margins.Top / 100)
            myWordDoc.PageSetup.LeftMargin = m_myWordApp.InchesToPoints(myPageSettings.Margins.Left / 100)
            myWordDoc.PageSetup.RightMargin = m_myWordApp.InchesToPoints(myPageSettings.Margins.Right / 100)
            myWordDoc.PageSetup.BottomMargin = m_myWordApp.InchesToPoints(myPageSettings.Margins.Bottom / 100)
        Catch ex As Exception
            ElnetoShared.CYSUtil.YSUtil_MsgBox("Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrintPro.ChangeMargins")
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Prints one file through a fresh Word instance. OpenWord creates and configures it, and the
    ''' rule printer becomes Word's active printer. The file opens read-only, with the decrypted
    ''' Word password if one is set. removeHeaders selects the email path or the Word-file page
    ''' range, and margins and orientation come from the printer's page settings.
    ''' PrintBackgroundFalse does the printing and its result is returned. The document is then
    ''' closed unsaved and CloseWord quits Word.
    ''' </summary>
    Public Function PrintDOC(ByVal fileName As String, ByVal removeHeaders As Boolean, ByVal mailboxOwnerName As String) As Boolean
        On Error GoTo Err_Handler
        PrintDOC = False

        Dim debugSection As Integer = 2
        Dim myWordDoc As Microsoft.Office.Interop.Word.Document
        Dim myPrinters As CPrinterSettings
        Dim myPageSettings As System.Drawing.Printing.PageSettings
        Dim myPrinterSettings As System.Drawing.Printing.PrinterSettings
        Dim myPrintFile As PrintBackgroundFalse
        Dim myPassword As String = ""
        Dim myPageTypes As Integer
        Dim myPageFrom As Integer
        Dim myPageTo As Integer

        WriteToLog("PrintDOC", "Preparing to print " & fileName)
        ' If Word cannot be started after OpenWord's retries, the file is skipped and False is
        ' returned.
        If Not OpenWord() Then
            Exit Function
        End If

        debugSection = 4
        myPrinters = New CPrinterSettings
        myPageSettings = myPrinters.FetchPageSettings(ProcessInfo.Rule.SettingsPrinterName)
        myPrinterSettings = myPrinters.FetchPrinterSettings(ProcessInfo.Rule.SettingsPrinterName)
        myPrinters = Nothing
        ' FilePrintSetup with DoNotSetAsSysDefault points Word at the rule printer without
        ' changing the system default.
        m_myWordApp.WordBasic.FilePrintSetup(Printer:=myPrinterSettings.PrinterName, DoNotSetAsSysDefault:=1)

        debugSection = 6
        ' The password is stored encrypted in the rule. An empty setting opens the file with an
        ' empty password.
        If ProcessInfo.Rule.OptionsWordPassword <> "" Then
            Dim myEncryption As New ElnetoRegistration.CEncryption
            myPassword = myEncryption.Decrypt(ProcessInfo.Rule.OptionsWordPassword)
            myEncryption = Nothing
        End If
        myWordDoc = m_myWordApp.Documents.Open(FileName:=fileName, ConfirmConversions:=False, ReadOnly:=True, AddToRecentFiles:=False, PasswordDocument:=myPassword, Visible:=True)

        debugSection = 8
        If removeHeaders Then
            ' Header removal is optional. The owner banner is added whenever a name is supplied,
            ' and page numbers follow their own rule flag.
            If ProcessInfo.Rule.OptionsRemoveEmailHeaderWanted Then
                RemoveEmailHeader(myWordDoc)
            End If
            PrependAccountName(mailboxOwnerName, myWordDoc)
            If ProcessInfo.Rule.OptionsAddPageNumbersToEmailsWanted Then
                AddBasicPageNumbers(myWordDoc)
            End If
            myPageTypes = ProcessInfo.Rule.OptionsEmailPageTypes
            myPageFrom = ProcessInfo.Rule.OptionsEmailPageFrom
            myPageTo = ProcessInfo.Rule.OptionsEmailPageTo
        Else
            myPageTypes = ProcessInfo.Rule.OptionsWordPageTypes
            myPageFrom = ProcessInfo.Rule.OptionsWordPageFrom
            myPageTo = ProcessInfo.Rule.OptionsWordPageTo
        End If

        debugSection = 10
        ' ChangeMargins' result is not checked, so a margin failure does not stop printing.
        ChangeMargins(myWordDoc, myPageSettings)
        If myPageSettings.Landscape Then
            myWordDoc.PageSetup.Orientation = Microsoft.Office.Interop.Word.WdOrientation.wdOrientLandscape
        Else
            myWordDoc.PageSetup.Orientation = Microsoft.Office.Interop.Word.WdOrientation.wdOrientPortrait
        End If

        debugSection = 12
        myPrintFile = New PrintBackgroundFalse
        myPrintFile.ProcessInfo.myWordDoc = myWordDoc
        ' A page range is printed only when both ends are given; otherwise the whole document prints.
        If myPageFrom > 0 And myPageTo > 0 Then
            ' Examples: From 2 and To 5 give "2-5"; From 3 with To 0 prints the whole document.
            myPrintFile.ProcessInfo.myPrintOutRange = Microsoft.Office.Interop.Word.WdPrintOutRange.wdPrintRangeOfPages
            myPrintFile.ProcessInfo.settingPages = myPageFrom & "-" & myPageTo
        Else
            myPrintFile.ProcessInfo.myPrintOutRange = Microsoft.Office.Interop.Word.WdPrintOutRange.wdPrintAllDocument
            myPrintFile.ProcessInfo.settingPages = ""
        End If
        myPrintFile.ProcessInfo.PageType = myPageTypes
        myPrintFile.ProcessInfo.settingCopies = myPrinterSettings.Copies
        myPrintFile.ProcessInfo.settingCollate = myPrinterSettings.Collate
        PrintDOC = myPrintFile.PrintFile()
        myPrintFile = Nothing
        WriteToLog("PrintDOC", "Printed " & fileName & ": " & PrintDOC)

        debugSection = 14
        ' The document is closed unsaved and released before Word itself is quit.
        myWordDoc.Close(SaveChanges:=False)
        ElnetoShared.CYSUtil.YSUtil_DestroyComObject(myWordDoc)
        myWordDoc = Nothing
        CloseWord()
        Exit Function

Err_Handler:
        Dim errDescription As String
        Dim myErr As ErrObject = Err()

        errDescription = myErr.Description
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " & debugSection & ".  Reason: " & errDescription, MsgBoxResult.Ok, "AutoPrintPro.PrintDOC")
        ' On error, Word is quit if still open. The return value stays False from entry.
        If m_myWordApp IsNot Nothing Then CloseWord()
    End Function

    ''' <summary>
    ''' Starts Word with up to 10 attempts and returns whether one succeeded. A failure to create
    ''' the instance is reported and retried. When the message says "The RPC server is unavailable",
    ''' it first waits a second and forces a full collection. Failures while applying the quiet
    ''' settings are reported but still count as success, so Word may run with some of its defaults
    ''' unchanged.
    ''' </summary>
    Private Function OpenWord() As Boolean
        Dim mydebug As Integer
        Dim attempts As Integer = 0
        Dim success As Boolean = False
        mydebug = 10

        While Not success And attempts < 10
            Try

                m_myWordApp = New Microsoft.Office.Interop.Word.Application
                Dim idleFound As Boolean = False
                Dim iterations As Integer = 0

                mydebug = 20
                Try
                    ' ForceDisable stops macros in the files Word opens here. CloseWord puts back
                    ' the value saved in GlobalShared.m_WordSetting.
                    m_myWordApp.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable

                    mydebug = 22
                    m_myWordApp.DisplayAlerts = Microsoft.Office.Interop.Word.WdAlertLevel.wdAlertsNone
                    m_myWordApp.Options.CheckSpellingAsYouType = False
                    m_myWordApp.Options.CheckGrammarAsYouType = False

                    m_myWordApp.Options.CheckGrammarWithSpelling = False

                Catch ex As Exception
                    Dim myErrorText As String
                    myErrorText = "Error occurred at " & mydebug & ".  Reason: " & ex.Message

                    ElnetoShared.CYSUtil.YSUtil_MsgBox(myErrorText, MsgBoxResult.Ok, "AutoPrintPro.OpenWord")
                End Try

                success = True

            Catch ex As Exception
                If ex.Message.Contains("The RPC server is unavailable") Then
                    Application.DoEvents()
                    Threading.Thread.Sleep(1000)
                    System.GC.Collect(System.GC.MaxGeneration)

                End If
                Dim myErrorText As String
                myErrorText = "Error occurred at " & mydebug & ".  Reason: " & ex.Message

                ElnetoShared.CYSUtil.YSUtil_MsgBox(myErrorText, MsgBoxResult.Ok, "AutoPrintPro.OpenWord")
                attempts = attempts + 1
            End Try
        End While

        Return success

    End Function

    ''' <summary>
    ''' Quits and releases the Word instance in three independent steps. First it restores the
    ''' user's options from GlobalShared.m_WordSetting, then quits without saving, then releases the
    ''' COM object and forces a full collection. Each step has its own handler, so a failure in one
    ''' still lets the next run. Only a failure in the release step returns False.
    ''' </summary>
    Private Function CloseWord() As Boolean
        Dim mydebug As Integer
        Dim attempts As Integer = 0

        mydebug = 2
        Try
            m_myWordApp.AutomationSecurity = GlobalShared.m_WordSetting.wordAppAutomationSecurity
            m_myWordApp.DisplayAlerts = GlobalShared.m_WordSetting.wordAppDisplayAlerts
            m_myWordApp.Options.CheckSpellingAsYouType = GlobalShared.m_WordSetting.wordAppOptionsCheckSpellingAsYouType
            m_myWordApp.Options.CheckGrammarAsYouType = GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarAsYouType
            m_myWordApp.Options.CheckGrammarWithSpelling = GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarWithSpelling
        Catch ex As Exception
            Dim myErrorText As String
            myErrorText = "Error occurred at line " & mydebug & ".  Reason: " & ex.Message

            ElnetoShared.CYSUtil.YSUtil_MsgBox(myErrorText, MsgBoxResult.Ok, "AutoPrintPro.CloseWord")
        End Try

        mydebug = 4
        Try
            m_myWordApp.Quit(False, False, False)
            Application.DoEvents()
        Catch ex As Exception
            Dim myErrorText As String
            myErrorText = "Error occurred at line " & mydebug & ".  Reason: " & ex.Message

            ElnetoShared.CYSUtil.YSUtil_MsgBox(myErrorText, MsgBoxResult.Ok, "AutoPrintPro.CloseWord")
        End Try

        mydebug = 6
        Try
            ElnetoShared.CYSUtil.YSUtil_DestroyComObject(m_myWordApp)
            m_myWordApp = Nothing
            mydebug = 8
            GC.Collect(GC.MaxGeneration)
            Return True
        Catch ex As Exception
            Dim myErrorText As String
            myErrorText = "Error occurred at line " & mydebug & ".  Reason: " & ex.Message
            ElnetoShared.CYSUtil.YSUtil_MsgBox(myErrorText, MsgBoxResult.Ok, "AutoPrintPro.CloseWord")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the email header block at the top of the Word document holding a saved body. The
    ''' From and Subject labels are chosen by Outlook's UI language ID, with English for unknown
    ''' IDs. If sentence 1 starts with From and contains Subject, only that sentence is deleted.
    ''' Otherwise the first of the first nine sentences that starts with Subject marks the end of
    ''' the header. Sentences from there back to 1 are deleted last-first so earlier indexes do not
    ''' shift: a Subject at sentence 4 removes 4, 3, 2 and 1.
    ''' </summary>
    Private Sub RemoveEmailHeader(ByVal myWordDoc As Microsoft.Office.Interop.Word.Document)
        On Error GoTo Err_Handler

        ' check first line to see if an email header needs deleting
        ' then quit if no other header info needs deleting (ie. no date in outlook 03 format)
        Dim fromString As String
        Dim subjectString As String
        Dim pageString As String
        ' Decimal Windows language IDs grouped by language, for example 1033 for US English and
        ' 1031 for German.
        Select Case ProcessInfo.olApp.LanguageSettings.LanguageID(Microsoft.Office.Core.MsoAppLanguageID.msoLanguageIDExeMode)
            Case Is = 1033, 2057, 3081, 4105, 5129, 6153, 7177, 8201, 9225, 10249, 11273, 12297, 13321, 14345
                ' English
                fromString = "From:"
                subjectString = "Subject:"
            Case Is = 1031, 3079, 4103, 5127
                ' German
                fromString = "Von:"
                subjectString = "Betreff:"
            Case Is = 1034, 3082, 4106, 5130, 6154, 7178, 8202, 9226, 10250, 11274, 12298, 13322, 14346, 15370, 16394, 18442, 19466, 20490
                ' Spanish
                fromString = "De:"
                subjectString = "Asunto:"
            Case Is = 2070
                ' Portuguese
                fromString = "De:"
                subjectString = "Assunto:"
            Case Is = 1036, 3084, 5132, 6156, 7180, 8204, 9228, 10252, 11276, 12300, 13324, 14348, 15372
                ' French
                fromString = "De:"
                subjectString = "Objet:"
            Case Is = 1049, 2073
                ' In Russian (1049)
                fromString = "Ot:"
                subjectString = "Тема:"
            Case Is = 1030
                ' in Danish (Dansk) (1030)
                fromString = "Fra:"
                subjectString = "Emne:"
            Case Is = 1044, 2068
                ' Norwegian
                fromString = "Fra:"
                subjectString = "Emnet:"
            Case Is = 1053, 2077
                ' Swedish
                fromString = "Från:"
                subjectString = "Ämne:"
            Case Is = 1040
                ' Italian
                fromString = "Da:"
                subjectString = "Oggetto:"
            Case Is = 1078
                ' afrikaans
                fromString = "Van:"
                subjectString = "Onderwerp:"
            Case Is = 1045
                ' Polish
                fromString = "Z:"
                subjectString = "Temat:"
            Case Is = 1032
                ' Greek(1032)
                fromString = "Από:"
                subjectString = "Θέμα:"

            Case Else
                ' this is default for now.
                fromString = "From:"
                subjectString = "Subject:"


        End Select

        Dim linesOfHeaders As Integer = 0
        Dim myNoOfLines As Integer
        Dim txt As Microsoft.Office.Interop.Word.Sentences = myWordDoc.Sentences
        If txt IsNot Nothing Then
            WriteToLog("RemoveEmailHeader", "Number of lines: " & txt.Count)
            Dim line As Microsoft.Office.Interop.Word.Range = txt.Item(1)
            Dim lineText As String = line.Text
            WriteToLog("RemoveEmailHeader", "Checking line: " & lineText)
            If lineText.StartsWith(fromString) And lineText.Contains(subjectString) Then
                WriteToLog("RemoveEmailHeader", "Removing " & line.Text)
                line.Delete()
                line = Nothing
            Else
                myNoOfLines = txt.Count
                Dim i As Integer
                For i = 1 To myNoOfLines
                    line = myWordDoc.Sentences.Item(i)

                    If line IsNot Nothing Then
                        lineText = line.Text
                        WriteToLog("RemoveEmailHeader", "Checking line: " & lineText)

                        If lineText.StartsWith(subjectString) Then
                            linesOfHeaders = i
                            Exit For
                        End If
                    End If
                    line = Nothing
                    If i > 8 Then Exit For
                Next

                If linesOfHeaders > 0 Then
                    WriteToLog("RemoveEmailHeader", "Removing the first " & linesOfHeaders & " lines")
                    Dim k As Integer
                    For k = linesOfHeaders To 1 Step -1
                        Dim tmp As Microsoft.Office.Interop.Word.Range = myWordDoc.Sentences.Item(k)
                        WriteToLog("RemoveEmailHeader", "Removing " & tmp.Text)
                        tmp.Delete()
                        tmp = Nothing
                    Next k
                End If
            End If
        End If

        Exit Sub

Err_Handler:
        Dim errDescription As String
        Dim myErr As ErrObject = Err()

        errDescription = myErr.Description
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & errDescription, MsgBoxResult.Ok, "AutoPrintPro.RemoveEmailHeader")

    End Sub

    ''' <summary>
    ''' Adds the mailbox owner's name at the very start of the document. Reading layout is switched
    ''' off so the range can be edited. The name is inserted at position 0 in bold 12 pt Segoe UI,
    ''' followed by a space, a line break and a new paragraph. A 3 pt black single line is then
    ''' anchored to that range, 2 points below its paragraph top and spanning the full margin width.
    ''' An empty name leaves the document untouched.
    ''' </summary>
    Private Sub PrependAccountName(ByVal mailboxOwnerName As String, ByVal myWordDoc As Microsoft.Office.Interop.Word.Document)
        On Error GoTo Err_Handler
        Dim myLine As Microsoft.Office.Interop.Word.Shape
        Dim myLineFormat As Microsoft.Office.Interop.Word.LineFormat
        Dim mydebug As Integer = 2
        Dim myNameSourceRange As Microsoft.Office.Interop.Word.Range = Nothing
        If Not mailboxOwnerName = "" Then

            WriteToLog("PrependAccountName", "Word Version: " & m_myWordApp.Version)
            mydebug = 4
            Dim myDocActiveWindow As Microsoft.Office.Interop.Word.Window = myWordDoc.ActiveWindow
            Dim myDocView As Microsoft.Office.Interop.Word.View = myDocActiveWindow.View
            myDocView.ReadingLayout = False
            myDocView = Nothing
            myDocActiveWindow = Nothing

            Dim oRange As Microsoft.Office.Interop.Word.Range
            mydebug = 400
            myWordDoc.SelectAllEditableRanges()


            mydebug = 40
            Dim myFromEmailRange As Microsoft.Office.Interop.Word.Range = myWordDoc.Range(0, 0)

            mydebug = 41
            myFromEmailRange.Select()

            mydebug = 42
            myNameSourceRange = myFromEmailRange

            Dim newFont As Microsoft.Office.Interop.Word.Font
            If myNameSourceRange.Font Is Nothing Then
                mydebug = 43
                newFont = New Microsoft.Office.Interop.Word.Font
                mydebug = 44
                myNameSourceRange.Font = newFont
            Else
                mydebug = 45
                newFont = myNameSourceRange.Font
            End If
            newFont.Name = "Segoe UI"
            newFont.Bold = True
            newFont.Size = 12

            mydebug = 46
            myNameSourceRange.Text = mailboxOwnerName
            mydebug = 48
            myNameSourceRange.InsertAfter(" " & Chr(13) & Chr(10))
            mydebug = 49
            myNameSourceRange.InsertParagraphAfter()


            mydebug = 6
            myLine = myWordDoc.Shapes.AddLine(0.0, 0.0, 300.0, 0.0, myNameSourceRange)
            myLine.RelativeVerticalPosition = Microsoft.Office.Interop.Word.WdRelativeVerticalPosition.wdRelativeVerticalPositionParagraph
            myLine.TopRelative = 2
            myLine.RelativeHorizontalSize = Microsoft.Office.Interop.Word.WdRelativeHorizontalSize.wdRelativeHorizontalSizeMargin
            myLine.RelativeHorizontalPosition = Microsoft.Office.Interop.Word.WdRelativeHorizontalPosition.wdRelativeHorizontalPositionCharacter
            myLine.LeftRelative = 0
            myLine.WidthRelative = 100
            myLineFormat = myLine.Line
            myLineFormat.ForeColor.RGB = RGB(0, 0, 0)
            myLineFormat.Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
            myLineFormat.Weight = 3
            myLineFormat.Visible = True
            myNameSourceRange = Nothing
        End If

        Exit Sub

Err_Handler:
        Dim errDescription As String
        Dim myErr As ErrObject = Err()
        Dim myErrorText As String

        errDescription = myErr.Description
        myErrorText = "Error occurred at line " & mydebug & ".  Reason: " & errDescription
        ElnetoShared.CYSUtil.YSUtil_MsgBox(myErrorText, MsgBoxResult.Ok, "AutoPrintPro.PrependAccountName")

    End Sub

    ''' <summary>
    ''' Picks the name to show for the mail's mailbox. The current session user's name is read first
    ''' as a fallback. A mail in a delegate Exchange mailbox store reports that store's owner; any
    ''' other store reports the current user. On error the message is shown and the fallback is
    ''' returned, which is Nothing if the first lookup itself failed.
    ''' </summary>
    Private Function FetchMailboxOwnerName(ByVal myRDOMail As RDOMail) As String
        On Error GoTo Err_Handler
        Dim myDebug As Integer = 4
        Dim currentUserName As String
        Dim myOwner As Redemption.RDOAddressEntry
        Dim myExchangeMailBoxStore As Redemption.RDOExchangeMailboxStore
        Dim myStore As Redemption.RDOStore
        myOwner = ProcessInfo.RdoSession.CurrentUser()
        currentUserName = myOwner.Name
        myOwner = Nothing

        myDebug = 6
        myStore = myRDOMail.Store
        Dim myMailBoxOwnerName As String

        If myStore.StoreKind = Redemption.TxStoreKind.skDelegateExchangeMailbox Then

            myDebug = 8
            myExchangeMailBoxStore = myStore
            myOwner = myExchangeMailBoxStore.Owner
            myMailBoxOwnerName = myOwner.Name
            myOwner = Nothing
            myExchangeMailBoxStore = Nothing
        Else
            myDebug = 10
            myOwner = ProcessInfo.RdoSession.CurrentUser()
            myMailBoxOwnerName = myOwner.Name
            myOwner = Nothing
        End If


        myStore = Nothing
        ' Clearing the ByVal parameter drops only this method's reference; the caller's variable
        ' is untouched.
        myRDOMail = Nothing

        FetchMailboxOwnerName = myMailBoxOwnerName

        Exit Function
Err_Handler:
        Dim errDescription As String
        Dim myErr As ErrObject = Err()
        Dim myErrorText As String

        errDescription = myErr.Description
        myErrorText = "Error occurred at line " & myDebug & ".  Reason: " & errDescription
        ElnetoShared.CYSUtil.YSUtil_MsgBox(myErrorText, MsgBoxResult.Ok, "AutoPrintPro.FetchMailboxOwnerName")
        FetchMailboxOwnerName = currentUserName
        Exit Function

    End Function

    ''' <summary>
    ''' Adds page numbers to the first section only. "Top" selects the headers and any other
    ''' vertical value the footers. "Left" and "Right" set the alignment, and any other horizontal
    ''' value centres the number. The True argument also shows the number on the first page. Returns
    ''' True on success, False after a reported error.
    ''' </summary>
    Private Function AddBasicPageNumbers(ByVal myWordDoc As Microsoft.Office.Interop.Word.Document) As Boolean
        On Error GoTo Err_Handler
        AddBasicPageNumbers = False

        Dim mydebug As Integer
        Dim myVerticalLocationText As String
        Dim myHorizontalLocationText As String
        myVerticalLocationText = ProcessInfo.Rule.OptionsAddPageNumbersLocationVertical
        myHorizontalLocationText = ProcessInfo.Rule.OptionsAddPageNumbersLocationHorizontal

        Dim location As String
        location = myHorizontalLocationText & " " & myVerticalLocationText
        WriteToLog("AddBasicPageNumbers", "Adding page numbers to the " & location)
        Dim mySection As Microsoft.Office.Interop.Word.Section = myWordDoc.Sections(1)
        Dim myHF As Microsoft.Office.Interop.Word.HeadersFooters
        If myVerticalLocationText = "Top" Then
            myHF = mySection.Headers
        Else
            myHF = mySection.Footers
        End If
        myHF.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).LinkToPrevious = True
        Dim myPageNumbers As Microsoft.Office.Interop.Word.PageNumbers
        myPageNumbers = myHF.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary).PageNumbers
        If myHorizontalLocationText = "Left" Then
            myPageNumbers.Add(Microsoft.Office.Interop.Word.WdPageNumberAlignment.wdAlignPageNumberLeft, True)
        ElseIf myHorizontalLocationText = "Right" Then
            myPageNumbers.Add(Microsoft.Office.Interop.Word.WdPageNumberAlignment.wdAlignPageNumberRight, True)
        Else
            myPageNumbers.Add(Microsoft.Office.Interop.Word.WdPageNumberAlignment.wdAlignPageNumberCenter, True)
        End If
        myPageNumbers = Nothing

        myHF = Nothing
        mySection = Nothing

        Return True

Err_Handler:
        Dim errDescription As String
        Dim myErr As ErrObject = Err()
        Dim myErrorText As String

        errDescription = myErr.Description
        myErrorText = "Error occurred at line " & mydebug & ".  Reason: " & errDescription
        ElnetoShared.CYSUtil.YSUtil_MsgBox(myErrorText, MsgBoxResult.Ok, "AutoPrintPro.AddBasicPageNumbers")
        AddBasicPageNumbers = False
        Exit Function

    End Function

    ''' <summary>
    ''' Prints a workbook through a hidden, non-interactive Excel with alerts and link prompts off.
    ''' The workbook opens read-only, with the decrypted password when the rule has one. It prints
    ''' to the rule printer with that printer's copies and collate settings. Excel quits only if no
    ''' workbooks remain open.
    ''' </summary>
    Public Function PrintXLS(ByVal strPath As String) As Boolean
        Dim myExcelApp As Microsoft.Office.Interop.Excel.Application
        Dim myExcelWorkBooks As Microsoft.Office.Interop.Excel.Workbooks
        Dim myExcelWorkBook As Microsoft.Office.Interop.Excel.Workbook
        Dim myExcelWorksheets As Microsoft.Office.Interop.Excel.Sheets
        Dim myExcelPassword As String
        Dim strPass As String
        Dim myPrinters As CPrinterSettings
        Dim myPrinterSettings As System.Drawing.Printing.PrinterSettings
        Dim myPrinterCollate As Boolean
        Dim myPrinterCopies As Int16
        Dim myPrinterFromPage As Integer
        Dim myPrinterToPage As Integer
        Dim myPrinterName As String
        Dim Temp As Object = Nothing
        Dim myUpdateLinks As Integer = 2
        Dim debugSection As Integer = 2
        On Error GoTo Err_Handler
        PrintXLS = False

        WriteToLog("PrintXLS", "Preparing to print " & strPath)

        debugSection = 2
        myExcelApp = New Microsoft.Office.Interop.Excel.Application
        myExcelApp.DisplayAlerts = False
        myExcelApp.ShowStartupDialog = False
        myExcelApp.ShowWindowsInTaskbar = False
        myExcelApp.AskToUpdateLinks = False
        myExcelApp.Interactive = False
        myExcelApp.Visible = False

        debugSection = 4
        myExcelWorkBooks = myExcelApp.Workbooks

        Dim Editable, Notify, Converter, AddToMru
        ' The Excel password is stored encrypted in the rule and decrypted only when it is
        ' non-empty.
        If Not (ProcessInfo.Rule.OptionsExcelPassword = "") Then
            WriteToLog("PrintXLS", "Opening (with password) xls: " & strPath)
            Dim myEncryption As ElnetoRegistration.CEncryption = New ElnetoRegistration.CEncryption

            myExcelPassword = myEncryption.Decrypt(ProcessInfo.Rule.OptionsExcelPassword)
            myEncryption = Nothing
            myExcelWorkBook = myExcelWorkBooks.Open(strPath, myUpdateLinks, True, , myExcelPassword)
        Else
            myExcelWorkBook = myExcelWorkBooks.Open(strPath, myUpdateLinks, True)
        End If


        If myExcelWorkBook IsNot Nothing Then
            debugSection = 6
            myExcelWorkBook.DoNotPromptForConvert = True

            myPrinters = New CPrinterSettings
            myPrinterSettings = myPrinters.FetchPrinterSettings(ProcessInfo.Rule.SettingsPrinterName)
            'Get the printing properties from the settings module
            myPrinters = Nothing
            myPrinterCollate = myPrinterSettings.Collate
            myPrinterCopies = myPrinterSettings.Copies
            myPrinterFromPage = myPrinterSettings.FromPage
            myPrinterToPage = myPrinterSettings.ToPage
            myPrinterName = myPrinterSettings.PrinterName

            ' OptionsExcelWorksheetsToPrint sets the scope: 0 prints the whole workbook, a
            ' negative value the last sheet, and a positive value the first sheet. So -1 prints
            ' sheet number Count, and 3 still prints sheet 1.
            If ProcessInfo.Rule.OptionsExcelWorksheetsToPrint = 0 Then
                debugSection = 8
                WriteToLog("PrintXLS", "Printing entire workbook to " & myPrinterName)
                myExcelWorkBook.PrintOutEx(, , myPrinterCopies, Temp, myPrinterName, Temp, myPrinterCollate, Temp)
            Else
                debugSection = 9
                myExcelWorksheets = myExcelWorkBook.Sheets
                Dim mySheetIndex As Integer
                If ProcessInfo.Rule.OptionsExcelWorksheetsToPrint < 0 Then
                    'printing last
                    mySheetIndex = myExcelWorksheets.Count
                    WriteToLog("PrintXLS", "Printing last worksheet to " & myPrinterName)
                Else
                    mySheetIndex = 1
                    WriteToLog("PrintXLS", "Printing first worksheet to " & myPrinterName)
                End If
                debugSection = 10
                ' PrintOutEx argument order here: from, to, copies, preview, printer name,
                ' print-to-file, collate, file name.
                myExcelWorksheets.Item(mySheetIndex).PrintOutEx(, , myPrinterCopies, , myPrinterName, Temp, myPrinterCollate, Temp)
                ElnetoShared.CYSUtil.YSUtil_DestroyComObject(myExcelWorksheets)
                myExcelWorksheets = Nothing
            End If
        End If

        debugSection = 11
        ' The workbook is marked saved so closing it does not prompt.
        myExcelWorkBook.Saved = True
        myExcelWorkBook.Close(False)
        ElnetoShared.CYSUtil.YSUtil_DestroyComObject(myExcelWorkBook)
        debugSection = 12

        If myExcelWorkBooks.Count = 0 Then
            myExcelApp.Quit()
        End If
        PrintXLS = True
        myExcelWorkBook = Nothing
        myExcelWorkBooks = Nothing
        myExcelApp = Nothing
        Exit Function
Err_Handler:
        Dim errDescription As String
        Dim myErr As ErrObject = Err()

        errDescription = myErr.Description()
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " & debugSection & ".  Reason: " & errDescription, MsgBoxResult.Ok, "AutoPrintPro.PrintXLS")
        PrintXLS = False
    End Function

    ''' <summary>
    ''' Delegates to CPrintHTML with the whole rule. An error is reported and the result stays
    ''' False.
    ''' </summary>
    Public Function PrintHTML(ByVal strPath As String) As Boolean
        On Error GoTo Err_Handler
        PrintHTML = False


        Dim myPrintHTML As CPrintHTML
        myPrintHTML = New CPrintHTML()
        PrintHTML = myPrintHTML.PrintHTML(strPath, ProcessInfo.Rule)
        myPrintHTML = Nothing
        Exit Function

Err_Handler:
        Dim myIntLineNo As Integer
        Dim errDescription As String
        Dim myErr As ErrObject = Err()

        errDescription = myErr.Description
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " & myIntLineNo & ". Reason: " & errDescription, MsgBoxResult.Ok, "AutoPrintPro.PrintHTML")
    End Function

    ''' <summary>
    ''' Converts a document Word can open into a PDF and returns the PDF path, or "" on failure. The
    ''' target name swaps an .HTML, .html, .HTM or .htm extension for .pdf, testing those spellings
    ''' in that order, so "page.htm" becomes "page.pdf". Oversized inline images are scaled down
    ''' first. For files not in Word's own formats, over-wide tables are also shrunk before saving
    ''' as PDF.
    ''' </summary>
    Private Function SaveDOCAsPDF(ByVal wordApp As Microsoft.Office.Interop.Word.Application, ByVal wordDocFileName As String) As String
        Dim extension As String

        ' The extension is uppercased so the Word-format test below ignores case.
        extension = System.IO.Path.GetExtension(wordDocFileName)
        extension = extension.ToUpper

        On Error GoTo Err_Handler
        SaveDOCAsPDF = ""
        If True Then
            Dim WordDoc As Microsoft.Office.Interop.Word.Document
            Dim oKey As Object
            Dim oSaveFormat As Microsoft.Office.Interop.Word.WdSaveFormat

            WordDoc = wordApp.Documents.Open(wordDocFileName, ConfirmConversions:=False, ReadOnly:=True, AddToRecentFiles:=False, Visible:=True)

            If WordDoc IsNot Nothing Then
                If wordDocFileName.Contains("HTML") Then
                    wordDocFileName = wordDocFileName.Replace(".HTML", ".pdf")
                ElseIf wordDocFileName.Contains("html") Then
                    wordDocFileName = wordDocFileName.Replace(".html", ".pdf")
                ElseIf wordDocFileName.Contains("HTM") Then
                    wordDocFileName = wordDocFileName.Replace(".HTM", ".pdf")
                ElseIf wordDocFileName.Contains("htm") Then
                    wordDocFileName = wordDocFileName.Replace(".htm", ".pdf")
                End If

                'adjust width if needed
                Dim i As Integer
                ' An image wider than the page is scaled to the printable width, as a percentage.
                ' For example, a page width of 612 with margins of 72 each and an image width of
                ' 936 gives (612 - 72 - 72) / 936 × 100 = 50. Errors are trapped per image so one
                ' bad shape does not stop the rest.
                For i = 1 To WordDoc.InlineShapes.Count
                    On Error Resume Next
                    Dim embeddedImage As Microsoft.Office.Interop.Word.InlineShape = WordDoc.InlineShapes(i)
                    If embeddedImage.Width > WordDoc.PageSetup.PageWidth Then
                        Dim myScaling As Single = ((WordDoc.PageSetup.PageWidth - WordDoc.PageSetup.RightMargin - WordDoc.PageSetup.LeftMargin) / embeddedImage.Width) * 100
                        embeddedImage.ScaleWidth = myScaling
                        WriteToLog("SaveDOCAsPDF", "ScaleWidth: " & myScaling)
                    End If
                    embeddedImage = Nothing
                    Err.Clear()
                    On Error GoTo Err_Handler
                Next i


                Dim tbl As Microsoft.Office.Interop.Word.Tables = WordDoc.Tables
                If tbl.Count > 0 Then
                    Dim x As Integer
                    Dim yTemp As Integer
                    Dim Col As Microsoft.Office.Interop.Word.Column
                    Dim myTotalWidth As Integer
                    For x = 1 To tbl.Count

                        ' Tables in Word's own formats are left as laid out; only tables from
                        ' other sources, such as HTML, are checked.
                        If extension = ".DOCX" OrElse extension = ".DOCM" OrElse
                            extension = ".DOTX" OrElse extension = ".DOTM" OrElse
                            extension = ".DOC" OrElse extension = ".DOT" Then
                            Continue For
                        End If

                        On Error Resume Next

                        Dim resize As Microsoft.Office.Interop.Word.Table = tbl.Item(x)

                        For yTemp = 1 To resize.Columns.Count
                            Col = resize.Columns.Item(yTemp)
                            myTotalWidth = myTotalWidth + Col.Width
                        Next
                        ' A table whose column widths add up to more than the printable width is
                        ' set to 100% preferred width, 8 pt text and autofit to the window.
                        If myTotalWidth > (WordDoc.PageSetup.PageWidth - WordDoc.PageSetup.RightMargin - WordDoc.PageSetup.LeftMargin) Then
                            resize.Select()
                            resize.PreferredWidthType = Microsoft.Office.Interop.Word.WdPreferredWidthType.wdPreferredWidthPercent
                            resize.PreferredWidth = 100.0
                            resize.Range.Font.Size = 8
                            resize.AllowAutoFit = True
                            resize.AutoFitBehavior(Microsoft.Office.Interop.Word.WdAutoFitBehavior.wdAutoFitWindow)
                            resize.UpdateAutoFormat()
                        End If


                        Err.Clear()
                        On Error GoTo Err_Handler


                    Next
                End If
                tbl = Nothing


                oSaveFormat = Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatPDF

                ' Saved in PDF format under the new name. Saved = True lets Close leave without a
                ' prompt.
                WordDoc.SaveAs(wordDocFileName, oSaveFormat, AddToRecentFiles:=False)
                WordDoc.Saved = True

                'NOTE: if there are no changes since last save it wont do a save and will leave other formats behind!

                WordDoc.Close(SaveChanges:=False)

                ElnetoShared.CYSUtil.YSUtil_DestroyComObject(WordDoc)
                WordDoc = Nothing

                Return wordDocFileName
            End If
        End If

        Exit Function

Err_Handler:
        Dim myText As String
        Dim myErr As ErrObject = Err()

        myText = "Error occurred.  Reason: " & myErr.Description

        ElnetoShared.CYSUtil.YSUtil_MsgBox(myText, MsgBoxResult.Ok, "AutoPrintPro.SaveDOCAsPDF")

    End Function

    ''' <summary>
    ''' Prints an image through the external helper with the fixed style "ProImagePrint". Unlike
    ''' PrintPDF, the request names the rule printer and carries an empty password. The image
    ''' options go to the registry before launch. The wait is capped at 300 polls of 200 ms, or 60
    ''' seconds, and the method returns True after it; an error returns False.
    ''' </summary>
    Public Function PrintImage(ByVal strPath As String) As Boolean

        'NOTE: Use 32-bit VCOMPONENTS if in 64, or 64 if 64-bit (Power Pack June 2013)

        Dim Shell As Object
        On Error GoTo Err_Handler
        PrintImage = False

        'then call the exe and confirm it is not still running

        Dim printhelperName As String = "PrintHelperGnostice"

        Dim mycheck As New CProcessList
        Dim myIsRunning As Boolean = mycheck.IsProcessRunning(printhelperName)
        If myIsRunning Then
            Dim myWarning As String = "Error occurred.  Trying to print a new file before the previous one has fully exited. Increase the delay between print jobs. Continuing anyway..."
            ElnetoShared.CYSUtil.YSUtil_MsgBox(myWarning, 0, "AutoPrintPro.PrintItem")
        End If
        mycheck = Nothing               'Destroy This VB Object

        Dim xmlFileName As String
        Dim w As System.IO.StreamWriter

        xmlFileName = ElnetoShared.CYSUtil.YSUtil_GetUserTempFolder(False) & GlobalShared.GetUniqueXMLFileName()
        w = New System.IO.StreamWriter(xmlFileName, False) ' file name,append=true/false

        w.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        w.WriteLine("<PrinterRequest>")
        w.WriteLine("<Section>AutoPrintPro</Section>")
        w.WriteLine("<FriendlyName>Auto Print Pro</FriendlyName>")
        Dim myPrintStyle As String = "ProImagePrint"
        w.WriteLine("<PrintStyle>" & myPrintStyle & "</PrintStyle>")
        w.WriteLine("<PrinterName>" & ProcessInfo.Rule.SettingsPrinterName & "</PrinterName>")
        w.WriteLine("<PDF_DPI>" & "300" & "</PDF_DPI>")
        w.WriteLine("<Password></Password>")
        Dim xmlPath As String = strPath.Replace("&", "&amp;")  ' if theres a naked & char, it blows up the XML parser on input of it at print time
        WriteToLog("PrintItem", "New strPath: " & xmlPath)
        w.WriteLine("<FileToPrint>" & "CDATA[" & xmlPath & "]" & "</FileToPrint>")

        w.WriteLine("</PrinterRequest>")

        w.Flush()
        w.Close()
        w.Dispose()
        w = Nothing

        Dim debugLine As Integer

        debugLine = 12
        'action to Reduce to fit. based on what ever setting is.
        If ProcessInfo.Rule.OptionsPDFPageScaling = 0 Then
            ' ImagePageScaling is written here from the PDF scaling option and again below from
            ' OptionsImagePageScaling. The later write is the value that remains.
            SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ImagePageScaling", 0)
        ElseIf ProcessInfo.Rule.OptionsPDFPageScaling = 1 Then
            SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ImagePageScaling", 1)
        ElseIf ProcessInfo.Rule.OptionsPDFPageScaling = 2 Then
            SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ImagePageScaling", 2)
        End If


        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ImageAutoRotateWanted", ProcessInfo.Rule.OptionsImageAutoRotateWanted.ToString())
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ImageOffsetHardMarginsWanted", ProcessInfo.Rule.OptionsImageOffsetHardMarginsWanted)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ImagePagePositionHorizontal", ProcessInfo.Rule.OptionsImagePagePositionHorizontal)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ImagePagePositionVertical", ProcessInfo.Rule.OptionsImagePagePositionVertical)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ImagePageScaling", ProcessInfo.Rule.OptionsImagePageScaling)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ImagePageTypes", ProcessInfo.Rule.OptionsImagePageTypes)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ImagePageFrom", ProcessInfo.Rule.OptionsImagePageFrom)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ImagePageTo", ProcessInfo.Rule.OptionsImagePageTo)
        SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "SettingsPrinterName", ProcessInfo.Rule.SettingsPrinterName)

        WriteToLog("PrintItem", "Preparing image at " & strPath)
        Files.WaitForFile(strPath, "AutoPrintPro", "Auto Print Pro")

        Dim winstyle As Integer = 0
        Dim winaction As String
        Dim helperExePath As String
        Dim parms As String
        Dim workingdir As String
        Dim myResult As Integer
        winaction = "Open"

        helperExePath = """" & My.Application.Info.DirectoryPath & "\" & printhelperName & ".exe " & """"
        parms = """" & xmlFileName & """"
        workingdir = ""
        SafeNativeMethods.ShellExecute(winstyle, winaction, helperExePath, parms, workingdir, 0)

        mycheck = New CProcessList
        myIsRunning = mycheck.IsProcessRunning(printhelperName)
        Dim myTimeout As Integer
        myTimeout = 300
        While myIsRunning
            Threading.Thread.Sleep(200)
            System.Windows.Forms.Application.DoEvents()
            mycheck = New CProcessList   'default seems to be freeze process list until destruction, so need to constantly recreate object
            myIsRunning = mycheck.IsProcessRunning(printhelperName)
            If myTimeout = 0 Then
                myIsRunning = False
            Else
                myTimeout = myTimeout - 1
            End If
        End While


        'Wait for the printing to end.
        WriteToLog("PrintItem", "Successfully submitted image print job")
        Return True

Err_Handler:
        Dim errDescription As String
        Dim myErr As ErrObject = Err()
        Dim myErrorText As String

        errDescription = myErr.Description
        myErrorText = "Error occurred printing image. Reason: " & errDescription
        ElnetoShared.CYSUtil.YSUtil_MsgBox(myErrorText, MsgBoxResult.Ok, "AutoPrintPro.PrintImage")
    End Function
    ''' <summary>
    ''' Prints the contents of a ZIP file in two passes. The first pass extracts each unencrypted
    ''' entry whose attributes are zero or include Normal or Archive, each to a fresh temp file that
    ''' keeps the entry's extension. The second pass prints those files by lowercase extension,
    ''' recursing into nested archives, and stops at the first failure. Each success is followed by
    ''' Pause, which deletes the extracted file once it is released. The rule's filters and
    ''' exceptions list are not applied to entries. A non-ZIP file extracts nothing and returns
    ''' False.
    ''' </summary>
    Public Function PrintZip(ByVal strPath As String, ByVal printEverything As Boolean) As Boolean
        On Error GoTo Err_Handler
        PrintZip = False

        Dim zipFileName As String
        Dim zipFile As C1ZipFile
        Dim zipEntry As C1ZipEntry
        Dim zips As C1ZipEntryCollection

        Dim zipIndex As Integer

        Dim destFileName As String
        Dim destFileExtension As String
        Dim debugSection As Integer = 2
        Dim item As Object

        Dim myAttachments As ArrayList = New ArrayList

        zipFileName = strPath
        debugSection = 4
        If C1ZipFile.IsZipFile(zipFileName) Then
            zipFile = New C1ZipFile(zipFileName)
            zips = zipFile.Entries
            debugSection = 6
            WriteToLog("PrintZip", "Count of Attachments: " & zips.Count)
            For zipIndex = 0 To zips.Count - 1
                debugSection = 8
                zipEntry = zips.Item(zipIndex)
                WriteToLog("PrintZip", "zipIndex " & zipIndex)
                If Not zipEntry Is Nothing Then
                    debugSection = 10

                    If (zipEntry.Attributes And IO.FileAttributes.Normal) > 0 Or (zipEntry.Attributes And IO.FileAttributes.Archive) > 0 Or zipEntry.Attributes = 0 Then
                        If Not zipEntry.IsEncrypted Then

                            debugSection = 12
                            destFileName = ElnetoShared.CYSUtil.YSUtil_GetTempFileName("AutoPrintPro")
                            destFileExtension = zipEntry.FileName
                            debugSection = 14
                            destFileExtension = IO.Path.GetExtension(destFileExtension)
                            debugSection = 16
                            ' An entry with no extension gets an extension-less temp name, so it
                            ' falls through to the shell print branch.
                            destFileName = destFileName.Replace(".tmp", destFileExtension)  '  add back the extension after the . so that shellexecute can use it for the association of the file with the program
                            debugSection = 18
                            zipEntry.Extract(destFileName)
                            debugSection = 20
                            myAttachments.Add(destFileName)
                        End If
                    End If
                End If
                zipEntry = Nothing
            Next
            zips = Nothing
            zipFile.Close()
            zipFile = Nothing
        End If
        debugSection = 22

        Dim myResult As Integer
        For zipIndex = 0 To myAttachments.Count - 1
            debugSection = 21
            WriteToLog("PrintZip", "zipIndex :" & zipIndex)

            destFileName = CType(myAttachments.Item(zipIndex), String)
            debugSection = 24
            'got to look at extensions partway through to call different handlers for different groups of extensions/file types per their characteristics
            Dim myAttachmentName As String = "Zipped Attachment: " & destFileName
            WriteToLog("PrintZip", "Working On Filename: " & myAttachmentName)
            destFileExtension = IO.Path.GetExtension(destFileName)
            destFileExtension = destFileExtension.ToLower
            WriteToLog("PrintZip", "myDestFileExtension: " & destFileExtension)
            debugSection = 26
            If destFileExtension = ".pdf" Then
                ProcessInfo.PrintFileName = destFileName
                PrintZip = PrintPDF()
                ProcessInfo.HasPrinted = True
                debugSection = 28
            ElseIf destFileExtension = ".doc" Or destFileExtension = ".rtf" Or destFileExtension = ".dot" Or destFileExtension = ".dotm" Or destFileExtension = ".docm" _
            Or destFileExtension = ".dotx" Or destFileExtension = ".dat" Or destFileExtension = ".docx" Then
                ' Cant print imagery embedded in docs without resorting to ProImage all the time

                If destFileExtension = ".dat" Then
                    ' Same .dat rule as in PrintItem: only a plain ASCII sample goes to Word, and
                    ' a failed check leaves PrintZip False, which ends the loop.
                    If Not GetFileTextUnicode(destFileName) Then
                        PrintZip = PrintDOC(destFileName, False, "")
                        ProcessInfo.HasPrinted = True
                    Else
                        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: Dat File is not Acsii data. ", MsgBoxResult.Ok, "AutoPrintPro.PrintItem")
                    End If
                Else
                    PrintZip = PrintDOC(destFileName, False, "")
                    ProcessInfo.HasPrinted = True
                End If
                debugSection = 30
            ElseIf destFileExtension = ".xls" Or destFileExtension = ".csv" Or destFileExtension = ".xlsm" Or destFileExtension = ".xlsx" Or destFileExtension = ".xltx" Or
                   destFileExtension = ".xltm" Then
                PrintZip = PrintXLS(destFileName)
                ProcessInfo.HasPrinted = True
                debugSection = 32

            ElseIf destFileExtension = ".ppt" Or destFileExtension = ".pptx" Or destFileExtension = ".pptm" Or
            destFileExtension = ".potx" Or destFileExtension = ".potm" Or destFileExtension = ".ppam" Or
            destFileExtension = ".ppsx" Or destFileExtension = ".ppsm" Or destFileExtension = ".pps" Or destFileExtension = ".pot" Then
                PrintZip = PrintPPT(destFileName)
                ProcessInfo.HasPrinted = True
                debugSection = 33
            ElseIf destFileExtension = ".jpg" Or destFileExtension = ".jpeg" Or destFileExtension = ".gif" Or destFileExtension = ".tif" Or destFileExtension = ".tiff" Or
                    destFileExtension = ".png" Or destFileExtension = ".bmp" Then
                ' This list covers fewer image types than IsImage does. Types such as EMF or WMF
                ' inside an archive go to the shell print branch instead.
                PrintZip = PrintImage(destFileName)
                ProcessInfo.HasPrinted = True
                debugSection = 34
            ElseIf destFileExtension = ".txt" Or destFileExtension = ".htm" Or destFileExtension = ".html" Then
                ' No longer handle mht/mhtml files fully due to complexity in doing so from the past, so just push it through the doc pipe now
                PrintZip = PrintDOC(destFileName, False, "")
                ProcessInfo.HasPrinted = True
                debugSection = 36
            ElseIf destFileExtension = ".msg" Or destFileExtension = ".eml" Or destFileExtension = ".tnef" Then
                Dim newOlMail As Microsoft.Office.Interop.Outlook.MailItem
                Dim newAtt As SafeMailItem
                newOlMail = ProcessInfo.olApp.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
                ' The late-bound safe mail item performs the import into the new Outlook item. An
                ' RDOMail over the same item is then fetched for PrintItemAttachment.
                newAtt = CreateObject("SSOutlook.SSSafeMailItem")
                newAtt.Item = newOlMail
                If destFileExtension = ".msg" Then
                    newAtt.Import(destFileName, Microsoft.Office.Interop.Outlook.OlSaveAsType.olMSG)
                ElseIf destFileExtension = ".eml" Then
                    newAtt.Import(destFileName, 1024) 'rdoImportEmail
                ElseIf destFileExtension = ".tnef" Then
                    newAtt.Import(destFileName, 1025) 'rdoImportTNEF
                End If

                ProcessInfo.AttachmentEmail = ProcessInfo.RdoSession.GetRDOObjectFromOutlookObject(newOlMail)
                PrintZip = PrintItemAttachment(ProcessInfo.AttachmentEmail, ProcessInfo.PrintEverything)

                If PrintZip = True Then
                    WriteToLog("CheckEmailFilters", "Successfully submitted " & destFileName & " print job")
                End If
                newOlMail = Nothing
                newAtt = Nothing

                debugSection = 38
            ElseIf destFileExtension = ".zip" Then
                ' A nested archive recurses with the same flag; its result becomes this entry's
                ' result.
                PrintZip = PrintZip(destFileName, printEverything)
            Else
                Dim SHELL_EXECUTE_ERROR As Int32 = 0
                Dim WindowActionVerb As String = "print"
                Dim workingdir As String = ""

                Dim parms As String = ""

                debugSection = 40

                ' ShellExecute returns 33 once lp exits, so the "> 32" test passes and OrElse
                ' skips ProcessStartPrint. The Boolean is stored in the Int32 as -1, which
                ' compares equal to True, so PrintZip becomes True.
                SHELL_EXECUTE_ERROR = SafeNativeMethods.ShellExecute(SHELL_EXECUTE_ERROR, WindowActionVerb, destFileName, parms, workingdir, 0)
                SHELL_EXECUTE_ERROR = SHELL_EXECUTE_ERROR > 32 OrElse ProcessStartPrint(destFileName, True)

                If SHELL_EXECUTE_ERROR = True Then
                    PrintZip = True
                    WriteToLog("CheckEmailFilters", "Successfully submitted " & System.IO.Path.GetExtension(destFileName) & " print job")
                End If

            End If

            ' The first failure stops the loop; files after it stay in the temp folder unprinted.
            If Not PrintZip Then
                Exit For
            Else
                Pause(destFileName) ' Added this here to accomodate the MSG and EML files since there was not a pause directly after printing these types of file
            End If
        Next

        Exit Function

Err_Handler:
        Dim msg As String
        Dim myErr As ErrObject = Err()
        msg = "Error occurred at line: " & debugSection & ".  Reason: " & myErr.Description
        ElnetoShared.CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, "AutoPrintPro.PrintZip")
        PrintZip = False
    End Function

    ''' <summary>
    ''' Same pipeline as PrintItem, but for a mail passed in. It is used for mails rebuilt from
    ''' attachments and, recursively, for mails nested inside them. It does not record or restore
    ''' the default printer and does not set ProcessInfo.success. It fetches the owner name on every
    ''' call instead of using the cache, and in the shell-print branch it leaves HasPrinted alone.
    ''' Returns the most recent print result; a failed body print returns False before any
    ''' attachment is examined.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function PrintItemAttachment(ByVal myRDOEmail As Redemption.RDOMail, ByVal printEverything As Boolean) As Boolean
        On Error GoTo Err_Handler

        Dim myRealAttachments As CRealAttachments
        Dim j As Integer
        Dim myAttachment As Redemption.RDOAttachment
        Dim myFileName As String
        Dim myTempPath As String
        Dim strPath As String
        Dim i As Integer
        Dim myNewFileName As String
        Dim myFileExtension As String
        Dim retval2 As Boolean
        Dim tempString As String
        Dim myBodyFormat As String
        Dim changeMarginsWanted As Boolean
        Dim iMargin As Integer
        Dim printSuccess As Boolean
        Dim strPathName As String
        Dim intDot As Integer
        Dim fileExt1 As String
        Dim fileExt As String
        Dim printAttachment As Boolean
        Dim myResult1 As Integer
        Dim printAttachmentsResult As Boolean
        Dim errorstring As String
        Dim nextLocationName As String
        Dim nextFileName As String
        Dim wantPrinting As Boolean
        Dim retval2x As Boolean
        Dim debugSection As Integer
        Dim filesToDelete As System.Collections.ArrayList
        Dim DoPrintingWithOutlook As Integer
        Dim newAtt As Redemption.RDOMail
        Dim newOlMail As Microsoft.Office.Interop.Outlook.MailItem
        Dim myPrintEmailsFileName As String = String.Empty

        debugSection = 1
        tempString = ""
        printSuccess = False
        retval2 = False

        If myRDOEmail Is Nothing Then
            WriteToLog("PrintItem", "Print Candidate: Nothing")
        End If

        debugSection = 4
        If printEverything Then
            wantPrinting = True
        Else
            wantPrinting = ProcessInfo.Rule.WhatToPrintEmailWanted
        End If


        debugSection = 6

        If wantPrinting Then

            debugSection = 8
            ' Same PrintWithOutlook switch as PrintItem: any nonzero value hands the body to
            ' Outlook's own printing.
            DoPrintingWithOutlook = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PrintWithOutlook", 0)
            If DoPrintingWithOutlook Then
                myRDOEmail.PrintOut()
                printSuccess = True
                ProcessInfo.HasPrinted = True
            Else
                'Print with Gnostice 
                debugSection = 120
                myPrintEmailsFileName = ElnetoShared.CYSUtil.YSUtil_GetTempFileName("AutoPrintPro")
                debugSection = 121
                GlobalShared.MyDeleteFile(myPrintEmailsFileName)
                debugSection = 122
                myPrintEmailsFileName = myPrintEmailsFileName.Replace(".tmp", ".mhtml")

                Dim mySaveType As Redemption.rdoSaveAsType
                If ProcessInfo.Rule.OptionsIncludeHeaderWanted Then
                    Select Case ProcessInfo.Rule.OptionsHeaderStyle
                        Case "recipient names with email addresses"
                            mySaveType = Redemption.rdoSaveAsType.olMHTMLWithAddresses
                            WriteToLog("PrintItem", "Preparing recipient names and email addresses")
                        Case Else
                            mySaveType = Redemption.rdoSaveAsType.olMHTML
                            WriteToLog("PrintItem", "Preparing recipient names")
                    End Select
                Else
                    mySaveType = Redemption.rdoSaveAsType.olMHTMLNoHeaders
                    WriteToLog("PrintItem", "Preparing to remove header")
                End If
                On Error Resume Next
                debugSection = 124
                Err.Clear()
                myRDOEmail.SaveAs(myPrintEmailsFileName, mySaveType)
                If Err.Number <> 0 Then
                    Err.Clear()
                    myPrintEmailsFileName = myPrintEmailsFileName.Replace(".mhtml", ".html")
                    myRDOEmail.SaveAs(myPrintEmailsFileName, Redemption.rdoSaveAsType.olHTML)
                    WriteToLog("PrintItem", "Warning: Failed to save in original format, downgrading to plain HTML")
                End If  ' This fallback to HTML may reduce quality, but failing is worse.

                On Error GoTo Err_Handler

                debugSection = 125
                Dim MailboxOwnerName As String
                ' No cache here; the owner name is looked up again for every mail passed in.
                MailboxOwnerName = If(ProcessInfo.Rule.OptionsMailboxOwnerNameWanted, FetchMailboxOwnerName(myRDOEmail), String.Empty)

                debugSection = 126
                Dim removeHeaders As Boolean = True
                printSuccess = PrintDOC(myPrintEmailsFileName, removeHeaders, MailboxOwnerName)
                ProcessInfo.HasPrinted = True
                myBodyFormat = myRDOEmail.BodyFormat.ToString
            End If

            If printSuccess Then
                debugSection = 14
                WriteToLog("PrintItem", "Successfully printed email (with " & myBodyFormat & " format)")
                Pause(myPrintEmailsFileName)
            Else
                '   Gnostice printing error
                PrintItemAttachment = False
                Exit Function
            End If
        End If

        debugSection = 20

        myRealAttachments = New CRealAttachments
        myRealAttachments.Section = "AutoPrintPro"
        myRealAttachments.olApp = ProcessInfo.olApp

        debugSection = 21
        Dim myNumberOfAttachments As Integer
        myNumberOfAttachments = myRealAttachments.Count(myRDOEmail)

        debugSection = 22

        WriteToLog("PrintItem", "Number Of Real Attachments: " & myNumberOfAttachments)
        Dim TempFolder As String
        If myNumberOfAttachments > 0 Then
            debugSection = 24

            TempFolder = CYSUtil.YSUtil_GetUserTempFolder(False)
            debugSection = 26
            For i = 0 To myNumberOfAttachments - 1
                debugSection = 28

                myAttachment = myRealAttachments.Item(i)
                debugSection = 30

                If myAttachment.Type <> rdoAttachmentType.olOLE Then
                    debugSection = 32
                    'work out the myTempPath to save the file to
                    If myAttachment.FileName <> "" Then
                        myFileName = myAttachment.FileName
                    Else
                        myFileName = myAttachment.DisplayName
                    End If
                    myFileName = GetAttachmentFileName(myFileName)

                    myTempPath = TempFolder & myFileName


                    'form a unique file name out of the original file name
                    'e.g. image.gif -> image.gif if it doesn't exist
                    ' image -> image-0 or image-1...

                    debugSection = 34
                    intDot = InStrRev(myTempPath, ".")
                    fileExt = UCase(Mid(myTempPath, intDot + 1))


                    If printEverything Then
                        printAttachment = True
                    Else
                        printAttachment = CheckPrintAttachmentsWanted(myFileName)
                    End If
                    debugSection = 35
                    Dim myExceptionsList As String
                    myExceptionsList = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "ExceptionsList", "")
                    If myExceptionsList <> "" Then
                        Dim result As Boolean
                        result = CheckForExceptions(myFileName, myExceptionsList)
                        If result Then
                            printAttachment = False
                            WriteToLog("PrintItem", "Exception found for this attachment in " & myExceptionsList)
                        End If
                    End If

                    WriteToLog("PrintItem", "Print Attachment: " & printAttachment)

                    If printAttachment Then
                        myTempPath = TempFolder & myFileName
                        nextLocationName = myTempPath

                        '*** We need to de-dup the filename to prevent overwriting, 
                        '       due to the security change on 8/2/2021
                        '   when we JIT the file open because we dont know for sure if its attachments yet.
                        ' But only do this when needed, in case the file of that name is already in flight.
                        While Dir(nextLocationName) <> ""
                            ' j belongs to this call, so a nested mail starts its suffixes at 0
                            ' again.
                            intDot = InStrRev(myTempPath, ".")
                            If intDot = 0 Then
                                nextLocationName = myTempPath & "-" & j
                            Else
                                strPathName = Mid(myTempPath, 1, intDot - 1)
                                fileExt1 = Mid(myTempPath, intDot, Len(myTempPath) - intDot + 1)
                                nextLocationName = strPathName & "-" & j & fileExt1
                            End If
                            j = j + 1
                        End While
                        myTempPath = nextLocationName

                        myAttachment.SaveAsFile(myTempPath)
                        debugSection = 36
                        retval2x = True
                        'it's really an attachment to our temp email object
                        WriteToLog("CheckEmailFilters", "Printing attachment " & i & ": " & myTempPath)

                        If IsImage(fileExt) = True Then
                            debugSection = 38
                            printSuccess = PrintImage(myTempPath)
                            ProcessInfo.HasPrinted = True
                            If printSuccess = True Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & fileExt & " print job")
                            Else
                                '   Gnostice printing error
                            End If
                        ElseIf UCase(fileExt) = "HTML" Or UCase(fileExt) = "HTM" Or UCase(fileExt) = "MHT" Or UCase(fileExt) = "MHTML" Or UCase(fileExt) = "XML" Or UCase(fileExt) = "TXT" Then
                            debugSection = 40

                            DoPrintingWithOutlook = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AutoPrintPro", "PrintWithOutlook", 0)
                            If DoPrintingWithOutlook = 0 Then
                                printSuccess = PrintDOC(myTempPath, False, "")
                                ProcessInfo.HasPrinted = True
                            Else
                                printSuccess = PrintHTML(myTempPath)
                                ProcessInfo.HasPrinted = True
                            End If

                        ElseIf UCase(fileExt) = "DOC" Or UCase(fileExt) = "DOCM" Or UCase(fileExt) = "DOCX" Or
                            UCase(fileExt) = "DOTX" Or UCase(fileExt) = "DOT" Or UCase(fileExt) = "RTF" Or UCase(fileExt) = "DAT" Or UCase(fileExt) = "DOTM" Then
                            ' Cant print imagery embedded in docs without resorting to ProImage all the time

                            If UCase(fileExt) = "DAT" Then
                                If Not GetFileTextUnicode(myTempPath) Then
                                    printSuccess = PrintDOC(myTempPath, False, "")
                                    ProcessInfo.HasPrinted = True
                                Else
                                    ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: Dat File is not Acsii data. ", MsgBoxResult.Ok, "AutoPrintPro.PrintItem")
                                End If
                            Else
                                printSuccess = PrintDOC(myTempPath, False, "")

                                ProcessInfo.HasPrinted = True
                            End If

                        ElseIf UCase(fileExt) = "XLS" Or UCase(fileExt) = "CSV" Or UCase(fileExt) = "XLSM" Or UCase(fileExt) = "XLSX" Or
                            UCase(fileExt) = "XLTX" Or UCase(fileExt) = "XLTM" Then
                            printSuccess = PrintXLS(myTempPath)
                            ProcessInfo.HasPrinted = True
                        ElseIf UCase(fileExt) = "PPT" Or UCase(fileExt) = "PPTX" Or UCase(fileExt) = "PPTM" Or
                            UCase(fileExt) = "POTX" Or UCase(fileExt) = "POTM" Or UCase(fileExt) = "PPAM" Or
                            UCase(fileExt) = "PPSX" Or UCase(fileExt) = "PPSM" Or UCase(fileExt) = "PPS" Or UCase(fileExt) = "POT" Then
                            printSuccess = PrintPPT(myTempPath)
                            ProcessInfo.HasPrinted = True
                        ElseIf UCase(fileExt) = "PDF" Then
                            ProcessInfo.PrintFileName = myTempPath
                            printSuccess = PrintPDF()
                            ProcessInfo.HasPrinted = True
                        ElseIf UCase(fileExt) = "PUB" Then
                            printSuccess = PrintPub(myTempPath)
                            ProcessInfo.HasPrinted = True
                        ElseIf UCase(fileExt) = "ZIP" Then
                            printSuccess = PrintZip(myTempPath, printEverything)
                        ElseIf UCase(fileExt) = "MSG" Or UCase(fileExt) = "EML" Or UCase(fileExt) = "TNEF" Then
                            debugSection = 46
                            newOlMail = ProcessInfo.olApp.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
                            newAtt = ProcessInfo.RdoSession.GetRDOObjectFromOutlookObject(newOlMail)
                            debugSection = 47
                            If UCase(fileExt) = "MSG" Then
                                newAtt.Import(myTempPath, Microsoft.Office.Interop.Outlook.OlSaveAsType.olMSG)
                            ElseIf UCase(fileExt) = "EML" Then
                                newAtt.Import(myTempPath, 1024)         'RDOImportWhat.rdoImportEmail
                            ElseIf UCase(fileExt) = "TNEF" Then
                                newAtt.Import(myTempPath, 1025)         'RDOImportWhat.rdoImportTNEF
                            End If
                            debugSection = 48
                            ' Recursion depth follows how deeply mails are nested inside
                            ' attachments. Unlike PrintItem, ProcessInfo.AttachmentEmail is not
                            ' updated here.
                            printSuccess = PrintItemAttachment(newAtt, printEverything)
                            If printSuccess = True Then
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & fileExt & " print job")
                            Else
                                '   Gnostice printing error
                            End If
                            retval2x = False
                            newOlMail = Nothing
                            newAtt = Nothing
                        Else
                            debugSection = 50

                            WriteToLog("CheckEmailFilters", "Printing attachment with default selection at " & myTempPath)
                            Files.WaitForFile(myTempPath, "AutoPrintPro", "Auto Print Pro")
                            DoPrintingWithOutlook = ProcessStartPrint(myTempPath, True)
                            If DoPrintingWithOutlook = True Then
                                printSuccess = True
                                WriteToLog("CheckEmailFilters", "Successfully submitted " & fileExt & " print job")
                            End If
                        End If

                        If Not printSuccess Then
                            debugSection = 51
                            WriteToLog("CheckEmailFilters", "Skipping File: " & myTempPath)
                            ElnetoShared.CYSUtil.YSUtil_DestroyComObject(myAttachment)
                            myAttachment = Nothing
                            Continue For
                        End If


                        debugSection = 52

                    Else
                        'there is an exception
                        'the user doesnt want to print this particular attachment.
                    End If

                Else
                    'the realAttachment is an embedded item (OLE)
                End If
                ElnetoShared.CYSUtil.YSUtil_DestroyComObject(myAttachment)
                myAttachment = Nothing
            Next
        End If

        PrintItemAttachment = printSuccess

        Exit Function

Err_Handler:
        Dim errDescription As String
        Dim myErr As ErrObject = Err()

        errDescription = myErr.Description
        TempFolder = CYSUtil.YSUtil_GetUserTempFolder(False)
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " & debugSection & ".  Reason: " & errDescription, MsgBoxResult.Ok, "AutoPrintPro.PrintItemAttachment")
    End Function

    ''' <summary>
    ''' Prints a file through its registered shell "print" verb. For an existing file, the
    ''' registered verbs are written to the console, and any verb containing "print" qualifies, so
    ''' {"open", "print", "printto"} passes. The process then starts hidden, using the verb, with
    ''' the folder from PathParsing as its working directory. A missing file or a file with no print
    ''' verb shows a message and returns False, as does a failure to start.
    ''' </summary>
    Private Function ProcessStartPrint(ByRef fn As String, ByRef Hidden As Boolean) As Boolean

        Dim workingdirName As String = String.Empty
        Dim fileName As String = String.Empty
        Dim quote As String = """"
        Dim upFN As String

        Dim bol_success As Boolean = False
        Dim startinfo As System.Diagnostics.ProcessStartInfo
        startinfo = New System.Diagnostics.ProcessStartInfo(fn)

        Dim pro As New System.Diagnostics.Process
        Dim lngFunctionNo As Integer
        Dim strFunctionName As String
        Dim temp As String
        If System.IO.File.Exists(fn) Then
            lngFunctionNo = 0
            For Each temp In startinfo.Verbs
                System.Console.WriteLine("  {0}. {1}", lngFunctionNo.ToString(), temp)
                If temp.Contains("print") Then bol_success = True
                lngFunctionNo = lngFunctionNo + 1
            Next
            ' Mono offers no verbs: there the shell's print verb is ShellExecute's "print", which hands the file to lp.
            If startinfo.Verbs.Length = 0 Then Return SafeNativeMethods.ShellExecute(0, "print", fn, "", "", 0) > 32
        End If

        If bol_success Then


            ' Only the folder part is used; it becomes the working directory of the started
            ' process.
            PathParsing(fn, workingdirName, fileName)

            Try

                startinfo.FileName = fn
                startinfo.WorkingDirectory = workingdirName
                startinfo.WindowStyle = ProcessWindowStyle.Hidden ' this shows connecting to server and processing print job
                startinfo.Verb = "print"
                startinfo.UseShellExecute = True
                startinfo.ErrorDialog = True

                pro.StartInfo = startinfo
                pro.Start()   ' NOTE: Theres problems with XPS printing when printing from a file on the C:\Temp directory
                'as Windows Foundation 3.5 (and presumably 4.0) caches the permissions from 3 directories back: e.g.
                'If C:\Temp, then PollXPSpath.xps fails permission check but Polls (or some other dir name) may not (if JIT server dir chosen)

            Catch x As Exception
                Dim MyText As String
                MyText = "Error occurred.  Reason: " & x.Message

                ElnetoShared.CYSUtil.YSUtil_MsgBox(MyText, MsgBoxResult.Ok, "AutoPrintPro.ProcessStart")
                Return False

            End Try
            Return True
        Else

            Dim MyText As String
            MyText = "Error occurred.  Reason: Print verb is not for this filetype. "

            ElnetoShared.CYSUtil.YSUtil_MsgBox(MyText, MsgBoxResult.Ok, "AutoPrintPro.ProcessStart")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each message creates a fresh CLog and tags the entry with this class and the calling
    ''' method's name.
    ''' </summary>
    Private Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
        Dim myLog As CLog
        myLog = New CLog
        myLog.SaveMessage("AutoPrintPro.CPrintItem", functionName, msg, False)
        myLog = Nothing
    End Sub

    ''' <summary>
    ''' Returns False only when a sample from the start of the file is plain ASCII. A missing or
    ''' empty file, or a sample containing a character above 127, gives True. The 8192-character
    ''' string sets the size of the sample FileGet reads in Binary mode. After trimming, ASCII
    ''' counts one byte per character while UTF-8 counts two or more for any non-ASCII one, so the
    ''' counts differ exactly when such a character is present: "abc" gives 3 and 3, "café" gives 4
    ''' and 5.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Function GetFileTextUnicode(ByVal Filename As String) As Boolean
        Dim strFileData As String = New String(" "c, 8192)

        If Len(Dir(Filename, FileAttribute.Normal)) = 0 Then Return True

        Dim filehandle As Integer = FreeFile()

        FileOpen(filehandle, Filename, OpenMode.Binary, OpenAccess.Read)

        Dim lngFileSize As Long = LOF(filehandle)
        If lngFileSize = 0 Then
            FileClose(filehandle)
            Return True
        End If

        FileGet(filehandle, strFileData)
        FileClose(filehandle)

        Dim StringLen As Integer = System.Text.Encoding.ASCII.GetByteCount(strFileData.Trim())
        Dim UnicodeLen As Integer = System.Text.Encoding.UTF8.GetByteCount(strFileData.Trim())

        Return (StringLen <> UnicodeLen)
    End Function

    ''' <summary>
    ''' Native kernel32 declarations sit beside managed methods that keep the ShellExecute,
    ''' GetDefaultPrinter and SetDefaultPrinter signatures the rest of the class calls.
    ''' </summary>
    Friend NotInheritable Class SafeNativeMethods

        Friend Declare Function GetTickCount Lib "kernel32" () As Integer
        Friend Declare Function GetLongPathName Lib "kernel32" Alias "GetLongPathNameA" (ByVal lpszShortPath As String, ByVal lpszLongPath As String, ByVal cchBuffer As Integer) As Integer
        ' shell32 and winspool are not to be had under Mono: these three do their work with Process.Start and CUPS.
        ' The "print" verb hands the file to lp; any other starts the program (quotes and spaces trimmed) with its parameters.
        ' A program started under Mono may not show its name in the process list at once, so this waits for it to end.
        Friend Shared Function ShellExecute(ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
            ' hWnd, lpDirectory and nShowCmd are ignored. The method blocks until the started
            ' process exits, then returns 33, so callers testing "> 32" see success whenever the
            ' program ran. A failure to start surfaces as an exception rather than a small return
            ' code. Example: "<dir>\Helper.exe " with its quotes becomes <dir>/Helper.exe on a
            ' system whose separator is "/".
            Dim myProcess As Process = If(lpOperation = "print", Process.Start("lp", """" & lpFile & """"), Process.Start(lpFile.Trim().Trim(""""c).Trim().Replace("\"c, IO.Path.DirectorySeparatorChar), lpParameters))
            myProcess.WaitForExit()
            Return 33   ' above 32 is success
        End Function
        Friend Shared Function GetDefaultPrinter(ByVal szPrinter As StringBuilder, ByRef bufferSize As Integer) As Boolean
            ' A new PrinterSettings describes the default printer, so its PrinterName is that
            ' printer's name. bufferSize is ignored, and True means a name was found.
            szPrinter.Append(New System.Drawing.Printing.PrinterSettings().PrinterName)
            Return szPrinter.Length > 0
        End Function
        Friend Shared Function SetDefaultPrinter(ByVal szPrinter As String) As Boolean
            ' lpoptions -d sets the user's default destination. The method waits for it and
            ' reports success as an exit code of 0.
            Dim myProcess As Process = Process.Start("lpoptions", "-d """ & szPrinter & """")
            myProcess.WaitForExit()
            Return myProcess.ExitCode = 0
        End Function

    End Class

End Class
End Namespace
