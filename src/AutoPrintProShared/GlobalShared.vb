' Holds application-wide state and helpers shared by the print code: the engine and Redemption
' session references, fixed registry value names, rule and display strings, and a structure for
' Word option values. It also supplies minimal XML escaping and unescaping, a time-based request
' file name, a delete that checks its own result, and logging under the m_section source.
Option Strict On
Option Explicit On

Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports ElnetoShared

Namespace AutoPrintProShared
	Public Module GlobalShared

		''' <summary>
		''' Both references start as Nothing and hold no object until they are assigned.
		''' </summary>
		Public m_engine As ElnetoInterfaceEngine.IEngineAPI = Nothing
		Public m_rdoSession As Redemption.RDOSession = Nothing
		''' <summary>
		''' Starts as True, so folder-list checking is on until something clears it.
		''' </summary>
		Public m_CheckFolderList As Boolean = True
#Region "Constants"
#Region "Registry section"
		''' <summary>
		''' Serves both as the registry section for settings lookups and as the log section used by
		''' WriteToLog.
		''' </summary>
		Public Const m_section As String = "AutoPrintPro"
#End Region
#Region "Controls"
		Public Const m_friendlyName As String = "Auto Print Pro"
#End Region
#Region "Licensing constants"
		Public Const m_licensePDFOne As String = "YOUR-PDFONE-LICENSE-KEY"
		Public Const m_licenseDocumentStudio As String = "YOUR-DOCUMENTSTUDIO-LICENSE-KEY"
#End Region
#Region "Registry constants"
		Public Const m_prefPromptBeforeFolderPrintingWanted As String = "PromptBeforeFolderPrintingWanted"
		Public Const m_prefPrintEachEmailOnlyOnceWanted As String = "PrintEachEmailOnlyOnceWanted"
		Public Const m_prefTimerChecksEmailsWanted As String = "TimerChecksEmailsWanted"
		Public Const m_prefTimerChecksOccurEvery As String = "TimerChecksOccurEvery" 'in minutes
#Region "Header and footer related"
		Public Const m_headerStyleRecipientNamesOnly As String = "recipient names only (Outlook default)"
		Public Const m_headerStyleRecipientNamesAndEmailAddresses As String = "recipient names with email addresses"
#End Region
#End Region
#End Region
#Region "Layout related"
#Region "Rule name constants"
		Public Const m_ruleNamePrintUnreadItemsToolbarButton As String = "Print Unread Items (toolbar button)"
		Public Const m_ruleNameRetryPrintingToolbarButton As String = "Retry Printing (toolbar button)"
		Public Const m_ruleNameEmailPrintingToolbarButton As String = "Print Emails (toolbar button)"
		Public Const m_ruleNameBothPrintingToolbarButton As String = "Print Both (toolbar button)"
		Public Const m_ruleNameAttachmentsPrintingToolbarButton As String = "Print Attachments (toolbar button)"

		Public Const m_ruleNamePrintNowButton As String = "Print Now (options button)"

		Public Const m_ruleNamePrintNowMSG_EML_Button As String = "Print Now MSG And EML(options button)"

#End Region
#End Region
#Region "Operational constants"
		Public Const m_prefInitializeWanted As String = "InitializeWanted"

#End Region

		Function XMLEncode(ByVal expression As String) As String
			Dim stringWork As String = expression
			' Ampersands are escaped first. Doing them later would turn the &lt; and &gt; just
			' produced into &amp;lt; and &amp;gt;. Only these three characters are replaced, and
			' quotes pass through unchanged.
			stringWork = stringWork.Replace("&", "&amp;")
			stringWork = stringWork.Replace("<", "&lt;")
			stringWork = stringWork.Replace(">", "&gt;")
			Return stringWork
		End Function
		Function XMLDecode(ByVal expression As String) As String
			Dim stringWork As String = expression
			stringWork = stringWork.Replace("&lt;", "<")
			stringWork = stringWork.Replace("&gt;", ">")
			' &amp; is decoded last, so text such as &amp;lt; becomes the literal &lt; instead of
			' being decoded twice into <.
			stringWork = stringWork.Replace("&amp;", "&")
			Return stringWork
		End Function
		Function GetUniqueXMLFileName() As String
			' Ticks count 100-nanosecond intervals, so a value of 1234 gives
			' PrinterRequest_1234.xml. Distinct names depend on the calls reading different tick
			' values.
			Return "PrinterRequest_" & Convert.ToString(DateTime.Now.Ticks) & ".xml"
		End Function

		Function MyDeleteFile(ByVal myFileName As String) As Boolean
			' Errors from DeleteFile are suppressed. The file still existing afterwards is the
			' only sign of failure, and it is logged rather than raised.
			On Error Resume Next
			If My.Computer.FileSystem.FileExists(myFileName) = True Then
				My.Computer.FileSystem.DeleteFile(myFileName)
				Err.Clear()
				If My.Computer.FileSystem.FileExists(myFileName) = True Then
					WriteToLog("MyDeleteFile", "Failed to remove " & myFileName)
				End If
			End If
		End Function
		Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
			Dim myLog As New CLog
			' Every message goes under the m_section source, unlike the Files module's logger,
			' which takes the section from its caller.
			myLog.SaveMessage(m_section, functionName, msg)
			myLog = Nothing
		End Sub
#Region "Word Startup"
		''' <summary>Keep user selected Word Options</summary>
		''' <remarks></remarks>
		Public m_WordSetting As WordStartup = Nothing

#End Region ' Word Startup

		''' <summary>
		''' Structure of information about the Word Option values that affect our processing
		''' </summary>
		Public Structure WordStartup
			'Word Options
			Public wordAppAutomationSecurity As Integer
			Public wordAppDisplayAlerts As Integer
			Public wordAppOptionsCreateBackup As Boolean
			Public wordAppOptionsSaveInterval As Integer
			Public wordAppOptionsCheckSpellingAsYouType As Boolean
			Public wordAppOptionsCheckGrammarAsYouType As Boolean
			Public wordAppOptionsCheckGrammarWithSpelling As Boolean
		End Structure 'WordStartup

		''' <summary>
		''' Starts as an empty string rather than Nothing, so concatenation and comparisons work
		''' before it is filled.
		''' </summary>
		Public m_mailboxOwnerName As String = String.Empty
	End Module
End Namespace
