' Holds one auto-print rule: the email conditions it applies to, the folders it watches, what to
' print, and the format and follow-up options for printing. IsAMonitoredFolder and IsAMatch decide
' whether an incoming Redemption mail belongs to the rule. Print then runs a CPrintItem on a
' worker thread, while the calling thread pumps Windows messages until DoWork clears the shared
' busy flag. After that, Print updates the email's categories, read state and folder according to
' the outcome. AsXML and CopyRuleTo list the fields one by one, so a new setting has to be added
' to both to survive saving and copying.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Redemption
Imports ElnetoShared.CYSUtil

Namespace AutoPrintProShared

''' <summary>
''' Every setting is a private field behind a plain pass-through property. No setter validates its
''' value or touches m_isDirty, so within this class only a successful Print changes that flag.
''' </summary>
Public Class CRule
    ''' <summary>
    ''' Written to XML but not copied by CopyRuleTo, so a copy keeps whatever id the target already
    ''' had.
    ''' </summary>
    Private m_ruleId As Integer = 0
    Private m_enabled As Boolean = False
    ''' <summary>
    ''' Free text, passed through XMLEncode when serialized.
    ''' </summary>
    Private m_tag As String = ""
    ''' <summary>
    ''' Both dates are set when the object is constructed. CopyRuleTo sets the target's dates to the
    ''' current time instead of copying these.
    ''' </summary>
    Private m_dateCreated As Date = Now
    Private m_dateModified As Date = Now

    ''' <summary>
    ''' Has no initializer, so a new rule holds the default Date value until a successful Print sets
    ''' it. AsXML writes it whatever it holds, and CopyRuleTo leaves the target's value alone.
    ''' </summary>
    Private m_dateLastUsed As Date

    ''' <summary>
    ''' When True, this flag short-circuits both IsAMatch and ConditionsAsText, and the four
    ''' specific condition flags below are ignored.
    ''' </summary>
    Private m_conditionTypeAllWanted As Boolean = False
    ''' <summary>
    ''' Each flag switches on one condition. The matching value field below is consulted only while
    ''' its flag is True, so an empty value with its flag off has no effect.
    ''' </summary>
    Private m_conditionTypeToWanted As Boolean = False
    Private m_conditionTypeSubjectWanted As Boolean = False
    Private m_conditionTypeSenderNameWanted As Boolean = False
    Private m_conditionTypeSenderAddressWanted As Boolean = False

    ''' <summary>
    ''' Each value is passed as the second argument to YSUtil_CompareFilter in IsAMatch, and a zero
    ''' result from that call counts as no match.
    ''' </summary>
    Private m_conditionToValue As String = ""
    Private m_conditionSubjectValue As String = ""
    Private m_conditionSenderNameValue As String = ""
    Private m_conditionSenderAddressValue As String = ""

    ''' <summary>
    ''' Within this class these are read only by ActionsAsText and the copy and XML routines. Print
    ''' hands the whole rule to the print job through ProcessInfo.Rule.
    ''' </summary>
    Private m_whatToPrintEmailWanted As Boolean = False
    Private m_whatToPrintAttachmentsWanted As Boolean = False
    ''' <summary>
    ''' The exact string '*.*' is worded as all attachments by ActionsAsText, and any other filter
    ''' is shown verbatim.
    ''' </summary>
    Private m_whatToPrintAttachmentsFilter As String = ""
    ''' <summary>
    ''' IsAMonitoredFolder tests folders against this list by entry ID and store ID, and CopyRuleTo
    ''' rebuilds each entry as a new COutlookFolder on the target.
    ''' </summary>
    Private m_monitoredFoldersList As New COutlookFolders

    Private m_settingsPrinterName As String = ""

    ''' <summary>
    ''' In Print, the value '(none)' or an empty string means the category step is skipped. Any
    ''' other text is added to the email's categories.
    ''' </summary>
    Private m_settingsSetCategoryWhenSuccessfullyPrinted As String = ""
    Private m_settingsSetCategoryWhenFailureToPrint As String = ""

    'Options
    Private m_optionsMarkEmailAsReadWanted As Boolean = False
    ''' <summary>
    ''' Has no initializer, so it defaults to False like any Boolean field.
    ''' </summary>
    Private m_optionsAlwaysUseTheDefaultPrinterWanted As Boolean


    ''' <summary>
    ''' Page-range settings are stored, copied and serialized as raw integers, and no method in this
    ''' class interprets them.
    ''' </summary>
    Private m_optionsEmailPageTypes As Integer = 0
    Private m_optionsEmailPageFrom As Integer = 0
    Private m_optionsEmailPageTo As Integer = 0
    Private m_optionsRemoveEmailHeaderWanted As Boolean = False

    Private m_optionsAddPageNumbersToEmailsWanted As Boolean = False
    ''' <summary>
    ''' Position words are stored as text with these defaults and pass through XMLEncode on output.
    ''' </summary>
    Private m_optionsAddPageNumbersLocationVertical As String = "Bottom"
    Private m_optionsAddPageNumbersLocationHorizontal As String = "Center"

    Private m_optionsMailboxOwnerNameWanted As Boolean = False
    Private m_optionsIncludeAttachmentCountWanted As Boolean = False
    Private m_optionsIncludeHeaderWanted As Boolean = True
    Private m_optionsHeaderStyle As String = "recipient names only (Outlook default)"
    Private m_optionsMoveToFolderWanted As Boolean = False
    ''' <summary>
    ''' Print rebuilds the destination folder from the entry and store IDs. The name appears in
    ''' ActionsAsText and warning messages, and the path is only stored, copied and serialized here.
    ''' </summary>
    Private m_optionsMoveToFolderPath As String = ""
    Private m_optionsMoveToFolderName As String = ""
    Private m_optionsMoveToFolderEntryId As String = ""
    Private m_optionsMoveToFolderStoreId As String = ""

    ''' <summary>
    ''' Defaults to 3. In this class it is only copied and serialized.
    ''' </summary>
    Private m_optionsPauseForNSeconds As Integer = 3


    'Word
    Private m_optionsWordPageTypes As Integer = 0
    Private m_optionsWordPageFrom As Integer = 0
    Private m_optionsWordPageTo As Integer = 0

    ''' <summary>
    ''' Copied and serialized like the other string options, through XMLEncode.
    ''' </summary>
    Private m_optionsWordPassword As String = ""

    'Excel
    Private m_optionsExcelPassword As String = ""
    Private m_optionsExcelWorksheetsToPrint As Integer = 0

    'PDF
    Private m_optionsPDFPrintStyle As String = "BuiltIn"
    ''' <summary>
    ''' PDF settings mirror the email and Word page fields, and they are carried through copy and
    ''' XML unchanged.
    ''' </summary>
    Private m_optionsPDFPageTypes As Integer = 0
    Private m_optionsPDFPageFrom As Integer = 0
    Private m_optionsPDFPageTo As Integer = 0
    ''' <summary>
    ''' Defaults to 1, unlike the image scaling field, which starts at 0.
    ''' </summary>
    Private m_optionsPDFPageScaling As Integer = 1
    Private m_optionsPDFPassword As String = ""


    ''' <summary>
    ''' These two PDF flags start True, while the remaining PDF flags start False.
    ''' </summary>
    Private m_optionsPDFAutoCenterWanted As Boolean = True
    Private m_optionsPDFAutoRotateWanted As Boolean = True
    Private m_optionsPDFOffsetHardMarginsWanted As Boolean = False
    Private m_optionsPDFItemsToRender As Integer = 0
    Private m_optionsPDFImageColorMode As Integer = 0
    Private m_optionsPDFReversePageOrderWanted As Boolean = False

    'HTML
    Private m_optionsHTMLPrintMethod As String = "Default"

    'Images
    Private m_optionsImagePageTypes As Integer = 0
    Private m_optionsImagePageFrom As Integer = 0
    Private m_optionsImagePageTo As Integer = 0
    Private m_optionsImageAutoRotateWanted As Boolean = False
    Private m_optionsImageOffsetHardMarginsWanted As Boolean = False
    ''' <summary>
    ''' Both image positions default to 1.
    ''' </summary>
    Private m_optionsImagePagePositionHorizontal As Integer = 1
    Private m_optionsImagePagePositionVertical As Integer = 1
    Private m_optionsImagePageScaling As Integer = 0

    ''' <summary>
    ''' Set to True only by Print after a print that succeeded and output something, at the same
    ''' moment DateLastUsed is updated. No member of this class sets it back to False.
    ''' </summary>
    Private m_isDirty As Boolean = False


