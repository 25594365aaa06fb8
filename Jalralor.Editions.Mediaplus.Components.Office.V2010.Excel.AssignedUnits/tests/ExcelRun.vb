Imports System.Reflection
Imports Jalralor.Editions.Common.Runtime.Serialization
Imports ComponentArgs = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.SharedArgs
Imports UnitArgs = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit.SharedArgs
Imports Items = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Forms.Parameters.MainFormStates.EnuItemsState
Imports ResultState = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result.EnuState
Imports InteropManager = Jalralor.Editions.Mediaplus.Client.Plugin.Interop.Manager

''' <summary>
''' The Excel 2010 component run as the WinApp runs it: Interop.Manager.Start on Office2010\Excel with
''' serialized SharedArgs (the learner's folder in a temporary folder), then the main form's buttons;
''' message boxes are noted and answered. The learner's work is done on the Excel stand-in the
''' component drives.
''' </summary>
Friend NotInheritable Class ExcelRun
    Implements IDisposable

    Public ReadOnly Manager As New InteropManager
    Public ReadOnly Asked As New List(Of ComponentArgs)
    Public ReadOnly Dialogs As New List(Of String)
    Public ReadOnly Exceptions As New List(Of String)
    Public ReadOnly PersonalFolder As String = Path.Combine(Path.GetTempPath(), "excel2010-tests-" & Guid.NewGuid().ToString("N"))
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
        args.Paths.BaseAnimatedAusUri = "http://localhost/Excel2010/AnimatedAus/"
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
        LayOutPackage()
        Manager.Start(Path.Combine("Office2010", "Excel"), serialized)
    End Sub

    ''' <summary>
    ''' The Interop manager reads packages beside its own assembly. When the runner has loaded that
    ''' assembly from another test folder (several test assemblies in one process), the Excel package
    ''' built beside this one is laid out there too, as an installation would.
    ''' </summary>
    Private Shared Sub LayOutPackage()
        Dim programFolder As String = Path.GetDirectoryName(GetType(InteropManager).Assembly.Location)
        Dim built As String = Path.Combine(Path.GetDirectoryName(GetType(ExcelRun).Assembly.Location), "Office2010", "Excel")
        Dim target As String = Path.Combine(programFolder, "Office2010", "Excel")
        If String.Equals(Path.GetFullPath(built), Path.GetFullPath(target), StringComparison.OrdinalIgnoreCase) Then Return
        For Each source As String In Directory.GetFiles(built, "*", SearchOption.AllDirectories)
            Dim copy As String = Path.Combine(target, source.Substring(built.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(copy))
            If Not File.Exists(copy) OrElse File.GetLastWriteTimeUtc(copy) < File.GetLastWriteTimeUtc(source) Then File.Copy(source, copy, True)
        Next
    End Sub

    ''' <summary>The EXCEL process of the running Excel (its ApplicationManager's).</summary>
    Public ReadOnly Property ExcelProcess As Process
        Get
            Dim component As Assembly = Me.Component.GetType().Assembly
            Dim manager As Type = component.GetType(component.GetName().Name & ".My.Component.ApplicationManager")
            Return CType(manager.GetProperty("getProcess", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Process)
        End Get
    End Property

    ''' <summary>The running Excel the component drives (its ApplicationManager's).</summary>
    Public ReadOnly Property Excel As Microsoft.Office.Interop.Excel.Application
        Get
            Dim component As Assembly = Me.Component.GetType().Assembly
            Dim manager As Type = component.GetType(component.GetName().Name & ".My.Component.ApplicationManager")
            Return CType(manager.GetProperty("Application", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Microsoft.Office.Interop.Excel.Application)
        End Get
    End Property

    ''' <summary>The learner's copy of the exercise file (the active workbook).</summary>
    Public ReadOnly Property Workbook As Microsoft.Office.Interop.Excel.Workbook
        Get
            Return Excel.ActiveWorkbook
        End Get
    End Property

    ''' <summary>A sheet of the active workbook, by position.</summary>
    Public ReadOnly Property Sheet(index As Integer) As Microsoft.Office.Interop.Excel.Worksheet
        Get
            Return CType(Workbook.Worksheets(index), Microsoft.Office.Interop.Excel.Worksheet)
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
    Private answering As Form

    Private Sub AnswerMessageBoxes(sender As Object, e As EventArgs)
        ' A message box form can be shown again for the next message: the one being answered is
        ' skipped until its answer has been given.
        For Each box As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
            If box.Modal AndAlso box.Visible AndAlso box.Controls.ContainsKey("txtMessage") AndAlso box IsNot answering Then
                answering = box
                Dialogs.Add(box.Controls("txtMessage").Text)
                box.BeginInvoke(New MethodInvoker(Sub()
                                                      box.DialogResult = DialogResult.OK
                                                      answering = Nothing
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
        Try
            Directory.Delete(PersonalFolder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
