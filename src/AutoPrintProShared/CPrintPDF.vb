Option Explicit On

Imports System.Drawing.Printing
Imports Gnostice.PDFOne.PDFPrinter
Imports Gnostice.PDFOne
Imports SperryShared
Imports SperryShared.CYSUtil
Imports SperryRegistration.CEncryption
Imports AutoPrintPro.GlobalShared

Namespace AutoPrintProShared
''' <summary>
''' Prints one PDF with the PDFOne PDFPrinter. The printer is held in a WithEvents field so the
''' handlers below receive its error and password events. Each call replaces that field, so one
''' instance runs one job at a time.
''' </summary>
Public Class CPrintPDF

    Private WithEvents m_pdfPrinter As Gnostice.PDFOne.PDFPrinter.PDFPrinter

	''' <summary>
	''' This is the entry point for printing Adobe PDF files. The primary parameter
	''' is the full path / file name for the file to be printed.
	''' </summary>
	''' <param name="pdfPathName"></param>
	''' <param name="rule"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function PrintPDF(ByVal pdfPathName As String, ByVal rule As CRule) As Boolean

        Dim objEncryption As SperryRegistration.CEncryption
        Dim strPassword As String
        Dim objPS As CPrinterSettings
        Dim objPrinterSettings As PrinterSettings
        Dim printerPageSettings As PageSettings
        Dim defaultPageSettings As PageSettings
        Dim pageMargins As Printing.Margins

        On Error GoTo ErrorHandler

        PrintPDF = False

        ' ***********************************************************
        '  Boilerplate to print any PDF set through the Gnostice tool set.
        ' ***********************************************************

        ' Instantiate the Gnostice object which will take care of printing for us.
        m_pdfPrinter = New Gnostice.PDFOne.PDFPrinter.PDFPrinter("XXXX-XXXX-XXXX-XXXX-XXXX-XXXX-XXXX-XXXX")

        ' Attempt to load the PDF.
        If rule.OptionsPDFPassword <> "" Then
            ' The rule keeps the password encrypted, and it is decrypted only to load the file. An
            ' empty stored value loads without a password.
            objEncryption = New SperryRegistration.CEncryption
            strPassword = objEncryption.Decrypt(rule.OptionsPDFPassword)

            m_pdfPrinter.LoadDocument(pdfPathName, strPassword)
            objEncryption = Nothing
        Else
            m_pdfPrinter.LoadDocument(pdfPathName)
        End If

        ' If loading finishes without raising an error but PDFLoaded is False, nothing is printed.
        ' The printer is still disposed and False is returned.
        If m_pdfPrinter.PDFLoaded Then
            WriteToLog("PrintPDF", "Successfully loaded " & pdfPathName)

            ' Set all of the necessary adapter properties governing the print behavior
            ' ... and save the benefit of a second load, which generally has to check passwords, etc.;
            ' hence minimize event exposure.
            m_pdfPrinter.AutoCenter = rule.OptionsPDFAutoCenterWanted
            m_pdfPrinter.AutoRotate = rule.OptionsPDFAutoRotateWanted
            ' Hard margins are always left off here. The rule's hard-margin choice is applied
            ' through the page margins below instead.
            m_pdfPrinter.OffsetHardMargins = False
            ' These casts require the rule's stored integers to match the numbers of the PDFOne
            ' enums.
            m_pdfPrinter.PageScaleType = CType(rule.OptionsPDFPageScaling, Gnostice.PDFOne.PDFPrinter.PrintScaleType)
            m_pdfPrinter.Preferences.RenderingSettings.ItemsToRender = CType(rule.OptionsPDFItemsToRender, Gnostice.PDFOne.ItemsToRender)
            m_pdfPrinter.Preferences.RenderingSettings.Image.ColorMode = CType(rule.OptionsPDFImageColorMode, Gnostice.PDFOne.ColorMode)
            m_pdfPrinter.ReversePageOrder = rule.OptionsPDFReversePageOrderWanted
            m_pdfPrinter.PageSubRange = CType(rule.OptionsPDFPageTypes, Gnostice.PDFOne.PDFPrinter.PrintSubRange)
            m_pdfPrinter.ShowPrintStatus = False

            ' Make our best effort at attaching a real, compatible PrinterSettings
            ' structure to the print object.
            WriteToLog("PrintPDF", "Using print settings to print file to printer " & rule.SettingsPrinterName)
            objPS = New CPrinterSettings
            printerPageSettings = objPS.FetchPageSettings(rule.SettingsPrinterName)
            If Not printerPageSettings Is Nothing Then
                If Not (printerPageSettings.PrinterSettings Is Nothing) Then
                    ' PrintOptions is replaced only when a PrinterSettings was fetched. Otherwise
                    ' the printer's existing PrintOptions are used.
                    m_pdfPrinter.PrintOptions = printerPageSettings.PrinterSettings
                End If
            End If
            objPS = Nothing

            ' Pick up current printerSettings and pageSettings structures and their respective margins
            objPrinterSettings = m_pdfPrinter.PrintOptions
            defaultPageSettings = objPrinterSettings.DefaultPageSettings
            pageMargins = defaultPageSettings.Margins

            ' We don't like the hard margins, so let's drop them.
            ' *****  Setting these to zero margins only impacts the object here, not the hard, physical settings  *****
            ' When hard margins are wanted, the margins of the fetched printer page settings are used;
            ' with no page settings fetched the margins are dropped as well.
            If rule.OptionsPDFOffsetHardMarginsWanted = True And Not printerPageSettings Is Nothing Then
                ' Margins are in hundredths of an inch, so 25 is a quarter inch.
                pageMargins.Left = printerPageSettings.Margins.Left
                pageMargins.Right = printerPageSettings.Margins.Right
                pageMargins.Top = printerPageSettings.Margins.Top
                pageMargins.Bottom = printerPageSettings.Margins.Bottom
            Else
                pageMargins.Left = 0
                pageMargins.Right = 0
                pageMargins.Top = 0
                pageMargins.Bottom = 0
            End If
            WriteToLog("PrintPDF", "Margins (L,R,T,B): " & pageMargins.Left & ", " & pageMargins.Right & ", " & pageMargins.Top & ", " & pageMargins.Bottom)

            ' Clean up margin-level references
            pageMargins = Nothing
            defaultPageSettings = Nothing
            objPrinterSettings = Nothing

            ' Determine the page range from the options selection page
            ' 0-Not used
            ' 1=oddpages
            ' 2=evenpages
            If rule.OptionsPDFPageTypes = 0 Then
                ' A page range applies only when PageTypes is 0 and both bounds are nonzero. For
                ' example, From 2 and To 4 set SelectedPages to "2-4", FromPage 2 and ToPage 4.
                ' With odd or even pages chosen, PrintRange stays AllPages and PageSubRange picks
                ' the pages.
                If rule.OptionsPDFPageFrom <> 0 And rule.OptionsPDFPageTo <> 0 Then
                    m_pdfPrinter.SelectedPages = CStr(rule.OptionsPDFPageFrom) & "-" & CStr(rule.OptionsPDFPageTo)
                    m_pdfPrinter.PrintOptions.FromPage = rule.OptionsPDFPageFrom
                    m_pdfPrinter.PrintOptions.ToPage = rule.OptionsPDFPageTo
                    m_pdfPrinter.PrintOptions.PrintRange = PrintRange.SomePages
                    WriteToLog("PrintPDF", "Limiting page range to " & m_pdfPrinter.SelectedPages)
                Else
                    m_pdfPrinter.PrintOptions.PrintRange = PrintRange.AllPages
                End If
            Else
                m_pdfPrinter.PrintOptions.PrintRange = PrintRange.AllPages
            End If


            WriteToLog("PrintPDF", "Copies: " & CStr(m_pdfPrinter.PrintOptions.Copies))
            ' Submit the print job
            WriteToLog("PrintPDF", "Submitted print job")
            ' The job name is "AutoPrintPro: " followed by the loaded file's name.
            m_pdfPrinter.Print("AutoPrintPro: " & m_pdfPrinter.InputFileName)
            m_pdfPrinter.CloseDocument(True)
            WriteToLog("PrintPDF", "Completed print job")

            PrintPDF = True
        End If

        m_pdfPrinter.Dispose()
        m_pdfPrinter = Nothing

        Exit Function

ErrorHandler:
        ' Errors trapped in the body show one message box, dispose of the printer and return False.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "AutoPrintPro.CPrintPDF.PrintPDF")
        If Not m_pdfPrinter Is Nothing Then m_pdfPrinter.Dispose()
        m_pdfPrinter = Nothing
        PrintPDF = False
    End Function

    '' <summary>
    ' 2.8 Event Handlers - So as to avoid an error
    '     message that pops up every page, we will have
    '     to disallow the handler that this code generates
    '     by default. 
    ' 2.8.1 This event handler will detect the application
    '       after the last page has been printed.
    ' </summary>
    ' <param name="sender"></param>
    ' <param name="pageNumber"></param>
    ' <param name="e"></param>
    ' <remarks></remarks>
    Private Sub m_pdfPrinter_AfterPrintPage(ByVal sender As Object, ByVal pageNumber As Integer, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles m_pdfPrinter.AfterPrintPage
        If pageNumber = m_pdfPrinter.TotalPageCount Then
        End If
    End Sub

    '' <summary>
    ' Catches any error that occurred while printing.
    ' <param name="sender"></param>
    ' <param name="pageNumber"></param>
    ' <param name="e"></param>
    ' <remarks></remarks>
    Private Sub m_pdfPrinter_PrintError(ByVal sender As Object, ByVal pageNumber As Integer, ByVal e As Exception) Handles m_pdfPrinter.PrintError
        ' One box is shown for every page the printer reports as failed.
        YSUtil_MsgBox("Error occurred on page " & pageNumber & ": " & e.Message, MsgBoxResult.Ok, "AutoPrintPro.pdfPrinter.PrintError")

    End Sub
    '' <summary>
    ' Catches any error that occurred during rendering
    ' <param name="sender"></param>
    ' <param name="pageNum"></param>
    ' <param name="renderError"></param>
    ' <param name="continueRendering"></param>
    ' <remarks></remarks>
    Private Sub m_pdfPrinter_RenderError(ByVal sender As Object, ByVal pageNum As Integer, ByVal renderError As Exception, ByRef continueRendering As Boolean) Handles m_pdfPrinter.RenderError
        ' continueRendering is left as received, so this handler only reports the error.
        YSUtil_MsgBox("Error occurred on page " & pageNum & ": " & renderError.Message, MsgBoxResult.Ok, "AutoPrintPro.pdfPrinter.RenderError")

    End Sub
    ''' <summary>
    ' Reports that a user password is needed but was not supplied.
    ' <param name="sender"></param>
    ' <param name="password"></param>
    ' <param name="continueLoading"></param>
    ' <remarks></remarks>
    Private Sub m_pdfPrinter_PasswordRequired(ByVal sender As Object, ByRef password As String, ByRef continueLoading As Boolean) Handles m_pdfPrinter.PasswordRequired
        ' Neither password nor continueLoading is set, so this handler only reports the missing
        ' password.
        YSUtil_MsgBox("Error occurred.  Password required but not supplied.", MsgBoxResult.Ok, "AutoPrintPro.pdfPrinter.PasswordRequired")

    End Sub
End Class
End Namespace
