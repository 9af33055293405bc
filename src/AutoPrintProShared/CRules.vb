' Keeps the list of print rules in memory and moves it to and from an XML file. The file path
' comes from an explicit backup path or a stored setting. Load reads the file and hands its text
' to ReadSettingsFromXML, which builds one CRule per child of the AutoPrintRules element and
' gathers every monitored folder into a de-duplicated list. While m_CheckFolderList is set, it
' also asks CheckAndFixFolder to refresh stale folder ids. A repair raises m_SaveRules, which
' makes Load write the corrected rules back through Save, whose text comes from ToXML. Loading,
' saving and searching report errors in message boxes and return False or Nothing instead of
' throwing.
Option Strict Off
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Xml
Imports Redemption
Imports ElnetoShared
Imports System.IO

Namespace AutoPrintProShared
Public Class CRules

    ''' <summary>
    ''' Declared as Object, but only Add and ReadSettingsFromXML fill it, both with CRule values, so
    ''' every reader casts each entry back to CRule.
    ''' </summary>
    Private m_rules As Collection(Of Object)
    ''' <summary>
    ''' Rebuilt from scratch on every ReadSettingsFromXML call and Nothing until the first parse.
    ''' </summary>
    Private m_uniqueFoldersList As COutlookFolders
    ''' <summary>
    ''' Raised by ReadSettingsFromXML when CheckAndFixFolder repairs a folder, then read and cleared
    ''' by Load after it writes the repaired rules back.
    ''' </summary>
    Private m_SaveRules As Boolean = False

    Public Sub New()
        m_rules = New Collection(Of Object)
    End Sub


    ''' <summary>
    ''' Return the number of rules
    ''' </summary>
    ''' <returns>Number of Rule objects</returns>
    ''' <remarks></remarks>
    Public Function Count() As Integer
        Return m_rules.Count
    End Function

    ''' <summary>
    ''' Add a Rule object
    ''' </summary>
    ''' <param name="rule">A Rule object</param>
    ''' <remarks></remarks>
    Public Sub Add(rule As CRule)
        m_rules.Add(rule)
    End Sub

    ''' <summary>
    ''' Retrieve the Rule at the specified location
    ''' </summary>
    ''' <param name="index">The index of the Rule to be returned</param>
    ''' <returns>A Rule object</returns>
    ''' <remarks></remarks>
    Public Function Item(index As Integer) As CRule
        ' The index is a zero-based position in add or load order, not a RuleId; an index outside
        ' 0 to Count - 1 throws, as there is no handler here.
        Return CType(m_rules.Item(index), CRule)
    End Function

    '''<summary>
    ''' Remove the Rule with the given RuleId.  Possible more than one Rule with the same Tag
    ''' <param name="ruleId">Rule Id/index of the Rule to look for.</param>
    ''' </summary>
    Public Sub RemoveByRuleId(ruleId As Integer)

        Dim index As Integer
        Dim rule As CRule

        ' Scans from the end and stops at the first hit, so when several rules share the RuleId
        ' only the one nearest the end is removed. No match leaves the list unchanged.
        For index = m_rules.Count - 1 To 0 Step -1
            rule = CType(m_rules(index), CRule)
            If rule.RuleId = ruleId Then
                m_rules.RemoveAt(index)

                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Find the Rule with the given RuleId.  Possible more than one Rule with the same Tag
    ''' </summary>
    ''' <param name="lookForRuleId">Rule Id/index of the Rule to look for.</param>
    ''' <returns>A Rule object, if it was found.  It returns Nothing if it wasn't found.</returns>
    Public Function Find(ByVal lookForRuleId As Integer) As CRule

        On Error GoTo Catch_Exception

        Dim index As Integer
        Dim rule As CRule

        Find = Nothing

        ' Linear scan that returns the first rule in list order whose RuleId matches. After a load
        ' the RuleIds equal list positions, because ReadSettingsFromXML assigns them from the
        ' element index.
        For index = 0 To m_rules.Count - 1
            rule = CType(m_rules(index), CRule)
            If rule.RuleId = lookForRuleId Then
                Find = rule
                Exit Function
            Else
                rule = Nothing
            End If
        Next index

        Exit Function
