' Stand-in for Microsoft Office (Excel object model, Microsoft.Office.Interop.Excel): not the real product; only the members this project calls.
' A range: one or more rectangles of cells on a sheet. Reading gives the first cell's content (or
' a 1-based array for several cells); writing sets every cell. Formats are kept per cell.
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Keeps a range as a list of rectangles on an in-memory sheet, and keeps cell content and
    ''' formats in per-cell data held by the sheet. Font, Interior, Borders, Characters and Comment
    ''' all read and write through that per-cell data. Reads look only at the first cell or the
    ''' first area, and writes reach every cell.
    ''' </summary>
    Friend Enum RangeKind
        Cells
        Rows
        Columns
    End Enum

    Public Class Range
        Implements IEnumerable

        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Areas As New List(Of Integer()) ' {row1, col1, row2, col2}
        Friend ReadOnly Kind As RangeKind

        Friend Sub New(ByVal sheet As Worksheet, ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer, Optional ByVal kind As RangeKind = RangeKind.Cells)
            Me.Sheet = sheet
            Me.Kind = kind
            Areas.Add({Math.Min(row1, row2), Math.Min(col1, col2), Math.Max(row1, row2), Math.Max(col1, col2)})
        End Sub

        Private Sub New(ByVal sheet As Worksheet, ByVal areas As IEnumerable(Of Integer()))
            Me.Sheet = sheet
            Me.Areas.AddRange(areas)
        End Sub

        ''' <summary>
        ''' Gives the bounding rectangle of the two first areas, unlike Excel's Application.Union,
        ''' which keeps the areas apart: A1 with C3 gives "$A$1,$C$3" there, not A1:C3.
        ''' </summary>
        Friend Function Union(ByVal other As Range) As Range
            Dim a As Integer() = Areas(0), b As Integer() = other.Areas(0)
            Return New Range(Sheet, Math.Min(a(0), b(0)), Math.Min(a(1), b(1)), Math.Max(a(2), b(2)), Math.Max(a(3), b(3)))
        End Function

#Region "Addresses"
        Private Shared ReadOnly CellPattern As New Regex("^\$?([A-Za-z]{1,3})\$?(\d+)$")
        Private Shared ReadOnly RowsPattern As New Regex("^\$?(\d+):\$?(\d+)$")
        Private Shared ReadOnly ColumnsPattern As New Regex("^\$?([A-Za-z]{1,3}):\$?([A-Za-z]{1,3})$")

        ''' <summary>Parses an A1 address (cells, ranges, rows "3:5", columns "A:C", areas joined by commas) or a defined name.</summary>
        Friend Shared Function Parse(ByVal sheet As Worksheet, ByVal address As String) As Range
            Dim areas As New List(Of Integer())
            For Each part As String In address.Split(","c, ";"c)
                Dim text As String = part.Trim()
                If text.Contains("!") Then
                    Dim sheetName As String = text.Substring(0, text.LastIndexOf("!"c)).Trim("'"c)
                    sheet = sheet.Parent.Sheets.ItemOf(sheetName)
                    text = text.Substring(text.LastIndexOf("!"c) + 1)
                End If
                Dim m As Match = RowsPattern.Match(text)
                If m.Success Then
                    areas.Add({CInt(m.Groups(1).Value), 1, CInt(m.Groups(2).Value), Worksheet.MaxColumns})
                    Continue For
                End If
                m = ColumnsPattern.Match(text)
                If m.Success Then
                    areas.Add({1, ColumnNumber(m.Groups(1).Value), Worksheet.MaxRows, ColumnNumber(m.Groups(2).Value)})
                    Continue For
                End If
                Dim ends As String() = text.Split(":"c)
                Dim first As Match = CellPattern.Match(ends(0))
                Dim last As Match = CellPattern.Match(ends(ends.Length - 1))
                If Not first.Success OrElse Not last.Success Then
                    Dim defined As Range = FromName(sheet, text)
                    If defined Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Exception from HRESULT: 0x800A03EC")
                    sheet = defined.Sheet
                    areas.AddRange(defined.Areas)
                    Continue For
                End If
                Dim r1 As Integer = CInt(first.Groups(2).Value), c1 As Integer = ColumnNumber(first.Groups(1).Value)
                Dim r2 As Integer = CInt(last.Groups(2).Value), c2 As Integer = ColumnNumber(last.Groups(1).Value)
                areas.Add({Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2)})
            Next
            Return New Range(sheet, areas)
        End Function

        Private Shared Function FromName(ByVal sheet As Worksheet, ByVal name As String) As Range
            For Each n As Name In sheet.Parent.Names
                If String.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase) Then
                    Return Parse(sheet, CStr(n.RefersTo).TrimStart("="c))
                End If
            Next
            Return Nothing
        End Function

        Friend Shared Function ColumnNumber(ByVal letters As String) As Integer
            Dim n As Integer = 0
            For Each ch As Char In letters.ToUpperInvariant()
                n = n * 26 + (AscW(ch) - AscW("A"c) + 1)
            Next
            Return n
        End Function

        Friend Shared Function ColumnLetters(ByVal column As Integer) As String
            Dim s As String = ""
            Do While column > 0
                Dim m As Integer = (column - 1) Mod 26
                s = ChrW(AscW("A"c) + m) & s
                column = (column - m) \ 26
            Loop
            Return s
        End Function

        ''' <summary>
        ''' ReferenceStyle and RelativeTo are ignored in this stub, so xlR1C1 still gives A1
        ''' notation, unlike Excel.
        ''' </summary>
        Public ReadOnly Property Address(Optional ByVal RowAbsolute As Object = Nothing, Optional ByVal ColumnAbsolute As Object = Nothing,
                                         Optional ByVal ReferenceStyle As Object = Nothing, Optional ByVal External As Object = Nothing,
                                         Optional ByVal RelativeTo As Object = Nothing) As String
            Get
                Dim rowAbs As Boolean = RowAbsolute Is Nothing OrElse TypeOf RowAbsolute Is System.Reflection.Missing OrElse CBool(RowAbsolute)
                Dim colAbs As Boolean = ColumnAbsolute Is Nothing OrElse TypeOf ColumnAbsolute Is System.Reflection.Missing OrElse CBool(ColumnAbsolute)
                Dim r As String = If(rowAbs, "$", ""), c As String = If(colAbs, "$", "")
                Dim parts As New List(Of String)
                For Each a As Integer() In Areas
                    Dim one As String
                    If a(1) = 1 AndAlso a(3) = Worksheet.MaxColumns Then
                        one = r & a(0) & ":" & r & a(2)
                    ElseIf a(0) = 1 AndAlso a(2) = Worksheet.MaxRows Then
                        one = c & ColumnLetters(a(1)) & ":" & c & ColumnLetters(a(3))
                    Else
                        one = c & ColumnLetters(a(1)) & r & a(0)
                        If a(0) <> a(2) OrElse a(1) <> a(3) Then one &= ":" & c & ColumnLetters(a(3)) & r & a(2)
                    End If
                    parts.Add(one)
                Next
                Dim text As String = String.Join(",", parts)
                If External IsNot Nothing AndAlso Not TypeOf External Is System.Reflection.Missing AndAlso CBool(External) Then
                    text = "[" & Sheet.Parent.Name & "]" & Sheet.Name & "!" & text
                End If
                Return text
            End Get
        End Property
#End Region

#Region "Cells"
        ''' <summary>The single cells of the range, row by row (whole rows/columns are cut at the used area).</summary>
        Friend Function CellList() As List(Of Range)
            Dim result As New List(Of Range)
            Dim maxRow As Integer = Math.Max(1, Sheet.UsedRowCount())
            Dim maxCol As Integer = Math.Max(1, Sheet.UsedColumnCount())
            For Each a As Integer() In Areas
                For r As Integer = a(0) To Math.Min(a(2), If(a(2) = Worksheet.MaxRows, maxRow, a(2)))
                    For c As Integer = a(1) To Math.Min(a(3), If(a(3) = Worksheet.MaxColumns, maxCol, a(3)))
                        result.Add(New Range(Sheet, r, c, r, c))
                    Next
                Next
            Next
            Return result
        End Function

        Private ReadOnly Property IsSingle As Boolean
            Get
                Return Areas.Count = 1 AndAlso Areas(0)(0) = Areas(0)(2) AndAlso Areas(0)(1) = Areas(0)(3)
            End Get
        End Property

        Friend Function FirstData(ByVal create As Boolean) As CellData
            Return Sheet.GetCell(Areas(0)(0), Areas(0)(1), create)
        End Function

        ''' <summary>
        ''' Whole rows or columns stop at the used area, and only the first area is walked, whereas
        ''' Excel enumerates every row or column of the range, empty or not.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Select Case Kind
                Case RangeKind.Rows
                    Return Enumerable.Range(Areas(0)(0), Math.Min(Areas(0)(2), Math.Max(1, Sheet.UsedRowCount())) - Areas(0)(0) + 1).Select(Function(r) New Range(Sheet, r, 1, r, Worksheet.MaxColumns)).GetEnumerator()
                Case RangeKind.Columns
                    Return Enumerable.Range(Areas(0)(1), Math.Min(Areas(0)(3), Math.Max(1, Sheet.UsedColumnCount())) - Areas(0)(1) + 1).Select(Function(c) New Range(Sheet, 1, c, Worksheet.MaxRows, c)).GetEnumerator()
            End Select
            Return CellList().GetEnumerator()
        End Function

        ''' <summary>Item(row, column) relative to the range; Item(i) the i-th cell, row or column.</summary>
        Default Public ReadOnly Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Object
            Get
                Dim a As Integer() = Areas(0)
                Dim noColumn As Boolean = ColumnIndex Is Nothing OrElse TypeOf ColumnIndex Is System.Reflection.Missing
                If noColumn Then
                    Dim i As Integer = CInt(RowIndex)
                    Select Case Kind
                        Case RangeKind.Rows
                            Return New Range(Sheet, a(0) + i - 1, a(1), a(0) + i - 1, a(3))
                        Case RangeKind.Columns
                            Return New Range(Sheet, a(0), a(1) + i - 1, a(2), a(1) + i - 1)
                    End Select
                    Dim width As Integer = a(3) - a(1) + 1
                    Dim r As Integer = a(0) + (i - 1) \ width, c As Integer = a(1) + (i - 1) Mod width
                    Return New Range(Sheet, r, c, r, c)
                End If
                Dim row As Integer = a(0) + CInt(RowIndex) - 1
                Dim col As Integer = a(1) + If(TypeOf ColumnIndex Is String, ColumnNumber(CStr(ColumnIndex)), CInt(ColumnIndex)) - 1
                Return New Range(Sheet, row, col, row, col)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, Areas)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Dim a As Integer() = Areas(0)
                Return New Range(Sheet, a(0), a(1), a(2), a(3), RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Dim a As Integer() = Areas(0)
                Return New Range(Sheet, a(0), a(1), a(2), a(3), RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Select Case Kind
                    Case RangeKind.Rows : Return Areas(0)(2) - Areas(0)(0) + 1
                    Case RangeKind.Columns : Return Areas(0)(3) - Areas(0)(1) + 1
                End Select
                Return Areas.Sum(Function(a) (a(2) - a(0) + 1) * (a(3) - a(1) + 1))
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return Areas(0)(0)
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return Areas(0)(1)
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Sheet.Application
            End Get
        End Property

        ''' <summary>
        ''' Has no bounds check: Excel raises an error when the result falls off the sheet, while
        ''' here a negative row or column only gives a rectangle that the constructor reorders.
        ''' </summary>
        Public Function Offset(Optional ByVal RowOffset As Object = Nothing, Optional ByVal ColumnOffset As Object = Nothing) As Range
            Dim dr As Integer = If(RowOffset Is Nothing, 0, CInt(RowOffset)), dc As Integer = If(ColumnOffset Is Nothing, 0, CInt(ColumnOffset))
            Dim a As Integer() = Areas(0)
            Return New Range(Sheet, a(0) + dr, a(1) + dc, a(2) + dr, a(3) + dc)
        End Function

        ''' <summary>
        ''' A zero or negative size raises an error in Excel, but here it only swaps the corners
        ''' through the constructor.
        ''' </summary>
        Public Function Resize(Optional ByVal RowSize As Object = Nothing, Optional ByVal ColumnSize As Object = Nothing) As Range
            Dim a As Integer() = Areas(0)
            Return New Range(Sheet, a(0), a(1), a(0) + If(RowSize Is Nothing, a(2) - a(0) + 1, CInt(RowSize)) - 1, a(1) + If(ColumnSize Is Nothing, a(3) - a(1) + 1, CInt(ColumnSize)) - 1)
        End Function
#End Region

#Region "Content"
        Private Function ReadEach(ByVal reader As Func(Of Range, Object)) As Object
            If IsSingle Then Return reader(Me)
            Dim a As Integer() = Areas(0)
            Dim rows As Integer = a(2) - a(0) + 1, cols As Integer = a(3) - a(1) + 1
            Dim values As Array = Array.CreateInstance(GetType(Object), {rows, cols}, {1, 1})
            For r As Integer = 1 To rows
                For c As Integer = 1 To cols
                    values.SetValue(reader(New Range(Sheet, a(0) + r - 1, a(1) + c - 1, a(0) + r - 1, a(1) + c - 1)), r, c)
                Next
            Next
            Return values
        End Function

        ''' <summary>
        ''' A two-dimensional array is written from the top-left cell at its own size, whatever the
        ''' range's size. Excel fills only the range, cutting off a larger array and putting #N/A
        ''' where a smaller one runs out. A one-dimensional array is not spread along a row here; it
        ''' is stored whole in each cell.
        ''' </summary>
        Private Sub WriteEach(ByVal value As Object, ByVal writer As Action(Of Range, Object))
            If TypeOf value Is Array AndAlso CType(value, Array).Rank = 2 Then
                Dim values As Array = CType(value, Array)
                Dim a As Integer() = Areas(0)
                For r As Integer = 0 To values.GetLength(0) - 1
                    For c As Integer = 0 To values.GetLength(1) - 1
                        writer(New Range(Sheet, a(0) + r, a(1) + c, a(0) + r, a(1) + c), values.GetValue(values.GetLowerBound(0) + r, values.GetLowerBound(1) + c))
                    Next
                Next
                Return
            End If
            For Each cell As Range In CellList()
                writer(cell, value)
            Next
        End Sub

        ''' <summary>A cell's value: its formula's result when it has one.</summary>
        Friend Function CellValue() As Object
            Dim data As CellData = FirstData(False)
            If data Is Nothing Then Return Nothing
            If data.Formula.Length > 0 Then Return FormulaEngine.Evaluate(Sheet, data.Formula.Substring(1), True)
            Return data.Value
        End Function

        ''' <summary>
        ''' Only numbers are parsed from text in this stub, whereas Excel also turns text that looks
        ''' like a date or a percentage into a value.
        ''' </summary>
        Private Shared Sub SetCellValue(ByVal cell As Range, ByVal value As Object)
            Dim text As String = TryCast(value, String)
            If text IsNot Nothing AndAlso text.StartsWith("=") AndAlso text.Length > 1 Then
                SetCellFormula(cell, text)
                Return
            End If
            Dim data As CellData = cell.FirstData(True)
            data.Formula = ""
            data.HasArray = False
            If text IsNot Nothing Then
                Dim number As Double
                If Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, number) Then
                    value = number
                ElseIf text.Length = 0 Then
                    value = Nothing
                End If
            End If
            data.Value = value
            cell.Sheet.Parent.Saved = False
        End Sub

        Private Shared Sub SetCellFormula(ByVal cell As Range, ByVal value As Object)
            Dim text As String = If(value Is Nothing, "", value.ToString())
            If Not text.StartsWith("=") OrElse text.Length < 2 Then
                SetCellValue(cell, text)
                Return
            End If
            Dim data As CellData = cell.FirstData(True)
            data.Formula = text
            data.Value = Nothing
            cell.Sheet.Parent.Saved = False
        End Sub

        Public Property Value(Optional ByVal RangeValueDataType As Object = Nothing) As Object
            Get
                Return ReadEach(Function(c) c.CellValue())
            End Get
            Set(ByVal value As Object)
                WriteEach(value, AddressOf SetCellValue)
            End Set
        End Property

        Public Property Value2 As Object
            Get
                Return ReadEach(Function(c)
                                    Dim v As Object = c.CellValue()
                                    If TypeOf v Is Date Then Return CDate(v).ToOADate()
                                    Return v
                                End Function)
            End Get
            Set(ByVal value As Object)
                WriteEach(value, AddressOf SetCellValue)
            End Set
        End Property

        ''' <summary>The formula ("=..."), or the value as text when the cell has none.</summary>
        Public Property Formula As Object
            Get
                Return ReadEach(Function(c)
                                    Dim data As CellData = c.FirstData(False)
                                    If data Is Nothing Then Return ""
                                    If data.Formula.Length > 0 Then Return data.Formula
                                    Return If(data.Value Is Nothing, "", Convert.ToString(data.Value, Globalization.CultureInfo.InvariantCulture))
                                End Function)
            End Get
            Set(ByVal value As Object)
                WriteEach(value, AddressOf SetCellFormula)
            End Set
        End Property

        ''' <summary>The formula in the user's language: list separators as the culture writes them.</summary>
        Public Property FormulaLocal As Object
            Get
                Dim f As Object = Formula
                If TypeOf f Is String Then Return FormulaEngine.ToLocal(CStr(f))
                Return f
            End Get
            Set(ByVal value As Object)
                Formula = If(TypeOf value Is String, FormulaEngine.FromLocal(CStr(value)), value)
            End Set
        End Property

        Public ReadOnly Property HasFormula As Object
            Get
                Dim all As List(Of Range) = CellList()
                Dim withFormula As Integer = all.Where(Function(c) c.FirstData(False) IsNot Nothing AndAlso c.FirstData(False).Formula.Length > 0).Count()
                If withFormula = 0 Then Return False
                If withFormula = all.Count Then Return True
                Return DBNull.Value
            End Get
        End Property

        Public ReadOnly Property HasArray As Object
            Get
                Dim data As CellData = FirstData(False)
                Return data IsNot Nothing AndAlso data.HasArray
            End Get
        End Property

        ''' <summary>The value as shown with the cell's number format.</summary>
        Public ReadOnly Property Text As Object
            Get
                ' Booleans always show as the French VRAI/FAUX whatever the language, and a narrow
                ' column never gives "####". A multi-cell range gives its first cell's text,
                ' whereas Excel returns Null when the texts differ.
                Dim v As Object = CellValue()
                If v Is Nothing Then Return ""
                If TypeOf v Is ErrorValue Then Return v.ToString()
                If TypeOf v Is Boolean Then Return If(CBool(v), "VRAI", "FAUX")
                Dim format As String = CStr(NumberFormat)
                If (TypeOf v Is Double OrElse TypeOf v Is Date) AndAlso format <> "General" AndAlso format <> "@" Then
                    Try
                        Return Microsoft.VisualBasic.Format(v, format.Replace("""", ""))
                    Catch ex As FormatException
                    End Try
                End If
                Return Convert.ToString(v, Globalization.CultureInfo.CurrentCulture)
            End Get
        End Property

        Public Function Clear() As Object
            For Each cell As Range In CellList()
                Sheet.CellStore.Remove(CLng(cell.Row) * Worksheet.MaxColumns + cell.Column)
            Next
            Return Nothing
        End Function

        ''' <summary>The first cell from After on (row by row) whose formula/value holds What.</summary>
        Public Function Find(ByVal What As Object, Optional ByVal After As Object = Nothing, Optional ByVal LookIn As Object = Nothing, Optional ByVal LookAt As Object = Nothing,
                             Optional ByVal SearchOrder As Object = Nothing, Optional ByVal SearchDirection As Object = Nothing, Optional ByVal MatchCase As Object = Nothing,
                             Optional ByVal MatchByte As Object = Nothing, Optional ByVal SearchFormat As Object = Nothing) As Range
            ' With After omitted the search starts at the first cell, whereas Excel starts after
            ' the top-left cell and checks it last. SearchOrder and SearchDirection are ignored,
            ' so the search always runs forward row by row. LookIn, LookAt and MatchCase fall back
            ' to defaults on each call, instead of keeping the previous call's settings as Excel
            ' does.
            Dim cells As List(Of Range) = CellList()
            Dim start As Integer = 0
            Dim afterCell As Range = TryCast(After, Range)
            If afterCell IsNot Nothing Then
                start = cells.FindIndex(Function(c) c.Row = afterCell.Row AndAlso c.Column = afterCell.Column) + 1
            End If
            Dim whole As Boolean = LookAt IsNot Nothing AndAlso CInt(LookAt) = XlLookAt.xlWhole
            Dim comparison As StringComparison = If(MatchCase IsNot Nothing AndAlso CBool(MatchCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For i As Integer = 0 To cells.Count - 1
                Dim cell As Range = cells((start + i) Mod cells.Count)
                Dim content As String = If(LookIn IsNot Nothing AndAlso CInt(LookIn) = XlFindLookIn.xlValues, CStr(cell.Text), CStr(cell.Formula))
                If If(whole, String.Equals(content, CStr(What), comparison), content.IndexOf(CStr(What), comparison) >= 0) Then Return cell
            Next
            Return Nothing
        End Function

        Public Function [Select]() As Object
            Sheet.Activate()
            Sheet.SetSelection(Me, New Range(Sheet, Row, Column, Row, Column))
            Return Nothing
        End Function

        Public Function Activate() As Object
            Sheet.Activate()
            Dim current As Range = Sheet.Selection
            Sheet.SetSelection(If(current.Contains(Row, Column), current, Me), New Range(Sheet, Row, Column, Row, Column))
            Return Nothing
        End Function

        Friend Function Contains(ByVal r As Integer, ByVal c As Integer) As Boolean
            Return Areas.Any(Function(a) r >= a(0) AndAlso r <= a(2) AndAlso c >= a(1) AndAlso c <= a(3))
        End Function
#End Region

#Region "Formats"
        ''' <summary>
        ''' Always gives the first cell's setting, whereas Excel returns Null for most format
        ''' properties when the cells of the range differ.
        ''' </summary>
        Friend Function GetFormat(ByVal name As String, ByVal defaultValue As Object) As Object
            Dim data As CellData = FirstData(False)
            Dim value As Object = Nothing
            If data IsNot Nothing AndAlso data.Props.TryGetValue(name, value) Then Return value
            Return defaultValue
        End Function

        Friend Sub SetFormat(ByVal name As String, ByVal value As Object)
            For Each cell As Range In CellList()
                cell.FirstData(True).Props(name) = value
            Next
            Sheet.Parent.Saved = False
        End Sub

        Public Property NumberFormat As Object
            Get
                Return GetFormat("NumberFormat", "General")
            End Get
            Set(ByVal value As Object)
                SetFormat("NumberFormat", value)
            End Set
        End Property

        Public Property NumberFormatLocal As Object
            Get
                Dim f As String = CStr(NumberFormat)
                ' Uses the French name "Standard" whatever the language, unlike Excel, which
                ' follows the user's language.
                Return If(f = "General", "Standard", f)
            End Get
            Set(ByVal value As Object)
                NumberFormat = If(CStr(value) = "Standard", "General", value)
            End Set
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Return GetFormat("HorizontalAlignment", 1)
            End Get
            Set(ByVal value As Object)
                SetFormat("HorizontalAlignment", value)
            End Set
        End Property

        Public Property WrapText As Object
            Get
                Return GetFormat("WrapText", False)
            End Get
            Set(ByVal value As Object)
                SetFormat("WrapText", value)
            End Set
        End Property

        ''' <summary>
        ''' Setting True only stores a flag on each cell, whereas Excel merges the range into one
        ''' cell and keeps only the top-left value.
        ''' </summary>
        Public Property MergeCells As Object
            Get
                Return GetFormat("MergeCells", False)
            End Get
            Set(ByVal value As Object)
                SetFormat("MergeCells", value)
            End Set
        End Property

        ''' <summary>The cell style (its name, e.g. "Normal", "Titre 1").</summary>
        Public Property Style As Object
            Get
                Return New Style(CStr(GetFormat("Style", "Normal")))
            End Get
            Set(ByVal value As Object)
                SetFormat("Style", If(TypeOf value Is Style, CType(value, Style).Name, CStr(value)))
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me, "Font.")
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        Public Function Characters(Optional ByVal Start As Object = Nothing, Optional ByVal Length As Object = Nothing) As Characters
            Dim s As Integer = If(Start Is Nothing, 1, CInt(Start))
            Dim text As String = CStr(Me.Text)
            Dim l As Integer = If(Length Is Nothing, text.Length - s + 1, CInt(Length))
            Return New Characters(Me, s, l)
        End Function

        ''' <summary>Width of the range's first column, in characters (8.43 by default).</summary>
        Public Property ColumnWidth As Object
            Get
                Return Worksheet.GetProp(Sheet.ColumnProps, Column, "ColumnWidth", 8.43)
            End Get
            Set(ByVal value As Object)
                For c As Integer = Areas(0)(1) To Areas(0)(3)
                    Worksheet.SetProp(Sheet.ColumnProps, c, "ColumnWidth", CDbl(value))
                Next
            End Set
        End Property

        Public Property RowHeight As Object
            Get
                Return Worksheet.GetProp(Sheet.RowProps, Row, "RowHeight", 15.0)
            End Get
            Set(ByVal value As Object)
                For r As Integer = Areas(0)(0) To Areas(0)(2)
                    Worksheet.SetProp(Sheet.RowProps, r, "RowHeight", CDbl(value))
                Next
            End Set
        End Property

        ''' <summary>The outline (group) level of a row or column range: 1 when not grouped.</summary>
        Public Property OutlineLevel As Object
            Get
                If Kind = RangeKind.Columns OrElse (Areas(0)(0) = 1 AndAlso Areas(0)(2) = Worksheet.MaxRows) Then
                    Return Worksheet.GetProp(Sheet.ColumnProps, Column, "OutlineLevel", 1)
                End If
                Return Worksheet.GetProp(Sheet.RowProps, Row, "OutlineLevel", 1)
            End Get
            Set(ByVal value As Object)
                ' Always writes row levels, even for a column range, where Excel sets the columns'
                ' outline level.
                For r As Integer = Areas(0)(0) To Areas(0)(2)
                    Worksheet.SetProp(Sheet.RowProps, r, "OutlineLevel", CInt(value))
                Next
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes row flags only: Excel hides columns for a column range and raises an
        ''' error for a range that is not whole rows or columns.
        ''' </summary>
        Public Property Hidden As Object
            Get
                Return Worksheet.GetProp(Sheet.RowProps, Row, "Hidden", False)
            End Get
            Set(ByVal value As Object)
                For r As Integer = Areas(0)(0) To Areas(0)(2)
                    Worksheet.SetProp(Sheet.RowProps, r, "Hidden", CBool(value))
                Next
            End Set
        End Property

        ''' <summary>The page break before this row or column: manual when one was added there.</summary>
        Public Property PageBreak As Object
            Get
                Dim breaks As IEnumerable(Of VPageBreak) = If(Kind = RangeKind.Rows OrElse Areas(0)(1) = 1 AndAlso Areas(0)(3) = Worksheet.MaxColumns, Sheet.HPageBreaks.Items, Sheet.VPageBreaks.Items)
                Dim vertical As Boolean = Not (Kind = RangeKind.Rows OrElse Areas(0)(1) = 1 AndAlso Areas(0)(3) = Worksheet.MaxColumns)
                For Each b As VPageBreak In breaks
                    If If(vertical, b.Location.Column = Column, b.Location.Row = Row) Then Return CInt(b.Type)
                Next
                Return CInt(XlPageBreak.xlPageBreakNone)
            End Get
            Set(ByVal value As Object)
                Dim vertical As Boolean = Not (Kind = RangeKind.Rows OrElse Areas(0)(1) = 1 AndAlso Areas(0)(3) = Worksheet.MaxColumns)
                Dim breaks As PageBreaks = If(vertical, Sheet.VPageBreaks, Sheet.HPageBreaks)
                breaks.Items.RemoveAll(Function(b) If(vertical, b.Location.Column = Column, b.Location.Row = Row))
                If CInt(value) = XlPageBreak.xlPageBreakManual Then breaks.Add(Me)
            End Set
        End Property

        ''' <summary>
        ''' Groups rows only, even for whole columns, which Excel groups as columns.
        ''' </summary>
        Public Function Group() As Object
            For r As Integer = Areas(0)(0) To Areas(0)(2)
                Worksheet.SetProp(Sheet.RowProps, r, "OutlineLevel", CInt(Worksheet.GetProp(Sheet.RowProps, r, "OutlineLevel", 1)) + 1)
            Next
            Return Nothing
        End Function

        Public Function Ungroup() As Object
            For r As Integer = Areas(0)(0) To Areas(0)(2)
                Worksheet.SetProp(Sheet.RowProps, r, "OutlineLevel", Math.Max(1, CInt(Worksheet.GetProp(Sheet.RowProps, r, "OutlineLevel", 1)) - 1))
            Next
            Return Nothing
        End Function
#End Region

#Region "Comments and sparklines"
        Public ReadOnly Property Comment As Comment
            Get
                Dim data As CellData = FirstData(False)
                Return If(data Is Nothing, Nothing, data.Comment)
            End Get
        End Property

        ''' <summary>Reads the cell's note, or (with Text) writes it, creating the comment when missing.</summary>
        Public Function NoteText(Optional ByVal Text As Object = Nothing, Optional ByVal Start As Object = Nothing, Optional ByVal Length As Object = Nothing) As String
            ' Start and Length are ignored, so a write always replaces the whole note, whereas in
            ' Excel they choose the part that is read or replaced.
            Dim data As CellData = FirstData(Text IsNot Nothing)
            If Text Is Nothing Then Return If(data Is Nothing OrElse data.Comment Is Nothing, "", data.Comment.TextValue)
            If data.Comment Is Nothing Then data.Comment = New Comment(Me)
            data.Comment.TextValue = CStr(Text)
            Return data.Comment.TextValue
        End Function

        Public ReadOnly Property SparklineGroups As SparklineGroups
            Get
                Return New SparklineGroups(Me)
            End Get
        End Property
#End Region

    End Class

    ''' <summary>An error value (#DIV/0!, #N/A, #VALUE!, #REF!, #NAME?) as a formula gives it.</summary>
    Public Class ErrorValue
        Public ReadOnly Property Text As String
        Friend Sub New(ByVal text As String)
            Me.Text = text
        End Sub
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class Style
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As String
            Get
                Return Name
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>The font of a range (or of some characters of it): reads the first cell, writes them all.</summary>
    Public Class Font
        Private ReadOnly _range As Range
        Private ReadOnly _prefix As String
        Friend Sub New(ByVal range As Range, ByVal prefix As String)
            _range = range
            _prefix = prefix
        End Sub
        Private Function [Get](ByVal name As String, ByVal defaultValue As Object) As Object
            Return _range.GetFormat(_prefix & name, _range.GetFormat("Font." & name, defaultValue))
        End Function
        Private Sub [Set](ByVal name As String, ByVal value As Object)
            _range.SetFormat(_prefix & name, value)
        End Sub
        Public Property Name As Object
            Get
                Return [Get]("Name", "Calibri")
            End Get
            Set(ByVal value As Object)
                [Set]("Name", value)
            End Set
        End Property
        Public Property Size As Object
            Get
                Return [Get]("Size", 11.0)
            End Get
            Set(ByVal value As Object)
                [Set]("Size", CDbl(value))
            End Set
        End Property
        Public Property Bold As Object
            Get
                Return [Get]("Bold", False)
            End Get
            Set(ByVal value As Object)
                [Set]("Bold", CBool(value))
            End Set
        End Property
        Public Property Italic As Object
            Get
                Return [Get]("Italic", False)
            End Get
            Set(ByVal value As Object)
                [Set]("Italic", CBool(value))
            End Set
        End Property
        Public Property Underline As Object
            Get
                Return [Get]("Underline", XlColorIndex.xlColorIndexNone)
            End Get
            Set(ByVal value As Object)
                [Set]("Underline", value)
            End Set
        End Property
        Public Property Color As Object
            Get
                Return [Get]("Color", 0.0)
            End Get
            Set(ByVal value As Object)
                [Set]("Color", CDbl(value))
            End Set
        End Property
        Public Property ColorIndex As Object
            Get
                Return [Get]("ColorIndex", 1)
            End Get
            Set(ByVal value As Object)
                [Set]("ColorIndex", value)
            End Set
        End Property
    End Class

    Public Class Interior
        Private ReadOnly _range As Range
        Friend Sub New(ByVal range As Range)
            _range = range
        End Sub
        ''' <summary>The fill colour (RGB as a number; 16777215 white when none).</summary>
        Public Property Color As Object
            Get
                Return _range.GetFormat("Interior.Color", 16777215.0)
            End Get
            Set(ByVal value As Object)
                _range.SetFormat("Interior.Color", CDbl(value))
                If CInt(_range.GetFormat("Interior.ColorIndex", XlColorIndex.xlColorIndexNone)) = XlColorIndex.xlColorIndexNone Then _range.SetFormat("Interior.ColorIndex", 0)
            End Set
        End Property
        ''' <summary>The fill's palette index; xlColorIndexNone (-4142) when the cell has no fill.</summary>
        Public Property ColorIndex As Object
            Get
                Return _range.GetFormat("Interior.ColorIndex", CInt(XlColorIndex.xlColorIndexNone))
            End Get
            Set(ByVal value As Object)
                _range.SetFormat("Interior.ColorIndex", CInt(value))
            End Set
        End Property
        Public Property TintAndShade As Object
            Get
                Return _range.GetFormat("Interior.TintAndShade", 0.0)
            End Get
            Set(ByVal value As Object)
                _range.SetFormat("Interior.TintAndShade", CDbl(value))
            End Set
        End Property
        Public Property Pattern As Object
            Get
                Return _range.GetFormat("Interior.Pattern", CInt(XlColorIndex.xlColorIndexNone))
            End Get
            Set(ByVal value As Object)
                _range.SetFormat("Interior.Pattern", value)
            End Set
        End Property
        Public Property ThemeColor As Object
            Get
                Return _range.GetFormat("Interior.ThemeColor", 0)
            End Get
            Set(ByVal value As Object)
                _range.SetFormat("Interior.ThemeColor", value)
            End Set
        End Property
    End Class

    Public Class Borders
        Implements IEnumerable
        Private ReadOnly _range As Range
        Friend Sub New(ByVal range As Range)
            _range = range
        End Sub
        Default Public ReadOnly Property Item(ByVal Index As XlBordersIndex) As Border
            Get
                Return New Border(_range, CInt(Index))
            End Get
        End Property
        ''' <summary>Writing sets the four edges of every cell.</summary>
        Public Property LineStyle As Object
            Get
                Return Item(XlBordersIndex.xlEdgeLeft).LineStyle
            End Get
            Set(ByVal value As Object)
                For Each i As XlBordersIndex In {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight}
                    Item(i).LineStyle = value
                Next
            End Set
        End Property
        Public Property Color As Object
            Get
                Return Item(XlBordersIndex.xlEdgeLeft).Color
            End Get
            Set(ByVal value As Object)
                For Each i As XlBordersIndex In {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight}
                    Item(i).Color = value
                Next
            End Set
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return (New Border() {Item(XlBordersIndex.xlEdgeLeft), Item(XlBordersIndex.xlEdgeTop), Item(XlBordersIndex.xlEdgeBottom), Item(XlBordersIndex.xlEdgeRight)}).GetEnumerator()
        End Function
    End Class

    Public Class Border
        Private ReadOnly _range As Range
        Private ReadOnly _index As Integer
        Friend Sub New(ByVal range As Range, ByVal index As Integer)
            _range = range
            _index = index
        End Sub
        Public Property LineStyle As Object
            Get
                Return _range.GetFormat("Borders." & _index & ".LineStyle", CInt(XlLineStyle.xlLineStyleNone))
            End Get
            Set(ByVal value As Object)
                _range.SetFormat("Borders." & _index & ".LineStyle", CInt(value))
            End Set
        End Property
        Public Property Weight As Object
            Get
                Return _range.GetFormat("Borders." & _index & ".Weight", 2)
            End Get
            Set(ByVal value As Object)
                _range.SetFormat("Borders." & _index & ".Weight", CInt(value))
            End Set
        End Property
        Public Property Color As Object
            Get
                Return _range.GetFormat("Borders." & _index & ".Color", 0.0)
            End Get
            Set(ByVal value As Object)
                _range.SetFormat("Borders." & _index & ".Color", CDbl(value))
            End Set
        End Property
        Public Property ColorIndex As Object
            Get
                Return _range.GetFormat("Borders." & _index & ".ColorIndex", CInt(XlColorIndex.xlColorIndexAutomatic))
            End Get
            Set(ByVal value As Object)
                _range.SetFormat("Borders." & _index & ".ColorIndex", CInt(value))
            End Set
        End Property
    End Class

    ''' <summary>Some characters of a cell's text, with their own font.</summary>
    Public Class Characters
        Private ReadOnly _range As Range
        Private ReadOnly _start As Integer
        Private ReadOnly _length As Integer
        Friend Sub New(ByVal range As Range, ByVal start As Integer, ByVal length As Integer)
            _range = range
            _start = start
            _length = length
        End Sub
        Public ReadOnly Property Caption As String
            Get
                Dim text As String = CStr(_range.Text)
                If _start > text.Length Then Return ""
                Return text.Substring(_start - 1, Math.Min(_length, text.Length - _start + 1))
            End Get
        End Property
        Public ReadOnly Property Text As String
            Get
                Return Caption
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Caption.Length
            End Get
        End Property
        ''' <summary>The font of these characters (kept per character position: "Char.&lt;n&gt;.Font.").</summary>
        Public ReadOnly Property Font As Font
            Get
                ' The font is keyed by the start position alone, so Length is ignored:
                ' Characters(1, 3) and Characters(1, 10) share one font. Excel formats exactly
                ' Length characters.
                Return New Font(_range, "Char." & _start & ".Font.")
            End Get
        End Property
    End Class

    Public Class Comment
        Private ReadOnly _range As Range
        Friend TextValue As String = ""
        Friend Sub New(ByVal range As Range)
            _range = range
        End Sub
        Public Property Visible As Boolean
        ''' <summary>
        ''' Excel's Comment.Author is read-only and comes from Application.UserName; here it can be
        ''' set and starts as the system user name.
        ''' </summary>
        Public Property Author As String = Environment.UserName
        Public ReadOnly Property Parent As Range
            Get
                Return _range
            End Get
        End Property
        ''' <summary>
        ''' Start and Overwrite are ignored, so NewText always replaces the whole text, whereas
        ''' Excel with Start inserts at that position or overwrites from there.
        ''' </summary>
        Public Function Text(Optional ByVal NewText As Object = Nothing, Optional ByVal Start As Object = Nothing, Optional ByVal Overwrite As Object = Nothing) As String
            If NewText IsNot Nothing AndAlso Not TypeOf NewText Is System.Reflection.Missing Then TextValue = CStr(NewText)
            Return TextValue
        End Function
        Public Sub Delete()
            _range.FirstData(True).Comment = Nothing
        End Sub
    End Class

End Namespace
