' Stand-in for Microsoft Office (Excel object model, Microsoft.Office.Interop.Excel): not the real product; only the members this project calls.
' The stand-in's workbook file: plain XML, not the Office file format. A file that is not such XML
' (an empty file, say) opens as a new workbook with three empty sheets.
'   <workbook>
'     <sheet name="Feuil1" [PageSetup.PrintArea="$A$1:$D$9" Tab.ColorIndex="3" ...]>
'       <cell ref="A1" value="12" [type="n|s|b|d"] [formula="=SUM(A2:A3)"] [comment="..."] [Font.Bold="True" Interior.ColorIndex="6" ...]/>
'       <row index="3" OutlineLevel="2"/>   <col index="2" ColumnWidth="20"/>
'       <shape Name="Image 1" Type="13" Left="10" [PictureFormat.ColorType="2" ...]/>
'       <chart Name="Graphique 1" ChartType="51"><series Name="2012" Values="1;2;3" [HasDataLabels="True"]/></chart>
'       <scenario Name="..." ChangingCells="B2:B3" Values="1;2" Comment="..."/>
'       <table Name="Tableau1" Address="$A$1:$D$90" [ShowTotals="True"]/>
'       <pivot Name="..."><slicer Name="..." Cache="..."><item Name="..." Selected="True"/></slicer></pivot>
'       <querytable Name="..." Connection="..."/>  <pagebreak at="E1" [kind="h"]/>  <sparkline ref="L4:L7" Type="1" SourceData="H4:K7"/>
'     </sheet>
'     <name Name="Prix" RefersTo="=Feuil1!$B$2"/>
'   </workbook>
Imports System.Globalization
Imports System.Reflection
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Friend NotInheritable Class StandInFile

        Private Shared ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture

        Friend Shared Sub Load(ByVal book As Workbook, ByVal path As String)
            Dim doc As XDocument = Nothing
            Try
                doc = XDocument.Load(path)
            Catch ex As Xml.XmlException
            End Try
            If doc Is Nothing OrElse doc.Root.Name.LocalName <> "workbook" Then
                For i As Integer = 1 To 3
                    book.Sheets.AddSheet("Feuil" & i)
                Next
                Return
            End If
            SetAttributes(book, doc.Root, "themeColors", "themeMajorFonts", "themeMinorFonts")
            LoadTheme(book.Theme, doc.Root)
            For Each xs As XElement In doc.Root.Elements("sheet")
                Dim sheet As Worksheet = book.Sheets.AddSheet(CStr(xs.Attribute("name")))
                SetAttributes(sheet, xs, "name")
                LoadSheet(sheet, xs)
            Next
            For Each xn As XElement In doc.Root.Elements("name")
                book.Names.Add(CStr(xn.Attribute("Name")), CStr(xn.Attribute("RefersTo")))
            Next
            If book.Sheets.Count = 0 Then book.Sheets.AddSheet("Feuil1")
            Dim active As XAttribute = doc.Root.Attribute("activeSheet")
            If active IsNot Nothing Then book.SetActiveSheet(book.Sheets.ItemOf(CStr(active)))
        End Sub

        ''' <summary>The workbook's theme: twelve colours and the major/minor fonts, ";"-separated.</summary>
        Private Shared Sub LoadTheme(ByVal theme As OfficeTheme, ByVal x As XElement)
            If x.Attribute("themeColors") IsNot Nothing Then
                Dim colors As String() = CStr(x.Attribute("themeColors")).Split(";"c)
                For i As Integer = 0 To Math.Min(11, colors.Length - 1)
                    theme.ThemeColorScheme.Colors(CType(i + 1, MsoThemeColorSchemeIndex)).RGB = CInt(colors(i))
                Next
            End If
            For Each pair As KeyValuePair(Of String, ThemeFonts) In {New KeyValuePair(Of String, ThemeFonts)("themeMajorFonts", theme.ThemeFontScheme.MajorFont), New KeyValuePair(Of String, ThemeFonts)("themeMinorFonts", theme.ThemeFontScheme.MinorFont)}
                If x.Attribute(pair.Key) Is Nothing Then Continue For
                Dim names As String() = CStr(x.Attribute(pair.Key)).Split(";"c)
                For i As Integer = 0 To Math.Min(2, names.Length - 1)
                    pair.Value.Item(CType(i + 1, MsoFontLanguageIndex)).Name = names(i)
                Next
            Next
        End Sub

        Private Shared Sub LoadSheet(ByVal sheet As Worksheet, ByVal xs As XElement)
            For Each x As XElement In xs.Elements()
                Select Case x.Name.LocalName
                    Case "cell"
                        Dim range As Range = sheet.Range(CStr(x.Attribute("ref")))
                        For Each cell As Range In range.CellList()
                            Dim data As CellData = cell.FirstData(True)
                            If x.Attribute("formula") IsNot Nothing Then data.Formula = CStr(x.Attribute("formula"))
                            If x.Attribute("value") IsNot Nothing Then data.Value = TypedValue(CStr(x.Attribute("value")), CStr(x.Attribute("type")))
                            If x.Attribute("array") IsNot Nothing Then data.HasArray = CBool(x.Attribute("array"))
                            If x.Attribute("comment") IsNot Nothing Then
                                data.Comment = New Comment(cell) With {.TextValue = CStr(x.Attribute("comment")), .Visible = x.Attribute("commentVisible") IsNot Nothing AndAlso CBool(x.Attribute("commentVisible"))}
                            End If
                            For Each a As XAttribute In x.Attributes()
                                If Not {"ref", "formula", "value", "type", "array", "comment", "commentVisible"}.Contains(a.Name.LocalName) Then
                                    data.Props(a.Name.LocalName) = ParseLoose(a.Value)
                                End If
                            Next
                        Next
                    Case "row", "col"
                        Dim store As Dictionary(Of Integer, Dictionary(Of String, Object)) = If(x.Name.LocalName = "row", sheet.RowProps, sheet.ColumnProps)
                        For Each a As XAttribute In x.Attributes()
                            If a.Name.LocalName <> "index" Then Worksheet.SetProp(store, CInt(x.Attribute("index")), a.Name.LocalName, ParseLoose(a.Value))
                        Next
                    Case "shape"
                        Dim shape As New Shape(sheet)
                        SetAttributes(shape, x, "")
                        sheet.Shapes.AddShape(shape)
                    Case "chart"
                        Dim chart As New ChartObject
                        SetAttributes(chart, x, "")
                        For Each xse As XElement In x.Elements("series")
                            Dim series As New Series
                            SetAttributes(series, xse, "Values")
                            series.Values = CStr(xse.Attribute("Values")).Split(";"c).Select(Function(v) ParseLoose(v)).ToArray()
                            For Each xp As XElement In xse.Elements("point")
                                SetAttributes(series.Points(CInt(xp.Attribute("index"))), xp, "index")
                            Next
                            chart.Chart.SeriesList.Add(series)
                        Next
                        For Each xa As XElement In x.Elements("axis")
                            SetAttributes(chart.Chart.Axes(CType(CInt(xa.Attribute("Type")), XlAxisType)), xa, "Type")
                        Next
                        sheet.ChartObjectList.Add(chart)
                    Case "scenario"
                        sheet.Scenarios().Add(CStr(x.Attribute("Name")), CStr(x.Attribute("ChangingCells")),
                                              CStr(x.Attribute("Values")).Split(";"c).Select(Function(v) ParseLoose(v)).ToArray(), CStr(x.Attribute("Comment")))
                    Case "table"
                        Dim table As New ListObject(sheet)
                        SetAttributes(table, x, "")
                        sheet.ListObjects.Items.Add(table)
                    Case "pivot"
                        Dim pivot As New PivotTable With {.Name = CStr(x.Attribute("Name"))}
                        For Each xsl As XElement In x.Elements("slicer")
                            Dim slicer As New Slicer With {.Name = CStr(xsl.Attribute("Name"))}
                            slicer.SlicerCache.Name = CStr(xsl.Attribute("Cache"))
                            For Each xi As XElement In xsl.Elements("item")
                                slicer.SlicerCache.Items.Add(New SlicerItem With {.Name = CStr(xi.Attribute("Name")), .Selected = xi.Attribute("Selected") Is Nothing OrElse CBool(xi.Attribute("Selected"))})
                            Next
                            pivot.SlicerList.Add(slicer)
                        Next
                        sheet.PivotTableList.Add(pivot)
                    Case "querytable"
                        Dim query As New QueryTable With {.Name = CStr(x.Attribute("Name")), .Connection = CStr(x.Attribute("Connection"))}
                        query.WorkbookConnection = New WorkbookConnection With {.Name = CStr(If(x.Attribute("WorkbookConnection"), x.Attribute("Name")))}
                        sheet.QueryTables.Items.Add(query)
                    Case "pagebreak"
                        Dim breaks As PageBreaks = If(CStr(x.Attribute("kind")) = "h", sheet.HPageBreaks, sheet.VPageBreaks)
                        breaks.Add(sheet.Range(CStr(x.Attribute("at"))))
                    Case "sparkline"
                        sheet.Range(CStr(x.Attribute("ref"))).SparklineGroups.Add(CType(CInt(x.Attribute("Type")), XlSparkType), CStr(x.Attribute("SourceData")))
                    Case "filter"
                        Dim f As New Filter
                        SetAttributes(f, x, "")
                        sheet.AutoFilter.FilterList.Add(f)
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Save writes the theme, the sheets with their cells, row and column properties, shapes,
        ''' charts, scenarios, tables and page breaks, and the workbook names. It does not write the
        ''' pivot tables, slicers, query tables, sparklines or filters that Load reads, whereas
        ''' Excel keeps these in a saved workbook.
        ''' </summary>
        Friend Shared Sub Save(ByVal book As Workbook, ByVal path As String)
            Dim root As New XElement("workbook", New XAttribute("activeSheet", CType(book.ActiveSheet, Worksheet).Name))
            root.Add(New XAttribute("themeColors", String.Join(";", Enumerable.Range(1, 12).Select(Function(i) book.Theme.ThemeColorScheme.Colors(CType(i, MsoThemeColorSchemeIndex)).RGB))))
            root.Add(New XAttribute("themeMajorFonts", String.Join(";", Enumerable.Range(1, 3).Select(Function(i) book.Theme.ThemeFontScheme.MajorFont.Item(CType(i, MsoFontLanguageIndex)).Name))))
            root.Add(New XAttribute("themeMinorFonts", String.Join(";", Enumerable.Range(1, 3).Select(Function(i) book.Theme.ThemeFontScheme.MinorFont.Item(CType(i, MsoFontLanguageIndex)).Name))))
            For Each sheet As Worksheet In book.Sheets
                Dim xs As New XElement("sheet", New XAttribute("name", sheet.Name))
                xs.Add(New XAttribute("Visible", Text(sheet.Visible)))
                AddIf(xs, "PageSetup.PrintArea", sheet.PageSetup.PrintArea, "")
                AddIf(xs, "PageSetup.PrintTitleRows", sheet.PageSetup.PrintTitleRows, "")
                AddIf(xs, "PageSetup.PrintTitleColumns", sheet.PageSetup.PrintTitleColumns, "")
                AddIf(xs, "PageSetup.Orientation", CInt(sheet.PageSetup.Orientation), CInt(XlPageOrientation.xlPortrait))
                AddIf(xs, "Outline.SummaryRow", CInt(sheet.Outline.SummaryRow), CInt(XlSummaryRow.xlSummaryBelow))
                AddIf(xs, "Tab.ColorIndex", CInt(sheet.Tab.ColorIndex), CInt(XlColorIndex.xlColorIndexNone))
                AddIf(xs, "FilterMode", sheet.FilterMode, False)
                For Each entry As KeyValuePair(Of Long, CellData) In sheet.CellStore.OrderBy(Function(e) e.Key)
                    Dim data As CellData = entry.Value
                    Dim xc As New XElement("cell", New XAttribute("ref", Range.ColumnLetters(CInt(entry.Key Mod Worksheet.MaxColumns)) & (entry.Key \ Worksheet.MaxColumns)))
                    If data.Formula.Length > 0 Then xc.Add(New XAttribute("formula", data.Formula))
                    If data.Value IsNot Nothing Then
                        xc.Add(New XAttribute("value", Text(data.Value)))
                        xc.Add(New XAttribute("type", If(TypeOf data.Value Is String, "s", If(TypeOf data.Value Is Boolean, "b", If(TypeOf data.Value Is Date, "d", "n")))))
                    End If
                    If data.HasArray Then xc.Add(New XAttribute("array", True))
                    If data.Comment IsNot Nothing Then
                        xc.Add(New XAttribute("comment", data.Comment.TextValue))
                        If data.Comment.Visible Then xc.Add(New XAttribute("commentVisible", True))
                    End If
                    For Each p As KeyValuePair(Of String, Object) In data.Props
                        xc.Add(New XAttribute(p.Key, Text(p.Value)))
                    Next
                    xs.Add(xc)
                Next
                For Each r As KeyValuePair(Of Integer, Dictionary(Of String, Object)) In sheet.RowProps
                    xs.Add(New XElement("row", New XAttribute("index", r.Key), r.Value.Select(Function(p) New XAttribute(p.Key, Text(p.Value)))))
                Next
                For Each c As KeyValuePair(Of Integer, Dictionary(Of String, Object)) In sheet.ColumnProps
                    xs.Add(New XElement("col", New XAttribute("index", c.Key), c.Value.Select(Function(p) New XAttribute(p.Key, Text(p.Value)))))
                Next
                For Each shape As Shape In sheet.Shapes.Items
                    xs.Add(New XElement("shape", New XAttribute("Name", shape.Name), New XAttribute("Type", CInt(shape.Type)), New XAttribute("AutoShapeType", CInt(shape.AutoShapeType)),
                                        New XAttribute("Left", Text(shape.Left)), New XAttribute("Top", Text(shape.Top)), New XAttribute("Width", Text(shape.Width)), New XAttribute("Height", Text(shape.Height)),
                                        New XAttribute("OriginalWidth", Text(shape.OriginalWidth)), New XAttribute("OriginalHeight", Text(shape.OriginalHeight)), New XAttribute("Rotation", Text(shape.Rotation)),
                                        New XAttribute("PictureFormat.ColorType", CInt(shape.PictureFormat.ColorType)), New XAttribute("PictureFormat.Crop.PictureWidth", Text(shape.PictureFormat.Crop.PictureWidth)),
                                        New XAttribute("PictureFormat.Crop.PictureHeight", Text(shape.PictureFormat.Crop.PictureHeight)), New XAttribute("TextEffect.PresetShape", CInt(shape.TextEffect.PresetShape))))
                Next
                For Each chart As ChartObject In sheet.ChartObjectList
                    xs.Add(New XElement("chart", New XAttribute("Name", chart.Name), New XAttribute("Chart.ChartType", CInt(chart.Chart.ChartType)),
                                        chart.Chart.SeriesList.Select(Function(s) New XElement("series", New XAttribute("Name", s.Name), New XAttribute("HasDataLabels", s.HasDataLabels),
                                            New XAttribute("Values", String.Join(";", s.RawValues.Select(Function(v) Text(v))))))))
                Next
                For Each scenario As Scenario In sheet.ScenarioList
                    xs.Add(New XElement("scenario", New XAttribute("Name", scenario.Name), New XAttribute("ChangingCells", scenario.ChangingCells.Address()), New XAttribute("Comment", scenario.Comment),
                                        New XAttribute("Values", String.Join(";", Items(scenario.Values).Select(Function(v) Text(v))))))
                Next
                For Each table As ListObject In sheet.ListObjects.Items
                    xs.Add(New XElement("table", New XAttribute("Name", table.Name), New XAttribute("Address", table.Address), New XAttribute("ShowTotals", table.ShowTotals), New XAttribute("TableStyle", Text(table.TableStyle))))
                Next
                For Each pageBreak As VPageBreak In sheet.VPageBreaks.Items
                    xs.Add(New XElement("pagebreak", New XAttribute("at", pageBreak.Location.Address(False, False))))
                Next
                For Each pageBreak As VPageBreak In sheet.HPageBreaks.Items
                    xs.Add(New XElement("pagebreak", New XAttribute("at", pageBreak.Location.Address(False, False)), New XAttribute("kind", "h")))
                Next
                root.Add(xs)
            Next
            For Each n As Name In book.Names
                root.Add(New XElement("name", New XAttribute("Name", n.Name), New XAttribute("RefersTo", CStr(n.RefersTo))))
            Next
            root.Save(path)
        End Sub

        ''' <summary>The items of an array or list (any lower bound) as a plain array.</summary>
        Friend Shared Function Items(ByVal value As Object) As Object()
            Dim result As New List(Of Object)
            For Each item As Object In CType(value, IEnumerable)
                result.Add(item)
            Next
            Return result.ToArray()
        End Function

        Private Shared Sub AddIf(ByVal x As XElement, ByVal name As String, ByVal value As Object, ByVal defaultValue As Object)
            If Not Equals(value, defaultValue) Then x.Add(New XAttribute(name, Text(value)))
        End Sub

        Private Shared Function Text(ByVal value As Object) As String
            If value Is Nothing Then Return ""
            If TypeOf value Is Date Then Return CDate(value).ToString("o", Invariant)
            If TypeOf value Is [Enum] Then Return CInt(value).ToString(Invariant)
            Return Convert.ToString(value, Invariant)
        End Function

        Private Shared Function TypedValue(ByVal text As String, ByVal type As String) As Object
            Select Case type
                Case "s" : Return text
                Case "b" : Return Boolean.Parse(text)
                Case "d" : Return Date.Parse(text, Invariant, DateTimeStyles.RoundtripKind)
                Case "n" : Return Double.Parse(text, Invariant)
            End Select
            Return ParseLoose(text)
        End Function

        ''' <summary>A number or Boolean when the text reads as one, the text otherwise.</summary>
        Private Shared Function ParseLoose(ByVal text As String) As Object
            Dim number As Double
            If Double.TryParse(text, NumberStyles.Float, Invariant, number) Then Return number
            Dim flag As Boolean
            If Boolean.TryParse(text, flag) Then Return flag
            Return text
        End Function

        ''' <summary>Sets the object's (dotted) properties named by the element's attributes.</summary>
        Private Shared Sub SetAttributes(ByVal target As Object, ByVal x As XElement, ByVal ParamArray skip As String())
            For Each a As XAttribute In x.Attributes()
                If skip.Contains(a.Name.LocalName) OrElse {"activeSheet", "name", "index", "ref"}.Contains(a.Name.LocalName) AndAlso Not TypeOf target Is Shape Then Continue For
                Dim owner As Object = target
                Dim parts As String() = a.Name.LocalName.Split("."c)
                For i As Integer = 0 To parts.Length - 2
                    owner = owner.GetType().GetProperty(parts(i)).GetValue(owner, Nothing)
                Next
                Dim prop As PropertyInfo = owner.GetType().GetProperty(parts(parts.Length - 1), BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                If prop Is Nothing Then Continue For
                Dim value As Object
                If prop.PropertyType.IsEnum Then
                    value = [Enum].ToObject(prop.PropertyType, CInt(Double.Parse(a.Value, Invariant)))
                ElseIf prop.PropertyType Is GetType(Object) Then
                    value = ParseLoose(a.Value)
                Else
                    value = Convert.ChangeType(a.Value, prop.PropertyType, Invariant)
                End If
                If prop.CanWrite Then
                    prop.SetValue(owner, value, Nothing)
                Else
                    Dim field As FieldInfo = owner.GetType().GetField("_" & prop.Name, BindingFlags.NonPublic Or BindingFlags.Instance)
                    If field IsNot Nothing Then field.SetValue(owner, value)
                End If
            Next
        End Sub

    End Class

End Namespace
