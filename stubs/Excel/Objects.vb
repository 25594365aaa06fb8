' Stand-in for Microsoft Office (Excel object model, Microsoft.Office.Interop.Excel): not the real product; only the members this project calls.
' The objects that sit on a sheet: charts, shapes (pictures, text boxes), tables, pivot tables and
' their slicers, sparklines. Each keeps the settings the exercises read back.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

#Region "Charts"
    ''' <summary>
    ''' Keeps charts, shapes, tables, pivot tables, slicers and sparklines as in-memory lists owned
    ''' by a Worksheet or a parent object. The collection wrappers share those lists, so an add or
    ''' delete through one is seen through all the others. Only the stored settings change; nothing
    ''' is drawn or recalculated.
    ''' </summary>
    Public Class ChartObjects
        Implements IEnumerable
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(ByVal sheet As Worksheet)
            _sheet = sheet
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _sheet.ChartObjectList.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Object) As ChartObject
            ' An unknown name throws InvalidOperationException from First here, not the error
            ' Excel raises. The by-name lookups of SeriesCollection, ListObjects, PivotTables,
            ' Slicers and SlicerItems behave the same way.
            If TypeOf Index Is String Then Return _sheet.ChartObjectList.First(Function(c) String.Equals(c.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Return _sheet.ChartObjectList(CInt(Index) - 1)
        End Function
        Public Function Add(ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double) As ChartObject
            Dim chart As New ChartObject With {.Name = "Graphique " & (_sheet.ChartObjectList.Count + 1), .Left = Left, .Top = Top, .Width = Width, .Height = Height}
            _sheet.ChartObjectList.Add(chart)
            Return chart
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _sheet.ChartObjectList.GetEnumerator()
        End Function
    End Class

    Public Class ChartObject
        Public Property Name As String = ""
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double = 360
        Public Property Height As Double = 216
        Public ReadOnly Property Chart As New Chart
        ''' <summary>
        ''' Does nothing and returns Nothing, whereas in Excel it makes this the active chart.
        ''' </summary>
        Public Function Activate() As Object
            Return Nothing
        End Function
    End Class

    Public Class Chart
        Friend ReadOnly SeriesList As New List(Of Series)
        Friend ReadOnly AxisList As New List(Of Axis) From {New Axis With {.Type = XlAxisType.xlCategory}, New Axis With {.Type = XlAxisType.xlValue}}
        ''' <summary>
        ''' The chart keeps only the one group it starts with: setting ChartType on the chart or on
        ''' a series adds none, whereas Excel keeps a group per chart type.
        ''' </summary>
        Friend ReadOnly GroupList As New List(Of ChartGroup) From {New ChartGroup}
        Public Property ChartType As XlChartType = XlChartType.xlColumnClustered
        Public Property HasTitle As Boolean
        Public Property HasLegend As Boolean = True
        Public Property ChartStyle As Object = 2
        Public ReadOnly Property ChartTitle As New ChartTitle
        Public ReadOnly Property ChartArea As New ChartArea

        Public Function SeriesCollection(Optional ByVal Index As Object = Nothing) As Object
            Dim all As New SeriesCollection(SeriesList)
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return all
            Return all.Item(Index)
        End Function

        Public Function Axes(Optional ByVal Type As Object = Nothing, Optional ByVal AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary) As Object
            ' Without a type this returns the List of both axes rather than an Axes collection,
            ' and AxisGroup is ignored, so secondary axes are not kept apart as they are in Excel.
            If Type Is Nothing OrElse TypeOf Type Is System.Reflection.Missing Then Return AxisList
            Return AxisList.First(Function(a) a.Type = CType(Type, XlAxisType))
        End Function

        Public ReadOnly Property PageSetup As New PageSetup

        Public Function ChartGroups(Optional ByVal Index As Object = Nothing) As Object
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return New ChartGroups(GroupList)
            Return GroupList(CInt(Index) - 1)
        End Function
    End Class

    Public Class ChartTitle
        Public Property Text As String = ""
        Public ReadOnly Property Font As New ObjectFont
    End Class

    Public Class ChartArea
        Public ReadOnly Property Font As New ObjectFont
    End Class

    ''' <summary>The font of a chart part or a shape.</summary>
    Public Class ObjectFont
        Public Property Name As Object = "Calibri"
        Public Property Size As Object = 10.0
        Public Property Bold As Object = False
        Public Property Italic As Object = False
        Public Property Color As Object = 0.0
    End Class

    Public Class ChartGroups
        Implements IEnumerable
        Private ReadOnly _items As List(Of ChartGroup)
        Friend Sub New(ByVal items As List(Of ChartGroup))
            _items = items
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Object) As ChartGroup
            Return _items(CInt(Index) - 1)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class ChartGroup
        Public Property Overlap As Integer
        Public Property GapWidth As Integer = 150
    End Class

    Public Class SeriesCollection
        Implements IEnumerable
        Private ReadOnly _items As List(Of Series)
        Friend Sub New(ByVal items As List(Of Series))
            _items = items
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As Series
            Get
                If TypeOf Index Is String Then Return _items.First(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return _items(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class Series
        Private ReadOnly _points As New List(Of Point)
        Private _values As Object = New Object() {}
        Public Property Name As String = ""
        Public Property HasDataLabels As Boolean
        Public Property ChartType As XlChartType = XlChartType.xlColumnClustered
        Public ReadOnly Property Format As New ChartFormat
        Public ReadOnly Property Border As New ChartBorder
        Public ReadOnly Property Interior As New ChartBorder
        ''' <summary>The series' values (a 1-based array, as Excel gives it; one point each).</summary>
        Public Property Values As Object
            Get
                Dim items As Object() = RawValues
                Dim result As Array = Array.CreateInstance(GetType(Object), {items.Length}, {1})
                For i As Integer = 0 To items.Length - 1
                    result.SetValue(items(i), i + 1)
                Next
                Return result
            End Get
            Set(ByVal value As Object)
                _values = value
                Dim n As Integer = 0
                For Each item As Object In CType(value, IEnumerable)
                    n += 1
                Next
                Do While _points.Count < n
                    _points.Add(New Point)
                Loop
                Do While _points.Count > n
                    _points.RemoveAt(_points.Count - 1)
                Loop
            End Set
        End Property
        ''' <summary>The values as a plain list (a 1-based array cannot go through LINQ's Cast on Mono).</summary>
        Friend ReadOnly Property RawValues As Object()
            Get
                Dim items As New List(Of Object)
                For Each item As Object In CType(_values, IEnumerable)
                    items.Add(item)
                Next
                Return items.ToArray()
            End Get
        End Property

        Public Function Points(Optional ByVal Index As Object = Nothing) As Object
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return New Points(_points)
            Return _points(CInt(Index) - 1)
        End Function
        Public Function DataLabels(Optional ByVal Index As Object = Nothing) As Object
            ' Index is ignored and the whole set comes back, whereas in Excel an index gives a
            ' single DataLabel.
            Return New DataLabels(Me, _points)
        End Function
    End Class

    Public Class Points
        Implements IEnumerable
        Private ReadOnly _items As List(Of Point)
        Friend Sub New(ByVal items As List(Of Point))
            _items = items
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Integer) As Point
            Return _items(Index - 1)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class Point
        Private _hasDataLabel As Boolean
        Public Property HasDataLabel As Boolean
            Get
                Return _hasDataLabel
            End Get
            Set(ByVal value As Boolean)
                _hasDataLabel = value
            End Set
        End Property
        Public ReadOnly Property DataLabel As New DataLabel
        Public ReadOnly Property Format As New ChartFormat
        Public ReadOnly Property Border As New ChartBorder
        Public ReadOnly Property Interior As New ChartBorder
    End Class

    ''' <summary>The data labels of a series: writing sets every point.</summary>
    Public Class DataLabels
        Private ReadOnly _series As Series
        Private ReadOnly _points As List(Of Point)
        Friend Sub New(ByVal series As Series, ByVal points As List(Of Point))
            _series = series
            _points = points
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _points.Where(Function(p) p.HasDataLabel OrElse _series.HasDataLabels).Count()
            End Get
        End Property
        Public Property Position As XlDataLabelPosition
            Get
                Return If(_points.Count = 0, XlDataLabelPosition.xlLabelPositionOutsideEnd, _points(0).DataLabel.Position)
            End Get
            Set(ByVal value As XlDataLabelPosition)
                _points.ForEach(Sub(p) p.DataLabel.Position = value)
            End Set
        End Property
        Public Property ShowValue As Boolean
            Get
                Return _points.Count > 0 AndAlso _points(0).DataLabel.ShowValue
            End Get
            Set(ByVal value As Boolean)
                _points.ForEach(Sub(p) p.DataLabel.ShowValue = value)
            End Set
        End Property
        Public Function Delete() As Object
            _series.HasDataLabels = False
            _points.ForEach(Sub(p) p.HasDataLabel = False)
            Return Nothing
        End Function
    End Class

    Public Class DataLabel
        Public Property Position As XlDataLabelPosition = XlDataLabelPosition.xlLabelPositionOutsideEnd
        Public Property ShowValue As Boolean = True
        Public Property Text As String = ""
    End Class

    Public Class ChartFormat
        Public ReadOnly Property Fill As New FillFormat
        Public ReadOnly Property Line As New FillFormat
    End Class

    Public Class FillFormat
        Public ReadOnly Property BackColor As New ColorFormat
        Public ReadOnly Property ForeColor As New ColorFormat
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
    End Class

    Public Class ColorFormat
        Public Property RGB As Integer = 16777215
        Public Property ObjectThemeColor As Integer
    End Class

    Public Class ChartBorder
        Public Property ColorIndex As Object = XlColorIndex.xlColorIndexAutomatic
        Public Property Color As Object = 0.0
        Public Property LineStyle As Object = XlLineStyle.xlContinuous
        Public Property Weight As Object = 2
    End Class

    Public Class Axis
        Public Property Type As XlAxisType
        Public Property CategoryNames As Object = New Object() {}
        Public Property MajorUnit As Double = 1
        Public Property MajorUnitIsAuto As Boolean = True
        Public Property HasTitle As Boolean
        Public Property TickLabelPosition As XlTickLabelPosition = XlTickLabelPosition.xlTickLabelPositionNextToAxis
        Public ReadOnly Property TickLabels As New TickLabels
    End Class

    Public Class TickLabels
        Public ReadOnly Property Font As New ObjectFont
        Public Property NumberFormat As String = "General"
        Public Property Orientation As Integer
    End Class
#End Region

#Region "Shapes"
    Public Class Shapes
        Implements IEnumerable
        Private ReadOnly _sheet As Worksheet
        Friend ReadOnly Items As New List(Of Shape)
        Friend Sub New(ByVal sheet As Worksheet)
            _sheet = sheet
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        ''' <summary>By 1-based position or by name; an unknown name throws as Excel does.</summary>
        Public Function Item(ByVal Index As Object) As Shape
            If TypeOf Index Is String Then
                Dim found As Shape = Items.FirstOrDefault(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New ArgumentException("The item with the specified name wasn't found.")
                Return found
            End If
            Return Items(CInt(Index) - 1)
        End Function
        Public Function AddTextbox(ByVal Orientation As MsoTextOrientation, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            ' The number is the shape count plus one, so after Delete a new shape can repeat an
            ' existing name, which Excel avoids.
            Return AddShape(New Shape(_sheet) With {.Name = "ZoneTexte " & (Items.Count + 1), .Type = MsoShapeType.msoTextBox, .Left = Left, .Top = Top, .Width = Width, .Height = Height})
        End Function
        Public Function AddPicture(ByVal Filename As String, ByVal LinkToFile As MsoTriState, ByVal SaveWithDocument As MsoTriState, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            ' Filename and SaveWithDocument are ignored and no file is read or checked. Width or
            ' Height of -1 is stored as it is rather than meaning the picture's own size, and
            ' OriginalWidth/OriginalHeight keep their defaults, not the file's size.
            Return AddShape(New Shape(_sheet) With {.Name = "Image " & (Items.Count + 1), .Type = If(LinkToFile = MsoTriState.msoTrue, MsoShapeType.msoLinkedPicture, MsoShapeType.msoPicture), .Left = Left, .Top = Top, .Width = Width, .Height = Height})
        End Function
        Friend Function AddShape(ByVal shape As Shape) As Shape
            Items.Add(shape)
            Return shape
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.ToList().GetEnumerator()
        End Function
    End Class

    Public Enum MsoTextOrientation
        msoTextOrientationHorizontal = 1
    End Enum

    Public Class Shape
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(ByVal sheet As Worksheet)
            _sheet = sheet
        End Sub
        Public Property Name As String = ""
        Public Property Type As MsoShapeType = MsoShapeType.msoAutoShape
        Public Property AutoShapeType As MsoAutoShapeType = MsoAutoShapeType.msoShapeRectangle
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single = 100
        Public Property Height As Single = 50
        Public Property Rotation As Single
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property Text As String = ""
        ''' <summary>Width and height of the picture as inserted (what ScaleWidth/ScaleHeight 1, relative to the original, give back).</summary>
        Public Property OriginalWidth As Single = 100
        Public Property OriginalHeight As Single = 50
        Public ReadOnly Property PictureFormat As New PictureFormat
        Public ReadOnly Property TextEffect As New TextEffectFormat
        Public ReadOnly Property Fill As New FillFormat
        Public ReadOnly Property ZOrderPosition As Integer
            Get
                Return _sheet.Shapes.Items.IndexOf(Me) + 1
            End Get
        End Property
        Public Sub ScaleWidth(ByVal Factor As Single, ByVal RelativeToOriginalSize As MsoTriState, Optional ByVal Scale As Object = Nothing)
            Width = If(RelativeToOriginalSize = MsoTriState.msoTrue, OriginalWidth, Width) * Factor
        End Sub
        Public Sub ScaleHeight(ByVal Factor As Single, ByVal RelativeToOriginalSize As MsoTriState, Optional ByVal Scale As Object = Nothing)
            Height = If(RelativeToOriginalSize = MsoTriState.msoTrue, OriginalHeight, Height) * Factor
        End Sub
        ''' <summary>Selects the shape: a text box is then the application's Selection.</summary>
        Public Sub [Select](Optional ByVal Replace As Object = Nothing)
            _sheet.Activate()
            ' Replace is ignored. A text box's Selection is a new TextBox carrying only the name,
            ' with empty Text even when the shape has text. Any other shape gives a DrawingObjects
            ' with Count 0, whereas Excel gives, for a picture, a Picture object.
            _sheet.SelectedObject = If(Type = MsoShapeType.msoTextBox, CObj(New TextBox With {.Name = Name}), New DrawingObjects)
        End Sub
        Public Sub Delete()
            _sheet.Shapes.Items.Remove(Me)
        End Sub
    End Class

    Public Class PictureFormat
        Public Property ColorType As MsoPictureColorType = MsoPictureColorType.msoPictureAutomatic
        Public ReadOnly Property Crop As New Crop
    End Class

    Public Class Crop
        Public Property PictureWidth As Single = 100
        Public Property PictureHeight As Single = 50
    End Class

    Public Class TextEffectFormat
        Public Property PresetShape As MsoPresetTextEffectShape = CType(-2, MsoPresetTextEffectShape) ' mixed: no text effect
        Public Property Text As String = ""
    End Class

    ''' <summary>A text box as the Selection gives it.</summary>
    Public Class TextBox
        Public Property Name As String = ""
        Public Property Text As String = ""
    End Class

    ''' <summary>Several drawing objects as the Selection gives them.</summary>
    Public Class DrawingObjects
        Public Property Count As Integer
    End Class
#End Region

#Region "Tables, pivot tables, slicers"
    Public Class ListObjects
        Implements IEnumerable
        Private ReadOnly _sheet As Worksheet
        Friend ReadOnly Items As New List(Of ListObject)
        Friend Sub New(ByVal sheet As Worksheet)
            _sheet = sheet
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As ListObject
            Get
                If TypeOf Index Is String Then Return Items.First(Function(l) String.Equals(l.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return Items(CInt(Index) - 1)
            End Get
        End Property
        ''' <summary>Makes a table of a range whose first row holds the headers.</summary>
        Public Function Add(Optional ByVal SourceType As Object = Nothing, Optional ByVal Source As Object = Nothing, Optional ByVal LinkSource As Object = Nothing,
                            Optional ByVal XlListObjectHasHeaders As Object = Nothing, Optional ByVal Destination As Object = Nothing, Optional ByVal TableStyleName As Object = Nothing) As ListObject
            ' SourceType, LinkSource, Destination and XlListObjectHasHeaders are ignored, so the
            ' first row is always taken as headers. Source must be a Range, or CType throws
            ' InvalidCastException. Nothing stops a table from overlapping another, which Excel
            ' refuses.
            Dim table As New ListObject(_sheet) With {.Name = "Tableau" & (Items.Count + 1), .Address = CType(Source, Range).Address()}
            If TableStyleName IsNot Nothing Then table.TableStyle = TableStyleName
            Items.Add(table)
            Return table
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class ListObject
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(ByVal sheet As Worksheet)
            _sheet = sheet
        End Sub
        Public Property Name As String = ""
        ''' <summary>The table's whole range (headers included), e.g. "$A$1:$D$90".</summary>
        Public Property Address As String = "$A$1:$A$2"
        Public Property ShowTotals As Boolean
        ''' <summary>
        ''' Holds the style name as given, so reading it gives a string, not the TableStyle object
        ''' Excel returns.
        ''' </summary>
        Public Property TableStyle As Object = "TableStyleMedium2"
        Public ReadOnly Property AutoFilter As New AutoFilter
        Public ReadOnly Property Sort As New Sort
        Public ReadOnly Property Range As Range
            Get
                Return _sheet.Range(Address)
            End Get
        End Property
        Public ReadOnly Property DataBodyRange As Range
            Get
                Dim r As Range = Range
                Return r.Offset(1).Resize(r.Rows.Count - 1 - If(ShowTotals, 1, 0))
            End Get
        End Property
    End Class

    Public Class Sort
        Public ReadOnly Property SortFields As New SortFields
    End Class

    Public Class SortFields
        Friend ReadOnly Items As New List(Of Object)
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        ''' <summary>
        ''' SortOn and Order are ignored and the key Range itself is returned, whereas Excel returns
        ''' a SortField that keeps them.
        ''' </summary>
        Public Function Add(ByVal Key As Range, Optional ByVal SortOn As Object = Nothing, Optional ByVal Order As Object = Nothing) As Object
            Items.Add(Key)
            Return Key
        End Function
        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class

    Public Class TableStyle
        Public Property Name As String = ""
    End Class

    Public Class PivotTables
        Implements IEnumerable
        Private ReadOnly _items As List(Of PivotTable)
        Friend Sub New(ByVal items As List(Of PivotTable))
            _items = items
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Object) As PivotTable
            If TypeOf Index Is String Then Return _items.First(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Return _items(CInt(Index) - 1)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class PivotTable
        Friend ReadOnly SlicerList As New List(Of Slicer)
        Public Property Name As String = ""
        Public ReadOnly Property Slicers As Slicers
            Get
                Return New Slicers(SlicerList)
            End Get
        End Property
    End Class

    Public Class Slicers
        Implements IEnumerable
        Private ReadOnly _items As List(Of Slicer)
        Friend Sub New(ByVal items As List(Of Slicer))
            _items = items
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As Slicer
            Get
                If TypeOf Index Is String Then Return _items.First(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return _items(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class Slicer
        Public Property Name As String = ""
        Public Property Caption As String = ""
        Public ReadOnly Property SlicerCache As New SlicerCache
    End Class

    Public Class SlicerCache
        Friend ReadOnly Items As New List(Of SlicerItem)
        Public Property Name As String = ""
        Public ReadOnly Property SlicerItems As SlicerItems
            Get
                Return New SlicerItems(Items)
            End Get
        End Property
    End Class

    Public Class SlicerItems
        Implements IEnumerable
        Private ReadOnly _items As List(Of SlicerItem)
        Friend Sub New(ByVal items As List(Of SlicerItem))
            _items = items
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As SlicerItem
            Get
                If TypeOf Index Is String Then Return _items.First(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return _items(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class SlicerItem
        Public Property Name As String = ""
        Public Property Selected As Boolean = True
    End Class
#End Region

#Region "Sparklines"
    Public Class SparklineGroups
        Private ReadOnly _range As Range
        Friend Sub New(ByVal range As Range)
            _range = range
        End Sub
        Private Function Groups() As List(Of SparklineGroup)
            Return _range.CellList().Select(Function(c) c.FirstData(False)).Where(Function(d) d IsNot Nothing AndAlso d.Sparklines IsNot Nothing).Select(Function(d) d.Sparklines).Distinct().ToList()
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Groups().Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As SparklineGroup
            Get
                Return Groups()(CInt(Index) - 1)
            End Get
        End Property
        ''' <summary>Adds one group of sparklines in the range, drawn from SourceData (e.g. "H4:K7").</summary>
        Public Function Add(ByVal Type As XlSparkType, ByVal SourceData As String) As SparklineGroup
            Dim group As New SparklineGroup With {.Type = Type, .SourceData = SourceData}
            For Each cell As Range In _range.CellList()
                cell.FirstData(True).Sparklines = group
            Next
            Return group
        End Function
    End Class

    Public Class SparklineGroup
        Public Property Type As XlSparkType = XlSparkType.xlSparkLine
        Public Property SourceData As String = ""
        Public ReadOnly Property Points As New SparkPoints
        Public ReadOnly Property SeriesColor As New FormatColor With {.Color = 9592887}
    End Class

    Public Class SparkPoints
        Public ReadOnly Property Markers As New SparkColor
        Public ReadOnly Property Lowpoint As New SparkColor
    End Class

    Public Class SparkColor
        Public Property Visible As Boolean
        Public ReadOnly Property Color As New FormatColor With {.Color = 13631488}
    End Class

    Public Class FormatColor
        Public Property Color As Object
    End Class
#End Region

End Namespace