#Region " Properties "

    ''' <summary>
    ''' Plain pass-through, like every property in this region. There is no validation and no change
    ''' to IsDirty.
    ''' </summary>
    Public Property RuleId() As Integer
        Get
            Return m_ruleId
        End Get
        Set(ByVal val As Integer)
            m_ruleId = val
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return m_enabled
        End Get
        Set(ByVal val As Boolean)
            m_enabled = val
        End Set
    End Property

    Public Property Tag() As String
        Get
            Return m_tag
        End Get
        Set(ByVal val As String)
            m_tag = val
        End Set
    End Property

    Public Property DateCreated() As Date
        Get
            Return m_dateCreated
        End Get
        Set(ByVal val As Date)
            m_dateCreated = val
        End Set
    End Property

    Public Property DateModified() As Date
        Get
            Return m_dateModified
        End Get
        Set(ByVal val As Date)
            m_dateModified = val
        End Set
    End Property

    Public Property DateLastUsed() As Date
        Get
            Return m_dateLastUsed
        End Get
        Set(ByVal val As Date)
            m_dateLastUsed = val
        End Set
    End Property


    ''' <summary>
    ''' When True, IsAMatch accepts every email for an enabled rule, whatever the other condition
    ''' flags and values say.
    ''' </summary>
    Public Property ConditionTypeAllWanted() As Boolean
        Get
            Return m_conditionTypeAllWanted
        End Get
        Set(ByVal val As Boolean)
            m_conditionTypeAllWanted = val
        End Set
    End Property
    ''' <summary>
    ''' This condition is tested against every entry in the email's Recipients collection, on both
    ''' display name and SMTP address.
    ''' </summary>
    Public Property ConditionTypeToWanted() As Boolean
        Get
            Return m_conditionTypeToWanted
        End Get
        Set(ByVal val As Boolean)
            m_conditionTypeToWanted = val
        End Set
    End Property

    Public Property ConditionTypeSubjectWanted() As Boolean
        Get
            Return m_conditionTypeSubjectWanted
        End Get
        Set(ByVal val As Boolean)
            m_conditionTypeSubjectWanted = val
        End Set
    End Property

    Public Property ConditionTypeSenderNameWanted() As Boolean
        Get
            Return m_conditionTypeSenderNameWanted
        End Get
        Set(ByVal val As Boolean)
            m_conditionTypeSenderNameWanted = val
        End Set
    End Property

    Public Property ConditionTypeSenderAddressWanted() As Boolean
        Get
            Return m_conditionTypeSenderAddressWanted
        End Get
        Set(ByVal val As Boolean)
            m_conditionTypeSenderAddressWanted = val
        End Set
    End Property

    ''' <summary>
    ''' Used only while ConditionTypeToWanted is set. The flag, not an empty value, decides whether
    ''' this condition applies.
    ''' </summary>
    Public Property ConditionToValue() As String
        Get
            Return m_conditionToValue
        End Get
        Set(ByVal val As String)
            m_conditionToValue = val
        End Set
    End Property

    Public Property ConditionSubjectValue() As String
        Get
            Return m_conditionSubjectValue
        End Get
        Set(ByVal val As String)
            m_conditionSubjectValue = val
        End Set
    End Property

    Public Property ConditionSenderNameValue() As String
        Get
            Return m_conditionSenderNameValue
        End Get
        Set(ByVal val As String)
            m_conditionSenderNameValue = val
        End Set
    End Property

    Public Property ConditionSenderAddressValue() As String
        Get
            Return m_conditionSenderAddressValue
        End Get
        Set(ByVal val As String)
            m_conditionSenderAddressValue = val
        End Set
    End Property

    ''' <summary>
    ''' ActionsAsText builds its wording from this flag combined with WhatToPrintAttachmentsWanted.
    ''' </summary>
    Public Property WhatToPrintEmailWanted() As Boolean
        Get
            Return m_whatToPrintEmailWanted
        End Get
        Set(ByVal val As Boolean)
            m_whatToPrintEmailWanted = val
        End Set
    End Property

    Public Property WhatToPrintAttachmentsWanted() As Boolean
        Get
            Return m_whatToPrintAttachmentsWanted
        End Get
        Set(ByVal val As Boolean)
            m_whatToPrintAttachmentsWanted = val
        End Set
    End Property

    ''' <summary>
    ''' ActionsAsText describes '*.*' as all attachments and shows any other pattern as typed.
    ''' </summary>
    Public Property WhatToPrintAttachmentsFilter() As String
        Get
            Return m_whatToPrintAttachmentsFilter
        End Get
        Set(ByVal val As String)
            m_whatToPrintAttachmentsFilter = val
        End Set
    End Property


    ''' <summary>
    ''' Assigning here replaces the list object itself. CopyRuleTo instead adds copies to the
    ''' target's existing list.
    ''' </summary>
    Public Property MonitoredFolderList() As COutlookFolders
        Get
            Return m_monitoredFoldersList
        End Get
        Set(ByVal val As COutlookFolders)
            m_monitoredFoldersList = val
        End Set
    End Property

    Public Property SettingsPrinterName() As String
        Get
            Return m_settingsPrinterName
        End Get
        Set(ByVal val As String)
            m_settingsPrinterName = val
        End Set
    End Property

    ''' <summary>
    ''' After a successful print this text is appended to the email's categories, unless it is
    ''' '(none)' or empty.
    ''' </summary>
    Public Property SettingsSetCategoryWhenSuccessfullyPrinted() As String
        Get
            Return m_settingsSetCategoryWhenSuccessfullyPrinted
        End Get
        Set(ByVal val As String)
            m_settingsSetCategoryWhenSuccessfullyPrinted = val
        End Set
    End Property

    ''' <summary>
    ''' Added to the email's categories on a failed print. On a later successful print it is removed
    ''' again, matched as a substring of the categories text.
    ''' </summary>
    Public Property SettingsSetCategoryWhenFailureToPrint() As String
        Get
            Return m_settingsSetCategoryWhenFailureToPrint
        End Get
        Set(ByVal val As String)
            m_settingsSetCategoryWhenFailureToPrint = val
        End Set
    End Property

    ''' <summary>
    ''' On a successful print, True marks the email read and False explicitly marks it unread. A
    ''' failed print marks it unread regardless.
    ''' </summary>
    Public Property OptionsMarkEmailAsReadWanted() As Boolean
        Get
            Return m_optionsMarkEmailAsReadWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsMarkEmailAsReadWanted = val
        End Set
    End Property

    Public Property OptionsAlwaysUseTheDefaultPrinterWanted() As Boolean
        Get
            Return m_optionsAlwaysUseTheDefaultPrinterWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsAlwaysUseTheDefaultPrinterWanted = val
        End Set
    End Property

    Public Property OptionsEmailPageTypes() As Integer
        Get
            Return m_optionsEmailPageTypes
        End Get
        Set(ByVal val As Integer)
            m_optionsEmailPageTypes = val
        End Set
    End Property

    Public Property OptionsEmailPageFrom() As Integer
        Get
            Return m_optionsEmailPageFrom
        End Get
        Set(ByVal val As Integer)
            m_optionsEmailPageFrom = val
        End Set
    End Property

    Public Property OptionsEmailPageTo() As Integer
        Get
            Return m_optionsEmailPageTo
        End Get
        Set(ByVal val As Integer)
            m_optionsEmailPageTo = val
        End Set
    End Property

    Public Property OptionsRemoveEmailHeaderWanted() As Boolean
        Get
            Return m_optionsRemoveEmailHeaderWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsRemoveEmailHeaderWanted = val
        End Set
    End Property

    Public Property OptionsAddPageNumbersToEmailsWanted() As Boolean
        Get
            Return m_optionsAddPageNumbersToEmailsWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsAddPageNumbersToEmailsWanted = val
        End Set
    End Property

    Public Property OptionsAddPageNumbersLocationVertical() As String
        Get
            Return m_optionsAddPageNumbersLocationVertical
        End Get
        Set(ByVal val As String)
            m_optionsAddPageNumbersLocationVertical = val
        End Set
    End Property

    Public Property OptionsAddPageNumbersLocationHorizontal() As String
        Get
            Return m_optionsAddPageNumbersLocationHorizontal
        End Get
        Set(ByVal val As String)
            m_optionsAddPageNumbersLocationHorizontal = val
        End Set
    End Property


    Public Property OptionsMailboxOwnerNameWanted() As Boolean
        Get
            Return m_optionsMailboxOwnerNameWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsMailboxOwnerNameWanted = val
        End Set
    End Property

    Public Property OptionsIncludeAttachmentCountWanted() As Boolean
        Get
            Return m_optionsIncludeAttachmentCountWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsIncludeAttachmentCountWanted = val
        End Set
    End Property

    Public Property OptionsIncludeHeaderWanted() As Boolean
        Get
            Return m_optionsIncludeHeaderWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsIncludeHeaderWanted = val
        End Set
    End Property

    Public Property OptionsHeaderStyle() As String
        Get
            Return m_optionsHeaderStyle
        End Get
        Set(ByVal val As String)
            m_optionsHeaderStyle = val
        End Set
    End Property

    ''' <summary>
    ''' When set, Print moves a successfully printed email to the folder named by
    ''' OptionsMoveToFolderEntryId and OptionsMoveToFolderStoreId.
    ''' </summary>
    Public Property OptionsMoveToFolderWanted() As Boolean
        Get
            Return m_optionsMoveToFolderWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsMoveToFolderWanted = val
        End Set
    End Property


    ''' <summary>
    ''' A display name only, used in ActionsAsText and in the warning shown when the folder cannot
    ''' be fetched.
    ''' </summary>
    Public Property OptionsMoveToFolderName() As String
        Get
            Return m_optionsMoveToFolderName
        End Get
        Set(ByVal val As String)
            m_optionsMoveToFolderName = val
        End Set
    End Property

    ''' <summary>
    ''' Stored, copied and serialized, but not read by any other method in this class.
    ''' </summary>
    Public Property OptionsMoveToFolderPath() As String
        Get
            Return m_optionsMoveToFolderPath
        End Get
        Set(ByVal val As String)
            m_optionsMoveToFolderPath = val
        End Set
    End Property

    Public Property OptionsMoveToFolderEntryId() As String
        Get
            Return m_optionsMoveToFolderEntryId
        End Get
        Set(ByVal val As String)
            m_optionsMoveToFolderEntryId = val
        End Set
    End Property

    Public Property OptionsMoveToFolderStoreId() As String
        Get
            Return m_optionsMoveToFolderStoreId
        End Get
        Set(ByVal val As String)
            m_optionsMoveToFolderStoreId = val
        End Set
    End Property


    ''' <summary>
    ''' In this class it is only copied and serialized, with a default of 3.
    ''' </summary>
    Public Property OptionsPauseForNSeconds() As Integer
        Get
            Return m_optionsPauseForNSeconds
        End Get
        Set(ByVal val As Integer)
            m_optionsPauseForNSeconds = val
        End Set
    End Property

    'Word
    Public Property OptionsWordPageTypes() As Integer
        Get
            Return m_optionsWordPageTypes
        End Get
        Set(ByVal val As Integer)
            m_optionsWordPageTypes = val
        End Set
    End Property

    Public Property OptionsWordPageFrom() As Integer
        Get
            Return m_optionsWordPageFrom
        End Get
        Set(ByVal val As Integer)
            m_optionsWordPageFrom = val
        End Set
    End Property

    Public Property OptionsWordPageTo() As Integer
        Get
            Return m_optionsWordPageTo
        End Get
        Set(ByVal val As Integer)
            m_optionsWordPageTo = val
        End Set
    End Property

    Public Property OptionsWordPassword() As String
        Get
            Return m_optionsWordPassword
        End Get
        Set(ByVal val As String)
            m_optionsWordPassword = val
        End Set
    End Property

    'Excel
    Public Property OptionsExcelPassword() As String
        Get
            Return m_optionsExcelPassword
        End Get
        Set(ByVal val As String)
            m_optionsExcelPassword = val
        End Set
    End Property
    ''' <summary>
    ''' A raw integer, carried through copy and XML without interpretation here.
    ''' </summary>
    Public Property OptionsExcelWorksheetsToPrint() As Integer
        Get
            Return m_optionsExcelWorksheetsToPrint
        End Get
        Set(ByVal val As Integer)
            m_optionsExcelWorksheetsToPrint = val
        End Set
    End Property

    'PDF
    Public Property OptionsPDFPrintStyle() As String
        Get
            Return m_optionsPDFPrintStyle
        End Get
        Set(ByVal val As String)
            m_optionsPDFPrintStyle = val
        End Set
    End Property

    ''' <summary>
    ''' A raw integer defaulting to 1, carried through copy and XML without interpretation here.
    ''' </summary>
    Public Property OptionsPDFPageScaling() As Integer
        Get
            Return m_optionsPDFPageScaling
        End Get
        Set(ByVal val As Integer)
            m_optionsPDFPageScaling = val
        End Set
    End Property

    Public Property OptionsPDFPassword() As String
        Get
            Return m_optionsPDFPassword
        End Get
        Set(ByVal val As String)
            m_optionsPDFPassword = val
        End Set
    End Property

    Public Property OptionsPDFAutoCenterWanted() As Boolean
        Get
            Return m_optionsPDFAutoCenterWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsPDFAutoCenterWanted = val
        End Set
    End Property


    Public Property OptionsPDFAutoRotateWanted() As Boolean
        Get
            Return m_optionsPDFAutoRotateWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsPDFAutoRotateWanted = val
        End Set
    End Property

    Public Property OptionsPDFOffsetHardMarginsWanted() As Boolean
        Get
            Return m_optionsPDFOffsetHardMarginsWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsPDFOffsetHardMarginsWanted = val
        End Set
    End Property

    Public Property OptionsPDFItemsToRender() As Integer
        Get
            Return m_optionsPDFItemsToRender
        End Get
        Set(ByVal val As Integer)
            m_optionsPDFItemsToRender = val
        End Set
    End Property

    Public Property OptionsPDFImageColorMode() As Integer
        Get
            Return m_optionsPDFImageColorMode
        End Get
        Set(ByVal val As Integer)
            m_optionsPDFImageColorMode = val
        End Set
    End Property

    Public Property OptionsPDFReversePageOrderWanted() As Boolean
        Get
            Return m_optionsPDFReversePageOrderWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsPDFReversePageOrderWanted = val
        End Set
    End Property

    Public Property OptionsPDFPageTypes() As Integer
        Get
            Return m_optionsPDFPageTypes
        End Get
        Set(ByVal val As Integer)
            m_optionsPDFPageTypes = val
        End Set
    End Property

    Public Property OptionsPDFPageFrom() As Integer
        Get
            Return m_optionsPDFPageFrom
        End Get
        Set(ByVal val As Integer)
            m_optionsPDFPageFrom = val
        End Set
    End Property

    Public Property OptionsPDFPageTo() As Integer
        Get
            Return m_optionsPDFPageTo
        End Get
        Set(ByVal val As Integer)
            m_optionsPDFPageTo = val
        End Set
    End Property

    'HTML
    Public Property OptionsHTMLPrintMethod() As String
        Get
            Return m_optionsHTMLPrintMethod
        End Get
        Set(ByVal val As String)
            m_optionsHTMLPrintMethod = val
        End Set
    End Property

    Public Property OptionsImagePageTypes() As Integer
        Get
            Return m_optionsImagePageTypes
        End Get
        Set(ByVal val As Integer)
            m_optionsImagePageTypes = val
        End Set
    End Property

    Public Property OptionsImagePageFrom() As Integer
        Get
            Return m_optionsImagePageFrom
        End Get
        Set(ByVal val As Integer)
            m_optionsImagePageFrom = val
        End Set
    End Property

    Public Property OptionsImagePageTo() As Integer
        Get
            Return m_optionsImagePageTo
        End Get
        Set(ByVal val As Integer)
            m_optionsImagePageTo = val
        End Set
    End Property

    Public Property OptionsImageAutoRotateWanted() As Boolean
        Get
            Return m_optionsImageAutoRotateWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsImageAutoRotateWanted = val
        End Set
    End Property

    Public Property OptionsImageOffsetHardMarginsWanted() As Boolean
        Get
            Return m_optionsImageOffsetHardMarginsWanted
        End Get
        Set(ByVal val As Boolean)
            m_optionsImageOffsetHardMarginsWanted = val
        End Set
    End Property

    Public Property OptionsImagePagePositionHorizontal() As Integer
        Get
            Return m_optionsImagePagePositionHorizontal
        End Get
        Set(ByVal val As Integer)
            m_optionsImagePagePositionHorizontal = val
        End Set
    End Property

    Public Property OptionsImagePagePositionVertical() As Integer
        Get
            Return m_optionsImagePagePositionVertical
        End Get
        Set(ByVal val As Integer)
            m_optionsImagePagePositionVertical = val
        End Set
    End Property

    Public Property OptionsImagePageScaling() As Integer
        Get
            Return m_optionsImagePageScaling
        End Get
        Set(ByVal val As Integer)
            m_optionsImagePageScaling = val
        End Set
    End Property



