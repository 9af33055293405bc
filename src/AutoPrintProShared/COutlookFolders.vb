' Keeps a list of Outlook folders to be monitored, each identified by entry ID, store ID, full
' path and display name. A folder object finds its live folder either through the Outlook object
' model or through a Redemption RDO session. When the lookup succeeds, it copies the found
' folder's identifiers back into its own fields. The list class stores these folder objects and
' renders their names as a delimited string or as XML. It also tests membership by entry ID plus
' store ID. ToXML resolves any folder that still lacks a path through olApp, so that property must
' be set before ToXML is called.
Imports System.Collections.ObjectModel
Imports Microsoft.Office.Interop.Outlook
Imports Redemption
Imports ElnetoShared
Imports Microsoft.VisualBasic.Interaction

Namespace AutoPrintProShared
''' <summary>
''' Holds the four identifiers of one folder; any of them may be empty until a Fetch method fills it
''' from the folder it finds.
''' </summary>
Public Class COutlookFolder

    Private m_fullPathName As String
    Private m_name As String
    Private m_entryId As String
    Private m_storeId As String
    Public Property Name() As String
        Get
            If m_name <> "" Then
                Return m_name
            Else
                ' With no name assigned, the name is taken from after the last backslash of the
                ' path, so "\\Mailbox\Inbox\Reports" gives "Reports". A path with no backslash is
                ' returned whole, because LastIndexOf gives -1 and the substring then starts at 0.
                ' The derived value is cached in m_name, so later changes to the path don't alter
                ' it; this branch needs the path to be set.
                m_name = m_fullPathName.Substring(m_fullPathName.LastIndexOf("\") + 1)
                Return m_name
            End If
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property
    Property EntryId() As String
        Get
            Return m_entryId
        End Get
        Set(ByVal Value As String)
            m_entryId = Value
        End Set
    End Property
    Property StoreId() As String
        Get
            Return m_storeId
        End Get
        Set(ByVal Value As String)
            m_storeId = Value
        End Set
    End Property
    Property FullPathName() As String
        Get
            Return m_fullPathName
        End Get
        Set(ByVal Value As String)
            ' Leading and trailing spaces are dropped before the path is stored.
            m_fullPathName = Trim(Value)
        End Set
    End Property
    Function FetchOutlookFolder(ByVal olApp As Application) As MAPIFolder
        ' Under Resume Next a failed lookup leaves olFldr as Nothing instead of raising, which the
        ' Nothing checks below rely on; Err.Description still holds the reason for the message.
        On Error Resume Next

        Dim olNs As [NameSpace] = olApp.GetNamespace("MAPI")
        Dim olFldr As MAPIFolder = Nothing

        ' With no entry ID but a name, the default Inbox is returned whatever the name says, and
        ' all four fields are overwritten with the Inbox's values.
        If m_entryId = "" And m_name <> "" Then
            'Then fetch the inbox and set the properties
            olFldr = olNs.GetDefaultFolder(OlDefaultFolders.olFolderInbox)

            m_fullPathName = olFldr.FolderPath
            m_name = olFldr.Name
            m_entryId = olFldr.EntryID
            m_storeId = olFldr.StoreID

        Else
            ' The entry ID alone is tried first; the store ID is passed as well only if that
            ' lookup yields Nothing.
            olFldr = olNs.GetFolderFromID(Me.EntryId, System.Reflection.Missing.Value)
            If olFldr Is Nothing Then olFldr = olNs.GetFolderFromID(Me.EntryId, Me.StoreId)

            If olFldr Is Nothing Then
                YSUtil_MsgBox("Error occurred fetching folder " & m_fullPathName & ".  Reason: " & Err.Description, vbOKOnly, "AutoPrintPro.COutlookFolder.FetchOutlookFolder")
            Else
                ' A successful lookup here replaces every field, including ones that already had
                ' values, unlike FetchRDOFolder.
                m_fullPathName = olFldr.FolderPath
                m_name = olFldr.Name
                m_entryId = olFldr.EntryID
                m_storeId = olFldr.StoreID
            End If
            ' Resets the error left by a failed first lookup, even when the second lookup
            ' succeeded.
            Err.Clear()
        End If

        ' Returns Nothing when no folder was found, so callers must check the result.
        FetchOutlookFolder = olFldr
        olFldr = Nothing
        olNs = Nothing
    End Function
    Function FetchRDOFolder(ByVal myRDOSession As RDOSession) As RDOFolder
        ' Resume Next lets each lookup below fail quietly, which leaves folder as Nothing so that
        ' the next strategy is tried.
        On Error Resume Next

        Dim curEventStep As Integer = 2

        Dim folder As RDOFolder = Nothing

        'First, try by entry ID
        If m_entryId <> "" Then
            folder = myRDOSession.GetFolderFromID(m_entryId)
        End If

        curEventStep = 4

        'if that doesn't work, try by using both entry ID + store ID
        If folder Is Nothing Then
            If m_entryId <> "" And m_storeId <> "" Then
                folder = myRDOSession.GetFolderFromID(m_entryId, m_storeId)
            End If
        End If

        curEventStep = 6

        'if that doesn't work, try using full path
        If folder Is Nothing Then
            If m_fullPathName <> "" Then
                folder = myRDOSession.GetFolderFromPath(m_fullPathName)
            End If
        End If

        curEventStep = 8

        'if that doesn't work, try using the short name
        If folder Is Nothing Then


            ' As a last resort, only these three literal names are mapped to the session's default
            ' folders; any other name, or no name, leaves the result Nothing.
            If m_name = "Inbox" Then
                folder = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
            ElseIf m_name = "Sent Items" Then
                folder = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)
            ElseIf m_name = "Deleted Items" Then
                folder = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems)
            End If
        End If

        ' Only empty fields are filled from the found folder, so identifiers the caller already
        ' set are kept, even when the folder was found by a different route.
        If folder IsNot Nothing Then
            curEventStep = 10
            If m_entryId = "" Then m_entryId = folder.EntryID
            curEventStep = 12
            If m_storeId = "" Then m_storeId = folder.StoreID
            curEventStep = 14
            If m_name = "" Then m_name = folder.Name
            curEventStep = 16
            If m_fullPathName = "" Then
                ' FolderPath is read through the RDOFolder2 interface.
                Dim folder2 As RDOFolder2 = folder
                m_fullPathName = folder2.FolderPath
            End If
        End If


        curEventStep = 18

        FetchRDOFolder = folder
        Exit Function

        YSUtil_MsgBox("Error occurred at line " & curEventStep & ".  Reason: " & Err.Description,, "AutoPrintPro.FetchRDOFolder")
        YSUtil_MsgBox("More Info: Name=>" & m_name & "; FullName=>" & m_fullPathName & "; EntryId=>" & m_entryId & "; StoreId=>" & m_storeId,, "AutoPrintPro.FetchRDOFolder")

    End Function
