Imports System.Diagnostics

''' <summary>
''' Every unit of the component through its six phases, and the PreTest branches that send the
''' learner back.
''' </summary>
Public Class LifecycleTests

    ''' <summary>The units the component holds (AU2x5312 is compiled only with DTctPPT2007 defined).</summary>
    Friend Shared ReadOnly AllUnits As String() = {"AU2x5101", "AU2x5102", "AU2x5103", "AU2x5104", "AU2x5105", "AU2x5106", "AU2x5107", "AU2x5108", "AU2x5112", "AU2x5113", "AU2x5114", "AU2x5115", "AU2x5118", "AU2x5119", "AU2x5120", "AU2x5121", "AU2x5201", "AU2x5203", "AU2x5205", "AU2x5207", "AU2x5208", "AU2x5209", "AU2x5210", "AU2x5211", "AU2x5212", "AU2x5213", "AU2x5214", "AU2x5215", "AU2x5301", "AU2x5302", "AU2x5303", "AU2x5304", "AU2x5305", "AU2x5308", "AU2x5309", "AU2x5310", "AU2x5311", "AU2x5313", "AU2x5314", "AU2x5315", "AU2x5316", "AU2x5317", "AU2x5318", "AU2x5319", "AU2x5320", "AU2x5321", "AU2x5401", "AU2x5402", "AU2x5404", "AU2x5405", "AU2x5407", "AU2x5408", "AU2x5411", "AU2x5412", "AU2x5413", "AU2x5414", "AU2x5416", "AU2x5501", "AU2x5502", "AU2x5503", "AU2x5504", "AU2x5506", "AU2x5507", "AU2x5508", "AU2x5509", "AU2x5510", "AU2x5512", "AU2x5514", "AU2x5515", "AU2x5516", "AU2x5517", "AU2x5518", "AU2x5519", "AU2x5520", "AU2x5521", "AU2x5523", "AU2x5524", "AU2x5602", "AU2x5603", "AU2x5604", "AU2x5605", "AU2x5606", "AU2x5607", "AU2x5608", "AU2x5609", "AU2x5610", "AU2x588001", "AU2x588002", "AU2x588003", "AU2x588004", "AU2x588005", "AU2x588006", "AU2x588007", "AU2x588008", "AU2x588009", "AU2x588010", "AU2x588011", "AU2x588012", "AU2x588013", "AU2x588014", "AU2x588015", "AU2x599001", "AU2x599002", "AU2x599003", "AU2x599004", "AU2x599005", "AU2x599006", "AU2x599007", "AU2x599008"}

    ''' <summary>
    ''' Units that do not reach their Test here. The animated units 599001-599008 read their result
    ''' from the page's Flash object, which Mono's WebBrowser (no engine) does not give: Test fails.
    ''' AU2x5603 and AU2x5604 look for PowerPoint's visible main window, which the stand-in has not.
    ''' </summary>
    Friend Shared ReadOnly NotWalked As String() = {"AU2x5603", "AU2x5604", "AU2x599001", "AU2x599002", "AU2x599003", "AU2x599004", "AU2x599005", "AU2x599006", "AU2x599007", "AU2x599008"}

    <Fact>
    Public Sub EveryUnitRunsItsSixPhasesAndTheListEndsWithQuit()
        Dim units As String() = AllUnits.Except(NotWalked).ToArray()
        Using run As New PowerPointRun
            run.Start(units)
            For i As Integer = 1 To units.Length
                If run.QuitMode <> -1 Then Exit For
                run.Click("cmdNext")
            Next
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Empty(run.Dialogs)
            Assert.Equal(units.Length, run.Asked.Count)
            Assert.Equal(3, run.QuitMode)
            ' Nothing was done in any unit, so none scores 100.
            Dim results As List(Of Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) = run.Results
            Assert.Empty(units.Where(Function(unit, i) results(i).Score = 100))
            ' PowerPoint is closed with the component.
            run.Manager.Dispose()
            Assert.Empty(Process.GetProcessesByName("POWERPNT").Where(Function(p) Not p.HasExited))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWorkingPresentationStartsTheUnitAgain()
        Using run As New PowerPointRun
            run.Start("AU2x5103")
            run.Presentation.Close()
            run.Click("cmdNext")
            Assert.Equal({"La présentation de travail a été fermée. L'exercice va recommencer."}, run.Dialogs)
            Assert.Empty(run.Asked)
            ' The unit started again on a new copy of its file.
            Assert.Equal("2x5103.pptx", run.Presentation.Name)
            run.PowerPoint.ActiveWindow.ViewType = PpViewType.ppViewSlideSorter
            run.Click("cmdNext")
            Assert.Equal(100, Assert.Single(run.Results).Score)
        End Using
    End Sub

    <Fact>
    Public Sub DeletingASlideStartsTheUnitAgain()
        Using run As New PowerPointRun
            run.Start("AU2x5103")
            run.Presentation.Slides(2).Delete()
            run.Click("cmdNext")
            Assert.Equal({"Le nombre de diapositives de la présentation a changé. L'exercice va recommencer."}, run.Dialogs)
            Assert.Empty(run.Asked)
            Assert.Equal(3, run.Presentation.Slides.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DeletingALayoutTitleOfTheSecondDesignStartsTheUnitAgain()
        ' AU2x5506 tags the first shape of every layout of its two designs; the second design's
        ' layout 2 then starts with an untagged shape.
        Using run As New PowerPointRun
            run.Start("AU2x5506")
            run.Presentation.Designs(2).SlideMaster.CustomLayouts(2).Shapes(1).Delete()
            run.Click("cmdNext")
            Assert.Equal({"Des objets de la présentation ont été supprimés ou ajoutés. L'exercice va recommencer."}, run.Dialogs)
            Assert.Empty(run.Asked)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingPowerPointStartsTheUnitAgainInANewPowerPoint()
        Using run As New PowerPointRun
            run.Start("AU2x5103")
            Dim first As Microsoft.Office.Interop.PowerPoint.Application = run.PowerPoint
            first.Quit()
            run.Click("cmdNext")
            Assert.Equal({"PowerPoint a été fermé ou masqué. L'exercice va recommencer."}, run.Dialogs)
            Assert.NotSame(first, run.PowerPoint)
            run.PowerPoint.ActiveWindow.ViewType = PpViewType.ppViewSlideSorter
            run.Click("cmdNext")
            Assert.True(run.Exceptions.Count = 0, String.Join(vbLf, run.Exceptions))
            Assert.Equal(100, Assert.Single(run.Results).Score)
        End Using
    End Sub

    <Fact>
    Public Sub AnotherActivePresentationMakesTheLearnerWait()
        Using run As New PowerPointRun
            run.Start("AU2x5103")
            Dim working As Presentation = run.Presentation
            Dim other As Presentation = run.PowerPoint.Presentations.Add(MsoTriState.msoTrue)
            run.Click("cmdNext")
            Assert.Equal({"La présentation de travail n'est plus la présentation active. Affichez-la à nouveau avant de valider."}, run.Dialogs)
            Assert.Empty(run.Asked)
            ' Waiting: the same copy is still open, and the learner goes on with it.
            other.Close()
            working.Windows(1).Activate()
            working.Windows(1).ViewType = PpViewType.ppViewSlideSorter
            run.Click("cmdNext")
            Assert.Equal(100, Assert.Single(run.Results).Score)
        End Using
    End Sub

End Class
