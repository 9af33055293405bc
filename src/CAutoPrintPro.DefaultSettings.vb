' Seeds the stored print rules once per installed version. The running assembly version is
' compared with the one kept in the registry, and a difference re-arms the InitializeWanted flag;
' while that flag is set, it is cleared and default rules are written. For the one licence user
' name handled here, each block reloads the rule store, finds its rule by tag or creates it, fills
' in fixed settings and saves, so later blocks see earlier ones. FetchFolder resolves a path below
' the default inbox, creating missing levels, and supplies the inbox rule's move-to target.
Imports AutoPrintPro.AutoPrintProShared
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports ElnetoInterfaceEngine
Imports ElnetoShared

Partial Public Class CAutoPrintPro

#Region "Ctor logic"

    ''' <summary>
    ''' Called from YSExplorerOpen before the toolbar buttons are added. WriteToLog and the Outlook
    ''' application both go through GlobalShared.m_engine, so YSStartup must have attached the
    ''' engine first.
    ''' </summary>
    Private Sub EnsureDefaultSettings()
        ' Becomes the monitored-folder list of the inbox rule; it is attached to that rule and
        ' then released, so it serves one rule at most.
        Dim myOutlookFolders As New COutlookFolders()

        Dim newRule As Boolean
        Dim olApp As Outlook.Application
        Dim olNamespace As Outlook.NameSpace
        Dim olFolder As Outlook.MAPIFolder
        Dim myRule As CRule

        On Error GoTo Error_Renamed

        ' The location value the error handler shows; it is not updated later in this routine.
        Dim cntr As Integer = 4

        'check to see if a new version or a fresh install
        Dim versionSeed As String
        Dim versionNow As String
        Dim recentPass As Boolean

        ' With no stored version, GetSetting returns the supplied default, so a fresh install
        ' takes the branch below as well as any version change.
        versionSeed = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "SSVersion", "")
        versionNow = Version
        WriteToLog("EnsureDefaultSettings", "Comparing " & versionSeed & " to version " & versionNow)
        If versionSeed = "" Or versionSeed <> versionNow Then
            SaveSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "SSVersion", Version)
            WriteToLog("EnsureDefaultSettings", "Set to reinitialize newer version")
            ' Only re-arms the flag. The seeding below reads it back, and the default of True in
            ' that GetSetting also covers a registry that holds the version but no flag.
            SaveSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "InitializeWanted", True)
        End If

        'check the registry to see if we have never been run before
        'only true on brand new loads
        If CBool(GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "InitializeWanted", True)) = True Then
            'Set the default rules for the toolbar buttons

            SaveSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "InitializeWanted", False)

            ' InitializeWanted has already been cleared before any rule is written, so an error
            ' raised during seeding is not retried on a later start.
            olApp = GlobalShared.m_engine.olApp

            ' Seeded rules depend on the licence user name read through User; only the name tested
            ' here gets the blocks below, and any other name writes no rules while
            ' InitializeWanted is still cleared.
            If User = "Renriza" Then
                'Renriza Inbox
                Dim myRules As New CRules()
                Dim haveRules As Boolean
                ' Each block writes only when Load reports True; on False the block is skipped and
                ' nothing is added or saved.
                haveRules = myRules.Load("")
                If haveRules Then
                    ' Find-or-create by tag: a stored rule with this tag is updated in place and
                    ' newRule stays False, so it is not added a second time; otherwise a fresh
                    ' rule is created and added before saving.
                    myRule = myRules.FindByTag("Renriza Inbox")
                    If myRule Is Nothing Then
                        myRule = New CRule()
                        newRule = True
                    Else
                        newRule = False
                    End If

                    ' The id comes from the count before any Add, for a found rule as well as a
                    ' new one; with three stored rules and none of these tags, this rule gets 4
                    ' and the next block, after reloading four rules, gives 5.
                    myRule.RuleId = myRules.Count() + 1
                    myRule.Tag = "Renriza Inbox"
                    myRule.Enabled = True
                    ' PrinterSettings.InstalledPrinters(0) needs at least one installed printer;
                    ' with none, the index raises and the handler ends the seeding.
                    myRule.SettingsPrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(0)
                    myRule.ConditionTypeAllWanted = False
                    myRule.OptionsAlwaysUseTheDefaultPrinterWanted = True

                    myRule.WhatToPrintEmailWanted = False
                    myRule.WhatToPrintAttachmentsWanted = True
                    myRule.WhatToPrintAttachmentsFilter = "*.*"
                    myRule.ConditionSubjectValue = "*orders attached*"
                    myRule.SettingsSetCategoryWhenSuccessfullyPrinted = "Green"
                    myRule.SettingsSetCategoryWhenFailureToPrint = "Red"
                    ' The default inbox of the MAPI namespace becomes the monitored folder; its
                    ' entry and store ids are what YSExplorerOpen later checks with
                    ' CreateFolderTest and subscribes to.
                    olNamespace = olApp.GetNamespace("MAPI")
                    olFolder = olNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
                    myRule.MonitoredFolderList = myOutlookFolders
                    Dim myOutlookFolder As New COutlookFolder()
                    myOutlookFolder.Name = olFolder.Name
                    myOutlookFolder.EntryId = olFolder.EntryID
                    myOutlookFolder.StoreId = olFolder.StoreID
                    myOutlookFolder.FullPathName = olFolder.FolderPath
                    myRule.MonitoredFolderList.Add(myOutlookFolder)
                    myOutlookFolders = Nothing
                    myOutlookFolder = Nothing
                    olFolder = Nothing
                    myRule.OptionsMoveToFolderWanted = True
                    ' A path starting with a backslash is appended to the inbox's full path, so
                    ' this names a "hold" folder directly under the inbox, created when it does
                    ' not exist yet.
                    olFolder = FetchFolder(olNamespace, "\hold")
                    myRule.OptionsMoveToFolderName = "hold"
                    ' If FetchFolder returned Nothing, reading EntryID raises and control goes to
                    ' the handler before this rule is saved.
                    myRule.OptionsMoveToFolderEntryId = olFolder.EntryID
                    myRule.OptionsMoveToFolderStoreId = olFolder.StoreID
                    myRule.OptionsMoveToFolderPath = olFolder.FullFolderPath
                    olFolder = Nothing
                    olNamespace = Nothing
                    If newRule Then
                        myRules.Add(myRule)
                    End If

                    ' Saving before the next block reloads keeps each block's Count() and
                    ' FindByTag in step with what earlier blocks wrote.
                    myRules.Save("")
                    myRules = Nothing
                End If

                'Print Attachmewnts (toolbar button)
                myRules = New CRules()
                haveRules = myRules.Load("")
                If haveRules Then
                    ' The tag is the only link to the Print Attachments toolbar button:
                    ' YSButtonAction looks the rule up by this same text. This rule prints
                    ' attachments and not the email.
                    myRule = myRules.FindByTag("Print Attachments (toolbar button)")
                    If myRule Is Nothing Then
                        myRule = New CRule()
                        newRule = True
                    Else
                        newRule = False
                    End If

                    myRule.RuleId = myRules.Count() + 1
                    myRule.Tag = "Print Attachments (toolbar button)"
                    myRule.Enabled = True
                    myRule.SettingsPrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(0)
                    myRule.OptionsAlwaysUseTheDefaultPrinterWanted = True

                    myRule.WhatToPrintEmailWanted = False
                    myRule.WhatToPrintAttachmentsWanted = True
                    myRule.WhatToPrintAttachmentsFilter = "*.*"
                    If newRule Then
                        myRules.Add(myRule)
                    End If

                    myRules.Save("")
                    myRules = Nothing
                End If

                'Print Both (toolbar button)
                myRules = New CRules()
                haveRules = myRules.Load("")
                If haveRules Then
                    ' Looked up by the Print Both button; the email and its attachments are both
                    ' printed.
                    myRule = myRules.FindByTag("Print Both (toolbar button)")
                    If myRule Is Nothing Then
                        myRule = New CRule()
                        newRule = True
                    Else
                        newRule = False
                    End If

                    myRule.RuleId = myRules.Count() + 1
                    myRule.Tag = "Print Both (toolbar button)"
                    myRule.Enabled = True
                    myRule.SettingsPrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(0)
                    myRule.OptionsAlwaysUseTheDefaultPrinterWanted = True

                    myRule.WhatToPrintEmailWanted = True
                    myRule.WhatToPrintAttachmentsWanted = True
                    myRule.WhatToPrintAttachmentsFilter = "*.*"
                    If newRule Then
                        myRules.Add(myRule)
                    End If

                    myRules.Save("")
                    myRules = Nothing
                End If

                'Print Emails (toolbar button)
                myRules = New CRules()
                haveRules = myRules.Load("")
                If haveRules Then
                    ' Looked up by the Print Emails button; the email is printed and its
                    ' attachments are not.
                    myRule = myRules.FindByTag("Print Emails (toolbar button)")
                    If myRule Is Nothing Then
                        myRule = New CRule()
                        newRule = True
                    Else
                        newRule = False
                    End If

                    myRule.RuleId = myRules.Count() + 1
                    myRule.Tag = "Print Emails (toolbar button)"
                    myRule.Enabled = True
                    myRule.SettingsPrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(0)
                    myRule.OptionsAlwaysUseTheDefaultPrinterWanted = True

                    myRule.WhatToPrintEmailWanted = True
                    myRule.WhatToPrintAttachmentsWanted = False
                    myRule.WhatToPrintAttachmentsFilter = "*.*"
                    If newRule Then
                        myRules.Add(myRule)
                    End If

                    myRules.Save("")
                    myRules = Nothing
                End If

                'Retry Printing (toolbar button)
                myRules = New CRules()
                haveRules = myRules.Load("")
                If haveRules Then
                    ' Looked up by the Retry Printing button, which prints only items carrying
                    ' this rule's failure category.
                    myRule = myRules.FindByTag("Retry Printing (toolbar button)")
                    If myRule Is Nothing Then
                        myRule = New CRule()
                        newRule = True
                    Else
                        newRule = False
                    End If

                    myRule.RuleId = myRules.Count() + 1
                    myRule.Tag = "Retry Printing (toolbar button)"
                    myRule.Enabled = True
                    myRule.SettingsPrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(0)
                    myRule.OptionsAlwaysUseTheDefaultPrinterWanted = True

                    myRule.WhatToPrintEmailWanted = False
                    myRule.WhatToPrintAttachmentsWanted = True
                    myRule.WhatToPrintAttachmentsFilter = "*.*"
                    If newRule Then
                        myRules.Add(myRule)
                    End If

                    myRules.Save("")
                    myRules = Nothing
                End If

                'Print Unread Items (toolbar button)
                myRules = New CRules()
                haveRules = myRules.Load("")
                If haveRules Then
                    ' Looked up by the Print All button, which runs it over every unread item in
                    ' the current folder.
                    myRule = myRules.FindByTag("Print Unread Items (toolbar button)")
                    If myRule Is Nothing Then
                        myRule = New CRule()
                        newRule = True
                    Else
                        newRule = False
                    End If

                    myRule.RuleId = myRules.Count() + 1
                    myRule.Tag = "Print Unread Items (toolbar button)"
                    myRule.Enabled = True
                    myRule.SettingsPrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(0)
                    myRule.OptionsAlwaysUseTheDefaultPrinterWanted = True

                    myRule.WhatToPrintEmailWanted = False
                    myRule.WhatToPrintAttachmentsWanted = True
                    myRule.WhatToPrintAttachmentsFilter = "*.*"
                    If newRule Then
                        myRules.Add(myRule)
                    End If

                    myRules.Save("")
                    myRules = Nothing
                End If

            ElseIf User = "Dordator Industries" Then
                'Dordator Inbox
                'Dordator Sent Box
                'Dordator All Unread Items

            End If

            olApp = Nothing
        End If
        Exit Sub

Error_Renamed:
        ' Shows the location value and the error text, then clears the error so the routine
        ' returns normally to YSExplorerOpen.
        YSUtil_MsgBox("Error occurred at line " & cntr & ".  Reason:" & Err.Description, Nothing, "AutoPrintPro.EnsureDefaultSettings")
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Resolves a path relative to the default inbox to an Outlook folder, creating each missing
    ''' level, and returns Nothing when a level can be neither found nor created.
    ''' </summary>
    Private Function FetchFolder(olNamespace As Outlook.NameSpace, folderName As String) As Outlook.Folder
        '00123450 - allow overlay of folders to work
        'see the CPowerExport FetchRDOFolder in the EXPORT project as well

        'IMPORTANTE:
        'ONLY have this open reference once, or the marshaling gets all
        'messed up.

        On Error GoTo errHandler

        Dim dir As String
        Dim outlookFolder As Outlook.MAPIFolder = Nothing
        Dim place As Outlook.MAPIFolder = Nothing
        Dim myFolderName As String
        Dim inc As Integer
        Dim folders As Outlook.Folders
        Dim path() As String
        Dim myDefault As Outlook.MAPIFolder = Nothing

        FetchFolder = Nothing
        place = Nothing

        ' The inbox is the anchor for every path, so folderName must start with a backslash to
        ' form a valid child path.
        myDefault = olNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        'relative path - anchor in inbox

        folderName = myDefault.FullFolderPath & folderName

        ' With an inbox path of \\Store\Inbox and folderName \hold, the text becomes
        ' \\Store\Inbox\hold, which splits into "", "", "Store", "Inbox", "hold"; index 2 is the
        ' store and later indexes walk down from it.
        path = Split(folderName, "\", , CompareMethod.Binary)

        ' The walk starts at the namespace's top-level folders, one per open store, so index 2 is
        ' matched against store names.
        folders = olNamespace.Folders

        ' From here on errors are resumed, so the handler at the end only sees failures from the
        ' inbox lookup above, and a missing folder shows up as place being Nothing.
        On Error Resume Next

        For inc = 2 To path.Length - 1

            place = Nothing

            myFolderName = path(inc)

            ' A folder name holding the escaped form %2F is looked up with a real slash instead.
            myFolderName = myFolderName.Replace("%2F", "/") 'fix the exception code %2F

            ' Item raises for a missing name; the error is resumed and place stays Nothing, which
            ' triggers the Add below.
            place = folders.Item(myFolderName)

            If place Is Nothing Then
                place = folders.Add(myFolderName)
                ' If neither lookup nor creation works at the store level, the name is tried as a
                ' subfolder of the inbox instead.
                If place Is Nothing And inc = 2 Then
                    If myDefault Is Nothing Then
                        myDefault = olNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
                    End If
                    place = myDefault.Folders.Item(myFolderName)
                    If place Is Nothing Then
                        place = myDefault.Folders.Add(myFolderName)
                    End If
                End If
            End If

            folders = Nothing
            ' Descends one level. If place is still Nothing this raises, folders stays Nothing and
            ' every later level fails as well, so the function returns Nothing.
            folders = place.Folders

        Next

        folders = Nothing

        FetchFolder = place   'Now we have a real outlookFolder - not a drive or fake folder
        'even a new one we just created

        Exit Function

errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrintPro.CPowerRule.FetchAddressList")
    End Function


#End Region

End Class
