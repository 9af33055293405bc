' Prints an already opened Word document with caller-chosen settings, and falls back to Word's
' default print on failure. Callers fill the ProcessInfo structure, then call PrintFile, which
' switches the document window to print preview, pumps messages, and passes range, copies, pages,
' page type and collation to Document.PrintOut. If that throws, the parameters are logged and a
' plain PrintOut is tried. The result is True if either attempt completes.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop


Public Class PrintBackgroundFalse
    Private Const m_section As String = "AutoPrintPro"
    Public ProcessInfo As PassProccesStut
    Public Sub New()
        ' The parameterless structure constructor leaves every field at its default, so myWordDoc
        ' and ErrorText are Nothing until the caller sets them.
        ProcessInfo = New PassProccesStut
    End Sub

    Public Function PrintFile() As Boolean
        Dim isGood As Boolean

        Try
            ProcessInfo.myWordDoc.ActiveWindow.View.Type = Word.WdViewType.wdPrintPreview
            Application.DoEvents()
            ' Arguments are positional: Background and Append are omitted and Range is third.
            ' Copies, Pages and PageType are eighth to tenth, PrintToFile is skipped, and Collate
            ' is twelfth.
            ProcessInfo.myWordDoc.PrintOut(, , ProcessInfo.myPrintOutRange, , , , , ProcessInfo.settingCopies, ProcessInfo.settingPages, ProcessInfo.PageType, , ProcessInfo.settingCollate)
            isGood = True

        Catch ex As Exception
            Dim strDes As String
            Try
                WriteToLog("PrintDOC", "Warning: Failed to print.  Reason: " & ex.Message)
                strDes = "Range: " & ProcessInfo.myPrintOutRange.ToString & vbCrLf &
                    "Copies: " & ProcessInfo.settingCopies.ToString & vbCrLf &
                    "Pages: " & ProcessInfo.settingPages & vbCrLf &
                    "Collate: " & ProcessInfo.settingCollate.ToString() & vbCrLf
                WriteToLog("PrintDOC", "Print parameters => " & vbCrLf & strDes)
                WriteToLog("PrintDOC", "Defaulting to standard print...")
                ' The retry uses Word's own defaults, so the requested range, copies and pages are
                ' not applied.
                ProcessInfo.myWordDoc.PrintOut()
                isGood = True
            Catch innerex As Exception
                WriteToLog("PrintDOC", "Error Print Faild " & innerex.Message)
            End Try

        End Try

        Return isGood
    End Function

    Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        Dim myLog As New ElnetoShared.CLog
        ' Logs under a fixed source name rather than the class's m_section constant.
        myLog.SaveMessage("AutoPrintPro.CPrintItem", functionName, msg)
        myLog = Nothing
    End Sub

    Structure PassProccesStut
        Public myWordDoc As Word.Document
        Public myPrintOutRange As Word.WdPrintOutRange
        Public settingCopies As Short
        Public settingPages As String
        Public settingCollate As Boolean
        Public PageType As Integer
        Public ErrorText As String

        ''' <summary>
        ''' The fileName argument is not read. The constructor only resets ErrorText to an empty
        ''' string.
        ''' </summary>
        Public Sub New(ByVal fileName As String)
            InitialData()
        End Sub

        Public Sub InitialData()
            ErrorText = ""
        End Sub
    End Structure
End Class
