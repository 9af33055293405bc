' Host-engine module that prints Outlook mail and attachments through stored rules. YSStartup
' keeps the engine in GlobalShared; YSExplorerOpen creates the RDO session, loads language
' strings, seeds rules, sets a printing registry value, adds five toolbar buttons and subscribes
' to new-item events for monitored folders. New items reach YSItemEvent, then FetchRDOMail and
' PrintOneItem; clicks reach YSButtonAction; YSSendMessage prints PDFs on a worker thread for
' other modules. Work is bracketed by Busy and Ready queue messages, and YSShutdown restores the
' registry value and drops shared references.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports AutoPrintPro.AutoPrintProShared
Imports HookLibrary
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Redemption
Imports ElnetoInterfaceEngine
Imports ElnetoInterfaceEngine.EventSelectors
Imports ElnetoShared

''' <summary>
''' COM registration name through which the host creates the module.
''' </summary>
<System.Runtime.InteropServices.ProgId("CAutoPrintPro_NET.CAutoPrintPro")>
Public Class CAutoPrintPro
    Implements IModuleAPI

    ''' <summary>
    ''' Returned as text through Key and written to the AddInId setting on every startup.
    ''' </summary>
    Private Const m_addInId As Integer = 71

    ''' <summary>
    ''' Button ids handed to the engine when the buttons are created and matched by the Case labels
    ''' in YSButtonAction; each id must stay the same on both sides.
    ''' </summary>
    Private Const m_explorerPrintAllButtonId As Integer = 1
    Private Const m_explorerRetryPrintButtonId As Integer = 2
    Private Const m_explorerPrintEmailButtonId As Integer = 3
    Private Const m_explorerPrintBothButtonId As Integer = 4
    Private Const m_explorerPrintAttachmentsButtonId As Integer = 5

    ''' <summary>
    ''' Entry ids already seen by YSItemEvent, searched by IsAlreadyPrinted. It is created only when
    ''' the engine is first attached and set to Nothing on shutdown, so it lasts one engine session.
    ''' </summary>
    Private m_listOfAlreadyPrinted As Collection(Of String)
    Private m_printPDF As Object
    ''' <summary>
    ''' Value of the Print Attachments registry setting read when the explorer opened; YSShutdown
    ''' writes it back.
    ''' </summary>
    Private m_savedRegistryKey As Integer

    ''' <summary>
    ''' Language strings loaded by YSExplorerOpen and handed to every rule's Print call and to the
    ''' PDF print job.
    ''' </summary>
    Private m_langStrings As Dictionary(Of String, String)

    ''' <summary>
    ''' Job shared between YSSendMessage, which fills its ProcessInfo, and DoWork on the worker
    ''' thread; only one runs at a time because YSSendMessage waits for each to finish.
    ''' </summary>
    Private WithEvents _ProcessPrint As CPrintItem

    ' A simple flag, Busy is true if a thread has
    ' been launched but has not finished.
    Private _ProcessBusy As Boolean


#Region "Shutdown and Termination"

    Private Sub Class_Terminate_Renamed()
        GlobalShared.m_engine = Nothing

    End Sub


#End Region

#Region "IModuleAPI Interface"

    ''' <summary>
    ''' The Integer constant is turned into its text, so the engine receives "71".
    ''' </summary>
    Private ReadOnly Property Key() As String Implements IModuleAPI.Key
        Get
            Return m_addInId
        End Get
    End Property

    Private ReadOnly Property RegistryName() As String Implements IModuleAPI.RegistryName
        Get
            Return "AutoPrintPro"
        End Get
    End Property

    Private ReadOnly Property FriendlyName() As String Implements IModuleAPI.FriendlyName
        Get
            Return "Auto Print Pro"
        End Get
    End Property

    ''' <summary>
    ''' Licence user name; EnsureDefaultSettings chooses which default rules to seed from it.
    ''' </summary>
    Private ReadOnly Property User() As String Implements IModuleAPI.User
        Get
            Return YSUtil_GetUserNameFromVolumeLicenses()
        End Get
    End Property

    ''' <summary>
    ''' Assembly version text; EnsureDefaultSettings compares it with the stored SSVersion to decide
    ''' whether to seed rules again.
    ''' </summary>
    Private ReadOnly Property Version() As String Implements IModuleAPI.Version
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property

    ''' <summary>
    ''' Attaches the module to the engine. The engine and the already-printed list are set only when
    ''' no engine is attached, so a repeated call keeps the existing ones. An engine object that is
    ''' not an IEngineAPI makes the DirectCast raise, and the handler shows the last lErr value.
    ''' </summary>
    Private Function YSStartup(ByRef Engine As Object) As Integer Implements IModuleAPI.YSStartup

        Dim lErr As Integer
        'turn on error trap
        On Error GoTo Error_Renamed

        lErr = 1

        If GlobalShared.m_engine Is Nothing Then
            lErr = 2

            lErr = 6

            m_listOfAlreadyPrinted = New Collection(Of String)()

            lErr = 12

            'start up our engine
            GlobalShared.m_engine = DirectCast(Engine, IEngineAPI)

        End If

        lErr = 16

        ' Written on every call, not only the first.
        SaveSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "AddInId", m_addInId)

        ' Word settings are read on a separate thread and YSStartup returns 0 without waiting, so
        ' GlobalShared.m_WordSetting may still be unfilled while other handlers run.
        Dim thread1 = New Thread(AddressOf DoWordStartUp)
        thread1.Start()  ' Launch concurrently.

        YSStartup = 0

        Exit Function
Error_Renamed:
        YSUtil_MsgBox("Error occurred at line " & lErr & ".  Reason: " & Err.Description, 0, "AutoPrintPro.Startup")
        Err.Clear()
    End Function

    Private Function YSShutdown() As Integer Implements IModuleAPI.YSShutdown
        'the engine has requested that we shut down the module
        Dim retval As Integer

        'turn on error trap
        On Error GoTo Error_Renamed

        ' Runs only while an engine is attached, so a second shutdown does nothing.
        If Not (GlobalShared.m_engine Is Nothing) Then
            WriteToLog("Shutdown", "AutoPrintPro is stopping")

            ' Passes back the value read at explorer open. AdjustRegistryKey writes it when the
            ' current value differs.
            Call AdjustRegistryKey(GlobalShared.m_engine.olApp.Version, m_savedRegistryKey)
            ' Dropping the RDO session and engine means every handler that uses them needs
            ' YSStartup and YSExplorerOpen to run again first.
            GlobalShared.m_rdoSession = Nothing

            'clear the collection
            m_listOfAlreadyPrinted = Nothing

            'destroy the reference to the engine
            GlobalShared.m_engine = Nothing
        End If
        Exit Function
Error_Renamed:
        YSUtil_MsgBox("Error ocurred during shutdown.  Reason: " & Err.Description, , "AutoPrintPro.YSShutdown")
    End Function

#End Region

#Region "SendMessage"

    ''' <summary>
    ''' Answers text requests from other modules. "Print:" asks for a PDF to be printed with a named
    ''' rule and returns "True" or "False". "List" returns all rule tags joined by ";". Any other
    ''' text, a missing rule or a trapped error returns "noerror".
    ''' </summary>
    Private Function YSSendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage
        'some other module is sending a message to us.
        'might even by the engine
        '"Print:" + PdfFileName + "UsingRule:" + RuleTag

        'turn on error trap
        On Error GoTo Error_Renamed

        Dim pos As Integer
        Dim haveRules As Boolean
        Dim theFileName As String
        Dim ruleTagToUse As String
        Dim rules As CRules
        Dim processRule As CRule
        Dim errCode As String

        YSSendMessage = "noerror"

        WriteToLog("YSSendMessage", "SAPDFPro sent request: " & theMessage)

        If theMessage.StartsWith("Print:") Then
            'The user just double clicked on a pdf file.
            pos = theMessage.IndexOf("UsingRule:")
            ' For "Print:C:\a.pdf;UsingRule:Print Both (toolbar button)", pos is 15, so
            ' Substring(6, 8) gives C:\a.pdf and drops the separator before the marker. A message
            ' without "UsingRule:" gives pos -1; Substring then raises and the handler leaves
            ' "noerror".
            theFileName = theMessage.Substring(6, pos - 6 - 1)
            ' Any remaining semicolons are removed from the file name.
            theFileName = theFileName.Replace(";", "")

            ' Only logged; the request goes on even without an Outlook application.
            If GlobalShared.m_engine.olApp Is Nothing Then
                WriteToLog("YSSendMessage", "Error occurred (B): olApp is Nothing")
            End If

            processRule = Nothing
            ruleTagToUse = theMessage.Substring(pos + Len("UsingRule:"))

            'Load all rules to begin with
            rules = New CRules()
            haveRules = rules.Load("")

            'Now find the correct one
            If haveRules Then
                ' When the tag is not found, the log records it and the reply stays "noerror".
                processRule = rules.FindByTag(ruleTagToUse)
                If processRule Is Nothing Then
                    'The rule we are trying to get to is missing.
                    WriteToLog("YSSendMessage", "Error occurred. Reason: Rule not found: " & ruleTagToUse)
                End If
            End If
            If processRule IsNot Nothing Then
                ''Have a rule to process
                ''Create a new PrintItem object
                _ProcessPrint = New CPrintItem()
                ' The job gets the shared RDO session, engine, language strings and rule, and
                ' PrintPDF True sends DoWork down the PDF path.
                _ProcessPrint.ProcessInfo.RdoSession = GlobalShared.m_rdoSession
                _ProcessPrint.ProcessInfo.Engine = GlobalShared.m_engine
                _ProcessPrint.ProcessInfo.LangStrings = m_langStrings
                _ProcessPrint.ProcessInfo.Rule = processRule
                _ProcessPrint.ProcessInfo.PrintPDF = True
                _ProcessPrint.ProcessInfo.PrintFileName = theFileName
                ' Set before the thread starts, so the wait loop below cannot see a stale False;
                ' DoWork clears it when done, even after an exception.
                _ProcessBusy = True
                Dim thread1 = New Thread(AddressOf DoWork)
                thread1.Start()  ' Launch concurrently.
                ' Waits on the calling thread, pumping Windows messages every 100 ms so Outlook's
                ' UI keeps responding while the worker prints; the reply is returned only after
                ' the job ends.
                While _ProcessBusy
                    System.Windows.Forms.Application.DoEvents()
                    Thread.Sleep(100)
                End While
                WriteToLog("YSSendMessage", "Printing: " & theFileName)
                ' success is read only after the worker has cleared the busy flag.
                If _ProcessPrint.ProcessInfo.success Then
                    WriteToLog("YSSendMessage", "Successfully printed: " & theFileName)
                    YSSendMessage = "True"
                Else
                    WriteToLog("YSSendMessage", "Failed to print: " & theFileName)
                    YSSendMessage = "False"
                End If
                _ProcessPrint.Dispose() 'Free up space
            End If
            processRule = Nothing
            rules = Nothing

        ElseIf theMessage.StartsWith("List") Then
            'What rules do you offer
            Dim ruleList As String
            ruleList = ""

            'Load all rules to begin with
            rules = New CRules()
            haveRules = rules.Load("")
            If haveRules Then
                ' Tags are joined with ";" and no trailing separator: rules tagged A, B and C give
                ' "A;B;C", and no stored rules give an empty reply.
                For cntr As Integer = 0 To rules.Count() - 1
                    processRule = rules.Item(cntr)
                    If cntr > 0 Then
                        ruleList &= ";"
                    End If
                    ruleList &= processRule.Tag
                    processRule = Nothing
                Next
            End If
            rules = Nothing

            YSSendMessage = ruleList

        End If

        Exit Function
