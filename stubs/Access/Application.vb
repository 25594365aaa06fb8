' Stand-in for Microsoft Office (Access object model with DAO): not the real product; only the members this project calls.
' The application: while it is open a process named MSACCESS runs (Quit ends it); it opens one
' database file at a time (StandIn.vb reads and writes it), opens its tables, queries, forms and
' reports in a view, and tells which object is active.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Access

    Public Class _Application
        Private _process As StandInProcess
        Friend Database As Node
        Friend DatabasePath As String
        ' The objects open in a window, the active one last.
        Friend ReadOnly OpenObjects As New List(Of OpenObject)
        Private _visible As Boolean
        Private _userControl As Boolean

        Public Sub New()
            _process = StandInProcess.Start("MSACCESS")
        End Sub

        ''' <summary>
        ''' The caption of a modal dialog the user has left open in the application (empty: none).
        ''' While one is open, the application refuses calls from other programs, as Access does.
        ''' </summary>
        Public Property StandInModalDialog As String = ""

        Friend Sub CheckNotBusy()
            If _process Is Nothing Then Throw New COMException("The remote procedure call failed.", &H800706BE)
            If StandInModalDialog <> "" Then Throw New COMException("Call was rejected by callee.", &H80010001)
        End Sub

        Public Property Visible As Boolean
            Get
                CheckNotBusy()
                Return _visible
            End Get
            Set(value As Boolean)
                CheckNotBusy()
                _visible = value
            End Set
        End Property

        Public Property UserControl As Boolean
            Get
                CheckNotBusy()
                Return _userControl
            End Get
            Set(value As Boolean)
                CheckNotBusy()
                _userControl = value
            End Set
        End Property

        ''' <summary>Opens a database file (its stand-in form: the XML of StandIn.vb) as the current database.</summary>
        Public Sub OpenCurrentDatabase(ByVal filepath As String, Optional ByVal ReadOnlyPar As Boolean = False, Optional ByVal CurrentDatabasePassword As String = "")
            CheckNotBusy()
            If Database IsNot Nothing Then Throw New COMException("You already have the database open.", &H800A1D75)
            If Not File.Exists(filepath) Then Throw New COMException("Could not find file '" & filepath & "'.", &H800A0BBD)
            Dim root As Node = Node.Load(filepath)
            If root.Str("Password") <> "" AndAlso root.Str("Password") <> If(CurrentDatabasePassword, "") Then Throw New COMException("Not a valid password.", &H800A0C2D)
            Database = root
            DatabasePath = Path.GetFullPath(filepath)
            File.WriteAllText(LockPath, Environment.MachineName)
        End Sub

        Private ReadOnly Property LockPath As String
            Get
                Return Path.ChangeExtension(DatabasePath, ".laccdb")
            End Get
        End Property

        ''' <summary>Writes the current database back to its file.</summary>
        Friend Sub SaveDatabase()
            If Database IsNot Nothing Then Database.Save(DatabasePath)
        End Sub

        Public Sub CloseCurrentDatabase()
            CheckNotBusy()
            If Database Is Nothing Then Return
            OpenObjects.Clear()
            SaveDatabase()
            File.Delete(LockPath)
            Database = Nothing
            DatabasePath = Nothing
        End Sub

        ''' <summary>
        ''' The Option argument is ignored and the database is always written back through
        ''' CloseCurrentDatabase. Access instead follows the option, for example acQuitSaveNone
        ''' quits without saving.
        ''' </summary>
        Public Sub Quit(Optional ByVal [Option] As Object = Nothing)
            CloseCurrentDatabase()
            If _process IsNot Nothing Then _process.Stop()
            _process = Nothing
        End Sub

        ''' <summary>Deletes a control of a form open in design view.</summary>
        Public Sub DeleteControl(ByVal FormName As String, ByVal ControlName As String)
            CheckNotBusy()
            Dim open As OpenObject = FindOpen(AcObjectType.acForm, FormName)
            If open Is Nothing OrElse open.View <> AcCurrentView.acCurViewDesign Then Throw New COMException("The form '" & FormName & "' isn't open in Design view.", &H800A0846)
            For Each section As Node In open.Node.Items("Section")
                Dim control As Node = section.Find("Control", ControlName)
                If control IsNot Nothing Then
                    section.Children.Remove(control)
                    Return
                End If
            Next
            Throw New COMException("The control '" & ControlName & "' could not be found.", &H800A09F5)
        End Sub

        ''' <summary>The current database (Nothing when none is open).</summary>
        Public Function CurrentDb() As Dao.Database
            CheckNotBusy()
            If Database Is Nothing Then Return Nothing
            Return New Dao.Database(Database, DatabasePath)
        End Function

        Public ReadOnly Property DBEngine As Dao.DBEngine
            Get
                Return New Dao.DBEngine(Me)
            End Get
        End Property

        Public ReadOnly Property DoCmd As DoCmd
            Get
                CheckNotBusy()
                Return New DoCmd(Me)
            End Get
        End Property

        Public ReadOnly Property Forms As Forms
            Get
                Return New Forms(Me, AcObjectType.acForm)
            End Get
        End Property

        Public ReadOnly Property Reports As Reports
            Get
                Return New Reports(Me)
            End Get
        End Property

        Public ReadOnly Property Screen As Screen
            Get
                Return New Screen(Me)
            End Get
        End Property

        Public ReadOnly Property CurrentData As CurrentData
            Get
                Return New CurrentData(Me)
            End Get
        End Property

        Public ReadOnly Property CurrentProject As CurrentProject
            Get
                Return New CurrentProject(Me)
            End Get
        End Property

        Public ReadOnly Property CommandBars As CommandBars
            Get
                Return New CommandBars()
            End Get
        End Property

        Friend ReadOnly Property Active As OpenObject
            Get
                Return If(OpenObjects.Count = 0, Nothing, OpenObjects(OpenObjects.Count - 1))
            End Get
        End Property

        Public ReadOnly Property CurrentObjectType As AcObjectType
            Get
                Return If(Active Is Nothing, AcObjectType.acDefault, Active.Type)
            End Get
        End Property

        Public ReadOnly Property CurrentObjectName As String
            Get
                Return If(Active Is Nothing, "", Active.Name)
            End Get
        End Property

        ''' <summary>acSysCmdGetObjectState: 0 when the object is closed, 1 (open) otherwise.</summary>
        Public Function SysCmd(ByVal Action As AcSysCmdAction, Optional ByVal Argument2 As Object = Nothing, Optional ByVal Argument3 As Object = Nothing) As Object
            CheckNotBusy()
            ' Access returns flags for acSysCmdGetObjectState (1 open, 2 dirty, 4 new). This stub
            ' gives only 0 or 1.
            If Action = AcSysCmdAction.acSysCmdGetObjectState Then
                Return If(FindOpen(CType(CInt(Argument2), AcObjectType), CStr(Argument3)) Is Nothing, 0, 1)
            End If
            ' Every other action gives Nothing here, while Access answers many of them, such as
            ' acSysCmdAccessVer.
            Return Nothing
        End Function

        Friend Function FindOpen(ByVal type As AcObjectType, ByVal name As String) As OpenObject
            Return OpenObjects.FindLast(Function(o) o.Type = type AndAlso String.Equals(o.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The node of a saved object of the current database, by type and name.</summary>
        Friend Function Saved(ByVal type As AcObjectType, ByVal name As String) As Node
            If Database Is Nothing Then Throw New COMException("There is no current database.", &H800A09B6)
            Return Database.Find(KindOf(type), name)
        End Function

        Friend Shared Function KindOf(ByVal type As AcObjectType) As String
            Select Case type
                Case AcObjectType.acTable : Return "Table"
                Case AcObjectType.acQuery : Return "Query"
                Case AcObjectType.acForm : Return "Form"
                Case AcObjectType.acReport : Return "Report"
                Case AcObjectType.acMacro : Return "Macro"
                Case AcObjectType.acModule : Return "Module"
            End Select
            Return "DataAccessPage"
        End Function
    End Class

    Public Class Application
        Inherits _Application
    End Class

    <ProgId("Access.Application.14"), ComVisible(True)>
    Public Class ApplicationClass
        Inherits Application
    End Class

    ''' <summary>An object open in a window of the application, in a view.</summary>
    Friend Class OpenObject
        Friend Type As AcObjectType
        Friend Name As String
        Friend View As AcCurrentView
        Friend Node As Node
        ' The window's own state (datasheet selection, filter, sort…) that is not saved with the object.
        Friend ReadOnly Window As New Node("Window")
        Private _form As Form
        Friend ReadOnly Property Form As Form
            Get
                If _form Is Nothing Then _form = If(Type = AcObjectType.acReport, New Report(Me), New Form(Me))
                Return _form
            End Get
        End Property
    End Class

    ''' <summary>The actions of the application's menus and commands.</summary>
    Public Class DoCmd
        Private ReadOnly _application As _Application
        Friend Sub New(ByVal application As _Application)
            _application = application
        End Sub

        Private Sub Open(ByVal type As AcObjectType, ByVal name As String, ByVal view As AcCurrentView)
            Dim node As Node = _application.Saved(type, name)
            If node Is Nothing Then Throw New COMException("The object '" & name & "' doesn't exist.", &H800A1DB6)
            Dim open As OpenObject = _application.FindOpen(type, name)
            If open Is Nothing Then
                open = New OpenObject With {.Type = type, .Name = node.Name, .Node = node}
            Else
                _application.OpenObjects.Remove(open)
            End If
            open.View = view
            _application.OpenObjects.Add(open)
        End Sub

        Private Shared Function ViewOf(ByVal view As Object, ByVal normal As AcCurrentView) As AcCurrentView
            If view Is Nothing OrElse TypeOf view Is Global.System.Reflection.Missing Then Return normal
            Select Case CInt(view)
                Case AcView.acViewDesign : Return AcCurrentView.acCurViewDesign
                Case AcView.acViewPreview : Return AcCurrentView.acCurViewPreview
                Case AcView.acViewPivotTable : Return AcCurrentView.acCurViewPivotTable
                Case AcView.acViewPivotChart : Return AcCurrentView.acCurViewPivotChart
                Case AcView.acViewLayout : Return AcCurrentView.acCurViewLayout
            End Select
            Return normal
        End Function

        ''' <summary>
        ''' DataMode is ignored, so acReadOnly still opens an editable window, unlike in Access.
        ''' </summary>
        Public Sub OpenTable(ByVal TableName As String, Optional ByVal View As AcView = AcView.acViewNormal, Optional ByVal DataMode As AcOpenDataMode = AcOpenDataMode.acEdit)
            Open(AcObjectType.acTable, TableName, ViewOf(View, AcCurrentView.acCurViewDatasheet))
        End Sub

        Public Sub OpenQuery(ByVal QueryName As String, Optional ByVal View As AcView = AcView.acViewNormal, Optional ByVal DataMode As AcOpenDataMode = AcOpenDataMode.acEdit)
            Open(AcObjectType.acQuery, QueryName, ViewOf(View, AcCurrentView.acCurViewDatasheet))
        End Sub

        ''' <summary>
        ''' The filter, where condition, data mode, window mode and open arguments are all ignored
        ''' here. acPreview falls to form view, whereas Access opens a print preview.
        ''' </summary>
        Public Sub OpenForm(ByVal FormName As Object, Optional ByVal View As AcFormView = AcFormView.acNormal, Optional ByVal FilterName As Object = Nothing, Optional ByVal WhereCondition As Object = Nothing, Optional ByVal DataMode As AcFormOpenDataMode = AcFormOpenDataMode.acFormPropertySettings, Optional ByVal WindowMode As AcWindowMode = AcWindowMode.acWindowNormal, Optional ByVal OpenArgs As Object = Nothing)
            Dim current As AcCurrentView
            Select Case View
                Case AcFormView.acDesign : current = AcCurrentView.acCurViewDesign
                Case AcFormView.acFormDS : current = AcCurrentView.acCurViewDatasheet
                Case AcFormView.acLayout : current = AcCurrentView.acCurViewLayout
                Case AcFormView.acFormPivotTable : current = AcCurrentView.acCurViewPivotTable
                Case Else : current = AcCurrentView.acCurViewFormBrowse
            End Select
            Open(AcObjectType.acForm, CStr(FormName), current)
        End Sub

        Public Sub OpenReport(ByVal ReportName As Object, Optional ByVal View As AcView = AcView.acViewNormal, Optional ByVal FilterName As Object = Nothing, Optional ByVal WhereCondition As Object = Nothing, Optional ByVal WindowMode As AcWindowMode = AcWindowMode.acWindowNormal, Optional ByVal OpenArgs As Object = Nothing)
            ' The default acViewNormal opens the report in report view here. Access prints the
            ' report right away in that case, and it also applies the filter and where condition
            ' that this stub ignores.
            Open(AcObjectType.acReport, CStr(ReportName), ViewOf(View, AcCurrentView.acCurViewReportBrowse))
        End Sub

        ''' <summary>Selects an object: it becomes active (an open window comes forward).</summary>
        Public Sub SelectObject(ByVal ObjectType As AcObjectType, Optional ByVal ObjectName As Object = Nothing, Optional ByVal InDatabaseWindow As Object = Nothing)
            If _application.Saved(ObjectType, CStr(ObjectName)) Is Nothing Then Throw New COMException("The object '" & CStr(ObjectName) & "' doesn't exist.", &H800A1DB6)
            Dim open As OpenObject = _application.FindOpen(ObjectType, CStr(ObjectName))
            If open IsNot Nothing AndAlso Not (InDatabaseWindow IsNot Nothing AndAlso TypeOf InDatabaseWindow Is Boolean AndAlso CBool(InDatabaseWindow)) Then
                _application.OpenObjects.Remove(open)
                _application.OpenObjects.Add(open)
            End If
        End Sub

        ''' <summary>Closes an object (the active one for acDefault); acSaveYes writes the database file.</summary>
        Public Sub Close(Optional ByVal ObjectType As AcObjectType = AcObjectType.acDefault, Optional ByVal ObjectName As Object = Nothing, Optional ByVal Save As AcCloseSave = AcCloseSave.acSavePrompt)
            Dim open As OpenObject
            If ObjectType = AcObjectType.acDefault Then
                open = _application.Active
            Else
                open = _application.FindOpen(ObjectType, CStr(ObjectName))
            End If
            If open Is Nothing Then Return
            _application.OpenObjects.Remove(open)
            ' Only acSaveYes writes anything, and it writes the whole database file. The default
            ' acSavePrompt neither prompts nor saves, unlike in Access.
            If Save = AcCloseSave.acSaveYes Then _application.SaveDatabase()
        End Sub

        ''' <summary>
        ''' The object type and name are ignored and the whole database file is written. Access
        ''' saves only the named or active object.
        ''' </summary>
        Public Sub Save(Optional ByVal ObjectType As AcObjectType = AcObjectType.acDefault, Optional ByVal ObjectName As Object = Nothing)
            _application.SaveDatabase()
        End Sub

        Public Sub CloseDatabase()
            _application.CloseCurrentDatabase()
        End Sub

        ''' <summary>Goes to the first record of the active datasheet holding the text.</summary>
        Public Sub FindRecord(ByVal FindWhat As Object, Optional ByVal Match As AcFindMatch = AcFindMatch.acEntire, Optional ByVal MatchCase As Boolean = False, Optional ByVal Search As AcSearchDirection = AcSearchDirection.acSearchAll, Optional ByVal SearchAsFormatted As Boolean = False, Optional ByVal OnlyCurrentField As AcFindField = AcFindField.acCurrent, Optional ByVal FindFirst As Boolean = True)
            Dim open As OpenObject = _application.Active
            If open Is Nothing OrElse open.Node.Kind <> "Table" Then Return
            Dim rows As List(Of Node) = open.Node.Items("Row")
            ' Every field of every row is searched from the first record, and Search,
            ' SearchAsFormatted, OnlyCurrentField and FindFirst are ignored. Access by default
            ' (acCurrent) searches only the current field. Here only a table datasheet is
            ' searched; any other active object is skipped.
            For i As Integer = 0 To rows.Count - 1
                For Each key As String In rows(i).Order
                    Dim text As String = rows(i).Str(key)
                    Dim found As Boolean
                    Select Case Match
                        Case AcFindMatch.acAnywhere : found = text.IndexOf(CStr(FindWhat), If(MatchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) >= 0
                        Case AcFindMatch.acStart : found = text.StartsWith(CStr(FindWhat), If(MatchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
                        Case Else : found = String.Equals(text, CStr(FindWhat), If(MatchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
                    End Select
                    If found Then
                        open.Window.SetValue("CurrentRecord", i + 1)
                        open.Window.SetValue("ActiveField", key)
                        Return
                    End If
                Next
            Next
        End Sub
    End Class

    ''' <summary>The active objects of the application.</summary>
    Public Class Screen
        Private ReadOnly _application As _Application
        Friend Sub New(ByVal application As _Application)
            _application = application
        End Sub
        ''' <summary>The active table or query datasheet (or pivot-table view).</summary>
        Public ReadOnly Property ActiveDatasheet As Form
            Get
                Dim open As OpenObject = _application.Active
                If open Is Nothing OrElse (open.Type <> AcObjectType.acTable AndAlso open.Type <> AcObjectType.acQuery) OrElse open.View = AcCurrentView.acCurViewDesign Then
                    Throw New COMException("The expression you entered requires the control to be in the active window.", &H800A09E2)
                End If
                Return open.Form
            End Get
        End Property
        Public ReadOnly Property ActiveForm As Form
            Get
                ' The last open form is returned even when a table or report is the active window.
                ' Access raises an error for ActiveForm when the active window is not a form.
                Dim open As OpenObject = _application.OpenObjects.FindLast(Function(o) o.Type = AcObjectType.acForm)
                If open Is Nothing Then Throw New COMException("The expression you entered requires the control to be in the active window.", &H800A09E2)
                Return open.Form
            End Get
        End Property
    End Class

    ''' <summary>A saved object of the database, as the navigation pane lists it.</summary>
    Public Class AccessObject
        Private ReadOnly _application As _Application
        Private ReadOnly _type As AcObjectType
        Friend ReadOnly Node As Node
        Friend Sub New(ByVal application As _Application, ByVal type As AcObjectType, ByVal node As Node)
            _application = application
            _type = type
            Me.Node = node
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return Node.Name
            End Get
        End Property
        Public ReadOnly Property Type As AcObjectType
            Get
                Return _type
            End Get
        End Property
        ''' <summary>The view the object is open in (design when it is not open).</summary>
        Public ReadOnly Property CurrentView As AcCurrentView
            Get
                Dim open As OpenObject = _application.FindOpen(_type, Name)
                Return If(open Is Nothing, AcCurrentView.acCurViewDesign, open.View)
            End Get
        End Property
    End Class

    Public Class AllObjects
        Implements IEnumerable
        Private ReadOnly _application As _Application
        Private ReadOnly _type As AcObjectType
        Friend Sub New(ByVal application As _Application, ByVal type As AcObjectType)
            _application = application
            _type = type
        End Sub
        Private Function List() As List(Of AccessObject)
            If _application.Database Is Nothing Then Return New List(Of AccessObject)
            Return _application.Database.Items(_Application.KindOf(_type)).ConvertAll(Function(n) New AccessObject(_application, _type, n))
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal var As Object) As AccessObject
            Get
                If TypeOf var Is String Then
                    Dim found As AccessObject = List().Find(Function(o) String.Equals(o.Name, CStr(var), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("The object '" & CStr(var) & "' doesn't exist.", &H800A09B6)
                    Return found
                End If
                Return List()(CInt(var))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    Public Class CurrentData
        Private ReadOnly _application As _Application
        Friend Sub New(ByVal application As _Application)
            _application = application
        End Sub
        Public ReadOnly Property AllTables As AllObjects
            Get
                Return New AllObjects(_application, AcObjectType.acTable)
            End Get
        End Property
        Public ReadOnly Property AllQueries As AllObjects
            Get
                Return New AllObjects(_application, AcObjectType.acQuery)
            End Get
        End Property
    End Class

    Public Class CurrentProject
        Private ReadOnly _application As _Application
        Friend Sub New(ByVal application As _Application)
            _application = application
        End Sub
        Public ReadOnly Property AllForms As AllObjects
            Get
                Return New AllObjects(_application, AcObjectType.acForm)
            End Get
        End Property
        Public ReadOnly Property AllReports As AllObjects
            Get
                Return New AllObjects(_application, AcObjectType.acReport)
            End Get
        End Property
        Public ReadOnly Property AllMacros As AllObjects
            Get
                Return New AllObjects(_application, AcObjectType.acMacro)
            End Get
        End Property
        Public ReadOnly Property AllModules As AllObjects
            Get
                Return New AllObjects(_application, AcObjectType.acModule)
            End Get
        End Property
    End Class

    ''' <summary>The open forms (or reports), by name or position.</summary>
    Public Class Forms
        Implements IEnumerable
        Friend ReadOnly Application As _Application
        Private ReadOnly _type As AcObjectType
        Friend Sub New(ByVal application As _Application, ByVal type As AcObjectType)
            Me.Application = application
            _type = type
        End Sub
        Friend Function List() As List(Of Form)
            Return Application.OpenObjects.FindAll(Function(o) o.Type = _type).ConvertAll(Function(o) o.Form)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As Form
            Get
                If TypeOf Index Is String Then
                    Dim found As Form = List().Find(Function(f) String.Equals(f.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("The form name '" & CStr(Index) & "' is misspelled or refers to a form that isn't open.", &H800A0982)
                    Return found
                End If
                Return List()(CInt(Index))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    Public Class Reports
        Implements IEnumerable
        Private ReadOnly _forms As Forms
        Friend Sub New(ByVal application As _Application)
            _forms = New Forms(application, AcObjectType.acReport)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _forms.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As Report
            Get
                Return CType(_forms(Index), Report)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _forms.List().ConvertAll(Function(f) CType(f, Report)).GetEnumerator()
        End Function
    End Class

End Namespace
