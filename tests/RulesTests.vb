Imports System.IO
Imports AutoPrintPro.AutoPrintProShared
Imports Xunit

''' <summary>The rules file: what CRules.Save writes, CRules.Load reads back, and the folder repair on load.</summary>
Public Class RulesTests
    <Fact>
    Public Sub SavedRulesLoadBackWithTheirConditionsActionsFoldersAndOptions()
        Using host As New Harness()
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
            Assert.Equal("Subject contains '*order*' AND To field contains 'orders@example.com'", back.ConditionsAsText())
            Assert.Equal("Print the email and the attachments (*.pdf) and move the email to folder Done", back.ActionsAsText())
            Assert.Equal("Inbox", back.MonitoredFolderListAsText())
            Assert.Equal(host.Inbox.EntryID, back.MonitoredFolderList.Item(0).EntryId)
            Assert.Equal(rule.AsXML().Replace("<RuleId>0</RuleId>", "<RuleId>1</RuleId>"), back.AsXML())
        End Using
    End Sub

    <Fact>
    Public Sub LoadRepairsFolderIdsByPathAndSavesThem()
        Using host As New Harness()
            host.Start()
            Dim rule = host.NewRule("Stale")
            rule.MonitoredFolderList.Item(0).EntryId = "00000000STALE"
            host.SaveRules(rule)
            GlobalShared.m_CheckFolderList = True

            Dim loaded = host.LoadRules()

            Assert.Equal(host.Inbox.EntryID, loaded.Item(0).MonitoredFolderList.Item(0).EntryId)
            Assert.Contains("entryId=""" & host.Inbox.EntryID & """", File.ReadAllText(host.Setting("FileSettingsLocation")))
        End Using
    End Sub

    <Fact>
    Public Sub RulesAreFoundRemovedAndCopiedByTheirIds()
        Using host As New Harness()
            Dim rules As New CRules()
            Dim first = host.NewRule("First")
            first.RuleId = 7
            first.OptionsPDFPageFrom = 4
            first.DateLastUsed = New Date(2020, 1, 2)
            Dim second = host.NewRule("Second")
            second.RuleId = 7
            rules.Add(first)
            rules.Add(second)

            Assert.Same(first, rules.Find(7))
            Assert.Same(second, rules.FindByTag("Second"))
            rules.RemoveByRuleId(7)
            Assert.Equal(1, rules.Count())
            Assert.Same(first, rules.Item(0))

            Dim copy As New CRule With {.RuleId = 9}
            Assert.True(first.CopyRuleTo(copy))
            Assert.Equal(9, copy.RuleId)
            Assert.Equal(Date.MinValue, copy.DateLastUsed)
            Assert.Equal(4, copy.OptionsPDFPageFrom)
            Assert.Equal(first.MonitoredFolderList.Item(0).EntryId, copy.MonitoredFolderList.Item(0).EntryId)
            Assert.NotSame(first.MonitoredFolderList.Item(0), copy.MonitoredFolderList.Item(0))
        End Using
    End Sub
End Class