Error_Renamed:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrintPro.SendMessage")
        Exit Function
    End Function

#End Region

#Region "Explorer Event Handling"

    ''' <summary>
    ''' Runs when an Outlook explorer opens and prepares what the handlers rely on. The RDO session
    ''' must exist before CreateFolderTest, IsAlreadyPrinted or any printing, and the buttons must
    ''' carry the ids that YSButtonAction switches on.
    ''' </summary>
    Private Function YSExplorerOpen(explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerOpen

        Dim olApp As Outlook.Application
        Dim olNamespace As Outlook.NameSpace
        Dim toolTip As String
        Dim rules As CRules
        Dim haveRules As Boolean
        Dim myOutlookFolders As COutlookFolders
        Dim myOutlookFolder As COutlookFolder
        Dim caption As String

        On Error GoTo Error_Renamed

        olApp = GlobalShared.m_engine.olApp

        olNamespace = olApp.GetNamespace("MAPI")
        ' The RDO session is created by ProgId and given Outlook's own MAPI session through
        ' MAPIOBJECT, so RDO calls work in the profile Outlook is logged on to.
        GlobalShared.m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        GlobalShared.m_rdoSession.MAPIOBJECT = olNamespace.MAPIOBJECT

        ' Loaded before any print path can run, since rules receive m_langStrings.
        YSUtil_LoadLanguageStrings(m_langStrings, "AutoPrintPro")

        ' Rules are seeded before they are loaded below, so newly seeded monitored folders are
        ' subscribed on this same open.
        EnsureDefaultSettings()
        ' Passing 0 sets the value to 0 and returns the old value, which is kept for YSShutdown to
        ' write back.
        m_savedRegistryKey = AdjustRegistryKey(olApp.Version, 0)

        'Add the toolbar buttons
        caption = "Print All Using Rules"
        toolTip = "Run every email in this folder through all enabled rules and print if successful"
        ' Five buttons are added in this order, each with its id constant; YSButtonAction gets
        ' that id back when the button is clicked.
        Call GlobalShared.m_engine.YSAddButtonExplorer(Me, m_explorerPrintAllButtonId, 160, toolTip, True, explorer, "AutoPrintPro-PrintFolder", caption)

        caption = "Retry Printing"
        toolTip = "Try to print all the items with the failed category"
        Call GlobalShared.m_engine.YSAddButtonExplorer(Me, m_explorerRetryPrintButtonId, 161, toolTip, False, explorer, "AutoPrintPro-RetryPrint", caption)

        caption = "Print Emails"
        toolTip = "Print selected emails only."
        Call GlobalShared.m_engine.YSAddButtonExplorer(Me, m_explorerPrintEmailButtonId, 162, toolTip, False, explorer, "AutoPrintPro-PrintEmails", caption)

        caption = "Print Both"
        toolTip = "Print selected emails with attachments."
        Call GlobalShared.m_engine.YSAddButtonExplorer(Me, m_explorerPrintBothButtonId, 163, toolTip, False, explorer, "AutoPrintPro-PrintBoth", caption)

        caption = "Print Attachments"
        toolTip = "Print attachments of selected emails."
        Call GlobalShared.m_engine.YSAddButtonExplorer(Me, m_explorerPrintAttachmentsButtonId, 164, toolTip, False, explorer, "AutoPrintPro-PrintAttachments", caption)

        'Add a subscription for each monitored folder of our rules

        rules = New CRules()
        haveRules = rules.Load("")
        If haveRules Then
            If rules.Count() > 0 Then
                ' A folder monitored by several rules comes back once, so each folder gets a
                ' single subscription.
                myOutlookFolders = rules.UniqueMonitoredFolders()

                WriteToLog("YSExplorerOpen", "Preparing to map " & myOutlookFolders.Count & " folders")

                For inc As Integer = 0 To myOutlookFolders.Count - 1
                    myOutlookFolder = myOutlookFolders.Item(inc)
                    ' A folder is subscribed for new-item events only when its stored ids still
                    ' resolve through RDO; otherwise it is skipped and CreateFolderTest logs the
                    ' failure.
                    If CreateFolderTest(myOutlookFolder) Then
                        'make sure we are subscribing to the folders
                        Call GlobalShared.m_engine.YSSubscribeToItemEvent(Me, EventSelectorType.itemEvent_New, myOutlookFolder.EntryId, myOutlookFolder.StoreId)
                        WriteToLog("YSExplorerOpen", "Mapping folder " & myOutlookFolder.FullPathName)
                    End If

                    myOutlookFolder = Nothing
                Next

                myOutlookFolders = Nothing
            End If
        End If

        rules = Nothing

        'Delete temp folder
        Dim pdfFolderLocation As String = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "TempPath", YSUtil_GetTempFolderPath)
        ' Deletes the folder named by the TempPath setting, which defaults to the utility temp
        ' path; a stored empty path skips the delete.
        If pdfFolderLocation <> "" Then
            YSUtil_RecursiveDeleteFolder(pdfFolderLocation, True)
        End If

        'destroy the outlook objects
        olNamespace = Nothing
        olApp = Nothing

        Exit Function
Error_Renamed:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, "AutoPrintPro.YSExplorerOpen")
        Exit Function
    End Function

    ''' <summary>
    ''' Checks that a monitored folder's stored ids still resolve, first by entry id alone and then
    ''' by entry id with store id. Returns True when either lookup gives a folder; it only looks
    ''' folders up.
    ''' </summary>
    Private Function CreateFolderTest(monitoredFolder As COutlookFolder) As Boolean
        ' The first lookup runs with errors resumed, so an id the session cannot open leaves
        ' myRDOFolder as Nothing instead of jumping to the handler.
        On Error Resume Next

        CreateFolderTest = False
        Dim myRDOFolder As RDOFolder

        myRDOFolder = GlobalShared.m_rdoSession.GetFolderFromID(monitoredFolder.EntryId)
        ' Clears any error from that lookup, then traps errors again for the store-id retry.
        Err.Clear()
        On Error GoTo Error_Renamed

        If myRDOFolder Is Nothing Then
            'Try again with the store id
            myRDOFolder = GlobalShared.m_rdoSession.GetFolderFromID(monitoredFolder.EntryId, monitoredFolder.StoreId)
            If myRDOFolder Is Nothing Then
                WriteToLog("CreateFolderTest", "Failed to create folder " & monitoredFolder.FullPathName)
            Else
                WriteToLog("CreateFolderTest", "Successfully created folder " & monitoredFolder.FullPathName)
                CreateFolderTest = True
            End If
        Else
            WriteToLog("CreateFolderTest", "Successfully created default folder " & monitoredFolder.FullPathName)
            CreateFolderTest = True
        End If

        myRDOFolder = Nothing

        Exit Function

