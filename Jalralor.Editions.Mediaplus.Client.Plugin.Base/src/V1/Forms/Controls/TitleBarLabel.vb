Namespace V1.Forms.Controls

    ''' <summary>
    ''' The caption shown in FlatForm's own title bar (the form has no system border).
    ''' </summary>
    Public Class TitleBarLabel
        Inherits Label

    End Class

End Namespace