#End Region


    ''' <summary>
    ''' Returns the flag set by Print on a successful print. Nothing in this class clears it.
    ''' </summary>
    Public Function IsDirty() As Boolean
        Return m_isDirty
    End Function

    ''' <summary>
    ''' Builds a readable summary of the match conditions in a fixed order: subject, sender name,
    ''' sender address, then To, joined by ' AND '. For example, subject 'Invoice' plus To
    ''' 'accounts' gives: Subject contains 'Invoice' AND To field contains 'accounts'. With no flag
    ''' set the result is an empty string.
    ''' </summary>
    Public Function ConditionsAsText() As String
        On Error GoTo houston
        Dim lText As String = ""
        ' 'All emails' wins over every other flag, matching IsAMatch, which skips all tests in
        ' that case.
        If m_conditionTypeAllWanted Then
            Return "All emails"
        End If
        If m_conditionTypeSubjectWanted Then
            lText = "Subject contains '" & m_conditionSubjectValue & "'"
        End If
        If m_conditionTypeSenderNameWanted Then
            ' The separator is added only once something has been written, so the text never
            ' starts with ' AND '.
            If lText <> "" Then
                lText = lText & " AND "
            End If
            lText = lText & "Sender name contains '" & m_conditionSenderNameValue & "'"
        End If
        If m_conditionTypeSenderAddressWanted Then
            If lText <> "" Then
                lText = lText & " AND "
            End If
            lText = lText & "Sender email address contains '" & m_conditionSenderAddressValue & "'"
        End If
        If m_conditionTypeToWanted Then
            If lText <> "" Then
                lText = lText & " AND "
            End If
            lText = lText & "To field contains '" & m_conditionToValue & "'"
        End If
        Return lText
' On an error, the message is shown through YSUtil_MsgBox and the text built so far is returned
' instead of raising.
houston:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrintPro.CRule.ConditionsAsText")
        Return lText
    End Function


    ''' <summary>
    ''' Copies this rule's conditions, folders, print choices and options onto an existing rule
    ''' object. RuleId, DateLastUsed and the dirty flag keep the target's values, and both of the
    ''' target's dates are set to the current time. Returns True on completion. On an error it shows
    ''' a message and returns False, leaving any fields already copied in place on the target.
    ''' </summary>
    Public Function CopyRuleTo(ByVal givenRule As CRule) As Boolean
        On Error GoTo houston
        ' Setting the return variable first means the error path, which simply falls off the end
        ' after the message, returns False.
        CopyRuleTo = False
        givenRule.Enabled = m_enabled
        givenRule.Tag = m_tag
        givenRule.DateCreated = Now
        givenRule.DateModified = Now

        givenRule.ConditionTypeAllWanted = m_conditionTypeAllWanted
        givenRule.ConditionTypeToWanted = m_conditionTypeToWanted
        givenRule.ConditionTypeSubjectWanted = m_conditionTypeSubjectWanted
        givenRule.ConditionTypeSenderNameWanted = m_conditionTypeSenderNameWanted
        givenRule.ConditionTypeSenderAddressWanted = m_conditionTypeSenderAddressWanted

        givenRule.ConditionToValue = m_conditionToValue
        givenRule.ConditionSubjectValue = m_conditionSubjectValue
        givenRule.ConditionSenderNameValue = m_conditionSenderNameValue
        givenRule.ConditionSenderAddressValue = m_conditionSenderAddressValue

        givenRule.WhatToPrintEmailWanted = m_whatToPrintEmailWanted
        givenRule.WhatToPrintAttachmentsWanted = m_whatToPrintAttachmentsWanted
        givenRule.WhatToPrintAttachmentsFilter = m_whatToPrintAttachmentsFilter

        ' Each monitored folder is rebuilt from its name, path, entry ID and store ID into a new
        ' COutlookFolder, so the target receives fresh objects rather than this rule's instances.
        Dim lFolderIdx As Integer
        Dim lFolderExisting As COutlookFolder
        Dim lFolderNew As COutlookFolder
        For lFolderIdx = 0 To m_monitoredFoldersList.Count - 1
            lFolderExisting = m_monitoredFoldersList.Item(lFolderIdx)
            lFolderNew = New COutlookFolder
            lFolderNew.Name = lFolderExisting.Name
            lFolderNew.FullPathName = lFolderExisting.FullPathName
            lFolderNew.EntryId = lFolderExisting.EntryId
            lFolderNew.StoreId = lFolderExisting.StoreId
            ' The target list is not cleared first, so any folders it already holds stay alongside
            ' the copies.
            givenRule.MonitoredFolderList.Add(lFolderNew)
            lFolderNew = Nothing
            lFolderExisting = Nothing
        Next

        ' Reads through the property rather than the field, which returns the same value.
        givenRule.SettingsPrinterName = SettingsPrinterName

        givenRule.SettingsSetCategoryWhenSuccessfullyPrinted = m_settingsSetCategoryWhenSuccessfullyPrinted
        givenRule.SettingsSetCategoryWhenFailureToPrint = m_settingsSetCategoryWhenFailureToPrint

        givenRule.OptionsMarkEmailAsReadWanted = m_optionsMarkEmailAsReadWanted

        givenRule.OptionsEmailPageTypes = m_optionsEmailPageTypes
        givenRule.OptionsEmailPageFrom = m_optionsEmailPageFrom
        givenRule.OptionsEmailPageTo = m_optionsEmailPageTo
        givenRule.OptionsRemoveEmailHeaderWanted = m_optionsRemoveEmailHeaderWanted

        givenRule.OptionsAddPageNumbersToEmailsWanted = m_optionsAddPageNumbersToEmailsWanted
        givenRule.OptionsAddPageNumbersLocationVertical = m_optionsAddPageNumbersLocationVertical
        givenRule.OptionsAddPageNumbersLocationHorizontal = m_optionsAddPageNumbersLocationHorizontal

        givenRule.OptionsMailboxOwnerNameWanted = m_optionsMailboxOwnerNameWanted
        givenRule.OptionsIncludeAttachmentCountWanted = m_optionsIncludeAttachmentCountWanted
        givenRule.OptionsIncludeHeaderWanted = m_optionsIncludeHeaderWanted
        givenRule.OptionsHeaderStyle = m_optionsHeaderStyle
        givenRule.OptionsMoveToFolderWanted = m_optionsMoveToFolderWanted
        givenRule.OptionsMoveToFolderPath = m_optionsMoveToFolderPath
        givenRule.OptionsMoveToFolderName = m_optionsMoveToFolderName
        givenRule.OptionsMoveToFolderEntryId = m_optionsMoveToFolderEntryId
        givenRule.OptionsMoveToFolderStoreId = m_optionsMoveToFolderStoreId

        givenRule.OptionsPauseForNSeconds = m_optionsPauseForNSeconds

        'Word
        givenRule.OptionsWordPageTypes = m_optionsWordPageTypes
        givenRule.OptionsWordPageFrom = m_optionsWordPageFrom
        givenRule.OptionsWordPageTo = m_optionsWordPageTo
        givenRule.OptionsWordPassword = m_optionsWordPassword

        'Excel
        givenRule.OptionsExcelPassword = m_optionsExcelPassword
        givenRule.OptionsExcelWorksheetsToPrint = m_optionsExcelWorksheetsToPrint

        'PDF
        givenRule.OptionsPDFPrintStyle = m_optionsPDFPrintStyle
        givenRule.OptionsPDFPageTypes = m_optionsPDFPageTypes
        givenRule.OptionsPDFPageFrom = m_optionsPDFPageFrom
        givenRule.OptionsPDFPageTo = m_optionsPDFPageTo
        givenRule.OptionsPDFPageScaling = m_optionsPDFPageScaling
        givenRule.OptionsPDFPassword = m_optionsPDFPassword

        givenRule.OptionsPDFAutoCenterWanted = m_optionsPDFAutoCenterWanted
        givenRule.OptionsPDFAutoRotateWanted = m_optionsPDFAutoRotateWanted
        givenRule.OptionsPDFOffsetHardMarginsWanted = m_optionsPDFOffsetHardMarginsWanted
        givenRule.OptionsPDFItemsToRender = m_optionsPDFItemsToRender
        givenRule.OptionsPDFImageColorMode = m_optionsPDFImageColorMode
        givenRule.OptionsPDFReversePageOrderWanted = m_optionsPDFReversePageOrderWanted

        'HTML
        givenRule.OptionsHTMLPrintMethod = m_optionsHTMLPrintMethod

        'Images
        givenRule.OptionsImagePageTypes = m_optionsImagePageTypes
        givenRule.OptionsImagePageFrom = m_optionsImagePageFrom
        givenRule.OptionsImagePageTo = m_optionsImagePageTo
        givenRule.OptionsImageAutoRotateWanted = m_optionsImageAutoRotateWanted
        givenRule.OptionsImageOffsetHardMarginsWanted = m_optionsImageOffsetHardMarginsWanted
        givenRule.OptionsImagePagePositionHorizontal = m_optionsImagePagePositionHorizontal
        givenRule.OptionsImagePagePositionVertical = m_optionsImagePagePositionVertical
        givenRule.OptionsImagePageScaling = m_optionsImagePageScaling

        givenRule.OptionsAlwaysUseTheDefaultPrinterWanted = m_optionsAlwaysUseTheDefaultPrinterWanted

        Return True
' Any failure above lands here. The return value stays False from the assignment at the top.
houston:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrintPro.CRule.CopyRuleTo")
    End Function

    ''' <summary>
    ''' Builds a one-line description of what happens to a matched email. For example, email and
    ''' attachments wanted with filter '*.pdf' and a move to Archive gives: Print the email and the
    ''' attachments (*.pdf) and move the email to folder Archive. With neither email nor attachments
    ''' wanted, the text is just 'Print', plus the move clause if any.
    ''' </summary>
    Public Function ActionsAsText() As String
        On Error GoTo houston
        ' lText keeps the bare word 'Print' as the error-path result, separate from lActionText,
        ' which is being built up.
        Dim lText As String = "Print"
        Dim lActionText As String
        lActionText = "Print"
        If m_whatToPrintEmailWanted Then
            lActionText = lActionText & " the email"
            If m_whatToPrintAttachmentsWanted Then
                ' The two branches differ only in the joining words: ' and ' after 'the email',
                ' nothing before attachments printed on their own.
                If m_whatToPrintAttachmentsFilter = "*.*" Then
                    lActionText = lActionText & " and all attachments"
                Else
                    lActionText = lActionText & " and the attachments (" & m_whatToPrintAttachmentsFilter & ")"
                End If

            End If
        Else
            'Don't print the entire email; let's see what else we need to print
            If m_whatToPrintAttachmentsWanted Then
                If m_whatToPrintAttachmentsFilter = "*.*" Then
                    lActionText = lActionText & " all attachments"
                Else
                    lActionText = lActionText & " the attachments (" & m_whatToPrintAttachmentsFilter & ")"
                End If
            End If
        End If

        ' Uses the folder's display name only. The entry and store IDs that Print moves by are not
        ' shown.
        If m_optionsMoveToFolderWanted Then
            lActionText = lActionText & " and move the email to folder " & m_optionsMoveToFolderName
        End If

        Return lActionText
houston:
        ' On an error, the message is shown and the plain 'Print' in lText is returned instead of
        ' the partial description.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrintProCRule.ActionsAsText")
        Return lText
    End Function


    ''' <summary>
    ''' Delegates to the folder list, joining its entries with '; '.
    ''' </summary>
    Public Function MonitoredFolderListAsText() As String
        Return m_monitoredFoldersList.AsAList("; ")
    End Function

    ''' <summary>
    ''' Serializes the rule as a &lt;Rule&gt; element with one child per setting, each line indented
    ''' two spaces and ending in CRLF. The monitored folders are inserted between the print choices
    ''' and the printer name. Numbers and Booleans are concatenated directly, so Booleans appear as
    ''' True or False. On an error it shows a message and returns an empty string rather than a
    ''' partial document.
    ''' </summary>
    Public Function AsXML() As String
        On Error GoTo houston
        ' Never assigned after this, so it serves only as the empty error-path result.
        Dim lXML As String = ""
        Dim lText As String
        lText = "<Rule>" & vbCrLf
        lText = lText & "  <RuleId>" & m_ruleId & "</RuleId>" & vbCrLf
        lText = lText & "  <Enabled>" & m_enabled & "</Enabled>" & vbCrLf
        lText = lText & "  <Tag>" & XMLEncode(m_tag) & "</Tag>" & vbCrLf
        ' Date.ToString formats with the current culture, so the date text depends on the
        ' machine's regional settings.
        lText = lText & "  <DateCreated>" & m_dateCreated.ToString & "</DateCreated>" & vbCrLf
        lText = lText & "  <DateModified>" & m_dateModified.ToString & "</DateModified>" & vbCrLf
        lText = lText & "  <DateLastUsed>" & m_dateLastUsed.ToString & "</DateLastUsed>" & vbCrLf

        lText = lText & "  <ConditionTypeAllWanted>" & m_conditionTypeAllWanted & "</ConditionTypeAllWanted>" & vbCrLf
        lText = lText & "  <ConditionTypeToWanted>" & m_conditionTypeToWanted & "</ConditionTypeToWanted>" & vbCrLf
        lText = lText & "  <ConditionTypeSubjectWanted>" & m_conditionTypeSubjectWanted & "</ConditionTypeSubjectWanted>" & vbCrLf
        lText = lText & "  <ConditionTypeSenderNameWanted>" & m_conditionTypeSenderNameWanted & "</ConditionTypeSenderNameWanted>" & vbCrLf
        lText = lText & "  <ConditionTypeSenderAddressWanted>" & m_conditionTypeSenderAddressWanted & "</ConditionTypeSenderAddressWanted>" & vbCrLf
        lText = lText & "  <ConditionToValue>" & XMLEncode(m_conditionToValue) & "</ConditionToValue>" & vbCrLf
        lText = lText & "  <ConditionSubjectValue>" & XMLEncode(m_conditionSubjectValue) & "</ConditionSubjectValue>" & vbCrLf
        lText = lText & "  <ConditionSenderNameValue>" & XMLEncode(m_conditionSenderNameValue) & "</ConditionSenderNameValue>" & vbCrLf
        lText = lText & "  <ConditionSenderAddressValue>" & XMLEncode(m_conditionSenderAddressValue) & "</ConditionSenderAddressValue>" & vbCrLf

        lText = lText & "  <WhatToPrintEmailWanted>" & m_whatToPrintEmailWanted & "</WhatToPrintEmailWanted>" & vbCrLf
        lText = lText & "  <WhatToPrintAttachmentsWanted>" & m_whatToPrintAttachmentsWanted & "</WhatToPrintAttachmentsWanted>" & vbCrLf
        lText = lText & "  <WhatToPrintAttachmentsFilter>" & XMLEncode(m_whatToPrintAttachmentsFilter) & "</WhatToPrintAttachmentsFilter>" & vbCrLf

        ' The two-space prefix is handed to the folder list's own ToXML, which writes the folder
        ' elements.
        lText = lText & m_monitoredFoldersList.ToXML("  ")

        lText = lText & "  <SettingsPrinterName>" & XMLEncode(m_settingsPrinterName) & "</SettingsPrinterName>" & vbCrLf

        lText = lText & "  <SettingsSetCategoryWhenSuccessfullyPrinted>" & XMLEncode(m_settingsSetCategoryWhenSuccessfullyPrinted) & "</SettingsSetCategoryWhenSuccessfullyPrinted>" & vbCrLf
        lText = lText & "  <SettingsSetCategoryWhenFailureToPrint>" & XMLEncode(m_settingsSetCategoryWhenFailureToPrint) & "</SettingsSetCategoryWhenFailureToPrint>" & vbCrLf

        lText = lText & "  <OptionsMarkEmailAsReadWanted>" & m_optionsMarkEmailAsReadWanted & "</OptionsMarkEmailAsReadWanted>" & vbCrLf

        lText = lText & "  <OptionsRemoveEmailHeaderWanted>" & m_optionsRemoveEmailHeaderWanted & "</OptionsRemoveEmailHeaderWanted>" & vbCrLf


        lText = lText & "  <OptionsEmailPageTypes>" & m_optionsEmailPageTypes & "</OptionsEmailPageTypes>" & vbCrLf
        lText = lText & "  <OptionsEmailPageFrom>" & m_optionsEmailPageFrom & "</OptionsEmailPageFrom>" & vbCrLf
        lText = lText & "  <OptionsEmailPageTo>" & m_optionsEmailPageTo & "</OptionsEmailPageTo>" & vbCrLf

        lText = lText & "  <OptionsAddPageNumbersToEmailsWanted>" & m_optionsAddPageNumbersToEmailsWanted & "</OptionsAddPageNumbersToEmailsWanted>" & vbCrLf
        lText = lText & "  <OptionsAddPageNumbersLocationVertical>" & XMLEncode(m_optionsAddPageNumbersLocationVertical) & "</OptionsAddPageNumbersLocationVertical>" & vbCrLf
        lText = lText & "  <OptionsAddPageNumbersLocationHorizontal>" & XMLEncode(m_optionsAddPageNumbersLocationHorizontal) & "</OptionsAddPageNumbersLocationHorizontal>" & vbCrLf

        lText = lText & "  <OptionsMailboxOwnerNameWanted>" & m_optionsMailboxOwnerNameWanted & "</OptionsMailboxOwnerNameWanted>" & vbCrLf
        lText = lText & "  <OptionsIncludeAttachmentCountWanted>" & m_optionsIncludeAttachmentCountWanted & "</OptionsIncludeAttachmentCountWanted>" & vbCrLf
        lText = lText & "  <OptionsIncludeHeaderWanted>" & m_optionsIncludeHeaderWanted & "</OptionsIncludeHeaderWanted>" & vbCrLf
        lText = lText & "  <OptionsHeaderStyle>" & m_optionsHeaderStyle & "</OptionsHeaderStyle>" & vbCrLf

        lText = lText & "  <OptionsMoveToFolderWanted>" & m_optionsMoveToFolderWanted & "</OptionsMoveToFolderWanted>" & vbCrLf
        lText = lText & "  <OptionsMoveToFolderName>" & XMLEncode(m_optionsMoveToFolderName) & "</OptionsMoveToFolderName>" & vbCrLf
        lText = lText & "  <OptionsMoveToFolderPath>" & XMLEncode(m_optionsMoveToFolderPath) & "</OptionsMoveToFolderPath>" & vbCrLf
        lText = lText & "  <OptionsMoveToFolderEntryId>" & m_optionsMoveToFolderEntryId & "</OptionsMoveToFolderEntryId>" & vbCrLf
        lText = lText & "  <OptionsMoveToFolderStoreId>" & m_optionsMoveToFolderStoreId & "</OptionsMoveToFolderStoreId>" & vbCrLf

        lText = lText & "  <OptionsPauseForNSeconds>" & m_optionsPauseForNSeconds & "</OptionsPauseForNSeconds>" & vbCrLf

        'Word
        lText = lText & "  <OptionsWordPageTypes>" & m_optionsWordPageTypes & "</OptionsWordPageTypes>" & vbCrLf
        lText = lText & "  <OptionsWordPageFrom>" & m_optionsWordPageFrom & "</OptionsWordPageFrom>" & vbCrLf
        lText = lText & "  <OptionsWordPageTo>" & m_optionsWordPageTo & "</OptionsWordPageTo>" & vbCrLf

        lText = lText & "  <OptionsWordPassword>" & XMLEncode(m_optionsWordPassword) & "</OptionsWordPassword>" & vbCrLf

        'Excel
        lText = lText & "  <OptionsExcelPassword>" & XMLEncode(m_optionsExcelPassword) & "</OptionsExcelPassword>" & vbCrLf
        lText = lText & "  <OptionsExcelWorksheetsToPrint>" & m_optionsExcelWorksheetsToPrint & "</OptionsExcelWorksheetsToPrint>" & vbCrLf

        'PDF
        lText = lText & "  <OptionsPDFPrintStyle>" & m_optionsPDFPrintStyle & "</OptionsPDFPrintStyle>" & vbCrLf
        lText = lText & "  <OptionsPDFPageTypes>" & m_optionsPDFPageTypes & "</OptionsPDFPageTypes>" & vbCrLf
        lText = lText & "  <OptionsPDFPageFrom>" & m_optionsPDFPageFrom & "</OptionsPDFPageFrom>" & vbCrLf
        lText = lText & "  <OptionsPDFPageTo>" & m_optionsPDFPageTo & "</OptionsPDFPageTo>" & vbCrLf
        lText = lText & "  <OptionsPDFPageScaling>" & m_optionsPDFPageScaling & "</OptionsPDFPageScaling>" & vbCrLf
        lText = lText & "  <OptionsPDFPassword>" & XMLEncode(m_optionsPDFPassword) & "</OptionsPDFPassword>" & vbCrLf

        lText = lText & "  <OptionsPDFAutoCenterWanted>" & m_optionsPDFAutoCenterWanted & "</OptionsPDFAutoCenterWanted>" & vbCrLf

        lText = lText & "  <OptionsPDFAutoRotateWanted>" & m_optionsPDFAutoRotateWanted & "</OptionsPDFAutoRotateWanted>" & vbCrLf
        lText = lText & "  <OptionsPDFOffsetHardMarginsWanted>" & m_optionsPDFOffsetHardMarginsWanted & "</OptionsPDFOffsetHardMarginsWanted>" & vbCrLf
        lText = lText & "  <OptionsPDFItemsToRender>" & m_optionsPDFItemsToRender & "</OptionsPDFItemsToRender>" & vbCrLf
        lText = lText & "  <OptionsPDFImageColorMode>" & m_optionsPDFImageColorMode & "</OptionsPDFImageColorMode>" & vbCrLf
        lText = lText & "  <OptionsPDFReversePageOrderWanted>" & m_optionsPDFReversePageOrderWanted & "</OptionsPDFReversePageOrderWanted>" & vbCrLf

        'HTML
        lText = lText & "  <OptionsHTMLPrintMethod>" & m_optionsHTMLPrintMethod & "</OptionsHTMLPrintMethod>" & vbCrLf

        'Images
        lText = lText & "  <OptionsImagePageTypes>" & m_optionsImagePageTypes & "</OptionsImagePageTypes>" & vbCrLf
        lText = lText & "  <OptionsImagePageFrom>" & m_optionsImagePageFrom & "</OptionsImagePageFrom>" & vbCrLf
        lText = lText & "  <OptionsImagePageTo>" & m_optionsImagePageTo & "</OptionsImagePageTo>" & vbCrLf
        lText = lText & "  <OptionsImageAutoRotateWanted>" & m_optionsImageAutoRotateWanted & "</OptionsImageAutoRotateWanted>" & vbCrLf
        lText = lText & "  <OptionsImageOffsetHardMarginsWanted>" & m_optionsImageOffsetHardMarginsWanted & "</OptionsImageOffsetHardMarginsWanted>" & vbCrLf
        lText = lText & "  <OptionsImagePagePositionHorizontal>" & m_optionsImagePagePositionHorizontal & "</OptionsImagePagePositionHorizontal>" & vbCrLf
        lText = lText & "  <OptionsImagePagePositionVertical>" & m_optionsImagePagePositionVertical & "</OptionsImagePagePositionVertical>" & vbCrLf
        lText = lText & "  <OptionsImagePageScaling>" & m_optionsImagePageScaling & "</OptionsImagePageScaling>" & vbCrLf

        lText = lText & "  <OptionsAlwaysUseTheDefaultPrinterWanted>" & m_optionsAlwaysUseTheDefaultPrinterWanted & "</OptionsAlwaysUseTheDefaultPrinterWanted>" & vbCrLf
        ' The closing tag is followed by CRLF like every other line, so several rules can be
        ' concatenated directly.
        lText = lText & "</Rule>" & vbCrLf
        Return lText
houston:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrintProCRule.AsXML")
        Return lXML
    End Function


    ''' <summary>
    ''' Decides whether an email satisfies this rule. A disabled rule returns False at once, and
    ''' 'all emails' returns True without looking at the email. Otherwise each selected condition is
    ''' tested in turn (subject, To, sender name, sender address), and the first failure skips the
    ''' rest, so the conditions combine with AND. With no condition selected and 'all emails' off,
    ''' nothing clears the starting True, so every email matches.
    ''' </summary>
    Public Function IsAMatch(ByVal myRDOEmail As Redemption.RDOMail) As Boolean
        On Error GoTo houston
        ' The function name doubles as the running result, and each block below runs only while it
        ' is still True. If an error jumps to the handler, the function returns whatever this
        ' holds at that moment.
        IsAMatch = True
        If Not m_enabled Then
            Return False
        End If

        Dim lTempString As String
        If Not m_conditionTypeAllWanted Then
            If IsAMatch Then
                If m_conditionTypeSubjectWanted Then
                    lTempString = myRDOEmail.Subject
                    ' A zero result from YSUtil_CompareFilter is treated as no match and any other
                    ' value as a match, here and in every comparison below.
                    If YSUtil_CompareFilter(lTempString, m_conditionSubjectValue) = 0 Then IsAMatch = False
                    myRDOEmail.Subject = lTempString
                    WriteToLog("CRule.IsAMatch", "Comparing email subject: " & myRDOEmail.Subject & " vs " & m_conditionSubjectValue & ": " & CStr(IsAMatch))
                End If
            End If

            If IsAMatch Then
                If m_conditionTypeToWanted Then
                    WriteToLog("CRule.IsAMatch", "Looking for: " & m_conditionToValue)
                    Dim lRecipient As Redemption.RDORecipient
                    Dim lRecipients As Redemption.RDORecipients
                    lRecipients = myRDOEmail.Recipients
                    ' Recipients are read with indexes 1 through Count. An email with no
                    ' recipients leaves lWasFound False and fails the To condition.
                    Dim lTotal As Integer = lRecipients.Count
                    Dim lIndex As Integer
                    Dim lWasFound As Boolean = False
                    For lIndex = 1 To lTotal
                        lRecipient = lRecipients.Item(lIndex)
                        WriteToLog("CRule.IsAMatch", "Comparing email To: " & lRecipient.Name & " [" & lRecipient.SMTPAddress & "]")
                        ' Each recipient is tested on display name first, then on SMTP address,
                        ' and the first hit on either ends the loop. For example, a recipient
                        ' whose name does not match but whose SMTP address does still satisfies
                        ' the condition.
                        If YSUtil_CompareFilter(lRecipient.Name, m_conditionToValue) <> 0 Then
                            lWasFound = True
                            Exit For
                        End If
                        lTempString = lRecipient.SMTPAddress
                        If YSUtil_CompareFilter(lTempString, m_conditionToValue) <> 0 Then
                            lWasFound = True
                            Exit For
                        End If
                        lRecipient = Nothing
                    Next
                    WriteToLog("CRule.IsAMatch", "Found it: " & CStr(lWasFound))
                    ' The To result replaces IsAMatch outright. This block is reached only while
                    ' IsAMatch is True, so only a miss changes it.
                    If lWasFound Then
                        'Happy; do nothing
                        IsAMatch = True
                    Else
                        'Not on To list so continue looking
                        IsAMatch = False
                    End If
                    lRecipients = Nothing
                End If
            End If

            If IsAMatch Then
                If m_conditionTypeSenderNameWanted Then
                    lTempString = myRDOEmail.SenderName
                    If YSUtil_CompareFilter(lTempString, m_conditionSenderNameValue) = 0 Then IsAMatch = False
                    myRDOEmail.SenderName = lTempString
                    WriteToLog("CRule.IsAMatch", "Comparing email senderName: " & myRDOEmail.SenderName & " vs " & m_conditionSenderNameValue & ": " & CStr(IsAMatch))
                End If
            End If

            If IsAMatch Then
                If m_conditionTypeSenderAddressWanted Then
                    ' Prefers the SMTP address of the sender's address entry. When Redemption
                    ' returns no Sender object, it falls back to the email's SenderEmailAddress.
                    Dim lSender As Redemption.RDOAddressEntry
                    lSender = myRDOEmail.Sender
                    If lSender IsNot Nothing Then
                        lTempString = lSender.SMTPAddress
                        If YSUtil_CompareFilter(lTempString, m_conditionSenderAddressValue) = 0 Then IsAMatch = False
                        WriteToLog("CRule.IsAMatch", "Comparing email SMTPAddress: " & lSender.SMTPAddress & " vs " & m_conditionSenderAddressValue & ": " & CStr(IsAMatch))
                        lSender = Nothing
                    Else
                        lTempString = myRDOEmail.SenderEmailAddress
                        If YSUtil_CompareFilter(lTempString, m_conditionSenderAddressValue) = 0 Then IsAMatch = False
                        myRDOEmail.SenderEmailAddress = lTempString
                        WriteToLog("CRule.IsAMatch", "Comparing email senderAddress: " & myRDOEmail.SenderEmailAddress & " vs " & m_conditionSenderAddressValue & ": " & CStr(IsAMatch))
                    End If
                End If
            End If
        End If

        Return IsAMatch
