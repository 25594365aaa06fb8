''' <summary>
''' One exercise of each group, run as the program runs it: Next with nothing done gives 0 and the
''' unit's first failing message; the learner's action made on the PowerPoint stand-in gives 100.
''' </summary>
Public Class ExerciseTests

    ''' <summary>Runs one unit; the learner acts (or not) between InitComplete and Next.</summary>
    Private Shared Function Score(unit As String, action As Action(Of PowerPointRun)) As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' Disposing the run removes the Idle handler, disposes the Interop manager and deletes the
        ' temporary personal folder, so each unit scored here starts from a fresh component and
        ' folder.
        Using run As New PowerPointRun
            run.Start(unit)
            If action IsNot Nothing Then action(run)
            ' A single Next on a one-unit list must reach the end of the list: no exception raised
            ' through ExceptionThrown, no message box noted, and the Quit event fired with mode 3
            ' (QuitMode stays -1 until Quit fires).
            run.Click("cmdNext")
            ' Joining the exception texts into the failure message shows every reported exception,
            ' not only the first.
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Empty(run.Dialogs)
            Assert.Equal(3, run.QuitMode)
            ' Assert.Single fails unless exactly one result was asked of the server, and returns
            ' that one.
            Return Assert.Single(run.Results)
        End Using
    End Function

    ''' <summary>
    ''' Only the message prefix is checked, for example "Réponse B", so the rest of the response
    ''' text can change without breaking these tests.
    ''' </summary>
    Private Shared Sub AssertNotDone(unit As String, message As String)
        Dim r = Score(unit, Nothing)
        Assert.Equal(0, r.Score)
        Assert.StartsWith(message, r.Message)
    End Sub

    ''' <summary>
    ''' Here the message must match exactly, unlike the prefix check for a failure.
    ''' </summary>
    Private Shared Sub AssertDone(unit As String, action As Action(Of PowerPointRun))
        Dim r = Score(unit, action)
        Assert.Equal(100, r.Score)
        Assert.Equal("Bravo ! C'est réussi.", r.Message)
    End Sub

    <Fact>
    Public Sub Views_PanesShownAgainInTheNewPresentation()
        AssertNotDone("AU2x5101", "Réponse B")
        AssertDone("AU2x5101", Sub(run)
                                   run.PowerPoint.ActiveWindow.SplitHorizontal = 75
                                   run.PowerPoint.ActiveWindow.SplitVertical = 20
                               End Sub)
    End Sub

    <Fact>
    Public Sub Text_RulerShown()
        AssertNotDone("AU2x5208", "Réponse A")
        AssertDone("AU2x5208", Sub(run) run.PowerPoint.CommandBars.ExecuteMso("ViewRulerPowerPoint"))
    End Sub

    <Fact>
    Public Sub Shapes_SnapToGridTurnedOff()
        AssertNotDone("AU2x5303", "Réponse A")
        AssertDone("AU2x5303", Sub(run) run.Presentation.SnapToGrid = MsoTriState.msoFalse)
    End Sub

    <Fact>
    Public Sub Objects_BitmapObjectInserted()
        AssertNotDone("AU2x5407", "Réponse A")
        AssertDone("AU2x5407", Sub(run) run.Presentation.Slides(1).Shapes.AddOLEObject(ClassName:="Paint.Picture"))
    End Sub

    <Fact>
    Public Sub Masters_SlideNumbersOnEverySlideButTheTitle()
        AssertNotDone("AU2x5502", "Réponse B")
        AssertDone("AU2x5502", Sub(run)
                                   ' Slide 1 is skipped, so the title slide keeps its number
                                   ' hidden while slides 2 to Count show it.
                                   For i As Integer = 2 To run.Presentation.Slides.Count
                                       run.Presentation.Slides(i).HeadersFooters.SlideNumber.Visible = MsoTriState.msoTrue
                                   Next
                               End Sub)
    End Sub

    <Fact>
    Public Sub Review_PresentationMarkedAsFinal()
        AssertNotDone("AU2x5610", "Réponse A")
        AssertDone("AU2x5610", Sub(run) run.Presentation.Final = True)
    End Sub

    <Fact>
    Public Sub SlideShow_PenSetToTheExerciseColour()
        AssertNotDone("AU2x5524", "Réponse C")
        AssertDone("AU2x5524", Sub(run) run.Presentation.SlideShowSettings.PointerColor.RGB = 255)
    End Sub

    <Fact>
    Public Sub Presentations_NewPresentationFoundAfterAnOtherOneAU2x5215()
        ' The first new four-slide presentation has no shapes; the later one is the learner's answer.
        AssertDone("AU2x5215", Sub(run)
                                   ' The blank presentation is added before the answer, so the
                                   ' unit has to pass over a first new presentation that has four
                                   ' slides but no shapes and still find the later one.
                                   Dim other As Presentation = run.PowerPoint.Presentations.Add()
                                   Dim made As Presentation = run.PowerPoint.Presentations.Add()
                                   For i As Integer = 1 To 4
                                       other.Slides.Add(i, PpSlideLayout.ppLayoutBlank)
                                       made.Slides.Add(i, PpSlideLayout.ppLayoutText)
                                   Next
                                   ' The learner's presentation differs further by renaming its
                                   ' master's sixth custom layout.
                                   made.SlideMaster.CustomLayouts(6).Name = "CustomLayoutName"
                               End Sub)
    End Sub

    <Fact>
    Public Sub Masters_OnlyTheMasterBulletCharacterChangedStartsAgainAU2x5206()
        Using run As New PowerPointRun
            run.Start("AU2x5206")
            ' Changing only the first body level's bullet character on the master is enough for
            ' the unit to ask for a restart.
            run.Presentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).Levels(1).ParagraphFormat.Bullet.Character = 167
            run.Click("cmdNext")
            ' A restart shows its message box and tells the server nothing, so Asked stays empty.
            Assert.Equal({"La disposition de la diapositive a changé. L'exercice va recommencer."}, run.Dialogs)
            Assert.Empty(run.Asked)
        End Using
    End Sub

    <Fact>
    Public Sub Selection_TwoShapesSelectedScoreZeroAU2x5402()
        ' SelectAll selects every shape on slide 4; that selection is still a wrong answer and
        ' gives 0 with response A.
        Dim r = Score("AU2x5402", Sub(run) run.Presentation.Slides(4).Shapes.SelectAll())
        Assert.Equal(0, r.Score)
        Assert.StartsWith("Réponse A", r.Message)
    End Sub

    <Fact>
    Public Sub Tables_TableAddedAfterThePlaceholdersAU2x5408()
        AssertDone("AU2x5408", Sub(run) run.Presentation.Slides(2).Shapes.AddTable(4, 3))
    End Sub

    <Fact>
    Public Sub Animations_SubtitleWaveBeforeFlyAU2x5516()
        ' The title gets an old-style entry effect by all levels and a Fly effect, then the
        ' subtitle gets Wave before Fly; that order still scores 0 with response F.
        Dim r = Score("AU2x5516", Sub(run)
                                      Dim slide As Slide = run.Presentation.Slides(1)
                                      slide.Shapes(1).AnimationSettings.EntryEffect = 3588
                                      slide.Shapes(1).AnimationSettings.TextLevelEffect = PpTextLevelEffect.ppAnimateByAllLevels
                                      slide.TimeLine.MainSequence.AddEffect(slide.Shapes(1), MsoAnimEffect.msoAnimEffectFly)
                                      slide.TimeLine.MainSequence.AddEffect(slide.Shapes(2), MsoAnimEffect.msoAnimEffectWave)
                                      slide.TimeLine.MainSequence.AddEffect(slide.Shapes(2), MsoAnimEffect.msoAnimEffectFly)
                                  End Sub)
        Assert.Equal(0, r.Score)
        Assert.StartsWith("Réponse F", r.Message)
    End Sub

End Class
