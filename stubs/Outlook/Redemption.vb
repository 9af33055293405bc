' Stand-in for Redemption (the Outlook/MAPI library, ProgIds SSOutlook.*): RDO objects over the
' same in-memory store as the Outlook stand-in, with the same ids. Import, SaveAs and PrintOut
' do their work in MessageFiles.vb.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Outlook

Namespace Redemption

    Public Enum rdoSaveAsType
        olHTML = 5
        olMHTML = 10
        olMHTMLWithAddresses = 1040
        olMHTMLNoHeaders = 1041
    End Enum

    Public Enum rdoDefaultFolders
        olFolderDeletedItems = 3
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
    End Enum

    Public Enum rdoAttachmentType
        olByValue = 1
        olEmbeddeditem = 5
        olOLE = 6
    End Enum

    Public Enum TxStoreKind
        skUnknown = 0
        skPstAnsi = 1
        skPstUnicode = 2
        skPrimaryExchangeMailbox = 3
        skPublicFolders = 4
        skDelegateExchangeMailbox = 5
    End Enum

    ''' <summary>A Redemption session; it works once MAPIOBJECT has joined it to Outlook's store.</summary>
    <ProgId("SSOutlook.SSRDOSession")>
    Public Class RDOSession
        Private m_store As MailStore

        Private ReadOnly Property Store As MailStore
            Get
                If m_store Is Nothing Then Throw New InvalidOperationException("The session is not logged on: set MAPIOBJECT first.")
                Return m_store
            End Get
        End Property

        ''' <summary>Set to Outlook's NameSpace.MAPIOBJECT to share its store.</summary>
        Public Property MAPIOBJECT As Object
            Get
                Return m_store
            End Get
            Set(value As Object)
                If Not TypeOf value Is MailStore Then Throw New ArgumentException("MAPIOBJECT must be an Outlook namespace's MAPIOBJECT.")
                m_store = DirectCast(value, MailStore)
            End Set
        End Property

        ''' <summary>The folder with this entry id, or Nothing (also when the store id is another store's).</summary>
        Public Function GetFolderFromID(EntryIDFolder As String, Optional EntryIDStore As Object = Nothing) As RDOFolder
            Dim storeId As String = Nothing
            If EntryIDStore IsNot Nothing AndAlso Not TypeOf EntryIDStore Is System.Reflection.Missing Then storeId = CStr(EntryIDStore)
            Return RDOFolder.Wrap(Store.FindFolder(EntryIDFolder, storeId))
        End Function

        ''' <summary>The folder at a path like \\Mailbox\Inbox\Sub, or Nothing.</summary>
        Public Function GetFolderFromPath(Path As String) As RDOFolder
            Return RDOFolder.Wrap(Store.FindFolderByPath(Path))
        End Function

        Public Function GetDefaultFolder(FolderType As rdoDefaultFolders) As RDOFolder
            Return RDOFolder.Wrap(Store.GetDefaultFolder(FolderType))
        End Function

        ''' <summary>The message with this entry id, or Nothing.</summary>
        Public Function GetMessageFromID(EntryIDMessage As String) As RDOMail
            Dim message As MessageData = Store.FindMessage(EntryIDMessage)
            If message Is Nothing Then Return Nothing
            Return New RDOMail(message)
        End Function

        ''' <summary>
        ''' The RDO view of an Outlook mail item. With UnwrapSecure and a signed or encrypted
        ''' message class, an RDOEncryptedMessage.
        ''' </summary>
        Public Function GetRDOObjectFromOutlookObject(OutlookObject As Object, Optional UnwrapSecure As Boolean = False) As Object
            If Not TypeOf OutlookObject Is MailItem Then Throw New ArgumentException("Only Outlook mail items have an RDO view here.")
            Dim message As MessageData = DirectCast(OutlookObject, MailItem).Data
            If UnwrapSecure AndAlso message.MessageClass.StartsWith("IPM.Note.SMIME", StringComparison.OrdinalIgnoreCase) Then
                Return New RDOEncryptedMessage(message)
            End If
            Return New RDOMail(message)
        End Function

        Public Function CompareEntryIDs(EntryID1 As String, EntryID2 As String) As Boolean
            Return String.Equals(EntryID1, EntryID2, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The store owner.</summary>
        Public ReadOnly Property CurrentUser As RDOAddressEntry
            Get
                Return New RDOAddressEntry(Store.OwnerName, "")
            End Get
        End Property
    End Class

    Public Class RDOAddressEntry
        Private ReadOnly m_name As String
        Private ReadOnly m_address As String

        Friend Sub New(name As String, address As String)
            m_name = name
            m_address = address
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property SMTPAddress As String
            Get
                Return m_address
            End Get
        End Property
    End Class

    ''' <summary>A store; the primary mailbox is an RDOExchangeMailboxStore.</summary>
    Public Class RDOStore
        Friend ReadOnly Data As MailStore

        Friend Sub New(data As MailStore)
            Me.Data = data
        End Sub

        Public ReadOnly Property StoreKind As TxStoreKind
            Get
                Return TxStoreKind.skPrimaryExchangeMailbox
            End Get
        End Property
    End Class

    Public Class RDOExchangeMailboxStore
        Inherits RDOStore

        Friend Sub New(data As MailStore)
            MyBase.New(data)
        End Sub

        Public ReadOnly Property Owner As RDOAddressEntry
            Get
                Return New RDOAddressEntry(Data.OwnerName, "")
            End Get
        End Property
    End Class

    ''' <summary>A folder. Every folder object is an RDOFolder2, which code may also hold as an RDOFolder.</summary>
    Public Class RDOFolder
        Friend ReadOnly Data As FolderData

        Friend Sub New(data As FolderData)
            Me.Data = data
        End Sub

        Friend Shared Function Wrap(data As FolderData) As RDOFolder
            If data Is Nothing Then Return Nothing
            Return New RDOFolder2(data)
        End Function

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

        Public ReadOnly Property Name As String
            Get
                Return Data.Name
            End Get
        End Property

        Public ReadOnly Property FolderPath As String
            Get
                Return Data.Path
            End Get
        End Property

        Public ReadOnly Property Items As RDOItems
            Get
                Return New RDOItems(Data)
            End Get
        End Property
    End Class

    Public Class RDOFolder2
        Inherits RDOFolder

        Friend Sub New(data As FolderData)
            MyBase.New(data)
        End Sub
    End Class

    ''' <summary>The messages of a folder, 1-based.</summary>
    Public Class RDOItems
        Private ReadOnly m_folder As FolderData

        Friend Sub New(folder As FolderData)
            m_folder = folder
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_folder.Messages.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As RDOMail
            Get
                Return New RDOMail(m_folder.MessageAt(CInt(Index)))
            End Get
        End Property
    End Class

    ''' <summary>Redemption's view of a message of the store (or of a message imported from a file).</summary>
    Public Class RDOMail
        Friend Data As MessageData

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

        Public Property SenderName As String
            Get
                Return Data.SenderName
            End Get
            Set(value As String)
                Data.SenderName = value
                Data.Stored.Saved = False
            End Set
        End Property

        Public Property SenderEmailAddress As String
            Get
                Return Data.SenderEmailAddress
            End Get
            Set(value As String)
                Data.SenderEmailAddress = value
                Data.Stored.Saved = False
            End Set
        End Property

        ''' <summary>The sender's address entry, or Nothing when the message names no sender.</summary>
        Public ReadOnly Property Sender As RDOAddressEntry
            Get
                If Data.SenderName = "" AndAlso Data.SenderEmailAddress = "" Then Return Nothing
                Return New RDOAddressEntry(Data.SenderName, Data.SenderEmailAddress)
            End Get
        End Property

        Public ReadOnly Property Recipients As RDORecipients
            Get
                Return New RDORecipients(Data)
            End Get
        End Property

        Public ReadOnly Property MessageClass As String
            Get
                Return Data.MessageClass
            End Get
        End Property

        Public Property Categories As String
            Get
                Return Data.CategoryText
            End Get
            Set(value As String)
                Data.CategoryText = value
            End Set
        End Property

        Public Property UnRead As Boolean
            Get
                Return Data.Stored.UnRead
            End Get
            Set(value As Boolean)
                Data.Stored.UnRead = value
            End Set
        End Property

        ''' <summary>Outlook's body format: 1 plain text, 2 HTML.</summary>
        Public ReadOnly Property BodyFormat As Integer
            Get
                If Data.HTMLBody <> "" Then Return 2
                Return 1
            End Get
        End Property

        ''' <summary>The folder of the message, or Nothing for a message in no folder.</summary>
        Public ReadOnly Property Parent As RDOFolder
            Get
                Return RDOFolder.Wrap(Data.Stored.Folder)
            End Get
        End Property

        Public ReadOnly Property Store As RDOStore
            Get
                Return New RDOExchangeMailboxStore(Data.Stored.Store)
            End Get
        End Property

        Public ReadOnly Property Attachments As RDOAttachments
            Get
                Return New RDOAttachments(Data)
            End Get
        End Property

        ''' <summary>Keeps the message (a new one is filed into its folder).</summary>
        Public Sub Save()
            Data.Save()
        End Sub

        ''' <summary>Moves the message to another folder and returns it there.</summary>
        Public Function Move(DestFolder As RDOFolder) As RDOMail
            DestFolder.Data.AddMessage(Data.Stored)
            Return Me
        End Function

        ''' <summary>Replaces the content with a message file: 3 (olMSG) an MSG file, 1024 an EML file, 1025 a TNEF file.</summary>
        Public Sub Import(Path As String, Type As Integer)
            MessageFiles.Import(Data, Path, Type)
            Data.Stored.Saved = False
        End Sub

        ''' <summary>Writes the message as MHTML (with names, with addresses, or no header block) or HTML.</summary>
        Public Sub SaveAs(Path As String, Type As rdoSaveAsType)
            MessageFiles.SaveAs(Data, Path, Type)
        End Sub

        ''' <summary>Prints the message's header lines and text on the default printer.</summary>
        Public Sub PrintOut()
            MessageFiles.PrintOut(Data)
        End Sub
    End Class

    ''' <summary>A signed or encrypted message.</summary>
    Public Class RDOEncryptedMessage
        Inherits RDOMail

        Friend Sub New(data As MessageData)
            MyBase.New(data)
        End Sub

        ''' <summary>
        ''' For a signed message, its signed content as a message (sharing the original's folder,
        ''' id and flags). An encrypted message cannot be opened here: there is no key.
        ''' </summary>
        Public Function GetDecryptedMessage() As RDOMail
            Return New RDOMail(MessageFiles.ReadSignedContent(Data))
        End Function
    End Class

    ''' <summary>Redemption's safe wrapper around an Outlook item; Item joins it to the item's message.</summary>
    <ProgId("SSOutlook.SSSafeMailItem")>
    Public Class SafeMailItem
        Private m_item As Object

        Public Property Item As Object
            Get
                Return m_item
            End Get
            Set(value As Object)
                If Not TypeOf value Is MailItem Then Throw New ArgumentException("Item must be an Outlook mail item.")
                m_item = value
            End Set
        End Property

        ''' <summary>Replaces the item's content with a message file, as RDOMail.Import does.</summary>
        Public Sub Import(Path As String, Type As Integer)
            Dim message As MessageData = DirectCast(m_item, MailItem).Data
            MessageFiles.Import(message, Path, Type)
            message.Stored.Saved = False
        End Sub
    End Class

    Public Class RDORecipients
        Private ReadOnly m_message As MessageData

        Friend Sub New(message As MessageData)
            m_message = message
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_message.Recipients.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As RDORecipient
            Get
                Return New RDORecipient(m_message.Recipients(CInt(Index) - 1))
            End Get
        End Property
    End Class

    Public Class RDORecipient
        Private ReadOnly m_recipient As RecipientData

        Friend Sub New(recipient As RecipientData)
            m_recipient = recipient
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_recipient.Name
            End Get
        End Property

        Public ReadOnly Property SMTPAddress As String
            Get
                Return m_recipient.Address
            End Get
        End Property
    End Class

    Public Class RDOAttachments
        Private ReadOnly m_message As MessageData

        Friend Sub New(message As MessageData)
            m_message = message
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_message.Attachments.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As RDOAttachment
            Get
                Return New RDOAttachment(m_message.Attachments(CInt(Index) - 1))
            End Get
        End Property
    End Class

    Public Class RDOAttachment
        Private ReadOnly m_attachment As AttachmentData

        Friend Sub New(attachment As AttachmentData)
            m_attachment = attachment
        End Sub

        Public ReadOnly Property Type As rdoAttachmentType
            Get
                Return CType(m_attachment.AttachmentType, rdoAttachmentType)
            End Get
        End Property

        Public ReadOnly Property FileName As String
            Get
                Return m_attachment.FileName
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return m_attachment.DisplayName
            End Get
        End Property

        Public ReadOnly Property Hidden As Boolean
            Get
                Return m_attachment.Hidden
            End Get
        End Property

        ''' <summary>Writes the attachment's bytes to the file.</summary>
        Public Sub SaveAsFile(Path As String)
            System.IO.File.WriteAllBytes(Path, m_attachment.Data)
        End Sub
    End Class

End Namespace
