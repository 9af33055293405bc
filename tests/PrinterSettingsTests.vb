Imports AutoPrintPro.AutoPrintProShared
Imports Xunit

''' <summary>Per-printer page settings: written by the setup calls, read back by the fetch calls.</summary>
Public Class PrinterSettingsTests
    ''' <summary>
    ''' CheckPrinterSetup returns the printer's name and stores its settings. The fetch calls then
    ''' give back copies and collate taken from the app settings, and a margin of 50 on every side.
    ''' </summary>
    <Fact>
    Public Sub CheckPrinterSetupWritesSettingsThatFetchGivesBack()
        Using host As New Harness()
            host.Setting("NumberOfCopies") = "3"
            host.Setting("Collate") = "True"
            Dim settings As New CPrinterSettings()

            Assert.Equal(Harness.Printer, settings.CheckPrinterSetup(Harness.Printer))

            Dim page = settings.FetchPageSettings(Harness.Printer)
            ' The margins are compared in the order top, left, right, bottom. Drawing margins are
            ' in hundredths of an inch, so each is half an inch.
            Assert.Equal({50, 50, 50, 50}, {page.Margins.Top, page.Margins.Left, page.Margins.Right, page.Margins.Bottom})
            Dim printer = settings.FetchPrinterSettings(Harness.Printer)
            Assert.Equal(3, printer.Copies)
            Assert.True(printer.Collate)
            Assert.Equal(Harness.Printer, printer.PrinterName)
        End Using
    End Sub

    ''' <summary>
    ''' PageSetup and PrinterSetup each save a per-printer XML file in the app data folder, named
    ''' "PageSettings - " plus the printer name plus ".xml".
    ''' </summary>
    <Fact>
    Public Sub TheSetupDialogsSaveWhatTheUserAccepts()
        Using host As New Harness()
            Dim settings As New CPrinterSettings()

            Dim saved As String = ElnetoShared.YSUtil_GetAppDataFolder(False) & "PageSettings - " & Harness.Printer & ".xml"

            Assert.True(settings.PageSetup(Harness.Printer))
            Assert.True(IO.File.Exists(saved))
            ' Deleting the file between the two calls shows that PrinterSetup writes it again on
            ' its own.
            IO.File.Delete(saved)
            Assert.Equal(Harness.Printer, settings.PrinterSetup(Harness.Printer))
            Assert.Equal(Harness.Printer, settings.FetchPrinterSettings(Harness.Printer).PrinterName)
            Assert.True(IO.File.Exists(saved))

            ' A printer that is not the default keeps settings aimed at itself. Listing the printers makes
            ' Mono read the queues again.
            Harness.Run("lpadmin", "-p FrontDesk -v cups-pdf:/ -E")
            ' The temporary printer is removed in Finally, so a failed assertion does not leave it
            ' installed. The last check shows the printer list is read again after removal.
            Try
                Assert.Contains("FrontDesk", Drawing.Printing.PrinterSettings.InstalledPrinters.Cast(Of String)())
                Assert.True(settings.PageSetup("FrontDesk"))
                Assert.Equal("FrontDesk", settings.FetchPrinterSettings("FrontDesk").PrinterName)
            Finally
                Harness.Run("lpadmin", "-x FrontDesk")
                Assert.DoesNotContain("FrontDesk", Drawing.Printing.PrinterSettings.InstalledPrinters.Cast(Of String)())
            End Try
        End Using
    End Sub
End Class
