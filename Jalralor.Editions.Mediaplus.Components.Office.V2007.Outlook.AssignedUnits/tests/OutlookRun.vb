Imports System.Reflection
Imports System.Threading
Imports Jalralor.Editions.Common.Runtime.Serialization
Imports ComponentArgs = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.SharedArgs
Imports UnitArgs = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit.SharedArgs
Imports Items = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms.Parameters.MainFormStates.EnuItemsState
Imports ResultState = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result.EnuState
Imports InteropManager = Jalralor.Editions.Mediaplus.Client.Plugin.Interop.Manager

''' <summary>
''' The Outlook 2007 component run as the WinApp runs it: Interop.Manager.Start on Office2007\Outlook
''' with serialized SharedArgs, then the main form's buttons; message boxes are noted and answered.
''' The learner's work is done on the Outlook stand-in, which is the same running Outlook.
''' </summary>
Friend NotInheritable Class OutlookRun
    Implements IDisposable

    Public ReadOnly Manager As New InteropManager
    Public ReadOnly Asked As New List(Of ComponentArgs)
    Public ReadOnly Dialogs As New List(Of String)
    Public QuitArgs As ComponentArgs
    Public QuitMode As Integer = -1
    Public ReadOnly Errors As New List(Of String)

    Public Sub New()
        AddHandler Manager.AskServer, Sub(serialized) Asked.Add(Read(serialized))
        AddHandler Manager.ExceptionThrown, Sub(serialized)
                                                Dim ex As Exception = Nothing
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
        args.Paths.BaseAnimatedAusUri = New Uri(Path.Combine(ComponentFolder, "AnimatedAUs") & Path.DirectorySeparatorChar).AbsoluteUri
        For Each name As String In units
            Dim unit As New UnitArgs With {.ClasseName = name, .Reference = name.Substring(2), .TimeAllocated = 600}
            unit.Result.State = ResultState.Visited
            For Each item In {Items.cmdTest_Visible, Items.cmdQuit_Visible, Items.cmdStartAgain_Visible, Items.TimeBar_Visible}
                unit.MainFormStates.AddItemState(item)
            Next
            args.AuList.Add(unit)
        Next
        Dim serialized As String = ""
        BinaryFormatter.Serialize(args, serialized)
        ' The component takes the one OUTLOOK process of the session for its Outlook: the stand-in's
        ' Outlook left open here is closed, and one left by an earlier program (it ends within a second
        ' of it) is waited for.
        If Process.GetProcessesByName("OUTLOOK").Length > 0 Then Outlook.Quit()
        Dim deadline As Date = Date.UtcNow.AddSeconds(10)
        Do While Process.GetProcessesByName("OUTLOOK").Length > 0 AndAlso Date.UtcNow < deadline
            Threading.Thread.Sleep(100)
        Loop
        AddHandler System.Windows.Forms.Application.Idle, AddressOf AnswerMessageBoxes
        Manager.Start(Path.Combine("Office2007", "Outlook"), serialized)
    End Sub

    Public Shared ReadOnly Property ComponentFolder As String
        Get
            Return Path.Combine(Path.GetDirectoryName(GetType(InteropManager).Assembly.Location), "Office2007", "Outlook")
        End Get
    End Property

    ''' <summary>Every unit class of the component, in number order.</summary>
    Public Shared Function AllUnits() As String()
        Dim component = System.Reflection.Assembly.LoadFrom(Path.Combine(ComponentFolder, "Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.dll"))
        Return component.GetTypes().Where(Function(t) Not t.IsAbstract AndAlso Text.RegularExpressions.Regex.IsMatch(t.Name, "^AU7x\d+$")).Select(Function(t) t.Name).OrderBy(Function(n) n).ToArray()
    End Function

    ''' <summary>The running Outlook the component drives.</summary>
    Public ReadOnly Property Outlook As Microsoft.Office.Interop.Outlook.Application
        Get
            Return New Microsoft.Office.Interop.Outlook.Application()
        End Get
    End Property

    Private ReadOnly Property Component As Object
        Get
            Return GetType(InteropManager).GetProperty("pioComponentManager", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Manager)
        End Get
    End Property

    ''' <summary>The class name of the unit being run.</summary>
    Public ReadOnly Property CurrentUnit As String
        Get
            Dim unit As Object = Component.GetType().GetProperty("CurrentAU", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(Component)
            Return If(unit Is Nothing, "", unit.GetType().Name)
        End Get
    End Property

    Public ReadOnly Property MainForm As Form
        Get
            Dim forms As Object = Component.GetType().GetProperty("FormsManager").GetValue(Component)
            Dim formManager = forms.GetType().GetField("pioMainFormManager", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(forms)
            Return CType(formManager.GetType().GetProperty("Form").GetValue(formManager), Form)
        End Get
    End Property

    Public Sub Click(buttonName As String)
        Dim button As Control = MainForm.Controls(buttonName)
        Assert.True(button.Visible And button.Enabled, buttonName)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button, {EventArgs.Empty})
    End Sub

    ''' <summary>The result the server was last told of.</summary>
    Public ReadOnly Property LastResult As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Get
            Dim args As ComponentArgs = Asked.Last()
            Return args.AuList.Cast(Of UnitArgs)().Last(Function(u) u.Result.IsState(ResultState.Result)).Result
        End Get
    End Property

    ''' <summary>Notes and closes with OK every message box that opens (they are modal on the form's thread).</summary>
    Private Sub AnswerMessageBoxes(sender As Object, e As EventArgs)
        For Each box As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
            If box.Modal AndAlso box.Visible AndAlso box.Controls.ContainsKey("txtMessage") AndAlso box.Tag IsNot "answered" Then
                box.Tag = "answered"
                Dialogs.Add(box.Controls("txtMessage").Text)
                box.BeginInvoke(New MethodInvoker(Sub()
                                                      box.Tag = Nothing ' the same box is shown again for the next message
                                                      box.DialogResult = DialogResult.OK
                                                  End Sub))
            End If
        Next
    End Sub

    Private Shared Function Read(serialized As String) As ComponentArgs
        Dim args As ComponentArgs = Nothing
        BinaryFormatter.Deserialize(args, serialized)
        Return args
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler System.Windows.Forms.Application.Idle, AddressOf AnswerMessageBoxes
        Manager.Dispose()
        ' An Outlook the component left open (it keeps one it found running) is closed for the next run.
        If Process.GetProcessesByName("OUTLOOK").Length > 0 Then Outlook.Quit()
    End Sub

End Class
