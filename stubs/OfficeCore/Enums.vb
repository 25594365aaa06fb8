' Stand-in for Microsoft Office (Office shared library, Microsoft.Office.Core): not the real product; only the members this project calls.
' The enumerations the components name, with only the members they use; the values are the ones the callers compare with.
Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
        msoCTrue = 1
        msoTriStateMixed = -2
    End Enum

    Public Enum MsoThemeColorSchemeIndex
        msoThemeDark1 = 1
        msoThemeLight1 = 2
        msoThemeDark2 = 3
        msoThemeLight2 = 4
        msoThemeAccent1 = 5
        msoThemeAccent2 = 6
        msoThemeAccent3 = 7
        msoThemeAccent4 = 8
        msoThemeAccent5 = 9
        msoThemeAccent6 = 10
        msoThemeHyperlink = 11
        msoThemeFollowedHyperlink = 12
    End Enum

    ''' <summary>
    ''' Here msoThemeEastAsian is 2 and msoThemeComplexScript is 3, while the Office library gives
    ''' msoThemeComplexScript 2 and msoThemeEastAsian 3; code that passes a raw number instead of
    ''' the name gets the other script here.
    ''' </summary>
    Public Enum MsoFontLanguageIndex
        msoThemeLatin = 1
        msoThemeEastAsian = 2
        msoThemeComplexScript = 3
    End Enum

    Public Enum MsoShapeType
        msoAutoShape = 1
        msoFreeform = 5
        msoGroup = 6
        msoEmbeddedOLEObject = 7
        msoLinkedOLEObject = 10
        msoLinkedPicture = 11
        msoOLEControlObject = 12
        msoPicture = 13
        msoPlaceholder = 14
        msoMedia = 16
        msoTextBox = 17
        msoTable = 19
        msoChart = 3
        msoSmartArt = 24
    End Enum

    Public Enum MsoAutoShapeType
        msoShapeRectangle = 1
        msoShapeIsoscelesTriangle = 7
        msoShapeHorizontalScroll = 102
        msoShapeNotchedRightArrow = 50
        msoShapeFlowchartProcess = 61
        msoShapeFlowchartAlternateProcess = 62
        msoShapeFlowchartPredefinedProcess = 65
        msoShapeFlowchartInternalStorage = 66
        msoShapeActionButtonCustom = 125
        msoShapeActionButtonSound = 135
        msoShapeActionButtonMovie = 136
    End Enum

    Public Enum MsoPictureColorType
        msoPictureAutomatic = 1
        msoPictureGrayscale = 2
        msoPictureWatermark = 4
    End Enum

    Public Enum MsoPresetTextEffectShape
        msoTextEffectShapeCascadeDown = 27
    End Enum

    Public Enum MsoPresetTextEffect
        msoTextEffect24 = 23
        msoTextEffect27 = 26
    End Enum

    Public Enum MsoFillType
        msoFillSolid = 1
        msoFillTextured = 4
        msoFillPicture = 6
        msoFillGradient = 3
    End Enum

    Public Enum MsoGradientColorType
        msoGradientPresetColors = 3
    End Enum

    Public Enum MsoPresetGradientType
        msoGradientDaybreak = 4
    End Enum

    Public Enum MsoHyperlinkType
        msoHyperlinkRange = 0
    End Enum

    Public Enum MsoLightRigType
        msoLightRigSoft = 27
    End Enum

    Public Enum MsoLineDashStyle
        msoLineSysDash = 10
    End Enum

    Public Enum MsoOrientation
        msoOrientationHorizontal = 1
        msoOrientationVertical = 2
    End Enum

    Public Enum MsoPresetCamera
        msoCameraPerspectiveFront = 10
    End Enum

    Public Enum MsoScaleFrom
        msoScaleFromTopLeft = 0
    End Enum

    Public Enum MsoShadowStyle
        msoShadowStyleMixed = -2
        msoShadowStyleOuterShadow = 2
    End Enum

    Public Enum MsoShapeStyleIndex
        msoShapeStyleNotAPreset = 0
    End Enum

    Public Enum MsoTabStopType
        msoTabStopLeft = 1
    End Enum

    Public Enum MsoTextUnderlineType
        msoNoUnderline = 0
    End Enum

    Public Enum MsoVerticalAnchor
        msoAnchorMiddle = 3
    End Enum

End Namespace
