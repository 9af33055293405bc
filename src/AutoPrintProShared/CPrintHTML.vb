' Prints an HTML file either through Word automation or through a WebBrowser control, depending on
' the rule's HTML print method option. The Word path reads page and printer settings for the
' rule's printer and applies the printer, margins, orientation, page range, copies and collation.
' It then prints synchronously, closes the document and quits Word once it holds no documents. The
' WebBrowser path navigates to the file and pumps messages until the DocumentCompleted handler
' prints and clears the shared m_keepGoing flag, or until a few seconds pass.
Imports System.Reflection
Imports AutoPrintPro.AutoPrintProShared
Imports ElnetoShared
Imports Microsoft.Office.Interop

Namespace AutoPrintProShared
Public Class CPrintHTML

    ''' <summary>
    ''' Declared WithEvents so that loading a page raises DocumentCompleted, which does the
    ''' printing; it is created on first use and reused by later calls.
    ''' </summary>
    Private WithEvents m_ie As WebBrowser
    ''' <summary>
    ''' Shared by the wait loop and the DocumentCompleted handler: it is True while waiting and is
    ''' cleared once printing finishes or the wait times out.
    ''' </summary>
    Private m_keepGoing As Boolean




#Region "Function Returns"
    Private Declare Function GetTickCount Lib "kernel32" () As Integer
#End Region

#Region "Subs"
    Private Declare Sub Sleep Lib "kernel32" (dwMilliseconds As Integer)
