' Keeps per-printer page and printer settings in XML files, serialized with XmlSerializer as a
' PageSettings object. Each file name is the application data folder, then "PageSettings - ", then
' YSUtil_MakeValidFileName of the printer name, then ".xml". FetchPageSettings and
' FetchPrinterSettings only read such a file. PageSetup and PrinterSetup read it through
' ReadMyPageSettings; when that yields Nothing, they rewrite the file with StripUnicodeCharacters
' and RemoveUnicode, read once more, and otherwise fall back to default page settings with 50-unit
' margins. Those two then show a PageSetupDialog or PrintDialog and write the file back only on
' OK, while CheckPrinterSetup writes a default file only when none exists. Every method traps
' errors with On Error GoTo Err_Handler and reports them through YSUtil_MsgBox, most with a stage
' number showing how far they got.
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.Drawing.Printing
Imports ElnetoShared.CYSUtil
Namespace AutoPrintProShared
''' <summary>
''' The class holds no fields, so calls for the same printer share data only through that printer's
''' XML file on disk.
''' </summary>
Public Class CPrinterSettings
    ''' <summary>
    ''' Returns the saved page settings for printerName, or a new PageSettings aimed at that printer
    ''' when no file exists. Unlike PageSetup, this does not repair an unreadable file; a failed
    ''' read goes to Err_Handler.
    ''' </summary>
    Public Function FetchPageSettings(printerName As String) As PageSettings
        ' Any failure jumps to Err_Handler, which still returns a PageSettings, so callers receive
        ' an object on every path.
        On Error GoTo Err_Handler

        Dim myPageSettings As PageSettings = Nothing
        ' Starts as a fresh PageSettings that gives the serializer its type and becomes the
        ' fallback aimed at printerName; when the file exists it is replaced by the deserialized
        ' object.
        Dim myPageSettingsX As PageSettings
        Dim xDoc As Xml.Serialization.XmlSerializer
        Dim objReader As System.IO.StreamReader
        Dim myXmlFileName As String
        Dim printerSettingsX As PrinterSettings

100:    Const mcstrMethodName = "AutoPrintPro.FetchPageSettings"

102:    Dim mintStage As Integer = 2

104:    myPageSettings = Nothing

106:    mintStage = 4

108:    myPageSettingsX = New PageSettings
110:    xDoc = New Xml.Serialization.XmlSerializer(myPageSettingsX.GetType)
112:    mintStage = 6

114:    myXmlFileName = YSUtil_GetAppDataFolder(False) & "PageSettings - " & YSUtil_MakeValidFileName(printerName) & ".xml"

116:    If IO.File.Exists(myXmlFileName) Then
118:        mintStage = 8
120:        objReader = New System.IO.StreamReader(myXmlFileName)
122:        myPageSettingsX = Nothing
124:        myPageSettingsX = TryCast(xDoc.Deserialize(objReader), PageSettings)
126:        objReader.Close()
128:        objReader.Dispose()
130:        objReader = Nothing
        Else
            ' No saved file: the fresh object's PrinterSettings is pointed at printerName, so the
            ' caller gets default page settings for the requested printer rather than for the
            ' default printer.
            printerSettingsX = myPageSettingsX.PrinterSettings
            printerSettingsX.PrinterName = printerName
            printerSettingsX = Nothing
        End If

134:    xDoc = Nothing

' Normal exit, reached after either branch; the serializer and reader have already been released.
Scoot:

136:    Return myPageSettingsX

Err_Handler:

        ' The reported number is the last mintStage set, so a failed Deserialize shows 8 and a
        ' failure while building the file name shows 6.
        YSUtil_MsgBox("Error occurred at line " & mintStage & ".  Reason: " & Err.Description, MsgBoxResult.Ok, mcstrMethodName)
        ' objReader is still Nothing if the failure came before the StreamReader was opened, hence
        ' the check before Close.
        If objReader IsNot Nothing Then objReader.Close()
        ' myPageSettingsX is Nothing when Deserialize threw after it was cleared; a new
        ' PageSettings then supplies the default printer's DefaultPageSettings as the result.
        If myPageSettingsX Is Nothing Then myPageSettingsX = New PageSettings
138:    Return myPageSettingsX.PrinterSettings.DefaultPageSettings
    End Function
    ''' <summary>
    ''' Returns Nothing only when an error reaches Err_Handler. Otherwise it returns a PrinterSettings, built
    ''' with one uncollated copy when none was loaded.
    ''' </summary>
    Public Function FetchPrinterSettings(printerName As String) As PrinterSettings
        ' FetchPageSettings traps its own errors and returns an object, so this handler mainly
        ' guards the assignments below.
        On Error GoTo Err_Handler

        Dim myPageSettings As PageSettings = Nothing
        Dim printerSettings As PrinterSettings = Nothing

100:    Const mcstrMethodName = "AutoPrintPro.FetchPrinterSettings"

102:    Dim mintStage As Integer = 2

104:    myPageSettings = Nothing
106:    printerSettings = Nothing

108:    mintStage = 4

110:    myPageSettings = FetchPageSettings(printerName)
112:    mintStage = 6

114:    If myPageSettings IsNot Nothing Then
116:        printerSettings = myPageSettings.PrinterSettings
    End If

118:    If printerSettings Is Nothing Then
120:        printerSettings = New PrinterSettings
122:        printerSettings.PrinterName = printerName
124:        printerSettings.Collate = False
126:        printerSettings.Copies = 1
    End If

' Reached with either the PrinterSettings carried inside the loaded page settings or the one built
' just above.
Scoot:

128:    Return printerSettings

Err_Handler:

        ' The caller receives Nothing after this message, so it must check the result before using
        ' it.
        YSUtil_MsgBox("Error occurred at line " & mintStage & ".  Reason: " & Err.Description, MsgBoxResult.Ok, mcstrMethodName)

130:    Return Nothing

    End Function
    ''' <summary>
    ''' Loads settings for printerName, shows a PageSetupDialog with printer choice disabled, and
    ''' saves the result to that printer's file on OK. Returns True on both OK and Cancel, and False
    ''' only when an error reaches Err_Handler.
    ''' </summary>
    Public Function PageSetup(printerName As String) As Boolean
        On Error GoTo Err_Handler

        ' Created only after the settings are fully prepared, so the dialog opens on the loaded or
        ' default margins, paper and orientation.
        Dim pageSetupDialog1 As PageSetupDialog

        ' Ends as the loaded settings, the settings read again after the repair, or a default set
        ' whose four margins are 50 hundredths of an inch, half an inch each.
        Dim myPageSettings As PageSettings = Nothing

        Dim xDoc As Xml.Serialization.XmlSerializer
        Dim objWriter As System.IO.StreamWriter
        Dim myXmlFileName As String

        ' Copies and Collate fall back to values stored with GetSetting under section
        ' AutoPrintPro. A stored copy count that is not a number, or is above 32767, fails CShort
        ' and ends in Err_Handler.
        Dim printerSettings As PrinterSettings
        ' Only OK leads to writing the file; any other result leaves the stored settings
        ' unchanged.
        Dim dialogResult As DialogResult

        ' Used for both the read and the write, so PageSetup always saves back to the same file it
        ' loaded.
        Dim printerNameUnicodeFriendlyForFilename As String

