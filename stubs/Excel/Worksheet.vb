' Stand-in for Microsoft Office (Excel object model, Microsoft.Office.Interop.Excel): not the real product; only the members this project calls.
' A worksheet: its cells (values, formulas, formats, comments), row/column settings, selection,
' page setup, charts, shapes and the other objects the exercises read back.
Namespace Microsoft.Office.Interop.Excel

    Public MustInherit Class _Worksheet
        Public MustOverride Sub Activate()
    End Class

    Public Class Worksheet
        Inherits _Worksheet

        Public Const MaxRows As Integer = 1048576
        Public Const MaxColumns As Integer = 16384

        Private ReadOnly _workbook As Workbook
        Friend ReadOnly CellStore As New Dictionary(Of Long, CellData)
        Friend ReadOnly RowProps As New Dictionary(Of Integer, Dictionary(Of String, Object))
        Friend ReadOnly ColumnProps As New Dictionary(Of Integer, Dictionary(Of String, Object))
        Private _selection As Range
        Private _activeCell As Range

        Friend Sub New(ByVal workbook As Workbook, ByVal name As String)
            _workbook = workbook
            Me.Name = name
            Shapes = New Shapes(Me)
            ListObjects = New ListObjects(Me)
        End Sub

        Public Property Name As String
        Public Property Visible As Object = XlSheetVisibility.xlSheetVisible
        Public ReadOnly Property PageSetup As New PageSetup
        Public ReadOnly Property Outline As New Outline
        Public ReadOnly Property Tab As New Tab
        Public ReadOnly Property HPageBreaks As New PageBreaks
        Public ReadOnly Property VPageBreaks As New PageBreaks
        Public ReadOnly Property Shapes As Shapes
        Public ReadOnly Property ListObjects As ListObjects
        Public ReadOnly Property QueryTables As New QueryTables
        Public ReadOnly Property AutoFilter As New AutoFilter
        Public Property FilterMode As Boolean
        Friend ReadOnly ChartObjectList As New List(Of ChartObject)
        Friend ReadOnly ScenarioList As New List(Of Scenario)
        Friend ReadOnly PivotTableList As New List(Of PivotTable)
        ''' <summary>Consolidation made on this sheet (Data > Consolidate): function, options, sources.</summary>
        Public Property ConsolidationFunction As XlConsolidationFunction = XlConsolidationFunction.xlSum
        Public Property ConsolidationOptions As Object = New Object() {False, False, False}
        Public Property ConsolidationSources As Object

        Public ReadOnly Property Parent As Workbook
            Get
                Return _workbook
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return _workbook.Application
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return _workbook.Sheets.IndexOf(Me)
            End Get
        End Property

        Public Overrides Sub Activate()
            _workbook.SetActiveSheet(Me)
            _workbook.Activate()
        End Sub

        Public Sub [Select](Optional ByVal Replace As Object = Nothing)
            ' Replace is ignored: the sheet only becomes active, whereas Excel with Replace False
            ' adds it to the sheets already selected.
            Activate()
        End Sub

        Public Sub Delete()
            ' The sheet is removed with no prompt, even when it is the last visible one. Excel
            ' asks for confirmation unless alerts are off, and it refuses to delete the only
            ' visible sheet.
            _workbook.Sheets.Remove(Me)
        End Sub

        Friend ReadOnly Property Selection As Range
            Get
                If _selection Is Nothing Then _selection = Range("A1")
                Return _selection
            End Get
        End Property

        Friend ReadOnly Property ActiveCell As Range
            Get
                If _activeCell Is Nothing Then _activeCell = Range("A1")
                Return _activeCell
            End Get
        End Property

        ''' <summary>A selected drawing object (text box...), Nothing while cells are selected.</summary>
        Friend Property SelectedObject As Object

        Friend Sub SetSelection(ByVal selection As Range, ByVal activeCell As Range)
            SelectedObject = Nothing
            _selection = selection
            _activeCell = activeCell
        End Sub

        ''' <summary>Range("A1"), Range("A1:B3"), Range("A1,C3"), a defined name, or Range(cell1, cell2).</summary>
        Public Function Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Dim first As Range = If(TypeOf Cell1 Is Range, CType(Cell1, Range), Excel.Range.Parse(Me, CStr(Cell1)))
            If Cell2 Is Nothing OrElse Cell2 Is Type.Missing OrElse TypeOf Cell2 Is System.Reflection.Missing Then Return first
            Dim second As Range = If(TypeOf Cell2 Is Range, CType(Cell2, Range), Excel.Range.Parse(Me, CStr(Cell2)))
            Return first.Union(second)
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns, RangeKind.Columns)
            End Get
        End Property

        Friend Function UsedRowCount() As Integer
            Dim rows As Integer = If(CellStore.Count = 0, 0, CInt(CellStore.Keys.Max(Function(k) k \ MaxColumns)))
            Return Math.Max(rows, If(RowProps.Count = 0, 0, RowProps.Keys.Max()))
        End Function

        Friend Function UsedColumnCount() As Integer
            Dim cols As Integer = If(CellStore.Count = 0, 0, CInt(CellStore.Keys.Max(Function(k) k Mod MaxColumns)))
            Return Math.Max(cols, If(ColumnProps.Count = 0, 0, ColumnProps.Keys.Max()))
        End Function

        Friend Function GetCell(ByVal row As Integer, ByVal column As Integer, ByVal create As Boolean) As CellData
            Dim key As Long = CLng(row) * MaxColumns + column
            Dim cell As CellData = Nothing
            If Not CellStore.TryGetValue(key, cell) AndAlso create Then
                cell = New CellData()
                CellStore(key) = cell
            End If
            Return cell
        End Function

        Friend Shared Function GetProp(ByVal store As Dictionary(Of Integer, Dictionary(Of String, Object)), ByVal index As Integer, ByVal name As String, ByVal defaultValue As Object) As Object
            Dim props As Dictionary(Of String, Object) = Nothing
            Dim value As Object = Nothing
            If store.TryGetValue(index, props) AndAlso props.TryGetValue(name, value) Then Return value
            Return defaultValue
        End Function

        Friend Shared Sub SetProp(ByVal store As Dictionary(Of Integer, Dictionary(Of String, Object)), ByVal index As Integer, ByVal name As String, ByVal value As Object)
            If Not store.ContainsKey(index) Then store(index) = New Dictionary(Of String, Object)
            store(index)(name) = value
        End Sub

        ''' <summary>Evaluates a formula (without its "=") on this sheet, as Excel's Evaluate does.</summary>
        Public Function Evaluate(ByVal Name As Object) As Object
            Return FormulaEngine.Evaluate(Me, CStr(Name))
        End Function

        Public Function ChartObjects(Optional ByVal Index As Object = Nothing) As Object
            Dim all As New ChartObjects(Me)
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return all
            Return all.Item(Index)
        End Function

        Public Function Scenarios(Optional ByVal Index As Object = Nothing) As Object
            Dim all As New Scenarios(Me)
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return all
            Return all.Item(Index)
        End Function

        Public Function PivotTables(Optional ByVal Index As Object = Nothing) As Object
            Dim all As New PivotTables(PivotTableList)
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return all
            Return all.Item(Index)
        End Function
    End Class

    ''' <summary>One cell's content and formats (format names such as "Font.Bold" map to values).</summary>
    Friend Class CellData
        Public Value As Object
        Public Formula As String = ""
        Public HasArray As Boolean
        Public Comment As Comment
        Public ReadOnly Props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Sparklines As SparklineGroup
    End Class

    Public Class PageSetup
        Public Property PrintArea As String = ""
        Public Property PrintTitleRows As String = ""
        Public Property PrintTitleColumns As String = ""
        Public Property Orientation As XlPageOrientation = XlPageOrientation.xlPortrait
        Public Property Zoom As Object = 100
        Public Property LeftMargin As Double = 51.0236220472441
    End Class

    Public Class Outline
        Public Property SummaryRow As XlSummaryRow = XlSummaryRow.xlSummaryBelow
    End Class

    Public Class Tab
        Public Property ColorIndex As Object = XlColorIndex.xlColorIndexNone
        Public Property Color As Object = False
    End Class

    Public Class PageBreaks
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of VPageBreak)
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Integer) As VPageBreak
            Return Items(Index - 1)
        End Function
        Public Function Add(ByVal Before As Object) As VPageBreak
            Dim pageBreak As New VPageBreak With {.Location = CType(Before, Range), .Type = XlPageBreak.xlPageBreakManual}
            Items.Add(pageBreak)
            Return pageBreak
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class VPageBreak
        Public Property Type As XlPageBreak = XlPageBreak.xlPageBreakManual
        Public Property Location As Range
        ''' <summary>
        ''' Delete has an empty body here, so the break stays in its collection, while Excel removes
        ''' it.
        ''' </summary>
        Public Sub Delete()
        End Sub
    End Class

    Public Class AutoFilter
        Friend ReadOnly FilterList As New List(Of Filter)
        Public ReadOnly Property Filters As Filters
            Get
                Return New Filters(FilterList)
            End Get
        End Property
        Public Property Range As Range
    End Class

    Public Class Filters
        Implements IEnumerable
        Private ReadOnly _items As List(Of Filter)
        Friend Sub New(ByVal items As List(Of Filter))
            _items = items
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Filter
            Get
                Return _items(Index - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class Filter
        Public Property [On] As Boolean
        Public Property [Operator] As Integer
    End Class

    Public Class QueryTables
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of QueryTable)
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As QueryTable
            Get
                ' An unknown name raises InvalidOperationException from First, not the
                ' COMException that Excel raises.
                If TypeOf Index Is String Then Return Items.First(Function(q) String.Equals(q.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return Items(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class QueryTable
        Public Property Name As String = ""
        Public Property Connection As Object = ""
        Public Property WorkbookConnection As WorkbookConnection
    End Class

    Public Class WorkbookConnection
        Public Property Name As String = ""
        Public Property Description As String = ""
    End Class

    Public Class Scenarios
        Implements IEnumerable
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(ByVal sheet As Worksheet)
            _sheet = sheet
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _sheet.ScenarioList.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Object) As Scenario
            ' An unknown scenario name raises InvalidOperationException from First, not Excel's
            ' COMException.
            If TypeOf Index Is String Then Return _sheet.ScenarioList.First(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Return _sheet.ScenarioList(CInt(Index) - 1)
        End Function
        Public Function Add(ByVal Name As String, ByVal ChangingCells As Object, Optional ByVal Values As Object = Nothing, Optional ByVal Comment As Object = Nothing, Optional ByVal Locked As Object = Nothing, Optional ByVal Hidden As Object = Nothing) As Scenario
            Dim cells As Range = If(TypeOf ChangingCells Is Range, CType(ChangingCells, Range), _sheet.Range(ChangingCells))
            Dim scenario As New Scenario(_sheet) With {.Name = Name, .ChangingCells = cells, .Comment = If(Comment Is Nothing, "", CStr(Comment))}
            scenario.Values = If(Values, cells.CellList().Select(Function(c) c.Value).ToArray())
            _sheet.ScenarioList.Add(scenario)
            Return scenario
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _sheet.ScenarioList.GetEnumerator()
        End Function
    End Class

    Public Class Scenario
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(ByVal sheet As Worksheet)
            _sheet = sheet
        End Sub
        Public Property Name As String = ""
        Public Property Comment As String = ""
        Public Property ChangingCells As Range
        Private _values As Object
        ''' <summary>The scenario's values: Values(i) is the i-th changing cell's value (1-based).</summary>
        Public Property Values(Optional ByVal Index As Object = Nothing) As Object
            Get
                Dim all As Object() = StandInFile.Items(_values)
                If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then
                    ' A 1-based array, as Excel gives it.
                    Dim result As Array = Array.CreateInstance(GetType(Object), {all.Length}, {1})
                    For i As Integer = 0 To all.Length - 1
                        result.SetValue(all(i), i + 1)
                    Next
                    Return result
                End If
                Return all(CInt(Index) - 1)
            End Get
            Set(ByVal value As Object)
                _values = value
            End Set
        End Property
        ''' <summary>Puts the scenario's values in its changing cells.</summary>
        Public Function Show() As Object
            Dim all As Object() = StandInFile.Items(_values)
            Dim i As Integer = 0
            For Each cell As Range In ChangingCells.CellList()
                If i < all.Length Then cell.Value = all(i)
                i += 1
            Next
            Return Nothing
        End Function
        Public Function ChangeScenario(ByVal ChangingCells As Object, Optional ByVal Values As Object = Nothing) As Object
            Me.ChangingCells = If(TypeOf ChangingCells Is Range, CType(ChangingCells, Range), _sheet.Range(ChangingCells))
            If Values IsNot Nothing Then _values = Values
            Return Nothing
        End Function
        Public Sub Delete()
            _sheet.ScenarioList.Remove(Me)
        End Sub
    End Class

End Namespace