' Reports the error. End Function then returns the current value of IsAMatch, which is True if
' every test completed before the failure passed.
houston:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrintPro.CRule.IsAMatch")
    End Function

    ''' <summary>
    ''' Returns True when the given folder is one of the rule's monitored folders. A folder matches
    ''' when RDOSession.CompareEntryIDs accepts its entry ID and its store ID string is exactly
    ''' equal. A Nothing folder returns True, and an empty monitored list returns False for any real
    ''' folder.
    ''' </summary>
    Public Function IsAMonitoredFolder(ByVal myRDOSession As Redemption.RDOSession, ByVal myFolder As COutlookFolder) As Boolean
        On Error GoTo houston
        IsAMonitoredFolder = True
        Dim lFolder As COutlookFolder
        Dim lIdx As Integer
        If myFolder IsNot Nothing Then
            ' The default flips to False only once a real folder is supplied, which is why Nothing
            ' ends up counted as monitored.
            IsAMonitoredFolder = False
            For lIdx = 0 To m_monitoredFoldersList.Count - 1
                lFolder = m_monitoredFoldersList.Item(lIdx)
                ' VB's And does not short-circuit, so CompareEntryIDs runs even when the store IDs
                ' differ.
                If myRDOSession.CompareEntryIDs(lFolder.EntryId, myFolder.EntryId) And lFolder.StoreId = myFolder.StoreId Then
                    IsAMonitoredFolder = True
                    Exit For
                End If
            Next
        End If

        Return IsAMonitoredFolder