100:    Const mcstrMethodName = "AutoPrintPro.cmdEmailPageSetup"

102:    Dim mintStage As Integer = 2

104:    myPageSettings = Nothing

106:    printerNameUnicodeFriendlyForFilename = YSUtil_MakeValidFileName(printerName)
108:    myXmlFileName = YSUtil_GetAppDataFolder(False) & "PageSettings - " & printerNameUnicodeFriendlyForFilename & ".xml"

110:    If My.Computer.FileSystem.FileExists(myXmlFileName) Then
112:        myPageSettings = ReadMyPageSettings(myXmlFileName)
114:        If myPageSettings Is Nothing Then
116:            Call StripUnicodeCharacters(myXmlFileName)
118:            myPageSettings = ReadMyPageSettings(myXmlFileName)
120:            If myPageSettings Is Nothing Then
122:                myPageSettings = New PageSettings
132:                myPageSettings = myPageSettings.PrinterSettings.DefaultPageSettings
124:                myPageSettings.Margins.Top = 50
126:                myPageSettings.Margins.Left = 50
128:                myPageSettings.Margins.Right = 50
130:                myPageSettings.Margins.Bottom = 50
                End If
            End If
        Else
134:        myPageSettings = New PageSettings
144:        myPageSettings = myPageSettings.PrinterSettings.DefaultPageSettings
136:        myPageSettings.Margins.Top = 50
138:        myPageSettings.Margins.Left = 50
140:        myPageSettings.Margins.Right = 50
142:        myPageSettings.Margins.Bottom = 50
        End If

