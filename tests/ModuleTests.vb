Imports System.IO
Imports AutoPrintPro.AutoPrintProShared
Imports ElnetoShared
Imports Microsoft.Win32
Imports Xunit

''' <summary>The module's life as the engine drives it: startup, explorer open, identity, messages, shutdown.</summary>
Public Class ModuleTests
    ''' <summary>
    ''' This Office 16.0 key holds the "Print Attachments" value that the next two tests set, check
    ''' and remove.
    ''' </summary>
    Private Const PrintingKey As String = "Software\Microsoft\Office\16.0\Outlook\Printing"

    <Fact>
    Public Sub StartupSavesTheAddInIdAndReadsTheUsersWordOptions()
        Using wordOptions = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Word\Options")
            wordOptions.SetValue("CheckSpellingAsYouType", 1, RegistryValueKind.DWord)
            wordOptions.SetValue("CheckGrammarAsYouType", 0, RegistryValueKind.DWord)
        End Using
        ' Resetting the shared Word settings makes sure the checked values come from this startup.
        GlobalShared.m_WordSetting = Nothing
        Try
            Using host As New Harness()
                host.Start()
                Assert.Equal("71", host.Setting("AddInId"))
                Dim deadline As Date = Now.AddSeconds(10)
                ' The loop polls for up to 10 seconds because the spelling flag may turn True only
                ' after Start has returned.
                While GlobalShared.m_WordSetting.wordAppOptionsCheckSpellingAsYouType = False AndAlso Now < deadline
                    Threading.Thread.Sleep(100)
                End While
                Assert.True(GlobalShared.m_WordSetting.wordAppOptionsCheckSpellingAsYouType)
                Assert.False(GlobalShared.m_WordSetting.wordAppOptionsCheckGrammarAsYouType)
            End Using
        Finally
            ' The Word key is removed even when an assertion fails; passing False avoids an error
            ' if it is already gone.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\16.0\Word\Options", False)
        End Try
    End Sub

    <Fact>
    Public Sub ExplorerOpenAddsButtonsSubscribesOncePerOpenableFolderAndTurnsOffPrintAttachments()
        Using printing = Registry.CurrentUser.CreateSubKey(PrintingKey)
            printing.SetValue("Print Attachments", 1)
        End Using
        Using host As New Harness()
            Dim sub1 = host.Inbox.Folders.Add("Orders")
            Dim first = host.NewRule("First")
            Dim second = host.NewRule("Second")
            second.MonitoredFolderList.Add(New COutlookFolder With {.EntryId = sub1.EntryID, .StoreId = sub1.StoreID, .FullPathName = sub1.FolderPath})
            ' Folder "Gone" has an entry id that matches no folder in the store, so it must get no
            ' subscription.
            second.MonitoredFolderList.Add(New COutlookFolder With {.EntryId = "00000000DEAD", .StoreId = sub1.StoreID, .FullPathName = host.Inbox.FolderPath & "\Gone"})
            host.SaveRules(first, second)
            Dim leftover As String = YSUtil_GetUserTempFolder(False) & "leftover.tmp"
            File.WriteAllText(leftover, "old")

            host.Start()

            Assert.Equal({1, 2, 3, 4, 5}, host.Engine.Buttons.Select(Function(b) b.Id))
            ' The Inbox is in both rules but is subscribed only once, followed by Orders; nothing
            ' is subscribed for "Gone".
            Assert.Equal({host.Inbox.EntryID, sub1.EntryID}, host.Engine.Subscriptions.Select(Function(s) s.FolderEntryId))
            ' Startup empties the temp folder but keeps the folder itself.
            Assert.False(File.Exists(leftover))
            Assert.True(Directory.Exists(YSUtil_GetTempFolderPath()))
            Assert.Equal(0, Registry.CurrentUser.OpenSubKey(PrintingKey).GetValue("Print Attachments"))
        End Using
        ' The key is deleted only after Dispose, so the module's shutdown has already written its
        ' value back.
        Registry.CurrentUser.DeleteSubKeyTree(PrintingKey, False)
    End Sub

    <Fact>
    Public Sub ShutdownHandsBackTheSavedPrintAttachmentsValue()
        Using printing = Registry.CurrentUser.CreateSubKey(PrintingKey)
            printing.SetValue("Print Attachments", 1)
        End Using
        Using host As New Harness()
            host.Start()

            ' The test calls shutdown itself and then clears TheModule, so Harness.Dispose does
            ' not shut the module down a second time.
            host.TheModule.YSShutdown()
            host.TheModule = Nothing

            Assert.Equal(1, Registry.CurrentUser.OpenSubKey(PrintingKey).GetValue("Print Attachments"))
            Assert.Contains("Shutdown: AutoPrintPro is stopping", host.Engine.LogLines)
        End Using
        Registry.CurrentUser.DeleteSubKeyTree(PrintingKey, False)
    End Sub

    <Fact>
    Public Sub IdentityNamesTheModule()
        Using host As New Harness()
            host.Start()
            Assert.Equal("71", host.TheModule.Key)
            Assert.Equal("AutoPrintPro", host.TheModule.RegistryName)
            Assert.Equal("Auto Print Pro", host.TheModule.FriendlyName)
            Assert.Equal("", host.TheModule.User)
            Assert.Equal(GetType(CAutoPrintPro).Assembly.GetName().Version.ToString(), host.TheModule.Version)
        End Using
    End Sub

    ''' <summary>
    ''' The rules file at FileSettingsLocation is fresh and still empty, so List starts out as "".
    ''' The second answer reflects rules saved after Start, joined by ";" in the order they were
    ''' saved.
    ''' </summary>
    <Fact>
    Public Sub ListAnswersTheRuleTagsJoinedBySemicolons()
        Using host As New Harness()
            host.Start()
            Assert.Equal("", host.TheModule.YSSendMessage("List"))
            host.SaveRules(host.NewRule("Invoices"), host.NewRule("Orders"))
            Assert.Equal("Invoices;Orders", host.TheModule.YSSendMessage("List"))
        End Using
    End Sub
End Class
