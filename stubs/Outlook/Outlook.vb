' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): a plain in-memory
' Outlook with one store. Class names are Outlook's type names, so TypeName gives "MailItem",
' "Explorer" and so on. Besides Outlook's own members, a host seeds and drives it with
' Items.AddFromFile (a message file into a folder, unread) and Explorer.CurrentFolder /
' AddToSelection / ClearSelection.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
    End Enum

    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Enum OlSaveAsType
        olMSG = 3
    End Enum

    ''' <summary>Outlook itself. A new Application opens a store owned by ownerName (default: the logged-on user).</summary>
    Public Class Application
        Private ReadOnly m_store As MailStore
        Private ReadOnly m_namespace As [NameSpace]
        Private ReadOnly m_explorer As Explorer
        Private ReadOnly m_languageSettings As New LanguageSettings()

        Public Sub New()
            Me.New(Environment.UserName)
        End Sub

        Public Sub New(ownerName As String)
            m_store = New MailStore("Mailbox", ownerName)
            m_namespace = New [NameSpace](m_store)
            m_explorer = New Explorer(m_store)
        End Sub

        Public ReadOnly Property Version As String
            Get
                Return "16.0.0.0"
            End Get
        End Property

        Public Function GetNamespace(Type As String) As [NameSpace]
            If Not String.Equals(Type, "MAPI", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Only the MAPI namespace is supported.")
            End If
            Return m_namespace
        End Function

        ''' <summary>The one explorer, showing the Inbox until CurrentFolder is set.</summary>
        Public Function ActiveExplorer() As Explorer
            Return m_explorer
        End Function

        ''' <summary>A new, unsent mail item whose folder is Drafts; it is filed there when saved.</summary>
        Public Function CreateItem(ItemType As OlItemType) As Object
            If ItemType <> OlItemType.olMailItem Then Throw New ArgumentException("Only mail items can be created.")
            Dim message As New MessageData(m_store)
            message.Folder = m_store.GetDefaultFolder(OlDefaultFolders.olFolderDrafts)
            Return New MailItem(message)
        End Function

        Public ReadOnly Property LanguageSettings As LanguageSettings
            Get
                Return m_languageSettings
            End Get
        End Property
    End Class

    ''' <summary>Outlook's language settings: this Outlook is the English (United States) build.</summary>
    Public Class LanguageSettings
        Public ReadOnly Property LanguageID(Id As MsoAppLanguageID) As Integer
            Get
                Return 1033
            End Get
        End Property
    End Class

    ''' <summary>The MAPI namespace: the store's folders and lookups.</summary>
    Public Class [NameSpace]
        Private ReadOnly m_store As MailStore

        Friend Sub New(store As MailStore)
            m_store = store
        End Sub

        ''' <summary>The logged-on store; handing it to RDOSession.MAPIOBJECT joins Redemption to it.</summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return m_store
            End Get
        End Property

        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            Return New Folder(m_store.GetDefaultFolder(FolderType))
        End Function

        ''' <summary>The top of the folder tree: the store's root folder (named after the store).</summary>
        Public ReadOnly Property Folders As Folders
            Get
                Return New Folders(m_store, Nothing)
            End Get
        End Property

        ''' <summary>Raises when no folder has this entry id (in this store, when a store id is given).</summary>
        Public Function GetFolderFromID(EntryIDFolder As String, Optional EntryIDStore As Object = Nothing) As MAPIFolder
            Dim storeId As String = Nothing
            If EntryIDStore IsNot Nothing AndAlso Not TypeOf EntryIDStore Is System.Reflection.Missing Then storeId = CStr(EntryIDStore)
            Dim folder As FolderData = m_store.FindFolder(EntryIDFolder, storeId)
            If folder Is Nothing Then Throw New ArgumentException("The operation failed. An object could not be found.")
            Return New Folder(folder)
        End Function
    End Class

    ''' <summary>A folder. Every folder object is a Folder, which code may also hold as a MAPIFolder.</summary>
    Public Class MAPIFolder
        Friend ReadOnly Data As FolderData

        Friend Sub New(data As FolderData)
            Me.Data = data
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Data.Name
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return Data.EntryID
            End Get
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return Data.Store.StoreID
            End Get
        End Property

        Public ReadOnly Property FolderPath As String
            Get
                Return Data.Path
            End Get
        End Property

        Public ReadOnly Property FullFolderPath As String
            Get
                Return Data.Path
            End Get
        End Property

        Public ReadOnly Property Items As Items
            Get
                Return New Items(Data)
            End Get
        End Property

        Public ReadOnly Property Folders As Folders
            Get
                Return New Folders(Data.Store, Data)
            End Get
        End Property
    End Class

    Public Class Folder
        Inherits MAPIFolder

        Friend Sub New(data As FolderData)
            MyBase.New(data)
        End Sub
    End Class

    ''' <summary>The subfolders of a folder, or (with no parent) the store's root folder.</summary>
    Public Class Folders
        Private ReadOnly m_store As MailStore
        Private ReadOnly m_parent As FolderData

        Friend Sub New(store As MailStore, parent As FolderData)
            m_store = store
            m_parent = parent
        End Sub

        Private ReadOnly Property List As List(Of FolderData)
            Get
                If m_parent Is Nothing Then Return New List(Of FolderData) From {m_store.Root}
                Return m_parent.Children
            End Get
        End Property

        ''' <summary>By name (without case) or 1-based index; raises when there is no such folder.</summary>
        Default Public ReadOnly Property Item(Index As Object) As MAPIFolder
            Get
                Dim found As FolderData = Nothing
                If TypeOf Index Is String Then
                    For Each candidate As FolderData In List
                        If String.Equals(candidate.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then
                            found = candidate
                            Exit For
                        End If
                    Next
                ElseIf CInt(Index) >= 1 AndAlso CInt(Index) <= List.Count Then
                    found = List(CInt(Index) - 1)
                End If
                If found Is Nothing Then Throw New ArgumentException("The attempted operation failed. An object could not be found.")
                Return New Folder(found)
            End Get
        End Property

        ''' <summary>Adds a subfolder; a new store cannot be added here, so at the top this raises.</summary>
        Public Function Add(Name As String) As MAPIFolder
            If m_parent Is Nothing Then Throw New InvalidOperationException("Cannot create a folder at the top of the folder list.")
            Return New Folder(m_parent.AddFolder(Name))
        End Function
    End Class

    ''' <summary>The messages of a folder, 1-based, in the order they were filed.</summary>
    Public Class Items
        Private ReadOnly m_folder As FolderData

        Friend Sub New(folder As FolderData)
            m_folder = folder
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_folder.Messages.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return New MailItem(m_folder.MessageAt(CInt(Index)))
            End Get
        End Property

        ''' <summary>
        ''' Seeds the folder: reads a message file (.msg as Outlook MSG, anything else as an .eml
        ''' MIME file), files it here as a received, unread, saved mail and returns it.
        ''' </summary>
        Public Function AddFromFile(Path As String) As MailItem
            Dim message As New MessageData(m_folder.Store)
            If System.IO.Path.GetExtension(Path).Equals(".msg", StringComparison.OrdinalIgnoreCase) Then
                MessageFiles.Import(message, Path, OlSaveAsType.olMSG)
            Else
                MessageFiles.Import(message, Path, MessageFiles.ImportEml)
            End If
            message.UnRead = True
            message.Sent = True
            m_folder.AddMessage(message)
            message.Saved = True
            Return New MailItem(message)
        End Function
    End Class

    ''' <summary>The explorer: the folder shown and the items selected in it.</summary>
    Public Class Explorer
        Private m_currentFolder As MAPIFolder
        Private ReadOnly m_selection As New Selection()

        Friend Sub New(store As MailStore)
            m_currentFolder = New Folder(store.GetDefaultFolder(OlDefaultFolders.olFolderInbox))
        End Sub

        ''' <summary>The folder shown; setting it shows another folder and clears the selection.</summary>
        Public Property CurrentFolder As MAPIFolder
            Get
                Return m_currentFolder
            End Get
            Set(value As MAPIFolder)
                m_currentFolder = value
                m_selection.List.Clear()
            End Set
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return m_selection
            End Get
        End Property

        ''' <summary>Selects an item of the current folder.</summary>
        Public Sub AddToSelection(Item As Object)
            Dim mail As MailItem = DirectCast(Item, MailItem)
            If mail.Data.Stored.Folder IsNot m_currentFolder.Data Then
                Throw New InvalidOperationException("The item is not in the current folder.")
            End If
            m_selection.List.Add(mail)
        End Sub

        Public Sub ClearSelection()
            m_selection.List.Clear()
        End Sub
    End Class

    ''' <summary>The selected items, 1-based.</summary>
    Public Class Selection
        Friend ReadOnly List As New List(Of Object)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return List(CInt(Index) - 1)
            End Get
        End Property
    End Class

    ''' <summary>An inspector window; nothing here opens one.</summary>
    Public Class Inspector
    End Class

    ''' <summary>A mail item: Outlook's view of a message of the store.</summary>
    Public Class MailItem
        Friend ReadOnly Data As MessageData

        Friend Sub New(data As MessageData)
            Me.Data = data
        End Sub

        Public Property Subject As String
            Get
                Return Data.Subject
            End Get
            Set(value As String)
                Data.Subject = value
                Data.Stored.Saved = False
            End Set
        End Property

        Public ReadOnly Property ReceivedTime As Date
            Get
                Return Data.ReceivedTime
            End Get
        End Property

        ''' <summary>Empty until the item is saved.</summary>
        Public ReadOnly Property EntryID As String
            Get
                Return Data.Stored.EntryID
            End Get
        End Property

        Public ReadOnly Property Saved As Boolean
            Get
                Return Data.Stored.Saved
            End Get
        End Property

        Public ReadOnly Property Sent As Boolean
            Get
                Return Data.Stored.Sent
            End Get
        End Property

        Public ReadOnly Property Submitted As Boolean
            Get
                Return Data.Stored.Submitted
            End Get
        End Property

        Public ReadOnly Property MessageClass As String
            Get
                Return Data.MessageClass
            End Get
        End Property

        Public Property UnRead As Boolean
            Get
                Return Data.Stored.UnRead
            End Get
            Set(value As Boolean)
                Data.Stored.UnRead = value
            End Set
        End Property

        Public Property Categories As String
            Get
                Return Data.CategoryText
            End Get
            Set(value As String)
                Data.CategoryText = value
            End Set
        End Property

        Public ReadOnly Property Attachments As Attachments
            Get
                Return New Attachments(Data)
            End Get
        End Property

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Return New PropertyAccessor(Data)
            End Get
        End Property

        Public Sub Save()
            Data.Save()
        End Sub
    End Class

    Public Class Attachments
        Private ReadOnly m_message As MessageData

        Friend Sub New(message As MessageData)
            m_message = message
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_message.Attachments.Count
            End Get
        End Property
    End Class

    ''' <summary>Reads MAPI properties of an item by their proptag schema name.</summary>
    Public Class PropertyAccessor
        Private Const PR_PRIVATE_FLAGS As String = "http://schemas.microsoft.com/mapi/proptag/0x6E010003"
        Private ReadOnly m_message As MessageData

        Friend Sub New(message As MessageData)
            m_message = message
        End Sub

        Public Function GetProperty(SchemaName As String) As Object
            If String.Equals(SchemaName, PR_PRIVATE_FLAGS, StringComparison.OrdinalIgnoreCase) Then
                Return m_message.PrivateFlags
            End If
            Throw New ArgumentException("The property """ & SchemaName & """ is unknown or cannot be found.")
        End Function
    End Class

End Namespace
