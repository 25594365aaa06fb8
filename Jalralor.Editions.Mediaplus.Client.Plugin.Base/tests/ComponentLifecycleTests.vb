Imports System.Reflection
Imports System.Threading
Imports Jalralor.Editions.Common.Runtime.Serialization
Imports Jalralor.Editions.Common.Exceptions
Imports ComponentArgs = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.SharedArgs
Imports UnitArgs = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit.SharedArgs
Imports TimerMode = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.Timer.EnuTimerMode
Imports Items = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms.Parameters.MainFormStates.EnuItemsState
Imports ResultState = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result.EnuState
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports MessageBoxContent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

''' <summary>
''' The test component driven as the Interop manager drives a component: PreStart with the
''' serialized SharedArgs (two units, AU1 done, AU2 not done) beside its config.xml, Start, then the
''' main form's buttons and the timer. Message boxes are answered as they open.
''' </summary>
Public Class ComponentLifecycleTests
    Implements IDisposable

    ''' <summary>
    ''' Quit mode codes the Quit event passes; quitMode holds -1 until Quit is raised, so asserting
    ''' -1 shows the component has not quit.
    ''' </summary>
    Private Const AuListCompleted As Integer = 3, User As Integer = 1, TimerFinished As Integer = 2

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test starts with its own
    ''' Manager; only the position test replaces it midway.
    ''' </summary>
    Private component As New TestComponent.Manager
    ''' <summary>
    ''' Every SharedArgs sent through AskServer is deserialized and kept in order, so asked(1) is
    ''' the second send.
    ''' </summary>
    Private ReadOnly asked As New List(Of ComponentArgs)
    Private ReadOnly dialogs As New List(Of String)
    Private quitArgs As ComponentArgs
    Private quitMode As Integer = -1
    ''' <summary>
    ''' Holds the exception exactly as the component serialized it; the failing-unit test
    ''' deserializes it itself.
    ''' </summary>
    Private thrown As String

    Public Sub New()
        ' Log and both state queues are reached through their types and outlive an instance, so
        ' they are emptied here or entries from an earlier test would leak in.
        TestComponent.Manager.Log.Clear()
        TestComponent.AssignedUnits.Unit.PreTestStates.Clear()
        TestComponent.AssignedUnits.Unit.TestCompleteStates.Clear()
        ' Handlers are attached before Start so that no event from the first unit is missed.
        AddHandler component.AskServer, Sub(serialized) asked.Add(Read(serialized))
        AddHandler component.Quit, Sub(serialized, mode)
                                       quitArgs = Read(serialized)
                                       quitMode = mode
                                   End Sub
        AddHandler component.ExceptionThrown, Sub(serialized) thrown = serialized
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        component.Dispose()
    End Sub

    <Fact>
    Public Sub TwoUnitsRunFromStartToQuitAndTheirResultsGoToTheServer()
        ' Manual mode keeps timer events out of the way of the clicks.
        Start(TimerMode.Manual)

        Assert.Equal({"1.PreInit", "1.Init", "1.InitComplete", "ShowApplication"}, TestComponent.Manager.Log)
        Assert.True(MainForm.Visible)

        ' On a unit that is not the last, cmdNext runs its test, sends its result, then
        ' initializes the next unit without quitting.
        Click("cmdNext")
        Assert.Equal({"1.PreInit", "1.Init", "1.InitComplete", "ShowApplication", "1.PreTest", "1.Test", "1.TestComplete",
                      "2.PreInit", "2.Init", "2.InitComplete", "ShowApplication"}, TestComponent.Manager.Log)
        Dim first = Assert.Single(asked).AuList(0).Result
        Assert.Equal(100, first.Score)
        Assert.Equal("Well done & finished", first.Message)
        Assert.True(first.IsState(ResultState.Complete) And first.IsState(ResultState.Result))
        Assert.Equal(-1, quitMode)

        ' On the last unit, cmdNext sends the second result and then raises Quit with
        ' AuListCompleted.
        Click("cmdNext")
        Assert.Equal(2, asked.Count)
        Assert.Equal(0, asked(1).AuList(1).Result.Score)
        Assert.Equal("Not done yet", asked(1).AuList(1).Result.Message)
        Assert.Equal(AuListCompleted, quitMode)
        Assert.Equal({100, 0}, quitArgs.AuList.Select(Function(au) au.Result.Score))
    End Sub

    <Fact>
    Public Sub PreTestHoldsTheUnitOrStartsItAgainWithItsMessage()
        Start(TimerMode.Manual)
        ' Queued states are used one per PreTest, in order: the first click gets the wait state,
        ' the second the start-again state, and the third finds the queue empty.
        TestComponent.AssignedUnits.Unit.PreTestStates.Enqueue(New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, New MessageBoxContent With {.Message = "Save the workbook"}))
        TestComponent.AssignedUnits.Unit.PreTestStates.Enqueue(New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, New MessageBoxContent With {.Message = "The workbook was changed"}))

        Click("cmdNext")
        ' With the wait state the dialog shows and the log stops at 1.PreTest, so Test never runs.
        Assert.Equal({"Save the workbook"}, dialogs)
        Assert.Equal("1.PreTest", TestComponent.Manager.Log.Last())

        Click("cmdNext")
        Assert.Equal({"Save the workbook", "The workbook was changed"}, dialogs)
        ' Skip(5) drops the four start entries and the first 1.PreTest, leaving the second
        ' PreTest, the TestComplete that ends the unit and its fresh initialization.
        Assert.Equal({"1.PreTest", "1.TestComplete", "1.PreInit", "1.Init", "1.InitComplete", "ShowApplication"}, TestComponent.Manager.Log.Skip(5))
        Assert.Empty(asked)

        Click("cmdNext")
        Assert.Equal(100, Assert.Single(asked).AuList(0).Result.Score)
    End Sub

    <Fact>
    Public Sub AFailingUnitIsReportedToTheCallerAndTheExercisesGoOn()
        Start(TimerMode.Manual)
        ' A Nothing state makes the unit fail; the expected inner message is "The workbook cannot
        ' be read".
        TestComponent.AssignedUnits.Unit.PreTestStates.Enqueue(Nothing)

        Click("cmdNext")

        Dim ex As WindowsApplicationException = Nothing
        ' The failure arrives serialized through ExceptionThrown, while quitMode stays -1 and a
        ' further click still completes unit 1.
        BinaryFormatter.Deserialize(ex, thrown)
        Assert.Equal(2001610, ex.ErrorNumber)
        Assert.Equal("The workbook cannot be read", ex.InnerException.Message)
        Assert.Equal(-1, quitMode)
        Click("cmdNext")
        Assert.Equal(100, Assert.Single(asked).AuList(0).Result.Score)
    End Sub

    <Fact>
    Public Sub StartAgainEndsTheUnitAndRunsItAgain()
        Start(TimerMode.Manual)

        ' Start again calls TestComplete and re-initializes the unit without running Test or
        ' sending any result.
        Click("cmdStartAgain")

        Assert.Equal({"1.PreInit", "1.Init", "1.InitComplete", "ShowApplication", "1.TestComplete",
                      "1.PreInit", "1.Init", "1.InitComplete", "ShowApplication"}, TestComponent.Manager.Log)
        Assert.Empty(asked)
        Assert.Equal(-1, quitMode)
    End Sub

    <Fact>
    Public Sub QuitWaitsUntilBeforeQuitAllowsIt()
        ' With quitting refused, cmdQuit only shows "The application is busy" and leaves the unit
        ' open.
        component.AllowQuit = False
        Start(TimerMode.Manual)

        Click("cmdQuit")
        Assert.Equal({"The application is busy"}, dialogs)
        Assert.Equal(-1, quitMode)
        Assert.DoesNotContain("1.TestComplete", TestComponent.Manager.Log)

        component.AllowQuit = True
        Click("cmdQuit")
        Assert.Equal(User, quitMode)
        Assert.Equal("1.TestComplete", TestComponent.Manager.Log.Last())
    End Sub

    <Fact>
    Public Sub GlobalTimeOutEndsEveryUnitWithNoScore()
        ' One second is allocated for all units; WaitFor pumps messages until the timer raises
        ' Quit.
        Start(TimerMode.Global, globalTime:=1)

        WaitFor(Function() quitMode <> -1)

        Assert.Equal(TimerFinished, quitMode)
        Assert.Equal({"Time is up."}, dialogs)
        Assert.Contains("1.TestComplete", TestComponent.Manager.Log)
        ' Each unit, including AU2 which was never started, ends with score 0, the time-up message
        ' and the Complete state.
        For Each unit As UnitArgs In quitArgs.AuList
            Assert.Equal(0, unit.Result.Score)
            Assert.Equal("Time is up.", unit.Result.Message)
            Assert.True(unit.Result.IsState(ResultState.Complete))
        Next
    End Sub

    <Fact>
    Public Sub UnitTimeOutScoresTheUnitAndGoesToTheNext()
        ' Only AU1 gets one second; AU2 keeps 600, so only the first unit times out.
        Start(TimerMode.PerAU, firstUnitTime:=1)

        WaitFor(Function() TestComponent.Manager.Log.Contains("2.InitComplete"))

        Dim first = Assert.Single(asked).AuList(0).Result
        Assert.Equal(0, first.Score)
        Assert.Equal("Time is up.", first.Message)
        Assert.Contains("1.TestComplete", TestComponent.Manager.Log)
        ' DoesNotContain compares whole entries, so "1.TestComplete" does not match "1.Test"; this
        ' proves Test never ran.
        Assert.DoesNotContain("1.Test", TestComponent.Manager.Log)
        Assert.Equal(-1, quitMode)
    End Sub

    <Fact>
    Public Sub UnitTimeOutThatMovesOnLeavesTheNextUnitToTheLearner()
        Start(TimerMode.PerAU, firstUnitTime:=1)
        ' TestComplete here answers with a go-to-next state, so a second dialog follows the
        ' time-up one and unit 2 is initialized but not completed.
        TestComponent.AssignedUnits.Unit.TestCompleteStates.Enqueue(New ReadyState(ReadyState.EnuReadyState.ShowDialogAndGoToNextAU, New MessageBoxContent With {.Message = "The workbook was closed"}))

        WaitFor(Function() TestComponent.Manager.Log.Contains("2.InitComplete"))

        Assert.Equal({"Time is up.", "The workbook was closed"}, dialogs)
        Assert.DoesNotContain("2.TestComplete", TestComponent.Manager.Log)
        Assert.Equal(-1, quitMode)
    End Sub

    <Fact>
    Public Sub TheMainFormComesBackWhereTheLearnerLeftIt()
        ' The saved configuration is deleted first so the position read back can only come from
        ' the first component of this test.
        IO.File.Delete(IO.Path.Combine(FileIO.SpecialDirectories.CurrentUserApplicationData, "UserConfiguration.xml"))
        Start(TimerMode.Manual)
        MainForm.Location = New Drawing.Point(20, 30)
        ' The position must survive this Dispose and the construction of a new Manager for the
        ' assertion below to hold.
        component.Dispose()

        component = New TestComponent.Manager
        Start(TimerMode.Manual)

        Assert.Equal(New Drawing.Point(20, 30), MainForm.Location)
    End Sub

    <Fact>
    Public Sub TheNewInterfaceShowsItsMainFormInThePluginLanguage()
        ' Version "6.9.0" brings up the form with btnExercice and btnValidate instead of the cmd
        ' buttons.
        Start(TimerMode.Manual, siteVersion:="6.9.0")

        Assert.True(MainForm.Visible)
        Assert.Equal("Valider", MainForm.Controls("btnValidate").Text)
        Click("btnExercice")
        Click("btnValidate")

        Assert.Equal(100, Assert.Single(asked).AuList(0).Result.Score)
        Assert.Contains("2.InitComplete", TestComponent.Manager.Log)
    End Sub

    ' The wait dialog shown while a context initializes (closed here before its display delay).
    <Fact>
    Public Sub AClosedWaitDialogEndsItsThread()
        Dim waitDialog As New Base.V1.Forms.WaitDialogManager
        waitDialog.StartSplashScreen(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.None, "Titre", "Texte", 1000, 1500)
        ' The dialog's thread is read from a private field so the test can check that it ends.
        Dim dialogThread = CType(GetType(Base.V1.Forms.WaitDialogManager).GetField("pioCurrentThread", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(waitDialog), Thread)

        Assert.True(waitDialog.CloseSplashScreen(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.None))

        ' Join returns False if the thread is still alive after five seconds.
        Assert.True(dialogThread.Join(5000))
    End Sub

    ''' <summary>
    ''' SharedArgs as the WinApp builds them, serialized, then PreStart and Start.
    ''' </summary>
    Private Sub Start(mode As TimerMode, Optional globalTime As Integer = 0, Optional firstUnitTime As Integer = 600, Optional siteVersion As String = "")
        Dim args As New ComponentArgs
        args.SiteInformation.Version = siteVersion
        args.Timer.Mode = mode
        args.Timer.GlobalTimeAllocated = globalTime
        For Each name As String In {"AU1", "AU2"}
            ' Reference becomes "414111" for AU1 and "414112" for AU2; only AU1 takes the caller's
            ' time.
            Dim unit As New UnitArgs With {.ClasseName = name, .Reference = "41411" & name.Substring(2), .TimeAllocated = If(name = "AU1", firstUnitTime, 600)}
            unit.Result.State = ResultState.Visited
            ' The buttons and time bar are marked visible for each unit, because Click asserts the
            ' button is visible.
            unit.MainFormStates.AddItemState(Items.cmdTest_Visible)
            unit.MainFormStates.AddItemState(Items.cmdQuit_Visible)
            unit.MainFormStates.AddItemState(Items.cmdStartAgain_Visible)
            unit.MainFormStates.AddItemState(Items.TimeBar_Visible)
            args.AuList.Add(unit)
        Next
        Dim serialized As String = ""
        ' The serialized text comes back through the second argument.
        BinaryFormatter.Serialize(args, serialized)

        component.PreStart(serialized)
        ' Hooked after PreStart and before Start, so every dialog from Start on is recorded.
        AnswerMessageBoxes()
        component.Start()
    End Sub

    ''' <summary>
    ''' Notes each message box's text as it opens and closes it with OK.
    ''' </summary>
    Private Sub AnswerMessageBoxes()
        ' The message box form is reached through a non-public property.
        Dim box = CType(component.FormsManager.MessageBox.GetType().GetProperty("Form", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(component.FormsManager.MessageBox), Form)
        AddHandler box.VisibleChanged, Sub()
                                           ' VisibleChanged also fires when the box hides; only
                                           ' its opening is recorded.
                                           If Not box.Visible Then Return
                                           dialogs.Add(box.Controls("txtMessage").Text)
                                           ' BeginInvoke defers the answer until the modal loop
                                           ' runs, and setting DialogResult on a modal form closes
                                           ' it.
                                           box.BeginInvoke(New MethodInvoker(Sub() box.DialogResult = DialogResult.OK))
                                       End Sub
    End Sub

    Private ReadOnly Property MainForm As Form
        Get
            ' The manager is read from a private field as Object, so Form is resolved late-bound.
            Dim formManager = component.FormsManager.GetType().GetField("pioMainFormManager", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(component.FormsManager)
            Return CType(formManager.Form, Form)
        End Get
    End Property

    Private Sub Click(buttonName As String)
        Dim button As Control = MainForm.Controls(buttonName)
        Assert.True(button.Visible And button.Enabled, buttonName)
        ' Calling the protected OnClick raises Click at once on any Control, not only on buttons.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Lets the forms handle their messages (the timer's events come through them) until the
    ''' condition holds.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        ' After 30 seconds the loop stops and the assertion below fails if the condition never
        ' held.
        Dim limit As Date = Now.AddSeconds(30)
        While Not condition() AndAlso Now < limit
            ' Timer events are handled through the message loop, so they only arrive while
            ' DoEvents runs.
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Assert.True(condition())
    End Sub

    Private Shared Function Read(serialized As String) As ComponentArgs
        Dim args As ComponentArgs = Nothing
        ' Deserialize fills args through its first argument.
        BinaryFormatter.Deserialize(args, serialized)
        Return args
    End Function

End Class