146:    mintStage = 4

148:    printerSettings = myPageSettings.PrinterSettings
150:    If printerSettings Is Nothing Then
152:        printerSettings = New PrinterSettings
154:        printerSettings.Collate = CBool(GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "Collate", CStr(False)))
156:        printerSettings.Copies = CShort(CInt(GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "NumberOfCopies", CStr(1))))

158:        myPageSettings.PrinterSettings = printerSettings
    End If
        ' Set on every path, so the dialog and the saved XML target the requested printer even
        ' when the stored file named another one.
        printerSettings.PrinterName = printerName

160:    mintStage = 6

162:    pageSetupDialog1 = New PageSetupDialog
164:    pageSetupDialog1.PageSettings = myPageSettings
166:    pageSetupDialog1.PrinterSettings = printerSettings
168:    pageSetupDialog1.EnableMetric = True
170:    pageSetupDialog1.AllowMargins = True
172:    pageSetupDialog1.AllowOrientation = True
174:    pageSetupDialog1.AllowPaper = True
176:    pageSetupDialog1.AllowPrinter = False
178:    pageSetupDialog1.ShowNetwork = True

180:    dialogResult = pageSetupDialog1.ShowDialog()

182:    mintStage = 8

184:    If dialogResult = Windows.Forms.DialogResult.OK Then

186:        printerSettings.PrintFileName = "abc.txt"

188:        objWriter = New System.IO.StreamWriter(myXmlFileName)
190:        xDoc = New Xml.Serialization.XmlSerializer(myPageSettings.GetType)

            ' Margins, paper and orientation chosen in the dialog are written into the same
            ' PageSettings object that is serialized here, replacing the file's earlier contents.
            If printerSettings.Duplex = 0 Then printerSettings.Duplex = Duplex.Default ' Mono reports 0, which XmlSerializer refuses
192:        xDoc.Serialize(objWriter, myPageSettings)

194:        objWriter.Flush()

196:        objWriter.Close()

198:        objWriter.Dispose()
200:        objWriter = Nothing
    End If


' Reached after a save or a cancel; both count as success.
Scoot:

202:    Return True

Err_Handler:
        ' The stage is 2 while loading, 4 while preparing the PrinterSettings, 6 around the dialog
        ' and 8 while saving.
        Dim strError As String = "Error occurred at line " & mintStage & ".  Reason: " & Err.Description
204:    YSUtil_MsgBox(strError, MsgBoxResult.Ok, mcstrMethodName)

206:    Return False

    End Function
    ''' <summary>
    ''' Shows a PrintDialog and, on OK, saves the page settings under the printer chosen in the
    ''' dialog. For example, if it is called with "A" and the user picks "B", the settings loaded
    ''' from A's file are written to B's file and "B" is returned. Cancel and errors return the name
    ''' passed in.
    ''' </summary>
    Public Function PrinterSetup(printerName As String) As String
        ' Unlike PageSetup, printerName here only chooses which file to load; the dialog starts on
        ' whatever printer the loaded or default settings name.
        On Error GoTo Err_Handler

        Const mcstrMethodName = "AutoPrintPro.cmdEmailPrinterSetup"

        ' False makes the StreamWriter overwrite the settings file instead of appending a second
        ' XML document to it.
        Const cblnAppend As Boolean = False
        ' Left as Nothing, so the writer below takes the two-argument constructor and the default
        ' encoding.
        Dim cobjEncoding As System.Text.Encoding = Nothing

        ' Kept apart so the cancel and error paths can return the caller's name unchanged.
        Dim printerNameOriginal As String = printerName

        ' Set to 6 before preparing the PrinterSettings, 8 around the dialog and 10 while saving,
        ' so the error message shows which part failed.
        Dim intStage As Integer = 2
        Dim myPageSettings As PageSettings = Nothing
        Dim xDoc As Xml.Serialization.XmlSerializer
        Dim objWriter As System.IO.StreamWriter
        Dim myXmlFileName As String

        Dim printerSettings As PrinterSettings
        Dim dialogResult As DialogResult
        Dim printerNameUnicodeFriendlyForFilename As String

102:    myPageSettings = Nothing