End Class
''' <summary>
''' Ordered, zero-based list of COutlookFolder objects, stored as Object and cast back on each
''' access.
''' </summary>
Public Class COutlookFolders
    Dim m_folders As New Collection(Of Object)
    ''' <summary>
    ''' Outlook application that ToXML uses to resolve folders that have no path yet.
    ''' </summary>
    Dim m_olApp As Application
    Property olApp() As Application
        Get
            Return m_olApp
        End Get
        Set(ByVal Value As Application)
            m_olApp = Value
        End Set
    End Property
    ''' <summary>
    ''' Joins the folders' names with the delimiter placed only between entries, so Inbox and Sent
    ''' Items with the default give "Inbox; Sent Items" and an empty list gives an empty string. A
    ''' name may be derived from the path by the Name getter.
    ''' </summary>
    Function AsAList(Optional ByVal delimiter As String = "; ") As String
        On Error GoTo Err_Handler

        Dim index As Integer

        Dim curStr As String = ""
        Dim curFolder As COutlookFolder
        For index = 0 To m_folders.Count - 1

            If index > 0 Then curStr += delimiter
            curFolder = CType(m_folders(index), COutlookFolder)
            curStr += curFolder.Name
            curFolder = Nothing

        Next

        AsAList = curStr

        Exit Function
