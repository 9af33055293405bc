Option Explicit On

Imports Gnostice.Documents.Controls.WinForms
Imports System.Drawing.Printing
Imports SperryShared.CYSUtil
Imports Gnostice.Documents
Imports AutoPrintPro.GlobalShared
Namespace AutoPrintProShared
''' <summary>
''' Prints one image file through the Gnostice DocumentPrinter using the rule's printer, page
''' selection, scaling and positioning. It returns True only when every step up to disposal runs
''' without a trapped error. On a trapped error it returns False after showing two message boxes.
''' </summary>
Public Class CPrintImage

	''' <summary>
	''' Loads and prints the image
	''' </summary>
	''' <param name="imagePathName"></param>
	''' <param name="rule"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function PrintImage(ByVal imagePathName As String, ByVal rule As CRule) As Boolean

        Dim objDocumentPrinter As DocumentPrinter
        Dim objPagePositioning As PagePositioning
        Dim objPageSettings As PageSettings
        Dim objPrinterSettings As PrinterSettings
        Dim iCallerID As Integer
        Dim objPS As CPrinterSettings

        'Entrapment
        On Error GoTo ErrorHandler

        'Assume failing
        PrintImage = False
        ' rule must not be Nothing. Its printer name is read here first and read again by the
        ' error handler.
        WriteToLog("PrintImage", "Using print settings to print file " & imagePathName & " to printer " & rule.SettingsPrinterName)

        iCallerID = 2
        ' Unlock Gnostice under the seal of the evaluation or purchased license of AutoPrint Pro.
        Gnostice.Documents.Framework.ActivateLicense("XXXX-XXXX-XXXX-XXXX-XXXX-XXXX-XXXX-XXXX")

        'Instantiate a print settings objects, then pick up the print settings from the rule/
        iCallerID = 4
        ' This stays Nothing unless the fetched page settings carry their own PrinterSettings. The
        ' assignment further down depends on that check.
        objPrinterSettings = Nothing
        objPS = New CPrinterSettings
        objPageSettings = objPS.FetchPageSettings(rule.SettingsPrinterName)
        If Not objPageSettings Is Nothing Then
            If Not (objPageSettings.PrinterSettings Is Nothing) Then
                objPrinterSettings = objPageSettings.PrinterSettings
            End If
        End If
        objPS = Nothing

        'Instantiate an instance of the Gnostice object class
        iCallerID = 6
        objDocumentPrinter = New DocumentPrinter


        'Load image into the object class
        objDocumentPrinter.LoadDocument(imagePathName, "")

        'set the properties of the print output
        iCallerID = 8
        objDocumentPrinter.AutoRotate = rule.OptionsImageAutoRotateWanted
        objDocumentPrinter.OffsetHardMargins = rule.OptionsImageOffsetHardMarginsWanted

        iCallerID = 10
        objPagePositioning = New PagePositioning
        ' The rule's stored integers are cast straight to the Gnostice enums, so the stored values
        ' must match those enums' numbers.
        objPagePositioning.Horizontal = CType(rule.OptionsImagePagePositionHorizontal, Gnostice.Documents.Controls.WinForms.HPagePosition)
        objPagePositioning.Vertical = CType(rule.OptionsImagePagePositionVertical, Gnostice.Documents.Controls.WinForms.VPagePosition)
        objDocumentPrinter.PagePositioning = objPagePositioning
        iCallerID = 12
        objDocumentPrinter.PageScaling = CType(rule.OptionsImagePageScaling, Gnostice.Documents.Controls.WinForms.PageScalingOptions)
        iCallerID = 14
        ' DefaultPageSettings is assigned even if the fetch returned Nothing. PrinterSettings is
        ' replaced only when one was found; otherwise the PrintDocument keeps what it already had.
        objDocumentPrinter.PrintDocument.DefaultPageSettings = objPageSettings
        If Not objPrinterSettings Is Nothing Then
            objDocumentPrinter.PrintDocument.PrinterSettings = objPrinterSettings
        End If
        iCallerID = 16
        ' Determine the page range from the options selection page
        ' 0-Not used
        ' 1=oddpages
        ' 2=evenpages
        If rule.OptionsImagePageTypes <> 0 Then
            ' Any nonzero value other than 1 selects even pages here. The Select below changes
            ' nothing for values outside 1 and 2.
            If rule.OptionsImagePageTypes = 1 Then
                objDocumentPrinter.PageSelection.SelectionType = PageSelectionType.OddPages
                WriteToLog("PrintImage", "Printing just Odd pages")
            Else
                objDocumentPrinter.PageSelection.SelectionType = PageSelectionType.EvenPages
                WriteToLog("PrintImage", "Printing just Even pages")
            End If
        End If
        If rule.OptionsImagePageTypes = 0 Then
            ' Specify print options
            If rule.OptionsImagePageFrom <> 0 And rule.OptionsImagePageTo <> 0 Then
                ' Edit the value for the page range options
                objDocumentPrinter.PageSelection.SelectionType = PageSelectionType.CustomRange
                ' Both bounds must be nonzero, and a zero in either prints all pages. For example,
                ' From 3 and To 7 give the range "3-7".
                objDocumentPrinter.PageSelection.CustomRange = CStr(rule.OptionsImagePageFrom) & "-" & CStr(rule.OptionsImagePageTo)
                WriteToLog("PrintImage", "Printing pages " & CStr(rule.OptionsImagePageFrom) & "-" & CStr(rule.OptionsImagePageTo))
            Else
                objDocumentPrinter.PageSelection.SelectionType = PageSelectionType.AllPages
            End If
        Else
            ' Specify print options
            ' Translate from the standard AutoPrint 0-based PageSelectionType into Gnostice's page selection
            '  Param                       Enum constant
            ' 0=All pages                  PageSelectionType.AllPages
            ' 1=Oddpages                   PageSelectionType.OddPages
            ' 2=EvenPages                  PageSelectionType.EvenPages
            Select Case rule.OptionsImagePageTypes
                Case 0
                    objDocumentPrinter.PageSelection.SelectionType = PageSelectionType.AllPages
                Case 1
                    objDocumentPrinter.PageSelection.SelectionType = PageSelectionType.OddPages
                Case 2
                    objDocumentPrinter.PageSelection.SelectionType = PageSelectionType.EvenPages
            End Select
        End If
        ' This runs after the page-type choice for every rule, so nonzero From and To always
        ' replace an odd or even selection. For example, PageTypes 1 with From 2 and To 5 prints
        ' "2-5".
        If rule.OptionsImagePageFrom <> 0 And rule.OptionsImagePageTo <> 0 Then
            ' Edit the value for the page range options
            objDocumentPrinter.PageSelection.SelectionType = PageSelectionType.CustomRange
            objDocumentPrinter.PageSelection.CustomRange = CStr(rule.OptionsImagePageFrom) & "-" & CStr(rule.OptionsImagePageTo)
            WriteToLog("PrintImage", "Printing pages " & CStr(rule.OptionsImagePageFrom) & "-" & CStr(rule.OptionsImagePageTo))
        End If

        'At this point in rev 3.4, we had been using a print FileName of strTicketFileName for which we support
        ' OEM jobs; but it didn't sort well when spooled up because of the rev numbers, so switched to
        ' imagePathName which is actual file we're printing - and sorts nicer.
        iCallerID = 20
        objDocumentPrinter.Print(imagePathName, "")

        iCallerID = 22
        objDocumentPrinter.CloseDocument()

        objDocumentPrinter.Dispose()
        objDocumentPrinter = Nothing
        objPagePositioning = Nothing
        objPageSettings = Nothing
        objPrinterSettings = Nothing
        PrintImage = True
        Exit Function

' PrintImage was set to False at the start, so every trapped error returns False.
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutoPrintPro.CPrintImage.PrintImage")
        YSUtil_MsgBox("More Information => FileName: " & imagePathName & "; Printer: " & rule.SettingsPrinterName, MsgBoxResult.Ok, "AutoPrintPro.CPrintImage.PrintImage")
        If Not objDocumentPrinter Is Nothing Then objDocumentPrinter.Dispose()
    End Function

End Class
End Namespace
