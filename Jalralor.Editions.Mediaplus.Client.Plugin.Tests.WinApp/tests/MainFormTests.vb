Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms.Parameters

''' <summary>The program's main form: manual and serialized modes, their errors, the results button.</summary>
Public Class MainFormTests

    ''' <summary>
    ''' Each call starts from a fresh package with no received file. It runs the program in its own
    ''' domain and returns what the test component got in PreStart, or Nothing when no component
    ''' started.
    ''' </summary>
    Private Shared Function Run(ByVal drive As Action(Of ProgramDriver)) As V1.Component.SharedArgs
        ProgramDriver.LayOutPackage()
        Dim domain As AppDomain = Nothing
        Dim driver As ProgramDriver = ProgramDriver.Create(domain)
        Try
            driver.Start()
            drive(driver)
        Finally
            ' Closing and unloading in Finally end the program and its domain even when a driver
            ' step times out.
            driver.Close()
            AppDomain.Unload(domain)
        End Try

        ' LayOutPackage deleted this file, so its absence means PreStart never ran.
        If Not File.Exists(ProgramDriver.ReceivedFile) Then Return Nothing
        Dim received As V1.Component.SharedArgs = Nothing
        BinaryFormatter.Deserialize(received, File.ReadAllText(ProgramDriver.ReceivedFile))
        Return received
    End Function

    ''' <summary>
    ''' Click does not wait, so this polls up to 300 times at 100 ms, about 30 seconds. On timeout
    ''' it returns quietly and the test fails at its assertions instead.
    ''' </summary>
    Private Shared Sub WaitForComponent()
        For liTry As Integer = 1 To 300
            If File.Exists(ProgramDriver.ReceivedFile) Then Return
            Thread.Sleep(100)
        Next
    End Sub

    <Fact>
    Public Sub ManualModeStartsTheComponentWithTheUnitsOfTheRanges()
        Dim received = Run(Sub(driver)
                               driver.SelectComponent("Component")
                               ' The range 103-105 gives three units and 108 one more. The AU4x
                               ' prefix comes from the AuClassPrefix in the component's config.
                               driver.SetText("txtAuList", "103-105;108")
                               driver.SetText("txtAuListMES", "1")
                               driver.SetText("txtAuListComp", "2")
                               driver.Click("cmdStart")
                               WaitForComponent()
                           End Sub)

        Assert.NotNull(received)
        ' The unit from txtAuListMES follows the range units, and the unit from txtAuListComp
        ' comes last.
        Assert.Equal({"AU4x103", "AU4x104", "AU4x105", "AU4x108", "AU4x99001", "AU4x88002"}, received.AuList.Select(Function(au) au.ClasseName))
        Assert.All(received.AuList, Sub(au) Assert.Equal(AssignedUnit.Result.EnuState.Visited, au.Result.State))
        ' Index 0 is a range unit and index 4 the MES unit, so only the range unit shows page
        ' navigation.
        Assert.True(received.AuList(0).MainFormStates.IsComportement(MainFormStates.EnuComportementState.PageNavigationDisplayed))
        Assert.False(received.AuList(4).MainFormStates.IsComportement(MainFormStates.EnuComportementState.PageNavigationDisplayed))
        Assert.True(received.AuList(5).MainFormStates.IsItem(MainFormStates.EnuItemsState.AllPointsDisplayed))
        ' Next and Quit show on the toolbar for an interactive unit and a MES one.
        Assert.All({received.AuList(0), received.AuList(4)}, Sub(au) Assert.True(au.MainFormStates.IsItem(MainFormStates.EnuItemsState.cmdTest_Visible Or MainFormStates.EnuItemsState.cmdQuit_Visible)))
    End Sub

    <Fact>
    Public Sub SerializedModeStartsTheComponentWithThePastedText()
        Dim sent As New V1.Component.SharedArgs
        sent.AuList.Add(New V1.AssignedUnit.SharedArgs With {.ClasseName = "AU4x201"})
        Dim lsText As String = ""
        BinaryFormatter.Serialize(sent, lsText)

        Dim received = Run(Sub(driver)
                               driver.SelectComponent("Component")
                               driver.SelectTab(1)
                               ' The line break inserted at index 40 must not stop the program
                               ' from reading the pasted text. Insert needs the serialized text to
                               ' be at least 40 characters long.
                               driver.SetText("txtSerializedArgs", lsText.Insert(40, vbCrLf))
                               driver.Click("cmdStart")
                               WaitForComponent()
                           End Sub)

        Assert.Equal({"AU4x201"}, received.AuList.Select(Function(au) au.ClasseName))
    End Sub

    <Fact>
    Public Sub TheResultsButtonShowsTheComponentResults()
        Dim lsShown As String = Nothing
        Run(Sub(driver)
                driver.SelectComponent("Component")
                driver.SetText("txtAuList", "103")
                driver.Click("cmdStart")
                WaitForComponent()
                ' The test Manager's GetResults always returns AU4x103 scored 100 with the message
                ' Bien.
                driver.Click("Button1")
                lsShown = driver.CloseMessageBox()
            End Sub)

        Assert.Contains("AU4x103 : 100 Bien", lsShown)
    End Sub

    <Fact>
    Public Sub TheResultsButtonBeforeAnyStartShowsNoUnit()
        Dim lsShown As String = Nothing
        Run(Sub(driver)
                driver.Click("Button1")
                lsShown = driver.CloseMessageBox()
            End Sub)

        Assert.Equal("", lsShown)
    End Sub

    <Fact>
    Public Sub ABadRangeShowsItsErrorAndStartsNothing()
        Dim lsShown As String = Nothing
        Dim received = Run(Sub(driver)
                               driver.SelectComponent("Component")
                               driver.SetText("txtAuList", "10x-12")
                               driver.Click("cmdStart")
                               ' The range error stops the start, so no WaitForComponent follows.
                               lsShown = driver.CloseMessageBox()
                           End Sub)

        Assert.Contains("10x", lsShown)
        Assert.Null(received)
    End Sub

    <Fact>
    Public Sub AMissingComponentShowsItsExceptionInTheExplorer()
        Dim lines As String() = Nothing
        Run(Sub(driver)
                ' Missing's config names Missing.dll, which LayOutPackage never copies.
                driver.SelectComponent("Missing")
                driver.SetText("txtAuList", "103")
                driver.Click("cmdStart")
                ' The lines are the explorer tree's node texts, taken depth-first, so each
                ' assertion matches one whole node.
                lines = driver.CloseExceptionExplorer()
            End Sub)

        Assert.Contains("Exception Type : Jalralor.Editions.Common.Exceptions.WindowsApplicationException", lines)
        Assert.Contains("ErrorNumber : 2000002", lines)
        Assert.Contains("assemblyName : Missing.dll", lines)
    End Sub

End Class
