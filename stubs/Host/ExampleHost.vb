' The example host program: it plays the add-in engine's part. It makes the Outlook stand-in, fills the Inbox
' from the .eml files of a folder, creates the module by its ProgId, starts it with the engine stand-in, opens an
' explorer on the Inbox, carries out the commands given after the folder, and shuts the module down:
'   ExampleHost <mail folder> [new] [button N] [send TEXT] ...
Imports ElnetoInterfaceEngine
Imports ElnetoInterfaceEngine.EventSelectors
Imports Outlook = Microsoft.Office.Interop.Outlook

Module ExampleHost
    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: ExampleHost <mail folder> [new] [button N] [send TEXT] ...")
            Return 2
        End If
        Dim olApp As New Outlook.Application()
        Dim inbox As Outlook.MAPIFolder = olApp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        For Each emlFile In IO.Directory.GetFiles(args(0), "*.eml").OrderBy(Function(f) f, StringComparer.Ordinal)
            inbox.Items.AddFromFile(emlFile)
        Next
        Console.WriteLine("Inbox: " & inbox.Items.Count & " items")

        ' The engine loads the module's assembly, then creates the module by its ProgId.
        Reflection.Assembly.Load("AutoPrintPro")
        Dim theModule As IModuleAPI = CreateObject("CAutoPrintPro_NET.CAutoPrintPro")
        Dim engine As New CEngine(olApp)
        theModule.YSStartup(engine)
        Dim explorer As Outlook.Explorer = olApp.ActiveExplorer()
        explorer.CurrentFolder = inbox
        theModule.YSExplorerOpen(explorer)

        Dim i As Integer = 1
        While i < args.Length
            Select Case args(i)
                Case "new"
                    ' What the engine does when mail arrives: an event for each item of every subscribed folder.
                    For Each subscription In engine.Subscriptions.ToList()
                        Dim folder = olApp.GetNamespace("MAPI").GetFolderFromID(subscription.FolderEntryId, subscription.FolderStoreId)
                        For Each item In Enumerable.Range(1, folder.Items.Count).Select(Function(n) folder.Items.Item(n)).ToList()
                            theModule.YSItemEvent(subscription.Selector, item, False, subscription.FolderEntryId, subscription.FolderStoreId)
                        Next
                    Next
                Case "button"
                    i += 1
                    explorer.ClearSelection()
                    For n = 1 To explorer.CurrentFolder.Items.Count
                        explorer.AddToSelection(explorer.CurrentFolder.Items.Item(n))
                    Next
                    theModule.YSButtonAction(CInt(args(i)), False)
                Case "send"
                    i += 1
                    Console.WriteLine("send " & args(i) & " => " & theModule.YSSendMessage(args(i)))
                Case Else
                    Console.WriteLine("unknown command: " & args(i))
            End Select
            i += 1
        End While
        theModule.YSShutdown()

        For Each button In engine.Buttons
            Console.WriteLine("button " & button.Id & ": " & button.Caption)
        Next
        For Each subscription In engine.Subscriptions
            Console.WriteLine("subscription " & subscription.Selector.ToString() & ": " & subscription.FolderEntryId & " / " & subscription.FolderStoreId)
        Next
        For Each message In engine.QueueMessages
            Console.WriteLine("queue " & message)
        Next
        For Each line In engine.LogLines
            Console.WriteLine("log " & line)
        Next
        Return 0
    End Function
End Module
