' Stand-in for the MAPI message store that Outlook and Redemption both work on: one in-memory
' store (its folders and messages) shared by the Outlook object model and the Redemption
' objects of this assembly, so that both see the same folders, messages and ids.
Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>The one message store: owner, root folder, default folders, ids.</summary>
    Friend Class MailStore
        Public ReadOnly StoreID As String
        Public ReadOnly Name As String
        Public ReadOnly OwnerName As String
        Public ReadOnly Root As FolderData
        Public ReadOnly DefaultFolders As New Dictionary(Of Integer, FolderData)
        Private ReadOnly m_folders As New Dictionary(Of String, FolderData)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_messages As New Dictionary(Of String, MessageData)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(storeName As String, ownerName As String)
            Me.StoreID = NewID()
            Me.Name = storeName
            Me.OwnerName = ownerName
            Root = New FolderData(Me, Nothing, storeName)
            m_folders.Add(Root.EntryID, Root)
            DefaultFolders.Add(OlDefaultFolders.olFolderInbox, Root.AddFolder("Inbox"))
            DefaultFolders.Add(OlDefaultFolders.olFolderDrafts, Root.AddFolder("Drafts"))
            DefaultFolders.Add(OlDefaultFolders.olFolderSentMail, Root.AddFolder("Sent Items"))
            DefaultFolders.Add(OlDefaultFolders.olFolderDeletedItems, Root.AddFolder("Deleted Items"))
        End Sub

        ''' <summary>A new entry id: a hex string.</summary>
        Public Shared Function NewID() As String
            Return "00000000" & Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        Public Sub Register(folder As FolderData)
            m_folders.Add(folder.EntryID, folder)
        End Sub

        Public Sub Register(message As MessageData)
            m_messages(message.EntryID) = message
        End Sub

        Public Function GetDefaultFolder(folderType As Integer) As FolderData
            If Not DefaultFolders.ContainsKey(folderType) Then
                Throw New ArgumentException("The store has no default folder of type " & folderType & ".")
            End If
            Return DefaultFolders(folderType)
        End Function

        ''' <summary>The folder with this entry id, or Nothing. A store id, when given, must be this store's.</summary>
        Public Function FindFolder(folderId As String, folderStoreId As String) As FolderData
            If folderId Is Nothing OrElse Not m_folders.ContainsKey(folderId) Then Return Nothing
            If Not String.IsNullOrEmpty(folderStoreId) AndAlso Not String.Equals(folderStoreId, Me.StoreID, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return m_folders(folderId)
        End Function

        ''' <summary>The message with this entry id that is still in a folder, or Nothing.</summary>
        Public Function FindMessage(messageId As String) As MessageData
            If messageId Is Nothing OrElse Not m_messages.ContainsKey(messageId) Then Return Nothing
            Dim message As MessageData = m_messages(messageId)
            If message.Folder Is Nothing OrElse Not message.Folder.Messages.Contains(message) Then Return Nothing
            Return message
        End Function

        ''' <summary>The folder at a path of the form \\Store\Inbox\Sub (names compared without case), or Nothing.</summary>
        Public Function FindFolderByPath(path As String) As FolderData
            If String.IsNullOrEmpty(path) Then Return Nothing
            Dim names() As String = path.TrimStart("\"c).Split("\"c)
            If Not String.Equals(names(0), Name, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim folder As FolderData = Root
            For i As Integer = 1 To names.Length - 1
                If names(i) = "" Then Continue For
                folder = folder.FindChild(names(i).Replace("%2F", "/"))
                If folder Is Nothing Then Return Nothing
            Next
            Return folder
        End Function
    End Class

    ''' <summary>One folder of the store: name, id, subfolders and messages in their order.</summary>
    Friend Class FolderData
        Public ReadOnly Store As MailStore
        Public ReadOnly ParentFolder As FolderData
        Public ReadOnly Name As String
        Public ReadOnly EntryID As String
        Public ReadOnly Children As New List(Of FolderData)
        Public ReadOnly Messages As New List(Of MessageData)

        Public Sub New(store As MailStore, parentFolder As FolderData, name As String)
            Me.Store = store
            Me.ParentFolder = parentFolder
            Me.Name = name
            EntryID = MailStore.NewID()
        End Sub

        ''' <summary>\\Store\Inbox\Sub; a "/" in a name is written as %2F, as Outlook does.</summary>
        Public ReadOnly Property Path As String
            Get
                If ParentFolder Is Nothing Then Return "\\" & Name
                Return ParentFolder.Path & "\" & Name.Replace("/", "%2F")
            End Get
        End Property

        Public Function FindChild(childName As String) As FolderData
            For Each child As FolderData In Children
                If String.Equals(child.Name, childName, StringComparison.OrdinalIgnoreCase) Then Return child
            Next
            Return Nothing
        End Function

        Public Function AddFolder(childName As String) As FolderData
            If String.IsNullOrEmpty(childName) Then Throw New ArgumentException("A folder needs a name.")
            If FindChild(childName) IsNot Nothing Then
                Throw New InvalidOperationException("Cannot create the folder. A folder named '" & childName & "' already exists in '" & Name & "'.")
            End If
            Dim child As New FolderData(Store, Me, childName)
            Children.Add(child)
            If Store IsNot Nothing Then Store.Register(child)
            Return child
        End Function

        ''' <summary>The message at a 1-based position, as the Items collections of both views index it.</summary>
        Public Function MessageAt(position As Integer) As MessageData
            If position < 1 OrElse position > Messages.Count Then Throw New IndexOutOfRangeException("Array index out of bounds.")
            Return Messages(position - 1)
        End Function

        ''' <summary>Files the message here (out of any other folder); it gets an entry id if it has none.</summary>
        Public Sub AddMessage(message As MessageData)
            If message.Folder IsNot Nothing Then message.Folder.Messages.Remove(message)
            message.Folder = Me
            If message.EntryID = "" Then message.EntryID = MailStore.NewID()
            If Not Messages.Contains(message) Then Messages.Add(message)
            Store.Register(message)
        End Sub
    End Class

    ''' <summary>One recipient of a message; RecipientType 1 = To, 2 = Cc, 3 = Bcc (Outlook's values).</summary>
    Friend Class RecipientData
        Public Name As String = ""
        Public Address As String = ""
        Public RecipientType As Integer = 1
    End Class

    ''' <summary>One attachment of a message: its file name, bytes and how it is shown.</summary>
    Friend Class AttachmentData
        Public FileName As String = ""
        Public DisplayName As String = ""
        Public Data As Byte() = New Byte() {}
        Public ContentId As String = ""
        Public ContentType As String = "application/octet-stream"
        ''' <summary>True for an inline image that the HTML body shows by cid:.</summary>
        Public Hidden As Boolean
        ''' <summary>Outlook's attachment type: by value, embedded item or OLE.</summary>
        Public AttachmentType As Integer = Redemption.rdoAttachmentType.olByValue
    End Class

    ''' <summary>
    ''' One message. Outlook's MailItem and Redemption's RDOMail are two views of it, so a change
    ''' made through one is seen at once by the other. A message not yet saved has no entry id and
    ''' is not in its folder's list.
    ''' </summary>
    Friend Class MessageData
        Public Store As MailStore
        Public Folder As FolderData
        Public EntryID As String = ""
        Public Subject As String = ""
        Public SenderName As String = ""
        Public SenderEmailAddress As String = ""
        Public Recipients As New List(Of RecipientData)
        Public ReceivedTime As Date = Date.Now
        Public SentOn As Date = Date.Now
        Public Body As String = ""
        Public HTMLBody As String = ""
        Public MessageClass As String = "IPM.Note"
        Public Categories As New List(Of String)
        Public UnRead As Boolean
        Public Saved As Boolean
        Public Sent As Boolean
        Public Submitted As Boolean
        ''' <summary>PR_PRIVATE_FLAGS: 1 encrypted, 2 signed, 0 plain.</summary>
        Public PrivateFlags As Integer
        Public Attachments As New List(Of AttachmentData)
        ''' <summary>The message as MIME, kept for a signed or encrypted message.</summary>
        Public RawMime As Byte()
        ''' <summary>For a decrypted view: the stored message whose state (ids, folder, flags) it shares.</summary>
        Public Original As MessageData

        Public Sub New(store As MailStore)
            Me.Store = store
        End Sub

        ''' <summary>The message that holds the state: itself, or the original of a decrypted view.</summary>
        Public ReadOnly Property Stored As MessageData
            Get
                If Original IsNot Nothing Then Return Original
                Return Me
            End Get
        End Property

        ''' <summary>Categories as Outlook shows them: the names joined by ";".</summary>
        Public Property CategoryText As String
            Get
                Return String.Join(";", Stored.Categories)
            End Get
            Set(value As String)
                Dim names As New List(Of String)
                For Each part As String In If(value, "").Split(New Char() {";"c, ","c})
                    Dim categoryName As String = part.Trim()
                    If categoryName <> "" AndAlso Not names.Contains(categoryName, StringComparer.OrdinalIgnoreCase) Then names.Add(categoryName)
                Next
                Stored.Categories = names
                Stored.Saved = False
            End Set
        End Property

        ''' <summary>Keeps the message: files a new one into its folder and marks it saved.</summary>
        Public Sub Save()
            Dim message As MessageData = Stored
            If message.Folder IsNot Nothing Then message.Folder.AddMessage(message)
            message.Saved = True
        End Sub

        ''' <summary>Recipient names (or "Name &lt;address&gt;") of one type, joined by "; ".</summary>
        Public Function RecipientList(recipientType As Integer, withAddresses As Boolean) As String
            Dim names As New List(Of String)
            For Each recipient As RecipientData In Recipients
                If recipient.RecipientType = recipientType Then names.Add(NameText(recipient.Name, recipient.Address, withAddresses))
            Next
            Return String.Join("; ", names)
        End Function

        Public Shared Function NameText(name As String, address As String, withAddress As Boolean) As String
            If String.IsNullOrEmpty(name) OrElse String.Equals(name, address, StringComparison.OrdinalIgnoreCase) Then Return If(address, "")
            If withAddress AndAlso Not String.IsNullOrEmpty(address) Then Return name & " <" & address & ">"
            Return name
        End Function
    End Class

End Namespace