Err_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description,, "AutoPrintPro.COutlookFolders.AsAList")

    End Function
    Function ToXML(Optional ByVal spaces As String = "") As String
        On Error GoTo Err_Handler

        ' Each folder becomes one element whose tag carries its index, so the first is written as
        ' MonitoredFolder0 with entryId and storeId attributes and the path as its text, indented
        ' by spaces plus two blanks.
        Dim outString As String = spaces & "<MonitoredFolders>" & vbCrLf
        Dim index As Integer
        Dim curFolder As COutlookFolder
        Dim tmpOlFolder As MAPIFolder
        For index = 0 To m_folders.Count - 1
            curFolder = CType(m_folders(index), COutlookFolder)

            ' A folder without a path is first resolved through Outlook, which fills its fields as
            ' a side effect; the returned folder itself is discarded.
            If curFolder.FullPathName = "" Then
                tmpOlFolder = curFolder.FetchOutlookFolder(m_olApp)
                tmpOlFolder = Nothing
            End If


            ' Only the path goes through XMLEncode; the IDs are written as stored.
            outString += spaces & "  <MonitoredFolder" & index & " entryId=" & Chr(34) & curFolder.EntryId & Chr(34) & " storeId=" & Chr(34) & curFolder.StoreId & Chr(34) & ">" & XMLEncode(curFolder.FullPathName) & "</MonitoredFolder" & index & ">" & vbCrLf
            curFolder = Nothing
        Next
        ToXML = outString & spaces & "</MonitoredFolders>" & vbCrLf

        Exit Function
Err_Handler:
        ' On error the function returns Nothing, not the partly built string.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "AutoPrintPro.COutlookFolders.ToXML")

    End Function
    ''' <summary>
    ''' Two folders match when both the entry ID and the store ID are equal; name and path are
    ''' ignored, and an empty list gives False.
    ''' </summary>
    Function Find(ByVal myFolder As COutlookFolder) As Boolean
        On Error GoTo Err_Handler

        Find = False

        Dim index As Integer

        Dim curFolder As COutlookFolder
        For index = 0 To m_folders.Count - 1

            curFolder = CType(m_folders(index), COutlookFolder)
            If curFolder.EntryId = myFolder.EntryId And curFolder.StoreId = myFolder.StoreId Then
                Find = True
                curFolder = Nothing
                Exit For
            End If
            curFolder = Nothing

        Next

        Exit Function
Err_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "AutoPrintPro.COutlookFolders.Find")
    End Function
    Sub Clear()
        m_folders.Clear()
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            On Error GoTo Err_Handler
            Return m_folders.Count
            Exit Property
Err_Handler:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description,, "AutoPrintPro.COutlookFolders.Count")
        End Get
    End Property
    ''' <summary>
    ''' The index is zero-based; an out-of-range index is shown in a message box and Nothing is
    ''' returned.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As COutlookFolder
        Get
            On Error GoTo Err_Handler
            Return CType(m_folders(index), COutlookFolder)
            Exit Property
Err_Handler:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description,, "AutoPrintPro.COutlookFolders.Item")

        End Get
    End Property
    ''' <summary>
    ''' No duplicate check is made, so callers wanting unique entries test with Find first; the
    ''' result is False only if the add raised an error.
    ''' </summary>
    Function Add(ByVal myFolder As COutlookFolder) As Boolean
        On Error GoTo Err_Handler

        Add = False

        m_folders.Add(myFolder)

        Return True

        Exit Function
Err_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description,, "AutoPrintPro.COutlookFolders.Add")
    End Function

End Class
End Namespace