104:    printerNameUnicodeFriendlyForFilename = YSUtil_MakeValidFileName(printerName)
106:    myXmlFileName = YSUtil_GetAppDataFolder(False) & "PageSettings - " & printerNameUnicodeFriendlyForFilename & ".xml"

108:    If My.Computer.FileSystem.FileExists(myXmlFileName) Then
110:        myPageSettings = ReadMyPageSettings(myXmlFileName)
112:        If myPageSettings Is Nothing Then
114:            Call StripUnicodeCharacters(myXmlFileName)
116:            myPageSettings = ReadMyPageSettings(myXmlFileName)
118:            If myPageSettings Is Nothing Then
120:                myPageSettings = New PageSettings
130:                myPageSettings = myPageSettings.PrinterSettings.DefaultPageSettings
122:                myPageSettings.Margins.Top = 50
124:                myPageSettings.Margins.Left = 50
126:                myPageSettings.Margins.Right = 50
128:                myPageSettings.Margins.Bottom = 50
                End If
            End If
        Else
132:        myPageSettings = New PageSettings
142:        myPageSettings = myPageSettings.PrinterSettings.DefaultPageSettings
134:        myPageSettings.Margins.Top = 50
136:        myPageSettings.Margins.Left = 50
138:        myPageSettings.Margins.Right = 50
140:        myPageSettings.Margins.Bottom = 50
        End If


144:    intStage = 6

146:    printerSettings = myPageSettings.PrinterSettings
148:    If printerSettings Is Nothing Then
150:        printerSettings = New PrinterSettings
152:        printerSettings.Collate = CBool(GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "Collate", CStr(False)))
154:        printerSettings.Copies = CShort(CInt(GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "NumberOfCopies", CStr(1))))
156:        printerSettings.PrintFileName = "abc.txt"
158:        myPageSettings.PrinterSettings = printerSettings
    End If

160:    intStage = 8

162:    Dim printDialog1 As PrintDialog
164:    printDialog1 = New PrintDialog
166:    printDialog1.PrinterSettings = printerSettings
168:    printDialog1.AllowCurrentPage = False
170:    printDialog1.AllowPrintToFile = True
172:    printDialog1.AllowSelection = False
174:    printDialog1.AllowSomePages = True

176:    printDialog1.ShowNetwork = True

178:    dialogResult = printDialog1.ShowDialog()

180:    intStage = 10

182:    If dialogResult = Windows.Forms.DialogResult.OK Then


184:        printerNameUnicodeFriendlyForFilename = YSUtil_MakeValidFileName(printerSettings.PrinterName)
186:        myXmlFileName = YSUtil_GetAppDataFolder(False) & "PageSettings - " & printerNameUnicodeFriendlyForFilename & ".xml"
188:        If cobjEncoding IsNot Nothing Then
190:            objWriter = New System.IO.StreamWriter(myXmlFileName, cblnAppend, cobjEncoding)
        Else
192:            objWriter = New System.IO.StreamWriter(myXmlFileName, cblnAppend)
        End If

194:        printerSettings.PrintFileName = "abc.txt"

196:        xDoc = New Xml.Serialization.XmlSerializer(myPageSettings.GetType)
            ' The target file name was rebuilt from printerSettings.PrinterName after the dialog,
            ' which is why a newly picked printer gets its own file.
            If printerSettings.Duplex = 0 Then printerSettings.Duplex = Duplex.Default ' Mono reports 0, which XmlSerializer refuses
198:        xDoc.Serialize(objWriter, myPageSettings)
200:        objWriter.Flush()
202:        objWriter.Close()
204:        objWriter.Dispose()
206:        objWriter = Nothing

208:        Return printerSettings.PrinterName
    Else

210:        Return printerNameOriginal
    End If

Scoot:
        Exit Function
' Err.Clear resets the error state before the method returns the original printer name, so a
' failed save leaves the caller's selection as it was.
Err_Handler:
        Dim strNewError As String = Err.Description
        Dim strError As String = "Error occurred at line " & intStage & ".  Reason: " & strNewError
212:    YSUtil_MsgBox(strError, MsgBoxResult.Ok, mcstrMethodName)
214:    Err.Clear()