#End Region


    ''' <summary>
    ''' Any value other than "Word", including an empty one, selects the WebBrowser path.
    ''' </summary>
    Public Function PrintHTML(strPath As String, rule As CRule) As Boolean
        If rule.OptionsHTMLPrintMethod = "Word" Then
            Return PrintHTMLWithWord(strPath, rule)
        Else
            Return PrintHTMLWithIE(strPath, rule)
        End If
    End Function

    Private Function PrintHTMLWithWord(strPath As String, rule As CRule) As Boolean

        Dim printOut As Word.WdPrintOutRange
        ' ln records the last step reached so the error handler can report where a failure
        ' happened; for example, a failure while opening the file reports 10.
        Dim ln As Integer = 2
        Dim printed As Boolean = False
        On Error GoTo Err_Handler
        WriteToLog("PrintHTMLW", "Preparing to print " & strPath)
        ln = 4
        Dim printerSettings As New CPrinterSettings
        Dim pageSettings As System.Drawing.Printing.PageSettings = printerSettings.FetchPageSettings(rule.SettingsPrinterName)
        Dim ps As System.Drawing.Printing.PrinterSettings = printerSettings.FetchPrinterSettings(rule.SettingsPrinterName)
        printerSettings = Nothing

        ln = 6
        Dim wordapp As New Word.Application
        Dim wordDoc As Word.Document
        If Not wordapp Is Nothing Then

            ln = 8
            wordapp.DisplayAlerts = Word.WdAlertLevel.wdAlertsNone
            With ps
                With wordapp.WordBasic
                    ' WordBasic FilePrintSetup points this Word instance at the rule's printer,
                    ' and DoNotSetAsSysDefault:=1 leaves the Windows default printer unchanged.
                    .FilePrintSetup(Printer:=ps.PrinterName, DoNotSetAsSysDefault:=1)
                End With
            End With

            ln = 10
            wordDoc = wordapp.Documents.OpenNoRepairDialog(FileName:=strPath, ConfirmConversions:=False, ReadOnly:=True, AddToRecentFiles:=False, Visible:=True)
            If Not wordDoc Is Nothing Then

                ln = 12
                ' This edits the document, which was opened read-only, so it is later closed
                ' without saving and the file on disk is untouched.
                wordDoc.ActiveWindow.Selection.HomeKey(Word.WdUnits.wdLine, Word.WdMovementType.wdMove)
                wordDoc.ActiveWindow.Selection.InsertBreak()

                Dim wordPageSetup As Word.PageSetup = wordDoc.PageSetup

                ChangeMargins(wordDoc, pageSettings, wordapp)

                If pageSettings.Landscape Then
                    wordPageSetup.Orientation = Word.WdOrientation.wdOrientLandscape
                Else
                    wordPageSetup.Orientation = Word.WdOrientation.wdOrientPortrait
                End If

                ln = 14

                Dim bCollate As Boolean = ps.Collate
                Dim nCopies As Short = ps.Copies
                Dim nStartPage As Integer = ps.FromPage
                Dim nEndPage As Integer = ps.ToPage
                ' The range string is always built, for example FromPage 2 and ToPage 5 give
                ' "2-5", but Word uses Pages only when Range is wdPrintRangeOfPages.
                Dim strPageRangeCsv As String = CStr(nStartPage) & "-" & CStr(nEndPage)
                ' If none of the cases match, printOut keeps its default of 0, which is
                ' wdPrintAllDocument.
                If (ps.PrintRange = Printing.PrintRange.SomePages) Then
                    printOut = Word.WdPrintOutRange.wdPrintRangeOfPages
                ElseIf (ps.PrintRange = Printing.PrintRange.AllPages) Then
                    printOut = Word.WdPrintOutRange.wdPrintAllDocument
                ElseIf (ps.PrintRange = Printing.PrintRange.CurrentPage) Then
                    printOut = Word.WdPrintOutRange.wdPrintCurrentPage
                ElseIf (ps.PrintRange = Printing.PrintRange.Selection) Then
                    printOut = Word.WdPrintOutRange.wdPrintSelection
                End If

                ln = 20

                ' Background:=False makes PrintOut return only once Word has spooled the job, so the
                ' document can be closed and Word quit right after it.
                wordDoc.PrintOut(Background:=False, Range:=printOut, Copies:=nCopies, Pages:=strPageRangeCsv,
                     Collate:=bCollate, ManualDuplexPrint:=False)

                ln = 22
                printed = True
                WriteToLog("PrintHTMLW", "Successfully printed " & strPath)

                wordDoc.Close(SaveChanges:=False, OriginalFormat:=Missing.Value, RouteDocument:=Missing.Value)
            End If


            ' Word is quit and its COM object released only when it holds no open documents.
            If wordapp.Documents.Count = 0 Then
                wordapp.Quit(SaveChanges:=False, OriginalFormat:=Missing.Value, RouteDocument:=Missing.Value)
                YSUtil_DestroyComObject(wordapp)
            End If
        End If
        wordDoc = Nothing
        wordapp = Nothing

        ' Returning here keeps the normal path from falling into the error handler.
        Return printed
Err_Handler:
        YSUtil_MsgBox("Error occurred at line & " & CStr(ln) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrintPro.PrintHTMLW")
        ' On error, the document is closed and Word is quit without checking for other open
        ' documents, so no Word process is left behind.
        If Not wordDoc Is Nothing Then wordDoc.Close(SaveChanges:=False, OriginalFormat:=Missing.Value, RouteDocument:=Missing.Value)
        If Not wordapp Is Nothing Then wordapp.Quit(SaveChanges:=False, OriginalFormat:=Missing.Value, RouteDocument:=Missing.Value) : YSUtil_DestroyComObject(wordapp)
        Return printed

    End Function


    Private Function ChangeMargins(
                                           myWordDoc As Word.Document,
                                           myPageSettings As System.Drawing.Printing.PageSettings,
                                           myWordApp As Word.Application
                                           ) As Boolean

        Try

            ' PageSettings margins are in hundredths of an inch; for example, 100 becomes 1.0
            ' inch, which InchesToPoints converts to 72 points.
            myWordDoc.PageSetup.TopMargin = myWordApp.InchesToPoints(CSng(myPageSettings.Margins.Top / 100))
            myWordDoc.PageSetup.LeftMargin = myWordApp.InchesToPoints(CSng(myPageSettings.Margins.Left / 100))
            myWordDoc.PageSetup.RightMargin = myWordApp.InchesToPoints(CSng(myPageSettings.Margins.Right / 100))
            myWordDoc.PageSetup.BottomMargin = myWordApp.InchesToPoints(CSng(myPageSettings.Margins.Bottom / 100))


        Catch ex As Exception
            YSUtil_MsgBox("Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrintPro.ChangeMargins")
            Return False

        End Try

        Return True

    End Function

    Private Function PrintHTMLWithIE(strPath As String, rule As CRule) As Boolean
        Dim printed As Boolean = False
        Dim ln As Integer = 2
        On Error GoTo Err_Handler
        ' The flag is set before navigating so the wait loop runs until the handler or the timeout
        ' clears it.
        m_keepGoing = True
        If m_ie Is Nothing Then
            m_ie = New WebBrowser
        End If
        ln = 4
        ' Wrapping the path in a Uri lets an absolute local file path load as a file URI.
        m_ie.Navigate(New Uri(strPath))
        ln = 6
        WaitForHTMLReadyStateComplete()
        ' Returns True as soon as the wait loop ends, which happens either after printing or after
        ' the time limit.
        Return True

Err_Handler:
        YSUtil_MsgBox("Error occurred at line & " & CStr(ln) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrintPro.PrintHTMLN")
        Return printed
    End Function

    Private Sub m_ie_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles m_ie.DocumentCompleted
        On Error GoTo Err_Handler
        WriteToLog("DocumentComplete", "URL: " & e.Url.ToString)
        ' Prints through the control's own Print method; the printer named in the rule is not
        ' passed on this path.
        m_ie.Print()
        WriteToLog("DocumentComplete", "Successfully printed HTML attachment")
        ' Clearing the flag ends the wait loop that is spinning in PrintHTMLWithIE.
        m_keepGoing = False
        Exit Sub
Err_Handler:
        YSUtil_MsgBox("Error occurred at line " & CStr(Erl()) & ".  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "AutoPrintPro.DocumentComplete")
    End Sub

    ''' <summary>
    ''' PrintHTMLWithIE calls this without ieDocument, so the loop ends only through the handler or
    ''' the timeout.
    ''' </summary>
    Private Sub WaitForHTMLReadyStateComplete(Optional ByRef ieDocument As Object = Nothing)
        On Error Resume Next
        Dim dt As DateTime = Now
        While m_keepGoing
            If Not ieDocument Is Nothing Then
                If ieDocument.ReadyState = "complete" Then
                    m_keepGoing = False
                End If
            End If
            If m_keepGoing Then
                ' DateDiff counts whole-second boundaries crossed, so the loop stops once the
                ' count reaches 6.
                Dim nSecsElapsed As Integer = DateDiff(DateInterval.Second, dt, Now)
                If nSecsElapsed > 5 Then
                    m_keepGoing = False
                End If
            End If
            ' Pumping messages lets the navigation progress and DocumentCompleted fire on this
            ' same thread; without it the loop would block the handler it waits for.
            Application.DoEvents()
        End While

    End Sub

End Class
End Namespace
