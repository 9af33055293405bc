Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports AutoPrintPro.AutoPrintProShared
Imports ElnetoInterfaceEngine
Imports ElnetoInterfaceEngine.EventSelectors
Imports ElnetoShared
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Xunit

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the engine for one test: fresh settings and rules file, an Outlook store with its Inbox, the module
''' made by its ProgId and started as the engine starts it, the dialogs it shows answered from a background
''' thread, and the CUPS jobs that the test caused (their documents in the spool).
''' </summary>
Public Class Harness
    Implements IDisposable

    Public Const Printer As String = "AutoPrintPDF"
    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "AutoPrintProTest-" & Guid.NewGuid().ToString("N")) & "/"
    Public ReadOnly OlApp As Outlook.Application
    Public ReadOnly Inbox As Outlook.MAPIFolder
    Public ReadOnly Engine As CEngine
    Public TheModule As IModuleAPI
    ''' <summary>The button a dialog is answered with ("OK" always closes a plain message).</summary>
    Public Answer As String = "Yes"
    Public ReadOnly Dialogs As New List(Of String)
    ''' <summary>When the test began: CUPS reuses job ids after a killed scheduler, so a new job is told by its document's time.</summary>
    Private ReadOnly m_started As Date = Date.UtcNow
    Private m_watching As Boolean = True
    Private m_watcher As Threading.Thread

    Public Const SpoolFolder As String = "/var/spool/cups"

    Public Sub New(Optional ownerName As String = "Test Owner")
        Directory.CreateDirectory(Work)
        Try
            DeleteSetting(YSUtil_GetAppTitle(), "AutoPrintPro")
        Catch ex As ArgumentException
        End Try
        Setting("FileSettingsLocation") = Work & "AutoPrintProRules.xml"
        Setting("PromptBeforeFolderPrintingWanted") = "False"
        Setting("PrintWithOutlook") = "1"
        OlApp = New Outlook.Application(ownerName)
        Inbox = OlApp.GetNamespace("MAPI").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        Engine = New CEngine(OlApp)
        For Each pageSettings In Directory.GetFiles(YSUtil_GetAppDataFolder(False), "PageSettings - *.xml")
            File.Delete(pageSettings)
        Next
        m_watcher = New Threading.Thread(AddressOf AnswerDialogs) With {.IsBackground = True}
        m_watcher.Start()
    End Sub

    Public Property Setting(key As String) As String
        Get
            Return GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", key, "")
        End Get
        Set(value As String)
            SaveSetting(YSUtil_GetAppTitle(), "AutoPrintPro", key, value)
        End Set
    End Property

    ''' <summary>Makes, starts and opens the module as the engine does.</summary>
    Public Sub Start()
        TheModule = CreateObject("CAutoPrintPro_NET.CAutoPrintPro")
        TheModule.YSStartup(Engine)
        TheModule.YSExplorerOpen(OlApp.ActiveExplorer())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If TheModule IsNot Nothing Then TheModule.YSShutdown()
        m_watching = False
        m_watcher.Join()
        DeleteSetting(YSUtil_GetAppTitle(), "AutoPrintPro")
    End Sub

    ''' <summary>A rule that prints on the test printer and watches the Inbox.</summary>
    Public Function NewRule(tag As String) As CRule
        Dim rule As New CRule With {.Tag = tag, .Enabled = True, .SettingsPrinterName = Printer, .ConditionTypeAllWanted = True}
        rule.MonitoredFolderList.Add(New COutlookFolder With {.EntryId = Inbox.EntryID, .StoreId = Inbox.StoreID, .FullPathName = Inbox.FolderPath})
        Return rule
    End Function

    Public Sub SaveRules(ParamArray rules As CRule())
        Dim myRules As New CRules()
        For Each rule In rules
            myRules.Add(rule)
        Next
        Assert.True(myRules.Save(""))
    End Sub

    Public Function LoadRules() As CRules
        Dim myRules As New CRules()
        Assert.True(myRules.Load(""))
        Return myRules
    End Function

    ''' <summary>Writes an .eml file (plain body, optional attachments) and files it in the Inbox, unread.</summary>
    Public Function AddMail(subject As String, Optional body As String = "Hello", Optional toAddress As String = "Orders Desk <orders@example.com>",
                            Optional attachments As Dictionary(Of String, Byte()) = Nothing) As Outlook.MailItem
        Dim eml As New StringBuilder()
        eml.Append("From: Sam Sender <sam@example.com>" & vbCrLf & "To: " & toAddress & vbCrLf & "Subject: " & subject & vbCrLf)
        eml.Append("Date: Tue, 15 Dec 2026 10:00:00 +0000" & vbCrLf & "MIME-Version: 1.0" & vbCrLf)
        eml.Append("Content-Type: multipart/mixed; boundary=""b1""" & vbCrLf & vbCrLf)
        eml.Append("--b1" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf & body & vbCrLf)
        If attachments IsNot Nothing Then
            For Each attachment In attachments
                eml.Append("--b1" & vbCrLf & "Content-Type: application/octet-stream; name=""" & attachment.Key & """" & vbCrLf)
                eml.Append("Content-Disposition: attachment; filename=""" & attachment.Key & """" & vbCrLf)
                eml.Append("Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & Convert.ToBase64String(attachment.Value, Base64FormattingOptions.InsertLineBreaks) & vbCrLf)
            Next
        End If
        eml.Append("--b1--" & vbCrLf)
        Return AddEml(eml.ToString())
    End Function

    Public Function AddEml(emlText As String) As Outlook.MailItem
        Dim fileName As String = Work & Guid.NewGuid().ToString("N") & ".eml"
        File.WriteAllText(fileName, emlText)
        Return Inbox.Items.AddFromFile(fileName)
    End Function

    ''' <summary>An item event for a new mail of the Inbox, as the engine raises it.</summary>
    Public Sub NewItemEvent(item As Object)
        Dim entryId As String = Inbox.EntryID
        Dim storeId As String = Inbox.StoreID
        TheModule.YSItemEvent(EventSelectorType.itemEvent_New, item, False, entryId, storeId)
    End Sub

    Public Sub Button(id As Integer, ParamArray selected As Object())
        Dim explorer As Outlook.Explorer = OlApp.ActiveExplorer()
        explorer.ClearSelection()
        For Each item In selected
            explorer.AddToSelection(item)
        Next
        TheModule.YSButtonAction(id, False)
    End Sub

    ''' <summary>Waits for count new CUPS jobs and answers them in job order.</summary>
    Public Function Jobs(count As Integer, Optional seconds As Integer = 30) As List(Of PrintJob)
        Dim deadline As Date = Now.AddSeconds(seconds)
        While NewJobIds().Count < count AndAlso Now < deadline
            Threading.Thread.Sleep(250)
        End While
        Threading.Thread.Sleep(500)
        Dim ids As List(Of Integer) = NewJobIds()
        Assert.Equal(count, ids.Count)
        Return ids.Select(Function(id) New PrintJob(id)).ToList()
    End Function

    ''' <summary>Asserts that no job beyond the first jobsSoFar came out within a few seconds.</summary>
    Public Sub NothingPrinted(Optional jobsSoFar As Integer = 0)
        Threading.Thread.Sleep(3000)
        Assert.Equal(jobsSoFar, NewJobIds().Count)
    End Sub

    Private Function NewJobIds() As List(Of Integer)
        Return Directory.GetFiles(SpoolFolder, "d*-001").Where(Function(f) File.GetLastWriteTimeUtc(f) >= m_started) _
            .Select(Function(f) CInt(Path.GetFileName(f).Substring(1, 5))).OrderBy(Function(id) id).ToList()
    End Function

    Public Shared Function Run(program As String, arguments As String) As String
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using running As Process = Process.Start(info)
            Dim output As String = running.StandardOutput.ReadToEnd()
            running.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>A PDF of the given pages, each page's text "Page N of the PDF".</summary>
    Public Function MakePdf(name As String, pages As Integer) As String
        Dim text As String = Work & name & ".txt"
        File.WriteAllText(text, String.Join(vbFormFeed, Enumerable.Range(1, pages).Select(Function(n) "Page " & n & " of the PDF")))
        Dim info As New ProcessStartInfo("sh", "-c ""cupsfilter -m application/pdf '" & text & "' > '" & Work & name & "' 2>/dev/null""") With {.UseShellExecute = False}
        Process.Start(info).WaitForExit()
        Return Work & name
    End Function

    Public Shared Function MakePng() As Byte()
        Using picture As New Bitmap(40, 30), stream As New MemoryStream()
            picture.Save(stream, Imaging.ImageFormat.Png)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>A ZIP (or DOCX/XLSX) file's bytes from entry names and their contents.</summary>
    Public Shared Function MakeZip(entries As Dictionary(Of String, Byte())) As Byte()
        Using stream As New MemoryStream()
            Using archive As New ZipArchive(stream, ZipArchiveMode.Create, True)
                For Each entry In entries
                    Using entryStream = archive.CreateEntry(entry.Key).Open()
                        entryStream.Write(entry.Value, 0, entry.Value.Length)
                    End Using
                Next
            End Using
            Return stream.ToArray()
        End Using
    End Function

    Public Shared Function Bytes(text As String) As Byte()
        Return Encoding.UTF8.GetBytes(text)
    End Function

    ''' <summary>Answers every dialog the module shows with Answer or OK, and keeps each message box's text.</summary>
    Private Sub AnswerDialogs()
        Dim textField = GetType(Form).Assembly.GetType("System.Windows.Forms.MessageBox+MessageBoxForm").GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        While m_watching
            Threading.Thread.Sleep(100)
            For Each dialog In Application.OpenForms.Cast(Of Form)().ToList()
                If Not dialog.IsHandleCreated Then Continue For
                Try
                    dialog.Invoke(Sub()
                                      Dim choice = AllControls(dialog).OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = Answer OrElse b.Text.Replace("&", "") = "OK")
                                      If choice Is Nothing Then Exit Sub
                                      If dialog.GetType().Name = "MessageBoxForm" Then
                                          SyncLock Dialogs
                                              Dialogs.Add(CStr(textField.GetValue(dialog)))
                                          End SyncLock
                                      End If
                                      choice.PerformClick()
                                  End Sub)
                Catch ex As InvalidOperationException
                End Try
            Next
        End While
    End Sub

    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function
End Class

''' <summary>A job that CUPS took: its attributes (as ipptool shows them) and the document it was given.</summary>
Public Class PrintJob
    Public ReadOnly Id As Integer
    Public ReadOnly Attributes As String
    Public ReadOnly Document As Byte()

    Public Sub New(id As Integer)
        Me.Id = id
        Attributes = Harness.Run("ipptool", "-tv ipp://localhost/jobs/" & id & " get-job-attributes.test")
        Document = File.ReadAllBytes(Harness.SpoolFolder & "/d" & id.ToString("00000") & "-001")
    End Sub

    Public ReadOnly Property Text As String
        Get
            Return Encoding.UTF8.GetString(Document)
        End Get
    End Property

    ''' <summary>An attribute's value, e.g. "2-3" for page-ranges, or "" when the job has none.</summary>
    Public Function Attribute(name As String) As String
        Dim found = RegularExpressions.Regex.Match(Attributes, "^\s*" & name & " \([^)]*\) = (.*)$", RegularExpressions.RegexOptions.Multiline)
        Return If(found.Success, found.Groups(1).Value.Trim(), "")
    End Function
End Class