216:    Return printerNameOriginal
    End Function
    ''' <summary>
    ''' Makes sure a settings file exists for printerName. When none exists, it writes default page
    ''' settings with 50-unit margins and a PrinterSettings named printerName, with Copies and
    ''' Collate taken from GetSetting. An existing file is never opened, even if it is unreadable.
    ''' Returns its argument on both the normal and the error path.
    ''' </summary>
    Public Function CheckPrinterSetup(printerName As String) As String
        On Error GoTo Err_Handler

        Const mcstrMethodName = "AutoPrintPro.cmdEmailPrinterSetup"

        ' False overwrites, though the file is only created when it did not exist a moment
        ' earlier.
        Const cblnAppend As Boolean = False
        Dim cobjEncoding As System.Text.Encoding = Nothing

        Dim printerNameOriginal As String = printerName

        Dim intStage As Integer = 2
        Dim myPageSettings As PageSettings = Nothing
        Dim xDoc As Xml.Serialization.XmlSerializer
        Dim objWriter As System.IO.StreamWriter
        Dim myXmlFileName As String


        ' Always a new instance carrying the saved Copies and Collate; the one taken from the
        ' default page settings is discarded.
        Dim printerSettings As Printing.PrinterSettings
        Dim printerNameUnicodeFriendlyForFilename As String

102:    myPageSettings = Nothing

104:    printerNameUnicodeFriendlyForFilename = YSUtil_MakeValidFileName(printerName)
106:    myXmlFileName = YSUtil_GetAppDataFolder(False) & "PageSettings - " & printerNameUnicodeFriendlyForFilename & ".xml"

108:    If My.Computer.FileSystem.FileExists(myXmlFileName) = False Then
110:        myPageSettings = New PageSettings
120:        myPageSettings = myPageSettings.PrinterSettings.DefaultPageSettings
112:        myPageSettings.Margins.Top = 50
114:        myPageSettings.Margins.Left = 50
116:        myPageSettings.Margins.Right = 50
118:        myPageSettings.Margins.Bottom = 50

122:        intStage = 6

124:        printerSettings = myPageSettings.PrinterSettings
126:        printerSettings = New PrinterSettings
128:        printerSettings.Collate = CBool(GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "Collate", CStr(False)))
130:        printerSettings.Copies = CShort(CInt(GetSetting(YSUtil_GetAppTitle(), "AutoPrintPro", "NumberOfCopies", CStr(1))))
132:        printerSettings.PrintFileName = "abc.txt"

134:        printerSettings.PrinterName = printerName
136:        myPageSettings.PrinterSettings = printerSettings

138:        intStage = 8
140:        If cobjEncoding IsNot Nothing Then
142:            objWriter = New System.IO.StreamWriter(myXmlFileName, cblnAppend, cobjEncoding)
        Else
144:            objWriter = New System.IO.StreamWriter(myXmlFileName, cblnAppend)
        End If

146:        xDoc = New Xml.Serialization.XmlSerializer(myPageSettings.GetType)
            If printerSettings.Duplex = 0 Then printerSettings.Duplex = Duplex.Default ' Mono reports 0, which XmlSerializer refuses
148:        xDoc.Serialize(objWriter, myPageSettings)
150:        objWriter.Flush()
152:        objWriter.Close()
154:        objWriter.Dispose()
156:        objWriter = Nothing
    End If

        ' Reached whether or not a file was written, since only a missing file leads to a write.
        Return printerName

Scoot:
        Exit Function
Err_Handler:
        Dim strNewError As String = Err.Description
        Dim strError As String = "Error occurred at line " & intStage & ".  Reason: " & strNewError
158:    YSUtil_MsgBox(strError, MsgBoxResult.Ok, mcstrMethodName)
160:    Err.Clear()
162:    Return printerNameOriginal
    End Function


    ''' <summary>
    ''' Deserializes a PageSettings from the file, reading it with the encoding found by
    ''' YSUtil_GetFileEncoding. Returns Nothing on any failure, which is the signal PageSetup and
    ''' PrinterSetup use to start the repair. It also shows a message box first, so the user sees
    ''' one message for the failed read even when the repair then succeeds.
    ''' </summary>
    Private Function ReadMyPageSettings(myPageSettingsFile As String) As PageSettings
        On Error GoTo Err_Handler

        Const mcstrMethodName = "AutoPrintPro.ReadMyPageSettings"
        ' Supplies only the type for the serializer; the deserialized object replaces it.
        Dim myPageSettings As New PageSettings
        Dim xDoc As New Xml.Serialization.XmlSerializer(myPageSettings.GetType)
        Dim objReader As IO.StreamReader

