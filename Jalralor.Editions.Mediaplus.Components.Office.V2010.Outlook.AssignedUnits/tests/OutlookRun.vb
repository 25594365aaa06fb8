Imports System.Reflection
Imports System.Threading
Imports Jalralor.Editions.Common.Runtime.Serialization
Imports ComponentArgs = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.SharedArgs
Imports UnitArgs = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit.SharedArgs
Imports Items = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms.Parameters.MainFormStates.EnuItemsState
Imports ResultState = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result.EnuState
Imports InteropManager = Jalralor.Editions.Mediaplus.Client.Plugin.Interop.Manager

''' <summary>
''' The Outlook 2010 component run as the WinApp runs it: Interop.Manager.Start on Office2010\Outlook
''' with serialized SharedArgs, then the main form's buttons; message boxes are noted and answered.
''' The learner's work is done on the Outlook stand-in, which is the same running Outlook.
''' </summary>
Friend NotInheritable Class OutlookRun
    Implements IDisposable

    ''' <summary>
    ''' Each run owns its own manager, which is disposed in Dispose.
    ''' </summary>
    Public ReadOnly Manager As New InteropManager
    ''' <summary>
    ''' Every AskServer payload, deserialized in arrival order; LastResult reads the last one.
    ''' </summary>
    Public ReadOnly Asked As New List(Of ComponentArgs)
    ''' <summary>
    ''' Texts of the message boxes answered, in the order they opened.
    ''' </summary>
    Public ReadOnly Dialogs As New List(Of String)
    Public QuitArgs As ComponentArgs
    ''' <summary>
    ''' Stays -1 until Quit is raised, so callers can tell whether the component quit during Start.
    ''' </summary>
    Public QuitMode As Integer = -1
    Public ReadOnly Errors As New List(Of String)
    ''' <summary>
    ''' The thread that builds the run; AnswerMessageBoxes acts only on it.
    ''' </summary>
    Private ReadOnly pioThread As Thread = Thread.CurrentThread

    Public Sub New()
        ' Handlers are attached before Start, so events raised while starting are captured too.
        AddHandler Manager.AskServer, Sub(serialized) Asked.Add(Read(serialized))
        AddHandler Manager.ExceptionThrown, Sub(serialized)
                                                Dim ex As Exception = Nothing
                                                ' Deserialize fills ex through its ByRef argument.
                                                BinaryFormatter.Deserialize(ex, serialized)
                                                Errors.Add(ex.ToString())
                                            End Sub
        AddHandler Manager.Quit, Sub(serialized, mode)
                                     QuitArgs = Read(serialized)
                                     QuitMode = mode
                                 End Sub
    End Sub

    ''' <summary>Starts the component on these units (class names), as the WinApp's manual mode does.</summary>
    Public Sub Start(ParamArray units As String())
        Dim args As New ComponentArgs
        ' The trailing separator makes the URI name a directory, so relative paths resolve inside
        ' AnimatedAUs instead of replacing its last segment.
        args.Paths.BaseAnimatedAusUri = New Uri(Path.Combine(ComponentFolder, "AnimatedAUs") & Path.DirectorySeparatorChar).AbsoluteUri
        For Each name As String In units
            ' Reference drops the first two characters of the class name, e.g. "AU7x5101" gives
            ' "7x5101".
            Dim unit As New UnitArgs With {.ClasseName = name, .Reference = name.Substring(2), .TimeAllocated = 600}
            unit.Result.State = ResultState.Visited
            For Each item In {Items.cmdTest_Visible, Items.cmdQuit_Visible, Items.cmdStartAgain_Visible, Items.TimeBar_Visible}
                unit.MainFormStates.AddItemState(item)
            Next
            args.AuList.Add(unit)
        Next
        Dim serialized As String = ""
        BinaryFormatter.Serialize(args, serialized)
        ' Added before Start, because message boxes can open while the component starts.
        AddHandler System.Windows.Forms.Application.Idle, AddressOf AnswerMessageBoxes
        Manager.Start(Path.Combine("Office2010", "Outlook"), serialized)
    End Sub

    Public Shared ReadOnly Property ComponentFolder As String
        Get
            Return Path.Combine(Path.GetDirectoryName(GetType(InteropManager).Assembly.Location), "Office2010", "Outlook")
        End Get
    End Property

    ''' <summary>Every unit class of the component, in number order.</summary>
    Public Shared Function AllUnits() As String()
        Dim component = System.Reflection.Assembly.LoadFrom(Path.Combine(ComponentFolder, "Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.dll"))
        ' Keeps non-abstract types named AU7x plus digits and sorts them as strings, e.g.
        ' "AU7x5215" before "AU7x5301".
        Return component.GetTypes().Where(Function(t) Not t.IsAbstract AndAlso Text.RegularExpressions.Regex.IsMatch(t.Name, "^AU7x\d+$")).Select(Function(t) t.Name).OrderBy(Function(n) n).ToArray()
    End Function

    ''' <summary>The running Outlook the component drives.</summary>
    Public ReadOnly Property Outlook As Microsoft.Office.Interop.Outlook.Application
        Get
            ' A new Application object is created on every read of this property.
            Return New Microsoft.Office.Interop.Outlook.Application()
        End Get
    End Property

    Private ReadOnly Property Component As Object
        Get
            ' Reads the manager's non-public instance property pioComponentManager by reflection,
            ' so renaming it breaks every test.
            Return GetType(InteropManager).GetProperty("pioComponentManager", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Manager)
        End Get
    End Property

    Public ReadOnly Property MainForm As Form
        Get
            ' Walks FormsManager, then the private field pioMainFormManager, then its Form
            ' property, each found by name.
            Dim forms As Object = Component.GetType().GetProperty("FormsManager").GetValue(Component)
            Dim formManager = forms.GetType().GetField("pioMainFormManager", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(forms)
            Return CType(formManager.GetType().GetProperty("Form").GetValue(formManager), Form)
        End Get
    End Property

    Public Sub Click(buttonName As String)
        ' Only direct children of the main form are found by name.
        Dim button As Control = MainForm.Controls(buttonName)
        ' Both Visible and Enabled must hold, so a hidden or disabled button fails the test with
        ' its name.
        Assert.True(button.Visible And button.Enabled, buttonName)
        ' OnClick is protected, so it is invoked by reflection; the Click handlers run
        ' synchronously on this thread.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button, {EventArgs.Empty})
    End Sub

    ''' <summary>The result the server was last told of.</summary>
    Public ReadOnly Property LastResult As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Get
            Dim args As ComponentArgs = Asked.Last()
            ' Within the last payload, the last unit whose result is in the Result state; Last
            ' throws if nothing was asked or no unit has a result.
            Return args.AuList.Cast(Of UnitArgs)().Last(Function(u) u.Result.IsState(ResultState.Result)).Result
        End Get
    End Property

    ''' <summary>Notes and closes with OK every message box that opens (they are modal on the form's thread;
    ''' other threads' message loops, such as the wait dialog's, are left alone).</summary>
    Private Sub AnswerMessageBoxes(sender As Object, e As EventArgs)
        ' Other threads' message loops also raise Idle; only the run's own thread is handled.
        If Thread.CurrentThread IsNot pioThread Then Return
        ' ToList takes a snapshot, since closing forms changes OpenForms while looping.
        For Each box As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
            If box.Modal AndAlso box.Visible AndAlso box.Controls.ContainsKey("txtMessage") AndAlso box.Tag IsNot "answered" Then
                ' The tag marks the box, so later Idle events neither record it twice nor answer
                ' it again.
                box.Tag = "answered"
                Dialogs.Add(box.Controls("txtMessage").Text)
                ' Setting DialogResult closes the modal box; posting it lets the current Idle
                ' handler return first.
                box.BeginInvoke(New MethodInvoker(Sub() box.DialogResult = DialogResult.OK))
            End If
        Next
    End Sub

    Private Shared Function Read(serialized As String) As ComponentArgs
        Dim args As ComponentArgs = Nothing
        BinaryFormatter.Deserialize(args, serialized)
        Return args
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The Idle handler is removed before the manager is disposed, so no message boxes are
        ' answered after disposal.
        RemoveHandler System.Windows.Forms.Application.Idle, AddressOf AnswerMessageBoxes
        Manager.Dispose()
    End Sub

End Class
