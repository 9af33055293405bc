' Stand-in for Microsoft.Office.Interop.Word (Word's type library): the enumerations the module
' uses, with Word's own values.
Namespace Microsoft.Office.Interop.Word
    Public Enum WdAlertLevel
        wdAlertsNone = 0
        wdAlertsMessageBox = -2
        wdAlertsAll = -1
    End Enum

    Public Enum WdPrintOutRange
        wdPrintAllDocument = 0
        wdPrintSelection = 1
        wdPrintCurrentPage = 2
        wdPrintFromTo = 3
        wdPrintRangeOfPages = 4
    End Enum

    Public Enum WdPrintOutPages
        wdPrintAllPages = 0
        wdPrintOddPagesOnly = 1
        wdPrintEvenPagesOnly = 2
    End Enum

    Public Enum WdViewType
        wdNormalView = 1
        wdOutlineView = 2
        wdPrintView = 3
        wdPrintPreview = 4
        wdMasterView = 5
        wdWebView = 6
        wdReadingView = 7
    End Enum

    ''' <summary>
    ''' Word's own WdSaveFormat and WdUnits have many more members than the ones listed here. Only
    ''' these names exist in this stub, so code that uses any other member will not compile against
    ''' it.
    ''' </summary>
    Public Enum WdSaveFormat
        wdFormatPDF = 17
    End Enum

    Public Enum WdUnits
        wdLine = 5
        wdStory = 6
    End Enum

    Public Enum WdMovementType
        wdMove = 0
        wdExtend = 1
    End Enum

    Public Enum WdOrientation
        wdOrientPortrait = 0
        wdOrientLandscape = 1
    End Enum

    Public Enum WdHeaderFooterIndex
        wdHeaderFooterPrimary = 1
        wdHeaderFooterFirstPage = 2
        wdHeaderFooterEvenPages = 3
    End Enum

    Public Enum WdPageNumberAlignment
        wdAlignPageNumberLeft = 0
        wdAlignPageNumberCenter = 1
        wdAlignPageNumberRight = 2
    End Enum

    Public Enum WdRelativeVerticalPosition
        wdRelativeVerticalPositionMargin = 0
        wdRelativeVerticalPositionPage = 1
        wdRelativeVerticalPositionParagraph = 2
        wdRelativeVerticalPositionLine = 3
    End Enum

    Public Enum WdRelativeHorizontalSize
        wdRelativeHorizontalSizeMargin = 0
        wdRelativeHorizontalSizePage = 1
    End Enum

    Public Enum WdRelativeHorizontalPosition
        wdRelativeHorizontalPositionMargin = 0
        wdRelativeHorizontalPositionPage = 1
        wdRelativeHorizontalPositionColumn = 2
        wdRelativeHorizontalPositionCharacter = 3
    End Enum

    Public Enum WdPreferredWidthType
        wdPreferredWidthAuto = 1
        wdPreferredWidthPercent = 2
        wdPreferredWidthPoints = 3
    End Enum

    Public Enum WdAutoFitBehavior
        wdAutoFitFixed = 0
        wdAutoFitContent = 1
        wdAutoFitWindow = 2
    End Enum
End Namespace
