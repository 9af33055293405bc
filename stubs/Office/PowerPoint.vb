' Stand-in for Microsoft.Office.Interop.PowerPoint (the PowerPoint host program): an application
' that opens presentations and exports them to PDF as a text rendering of their name and slide count.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint
    Public Enum PpAlertLevel
        ppAlertsNone = 1
        ppAlertsAll = 2
    End Enum

    Public Enum PpFixedFormatType
        ppFixedFormatTypeXPS = 1
        ppFixedFormatTypePDF = 2
    End Enum

    Public Enum PpFixedFormatIntent
        ppFixedFormatIntentScreen = 1
        ppFixedFormatIntentPrint = 2
    End Enum

    Public Enum PpPrintHandoutOrder
        ppPrintHandoutVerticalFirst = 1
        ppPrintHandoutHorizontalFirst = 2
    End Enum

    ''' <summary>
    ''' Only ppPrintOutputSlides is defined here; PowerPoint's enumeration also has handout, notes
    ''' page and outline members.
    ''' </summary>
    Public Enum PpPrintOutputType
        ppPrintOutputSlides = 1
    End Enum

    Public Enum PpPrintRangeType
        ppPrintAll = 1
    End Enum

    Public Class Application
        Private ReadOnly m_presentations As New Presentations()

        ''' <summary>
        ''' Kept but never read in this stub, so it changes nothing.
        ''' </summary>
        Public Property DisplayAlerts As PpAlertLevel = PpAlertLevel.ppAlertsAll

        Public ReadOnly Property Presentations As Presentations
            Get
                Return m_presentations
            End Get
        End Property

        ''' <summary>Ends this PowerPoint instance: its presentations are closed.</summary>
        Public Sub Quit()
            m_presentations.CloseAll()
        End Sub
    End Class

    Public Class Presentations
        Private ReadOnly m_list As New List(Of Presentation)

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        ''' <summary>Opens a presentation: a PPTX-style file (a ZIP) counts its ppt/slides/slideN.xml entries; others have one slide.</summary>
        Public Function Open(FileName As String, Optional [ReadOnly] As MsoTriState = MsoTriState.msoFalse,
                             Optional Untitled As MsoTriState = MsoTriState.msoFalse, Optional WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            If Not File.Exists(FileName) Then
                Throw New COMException("PowerPoint can't open " & FileName & ": the file was not found.")
            End If
            Dim slides As Integer = 1
            Try
                ' ReadOnly, Untitled and WithWindow are ignored here, and a ZIP with no slide
                ' entries opens with 0 slides.
                Using archive As ZipArchive = ZipFile.OpenRead(FileName)
                    slides = archive.Entries.Where(Function(e) Regex.IsMatch(e.FullName, "^ppt/slides/slide\d+\.xml$")).Count()
                End Using
            Catch ex As InvalidDataException
                ' Not a ZIP: an older presentation, counted as one slide.
            End Try
            Dim presentation As New Presentation(Me, FileNameOf(FileName), slides)
            m_list.Add(presentation)
            Return presentation
        End Function

        Friend Sub Remove(presentation As Presentation)
            m_list.Remove(presentation)
        End Sub

        Friend Sub CloseAll()
            m_list.Clear()
        End Sub
    End Class

    Public Class Presentation
        Private ReadOnly m_presentations As Presentations
        Private ReadOnly m_name As String
        Private ReadOnly m_slides As Integer

        Friend Sub New(presentations As Presentations, name As String, slides As Integer)
            m_presentations = presentations
            m_name = name
            m_slides = slides
            Saved = MsoTriState.msoTrue
        End Sub

        Public Property Saved As MsoTriState

        Public Sub Close()
            m_presentations.Remove(Me)
        End Sub

        ''' <summary>Writes a PDF at Path: the presentation's file name and its number of slides, rendered through cupsfilter.</summary>
        Public Sub ExportAsFixedFormat(Path As String, FixedFormatType As PpFixedFormatType,
                                       Optional Intent As PpFixedFormatIntent = PpFixedFormatIntent.ppFixedFormatIntentScreen,
                                       Optional FrameSlides As MsoTriState = MsoTriState.msoFalse,
                                       Optional HandoutOrder As PpPrintHandoutOrder = PpPrintHandoutOrder.ppPrintHandoutVerticalFirst,
                                       Optional OutputType As PpPrintOutputType = PpPrintOutputType.ppPrintOutputSlides,
                                       Optional PrintHiddenSlides As MsoTriState = MsoTriState.msoFalse, Optional PrintRange As Object = Nothing,
                                       Optional RangeType As PpPrintRangeType = PpPrintRangeType.ppPrintAll, Optional SlideShowName As String = "",
                                       Optional IncludeDocProperties As Boolean = False, Optional KeepIRMSettings As Boolean = True,
                                       Optional DocStructureTags As Boolean = True, Optional BitmapMissingFonts As Boolean = True,
                                       Optional UseISO19005_1 As Boolean = False)
            ' XPS raises an error here although PowerPoint exports it; every later argument is
            ' ignored, and the PDF shows the name and slide count, not the slides.
            If FixedFormatType <> PpFixedFormatType.ppFixedFormatTypePDF Then
                Throw New COMException("This stand-in of PowerPoint exports only PDF.")
            End If
            TextToPdf(m_name & vbLf & "Slides: " & m_slides & vbLf, Path)
        End Sub
    End Class
End Namespace
