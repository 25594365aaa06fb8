Namespace Tools
    ''' <summary>
    ''' The learner's own settings, saved in PreInit (My.Component.PreInit.SaveParamUser and
    ''' FinalTasks, AU1x5507 for the print margins) and handed back in TestComplete so that each
    ''' is restored as it was found.
    ''' </summary>
    Public Class UserParameters

        ''' <summary>ScreenTipScheme of the Office toolbars key, as read from the registry.</summary>
        Public Property ShowToolTips As String = "0"

        ''' <summary>The trust-bar state found before the exercise changed it.</summary>
        Public Property regTrustedBar_Value As Common.regState = Common.regState.NoKey

        ''' <summary>Custom print margins found in the registry (-1: the value did not exist).</summary>
        Public Property regCustomLeftMargin_Value As Integer = -1
        Public Property regCustomRightMargin_Value As Integer = -1
        Public Property regCustomTopMargin_Value As Integer = -1
        Public Property regCustomBottomMargin_Value As Integer = -1

    End Class
End Namespace
