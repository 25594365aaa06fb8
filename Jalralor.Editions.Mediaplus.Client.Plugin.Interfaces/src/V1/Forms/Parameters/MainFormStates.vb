Namespace V1.Forms.Parameters

    ''' <summary>Which items of the main form show for a unit, and how the form behaves.</summary>
    <Serializable()>
    Public Class MainFormStates

        <Flags()>
        Public Enum EnuItemsState As Long
            None = 0
            AllPageDisplayed = 1L << 0
            AllBookmarksPageDisplayed = 1L << 1
            BookmarksPageDisplayed = 1L << 2
            AllPointsDisplayed = 1L << 3
            CurrentPageNumberDisplayed = 1L << 4
            CurrentPageTitleDisplayed = 1L << 5
            CopyrightDisplayed = 1L << 6
            LegalNoticeDisplayed = 1L << 7
            PrintEnabled = 1L << 8
            ValuationEnabled = 1L << 9
            CanStart = 1L << 10
            ShowResponse = 1L << 11
            WebQuery_Visible = 1L << 12
            TimeBar_Visible = 1L << 13
            TimeBar_Disabled = 1L << 14
            AuCount_Visible = 1L << 15
            AuCorrectAnswerCount_Visible = 1L << 16
            cmdHelp_Visible = 1L << 17
            cmdHelp_Disabled = 1L << 18
            cmdLesson_Visible = 1L << 19
            cmdLesson_Enabled = 1L << 20
            cmdLesson_Disabled = 1L << 21
            cmdTest_Visible = 1L << 22
            cmdTest_Disabled = 1L << 23
            cmdQuit_Visible = 1L << 24
            cmdQuit_Disabled = 1L << 25
            cmdStartAgain_Visible = 1L << 26
            cmdStartAgain_Disabled = 1L << 27
        End Enum

        ''' <summary>
        ''' Behaviour flags are Integer powers of two from 1 to 16, combined with Or like the items.
        ''' </summary>
        <Flags()>
        Public Enum EnuComportementState
            None = 0
            PageNavigationDisplayed = 1
            VideoAuto = 2
            VideoTouch = 4
            ExitDialog = 8
            Anime = 16
        End Enum

        Public Property ItemsState As EnuItemsState = EnuItemsState.None

        Public Property ComportementState As EnuComportementState = EnuComportementState.None

        ''' <summary>
        ''' Or only adds bits: adding a flag already set changes nothing, and no method here clears
        ''' one.
        ''' </summary>
        Public Sub AddItemState(ByVal value As EnuItemsState)
            Me.ItemsState = Me.ItemsState Or value
        End Sub

        Public Sub AddComportementState(ByVal value As EnuComportementState)
            Me.ComportementState = Me.ComportementState Or value
        End Sub

        ''' <summary>
        ''' True only when every bit of value is set. With 320, IsItem(PrintEnabled) is True, but
        ''' IsItem(PrintEnabled Or ValuationEnabled) is False because 512 is missing. IsItem(None)
        ''' is always True, since (x And 0) = 0.
        ''' </summary>
        Public Function IsItem(ByVal value As EnuItemsState) As Boolean
            Return (Me.ItemsState And value) = value
        End Function

        ''' <summary>
        ''' Same all-bits rule as IsItem, applied to the behaviour flags.
        ''' </summary>
        Public Function IsComportement(ByVal value As EnuComportementState) As Boolean
            Return (Me.ComportementState And value) = value
        End Function

    End Class

End Namespace
