Imports System.Reflection
Imports Jalralor.Editions.Common.Runtime.Serialization
Imports ComponentArgs = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.SharedArgs
Imports UnitArgs = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit.SharedArgs
Imports Items = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms.Parameters.MainFormStates.EnuItemsState
Imports ResultState = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result.EnuState
Imports InteropManager = Jalralor.Editions.Mediaplus.Client.Plugin.Interop.Manager

''' <summary>
''' The PowerPoint 2010 component run as the WinApp runs it: Interop.Manager.Start on Office2010\PowerPoint with
''' serialized SharedArgs (the learner's folder in a temporary folder), then the main form's buttons;
''' message boxes are noted and answered. The learner's work is done on the PowerPoint stand-in the
''' component drives.
''' </summary>
Friend NotInheritable Class PowerPointRun
    Implements IDisposable

    Public ReadOnly Manager As New InteropManager
    ''' <summary>
    ''' Each AskServer event is deserialized here, one entry per unit tested; Results reads them
    ''' back in the same order.
    ''' </summary>
    Public ReadOnly Asked As New List(Of ComponentArgs)
    Public ReadOnly Dialogs As New List(Of String)
    Public ReadOnly Exceptions As New List(Of String)
    ''' <summary>
    ''' The Guid in "N" format has 32 hex digits and no hyphens, so every run gets its own folder
    ''' under the temp path.
    ''' </summary>
    Public ReadOnly PersonalFolder As String = Path.Combine(Path.GetTempPath(), "powerpoint2010-tests-" & Guid.NewGuid().ToString("N"))
    Public QuitArgs As ComponentArgs
    Public QuitMode As Integer = -1

    Public Sub New()
        Directory.CreateDirectory(PersonalFolder)
        ' The handlers are attached in the constructor, before Start can be called, so events
        ' raised while the component starts are already recorded.
        AddHandler Manager.AskServer, Sub(serialized) Asked.Add(Read(serialized))
        AddHandler Manager.ExceptionThrown, Sub(serialized)
                                                Dim ex As Exception = Nothing
                                                ' Deserialize fills ex through its first argument.
                                                BinaryFormatter.Deserialize(ex, serialized)
                                                Exceptions.Add(ex.ToString())
                                            End Sub
        AddHandler Manager.Quit, Sub(serialized, mode)
                                     QuitArgs = Read(serialized)
                                     QuitMode = mode
                                 End Sub
    End Sub

    ''' <summary>Starts the component on these units (class names), as the WinApp's manual mode does.</summary>
    Public Sub Start(ParamArray units As String())
        Dim args As New ComponentArgs
        args.Paths.PersonalFolder = PersonalFolder
        args.Paths.BaseAnimatedAusUri = "http://localhost/PowerPoint2010/AnimatedAus/"
        For Each name As String In units
            ' Reference drops the first two characters of the class name, so "AU2x5103" gives
            ' "2x5103", the same stem as the working file "2x5103.pptx".
            Dim unit As New UnitArgs With {.ClasseName = name, .Reference = name.Substring(2), .TimeAllocated = 600}
            unit.Result.State = ResultState.Visited
            ' The test, quit, start-again and time-bar items are made visible for every unit.
            For Each item In {Items.cmdTest_Visible, Items.cmdQuit_Visible, Items.cmdStartAgain_Visible, Items.TimeBar_Visible}
                unit.MainFormStates.AddItemState(item)
            Next
            args.AuList.Add(unit)
        Next
        Dim serialized As String = ""
        BinaryFormatter.Serialize(args, serialized)
        ' The Idle handler is attached before Manager.Start, so a message box shown while the
        ' component starts is answered too.
        AddHandler System.Windows.Forms.Application.Idle, AddressOf AnswerMessageBoxes
        Manager.Start(Path.Combine("Office2010", "PowerPoint"), serialized)
    End Sub

    ''' <summary>The running PowerPoint the component drives (its ApplicationManager's).</summary>
    Public ReadOnly Property PowerPoint As Microsoft.Office.Interop.PowerPoint.Application
        Get
            ' The component assembly is found from the live component object, and its
            ' ApplicationManager type from that assembly's name.
            Dim component As Assembly = Me.Component.GetType().Assembly
            Dim manager As Type = component.GetType(component.GetName().Name & ".My.Component.ApplicationManager")
            ' The static Application property is read again on every access, so after PowerPoint
            ' is restarted this returns the new instance.
            Return CType(manager.GetProperty("Application", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Microsoft.Office.Interop.PowerPoint.Application)
        End Get
    End Property

    ''' <summary>The learner's copy of the exercise file.</summary>
    Public ReadOnly Property Presentation As Microsoft.Office.Interop.PowerPoint.Presentation
        Get
            ' ActivePresentation is the learner's copy only while it is the active one; once
            ' another presentation is activated, this returns that one instead.
            Return PowerPoint.ActivePresentation
        End Get
    End Property

    Private ReadOnly Property Component As Object
        Get
            ' A WithEvents field is compiled as a property of that name over a "_" field.
            Return GetType(InteropManager).GetProperty("pioComponentManager", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Manager)
        End Get
    End Property

    Public ReadOnly Property MainForm As Form
        Get
            ' FormsManager is a public property, while the main form's manager sits in the private
            ' field pioMainFormManager.
            Dim forms As Object = Component.GetType().GetProperty("FormsManager").GetValue(Component)
            Dim formManager = forms.GetType().GetField("pioMainFormManager", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(forms)
            Return CType(formManager.GetType().GetProperty("Form").GetValue(formManager), Form)
        End Get
    End Property

    Public Sub Click(buttonName As String)
        Dim button As Control = MainForm.Controls(buttonName)
        ' Using And rather than AndAlso evaluates both properties. A button that is hidden or
        ' disabled fails the test instead of being clicked.
        Assert.True(button.Visible And button.Enabled, buttonName)
        ' OnClick is protected on Control, so it is invoked by reflection; this raises the
        ' button's Click handlers the same way a user click does.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button, {EventArgs.Empty})
    End Sub

    ''' <summary>The results the server was told of, one per unit tested, in order.</summary>
    Public ReadOnly Property Results As List(Of Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result)
        Get
            Dim list As New List(Of Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result)
            For Each args As ComponentArgs In Asked
                ' The last unit whose result is in the Result state is the one just tested. Last
                ' throws if an ask carries no such unit.
                list.Add(args.AuList.Cast(Of UnitArgs)().Last(Function(u) u.Result.IsState(ResultState.Result)).Result)
            Next
            Return list
        End Get
    End Property

    ''' <summary>Notes and closes with OK every message box that opens (they are modal on the form's thread).</summary>
    Private Sub AnswerMessageBoxes(sender As Object, e As EventArgs)
        ' The open forms are copied first, because forms closing during the loop would change
        ' OpenForms.
        For Each box As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
            ' The "answered" tag marks a box once, so repeated Idle events before it closes do not
            ' note its message twice; txtMessage tells these boxes apart from other forms.
            If box.Modal AndAlso box.Visible AndAlso box.Controls.ContainsKey("txtMessage") AndAlso box.Tag IsNot "answered" Then
                box.Tag = "answered"
                Dialogs.Add(box.Controls("txtMessage").Text)
                ' Setting DialogResult closes the modal box; BeginInvoke posts it so the close
                ' runs after this Idle handler returns.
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
        ' Idle is a static event, so the handler is removed first; otherwise it would outlive this
        ' run.
        RemoveHandler System.Windows.Forms.Application.Idle, AddressOf AnswerMessageBoxes
        ' Disposing the manager also closes PowerPoint, as the lifecycle test checks.
        Manager.Dispose()
        Try
            ' The recursive delete can fail with an IOException if a file in the folder is still
            ' in use; the folder is then left in the temp path.
            Directory.Delete(PersonalFolder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
