' Stand-in for Microsoft Office (Excel object model, Microsoft.Office.Interop.Excel): not the real product; only the members this project calls.
' The application: its workbooks, the active window/sheet/cell, a few options, and an EXCEL process
' that runs while it is open (Quit ends it).
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Public MustInherit Class _Application
        Public Property ScreenUpdating As Boolean = True
    End Class

    <System.Runtime.InteropServices.ProgId("Excel.Application")>
    Public Class Application
        Inherits _Application

        Private _process As StandInProcess
        Private ReadOnly _workbooks As Workbooks
        Private ReadOnly _customLists As New List(Of String())

        Public Sub New()
            _process = StandInProcess.Start("EXCEL")
            _workbooks = New Workbooks(Me)
            Me.AddIns = New AddIns(Me)
            ' The worksheet menu bar, with the built-in control the exercises run by its Id
            ' (1964); running it changes nothing the stand-in keeps.
            CommandBars.Add("Worksheet Menu Bar").Controls.Add(Id:=1964)
        End Sub

        ''' <summary>The running EXCEL process (Nothing once Quit).</summary>
        Public ReadOnly Property StandInProcess As StandInProcess
            Get
                Return _process
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property Name As String = "Microsoft Excel"
        ''' <summary>
        ''' Fixed at 14.0 whatever is installed, where Excel reports its own version.
        ''' </summary>
        Public ReadOnly Property Version As String = "14.0"
        Public Property Caption As String = "Microsoft Excel"
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean = True
        Public Property Interactive As Boolean = True
        ''' <summary>False while a cell is being edited (or a modal dialog is open): Excel does not take calls then.</summary>
        Public Property Ready As Boolean = True
        Public Property DisplayCommentIndicator As XlCommentDisplayMode = XlCommentDisplayMode.xlCommentIndicatorOnly
        Public Property ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1
        Public Property DefaultFilePath As String = IO.Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        Public ReadOnly Property AddIns As AddIns
        Public ReadOnly Property AutoRecover As New AutoRecover
        Public ReadOnly Property SpellingOptions As New SpellingOptions
        Public ReadOnly Property CommandBars As New CommandBars
        ''' <summary>
        ''' Always 0 here, where Excel gives the handle of its main window.
        ''' </summary>
        Public ReadOnly Property Hwnd As Integer = 0

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return _workbooks
            End Get
        End Property

        Public ReadOnly Property Windows As Windows
            Get
                ' Builds a new list on each read, so a Windows object taken earlier does not
                ' follow workbooks opened or closed later, unlike Excel's live collection.
                Return New Windows(_workbooks.Visible.Select(Function(w) w.Window))
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return _workbooks.Active
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return If(_workbooks.Active Is Nothing, Nothing, _workbooks.Active.Window)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return If(_workbooks.Active Is Nothing, Nothing, _workbooks.Active.ActiveSheet)
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Dim sheet As Worksheet = TryCast(ActiveSheet, Worksheet)
                Return If(sheet Is Nothing, Nothing, sheet.ActiveCell)
            End Get
        End Property

        Public ReadOnly Property Selection As Object
            Get
                Dim sheet As Worksheet = TryCast(ActiveSheet, Worksheet)
                If sheet Is Nothing Then Return Nothing
                Return If(sheet.SelectedObject, sheet.Selection)
            End Get
        End Property

        Public Function Evaluate(ByVal Name As Object) As Object
            Dim sheet As Worksheet = TryCast(ActiveSheet, Worksheet)
            Return sheet.Evaluate(Name)
        End Function

        ''' <summary>
        ''' Runs a macro "Book!Module.Procedure". The stand-in knows the one procedure the project's
        ''' macro workbook holds: GetRep, the default file folder.
        ''' </summary>
        Public Function Run(ByVal Macro As Object, ParamArray Args() As Object) As Object
            ' Only the procedure after the last dot counts, case-insensitively: for
            ' "Tools.xlsm!Module1.SetRep" it is SetRep, and Tools.xlsm must be found among the
            ' workbooks. The module is never checked, and any name other than GetRep or SetRep
            ' throws, where Excel runs whatever macro the open workbooks hold.
            Dim name As String = CStr(Macro)
            Dim procedure As String = name.Substring(name.LastIndexOf("."c) + 1)
            Dim book As String = If(name.Contains("!"), name.Substring(0, name.IndexOf("!"c)), "")
            If book.Length > 0 AndAlso _workbooks.Find(book) Is Nothing Then
                Throw New System.Runtime.InteropServices.COMException("The macro '" & name & "' cannot be found.")
            End If
            Select Case procedure.ToLowerInvariant()
                Case "getrep"
                    Return DefaultFilePath
                Case "setrep"
                    If Args IsNot Nothing AndAlso Args.Length > 0 Then DefaultFilePath = CStr(Args(0))
                    Return Nothing
            End Select
            Throw New System.Runtime.InteropServices.COMException("The macro '" & name & "' cannot be found.")
        End Function

        Public ReadOnly Property CustomListCount As Integer
            Get
                ' Starts at 0, since this stub holds none of the built-in lists that Excel comes
                ' with.
                Return _customLists.Count
            End Get
        End Property

        ''' <summary>The 1-based number of the custom list holding these items, 0 when none does.</summary>
        Public Function GetCustomListNum(ByVal ListArray As Object) As Integer
            Dim items As String() = ToStrings(ListArray)
            For i As Integer = 0 To _customLists.Count - 1
                If _customLists(i).SequenceEqual(items, StringComparer.OrdinalIgnoreCase) Then Return i + 1
            Next
            Return 0
        End Function

        Public Sub AddCustomList(ByVal ListArray As Object, Optional ByVal ByRow As Object = Nothing)
            ' ByRow is ignored, and a range's cells are taken in the order CellList gives them.
            If GetCustomListNum(ListArray) = 0 Then _customLists.Add(ToStrings(ListArray))
        End Sub

        Public Sub DeleteCustomList(ByVal ListNum As Integer)
            _customLists.RemoveAt(ListNum - 1)
        End Sub

        Private Shared Function ToStrings(ByVal list As Object) As String()
            If TypeOf list Is Range Then
                Return CType(list, Range).CellList().Select(Function(c) CStr(c.Value)).ToArray()
            End If
            Dim result As New List(Of String)
            For Each item As Object In CType(list, IEnumerable)
                result.Add(CStr(item))
            Next
            Return result.ToArray()
        End Function

        Public Sub [GoTo](Optional ByVal Reference As Object = Nothing, Optional ByVal Scroll As Object = Nothing)
            ' Scroll is ignored, so the window's ScrollRow and ScrollColumn stay as they were.
            Dim target As Range = TryCast(Reference, Range)
            If target Is Nothing AndAlso Reference IsNot Nothing Then target = CType(ActiveSheet, Worksheet).Range(Reference)
            If target IsNot Nothing Then
                target.Worksheet.Activate()
                target.Select()
            End If
        End Sub

        ''' <summary>Closes the workbooks without saving and ends the EXCEL process.</summary>
        Public Sub Quit()
            _workbooks.CloseAll()
            If _process IsNot Nothing Then
                _process.Stop()
                _process = Nothing
            End If
        End Sub

    End Class

    Public Class AutoRecover
        Public Property Enabled As Boolean = True
        Public Property Time As Integer = 10
        Public Property Path As String = ""
    End Class

    Public Class SpellingOptions
        Public Property DictLang As Integer = 1036
    End Class

    Public Class AddIns
        Implements IEnumerable

        Private ReadOnly _items As New List(Of AddIn)

        Friend Sub New(ByVal application As Application)
            ' The Solver add-in that Excel ships, found in the stand-in's Library folder when present.
            Dim library As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Library", "SOLVER")
            _items.Add(New AddIn("SOLVER.XLAM", IO.Path.Combine(library, "SOLVER.XLAM"), application))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As AddIn
            Get
                If TypeOf Index Is String Then Return _items.First(Function(a) String.Equals(a.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return _items(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class AddIn
        Private ReadOnly _application As Application
        Friend Sub New(ByVal name As String, ByVal fullName As String, ByVal application As Application)
            Me.Name = name
            Me.FullName = fullName
            _application = application
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property FullName As String
        ''' <summary>
        ''' Here this is only a flag: setting it opens no workbook and so does not make IsOpen true,
        ''' unlike Excel, which loads the add-in when it is installed.
        ''' </summary>
        Public Property Installed As Boolean
        ''' <summary>True while the add-in's workbook is open.</summary>
        Public ReadOnly Property IsOpen As Boolean
            Get
                Return _application.Workbooks.Find(Name) IsNot Nothing
            End Get
        End Property
    End Class

    Public Class Windows
        Implements IEnumerable
        Private ReadOnly _items As List(Of Window)
        Friend Sub New(ByVal items As IEnumerable(Of Window))
            _items = items.ToList()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As Window
            Get
                If TypeOf Index Is String Then Return _items.First(Function(w) String.Equals(w.Caption, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return _items(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ''' <summary>The window of a workbook: its state, view and the sheet/cell it shows.</summary>
    Public Class Window
        Private ReadOnly _workbook As Workbook
        Friend Sub New(ByVal workbook As Workbook)
            _workbook = workbook
        End Sub
        Public Property WindowState As XlWindowState = XlWindowState.xlNormal
        Public Property Visible As Boolean = True
        Public Property Zoom As Object = 100
        Public Property View As XlWindowView = XlWindowView.xlNormalView
        Public Property DisplayFormulas As Boolean
        Public Property ScrollRow As Integer = 1
        Public Property ScrollColumn As Integer = 1
        Public Property SplitRow As Integer
        Public Property SplitColumn As Integer

        Public ReadOnly Property Caption As String
            Get
                Return _workbook.Name
            End Get
        End Property

        ''' <summary>Freezing keeps the rows above and the columns left of the active cell.</summary>
        Public Property FreezePanes As Boolean
            Get
                Return SplitRow > 0 OrElse SplitColumn > 0
            End Get
            Set(ByVal value As Boolean)
                ' The split counts from row and column 1 and ignores ScrollRow and ScrollColumn,
                ' and the getter reads freezing back from the split alone. Excel counts from the
                ' top-left visible cell and keeps freezing apart from splitting. With the active
                ' cell at C4, this gives SplitRow 3 and SplitColumn 2.
                If value Then
                    Dim cell As Range = ActiveCell
                    SplitRow = cell.Row - 1
                    SplitColumn = cell.Column - 1
                Else
                    SplitRow = 0
                    SplitColumn = 0
                End If
            End Set
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return _workbook.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Return CType(_workbook.ActiveSheet, Worksheet).ActiveCell
            End Get
        End Property

        Public ReadOnly Property Selection As Object
            Get
                Return CType(_workbook.ActiveSheet, Worksheet).Selection
            End Get
        End Property

        Public Function SmallScroll(Optional ByVal Down As Object = Nothing, Optional ByVal Up As Object = Nothing, Optional ByVal ToRight As Object = Nothing, Optional ByVal ToLeft As Object = Nothing) As Object
            ScrollRow = Math.Max(1, ScrollRow + If(Down Is Nothing, 0, CInt(Down)) - If(Up Is Nothing, 0, CInt(Up)))
            ScrollColumn = Math.Max(1, ScrollColumn + If(ToRight Is Nothing, 0, CInt(ToRight)) - If(ToLeft Is Nothing, 0, CInt(ToLeft)))
            Return Nothing
        End Function

        Public Function Activate() As Object
            _workbook.Activate()
            Return Nothing
        End Function
    End Class

End Namespace