Error_Renamed:
        ' A failure in the retry shows the folder path and both ids, and the function returns
        ' False.
        Dim message As String = "Error occurred recreating folder " & monitoredFolder.FullPathName & ".  Reason: " & Err.Description
        MsgBox(message, MsgBoxStyle.OkCancel, "Auto Print Pro")
        YSUtil_MsgBox(message, , "AutoPrintPro.CreateFolderTest")

        YSUtil_MsgBox("More info => EntryID: " & monitoredFolder.EntryId, , "AutoPrintPro.CreateFolderTest")
        YSUtil_MsgBox("More info => StoreID: " & monitoredFolder.StoreId, , "AutoPrintPro.CreateFolderTest")
    End Function

    ''' <summary>
    ''' The explorer and inspector notifications below are accepted without doing anything and
    ''' return 0.
    ''' </summary>
    Private Function YSExplorerClose(explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerClose
    End Function

    Private Function YSExplorerActivate(explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerActivate
    End Function

    Private Function YSExplorerDeactivate(explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerDeactivate
    End Function

    Private Function YSInspectorDeactivate(inspector As Outlook.Inspector) As Integer

    End Function

    Private Function YSInspectorOpen(inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorOpen
    End Function

    Private Function YSInspectorClose(inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorClose
    End Function

    Private Function YSInspectorActivate(inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorActivate
    End Function

    Private Function IModuleAPI_YSInspectorDeactivate(inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorDeactivate
    End Function

    Private Function IModuleAPI_YSExplorerMenuAction(ByRef menuId As Integer) As Integer

    End Function

    ''' <summary>
    ''' Runs one toolbar button. The engine queue is told Busy on entry and Ready on every way out,
    ''' including a declined prompt and the error handler. Each case loads the rules, finds the
    ''' button's rule by tag or builds a temporary one, asks for confirmation when
    ''' PromptBeforeFolderPrintingWanted is True, prints the chosen items from the last to the
    ''' first, and reports how many printed.
    ''' </summary>
    Private Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSButtonAction
        Dim olApp As Outlook.Application
        Dim olExplorer As Outlook.Explorer
        Dim olMAPIFolder As Outlook.MAPIFolder
        Dim olItems As Outlook.Items
        Dim olSelection As Outlook.Selection
        Dim olItem As Object = Nothing
        Dim msg As String
        Dim cntr As Integer
        Dim lErr As Integer
        Dim myMonitoredFolder As COutlookFolder
        Dim myRDOMail As RDOMail
        Dim rules As CRules
        Dim processRule As CRule
        Dim haveRules As Boolean
        Dim itemPrinted As Boolean
        Dim printedOneOrMoreEmails As Integer
        Dim retval As Boolean
        Dim alreadyPrintedWanted As Boolean
        Dim promptBeforePrintingWanted As Boolean
        Dim printEachEmailOnlyOnceWanted As Boolean
        Dim currentCount As Integer


        'To add a new button 1) Create a new const for the ID in the ONLOAD
        'and REMOVE methods.
        'Add the call to create the button.
        'Add a case in this function.

        On Error GoTo Error_Renamed
        Debug.Print("ENTRY: " & buttonId & Format(Now(), "hh:mm:ss"))

        'Stop processing until I finish processing
        GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Busy")

        Select Case buttonId
            ' Print All works on every item in the current folder rather than the selection, and
            ' prints only unread ones.
            Case m_explorerPrintAllButtonId
                'Print all items in the current folder - this can be used when multiple folders are EXPORT ONLY
                'Use this this when I want to mark the items as read and move to processed.
                Dim confirmRealyWanted As MsgBoxStyle

                Debug.Print("PrintAll: " & Format(Now(), "hh:mm:ss"))

                lErr = 2
                ' GetSetting returns text that is converted to Boolean here, so a stored value
                ' other than True or False raises and goes to the error handler.
                promptBeforePrintingWanted = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "PromptBeforeFolderPrintingWanted", "True")
                If promptBeforePrintingWanted Then
                    ' DefaultButton2 makes No the default answer, so pressing Enter cancels; a
                    ' cancel sends Ready itself because the normal exit is skipped.
                    confirmRealyWanted = MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2
                    If MsgBox("Do you want to print all UNREAD emails and attachments in this folder?", confirmRealyWanted, "Auto Print Pro") = MsgBoxResult.Yes Then
                        'Do nothing keep processing the your answer
                    Else
                        GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Ready")
                        Exit Function
                    End If
                End If

                lErr = 4
                olApp = GlobalShared.m_engine.olApp
                olExplorer = olApp.ActiveExplorer()
                olMAPIFolder = olExplorer.CurrentFolder
                olItems = olMAPIFolder.Items

                lErr = 6
                WriteToLog("YSButtonAction", "Preparing to examine " & olItems.Count & " items in folder " & olMAPIFolder.FolderPath)

                lErr = 8
                myMonitoredFolder = New COutlookFolder()
                myMonitoredFolder.EntryId = olMAPIFolder.EntryID
                myMonitoredFolder.StoreId = olMAPIFolder.StoreID

                lErr = 10
                rules = New CRules()
                rules.Load("")
                processRule = rules.FindByTag("Print Unread Items (toolbar button)")
                ' If the tag is not found, a temporary rule printing both email and attachments is
                ' built; it is not added to rules, so the Save below does not store it.
                If processRule Is Nothing Then
                    processRule = New CRule()
                    processRule.RuleId = rules.Count() + 1
                    processRule.Tag = "Print Unread Items (toolbar button)"
                    processRule.Enabled = True
                    processRule.SettingsPrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(0)
                    processRule.WhatToPrintEmailWanted = True
                    processRule.WhatToPrintAttachmentsWanted = True
                    processRule.WhatToPrintAttachmentsFilter = "*.*"
                End If

                'Loop through outer list of items to print

                lErr = 12
                itemPrinted = False
                printedOneOrMoreEmails = 0
                retval = False
                printEachEmailOnlyOnceWanted = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "PrintEachEmailOnlyOnceWanted", "False")
                currentCount = olItems.Count()
                ' Outlook collections are 1-based and are walked from Count down to 1; if printing
                ' takes an item out of the folder, only items above it shift, so no remaining item
                ' is skipped.
                For cntr = currentCount To 1 Step -1   'Process from bottom of the list to the top
                    lErr = 14
                    olItem = olItems.Item(cntr)

                    'Use Redemption ojbects here
                    lErr = 16
                    ' Nothing means the item was filtered out or could not be fetched, and it is
                    ' skipped.
                    myRDOMail = FetchRDOMail(olItem)

                    If Not myRDOMail Is Nothing Then

                        ' Only unread items print. A success marks the item read, so a second
                        ' Print All skips it, while a failure leaves it unread for the next run.
                        If myRDOMail.UnRead Then
                            'Use the original rule
                            itemPrinted = processRule.Print(GlobalShared.m_rdoSession, olApp, m_langStrings, myRDOMail)
                            If itemPrinted Then
                                WriteToLog("YSButtonAction", "Successfully printed email with subject '" & myRDOMail.Subject & "'")
                                myRDOMail.UnRead = False
                                printedOneOrMoreEmails += 1
                                retval = True
                                processRule.DateLastUsed = Now()
                            Else
                                WriteToLog("YSButtonAction", "Failed to print email with subject '" & myRDOMail.Subject & "'")
                                myRDOMail.UnRead = True
                            End If
                        End If
                    End If

                    'destroy the Redemption object
                    YSUtil_DestroyComObject(myRDOMail)
                    myRDOMail = Nothing
                    YSUtil_DestroyComObject(olItem)
                    olItem = Nothing
                Next

                'Save the rules
                If retval Then
                    ' Rules are written back only when something printed, so the stored
                    ' DateLastUsed changes only then.
                    rules.Save("")
                End If

                lErr = 18
                ' The count holds successful prints only; failures and already read items are not
                ' counted.
                MsgBox("Successfully printed " & printedOneOrMoreEmails & " emails", , "Auto Print Pro")

                processRule = Nothing

                'destroy the Outlook objects
                olItems = Nothing
                olMAPIFolder = Nothing
                olExplorer = Nothing
                olApp = Nothing

            ' Retry prints every item in the current folder whose categories contain the rule's
            ' failure category, read or unread.
            Case m_explorerRetryPrintButtonId
                'Print all items with the failed category in the MonitoredPrintOutlookFolder
                'Use this this when I want to redo those that could not print successfully.

                lErr = 2
                rules = New CRules()
                haveRules = rules.Load("")
                If haveRules Then
                    processRule = rules.FindByTag("Retry Printing (toolbar button)")
                    ' The fallback rule filters on the category "Red Category"; it is not added to
                    ' rules and is not saved.
                    If processRule Is Nothing Then
                        processRule = New CRule()
                        processRule.RuleId = rules.Count() + 1
                        processRule.Tag = "Print Unread Items (toolbar button)"
                        processRule.Enabled = True
                        processRule.SettingsPrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(0)
                        processRule.WhatToPrintEmailWanted = True
                        processRule.WhatToPrintAttachmentsWanted = True
                        processRule.WhatToPrintAttachmentsFilter = "*.*"
                        processRule.SettingsSetCategoryWhenFailureToPrint = "Red Category"
                    End If

                    Dim confirmRetryWanted As MsgBoxStyle

                    promptBeforePrintingWanted = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "PromptBeforeFolderPrintingWanted", "True")
                    If promptBeforePrintingWanted Then
                        confirmRetryWanted = MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2
                        ' The prompt names the category being retried, taken from the rule found
                        ' or built above.
                        If MsgBox("Do you want to print all emails and/or attachments in this folder with the " & processRule.SettingsSetCategoryWhenFailureToPrint & " category?", confirmRetryWanted, "Auto Print Pro") = MsgBoxResult.Yes Then
                            'Do nothing keep processing the your answer
                        Else
                            GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Ready")
                            Exit Function
                        End If
                    End If

                    lErr = 4
                    olApp = GlobalShared.m_engine.olApp
                    olExplorer = olApp.ActiveExplorer()
                    olMAPIFolder = olExplorer.CurrentFolder
                    olItems = olMAPIFolder.Items

                    lErr = 6
                    WriteToLog("YSButtonAction", "Preparing to examine printing " & olItems.Count & " items in folder " & olMAPIFolder.FolderPath)

                    lErr = 7
                    myMonitoredFolder = New COutlookFolder()
                    myMonitoredFolder.EntryId = olMAPIFolder.EntryID
                    myMonitoredFolder.StoreId = olMAPIFolder.StoreID

                    'Loop through outer list of items to print

                    lErr = 8
                    itemPrinted = False
                    printedOneOrMoreEmails = 0
                    retval = False
                    printEachEmailOnlyOnceWanted = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "PrintEachEmailOnlyOnceWanted", "False")
                    currentCount = olItems.Count()
                    For cntr = currentCount To 1 Step -1
                        lErr = 10
                        olItem = olItems.Item(cntr)

                        'Use Redemption ojbects here
                        lErr = 12
                        myRDOMail = FetchRDOMail(olItem)

                        If Not myRDOMail Is Nothing Then
                            If myRDOMail.Categories IsNot Nothing Then
                                ' Contains is a plain text test on the category string, so a
                                ' failure category "Red" also matches an item categorised "Red
                                ' Category".
                                If myRDOMail.Categories.Contains(processRule.SettingsSetCategoryWhenFailureToPrint) Then
                                    'Use the original rule
                                    itemPrinted = processRule.Print(GlobalShared.m_rdoSession, olApp, m_langStrings, myRDOMail)
                                    ' A success here changes neither the failure category nor the
                                    ' read state.
                                    If itemPrinted Then
                                        retval = True
                                        printedOneOrMoreEmails += 1
                                        processRule.DateLastUsed = Now()
                                    End If
                                End If
                            End If
                        End If

                        'destroy the Redemption object
                        YSUtil_DestroyComObject(myRDOMail)
                        myRDOMail = Nothing
                        YSUtil_DestroyComObject(olItem)
                        olItem = Nothing
                    Next

                    MsgBox("Successfully printed " & printedOneOrMoreEmails & " emails", , "Auto Print Pro")

                    'destroy the Outlook objects
                    olItems = Nothing
                    olMAPIFolder = Nothing
                    olExplorer = Nothing
                    olApp = Nothing
                End If

                'Save the rules
                If retval Then
                    rules.Save("")
                End If
                rules = Nothing

            ' Works on the explorer selection rather than the folder items; olItems is read only
            ' for the log line.
            Case m_explorerPrintEmailButtonId
                'Print selected items only

                lErr = 2
                rules = New CRules()
                haveRules = rules.Load("")
                If haveRules Then
                    processRule = rules.FindByTag("Print Emails (toolbar button)")
                    If processRule Is Nothing Then
                        processRule = New CRule()
                        processRule.RuleId = rules.Count() + 1
                        processRule.Tag = "Print Emails (toolbar button)"
                        processRule.Enabled = True
                        processRule.SettingsPrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(0)
                        processRule.WhatToPrintEmailWanted = True
                        processRule.WhatToPrintAttachmentsWanted = False
                        processRule.WhatToPrintAttachmentsFilter = "*.*"
                    End If

                    Dim confirmPrintWanted As MsgBoxStyle

                    promptBeforePrintingWanted = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "PromptBeforeFolderPrintingWanted", "True")
                    If promptBeforePrintingWanted Then
                        confirmPrintWanted = MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2
                        If MsgBox("Do you want to print all selected emails in this folder?", confirmPrintWanted, "Auto Print Pro") = MsgBoxResult.Yes Then
                            'Do nothing keep processing the your answer
                        Else
                            GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Ready")
                            Exit Function
                        End If
                    End If

                    lErr = 4
                    olApp = GlobalShared.m_engine.olApp
                    olExplorer = olApp.ActiveExplorer()
                    olMAPIFolder = olExplorer.CurrentFolder
                    olItems = olMAPIFolder.Items

                    lErr = 6
                    WriteToLog("YSButtonAction", "Preparing to examine printing " & olItems.Count & " items in folder " & olMAPIFolder.FolderPath)

                    lErr = 7
                    myMonitoredFolder = New COutlookFolder()
                    myMonitoredFolder.EntryId = olMAPIFolder.EntryID
                    myMonitoredFolder.StoreId = olMAPIFolder.StoreID

                    'Loop through outer list of items to print

                    lErr = 8
                    itemPrinted = False
                    printedOneOrMoreEmails = 0
                    retval = False
                    printEachEmailOnlyOnceWanted = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "PrintEachEmailOnlyOnceWanted", "False")
                    ' The selection is read once and walked from its last index down; items the
                    ' RDO fetch rejects are skipped without a message.
                    olSelection = olExplorer.Selection
                    currentCount = olSelection.Count
                    For cntr = currentCount To 1 Step -1
                        lErr = 10
                        olItem = olSelection.Item(cntr)

                        'Use Redemption ojbects here
                        lErr = 12
                        myRDOMail = FetchRDOMail(olItem)

                        If Not myRDOMail Is Nothing Then
                            'Use the original rule
                            itemPrinted = processRule.Print(GlobalShared.m_rdoSession, olApp, m_langStrings, myRDOMail)
                            If itemPrinted Then
                                retval = True
                                printedOneOrMoreEmails += 1
                                processRule.DateLastUsed = Now()
                            End If
                        End If

                        'destroy the Redemption object
                        YSUtil_DestroyComObject(myRDOMail)
                        myRDOMail = Nothing
                        YSUtil_DestroyComObject(olItem)
                        olItem = Nothing

                    Next

                    MsgBox("Successfully printed " & printedOneOrMoreEmails & " emails", , "Auto Print Pro")

                    'destroy the Outlook objects
                    olItems = Nothing
                    olMAPIFolder = Nothing
                    olExplorer = Nothing
                    olApp = Nothing
                End If

                'Save the rules
                If retval Then
                    rules.Save("")
                End If
                rules = Nothing
            ' Same flow as Print Emails, with a rule that prints both the email and its
            ' attachments.
            Case m_explorerPrintBothButtonId
                'Print selected items with attachments

                lErr = 2
                rules = New CRules()
                haveRules = rules.Load("")
                If haveRules Then
                    processRule = rules.FindByTag("Print Both (toolbar button)")
                    If processRule Is Nothing Then
                        processRule = New CRule()
                        processRule.RuleId = rules.Count() + 1
                        processRule.Tag = "Print Both (toolbar button)"
                        processRule.Enabled = True
                        processRule.SettingsPrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(0)
                        processRule.WhatToPrintEmailWanted = True
                        processRule.WhatToPrintAttachmentsWanted = True
                        processRule.WhatToPrintAttachmentsFilter = "*.*"
                    End If

                    Dim confirmPrintWanted As MsgBoxStyle

                    promptBeforePrintingWanted = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "PromptBeforeFolderPrintingWanted", "True")
                    If promptBeforePrintingWanted Then
                        confirmPrintWanted = MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2
                        If MsgBox("Do you want to print all selected emails and/or attachments in this folder?", confirmPrintWanted, "Auto Print Pro") = MsgBoxResult.Yes Then
                            'Do nothing keep processing the your answer
                        Else
                            GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Ready")
                            Exit Function
                        End If
                    End If

                    lErr = 4
                    olApp = GlobalShared.m_engine.olApp
                    olExplorer = olApp.ActiveExplorer()
                    olMAPIFolder = olExplorer.CurrentFolder
                    olItems = olMAPIFolder.Items

                    lErr = 6
                    WriteToLog("YSButtonAction", "Preparing to examine printing " & olItems.Count & " items in folder " & olMAPIFolder.FolderPath)

                    lErr = 7
                    myMonitoredFolder = New COutlookFolder()
                    myMonitoredFolder.EntryId = olMAPIFolder.EntryID
                    myMonitoredFolder.StoreId = olMAPIFolder.StoreID

                    'Loop through outer list of items to print

                    lErr = 8
                    itemPrinted = False
                    printedOneOrMoreEmails = 0
                    retval = False
                    printEachEmailOnlyOnceWanted = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "PrintEachEmailOnlyOnceWanted", "False")
                    olSelection = olExplorer.Selection
                    currentCount = olSelection.Count
                    For cntr = currentCount To 1 Step -1
                        lErr = 10
                        olItem = olSelection.Item(cntr)

                        'Use Redemption ojbects here
                        lErr = 12
                        myRDOMail = FetchRDOMail(olItem)

                        If Not myRDOMail Is Nothing Then
                            'Use the original rule
                            itemPrinted = processRule.Print(GlobalShared.m_rdoSession, olApp, m_langStrings, myRDOMail)
                            If itemPrinted Then
                                retval = True
                                printedOneOrMoreEmails += 1
                                processRule.DateLastUsed = Now()
                            End If
                        End If

                        'destroy the Redemption object
                        YSUtil_DestroyComObject(myRDOMail)
                        myRDOMail = Nothing
                        YSUtil_DestroyComObject(olItem)
                        olItem = Nothing

                    Next

                    MsgBox("Successfully printed " & printedOneOrMoreEmails & " emails", , "Auto Print Pro")

                    'destroy the Outlook objects
                    olItems = Nothing
                    olMAPIFolder = Nothing
                    olExplorer = Nothing
                    olApp = Nothing
                End If

                'Save the rules
                If retval Then
                    rules.Save("")
                End If
                rules = Nothing

            ' Same flow again, with a rule that prints attachments only.
            Case m_explorerPrintAttachmentsButtonId
                'Print selected item attachments

                lErr = 2
                rules = New CRules()
                haveRules = rules.Load("")
                If haveRules Then
                    processRule = rules.FindByTag("Print Attachments (toolbar button)")
                    If processRule Is Nothing Then
                        processRule = New CRule()
                        processRule.RuleId = rules.Count() + 1
                        processRule.Tag = "Print Attachments (toolbar button)"
                        processRule.Enabled = True
                        processRule.SettingsPrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(0)
                        processRule.WhatToPrintEmailWanted = False
                        processRule.WhatToPrintAttachmentsWanted = True
                        processRule.WhatToPrintAttachmentsFilter = "*.*"
                    End If

                    Dim confirmPrintWanted As MsgBoxStyle

                    promptBeforePrintingWanted = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "PromptBeforeFolderPrintingWanted", "True")
                    If promptBeforePrintingWanted Then
                        confirmPrintWanted = MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2
                        If MsgBox("Do you want to print attachments of all selected emails in this folder?", confirmPrintWanted, "Auto Print Pro") = MsgBoxResult.Yes Then
                            'Do nothing keep processing the your answer
                        Else
                            GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Ready")
                            Exit Function
                        End If
                    End If

                    lErr = 4
                    olApp = GlobalShared.m_engine.olApp
                    olExplorer = olApp.ActiveExplorer()
                    olMAPIFolder = olExplorer.CurrentFolder
                    olItems = olMAPIFolder.Items

                    lErr = 6
                    WriteToLog("YSButtonAction", "Preparing to examine printing " & olItems.Count & " items in folder " & olMAPIFolder.FolderPath)

                    lErr = 7
                    myMonitoredFolder = New COutlookFolder()
                    myMonitoredFolder.EntryId = olMAPIFolder.EntryID
                    myMonitoredFolder.StoreId = olMAPIFolder.StoreID

                    'Loop through outer list of items to print

                    lErr = 8
                    itemPrinted = False
                    printedOneOrMoreEmails = 0
                    retval = False
                    printEachEmailOnlyOnceWanted = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "PrintEachEmailOnlyOnceWanted", "False")
                    olSelection = olExplorer.Selection
                    currentCount = olSelection.Count
                    For cntr = currentCount To 1 Step -1
                        lErr = 10
                        olItem = olSelection.Item(cntr)

                        'Use Redemption ojbects here
                        lErr = 12
                        myRDOMail = FetchRDOMail(olItem)

                        If Not myRDOMail Is Nothing Then
                            'Use the original rule
                            itemPrinted = processRule.Print(GlobalShared.m_rdoSession, olApp, m_langStrings, myRDOMail)
                            If itemPrinted Then
                                retval = True
                                printedOneOrMoreEmails += 1
                                processRule.DateLastUsed = Now()
                            End If
                        End If

                        'destroy the Redemption object
                        YSUtil_DestroyComObject(myRDOMail)
                        myRDOMail = Nothing
                        YSUtil_DestroyComObject(olItem)
                        olItem = Nothing

                    Next

                    MsgBox("Successfully printed " & printedOneOrMoreEmails & " emails", , "Auto Print Pro")

                    'destroy the Outlook objects
                    olItems = Nothing
                    olMAPIFolder = Nothing
                    olExplorer = Nothing
                    olApp = Nothing
                End If

                'Save the rules
                If retval Then
                    rules.Save("")
                End If
                rules = Nothing
        End Select

        Debug.Print("EXIT: " & buttonId & Format(Now(), "hh:mm:ss"))

        'Allow processing to start again
        GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Ready")

        Exit Function
Error_Renamed:
        ' The handler also sends Ready, so the engine queue is not left marked Busy after a
        ' failure; the message shows the last lErr value reached.
        GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Ready")

        YSUtil_MsgBox("Error occurred at line " & lErr & ".  Reason: " & Err.Description, , "AutoPrintPro.YSButtonAction")
    End Function

    Private Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction
    End Function

    Private Function YSHotkeyAction(ByRef theHotkey As KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction
    End Function

#End Region

#Region "Item Event Handling"

    ''' <summary>
    ''' Handles new-item events for subscribed folders; other selectors return 0 with no work. Each
    ''' item gets a processing-unit GUID and passes through the queue states Processing and Busy,
    ''' then Done or Error, then Ready. Items already recorded by IsAlreadyPrinted are skipped;
    ''' others are fetched as RDO mail and run through every rule by PrintOneItem, and the rules are
    ''' saved when one printed.
    ''' </summary>
    Private Function YSItemEvent(ByRef EventSelector As EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements IModuleAPI.YSItemEvent
        Dim olApp As Outlook.Application
        Dim itemClass As String
        Dim bodyText As String
        Dim entryId As String
        Dim okayToPrint As Boolean
        Dim myRDOMail As RDOMail
        Dim rules As CRules
        Dim myFolder As COutlookFolder
        Dim processingUnitId As Guid
        Dim processingUnitName As String
        Dim objectName As String
        Dim infoLine As String
        Dim rdoFolder As RDOFolder
        Dim rdoFolder2 As RDOFolder2
        Dim rulesWereUsed As Boolean

        'this is the event processing for every new object

        On Error GoTo Error_Renamed

        If EventSelector = EventSelectorType.itemEvent_New Then

            itemClass = OutlookTypeName(item)

            If itemClass = "MailItem" Then
                ' The GUID is an MD5 of the module name, folder id, subject, received time and
                ' entry id, so the same mail reported twice for the same folder gets the same id;
                ' other item types leave out ReceivedTime.
                processingUnitId = YSUtil_GetMD5FromStringConvertToGUID("AutoPrintPro" + folderEntryId + item.subject + item.ReceivedTime.ToString + item.EntryId)

                'Set initial queue state for item.
                GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Processing; " & processingUnitId.ToString())
                GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Busy")
            Else
                processingUnitId = YSUtil_GetMD5FromStringConvertToGUID("AutoPrintPro" + folderEntryId + item.subject + item.EntryId)

                'Set initial queue state for item.
                GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Processing; " & processingUnitId.ToString())
                GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Busy")
            End If

            objectName = OutlookTypeName(item)
            WriteToLog("YSItemEvent", objectName & " arrived with subject " & item.Subject)

            ' StorageItem is reported as unsupported, and the handler returns after sending Ready,
            ' so it never reaches the rules.
            If (objectName = "StorageItem") Then
                GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Error; " & processingUnitId.ToString() & "; Not Support type: StorageItem ")
                GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Ready")
                Exit Function
            End If

            entryId = item.EntryId

            'Don't print the same email more than once
            If IsAlreadyPrinted(entryId) Then
                ' IsAlreadyPrinted records an id the first time it is asked, so a second event for
                ' the same entry id lands here whether or not the first one printed.
                WriteToLog("YSItemEvent", "This email has already been printed: " & item.Subject)

            Else
                rules = New CRules()
                okayToPrint = rules.Load("")
                If okayToPrint Then 'If the there are no rules then don't bother processing
                    rulesWereUsed = False

                    Dim printEachEmailOnlyOnceWanted As Boolean
                    printEachEmailOnlyOnceWanted = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "PrintEachEmailOnlyOnceWanted", "False")

                    olApp = GlobalShared.m_engine.olApp

                    'Fetch a redemption RDO object to continue processing
                    myRDOMail = FetchRDOMail(item)

                    'Take action on the message
                    If Not myRDOMail Is Nothing Then
                        ' When the engine passes an empty folder id, the ids of the mail's parent
                        ' folder are used instead and written back through the ByRef parameters.
                        If folderEntryId = "" Or folderStoreId = "" Then
                            WriteToLog("YSItemEvent", "Error occurred: Invalid EntryId/StoreId pair: " & folderEntryId & "/" & folderStoreId)
                            folderEntryId = myRDOMail.Parent.EntryID
                            folderStoreId = myRDOMail.Parent.StoreID
                            WriteToLog("YSItemEvent", "Reset EntryId/StoreId pair to folder '" & myRDOMail.Parent.Name & " (" & folderEntryId & "/" & folderStoreId & ")")
                        End If

                        rdoFolder = GlobalShared.m_rdoSession.GetFolderFromID(folderEntryId, folderStoreId)
                        ' If the ids do not open a folder, the mail's parent is used, so myFolder
                        ' is built from the folder the mail sits in.
                        If rdoFolder Is Nothing Then
                            WriteToLog("YSItemEvent", "Error occurred: Invalid EntryId/StoreId pair: " & folderEntryId & "/" & folderStoreId)
                            rdoFolder = myRDOMail.Parent
                        Else
                            ' The RDOFolder2 view is taken only to log FolderPath.
                            rdoFolder2 = rdoFolder
                            WriteToLog("YSItemEvent", "EntryId/StoreId folder: " & rdoFolder2.FolderPath)
                        End If

                        myFolder = New COutlookFolder()
                        myFolder.EntryId = rdoFolder.EntryID
                        myFolder.StoreId = rdoFolder.StoreID

                        ' retriesOnlyWanted is False, so each rule's own conditions decide rather
                        ' than the failure category.
                        okayToPrint = PrintOneItem(myRDOMail, rules, olApp, printEachEmailOnlyOnceWanted, myFolder, False)

                        If okayToPrint Then 'if the item was printed then add it to the store
                            rulesWereUsed = True
                        End If

                        myFolder = Nothing
                    End If

                    'destroy the Redemption object
                    YSUtil_DestroyComObject(myRDOMail)
                    myRDOMail = Nothing
                    'destroy the Outlook object
                    olApp = Nothing
                End If

                ' Rules are saved only when at least one rule printed the item.
                If rulesWereUsed Then
                    rules.Save("")
                End If

                rules = Nothing
            End If

            ' Done and Ready are also sent for already printed items and for an empty rule store,
            ' so the engine queue closes the unit in those cases too.
            GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Done; " & processingUnitId.ToString() & "; Complete")
            GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Ready")

        End If

        Exit Function
Error_Renamed:
        ' If the error comes before the GUID is computed, the message carries the text of an empty
        ' Guid.
        GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Error; " & processingUnitId.ToString() & "; Error " & Err.Description)
        GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AutoPrintPro; Status:Ready")

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, "AutoPrintPro.YSItemEvent")
    End Function

    ''' <summary>
    ''' Runs one mail through every stored rule in order and returns True when any rule printed it.
    ''' A rule is considered only if it monitors the folder; it then matches by its conditions or,
    ''' in retry mode, by the mail carrying the rule's failure category. With
    ''' printEachEmailOnlyOnceWanted the loop stops at the first successful print; otherwise later
    ''' matching rules print the mail again. A trapped error shows a message and returns False.
    ''' </summary>
    Private Function PrintOneItem(myRDOMail As RDOMail, rules As CRules, olApp As Outlook.Application, printEachEmailOnlyOnceWanted As Boolean, Optional myFolder As COutlookFolder = Nothing, Optional retriesOnlyWanted As Boolean = False) As Boolean
        On Error GoTo Error_Renamed

        ' Location values shown by the handler; they mark the step reached, not a count.
        Dim cntr As Integer = 14
        Dim processRule As CRule
        Dim isAMonitoredFolder As Boolean
        Dim processRuleId As Integer
        Dim weMustProcess As Boolean

        Dim result As Boolean = False
        Dim theCurrentCategories As String
        Dim catToPrint As String

        For processRuleId = 0 To rules.Count() - 1
            cntr = 16
            processRule = rules.Item(processRuleId)

            cntr = 162
            isAMonitoredFolder = processRule.IsAMonitoredFolder(GlobalShared.m_rdoSession, myFolder)
            cntr = 164

            If Not isAMonitoredFolder Then
                'not in a folder that we care about
                cntr = 166
                WriteToLog("PrintOneItem", "Rule " & processRuleId & ": Folder (nothing) is a monitored folder: " & isAMonitoredFolder)
            Else
                cntr = 168
                ' Used only for the log line; a folder Outlook cannot open still counts as
                ' monitored.
                Dim olFolder As Outlook.MAPIFolder = myFolder.FetchOutlookFolder(olApp)
                If olFolder Is Nothing Then
                    WriteToLog("PrintOneItem", "Rule " & processRuleId & ": Folder (which cannot be found) is a monitored folder: " & isAMonitoredFolder)
                Else
                    WriteToLog("PrintOneItem", "Rule " & processRuleId & ": Folder " & myFolder.Name & " is a monitored folder: " & isAMonitoredFolder)
                End If
                olFolder = Nothing
            End If

            cntr = 170
            If isAMonitoredFolder Then
                cntr = 172
                If retriesOnlyWanted Then
                    ' Nothing categories become empty text, so the Contains test does not raise.
                    theCurrentCategories = If(myRDOMail.Categories, "")
                    weMustProcess = theCurrentCategories.Contains(processRule.SettingsSetCategoryWhenFailureToPrint)

                    WriteToLog("PrintOneItem", "Retrying with email categories: " & theCurrentCategories & "; Rule.Category: " & processRule.SettingsSetCategoryWhenFailureToPrint & "; Matched: " & weMustProcess)

                    catToPrint = processRule.SettingsSetCategoryWhenFailureToPrint

                    If catToPrint <> "(none)" Then 'No need in removing the category if it is not being set.
                        If catToPrint <> "" Then 'No need to replace anything if category to set is blank.
                            Dim oldCategoriesText As String = myRDOMail.Categories

                            ' With catToPrint "Failed", categories "Failed;Other" become "Other",
                            ' while "Other;Failed" has no "Failed;" and becomes "Other;". The
                            ' category is removed before Print runs, whatever its outcome.
                            If oldCategoriesText.Contains(catToPrint) Then 'Only need to remove it if it is there
                                If oldCategoriesText.Contains(catToPrint & ";") Then
                                    'This code handles the case where the category is with other categories in the middle or end of the list.
                                    myRDOMail.Categories = oldCategoriesText.Replace(catToPrint & ";", "")
                                Else
                                    'This handles the case where the the category is by itself (in the singular) inside the list.
                                    myRDOMail.Categories = oldCategoriesText.Replace(catToPrint, "")
                                End If
                            End If
                        End If
                    End If
                Else
                    cntr = 18
                    ' IsAMatch applies the rule's own conditions to the mail.
                    weMustProcess = processRule.IsAMatch(myRDOMail)

                    WriteToLog("PrintOneItem", "Rule " & processRuleId & ": Matched conditions: " & weMustProcess)
                End If

                If weMustProcess Then
                    cntr = 20

                    'if the rule not a match then nothing happens on a successful call
                    If processRule.Print(GlobalShared.m_rdoSession, olApp, m_langStrings, myRDOMail) Then
                        ' result stays True even if a later rule fails, so the return value means
                        ' at least one rule printed.
                        result = True
                        WriteToLog("PrintOneItem", "PrintEachEmailOnlyOnceWanted: " & printEachEmailOnlyOnceWanted)
                        ' Stops at the first successful print when the setting asks for one print
                        ' per mail; otherwise every matching rule prints it.
                        If printEachEmailOnlyOnceWanted Then
                            processRule = Nothing
                            Exit For
                        End If
                    End If
                End If
            End If

            processRule = Nothing
        Next

        Return result
Error_Renamed:
        YSUtil_MsgBox("Error occurred at line " & cntr & ".  Reason: " & Err.Description, Nothing, "AutoPrintPro.PrintOneItem")
    End Function

    ''' <summary>
    ''' Turns an Outlook item into an RDO mail the rules can print, or returns Nothing when
    ''' FormsList excludes its message class or no RDO copy is found. The item is saved first unless
    ''' it is already saved or is a meeting item under a version string starting with "15". Signed
    ''' or encrypted items are opened through RDO's decryption, and a copy whose attachment count
    ''' differs from Outlook's is fetched again by entry id, then by subject from Drafts.
    ''' </summary>
    Private Function FetchRDOMail(olItem As Object) As RDOMail
        On Error GoTo Error_Renamed

        Dim cntr As Integer = 2
        Dim messageClassAllowed As Boolean
        Dim olApp As Outlook.Application
        Dim reInitFetch As Boolean
        Dim myRDOMail As RDOMail
        Dim myRDOEncryptedMessage As RDOEncryptedMessage
        Dim EntryID As String

        FetchRDOMail = Nothing
        myRDOMail = Nothing

        cntr = 4
        WriteToLog("ProcessItem", "Entering with subject '" & olItem.Subject & "' and type '" & TypeName(olItem) & "'")

        ' A DocumentItem is not asked for Saved, Sent and Submitted.
        If OutlookTypeName(olItem) <> "DocumentItem" Then
            WriteToLog("ProcessItem", TypeName(olItem) & ".Saved: " & olItem.Saved)
            WriteToLog("ProcessItem", TypeName(olItem) & ".Sent: " & olItem.Sent)
            WriteToLog("ProcessItem", TypeName(olItem) & ".Submitted: " & olItem.Submitted)
        End If

        cntr = 6
        ' When the message class is not allowed, the function returns Nothing and callers skip the
        ' item.
        messageClassAllowed = MyAllowedMessageClass(olItem.MessageClass)
        If messageClassAllowed Then
            cntr = 8
            reInitFetch = True
            olApp = GlobalShared.m_engine.olApp

            If olApp.Version.StartsWith("15") = True Then
                If OutlookTypeName(olItem) = "MeetingItem" Then
                    reInitFetch = False
                    WriteToLog("ProcessItem", "Save declined for " & OutlookTypeName(olItem) & " with subject '" & olItem.Subject & "'")
                End If
            End If

            ' An item that is already saved is not saved again.
            If CBool(olItem.Saved) Then
                reInitFetch = False
            End If


            'all items need the Save() method called before they are ready for RDO
            cntr = 10
            'for some reason VB.net is changing the default behavior and raising an error
            'if the method doesn't exist.. so let's test for out problems objects where the
            'save method does not exist and add a conditional
            On Error Resume Next
            ' Save errors are resumed rather than trapped, and so are the later lookups until the
            ' handler is re-armed below, so a failure falls through to the Nothing checks.
            If reInitFetch Then
                olItem.Save()
                WriteToLog("ProcessItem", "Calling Save on " & OutlookTypeName(olItem) & " with subject '" & olItem.Subject & "'")
            End If

            cntr = 500
            'Execute security-related requests
            Dim messageHasSecurityLogic As Boolean
            messageHasSecurityLogic = IsItSignedOrEncrypted(olItem)

            myRDOMail = CType(GlobalShared.m_rdoSession.GetRDOObjectFromOutlookObject(olItem, messageHasSecurityLogic), RDOMail)
            ' For a signed or encrypted item, the RDO object is viewed as an encrypted message and
            ' replaced by its decrypted form.
            If messageHasSecurityLogic Then
                cntr = 502
                myRDOEncryptedMessage = DirectCast(myRDOMail, RDOEncryptedMessage)
                myRDOMail = Nothing
                cntr = 504
                myRDOMail = myRDOEncryptedMessage.GetDecryptedMessage()
            End If

            'This is the critical point to test and retry
            cntr = 20
            WriteToLog("FetchRDOMail", "Number of RDO attachments: " & myRDOMail.Attachments.Count)
            WriteToLog("FetchRDOMail", "Number of Outlook attachments: " & olItem.Attachments.Count)
            ' A mismatch, such as 2 attachments in Outlook and 0 in RDO, discards the RDO copy so
            ' that it is fetched again.
            If olItem.Attachments.Count <> myRDOMail.Attachments.Count Then
                myRDOMail = Nothing
            End If

            cntr = 22
            If myRDOMail Is Nothing Then
                EntryID = olItem.EntryID
                myRDOMail = GlobalShared.m_rdoSession.GetMessageFromID(EntryID)
                If myRDOMail Is Nothing Then
                    cntr = 24
                    ' As a last resort, the Drafts item with exactly the same subject is taken,
                    ' searching from the highest index.
                    myRDOMail = FindInDrafts(GlobalShared.m_rdoSession, olItem.Subject)
                End If

                Err.Clear()
                If myRDOMail Is Nothing Then
                    ' Returns Nothing after the message, because the return value was set to
                    ' Nothing at the start.
                    YSUtil_MsgBox("Error occurred: Failed to obtain item.", Nothing, "")
                    Exit Function
                End If
                WriteToLog("FetchRDOMail", "Redo Number of RDO attachments: " & myRDOMail.Attachments.Count)
            End If

            On Error GoTo Error_Renamed
        End If

        ' A disallowed message class skips the whole block, so myRDOMail is still Nothing here.
        FetchRDOMail = myRDOMail
        Exit Function

Error_Renamed:
        YSUtil_MsgBox("Error occurred at line " & cntr, Nothing, "AutoPrintPro.FetchRDOMail")
        Exit Function
    End Function

    'Determines whether the item is signed or encrypted
    Private Function IsItSignedOrEncrypted(olEmail As Object) As Boolean
        ' Decides by message class first and falls back to the private-flags property; an error
        ' shows a message and returns False.
        On Error GoTo Error_Renamed

        ' The sign and encrypt bits are read from PR_PRIVATE_FLAGS through its property-tag schema
        ' name.
        Const PR_PRIVATE_FLAGS As String = "http://schemas.microsoft.com/mapi/proptag/0x6E010003"
        Const SENSITIVITY_FLAG_ENCRYPT As Long = &H1     'Short form values: 17 = S/MIME 32801 = PGP
        Const SENSITIVITY_FLAG_DOSIGN As Long = &H2      'Short form values: 19 = S/MIME 32803 = PGP

        Dim messageClass As String
        Dim isEncryptedOrSigned As Boolean
        Dim result As Boolean
        Dim myPropertyAccessor As Outlook.PropertyAccessor
        Dim rawLong As Long

        messageClass = CStr(olEmail.MessageClass)
        messageClass = messageClass.ToLower()

        ' Classes are compared after lower-casing, so "IPM.Note.SMIME" matches "ipm.note.smime";
        ' the four listed classes count as signed or encrypted without reading any property.
        If (messageClass = "ipm.note.smime.multipartsigned") Then
            'S/MIME - Signed, but not encrypted
            isEncryptedOrSigned = True
        ElseIf (messageClass = "ipm.note.secure.sign") Then
            'PGP - Signed, but not encrypted
            isEncryptedOrSigned = True
        ElseIf (messageClass = "ipm.note.secure") Then
            'PGP - Encrypted
            isEncryptedOrSigned = True
        ElseIf (messageClass = "ipm.note.smime") Then
            'S/MIME - Encrypted
            isEncryptedOrSigned = True
        Else
            'Not signed and not encrypted.
            isEncryptedOrSigned = False
        End If

        WriteToLog("SignedOrEncrypted", "MessageClass: " & messageClass & "; Signed: " & isEncryptedOrSigned)

        'The format of PR_PRIVATE_FLAGS for PGP is different, so we need the 
        'PR_PRIVATE_FLAGS value to disambiguate based on what type of encrypted 
        'message we have.

        If (OutlookTypeName(olEmail) = "MailItem") Or (OutlookTypeName(olEmail) = "PostItem") Then
            ' Only items not matched by class read the flags. The result follows the sign bit
            ' alone, while the encrypt bit is only logged: a value of 3 or 2 gives True, and 1
            ' gives False.
            If isEncryptedOrSigned = False Then
                myPropertyAccessor = olEmail.PropertyAccessor
                rawLong = myPropertyAccessor.GetProperty(PR_PRIVATE_FLAGS)

                WriteToLog("IsItSigned", "Original flag value is: " & rawLong)

                If ((rawLong And SENSITIVITY_FLAG_ENCRYPT) <> 0) Then
                    WriteToLog("IsItSigned", "Encrypted: True")
                End If
                If ((rawLong And SENSITIVITY_FLAG_DOSIGN) <> 0) Then
                    WriteToLog("IsItSigned", "Signed: True")
                    isEncryptedOrSigned = True
                Else
                    WriteToLog("IsItSigned", "Signed: False")
                    isEncryptedOrSigned = False
                End If

                YSUtil_DestroyComObject(myPropertyAccessor)
                myPropertyAccessor = Nothing

            End If
        Else
            If OutlookTypeName(olEmail).StartsWith("RDO") Then

                'This code never runs because the parameter is not type object but IRDO object.
                rawLong = CLng(olEmail.Fields("http://schemas.microsoft.com/mapi/proptag/0x6E010003"))

                WriteToLog("IsItSignedRDO", "Original flag value is: " & rawLong)

                If ((rawLong And SENSITIVITY_FLAG_ENCRYPT) <> 0) Then
                    WriteToLog("IsItSignedRDO", "Encrypted: True")
                End If
                If ((rawLong And SENSITIVITY_FLAG_DOSIGN) <> 0) Then
                    WriteToLog("IsItSignedRDO", "Signed: True")
                    isEncryptedOrSigned = True
                Else
                    WriteToLog("IsItSignedRDO", "Signed: False")
                    isEncryptedOrSigned = False
                End If
            End If
        End If

        Return isEncryptedOrSigned

Error_Renamed:
        Dim msg As String
        msg = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, , "AutoPrintPro.IsItSignedOrEncrypted")
    End Function

    ''' <summary>
    ''' Returns False when the message class is listed in the FormsList setting, either in full or
    ''' without its "IPM.Note." prefix. It returns True otherwise, including when the list is empty
    ''' or an error is trapped after the default is set.
    ''' </summary>
    Private Function MyAllowedMessageClass(messageClassName As String) As Boolean
        On Error GoTo Error_Renamed

        MyAllowedMessageClass = True

        Dim formsList As String
        formsList = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "FormsList", "")
        If formsList <> "" Then

            Dim keywords As New CKeywords()
            ' The list is handed to CKeywords with "; " as its delimiter, and each phrase it
            ' yields is compared in turn.
            keywords.KeywordListDelimiter = "; "
            keywords.KeywordList = formsList

            For cntr As Integer = 0 To keywords.PhraseCount() - 1
                Dim keyword As String
                keyword = keywords.PhraseItem(cntr)

                Dim myPhrase As String
                WriteToLog("AllowedMessageClass", "Checking " & messageClassName & " vs " & keyword)

                If messageClassName.Equals(keyword, StringComparison.CurrentCultureIgnoreCase) Then
                    Return False
                End If
                ' The prefix test is case-sensitive while the comparisons are not: class
                ' "IPM.Note.Invoice" is also compared as "Invoice", so either form in the list
                ' rejects it.
                If (messageClassName.StartsWith("IPM.Note.")) Then
                    myPhrase = messageClassName.Replace("IPM.Note.", "")
                    WriteToLog("AllowedMessageClass", "Checking " & myPhrase & " vs " & keyword)
                    If (myPhrase.Equals(keyword, StringComparison.CurrentCultureIgnoreCase)) Then
                        Return False
                    End If
                End If
            Next
        End If

        Exit Function
Error_Renamed:
        Dim msg3 As String
        msg3 = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg3, , "AutoPrintPro.AllowedMessageClass")
    End Function

    Private Function FindInDrafts(ByRef myRDOSession As RDOSession, ByRef subjectToLookFor As String) As RDOMail
        'this subroutine calls a separate function to search
        'the drafts folder for the correct item.. we have to do this
        'to avoid a second save of the outlook object as the reference
        'in REDDEMPTION is going away.
        On Error GoTo Error_Renamed

        FindInDrafts = Nothing
        Dim myRDODraftFolder As RDOFolder
        Dim myRDODraftFolderItems As RDOItems
        Dim myRDOMail As RDOMail = Nothing
        Dim cntr As Integer
        Dim found As Boolean

        myRDODraftFolder = myRDOSession.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts)
        myRDODraftFolderItems = myRDODraftFolder.Items

        ' Scanning from the highest index, the first exact subject match is returned; with no
        ' match the function returns Nothing.
        For cntr = myRDODraftFolderItems.Count To 1 Step -1   'Process from bottom of the list to the top
            myRDOMail = myRDODraftFolder.Items(cntr)
            If myRDOMail.Subject = subjectToLookFor Then
                found = True
                Exit For
            End If

            myRDOMail = Nothing
        Next

        If found Then
            FindInDrafts = myRDOMail
        End If

        'destroy the Redemption object
        myRDOMail = Nothing
        myRDODraftFolderItems = Nothing
        myRDODraftFolder = Nothing
        Exit Function
Error_Renamed:
        Dim msg As String
        msg = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, , "AutoPrintPro.FindInDrafts")
        myRDOMail = Nothing
        myRDODraftFolderItems = Nothing
        myRDODraftFolder = Nothing
    End Function

    ''' <summary>
    ''' Reads "Print Attachments" under
    ''' HKCU\Software\Microsoft\Office\&lt;major&gt;.0\Outlook\Printing and writes newValue only
    ''' when the value read differs from it. It returns the value read, or 0 when the key cannot be
    ''' opened or an error is trapped. Version "16.0.5000.1000" gives
    ''' "Software\Microsoft\Office\16.0\Outlook\Printing".
    ''' </summary>
    Private Function AdjustRegistryKey(olVersion As String, newValue As Integer) As Integer
        On Error GoTo Error_Renamed

        Dim retval As Integer

        Dim cntr As Integer = 2
        Dim outlookVersion As String
        Dim myRegistry As CRegistry
        Dim result As Integer

        myRegistry = New CRegistry()

        cntr = 6
        outlookVersion = Left(olVersion, 2)
        result = CInt(myRegistry.OpenKey("Software\Microsoft\Office\" & outlookVersion & ".0\Outlook\Printing", Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree))
        If result = 0 Then
            cntr = 8
            retval = myRegistry.GetLong("Print Attachments", 0)
            ' Writing only on a difference leaves the registry untouched when it already holds
            ' newValue.
            If retval <> newValue Then
                cntr = 10
                result = CInt(myRegistry.PutLong("Print Attachments", newValue))
            End If
        End If

        cntr = 12
        ' CloseKey runs on the normal path whether or not the key was opened.
        myRegistry.CloseKey()
        myRegistry = Nothing
        Return retval
Error_Renamed:
        Dim msg As String
        msg = "Error occurred at line " & cntr & ".  Reason: " & Err.Description
        YSUtil_MsgBox(msg, , "AutoPrintPro.AdjustRegistryKey")
        myRegistry = Nothing
        Err.Clear()
    End Function

    ''' <summary>
    ''' Answers whether an entry id was seen before in this session and records it if not, so the
    ''' first query for an id returns False and every later one True. Ids are compared through the
    ''' RDO session rather than as text. An empty id returns False without being recorded. The list
    ''' only grows until YSShutdown drops it.
    ''' </summary>
    Private Function IsAlreadyPrinted(myEntryId As String) As Boolean
        'see if we have printed this email already - not doing it twice

        Dim isaMatch As Boolean = False

        If myEntryId <> "" Then
            'Look for it in the list
            For cntr As Integer = 0 To m_listOfAlreadyPrinted.Count - 1
                If GlobalShared.m_rdoSession.CompareEntryIDs(myEntryId, m_listOfAlreadyPrinted.Item(cntr)) Then
                    isaMatch = True
                    Exit For
                End If
            Next

            'Add it to the list if it is not there
            If Not isaMatch Then
                m_listOfAlreadyPrinted.Add(myEntryId)
            End If
        End If

        Return isaMatch
    End Function

    Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        ' Every log line goes through the engine with this module as its source, so logging needs
        ' GlobalShared.m_engine to be set.
        GlobalShared.m_engine.WriteToLog(Me, functionName, msg)
    End Sub

#End Region

#Region "Threads"

    ''' <summary>
    ''' Worker-thread body for YSSendMessage. It runs the PDF or item print chosen by
    ''' ProcessInfo.PrintPDF and shows any exception instead of letting it end the thread. It then
    ''' clears _ProcessBusy so the waiting loop can return.
    ''' </summary>
    Private Sub DoWork()
        Try
            With _ProcessPrint
                If .ProcessInfo.PrintPDF Then
                    .PrintPDF()
                Else
                    .PrintItem()
                End If
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "AutoPrintPro.DoPDFWork_1")
        End Try
        _ProcessBusy = False
    End Sub

    ''' <summary>
    ''' Started by YSStartup on its own thread: reads the user's Word settings and copies five of
    ''' the options into GlobalShared.m_WordSetting; a failure is shown and leaves those fields as
    ''' they were.
    ''' </summary>
    Private Sub DoWordStartUp()
        Dim wordSettings As New WordSettting()
        Try
            wordSettings.GetUserWordSettings()
            GlobalShared.m_WordSetting.wordAppAutomationSecurity = wordSettings.WordOptions.wordAppAutomationSecurity
            GlobalShared.m_WordSetting.wordAppDisplayAlerts = wordSettings.WordOptions.wordAppDisplayAlerts
            GlobalShared.m_WordSetting.wordAppOptionsCheckSpellingAsYouType = wordSettings.WordOptions.wordAppOptionsCheckSpellingAsYouType
            GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarAsYouType = wordSettings.WordOptions.wordAppOptionsCheckGrammarAsYouType
            GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarWithSpelling = wordSettings.WordOptions.wordAppOptionsCheckGrammarWithSpelling
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "AutoPrintPro.DoPDFWork_1")
        End Try
    End Sub

#End Region

End Class
