' Stand-in for the add-in engine's interface library (ElnetoInterfaceEngine and HookLibrary): the contract
' between the engine, the host program that loads modules, and a module such as AutoPrintPro.
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine.EventSelectors
    Public Enum EventSelectorType
        itemEvent_New = 1
    End Enum
End Namespace

Namespace ElnetoInterfaceEngine
    ''' <summary>What the engine calls on a module.</summary>
    Public Interface IModuleAPI
        ReadOnly Property Key() As String
        ReadOnly Property RegistryName() As String
        ReadOnly Property FriendlyName() As String
        ReadOnly Property User() As String
        ReadOnly Property Version() As String
        Function YSStartup(ByRef Engine As Object) As Integer
        Function YSShutdown() As Integer
        Function YSSendMessage(ByRef theMessage As String) As String
        Function YSExplorerOpen(explorer As Outlook.Explorer) As Integer
        Function YSExplorerClose(explorer As Outlook.Explorer) As Integer
        Function YSExplorerActivate(explorer As Outlook.Explorer) As Integer
        Function YSExplorerDeactivate(explorer As Outlook.Explorer) As Integer
        Function YSInspectorOpen(inspector As Outlook.Inspector) As Integer
        Function YSInspectorClose(inspector As Outlook.Inspector) As Integer
        Function YSInspectorActivate(inspector As Outlook.Inspector) As Integer
        Function YSInspectorDeactivate(inspector As Outlook.Inspector) As Integer
        Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer
        Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
    End Interface

    ''' <summary>What a module calls on the engine.</summary>
    Public Interface IEngineAPI
        ReadOnly Property olApp() As Outlook.Application
        Sub WriteToLog(ByVal caller As Object, ByVal functionName As String, ByVal msg As String)
        Function YSAddButtonExplorer(ByVal caller As Object, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal toolTip As String, ByVal beginGroup As Boolean, ByVal explorer As Outlook.Explorer, ByVal tag As String, ByVal caption As String) As Integer
        Function YSSubscribeToItemEvent(ByVal caller As Object, ByVal selector As EventSelectors.EventSelectorType, ByVal folderEntryId As String, ByVal folderStoreId As String) As Integer
        Function YSSendMessageToModule(ByVal moduleName As String, ByVal message As String) As String
    End Interface

    ''' <summary>
    ''' The engine's side for a host program: it holds Outlook and records what modules tell it (buttons,
    ''' item subscriptions, queue messages, log lines), so the host can show them and raise the events.
    ''' </summary>
    Public Class CEngine
        Implements IEngineAPI

        Public Class Button
            Public Id As Integer
            Public Caption As String
            Public Tag As String
        End Class

        Public Class Subscription
            Public Selector As EventSelectors.EventSelectorType
            Public FolderEntryId As String
            Public FolderStoreId As String
        End Class

        Private ReadOnly m_olApp As Outlook.Application
        Public ReadOnly Buttons As New List(Of Button)
        Public ReadOnly Subscriptions As New List(Of Subscription)
        Public ReadOnly QueueMessages As New List(Of String)
        Public ReadOnly LogLines As New List(Of String)

        Public Sub New(olApp As Outlook.Application)
            m_olApp = olApp
        End Sub

        Public ReadOnly Property olApp() As Outlook.Application Implements IEngineAPI.olApp
            Get
                Return m_olApp
            End Get
        End Property

        Public Sub WriteToLog(caller As Object, functionName As String, msg As String) Implements IEngineAPI.WriteToLog
            SyncLock LogLines
                LogLines.Add(functionName & ": " & msg)
            End SyncLock
        End Sub

        Public Function YSAddButtonExplorer(caller As Object, buttonId As Integer, faceId As Integer, toolTip As String, beginGroup As Boolean, explorer As Outlook.Explorer, tag As String, caption As String) As Integer Implements IEngineAPI.YSAddButtonExplorer
            Buttons.Add(New Button With {.Id = buttonId, .Caption = caption, .Tag = tag})
            Return 0
        End Function

        Public Function YSSubscribeToItemEvent(caller As Object, selector As EventSelectors.EventSelectorType, folderEntryId As String, folderStoreId As String) As Integer Implements IEngineAPI.YSSubscribeToItemEvent
            Subscriptions.Add(New Subscription With {.Selector = selector, .FolderEntryId = folderEntryId, .FolderStoreId = folderStoreId})
            Return 0
        End Function

        Public Function YSSendMessageToModule(moduleName As String, message As String) As String Implements IEngineAPI.YSSendMessageToModule
            SyncLock QueueMessages
                QueueMessages.Add(moduleName & ": " & message)
            End SyncLock
            Return ""
        End Function
    End Class
End Namespace

Namespace HookLibrary
    ''' <summary>A hot key the engine hands to YSHotkeyAction.</summary>
    Public Class KeyStroke
    End Class
End Namespace