houston:
        ' An error inside the loop returns False, because the result was set to False before the
        ' loop began.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AutoPrintPro.CRule.IsAMonitoredFolder")
    End Function

#Region " Printer Processing "
    ''' <summary>
    ''' The print job for the current Print call, shared with DoWork on the worker thread. It is
    ''' replaced at the start of each call and disposed at the end.
    ''' </summary>
    Private WithEvents _ProcessPrint As CPrintItem
    ''' <summary>
    ''' Handshake flag between the two threads. Print sets it before starting the worker and waits
    ''' while it is True, and DoWork clears it when the attempt ends, whether or not it threw.
    ''' </summary>
    Private _ProcessBusy As Boolean
    ''' <summary>
    ''' Prints one email under this rule and then applies the follow-up actions. Printing runs in
    ''' CPrintItem on a separate thread while this thread pumps messages every 100 ms. The
    ''' ProcessInfo result then picks a branch: success with output updates categories, read state
    ''' and folder; failure adds the failure category and marks the email unread; success with
    ''' nothing printed changes nothing. Returns ProcessInfo.Success, or False without printing for
    ''' a disabled rule.
    ''' </summary>
    Public Function Print(ByVal rdoSession As RDOSession, ByVal olApp As Outlook.Application, ByVal langStrings As Dictionary(Of String, String), ByVal myRDOEmail As Redemption.RDOMail) As Boolean
        On Error GoTo houston
        Dim lResult As Boolean

        If Not m_enabled Then
            lResult = False
            Return lResult
        End If
        WriteToLog("Print", "Submitting " & myRDOEmail.MessageClass & " with subject " & myRDOEmail.Subject & " for printing with rule " & m_ruleId)

        Dim lMarkEmailCategoryValue As String
        Dim lMarkAsReadWanted As Boolean
        Dim lMoveToFolderWanted As Boolean
        Dim lDestinationFolder As RDOFolder
        Dim lRDODestinationFolder As RDOFolder2
        Dim lMoveToFolder As COutlookFolder
        ' Records the last step reached and is quoted in the error message, so each stage sets a
        ' distinct value.
        Dim lLineCount As Integer = 4

        lResult = False
        _ProcessPrint = New CPrintItem
        _ProcessPrint.ProcessInfo.RdoSession = rdoSession
        _ProcessPrint.ProcessInfo.RDOMail = myRDOEmail
        ' Passing the rule itself gives the print job access to all of its settings.
        _ProcessPrint.ProcessInfo.Rule = Me
        _ProcessPrint.ProcessInfo.LangStrings = langStrings
        _ProcessPrint.ProcessInfo.olApp = olApp
        ' Always False here, so for calls made through Print, DoWork takes the PrintItem path.
        _ProcessPrint.ProcessInfo.PrintPDF = False
        _ProcessPrint.ProcessInfo.PrintEverything = False
        _ProcessBusy = True
        ' The print runs off this thread. The loop below services the message queue through
        ' DoEvents and exits only once DoWork clears _ProcessBusy.
        Dim lThread As New Threading.Thread(AddressOf DoWork)
        lThread.Start()

        While _ProcessBusy
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(100)
        End While
        WriteToLog("Print", "Successfully printed: " & _ProcessPrint.ProcessInfo.Success)
        ' HasPrinted separates 'printed something' from 'succeeded without printing'; the latter
        ' falls to the last branch below.
        If _ProcessPrint.ProcessInfo.success And _ProcessPrint.ProcessInfo.HasPrinted Then
            'All has gone well so mark the email as "Printed" and remove the failed to print category if it's there

            lLineCount = 6
            ' The last-used date and dirty flag change only on this path.
            m_dateLastUsed = Now
            m_isDirty = True

            'Let's remove any failure category items
            lLineCount = 8
            ' Removes a failure category left by an earlier failed attempt, using a substring
            ' test. With 'Failed' as the category, 'Printed;Failed;Urgent' becomes
            ' 'Printed;Urgent'. 'Printed;Failed' contains no 'Failed;', so the second replace
            ' applies and it becomes 'Printed;'.
            lMarkEmailCategoryValue = m_settingsSetCategoryWhenFailureToPrint
            If lMarkEmailCategoryValue <> "(none)" Then
                If lMarkEmailCategoryValue <> "" Then
                    lLineCount = 80
                    Dim lCategoryString As String = myRDOEmail.Categories
                    ' A Nothing value is replaced by an empty string so that Contains has an
                    ' object to run on.
                    If lCategoryString Is Nothing Then lCategoryString = ""
                    lLineCount = 82
                    If lCategoryString.Contains(lMarkEmailCategoryValue) Then
                        lLineCount = 84
                        If lCategoryString.Contains(lMarkEmailCategoryValue & ";") Then
                            lLineCount = 86
                            myRDOEmail.Categories = lCategoryString.Replace(lMarkEmailCategoryValue & ";", "")
                        Else
                            lLineCount = 88
                            myRDOEmail.Categories = lCategoryString.Replace(lMarkEmailCategoryValue, "")
                        End If
                    End If

                End If
            End If


            lLineCount = 10
            lMarkEmailCategoryValue = m_settingsSetCategoryWhenSuccessfullyPrinted
            WriteToLog("Print", "MarkEmailCategoryValue: " & lMarkEmailCategoryValue)
            ' "(none)" or an empty value means leave the categories alone. Any other value is appended
            ' after a semicolon, or set on its own when the email has no categories.
            If lMarkEmailCategoryValue <> "(none)" And lMarkEmailCategoryValue <> "" Then
                If myRDOEmail.Categories = "" Then
                    myRDOEmail.Categories = lMarkEmailCategoryValue
                Else
                    myRDOEmail.Categories = myRDOEmail.Categories & ";" & lMarkEmailCategoryValue
                End If
            End If

            lLineCount = 12
            lMarkAsReadWanted = m_optionsMarkEmailAsReadWanted
            WriteToLog("Print", "MarkAsReadWanted: " & CStr(lMarkAsReadWanted))
            ' From here on this path no longer jumps to houston. Each failing statement is skipped
            ' and execution carries on, so a failed Save or move does not stop the remaining
            ' steps, and lLineCount is not reported for them.
            On Error Resume Next
            If lMarkAsReadWanted Then
                WriteToLog("Print", "Setting email to 'Read'")
                ' This Save also persists the category changes made above, since no earlier step
                ' on this path saves the email.
                myRDOEmail.UnRead = False
                myRDOEmail.Save()
            Else
                WriteToLog("Print", "Setting email to 'Unread'")
                ' With the option off, the email is set to unread and saved rather than left as it
                ' was.
                myRDOEmail.UnRead = True
                myRDOEmail.Save()
            End If

            lLineCount = 14
            lMoveToFolderWanted = m_optionsMoveToFolderWanted
            WriteToLog("Print", "MoveToFolderWanted: " & CStr(lMoveToFolderWanted))
            If lMoveToFolderWanted Then
                ' Rebuilds the destination from the stored entry and store IDs, and the name is
                ' used only in the warnings below.
                lMoveToFolder = New COutlookFolder
                lMoveToFolder.EntryId = m_optionsMoveToFolderEntryId
                lMoveToFolder.StoreId = m_optionsMoveToFolderStoreId
                lMoveToFolder.Name = m_optionsMoveToFolderName
                lDestinationFolder = lMoveToFolder.FetchRDOFolder(rdoSession)
                If lDestinationFolder Is Nothing Then
                    YSUtil_MsgBox("Error occurred trying to create destination folder: " & m_optionsMoveToFolderName, MsgBoxResult.Ok, "AutoPrintPro.CRule.Print")
                    MsgBox("Warning: Could not obtain destination folder " & m_optionsMoveToFolderName, MsgBoxStyle.OkOnly, "Auto Print Pro")
                Else
                    lRDODestinationFolder = lDestinationFolder
                    ' The move comes after the Save, so the category and read-state changes are
                    ' already on the email when it moves.
                    MoveTheEmail(myRDOEmail, lRDODestinationFolder)
                    lRDODestinationFolder = Nothing
                End If
                lDestinationFolder = Nothing
                lMoveToFolder = Nothing
            End If
        Else
            If Not _ProcessPrint.ProcessInfo.success Then
                'Failed to print for some reason so 
                lLineCount = 20
                lMarkEmailCategoryValue = m_settingsSetCategoryWhenFailureToPrint
                If lMarkEmailCategoryValue <> "(none)" Then
                    If lMarkEmailCategoryValue <> "" Then
                        WriteToLog("Print", "MarkEmailCategoryValue: " & lMarkEmailCategoryValue & "; Current categories: " & myRDOEmail.Categories)
                        ' Appended after a semicolon, or set alone when the email has no
                        ' categories. No check is made for the category already being present.
                        If myRDOEmail.Categories <> "" Then
                            myRDOEmail.Categories = myRDOEmail.Categories & ";" & lMarkEmailCategoryValue
                        Else
                            myRDOEmail.Categories = lMarkEmailCategoryValue
                        End If
                        ' This path saves straight after the category change, still under the
                        ' houston handler, so a failing Save reports line count 20.
                        myRDOEmail.Save()
                    End If
                End If
                lLineCount = 22
                'We also want to mark the email as "Unread" because it didn't print
                If Not myRDOEmail.UnRead Then
                    WriteToLog("Print", "Failed to print so setting email to 'Unread'")
                    myRDOEmail.UnRead = True
                    myRDOEmail.Save()
                End If

            ElseIf _ProcessPrint.ProcessInfo.success And Not _ProcessPrint.ProcessInfo.HasPrinted Then
                WriteToLog("Print", "Email did not pass filters")
                'Email is successful but no printing took place, maybe it didn't pass filters
                'Do nothing in this case
            End If
            lLineCount = 24
        End If
        ' Success is read before the print job is disposed.
        lResult = _ProcessPrint.ProcessInfo.Success
        _ProcessPrint.Dispose()
        Return lResult

