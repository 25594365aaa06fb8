' Stand-in for Microsoft Office (PowerPoint object model): not the real product; only the members this project calls.
' The enumerations the PowerPoint component names, with the members it uses and PowerPoint's values for them,
' and the collection base every stand-in collection shares.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpViewType
        ppViewSlide = 1
        ppViewSlideMaster = 2
        ppViewNotesPage = 3
        ppViewHandoutMaster = 4
        ppViewNotesMaster = 5
        ppViewOutline = 6
        ppViewSlideSorter = 7
        ppViewTitleMaster = 8
        ppViewNormal = 9
        ppViewPrintPreview = 10
        ppViewThumbnails = 11
        ppViewMasterThumbnails = 12
    End Enum

    Public Enum PpWindowState
        ppWindowNormal = 1
        ppWindowMinimized = 2
        ppWindowMaximized = 3
    End Enum

    Public Enum PpTextStyleType
        ppDefaultStyle = 1
        ppTitleStyle = 2
        ppBodyStyle = 3
    End Enum

    Public Enum PpSlideLayout
        ppLayoutMixed = -2
        ppLayoutTitle = 1
        ppLayoutText = 2
        ppLayoutTwoColumnText = 3
        ppLayoutTable = 4
        ppLayoutTextAndChart = 5
        ppLayoutChartAndText = 6
        ppLayoutOrgchart = 7
        ppLayoutChart = 8
        ppLayoutTextAndClipart = 9
        ppLayoutClipartAndText = 10
        ppLayoutTitleOnly = 11
        ppLayoutBlank = 12
        ppLayoutObject = 16
        ppLayoutCustom = 32
    End Enum

    Public Enum PpSaveAsFileType
        ppSaveAsPresentation = 1
        ppSaveAsTemplate = 5
        ppSaveAsShow = 7
        ppSaveAsDefault = 11
        ppSaveAsOpenXMLPresentation = 24
        ppSaveAsOpenXMLTemplate = 26
        ppSaveAsOpenXMLShow = 28
        ppSaveAsXMLPresentation = 34
        ppSaveAsPDF = 32
    End Enum

    Public Enum PpSoundEffectType
        ppSoundEffectsMixed = -2
        ppSoundNone = 0
        ppSoundStopPrevious = 1
        ppSoundFile = 2
    End Enum

    Public Enum PpTextLevelEffect
        ppAnimateLevelMixed = -2
        ppAnimateLevelNone = 0
        ppAnimateByFirstLevel = 1
        ppAnimateBySecondLevel = 2
        ppAnimateByThirdLevel = 3
        ppAnimateByFourthLevel = 4
        ppAnimateByFifthLevel = 5
        ppAnimateByAllLevels = 16
    End Enum

    Public Enum PpTextUnitEffect
        ppAnimateUnitMixed = -2
        ppAnimateByParagraph = 0
        ppAnimateByWord = 1
        ppAnimateByCharacter = 2
    End Enum

    Public Enum PpSlideSizeType
        ppSlideSizeOnScreen = 1
        ppSlideSizeLetterPaper = 2
        ppSlideSizeA4Paper = 3
        ppSlideSizeCustom = 7
        ppSlideSizeOnScreen16x9 = 15
    End Enum

    Public Enum PpSlideShowRangeType
        ppShowAll = 1
        ppShowSlideRange = 2
        ppShowNamedSlideShow = 3
    End Enum

    Public Enum PpMouseActivation
        ppMouseClick = 1
        ppMouseOver = 2
    End Enum

    Public Enum PpEntryEffect
        ppEffectMixed = -2
        ppEffectNone = 0
        ppEffectSplitVerticalIn = 3588
        ppEffectDiamondOut = 3852
    End Enum

    Public Enum PpSelectionType
        ppSelectionNone = 0
        ppSelectionSlides = 1
        ppSelectionShapes = 2
        ppSelectionText = 3
    End Enum

    Public Enum PpAfterEffect
        ppAfterEffectMixed = -2
        ppAfterEffectNothing = 0
        ppAfterEffectHide = 1
        ppAfterEffectDim = 2
        ppAfterEffectHideOnClick = 3
    End Enum

    Public Enum PpSlideShowAdvanceMode
        ppSlideShowManualAdvance = 1
        ppSlideShowUseSlideTimings = 2
        ppSlideShowRehearseNewTimings = 3
    End Enum

    Public Enum PpPrintRangeType
        ppPrintAll = 1
        ppPrintSelection = 2
        ppPrintCurrent = 3
        ppPrintSlideRange = 4
        ppPrintNamedSlideShow = 5
    End Enum

    Public Enum PpPrintOutputType
        ppPrintOutputSlides = 1
        ppPrintOutputTwoSlideHandouts = 2
        ppPrintOutputThreeSlideHandouts = 3
        ppPrintOutputSixSlideHandouts = 4
        ppPrintOutputNotesPages = 5
        ppPrintOutputOutline = 6
    End Enum

    Public Enum PpParagraphAlignment
        ppAlignmentMixed = -2
        ppAlignLeft = 1
        ppAlignCenter = 2
        ppAlignRight = 3
        ppAlignJustify = 4
    End Enum

    Public Enum PpMediaType
        ppMediaTypeMixed = -2
        ppMediaTypeOther = 1
        ppMediaTypeMovie = 3
    End Enum

    Public Enum PpBulletType
        ppBulletMixed = -2
        ppBulletNone = 0
        ppBulletUnnumbered = 1
        ppBulletNumbered = 2
        ppBulletPicture = 3
    End Enum

    Public Enum PpActionType
        ppActionMixed = -2
        ppActionNone = 0
        ppActionNextSlide = 1
        ppActionHyperlink = 7
        ppActionPlay = 12
    End Enum

    ''' <summary>
    ''' A stand-in collection: 1-based Item by index, or by name where the items have one.
    ''' </summary>
    Public Class PpCollection(Of T)
        Implements IEnumerable

        Friend ReadOnly List As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As T
            Get
                ' Any String argument is taken as a name, never as an index, so "2" is looked up
                ' by name rather than as item 2. Items are compared in list order, ignoring case,
                ' and the first match is returned.
                If TypeOf Index Is String Then
                    For Each it As T In List
                        If String.Equals(NameOf_(it), CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return it
                    Next
                    Throw New COMException("The item " & CStr(Index) & " was not found in the collection.", &H80070057)
                End If
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > List.Count Then
                    Throw New COMException("Index out of bounds (" & i & ").", &H80070057)
                End If
                Return List(i - 1)
            End Get
        End Property

        ''' <summary>
        ''' Reflection looks for a public Name property on T, the declared item type, not on each
        ''' item's runtime type. If T has no such property, every lookup by name ends in the
        ''' not-found exception. Derived collections can override this to supply names another way.
        ''' </summary>
        Friend Overridable Function NameOf_(ByVal it As T) As String
            Dim p = GetType(T).GetProperty("Name")
            If p Is Nothing Then Return Nothing
            Return CStr(p.GetValue(it, Nothing))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' For Each runs over a copy of List, so items added or removed during the loop do not
            ' disturb it.
            Return New List(Of T)(List).GetEnumerator()
        End Function
    End Class

End Namespace
