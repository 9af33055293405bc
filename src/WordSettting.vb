' Starts an instance of Word only to read the user's current application and option settings into
' WordOptions, then quits and releases it. Creating Word is retried up to ten times. The function
' reports True only if an attempt got through before that limit and the shutdown raised no error.
Imports ElnetoShared
Imports Microsoft.Office.Interop

Public Class WordSettting
    ''' <summary>
    ''' Enum-valued Word settings are kept here as their Integer values.
    ''' </summary>
    Structure WordStartup
        Public wordAppAutomationSecurity As Integer
        Public wordAppDisplayAlerts As Integer
        Public wordAppOptionsCreateBackup As Boolean
        Public wordAppOptionsSaveInterval As Integer
        Public wordAppOptionsCheckSpellingAsYouType As Boolean
        Public wordAppOptionsCheckGrammarAsYouType As Boolean
        Public wordAppOptionsCheckGrammarWithSpelling As Boolean
    End Structure
    Public WordOptions As New WordStartup
    Function GetUserWordSettings() As Boolean
        Const fcnname As String = "AutoPrintPro.GetUserWordSettings"
        Dim attempt As Integer = 0
        Dim wordApp As Word.Application = Nothing
        GetUserWordSettings = False
        Dim curpos As Integer = 10
        ' The loop ends on the first attempt that gets past creating Word, or after ten failures.
        Do While Not GetUserWordSettings And attempt < 10
            Try
                wordApp = New Word.Application
                curpos = 20
                ' A failure while reading the settings is reported but still counts as success, so
                ' that attempt isn't retried and some fields may keep their earlier values.
                Try
                    WordOptions.wordAppAutomationSecurity = CInt(wordApp.AutomationSecurity)
                    WordOptions.wordAppDisplayAlerts = CInt(wordApp.DisplayAlerts)
                    WordOptions.wordAppOptionsCheckSpellingAsYouType = wordApp.Options.CheckSpellingAsYouType
                    WordOptions.wordAppOptionsCheckGrammarAsYouType = wordApp.Options.CheckGrammarAsYouType
                    WordOptions.wordAppOptionsCheckGrammarWithSpelling = wordApp.Options.CheckGrammarWithSpelling
                Catch ex As Exception
                    YSUtil_MsgBox("Error occurred at " & curpos & ".  Reason: " & ex.Message,, fcnname)
                End Try
                GetUserWordSettings = True
            Catch ex As Exception
                ' An unavailable RPC server is treated as Word still starting: events are pumped,
                ' the thread waits one second and a full garbage collection runs before the next
                ' attempt. Every failure, this one included, is also shown in a message box.
                If ex.Message.Contains("The RPC server is unavailable") Then
                    ' Wait...word is still preparing itself.
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(1000)

                    GC.Collect(GC.MaxGeneration)

                End If

                YSUtil_MsgBox("Error occurred at " & curpos & ".  Reason: " & ex.Message,, fcnname)
                attempt += 1
            End Try
        Loop

        curpos = 30
        Application.DoEvents()

        Try
            If wordApp IsNot Nothing Then
                ' False tells Word to quit without saving changes.
                wordApp.Quit(False)
            End If

        Catch ex As Exception
            YSUtil_MsgBox("Error occurred at line " & curpos & ".  Reason: " & ex.Message,, "AutoPrintPro.CloseWord")
        End Try

        curpos = 40
        Try
            YSUtil_DestroyComObject(wordApp)
            wordApp = Nothing
            curpos = 50

            GC.Collect()

            ' attempt counts only the failures before success, so three failures and then a
            ' success give 3 and True, while ten failures give 10 and False.
            GetUserWordSettings = attempt < 10
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred at line " & curpos & ".  Reason: " & ex.Message,, "AutoPrintPro.CloseWord")
            GetUserWordSettings = False
        End Try

    End Function
End Class