' Any failure is shown to the user and yields Nothing, which callers cannot tell apart from no
' match.
Catch_Exception:

        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrintPro.CRules.Find")
        Find = Nothing

    End Function

    ''' <summary>
    ''' Find the Rule with the given Tag.  Possible more than one Rule with the same Tag
    ''' </summary>
    ''' <param name="lookForTag">Tag of the rule to look for.</param>
    ''' <returns>A Rule object, if it was found.  It returns Nothing if it wasn't found.</returns>
    Public Function FindByTag(ByVal lookForTag As String) As CRule

        On Error GoTo Catch_Exception

        Dim index As Integer
        Dim rule As CRule

        FindByTag = Nothing

        ' The first rule in list order whose Tag equals lookForTag wins; later rules with the same
        ' Tag are never returned.
        For index = 0 To m_rules.Count - 1
            rule = CType(m_rules(index), CRule)
            If rule.Tag = lookForTag Then
                FindByTag = rule
                Exit Function
            Else
                rule = Nothing
            End If
        Next index

        Exit Function
Catch_Exception:

        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrintPro.CRules.FindByTag")
        FindByTag = Nothing

    End Function

    ''' <summary>
    ''' Returns the list built by the last ReadSettingsFromXML call, or Nothing before any parse; it
    ''' holds folders from every rule, enabled or not.
    ''' </summary>
    Public Function UniqueMonitoredFolders() As COutlookFolders

        Return m_uniqueFoldersList
    End Function

    ''' <summary>
    ''' Get the location of the AutoPrintPro Rules xml file.
    ''' </summary>
    ''' <returns>Full path name of the rules file.</returns>
    Public Shared Function FetchRulesLocation() As String

        Dim defaultRulesLocation As String
        Dim rulesLocation As String
        Dim dummy As Boolean = False

        ' The default is AutoPrintProRules.xml in the application data folder; the folder text is
        ' joined directly to the file name, with no separator added.
        defaultRulesLocation = YSUtil_GetAppDataFolder(dummy) & "AutoPrintProRules.xml"

        ' GetSetting returns the stored FileSettingsLocation value from the AutoPrintPro section
        ' under the app title, or the default when none has been stored.
        rulesLocation = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "FileSettingsLocation", defaultRulesLocation)

        Return rulesLocation

    End Function
    ''' <summary>
    ''' Load AutoPrintPro Rules from xml file.
    ''' </summary>
    ''' <returns>True if successfully loaded, otherwise false.</returns>
    Public Function Load(Optional backupFullPathName As String = "") As Boolean

        On Error GoTo Catch_Exception

        Dim xmlString As String
        Dim loaded As Boolean = False
        Dim textReader As StreamReader
        Dim fileName As String

        ' A non-empty backup path overrides the configured location. The same argument is later
        ' passed to Save, so a repair is written back to the file just read.
        If backupFullPathName <> "" Then
            fileName = backupFullPathName
        Else
            fileName = FetchRulesLocation()
        End If

        ' An empty resolved path skips everything, and the function returns False.
        If fileName <> "" Then

            If File.Exists(fileName) Then

                textReader = New StreamReader(fileName)

                xmlString = textReader.ReadToEnd()

                ' Parsed rules are added to whatever m_rules already holds; the collection is not
                ' emptied first, so each successful call appends.
                loaded = ReadSettingsFromXML(xmlString)

                textReader.Close()
                textReader.Dispose()
                textReader = Nothing

                ' Set during parsing only when a folder's ids were repaired; saving at once
                ' persists the corrected ids, so the next load finds them matching.
                If m_SaveRules = True Then

                    Save(backupFullPathName)
                    m_SaveRules = False

                End If

            Else

                ' A missing file is not an error, because there are simply no rules yet; the call
                ' reports success and leaves the collection unchanged.
                loaded = True

            End If

        End If

        Return loaded

' Errors show a message and return False, the function's default value, because loaded is never
' returned on this path.
Catch_Exception:

        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrintPro.CRules.Load")

    End Function
    ''' <summary>
    ''' Save AutoPrintPro Rules to xml file.
    ''' </summary>
    ''' <returns>True if successfully saved, otherwise false.</returns>
    Public Function Save(Optional backupFullPathName As String = "") As Boolean

        On Error GoTo Catch_Exception

        Dim message As String
        Dim saveOK As Boolean = False
        Dim xmlString As String = ToXML()
        ' ToXML returns an empty string when any rule fails to serialize, so the existing file is
        ' left untouched and False comes back.
        If xmlString = "" Then Return False
        Dim textWriter As StreamWriter
        Dim fileName As String
        Dim defaultRulesLocation As String
        Dim dummy As Boolean

        ' Path resolution mirrors FetchRulesLocation: a backup path wins, otherwise the stored
        ' setting is used, or else the application-data default.
        If backupFullPathName <> "" Then
            fileName = backupFullPathName
        Else

            dummy = False
            defaultRulesLocation = YSUtil_GetAppDataFolder(dummy) & "AutoPrintProRules.xml"

            fileName = GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "FileSettingsLocation", defaultRulesLocation)
        End If
        ' Append is False, so the file's previous content is replaced by the new XML.
        textWriter = My.Computer.FileSystem.OpenTextFileWriter(fileName, False)
        textWriter.Write(xmlString)
        textWriter.Flush()
        textWriter.Close()

        Save = True

        Exit Function
Catch_Exception:

        ' The description is captured before Err.Clear, so both the logged message and the user's
        ' message box can still show it.
        message = Err.Description
        Call YSUtil_MsgBox("Warning: Could not write to file '" & fileName & "'.  Reason: " & message, , "AutoPrintPro.CRules.Save")
        ' Clear the Err object.
        Err.Clear()
        MsgBox("Could not write to file '" & fileName & "'.  Reason: " & message, , "Auto Print Pro")
        Save = False

    End Function


    ''' <summary>
    ''' Returns the Rule converted to XML
    ''' </summary>
    ''' <returns>An XML string containing all the data for the Rule</returns>
    Private Function ToXML() As String

        On Error GoTo Catch_Exception

        Dim i As Integer
        ToXML = ""

        ' The document is the declaration plus an AutoPrintRules root whose children are the rules
        ' in list order.
        Dim startXML As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbNewLine & "<AutoPrintRules>" & vbNewLine
        Dim theGuts As String
        Dim endXML As String

        theGuts = ""
        Dim rule As CRule
        For i = 0 To m_rules.Count - 1
            rule = CType(m_rules(i), CRule)
            ' Each rule writes its own element. The reader treats every child of the root as one
            ' rule. A rule that could not be written makes the whole result empty, so Save keeps the file.
            Dim ruleXML As String = rule.AsXML()
            If ruleXML = "" Then Return ""
            theGuts &= ruleXML
            rule = Nothing
        Next
        endXML = "</AutoPrintRules>"

        ' With no rules the result is just the declaration and an empty root, which still loads as
        ' zero rules.
        Return startXML & theGuts & endXML

' On an error ToXML keeps the empty string assigned at the start, which Save treats as nothing to
' write.
Catch_Exception:

        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrintProCRule.ToXML")

    End Function

    ''' <summary>
    ''' Reads settings from XML loaded into name string.
    ''' </summary>
    ''' <param name="theXMLString">XML string.</param>
    ''' <returns>True is settings successfully loaded, otherwise false.</returns>
    Private Function ReadSettingsFromXML(theXMLString As String) As Boolean

        On Error GoTo Catch_Exception

        Dim xmlDoc As XmlDocument
        Dim xmlRulesElements As XmlNodeList
        Dim xmlRulesElement As XmlNode
        Dim i As Integer
        Dim xmlChildNode As XmlNode
        Dim j As Integer
        Dim key As String
        Dim value As String
        Dim rule As CRule
        Dim dateText As String
        ' Progress marker shown in the error message: 2 before parsing, 10 once the XML has
        ' loaded, and 500 once any MonitoredFolders element is reached. It is never lowered again.
        Dim line As Integer = 2
        Dim xmlNodeList As XmlNodeList
        Dim folderNodeList As XmlNodeList
        Dim xmlNode As XmlNode
        Dim k As Integer
        Dim folder As COutlookFolder
        Dim folderWasFixed As Boolean

        ReadSettingsFromXML = False
        ' The unique folder list restarts on every parse, even though rules are appended to
        ' m_rules.
        m_uniqueFoldersList = New COutlookFolders()

        xmlDoc = New XmlDocument
        ' Malformed XML throws here and goes to the handler, which returns False with no rules
        ' added.
        xmlDoc.LoadXml(theXMLString)
        'Set the Rule information.
        line = 10
        xmlRulesElements = xmlDoc.GetElementsByTagName("AutoPrintRules")
        ' Only the first AutoPrintRules element is used; if none exists, Item(0) gives Nothing and
        ' the next line fails into the handler.
        xmlRulesElement = xmlRulesElements.Item(0)
        ' Each child of the root becomes one rule in document order, and i doubles as that rule's
        ' RuleId.
        For i = 0 To xmlRulesElement.ChildNodes.Count - 1
            rule = New CRule
            xmlChildNode = xmlRulesElement.ChildNodes.Item(i)
            xmlNodeList = xmlChildNode.ChildNodes

            ' Each child of a rule element is one property: its element name is the key and its
            ' inner text the value. Unknown keys are ignored, and a later element for the same key
            ' overrides an earlier one.
            For j = 0 To xmlNodeList.Count - 1

                key = xmlNodeList.Item(j).Name
                value = xmlChildNode.ChildNodes.Item(j).InnerText
                ' Values of any key ending in Password are masked before logging.
                If key.EndsWith("Password") Then
                    Call WriteToLog("ReadSettingsFromXML", key & ": ********")
                Else
                    Call WriteToLog("ReadSettingsFromXML", key & ": " & value)
                End If

                If key = "RuleId" Then
                    ' The stored RuleId text is ignored and the rule is numbered by its position,
                    ' so the third rule element gets 2.
                    rule.RuleId = i
                ElseIf key = "Enabled" Then
                    ' Plain value assignments rely on Option Strict Off to convert the text to
                    ' each property's type; text that cannot be converted throws into the handler.
                    rule.Enabled = value
                ElseIf key = "Tag" Then
                    rule.Tag = XMLDecode(value)
                ElseIf key = "DateCreated" Then
                    dateText = XMLDecode(value)
                    ' An empty date leaves the property at its CRule default instead of converting
                    ' an empty string.
                    If dateText <> "" Then rule.DateCreated = dateText
                ElseIf key = "DateModified" Then
                    dateText = XMLDecode(value)
                    If dateText <> "" Then rule.DateModified = dateText
                ElseIf key = "DateLastUsed" Then
                    dateText = XMLDecode(value)
                    If dateText <> "" Then rule.DateLastUsed = dateText
                ElseIf key = "ConditionTypeAllWanted" Then
                    rule.ConditionTypeAllWanted = value
                ElseIf key = "ConditionTypeToWanted" Then
                    rule.ConditionTypeToWanted = value
                ElseIf key = "ConditionTypeSubjectWanted" Then
                    rule.ConditionTypeSubjectWanted = value
                ElseIf key = "ConditionTypeSenderNameWanted" Then
                    rule.ConditionTypeSenderNameWanted = value
                ElseIf key = "ConditionTypeSenderAddressWanted" Then
                    rule.ConditionTypeSenderAddressWanted = value
                ElseIf key = "ConditionToValue" Then
                    rule.ConditionToValue = XMLDecode(value)
                ElseIf key = "ConditionSubjectValue" Then
                    rule.ConditionSubjectValue = XMLDecode(value)
                ElseIf key = "ConditionSenderNameValue" Then
                    rule.ConditionSenderNameValue = XMLDecode(value)
                ElseIf key = "ConditionSenderAddressValue" Then
                    rule.ConditionSenderAddressValue = XMLDecode(value)
                ElseIf key = "WhatToPrintEmailWanted" Then
                    rule.WhatToPrintEmailWanted = value
                ElseIf key = "WhatToPrintAttachmentsWanted" Then
                    rule.WhatToPrintAttachmentsWanted = value
                ElseIf key = "WhatToPrintAttachmentsFilter" Then
                    rule.WhatToPrintAttachmentsFilter = XMLDecode(value)
                ElseIf key = "MonitoredFolders" Then
                    ' Folders are read from this element's children, not from its text like the
                    ' other keys.
                    Dim elem As XmlNode = xmlChildNode.ChildNodes.Item(j)
                    folderNodeList = elem.ChildNodes
                    line = 500
                    Call WriteToLog("ReadSettingsFromXML", elem.Name & ": " & CStr(folderNodeList.Count) & " folders")

                    For k = 0 To folderNodeList.Count - 1
                        folder = New COutlookFolder
                        xmlNode = folderNodeList.Item(k)
                        ' Attributes are read by position, so the first must be the entry id and
                        ' the second the store id; their names are not checked. A folder element
                        ' with fewer than two attributes fails into the handler.
                        folder.EntryId = xmlNode.Attributes.Item(0).InnerText
                        folder.StoreId = xmlNode.Attributes.Item(1).InnerText
                        folder.FullPathName = XMLDecode(xmlNode.InnerText)
                        Call WriteToLog("ReadSettingsFromXML", "Folder " & CStr(k + 1) & ": " & folder.FullPathName)
                        ' Folder checks run only while m_CheckFolderList is set, and it is cleared
                        ' after a successful parse. The check's messages use rule.Tag, which is
                        ' filled in only if the Tag element came before MonitoredFolders.
                        If m_CheckFolderList Then
                            folderWasFixed = False
                            Call CheckAndFixFolder(folder, folderWasFixed, rule.Tag)
                            ' The return value of CheckAndFixFolder is ignored; FixedIt alone
                            ' decides whether Load must re-save.
                            If folderWasFixed Then m_SaveRules = True
                        End If
                        rule.MonitoredFolderList.Add(folder)
                        ' Keep a unique list of folders for all monitor folders in all active rules
                        If m_uniqueFoldersList.Find(folder) = False Then
                            m_uniqueFoldersList.Add(folder)
                        End If
                        xmlNode = Nothing
                        folder = Nothing
                    Next
                    folderNodeList = Nothing
                    elem = Nothing
                ElseIf key = "SettingsPrinterName" Then
                    rule.SettingsPrinterName = XMLDecode(value)
                ElseIf key = "SettingsSetCategoryWhenSuccessfullyPrinted" Then
                    rule.SettingsSetCategoryWhenSuccessfullyPrinted = XMLDecode(value)
                ElseIf key = "SettingsSetCategoryWhenFailureToPrint" Then
                    rule.SettingsSetCategoryWhenFailureToPrint = XMLDecode(value)

                ElseIf key = "OptionsMarkEmailAsReadWanted" Then
                    rule.OptionsMarkEmailAsReadWanted = value
                ElseIf key = "OptionsEmailPageTypes" Then
                    ' CInt throws on empty or non-numeric text, which aborts the whole parse
                    ' through the handler while earlier rules stay in m_rules.
                    rule.OptionsEmailPageTypes = CInt(value)
                ElseIf key = "OptionsEmailPageFrom" Then
                    rule.OptionsEmailPageFrom = CInt(value)
                ElseIf key = "OptionsEmailPageTo" Then
                    rule.OptionsEmailPageTo = CInt(value)
                ElseIf key = "OptionsRemoveEmailHeaderWanted" Then
                    rule.OptionsRemoveEmailHeaderWanted = value
                ElseIf key = "OptionsAddPageNumbersToEmailsWanted" Then
                    rule.OptionsAddPageNumbersToEmailsWanted = value
                ElseIf key = "OptionsAddPageNumbersLocationVertical" Then
                    rule.OptionsAddPageNumbersLocationVertical = XMLDecode(value)
                ElseIf key = "OptionsAddPageNumbersLocationHorizontal" Then
                    rule.OptionsAddPageNumbersLocationHorizontal = XMLDecode(value)
                ElseIf key = "OptionsMailboxOwnerNameWanted" Then
                    rule.OptionsMailboxOwnerNameWanted = value
                ElseIf key = "OptionsIncludeAttachmentCountWanted" Then
                    rule.OptionsIncludeAttachmentCountWanted = value
                ElseIf key = "OptionsIncludeHeaderWanted" Then
                    rule.OptionsIncludeHeaderWanted = value
                ElseIf key = "OptionsHeaderStyle" Then
                    rule.OptionsHeaderStyle = XMLDecode(value)
                ElseIf key = "OptionsMoveToFolderWanted" Then
                    rule.OptionsMoveToFolderWanted = value
                ElseIf key = "OptionsMoveToFolderName" Then
                    rule.OptionsMoveToFolderName = XMLDecode(value)
                ElseIf key = "OptionsMoveToFolderPath" Then
                    rule.OptionsMoveToFolderPath = XMLDecode(value)
                ElseIf key = "OptionsMoveToFolderEntryId" Then
                    rule.OptionsMoveToFolderEntryId = value
                ElseIf key = "OptionsMoveToFolderStoreId" Then
                    rule.OptionsMoveToFolderStoreId = value
                ElseIf key = "OptionsPauseForNSeconds" Then
                    rule.OptionsPauseForNSeconds = CInt(value)

                    ' Word Options
                ElseIf key = "OptionsWordPageTypes" Then
                    rule.OptionsWordPageTypes = CInt(value)
                ElseIf key = "OptionsWordPageFrom" Then
                    rule.OptionsWordPageFrom = CInt(value)
                ElseIf key = "OptionsWordPageTo" Then
                    rule.OptionsWordPageTo = CInt(value)
                ElseIf key = "OptionsWordPassword" Then
                    rule.OptionsWordPassword = XMLDecode(value)

                    ' Excel Options
                ElseIf key = "OptionsExcelPassword" Then
                    rule.OptionsExcelPassword = XMLDecode(value)
                ElseIf key = "OptionsExcelWorksheetsToPrint" Then
                    rule.OptionsExcelWorksheetsToPrint = CInt(value)

                    ' PDF Options
                ElseIf key = "OptionsPDFPrintStyle" Then
                    rule.OptionsPDFPrintStyle = value
                ElseIf key = "OptionsPDFPageTypes" Then
                    rule.OptionsPDFPageTypes = CInt(value)
                ElseIf key = "OptionsPDFPageFrom" Then
                    rule.OptionsPDFPageFrom = CInt(value)
                ElseIf key = "OptionsPDFPageTo" Then
                    rule.OptionsPDFPageTo = CInt(value)
                ElseIf key = "OptionsPDFPageScaling" Then
                    rule.OptionsPDFPageScaling = CInt(value)
                ElseIf key = "OptionsPDFPassword" Then
                    rule.OptionsPDFPassword = XMLDecode(value)
                ElseIf key = "OptionsPDFAutoCenterWanted" Then
                    rule.OptionsPDFAutoCenterWanted = value
                ElseIf key = "OptionsPDFAutoRotateWanted" Then
                    rule.OptionsPDFAutoRotateWanted = value
                ElseIf key = "OptionsPDFOffsetHardMarginsWanted" Then
                    rule.OptionsPDFOffsetHardMarginsWanted = value
                ElseIf key = "OptionsPDFItemsToRender" Then
                    rule.OptionsPDFItemsToRender = value
                ElseIf key = "OptionsPDFImageColorMode" Then
                    rule.OptionsPDFImageColorMode = value
                ElseIf key = "OptionsPDFReversePageOrderWanted" Then
                    rule.OptionsPDFReversePageOrderWanted = value

                    ' HTML Options
                ElseIf key = "OptionsHTMLPrintMethod" Then
                    rule.OptionsHTMLPrintMethod = value

                    ' Image Option
                ElseIf key = "OptionsImagePageTypes" Then
                    rule.OptionsImagePageTypes = value
                ElseIf key = "OptionsImagePageFrom" Then
                    rule.OptionsImagePageFrom = value
                ElseIf key = "OptionsImagePageTo" Then
                    rule.OptionsImagePageTo = value
                ElseIf key = "OptionsImageAutoRotateWanted" Then
                    rule.OptionsImageAutoRotateWanted = value
                ElseIf key = "OptionsImageOffsetHardMarginsWanted" Then
                    rule.OptionsImageOffsetHardMarginsWanted = value
                ElseIf key = "OptionsImagePagePositionHorizontal" Then
                    rule.OptionsImagePagePositionHorizontal = value
                ElseIf key = "OptionsImagePagePositionVertical" Then
                    rule.OptionsImagePagePositionVertical = value
                ElseIf key = "OptionsImagePageScaling" Then
                    rule.OptionsImagePageScaling = value


                ElseIf key = "OptionsAlwaysUseTheDefaultPrinterWanted" Then
                    rule.OptionsAlwaysUseTheDefaultPrinterWanted = value
                    ' When set, the printer name is replaced by the first entry of
                    ' PrinterSettings.InstalledPrinters; with no printers installed, Item(0)
                    ' throws into the handler. A SettingsPrinterName element after this one would
                    ' set the name again.
                    If rule.OptionsAlwaysUseTheDefaultPrinterWanted = True Then
                        rule.SettingsPrinterName = PrinterSettings.InstalledPrinters.Item(0)
                    End If

                End If
            Next

            ' The rule is added only after all its properties are read, so a failure inside an
            ' element drops that rule but keeps the ones before it.
            m_rules.Add(rule)
            xmlChildNode = Nothing
            xmlNodeList = Nothing
            rule = Nothing
        Next
        xmlRulesElements = Nothing
        xmlRulesElement = Nothing
        xmlDoc = Nothing


        ' Reached only on full success, so a failed parse leaves folder checking on for the next
        ' load.
        m_CheckFolderList = False

        ReadSettingsFromXML = True

        Exit Function
