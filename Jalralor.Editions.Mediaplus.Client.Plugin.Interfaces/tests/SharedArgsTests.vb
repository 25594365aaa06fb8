Imports Jalralor.Editions.Common.Runtime.Serialization
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports States = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms.Parameters.MainFormStates

''' <summary>
''' Checks that SharedArgs keeps its values through a BinaryFormatter round trip, and how AuList
''' moves through its units.
''' </summary>
Public Class SharedArgsTests

    ' Built the way the WinApp's manual mode builds it: timer, paths, web services, then units
    ' in the Visited state with their form states.
    Private Shared Function BuildLikeWinApp() As V1.Component.SharedArgs
        Dim args As New V1.Component.SharedArgs
        With args
            .Timer.Mode = V1.Component.Timer.EnuTimerMode.PerAU
            .Timer.GlobalTimeAllocated = 120
            .Paths.BaseVideoUri = "http://videos.example/"
            .Paths.UseCDRomForVideos = True
            .WebServices.URL = "http://ws.example/"
            .WebServices.Login = "default"
        End With
        ' Three units, each with 60 seconds, the Visited state, two item flags and one behaviour
        ' flag. The round-trip test looks for each of these afterwards.
        For Each name In {"AU4x101", "AU4x99001", "AU4x88001"}
            Dim au As New V1.AssignedUnit.SharedArgs
            au.ClasseName = name
            au.TimeAllocated = 60
            au.Result.State = AssignedUnit.Result.EnuState.Visited
            au.MainFormStates.AddItemState(States.EnuItemsState.CopyrightDisplayed)
            au.MainFormStates.AddItemState(States.EnuItemsState.PrintEnabled)
            au.MainFormStates.AddComportementState(States.EnuComportementState.PageNavigationDisplayed)
            args.AuList.Add(au)
        Next
        Return args
    End Function

    <Fact>
    Public Sub SharedArgs_SurvivesBinaryFormatterRoundTrip()
        Dim text As String = ""
        ' text receives the serialized form, and Deserialize then rebuilds a separate object from
        ' it into back.
        BinaryFormatter.Serialize(Of V1.Component.SharedArgs)(BuildLikeWinApp(), text)

        Dim back As V1.Component.SharedArgs = Nothing
        BinaryFormatter.Deserialize(Of V1.Component.SharedArgs)(back, text)

        Assert.Equal(V1.Component.Timer.EnuTimerMode.PerAU, back.Timer.Mode)
        Assert.True(back.Timer.IsEnabled)
        Assert.Equal(120, back.Timer.GlobalTimeAllocated)
        Assert.Equal("http://videos.example/", back.Paths.BaseVideoUri)
        Assert.True(back.Paths.UseCDRomForVideos)
        Assert.Equal("http://ws.example/", back.WebServices.URL)
        Assert.Equal("default", back.WebServices.Login)
        Assert.Equal(3, back.AuList.Count)
        ' CurrentIndex starts at -1, so no unit is current until the first GoNextAu.
        Assert.Null(back.AuList.CurrentAU)

        ' The index moves to 0, and Started is Or'ed into the Visited state set before
        ' serialization, so both flags hold on the first unit.
        back.AuList.GoNextAu(AssignedUnit.Result.EnuState.Started)
        Dim first = back.AuList.CurrentAU
        Assert.Equal("AU4x101", first.ClasseName)
        Assert.Equal(60, first.TimeAllocated)
        Assert.True(first.Result.IsState(AssignedUnit.Result.EnuState.Visited))
        Assert.True(first.Result.IsState(AssignedUnit.Result.EnuState.Started))
        Assert.True(first.MainFormStates.IsItem(States.EnuItemsState.PrintEnabled))
        Assert.False(first.MainFormStates.IsItem(States.EnuItemsState.ValuationEnabled))
        Assert.True(first.MainFormStates.IsComportement(States.EnuComportementState.PageNavigationDisplayed))
        Assert.False(first.MainFormStates.IsComportement(States.EnuComportementState.ExitDialog))
    End Sub

    ' The walk the base Manager makes through the list: next unit, results, global timer expiry.
    <Fact>
    Public Sub AuList_WalksUnitsAndCountsResults()
        Dim list = BuildLikeWinApp().AuList

        list.GoNextAu(AssignedUnit.Result.EnuState.Started)
        list.CurrentAU.Result.Score = CInt(AssignedUnit.Result.eScoreResult.Successful)
        list.CurrentAU.Result.SetState(AssignedUnit.Result.EnuState.Complete)
        ' Now at index 1. Complete was set only on unit 0, so TotalScoreAtLeast(100) counts 1.
        list.GoNextAu(AssignedUnit.Result.EnuState.Started)
        Assert.Equal(1, list.CurrentIndex)
        Assert.False(list.CurrentAU.Result.IsState(AssignedUnit.Result.EnuState.Complete))
        Assert.Equal(1, list.TotalScoreAtLeast(100))

        Dim expired As New AssignedUnit.Result With {.Score = 0, .Message = "time over"}
        ' The loop runs from CurrentIndex + 1 = 2 to Count - 1 = 2, so only list(2) gets the
        ' expired instance itself. The current unit and earlier ones keep their own results.
        list.SetAllNextAuResults(expired)
        Assert.Same(expired, list(2).Result)
        Assert.NotSame(expired, list(1).Result)
        Assert.Equal(100, list(0).Result.Score)

        ' The index goes to 2, then to 3, which equals Count, so CurrentAU is Nothing. A further
        ' call does not increment, because 3 < 3 is False, so the index stays at Count.
        list.GoNextAu(AssignedUnit.Result.EnuState.Started)
        list.GoNextAu(AssignedUnit.Result.EnuState.Started)
        Assert.Null(list.CurrentAU)
        list.GoNextAu(AssignedUnit.Result.EnuState.Started)
        Assert.Null(list.CurrentAU)
    End Sub

End Class