houston:
        ' Reached only from the failure and nothing-printed paths, or from steps before the On
        ' Error Resume Next. lResult is still False here unless the failure came from Dispose
        ' after it was set.
        YSUtil_MsgBox("Error occurred at line " & lLineCount & ".  Reason: " & Err.Description, , "AutoPrintPro.CRule.Print")
        Return lResult
    End Function

    ''' <summary>
    ''' Moves the email with RDOMail.Move. A Nothing folder is skipped but still returns True, and
    ''' an error shows a message and returns False.
    ''' </summary>
    Public Function MoveTheEmail(ByVal myRDOEmail As Redemption.RDOMail, ByVal destFolder As Redemption.RDOFolder2) As Boolean
        On Error GoTo houston
        ' Preset so that the error handler's Return yields False.
        MoveTheEmail = False

        If destFolder IsNot Nothing Then
            WriteToLog("MoveTheEmail", "Moving email to folder " & destFolder.FolderPath)
            myRDOEmail.Move(destFolder)
        End If
        Return True
houston:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrintPro.MoveTheEmail")
        Return MoveTheEmail
    End Function

    ''' <summary>
    ''' Runs on the worker thread started by Print and calls PrintPDF or PrintItem according to
    ''' ProcessInfo.PrintPDF. Exceptions are caught and reported so that the busy flag is still
    ''' cleared; without the catch, Print's wait loop would never end.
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
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "AutoPrintPro.DoPDFWork_1")
        End Try

        ' Must stay the last step, since Print reads ProcessInfo as soon as this turns False.
        _ProcessBusy = False
    End Sub


#End Region

End Class

End Namespace