' Shows the progress marker and returns the False set at the start.
Catch_Exception:

        Call YSUtil_MsgBox("Error occurred at line " & line & ".  Reason: " & Err.Description, vbOKOnly, "AutoPrintPro.ReadSettingsFromXML")
        ' The regex blanks the text right after any opening tag whose name ends in Password, so
        ' <OptionsPDFPassword>abc becomes <OptionsPDFPassword>********, before the XML is shown.
        Call YSUtil_MsgBox("XML Contents:" & Text.RegularExpressions.Regex.Replace(theXMLString, "(<\w*Password>)[^<]*", "$1********"), , "AutoPrintPro.ReadSettingsFromXML")

    End Function



    ''' <summary>
    ''' Check Folder and see if EntryID/StoreID pair are OK.
    ''' </summary>
    ''' <param name="myFolder">Folder object with pathname and storeid/entryid to be checked.</param>
    ''' <param name="FixedIt">Boolean flag indicating if pair is wrong and has been fixed.  Only relevant if myFolder points
    ''' to an existing folder.</param>
    ''' <returns>Boolean flag indicating if folder exists.  This flag does NOT indicated if the storeid/entryid has been fixed.
    ''' Use FixedIt to check for this.</returns>
    ''' <remarks>During upgrade to 7.6 both StoreID and EntryID were changed so none of them match anymore.  This fixes that issue for
    ''' existing folders.  At later stage we may be able to recover moved folders.  Only the FullPathName of a Folder object is trusted.
    ''' The other two, EntryID and StoreID, cannot be trusted anymore.</remarks>
    Private Function CheckAndFixFolder(ByRef myFolder As COutlookFolder, ByRef FixedIt As Boolean,
                                       ByVal Tag As String) As Boolean

        On Error GoTo Catch_Exception

        Dim info As String = YSUtil_GetAppTitle
        Dim folderPath As String = myFolder.FullPathName
        Dim revisedFolder As Redemption.RDOFolder

        ' Any non-zero length counts as true; an empty path goes straight to the missing-folder
        ' warning.
        If folderPath.Length Then
            ' Only the full path is used for the lookup; the folder is fetched again through
            ' m_rdoSession to read its current ids.
            revisedFolder = m_rdoSession.GetFolderFromPath(folderPath)
            If Not revisedFolder Is Nothing Then
                ' Both ids must match exactly for the folder to count as unchanged, and this is
                ' the only path that returns True.
                If revisedFolder.EntryID = myFolder.EntryId And revisedFolder.StoreID = myFolder.StoreId Then
                    WriteToLog("CheckAndFixFolder", "Folder " & folderPath & " in rule " & Tag & " found.")
                    Return True
                Else
                    YSUtil_MsgBox("Folder " & folderPath & " in rule " & Tag & " fixed.", , "AutoPrintPro.CheckAndFixFolder")
                    ' The new ids are written into the passed folder object, which the caller then
                    ' stores in the rule and the unique list, so the next Save persists them.
                    myFolder.EntryId = revisedFolder.EntryID
                    myFolder.StoreId = revisedFolder.StoreID
                    ' A repaired folder still returns False. Callers must read FixedIt, not the
                    ' return value, to learn that a save is needed.
                    FixedIt = True
                End If
            End If
        Else
            revisedFolder = Nothing
        End If
        ' Reached for an empty path or a lookup that returned Nothing; the user sees a warning and
        ' the result is False, with FixedIt untouched.
        If revisedFolder Is Nothing Then
            YSUtil_MsgBox("Folder " & folderPath & " in rule " & Tag & " missing.", , "AutoPrintPro.CheckAndFixFolder")
            MessageBox.Show("Folder " & folderPath & " in rule " & Tag & " missing.", "Folder Path Not Found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        Return False

Catch_Exception:
        ' If the failure happened before the lookup returned, revisedFolder is still Nothing, so
        ' the missing-folder warning appears before the error text.
        If revisedFolder Is Nothing Then
            YSUtil_MsgBox("Folder " & folderPath & " in rule " & Tag & " missing.", , "AutoPrintPro.CheckAndFixFolder")
            MessageBox.Show("Folder " & folderPath & " in rule " & Tag & " missing.", "Folder Path Not Found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrintPro.CheckAndFixFolder")
        Return False

    End Function

End Class
End Namespace
