' Stand-in for Microsoft.Office.Interop.Word (the Word host program): the application, its
' options, WordBasic's FilePrintSetup and the Documents collection.
Imports Microsoft.Win32
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Word
    ''' <summary>A Word instance. Documents opened through it print on its ActivePrinter.</summary>
    Public Class Application
        Private ReadOnly m_documents As New Documents(Me)
        Private ReadOnly m_options As New Options()
        Private ReadOnly m_wordBasic As New WordBasic(Me)
        Private m_activePrinter As String = ""

        Public Property AutomationSecurity As Microsoft.Office.Core.MsoAutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityLow
        Public Property DisplayAlerts As WdAlertLevel = WdAlertLevel.wdAlertsAll

        Public ReadOnly Property Version As String
            Get
                Return "16.0"
            End Get
        End Property

        Public ReadOnly Property Options As Options
            Get
                Return m_options
            End Get
        End Property

        Public ReadOnly Property Documents As Documents
            Get
                Return m_documents
            End Get
        End Property

        Public ReadOnly Property WordBasic As WordBasic
            Get
                Return m_wordBasic
            End Get
        End Property

        ''' <summary>The printer Word prints on: the one set here or by FilePrintSetup, else the default.</summary>
        Public Property ActivePrinter As String
            Get
                If m_activePrinter = "" Then Return DefaultPrinter()
                Return m_activePrinter
            End Get
            Set(value As String)
                m_activePrinter = value
            End Set
        End Property

        ''' <summary>The printer set for this instance, "" for the default printer.</summary>
        Friend ReadOnly Property ChosenPrinter As String
            Get
                Return m_activePrinter
            End Get
        End Property

        Public Function InchesToPoints(Inches As Single) As Single
            Return Inches * 72
        End Function

        ''' <summary>Ends this Word instance: its open documents are closed without saving.</summary>
        Public Sub Quit(Optional SaveChanges As Object = Nothing, Optional OriginalFormat As Object = Nothing, Optional RouteDocument As Object = Nothing)
            m_documents.CloseAll()
        End Sub
    End Class

    ''' <summary>
    ''' The user's Word options. They outlive every Word instance: they are kept in the registry under
    ''' HKCU\Software\Microsoft\Office\16.0\Word\Options (1 or 0), and read as True when absent.
    ''' </summary>
    Public Class Options
        Private Const KeyPath As String = "Software\Microsoft\Office\16.0\Word\Options"

        Public Property CheckSpellingAsYouType As Boolean
            Get
                Return ReadOption("CheckSpellingAsYouType")
            End Get
            Set(value As Boolean)
                WriteOption("CheckSpellingAsYouType", value)
            End Set
        End Property

        Public Property CheckGrammarAsYouType As Boolean
            Get
                Return ReadOption("CheckGrammarAsYouType")
            End Get
            Set(value As Boolean)
                WriteOption("CheckGrammarAsYouType", value)
            End Set
        End Property

        Public Property CheckGrammarWithSpelling As Boolean
            Get
                Return ReadOption("CheckGrammarWithSpelling")
            End Get
            Set(value As Boolean)
                WriteOption("CheckGrammarWithSpelling", value)
            End Set
        End Property

        Private Function ReadOption(name As String) As Boolean
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyPath)
                If key Is Nothing Then Return True
                Dim value As Object = key.GetValue(name)
                If value Is Nothing Then Return True
                Return CInt(value) <> 0
            End Using
        End Function

        Private Sub WriteOption(name As String, value As Boolean)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyPath)
                key.SetValue(name, If(value, 1, 0), RegistryValueKind.DWord)
            End Using
        End Sub
    End Class

    ''' <summary>Word's WordBasic object: the one statement the module uses.</summary>
    Public Class WordBasic
        Private ReadOnly m_application As Application

        Friend Sub New(application As Application)
            m_application = application
        End Sub

        ''' <summary>
        ''' Chooses the printer this Word instance prints on. DoNotSetAsSysDefault:=1 leaves the system's
        ''' default printer as it is, which is all this stand-in does.
        ''' </summary>
        Public Sub FilePrintSetup(Optional Printer As Object = Nothing, Optional DoNotSetAsSysDefault As Object = Nothing)
            If IsGiven(Printer) Then m_application.ActivePrinter = CStr(Printer)
        End Sub
    End Class

    ''' <summary>The documents open in a Word instance.</summary>
    Public Class Documents
        Private ReadOnly m_application As Application
        Private ReadOnly m_list As New List(Of Document)

        Friend Sub New(application As Application)
            m_application = application
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        ''' <summary>Opens a file into a document holding its text (see DocumentReader for each type).</summary>
        Public Function Open(FileName As Object, Optional ConfirmConversions As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional AddToRecentFiles As Object = Nothing, Optional PasswordDocument As Object = Nothing,
                             Optional PasswordTemplate As Object = Nothing, Optional Revert As Object = Nothing,
                             Optional WritePasswordDocument As Object = Nothing, Optional WritePasswordTemplate As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Encoding As Object = Nothing, Optional Visible As Object = Nothing,
                             Optional OpenAndRepair As Object = Nothing, Optional DocumentDirection As Object = Nothing,
                             Optional NoEncodingDialog As Object = Nothing, Optional XMLTransform As Object = Nothing) As Document
            Dim path As String = CStr(FileName)
            If Not File.Exists(path) Then
                Throw New COMException("Sorry, we couldn't find your file. Was it moved, renamed, or deleted? (" & path & ")")
            End If
            Dim doc As New Document(m_application, path, DocumentReader.Read(path))
            m_list.Add(doc)
            Return doc
        End Function

        ''' <summary>Opens a file as Open does (this stand-in shows no repair dialog either way).</summary>
        Public Function OpenNoRepairDialog(FileName As Object, Optional ConfirmConversions As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional AddToRecentFiles As Object = Nothing, Optional PasswordDocument As Object = Nothing,
                             Optional PasswordTemplate As Object = Nothing, Optional Revert As Object = Nothing,
                             Optional WritePasswordDocument As Object = Nothing, Optional WritePasswordTemplate As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Encoding As Object = Nothing, Optional Visible As Object = Nothing,
                             Optional OpenAndRepair As Object = Nothing, Optional DocumentDirection As Object = Nothing,
                             Optional NoEncodingDialog As Object = Nothing, Optional XMLTransform As Object = Nothing) As Document
            Return Open(FileName)
        End Function

        Friend Sub Remove(doc As Document)
            m_list.Remove(doc)
        End Sub

        Friend Sub CloseAll()
            m_list.Clear()
        End Sub
    End Class
End Namespace
