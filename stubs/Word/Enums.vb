' Stand-in for Microsoft Office (Word object model): not the real product; only the members this project calls.
' The enumerations the Word component names, with the members it uses and Word's values for them.
Namespace Microsoft.Office.Interop.Word

    Public Enum WdWindowState
        wdWindowStateNormal = 0
        wdWindowStateMaximize = 1
        wdWindowStateMinimize = 2
    End Enum

    Public Enum WdViewType
        wdNormalView = 1
        wdOutlineView = 2
        wdPrintView = 3
        wdPrintPreview = 4
        wdMasterView = 5
        wdWebView = 6
        wdReadingView = 7
        wdConflictView = 8
    End Enum

    Public Enum WdSaveOptions
        wdDoNotSaveChanges = 0
        wdPromptToSaveChanges = -2
        wdSaveChanges = -1
    End Enum

    Public Enum WdDefaultFilePath
        wdDocumentsPath = 0
        wdPicturesPath = 1
        wdUserTemplatesPath = 2
        wdWorkgroupTemplatesPath = 3
    End Enum

    Public Enum WdMailMergeMainDocType
        wdNotAMergeDocument = -1
        wdFormLetters = 0
        wdMailingLabels = 1
        wdEnvelopes = 2
        wdCatalog = 3
        wdEMail = 4
        wdFax = 5
        wdDirectory = 3
    End Enum

    Public Enum WdHeaderFooterIndex
        wdHeaderFooterPrimary = 1
        wdHeaderFooterFirstPage = 2
        wdHeaderFooterEvenPages = 3
    End Enum

    Public Enum WdParagraphAlignment
        wdAlignParagraphLeft = 0
        wdAlignParagraphCenter = 1
        wdAlignParagraphRight = 2
        wdAlignParagraphJustify = 3
    End Enum

    Public Enum WdBorderType
        wdBorderTop = -1
        wdBorderLeft = -2
        wdBorderBottom = -3
        wdBorderRight = -4
        wdBorderHorizontal = -5
        wdBorderVertical = -6
    End Enum

    Public Enum WdLineStyle
        wdLineStyleNone = 0
        wdLineStyleSingle = 1
        wdLineStyleDot = 2
        wdLineStyleDashSmallGap = 3
        wdLineStyleDouble = 7
    End Enum

    ''' <summary>Widths in eighths of a point, as a docx w:sz holds them.</summary>
    Public Enum WdLineWidth
        wdLineWidth025pt = 2
        wdLineWidth050pt = 4
        wdLineWidth075pt = 6
        wdLineWidth100pt = 8
        wdLineWidth150pt = 12
        wdLineWidth225pt = 18
        wdLineWidth300pt = 24
        wdLineWidth450pt = 36
        wdLineWidth600pt = 48
    End Enum

    Public Enum WdColor
        wdColorAutomatic = -16777216
        wdColorBlack = 0
        wdColorWhite = 16777215
    End Enum

    Public Enum WdInformation
        wdActiveEndPageNumber = 3
        wdNumberOfPagesInDocument = 4
    End Enum

    Public Enum WdFieldType
        wdFieldEmpty = -1
        wdFieldIf = 7
        wdFieldMergeField = 59
        wdFieldNextIf = 42
        wdFieldSkipIf = 43
        wdFieldPage = 33
        wdFieldNumPages = 26
        wdFieldDate = 31
        wdFieldTOC = 13
    End Enum

    Public Enum WdBuiltInProperty
        wdPropertyTitle = 1
        wdPropertySubject = 2
        wdPropertyAuthor = 3
        wdPropertyWords = 15
    End Enum

End Namespace
