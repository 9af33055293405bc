Imports System.IO
Imports AutoPrintPro.AutoPrintProShared
Imports Xunit

''' <summary>The rules file: what CRules.Save writes, CRules.Load reads back, and the folder repair on load.</summary>
Public Class RulesTests
    ''' <summary>
    ''' A rule with conditions, actions, a move folder and options is saved as the second of two and
    ''' loaded back. Its XML matches the original except that RuleId goes from 0 to 1.
    ''' </summary>
    <Fact>
    Public Sub SavedRulesLoadBackWithTheirConditionsActionsFoldersAndOptions()
        Using host As New Harness()
            ' The name holds "&", "<" and ">". Save must escape them and Load must restore them
            ' unchanged.
            Dim rule = host.NewRule("Orders & <Invoices>")
            rule.ConditionTypeAllWanted = False
            rule.ConditionTypeSubjectWanted = True
            rule.ConditionSubjectValue = "*order*"
            rule.ConditionTypeToWanted = True
            rule.ConditionToValue = "orders@example.com"
            rule.WhatToPrintEmailWanted = True
            rule.WhatToPrintAttachmentsWanted = True
            rule.WhatToPrintAttachmentsFilter = "*.pdf"
            rule.SettingsSetCategoryWhenSuccessfullyPrinted = "Printed"
            rule.OptionsMoveToFolderWanted = True
            rule.OptionsMoveToFolderName = "Done"
            rule.OptionsEmailPageFrom = 2
            rule.OptionsEmailPageTo = 3
            rule.OptionsExcelWorksheetsToPrint = -1
            rule.OptionsPDFPrintStyle = "Basic"
            rule.OptionsHTMLPrintMethod = "Word"
            host.SaveRules(host.NewRule("First"), rule)

            Dim loaded = host.LoadRules()

            Assert.Equal(2, loaded.Count())
            Dim back = loaded.FindByTag("Orders & <Invoices>")
            Assert.Equal(1, back.RuleId)
            ' The conditions text joins the subject and To conditions with AND in that order, with
            ' each value in single quotes.
            Assert.Equal("Subject contains '*order*' AND To field contains 'orders@example.com'", back.ConditionsAsText())
            ' The actions text lists the email, then the attachments with their filter in
            ' brackets, then the move target by folder name.
            Assert.Equal("Print the email and the attachments (*.pdf) and move the email to folder Done", back.ActionsAsText())
            Assert.Equal("Inbox", back.MonitoredFolderListAsText())
            ' The monitored folder comes back as the Inbox by name and by EntryID.
            Assert.Equal(host.Inbox.EntryID, back.MonitoredFolderList.Item(0).EntryId)
            Assert.Equal(rule.AsXML().Replace("<RuleId>0</RuleId>", "<RuleId>1</RuleId>"), back.AsXML())
        End Using
    End Sub

    ''' <summary>
    ''' When m_CheckFolderList is set, Load replaces a folder EntryID that no longer fits with the
    ''' Inbox's real one and writes the repaired ID into the file it read.
    ''' </summary>
    <Fact>
    Public Sub LoadRepairsFolderIdsByPathAndSavesThem()
        Using host As New Harness()
            ' Start runs first so that Outlook folders can be looked up while loading.
            host.Start()
            Dim rule = host.NewRule("Stale")
            ' The stored EntryID is replaced with a value that matches no folder.
            rule.MonitoredFolderList.Item(0).EntryId = "00000000STALE"
            host.SaveRules(rule)
            GlobalShared.m_CheckFolderList = True

            Dim loaded = host.LoadRules()

            Assert.Equal(host.Inbox.EntryID, loaded.Item(0).MonitoredFolderList.Item(0).EntryId)
            Assert.Contains("entryId=""" & host.Inbox.EntryID & """", File.ReadAllText(host.Setting("FileSettingsLocation")))

            ' A backup is repaired in place, once, and the rules file is left alone.
            Dim backup As String = host.Work & "backup.xml"
            ' The backup copy gets the bad ID put back. The rules file is then overwritten with
            ' "kept", so any write to it during the backup load would show.
            File.WriteAllText(backup, File.ReadAllText(host.Setting("FileSettingsLocation")).Replace(host.Inbox.EntryID, "00000000STALE"))
            File.WriteAllText(host.Setting("FileSettingsLocation"), "kept")
            ' The flag is set again before this load, as it was before the first one.
            GlobalShared.m_CheckFolderList = True
            Dim fromBackup As New CRules()
            Assert.True(fromBackup.Load(backup))
            Assert.Contains("entryId=""" & host.Inbox.EntryID & """", File.ReadAllText(backup))
            ' A backup with no rules is loaded without being rewritten: its text stays exactly as
            ' written.
            File.WriteAllText(backup, "<AutoPrintRules/>")
            Assert.True(fromBackup.Load(backup))
            Assert.Equal("<AutoPrintRules/>", File.ReadAllText(backup))
            Assert.Equal("kept", File.ReadAllText(host.Setting("FileSettingsLocation")))
        End Using
    End Sub

    ''' <summary>
    ''' A failed load logs the file's content with the PDF password masked as eight asterisks. A
    ''' failed save leaves the earlier rules file unchanged.
    ''' </summary>
    <Fact>
    Public Sub FailuresLeaveTheRulesFileAsItWasAndLogNoPasswords()
        Using host As New Harness()
            Dim rulesFile As String = host.Setting("FileSettingsLocation")
            ' "two" is not a number for OptionsPDFPageFrom, so loading this file fails.
            File.WriteAllText(rulesFile, "<AutoPrintRules><Rule><OptionsPDFPassword>s3cret-word</OptionsPDFPassword><OptionsPDFPageFrom>two</OptionsPDFPageFrom></Rule></AutoPrintRules>")
            Dim log As String = ElnetoShared.YSUtil_GetAppDataFolder(False) & "Log.txt"
            ' The log's length before the load, or 0 when there is no log yet, lets the test
            ' examine only the text this load added.
            Dim logBefore As Long = If(File.Exists(log), New FileInfo(log).Length, 0)

            ' Load with an empty path reads the file at FileSettingsLocation, as the logged
            ' content shows.
            Assert.False(New CRules().Load(""))
            Dim logged As String = File.ReadAllText(log).Substring(CInt(logBefore))
            Assert.Contains("<OptionsPDFPassword>********</OptionsPDFPassword><OptionsPDFPageFrom>two", logged)
            Assert.DoesNotContain("s3cret-word", logged)

            Dim broken = host.NewRule("No folders")
            ' A rule with no folder list makes Save return False. The file must still hold its
            ' earlier content, password included.
            broken.MonitoredFolderList = Nothing
            Dim rules As New CRules()
            rules.Add(host.NewRule("Good"))
            rules.Add(broken)
            Assert.False(rules.Save(""))
            Assert.Contains("s3cret-word", File.ReadAllText(rulesFile))
        End Using
    End Sub

    ''' <summary>
    ''' With two rules sharing ID 7, Find returns the first. RemoveByRuleId removes one of them and
    ''' leaves the first in place.
    ''' </summary>
    <Fact>
    Public Sub RulesAreFoundRemovedAndCopiedByTheirIds()
        Using host As New Harness()
            Dim rules As New CRules()
            Dim first = host.NewRule("First")
            first.RuleId = 7
            first.OptionsPDFPageFrom = 4
            first.DateLastUsed = New Date(2020, 1, 2)
            first.OptionsAlwaysUseTheDefaultPrinterWanted = True
            Dim second = host.NewRule("Second")
            second.RuleId = 7
            rules.Add(first)
            rules.Add(second)

            Assert.Same(first, rules.Find(7))
            Assert.Same(second, rules.FindByTag("Second"))
            rules.RemoveByRuleId(7)
            Assert.Equal(1, rules.Count())
            Assert.Same(first, rules.Item(0))

            ' CopyRuleTo keeps the target's RuleId, leaves DateLastUsed at Date.MinValue, and
            ' copies the options. The folder list is copied as new objects holding the same
            ' EntryIDs.
            Dim copy As New CRule With {.RuleId = 9}
            Assert.True(first.CopyRuleTo(copy))
            Assert.Equal(9, copy.RuleId)
            Assert.Equal(Date.MinValue, copy.DateLastUsed)
            Assert.Equal(4, copy.OptionsPDFPageFrom)
            Assert.True(copy.OptionsAlwaysUseTheDefaultPrinterWanted)
            Assert.Equal(first.MonitoredFolderList.Item(0).EntryId, copy.MonitoredFolderList.Item(0).EntryId)
            Assert.NotSame(first.MonitoredFolderList.Item(0), copy.MonitoredFolderList.Item(0))
        End Using
    End Sub
End Class