100:    Dim objEncoding As System.Text.Encoding = YSUtil_GetFileEncoding(myPageSettingsFile)

102:    objReader = New System.IO.StreamReader(myPageSettingsFile, objEncoding)
104:    myPageSettings = TryCast(xDoc.Deserialize(objReader), PageSettings)
106:    objReader.Close()


Scoot:
        Return myPageSettings
' After the message the function ends without a Return, so the caller receives Nothing whether or
' not the reader was ever opened.
Err_Handler:
        Dim strError As String = "Error occurred.  Reason: " & Err.Description
108:    YSUtil_MsgBox(strError, MsgBoxResult.Ok, mcstrMethodName)
110:    Err.Clear()
        ' Nothing here means opening the file or detecting its encoding failed, so there is no
        ' reader to close.
        If objReader Is Nothing Then Return Nothing
        objReader.Close()
        objReader.Dispose()
        objReader = Nothing
    End Function

    ''' <summary>
    ''' Reads the whole file, passes the text through RemoveUnicode, and writes it back over the
    ''' same path in the same detected encoding. Returns True or False, but both callers invoke it
    ''' with Call and rely only on the read that follows.
    ''' </summary>
    Private Function StripUnicodeCharacters(myPageSettingsFile As String) As Boolean
        On Error GoTo Err_Handler

        Const mcstrMethodName = "AutoPrintPro.StripUnicodeCharacters"
        Dim objReader As IO.StreamReader
        Dim objWriter As IO.StreamWriter
        Dim objEncoding As System.Text.Encoding
        Dim xmlSettingString As String
        ' Set to 4 for reading, 6 for the text replacement and 8 for writing.
        Dim intStage As Integer

102:    intStage = 4

104:    objEncoding = YSUtil_GetFileEncoding(myPageSettingsFile)
106:    objReader = New System.IO.StreamReader(myPageSettingsFile, objEncoding)
108:    xmlSettingString = objReader.ReadToEnd
110:    objReader.Close()
112:    objReader.Dispose()
114:    objReader = Nothing

116:    intStage = 6

118:    xmlSettingString = RemoveUnicode(xmlSettingString)

120:    intStage = 8

122:    objWriter = New System.IO.StreamWriter(myPageSettingsFile, False, objEncoding)
124:    objWriter.Write(xmlSettingString)
126:    objWriter.Flush()
128:    objWriter.Close()
130:    objWriter.Dispose()
132:    objWriter = Nothing

' The reader is closed before the writer opens the same path, so the rewrite never conflicts with
' the earlier open handle.
Scoot:
        Return True
Err_Handler:
        Dim strError As String = "Error occurred at line " & intStage & ".  Reason: " & Err.Description
134:    YSUtil_MsgBox(strError, MsgBoxResult.Ok, mcstrMethodName)

136:    Return False
    End Function

    ''' <summary>
    ''' Replaces characters one UTF-16 code unit at a time, so the output always has the same length
    ''' as the input.
    ''' </summary>
    Private Function RemoveUnicode(myInputString As String) As String
        On Error GoTo Err_Handler

        Const mcstrMethodName = "AutoPrintPro.RemoveUnicode"
        ' The allowed range covers tab, line feed, vertical tab, form feed, carriage return and
        ' printable ASCII from space to tilde, so line breaks survive. Each half of a surrogate
        ' pair is replaced separately, so an emoji becomes xx.
        Dim ascPat As New Regex("[^\x09-\x7E]")
        ' Every & is replaced next, so no entity or character reference survives. For example,
        ' A&amp;B becomes Axamp;B, and a raw é becomes x.
        Dim myIntermediateCleanString As String
        Dim myFinalString As String

100:    myIntermediateCleanString = ascPat.Replace(myInputString, "x")
102:    myFinalString = myIntermediateCleanString.Replace("&", "x")

' Returns the text after both replacements; on failure the handler shows a message and the
' function ends without a Return, yielding Nothing.
Scoot:
        Return myFinalString
Err_Handler:
        Dim strError As String = "Error occurred.  Reason: " & Err.Description
104:    YSUtil_MsgBox(strError, MsgBoxResult.Ok, mcstrMethodName)
    End Function
End Class
End Namespace
