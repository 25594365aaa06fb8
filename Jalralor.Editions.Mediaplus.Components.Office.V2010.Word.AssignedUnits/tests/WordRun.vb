Imports System.Reflection
Imports Jalralor.Editions.Common.Runtime.Serialization
Imports ComponentArgs = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.SharedArgs
Imports UnitArgs = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit.SharedArgs
Imports Items = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms.Parameters.MainFormStates.EnuItemsState
Imports ResultState = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result.EnuState
Imports InteropManager = Jalralor.Editions.Mediaplus.Client.Plugin.Interop.Manager

''' <summary>
''' The Word 2010 component run as the WinApp runs it: Interop.Manager.Start on Office2010\Word with
''' serialized SharedArgs (the learner's folder in a temporary folder), then the main form's buttons;
''' message boxes are noted and answered. The learner's work is done on the Word stand-in the
''' component drives.
''' </summary>
Friend NotInheritable Class WordRun
    Implements IDisposable

    Public ReadOnly Manager As New InteropManager
    Public ReadOnly Asked As New List(Of ComponentArgs)
    Public ReadOnly Dialogs As New List(Of String)
    Public ReadOnly Exceptions As New List(Of String)
    Public ReadOnly PersonalFolder As String = Path.Combine(Path.GetTempPath(), "word2010-tests-" & Guid.NewGuid().ToString("N"))
    Public QuitArgs As ComponentArgs
    Public QuitMode As Integer = -1

    Public Sub New()
        Directory.CreateDirectory(PersonalFolder)
        AddHandler Manager.AskServer, Sub(serialized) Asked.Add(Read(serialized))
        AddHandler Manager.ExceptionThrown, Sub(serialized)
                                                Dim ex As Exception = Nothing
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
        args.Paths.BaseAnimatedAusUri = "http://localhost/Word2010/AnimatedAus/"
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
        AddHandler System.Windows.Forms.Application.Idle, AddressOf AnswerMessageBoxes
        Manager.Start(Path.Combine("Office2010", "Word"), serialized)
    End Sub

    ''' <summary>The WINWORD process of the running Word (its ApplicationManager's).</summary>
    Public ReadOnly Property WordProcess As Process
        Get
            Dim component As Assembly = Me.Component.GetType().Assembly
            Dim manager As Type = component.GetType(component.GetName().Name & ".My.Component.ApplicationManager")
            Return CType(manager.GetProperty("getProcess", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Process)
        End Get
    End Property

    ''' <summary>The running Word the component drives (its ApplicationManager's).</summary>
    Public ReadOnly Property Word As Microsoft.Office.Interop.Word.Application
        Get
            Dim component As Assembly = Me.Component.GetType().Assembly
            Dim manager As Type = component.GetType(component.GetName().Name & ".My.Component.ApplicationManager")
            Return CType(manager.GetProperty("Application", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Microsoft.Office.Interop.Word.Application)
        End Get
    End Property

    ''' <summary>The learner's copy of the exercise file.</summary>
    Public ReadOnly Property Document As Microsoft.Office.Interop.Word.Document
        Get
            Return Word.ActiveDocument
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

    ''' <summary>The results the server was told of, one per unit tested, in order.</summary>
    Public ReadOnly Property Results As List(Of Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result)
        Get
            Dim list As New List(Of Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result)
            For Each args As ComponentArgs In Asked
                list.Add(args.AuList.Cast(Of UnitArgs)().Last(Function(u) u.Result.IsState(ResultState.Result)).Result)
            Next
            Return list
        End Get
    End Property

    ''' <summary>Notes and closes with OK every message box that opens (they are modal on the form's thread).</summary>
    Private Sub AnswerMessageBoxes(sender As Object, e As EventArgs)
        Dim boxes As List(Of Form) = System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
        ' The component's own message box, reused for each message, even when the open forms miss it.
        Dim component As Object = Me.Component
        If component IsNot Nothing Then
            Dim messageBox As Object = component.GetType().GetProperty("FormsManager").GetValue(component).MessageBox
            boxes.Add(CType(messageBox.GetType().GetProperty("Form", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(messageBox), Form))
        End If
        For Each box As Form In boxes.Distinct()
            If box.Modal AndAlso box.Visible AndAlso box.Controls.ContainsKey("txtMessage") AndAlso Not answered.Contains(box) Then
                answered.Add(box)
                Dialogs.Add(box.Controls("txtMessage").Text)
                ' The box is reused and keeps its last result: it closes on a change of result.
                box.DialogResult = DialogResult.None
                box.DialogResult = DialogResult.OK
                AddHandler box.VisibleChanged, AddressOf Reopened
            End If
        Next
    End Sub

    Private ReadOnly answered As New HashSet(Of Form)

    ''' <summary>A box closed is answered anew the next time it opens.</summary>
    Private Sub Reopened(sender As Object, e As EventArgs)
        Dim box As Form = CType(sender, Form)
        If box.Visible Then Return
        RemoveHandler box.VisibleChanged, AddressOf Reopened
        answered.Remove(box)
    End Sub

    Private Shared Function Read(serialized As String) As ComponentArgs
        Dim args As ComponentArgs = Nothing
        BinaryFormatter.Deserialize(args, serialized)
        Return args
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler System.Windows.Forms.Application.Idle, AddressOf AnswerMessageBoxes
        Manager.Dispose()
        Try
            Directory.Delete(PersonalFolder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
