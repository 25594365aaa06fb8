' Stand-in for Microsoft Office (PowerPoint object model): not the real product; only the members this project calls.
' The stand-in's presentation file: one XML package in the layout of PowerPoint's "XML presentation"
' format (pkg:package of pkg:part, each holding its part's XML): presentation, theme, slide master
' and layouts, slides with their shapes (text, fills, tables), charts and SmartArt parts, and the
' relationships the components follow. Whatever the real format keeps elsewhere (tags, sections,
' transitions) the stand-in keeps in attributes of its own namespace. Save, SaveAs and SaveCopyAs
' write it (whatever the extension); Open reads it back.
Imports System.Globalization
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Friend NotInheritable Class PresentationFile

        Private Shared ReadOnly Pkg As XNamespace = "http://schemas.microsoft.com/office/2006/xmlPackage"
        Private Shared ReadOnly P As XNamespace = "http://schemas.openxmlformats.org/presentationml/2006/main"
        Private Shared ReadOnly A As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
        Private Shared ReadOnly R As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Private Shared ReadOnly C As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/chart"
        Private Shared ReadOnly Dgm As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/diagram"
        Private Shared ReadOnly Rel As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
        Private Shared ReadOnly Si As XNamespace = "urn:stand-in:powerpoint"
        Private Const Emu As Double = 12700
        Private Const RelBase As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/"
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Private Shared ReadOnly SchemeNames() As String = {"dk1", "lt1", "dk2", "lt2", "accent1", "accent2", "accent3", "accent4", "accent5", "accent6", "hlink", "folHlink"}

#Region "Write"

        Public Shared Sub Write(ByVal pres As _Presentation, ByVal fileName As String, ByVal xmlFormat As Boolean)
            Dim root As New XElement(Pkg + "package", New XAttribute(XNamespace.Xmlns + "pkg", Pkg.NamespaceName))
            Dim presEl As New XElement(P + "presentation", NsAttrs(),
                New XElement(P + "sldSz", New XAttribute("cx", ToEmu(pres.PageSetup.SlideWidth)), New XAttribute("cy", ToEmu(pres.PageSetup.SlideHeight)),
                             New XAttribute(Si + "size", CInt(pres.PageSetup.SlideSize)), New XAttribute(Si + "orientation", CInt(pres.PageSetup.SlideOrientation))),
                New XAttribute(Si + "firstSlideNumber", pres.PageSetup.FirstSlideNumber),
                New XAttribute(Si + "final", pres.Final),
                New XAttribute(Si + "tags", TagsText(pres.Tags)))
            Dim sections As New XElement(Si + "sections")
            For i As Integer = 1 To pres.SectionProperties.Count
                sections.Add(New XElement(Si + "section", New XAttribute("name", pres.SectionProperties.Name(i)), New XAttribute("first", pres.SectionProperties.FirstSlide(i))))
            Next
            presEl.Add(sections)
            ' This presentation part has no sldIdLst or sldMasterIdLst and no relationship part of
            ' its own. Read finds masters, layouts and slides by their fixed part names and
            ' numbering. PowerPoint writes those lists and reaches every part through relationship
            ' IDs.
            root.Add(Part("/ppt/presentation.xml", presEl))

            Dim layoutNo As Integer = 0
            For d As Integer = 1 To pres.Designs.Count
                Dim master As Master = pres.Designs(d).SlideMaster
                root.Add(Part("/ppt/theme/theme" & d & ".xml", ThemeXml(master)))
                Dim masterEl As New XElement(P + "sldMaster", NsAttrs(), New XAttribute(Si + "design", pres.Designs(d).Name), New XAttribute(Si + "preserved", CInt(pres.Designs(d).Preserved)),
                                             SlideContent(master, Nothing, Nothing))
                root.Add(Part("/ppt/slideMasters/slideMaster" & d & ".xml", masterEl))
                For Each l As CustomLayout In master.CustomLayouts
                    layoutNo += 1
                    root.Add(Part("/ppt/slideLayouts/slideLayout" & layoutNo & ".xml",
                                  New XElement(P + "sldLayout", NsAttrs(), New XAttribute(Si + "master", d), SlideContent(l, Nothing, Nothing))))
                Next
            Next

            Dim chartNo As Integer = 0, diagramNo As Integer = 0
            For i As Integer = 1 To pres.Slides.Count
                Dim s As Slide = pres.Slides(i)
                Dim rels As New XElement(Rel + "Relationships")
                Dim extra As New List(Of XElement)
                Dim sld As New XElement(P + "sld", NsAttrs(),
                                        New XAttribute(Si + "master", If(s.CustomLayout Is Nothing OrElse s.CustomLayout.Master.Design Is Nothing, 1, s.CustomLayout.Master.Design.Index)),
                                        New XAttribute(Si + "layout", If(s.CustomLayout Is Nothing, 0, s.CustomLayout.Index)),
                                        New XAttribute(Si + "layoutType", CInt(s.LayoutValue)),
                                        New XAttribute(Si + "transition", CInt(s.SlideShowTransition.EntryEffect)),
                                        New XAttribute(Si + "advanceOnTime", CInt(s.SlideShowTransition.AdvanceOnTime)),
                                        New XAttribute(Si + "advanceTime", s.SlideShowTransition.AdvanceTime.ToString(Inv)),
                                        New XAttribute(Si + "hidden", CInt(s.SlideShowTransition.Hidden)),
                                        New XAttribute(Si + "notes", s.NotesPage(1).Shapes(2).TextFrame.TextRange.Text),
                                        SlideContent(s, rels, Sub(kind, sh, relId)
                                                                  If kind = "chart" Then
                                                                      chartNo += 1
                                                                      rels.Add(New XElement(Rel + "Relationship", New XAttribute("Id", relId), New XAttribute("Type", RelBase & "chart"), New XAttribute("Target", "../charts/chart" & chartNo & ".xml")))
                                                                      extra.Add(Part("/ppt/charts/chart" & chartNo & ".xml", ChartXml(sh.ChartValue)))
                                                                  Else
                                                                      diagramNo += 1
                                                                      Dim sa As SmartArt = sh.SmartArtValue
                                                                      For Each kindPart As String() In {New String() {"diagramLayout", "layout", sa.LayoutId, "layoutDef"}, New String() {"diagramColors", "colors", sa.ColorId, "colorsDef"}, New String() {"diagramQuickStyle", "quickStyle", sa.QuickStyleId, "styleDef"}}
                                                                          rels.Add(New XElement(Rel + "Relationship", New XAttribute("Id", relId & kindPart(1)), New XAttribute("Type", RelBase & kindPart(0)), New XAttribute("Target", "../diagrams/" & kindPart(1) & diagramNo & ".xml")))
                                                                          extra.Add(Part("/ppt/diagrams/" & kindPart(1) & diagramNo & ".xml",
                                                                                         New XElement(Dgm + kindPart(3), New XAttribute(XNamespace.Xmlns + "dgm", Dgm.NamespaceName), New XAttribute("uniqueId", kindPart(2)),
                                                                                                      New XElement(Dgm + "catLst", New XElement(Dgm + "cat", New XAttribute("type", SmartArt.CategoryOf(kindPart(2))), New XAttribute("pri", 1000))))))
                                                                      Next
                                                                      rels.Add(New XElement(Rel + "Relationship", New XAttribute("Id", relId & "data"), New XAttribute("Type", RelBase & "diagramData"), New XAttribute("Target", "../diagrams/data" & diagramNo & ".xml")))
                                                                      extra.Add(Part("/ppt/diagrams/data" & diagramNo & ".xml",
                                                                                     New XElement(Dgm + "dataModel", New XAttribute(XNamespace.Xmlns + "dgm", Dgm.NamespaceName), New XAttribute(XNamespace.Xmlns + "si", Si.NamespaceName),
                                                                                                  New XElement(Dgm + "ptLst", sa.AllNodes.List.Select(Function(nd) New XElement(Dgm + "pt", New XAttribute(Si + "level", nd.Level), New XElement(Dgm + "t", nd.Store.Text)))))))
                                                                  End If
                                                              End Sub))
                root.Add(Part("/ppt/slides/slide" & i & ".xml", sld))
                root.Add(Part("/ppt/slides/_rels/slide" & i & ".xml.rels", rels))
                For Each e As XElement In extra
                    root.Add(e)
                Next
            Next

            Dim dir As String = IO.Path.GetDirectoryName(fileName)
            If dir <> "" Then IO.Directory.CreateDirectory(dir)
            Dim doc As New XDocument(New XDeclaration("1.0", "UTF-8", "yes"))
            If xmlFormat Then doc.Add(New XProcessingInstruction("mso-application", "progid=""PowerPoint.Show"""))
            doc.Add(root)
            doc.Save(fileName, SaveOptions.DisableFormatting)
        End Sub

        Private Shared Function NsAttrs() As Object()
            Return {New XAttribute(XNamespace.Xmlns + "a", A.NamespaceName), New XAttribute(XNamespace.Xmlns + "r", R.NamespaceName),
                    New XAttribute(XNamespace.Xmlns + "p", P.NamespaceName), New XAttribute(XNamespace.Xmlns + "si", Si.NamespaceName)}
        End Function

        Private Shared Function Part(ByVal name As String, ByVal content As XElement) As XElement
            ' Every part other than a .rels part is labeled plain application/xml. PowerPoint's
            ' flat XML gives each part its specific content type; a slide, for example, is
            ' application/vnd.openxmlformats-officedocument.presentationml.slide+xml.
            Dim type As String = If(name.EndsWith(".rels"), "application/vnd.openxmlformats-package.relationships+xml", "application/xml")
            Return New XElement(Pkg + "part", New XAttribute(Pkg + "name", name), New XAttribute(Pkg + "contentType", type),
                                New XElement(Pkg + "xmlData", content))
        End Function

        Private Shared Function ToEmu(ByVal points As Single) As Long
            Return CLng(Math.Round(points * Emu))
        End Function

        Private Shared Function Hex(ByVal officeRgb As Integer) As String
            Dim r As Integer = officeRgb And &HFF, g As Integer = (officeRgb >> 8) And &HFF, b As Integer = (officeRgb >> 16) And &HFF
            Return String.Format("{0:X2}{1:X2}{2:X2}", r, g, b)
        End Function

        Private Shared Function FromHex(ByVal hexValue As String) As Integer
            Dim v As Integer = Integer.Parse(hexValue, NumberStyles.HexNumber)
            Return ((v >> 16) And &HFF) Or (v And &HFF00) Or ((v And &HFF) << 16)
        End Function

        Private Shared Function TagsText(ByVal tags As Tags) As String
            Dim parts As New List(Of String)
            For i As Integer = 1 To tags.Count
                parts.Add(Uri.EscapeDataString(tags.Name(i)) & "=" & Uri.EscapeDataString(tags.Value(i)))
            Next
            Return String.Join("&", parts)
        End Function

        Private Shared Sub ReadTags(ByVal text As String, ByVal tags As Tags)
            If String.IsNullOrEmpty(text) Then Return
            For Each pair As String In text.Split("&"c)
                Dim i As Integer = pair.IndexOf("="c)
                If i > 0 Then tags.Add(Uri.UnescapeDataString(pair.Substring(0, i)), Uri.UnescapeDataString(pair.Substring(i + 1)))
            Next
        End Sub

        Private Shared Function ThemeXml(ByVal master As Master) As XElement
            Dim clr As New XElement(A + "clrScheme", New XAttribute("name", master.ThemeName))
            For i As Integer = 0 To 11
                clr.Add(New XElement(A + SchemeNames(i), New XElement(A + "srgbClr", New XAttribute("val", Hex(master.Theme.ThemeColorScheme.Colors(CType(i + 1, MsoThemeColorSchemeIndex)).RGB)))))
            Next
            Dim fonts As New XElement(A + "fontScheme", New XAttribute("name", master.ThemeName))
            For Each major As Boolean In {True, False}
                Dim set_ As ThemeFonts = If(major, master.Theme.ThemeFontScheme.MajorFont, master.Theme.ThemeFontScheme.MinorFont)
                fonts.Add(New XElement(A + If(major, "majorFont", "minorFont"),
                                       New XElement(A + "latin", New XAttribute("typeface", set_(MsoFontLanguageIndex.msoThemeLatin).Name)),
                                       New XElement(A + "ea", New XAttribute("typeface", set_(MsoFontLanguageIndex.msoThemeEastAsian).Name)),
                                       New XElement(A + "cs", New XAttribute("typeface", set_(MsoFontLanguageIndex.msoThemeComplexScript).Name))))
            Next
            Return New XElement(A + "theme", New XAttribute(XNamespace.Xmlns + "a", A.NamespaceName), New XAttribute("name", master.ThemeName),
                                New XElement(A + "themeElements", clr, fonts))
        End Function

        Private Shared Function ChartXml(ByVal chart As Chart) As XElement
            Dim axis = Function(name As String, type As Integer, deleted As Boolean)
                           Dim ax As Axis = chart.Axes(type)
                           Dim el As New XElement(C + name, New XElement(C + "delete", New XAttribute("val", If(deleted, "1", "0"))))
                           If ax.HasTitle Then el.Add(New XElement(C + "title", New XElement(C + "tx", New XElement(C + "rich", New XElement(A + "p", New XElement(A + "r", New XElement(A + "t", ax.AxisTitle.Text)))))))
                           el.Add(New XElement(C + "majorTickMark", New XAttribute("val", TickName(ax.MajorTickMark))))
                           Return el
                       End Function
            Dim chartEl As New XElement(C + "chart")
            If chart.HasTitle Then chartEl.Add(New XElement(C + "title", New XElement(C + "overlay", New XAttribute("val", "0"))))
            ' The plot is always written as a clustered column barChart whatever chart.ChartType
            ' holds, and the real type survives only in si:type. PowerPoint writes the plot
            ' element that matches the chart type, such as pieChart or lineChart.
            Dim plot As New XElement(C + "barChart", New XElement(C + "barDir", New XAttribute("val", "col")), New XElement(C + "grouping", New XAttribute("val", "clustered")))
            For i As Integer = 0 To chart.SeriesCount - 1
                ' Each series carries only idx and order, with no name, categories or values, and
                ' the chart title is written with no text. PowerPoint stores the series data and
                ' the title text in the chart part.
                plot.Add(New XElement(C + "ser", New XElement(C + "idx", New XAttribute("val", i)), New XElement(C + "order", New XAttribute("val", i))))
            Next
            chartEl.Add(New XElement(C + "plotArea", New XElement(C + "layout"), plot, axis("catAx", 1, False), axis("valAx", 2, False), axis("serAx", 3, True)))
            If chart.HasLegend Then chartEl.Add(New XElement(C + "legend", New XElement(C + "legendPos", New XAttribute("val", LegendName(chart.Legend.Position))), New XElement(C + "overlay", New XAttribute("val", If(chart.Legend.IncludeInLayout, "0", "1")))))
            Return New XElement(C + "chartSpace", New XAttribute(XNamespace.Xmlns + "c", C.NamespaceName), New XAttribute(XNamespace.Xmlns + "a", A.NamespaceName),
                                New XAttribute(Si + "type", chart.ChartType), New XAttribute(Si + "style", chart.ChartStyle), chartEl)
        End Function

        Private Shared Function TickName(ByVal v As Integer) As String
            Select Case v
                Case -4142 : Return "none"
                Case 2 : Return "in"
                Case 4 : Return "cross"
                Case Else : Return "out"
            End Select
        End Function

        Private Shared Function LegendName(ByVal v As Integer) As String
            Select Case v
                Case -4107 : Return "b"
                Case -4131 : Return "l"
                Case -4160 : Return "t"
                Case 2 : Return "tr"
                Case Else : Return "r"
            End Select
        End Function

        ''' <summary>The p:cSld of a slide, layout or master, with every shape; charts and SmartArt are handed to onPart.</summary>
        Private Shared Function SlideContent(ByVal host As SlideBase, ByVal rels As XElement, ByVal onPart As Action(Of String, Shape, String)) As XElement
            Dim tree As New XElement(P + "spTree", New XElement(P + "nvGrpSpPr"), New XElement(P + "grpSpPr"))
            For Each s As Shape In host.Shapes.List
                tree.Add(ShapeXml(s, onPart))
            Next
            Dim bg As New XElement(Si + "background", New XAttribute("follow", CInt(host.FollowMasterBackground)), FillXml(host.Background.Fill))
            Return New XElement(P + "cSld", New XAttribute("name", host.Name), New XAttribute(Si + "tags", TagsText(host.Tags)), bg, tree)
        End Function

        Private Shared Function FillXml(ByVal f As FillFormat) As XElement
            Return New XElement(Si + "fill", New XAttribute("visible", CInt(f.Visible)), New XAttribute("type", CInt(f.Type)), New XAttribute("rgb", f.ForeColor.RGB),
                                New XAttribute("back", f.BackColor.RGB), New XAttribute("texture", f.TextureName), New XAttribute("picture", f.PictureFile),
                                New XAttribute("gradient", CInt(f.PresetGradientType)), New XAttribute("transparency", f.Transparency.ToString(Inv)))
        End Function

        Private Shared Sub ReadFill(ByVal el As XElement, ByVal f As FillFormat)
            If el Is Nothing Then Return
            f.Type = CType(CInt(el.Attribute("type")?.Value), MsoFillType)
            f.ForeColor.RGB = CInt(el.Attribute("rgb")?.Value)
            f.BackColor.RGB = CInt(el.Attribute("back")?.Value)
            f.TextureName = el.Attribute("texture")?.Value
            f.PictureFile = el.Attribute("picture")?.Value
            f.PresetGradientType = CType(CInt(el.Attribute("gradient")?.Value), MsoPresetGradientType)
            f.Transparency = Single.Parse(el.Attribute("transparency")?.Value, Inv)
            f.Visible = CType(CInt(el.Attribute("visible")?.Value), MsoTriState)
        End Sub

        Private Shared Function ShapeXml(ByVal s As Shape, ByVal onPart As Action(Of String, Shape, String)) As XElement
            Dim nv As New XElement(P + "cNvPr", New XAttribute("id", s.Id), New XAttribute("name", s.Name))
            Dim nvPr As New XElement(P + "nvPr")
            ' The placeholder type is written as the integer value of PpPlaceholderType.
            ' PowerPoint writes the DrawingML tokens for it, such as "title" or "body".
            If s.TypeValue = MsoShapeType.msoPlaceholder Then nvPr.Add(New XElement(P + "ph", New XAttribute("type", CInt(s.PlaceholderKind))))
            Dim xfrm As New XElement(A + "xfrm", New XElement(A + "off", New XAttribute("x", ToEmu(s.Left)), New XAttribute("y", ToEmu(s.Top))),
                                     New XElement(A + "ext", New XAttribute("cx", ToEmu(s.Width)), New XAttribute("cy", ToEmu(s.Height))))
            If s.Rotation <> 0 Then xfrm.Add(New XAttribute("rot", CLng(s.Rotation * 60000)))
            ' prst is always "rect", and the shape's AutoShapeType is kept only in si:shape.
            ' PowerPoint writes the preset geometry that matches the shape.
            Dim spPr As New XElement(P + "spPr", xfrm, New XElement(A + "prstGeom", New XAttribute("prst", "rect"), New XAttribute(Si + "shape", CInt(s.AutoShapeTypeValue))))
            If s.Fill.Visible <> MsoTriState.msoFalse Then spPr.Add(New XElement(A + "solidFill", New XElement(A + "srgbClr", New XAttribute("val", Hex(s.Fill.ForeColor.RGB)))))
            If s.Line.Visible <> MsoTriState.msoFalse Then spPr.Add(New XElement(A + "ln", New XAttribute("w", ToEmu(s.Line.Weight)), New XElement(A + "solidFill", New XElement(A + "srgbClr", New XAttribute("val", Hex(s.Line.ForeColor.RGB))))))
            Dim el As XElement
            Dim relId As String = "rId" & s.Id
            Select Case s.TypeValue
                Case MsoShapeType.msoTable, MsoShapeType.msoChart, MsoShapeType.msoSmartArt
                    Dim data As New XElement(A + "graphicData")
                    If s.TableValue IsNot Nothing Then
                        data.Add(TableXml(s.TableValue))
                    ElseIf s.ChartValue IsNot Nothing AndAlso onPart IsNot Nothing Then
                        data.Add(New XElement(C + "chart", New XAttribute(XNamespace.Xmlns + "c", C.NamespaceName), New XAttribute(R + "id", relId)))
                        onPart("chart", s, relId)
                    ElseIf s.SmartArtValue IsNot Nothing AndAlso onPart IsNot Nothing Then
                        ' The SmartArt frame's dgm:relIds carries only r:lo. ReadShape rebuilds
                        ' the data, colors and quick-style relationship IDs from the stem of r:lo.
                        ' PowerPoint writes r:dm, r:lo, r:qs and r:cs. Also, the layout, colors
                        ' and style parts written for a diagram hold only a uniqueId and one
                        ' category, not the full definitions PowerPoint stores in them.
                        data.Add(New XElement(Dgm + "relIds", New XAttribute(XNamespace.Xmlns + "dgm", Dgm.NamespaceName), New XAttribute(R + "lo", relId & "layout")))
                        onPart("diagram", s, relId)
                    End If
                    el = New XElement(P + "graphicFrame", New XElement(P + "nvGraphicFramePr", nv, nvPr), xfrm, New XElement(A + "graphic", data))
                Case MsoShapeType.msoGroup
                    el = New XElement(P + "grpSp", New XElement(P + "nvGrpSpPr", nv, nvPr), New XElement(P + "grpSpPr", xfrm))
                    For Each g As Shape In s.Group
                        el.Add(ShapeXml(g, onPart))
                    Next
                Case MsoShapeType.msoPicture, MsoShapeType.msoLinkedPicture
                    ' A picture is recorded by its source path in si:file, with no a:blip inside
                    ' blipFill. PowerPoint embeds the image as a media part and references it from
                    ' blipFill.
                    el = New XElement(P + "pic", New XElement(P + "nvPicPr", nv, nvPr), New XElement(P + "blipFill", New XAttribute(Si + "file", s.SourceFile)), spPr)
                Case Else
                    el = New XElement(P + "sp", New XElement(P + "nvSpPr", nv, nvPr), spPr)
            End Select
            el.Add(New XAttribute(Si + "type", CInt(s.TypeValue)), New XAttribute(Si + "tags", TagsText(s.Tags)), New XAttribute(Si + "frame", s.HasFrame),
                   New XAttribute(Si + "file", s.SourceFile), New XAttribute(Si + "media", CInt(s.MediaTypeValue)), New XAttribute(Si + "visible", CInt(s.Visible)))
            If s.Fill.Visible <> MsoTriState.msoFalse OrElse s.Fill.Type <> MsoFillType.msoFillSolid Then el.Add(FillXml(s.Fill))
            If s.HasFrame Then el.Add(TextXml(s.Store, P + "txBody"))
            Return el
        End Function

        Private Shared Function TableXml(ByVal t As Table) As XElement
            Dim grid As New XElement(A + "tblGrid")
            For Each w As Single In t.Widths
                grid.Add(New XElement(A + "gridCol", New XAttribute("w", ToEmu(w))))
            Next
            Dim tbl As New XElement(A + "tbl", New XElement(A + "tblPr", New XAttribute("firstRow", If(t.FirstRow, "1", "0")), New XAttribute("bandRow", If(t.HorizBanding, "1", "0")),
                                                         New XElement(A + "tableStyleId", t.Style.Id)), grid)
            For Each row As List(Of Cell) In t.CellStore
                ' Every table row is written with the same height: 37 points × 12700 = 469900 EMU,
                ' whatever the table holds. PowerPoint writes each row's own height.
                Dim tr As New XElement(A + "tr", New XAttribute("h", ToEmu(37)))
                For Each c As Cell In row
                    Dim tcPr As New XElement(A + "tcPr")
                    If c.Cell_Shape IsNot Nothing Then
                        Dim t3 As ThreeDFormat = c.Cell_Shape.ThreeD
                        If t3.Visible <> MsoTriState.msoFalse Then
                            tcPr.Add(New XElement(A + "cell3D", New XAttribute("prstMaterial", MaterialName(t3.PresetMaterial)), New XElement(A + "bevel", New XAttribute("prst", BevelName(t3.BevelTopType)))))
                        End If
                        If c.Cell_Shape.Fill.Visible <> MsoTriState.msoFalse Then tcPr.Add(New XElement(A + "solidFill", New XElement(A + "srgbClr", New XAttribute("val", Hex(c.Cell_Shape.Fill.ForeColor.RGB)))))
                    End If
                    tr.Add(New XElement(A + "tc", TextXml(c.Store, A + "txBody"), tcPr))
                Next
                tbl.Add(tr)
            Next
            Return tbl
        End Function

        ' Names of ThreeDFormat's PresetMaterial and BevelTopType values in the file.
        Private Shared ReadOnly Materials As String() = {"", "matte", "warmMatte", "plastic", "metal", "dkEdge", "softEdge", "flat", "legacyWireframe", "powder", "translucentPowder", "clear", "softmetal"}
        Private Shared ReadOnly Bevels As String() = {"", "none", "relaxedInset", "circle", "slope", "cross", "angle", "softRound", "convex", "coolSlant", "divot", "riblet", "hardEdge", "artDeco"}

        Private Shared Function MaterialName(ByVal v As Integer) As String
            Return If(v > 0 AndAlso v < Materials.Length, Materials(v), "plastic")
        End Function

        Private Shared Function BevelName(ByVal v As Integer) As String
            Return If(v > 0 AndAlso v < Bevels.Length, Bevels(v), "circle")
        End Function

        Private Shared Function TextXml(ByVal store As TextStore, ByVal name As XName) As XElement
            Dim body As New XElement(name, New XElement(A + "bodyPr"), New XElement(A + "lstStyle"))
            Dim spans As List(Of Integer()) = store.ParagraphSpans()
            For pi As Integer = 0 To spans.Count - 1
                Dim pd As ParaData = store.Paras(Math.Min(pi, store.Paras.Count - 1))
                Dim pPr As New XElement(A + "pPr", New XAttribute("lvl", pd.IndentLevel - 1))
                Dim dp As New ParaData
                If pd.Alignment <> dp.Alignment Then pPr.Add(New XAttribute("algn", CInt(pd.Alignment)))
                If pd.LeftIndent <> 0 Then pPr.Add(New XAttribute("marL", ToEmu(pd.LeftIndent)))
                If pd.FirstLineIndent <> 0 Then pPr.Add(New XAttribute("indent", ToEmu(pd.FirstLineIndent)))
                If pd.BulletType <> dp.BulletType OrElse pd.BulletVisible OrElse pd.BulletCharacter <> dp.BulletCharacter OrElse pd.BulletStyle <> dp.BulletStyle OrElse pd.BulletFontName <> dp.BulletFontName Then
                    pPr.Add(New XAttribute(Si + "bullet", CInt(pd.BulletType) & ";" & pd.BulletVisible & ";" & pd.BulletCharacter & ";" & pd.BulletStyle & ";" & pd.BulletFontName))
                End If
                If pd.SpaceBefore <> 0 OrElse pd.SpaceAfter <> 0 OrElse pd.SpaceWithin <> 1 Then
                    pPr.Add(New XAttribute(Si + "spacing", pd.SpaceBefore.ToString(Inv) & ";" & pd.SpaceAfter.ToString(Inv) & ";" & pd.SpaceWithin.ToString(Inv)))
                End If
                If pd.Tabs.Count > 0 Then pPr.Add(New XAttribute(Si + "tabs", String.Join(";", pd.Tabs.Select(Function(t) t.ToString(Inv)))))
                Dim para As New XElement(A + "p", pPr)
                Dim start As Integer = spans(pi)(0)
                Dim [end] As Integer = spans(pi)(0) + spans(pi)(1)
                If [end] > start AndAlso store.Chars([end] - 1) = ChrW(13) Then [end] -= 1
                Dim i As Integer = start
                While i < [end]
                    Dim f As FontData = store.Fonts(i)
                    Dim j As Integer = i + 1
                    While j < [end] AndAlso SameFont(store.Fonts(j), f)
                        j += 1
                    End While
                    ' Every run is tagged lang="fr-FR" whatever language its text is in.
                    ' PowerPoint writes each run's own language.
                    Dim rPr As New XElement(A + "rPr", New XAttribute("lang", "fr-FR"), New XAttribute("sz", CInt(f.Size * 100)), New XAttribute("dirty", "0"))
                    If f.Bold Then rPr.Add(New XAttribute("b", "1"))
                    If f.Italic Then rPr.Add(New XAttribute("i", "1"))
                    If f.Underline Then rPr.Add(New XAttribute("u", "sng"))
                    If Not SameFont(f, New FontData With {.Size = f.Size, .Bold = f.Bold, .Italic = f.Italic, .Underline = f.Underline}) Then
                        rPr.Add(New XAttribute(Si + "font", f.Name & ";" & f.Color & ";" & f.Shadow & ";" & f.Kerning.ToString(Inv) & ";" & f.Emboss & ";" & CInt(f.ShadowStyle) & ";" & f.ShadowOffsetX.ToString(Inv) & ";" & f.ShadowOffsetY.ToString(Inv)),
                                New XElement(A + "solidFill", New XElement(A + "srgbClr", New XAttribute("val", Hex(f.Color)))),
                                New XElement(A + "latin", New XAttribute("typeface", f.Name)))
                    End If
                    para.Add(New XElement(A + "r", rPr, New XElement(A + "t", New String(store.Chars.GetRange(i, j - i).ToArray()))))
                    i = j
                End While
                body.Add(para)
            Next
            Return body
        End Function

        Private Shared Function SameFont(ByVal x As FontData, ByVal y As FontData) As Boolean
            Return x.Name = y.Name AndAlso x.Size = y.Size AndAlso x.Bold = y.Bold AndAlso x.Italic = y.Italic AndAlso x.Underline = y.Underline AndAlso
                   x.Color = y.Color AndAlso x.Shadow = y.Shadow AndAlso x.Kerning = y.Kerning AndAlso x.Emboss = y.Emboss AndAlso x.ShadowStyle = y.ShadowStyle AndAlso
                   x.ShadowOffsetX = y.ShadowOffsetX AndAlso x.ShadowOffsetY = y.ShadowOffsetY
        End Function

#End Region

#Region "Read"

        ''' <summary>Fills a new presentation from a file written as above; any other file gives an empty presentation.</summary>
        Public Shared Sub Read(ByVal pres As _Presentation, ByVal fileName As String)
            Dim doc As XDocument
            Try
                doc = XDocument.Load(fileName)
            Catch ex As Xml.XmlException
                ' Text that is not well-formed XML leaves the presentation as it was created, with
                ' no error. A well-formed file whose root is not pkg:package does the same.
                ' PowerPoint's Presentations.Open raises an error on a file it cannot read.
                Return
            End Try
            If doc.Root Is Nothing OrElse doc.Root.Name <> Pkg + "package" Then Return
            Dim parts As New Dictionary(Of String, XElement)
            For Each pe As XElement In doc.Root.Elements(Pkg + "part")
                Dim data As XElement = pe.Element(Pkg + "xmlData")
                If data IsNot Nothing AndAlso data.Elements().Any() Then parts(pe.Attribute(Pkg + "name").Value) = data.Elements().First()
            Next

            Dim presEl As XElement = Nothing
            If parts.TryGetValue("/ppt/presentation.xml", presEl) Then
                Dim sz As XElement = presEl.Element(P + "sldSz")
                If sz IsNot Nothing Then
                    If sz.Attribute(Si + "size") IsNot Nothing Then pres.PageSetup.SlideSize = CType(CInt(sz.Attribute(Si + "size").Value), PpSlideSizeType)
                    pres.PageSetup.SlideWidth = CSng(CLng(sz.Attribute("cx")?.Value) / Emu)
                    pres.PageSetup.SlideHeight = CSng(CLng(sz.Attribute("cy")?.Value) / Emu)
                    If sz.Attribute(Si + "orientation") IsNot Nothing Then pres.PageSetup.SlideOrientation = CType(CInt(sz.Attribute(Si + "orientation").Value), MsoOrientation)
                End If
                If presEl.Attribute(Si + "firstSlideNumber") IsNot Nothing Then pres.PageSetup.FirstSlideNumber = CInt(presEl.Attribute(Si + "firstSlideNumber").Value)
                If presEl.Attribute(Si + "final") IsNot Nothing Then pres.Final = CBool(presEl.Attribute(Si + "final").Value)
                ReadTags(CStr(presEl.Attribute(Si + "tags")), pres.Tags)
            End If

            ' designs: one per slide master part, each with its theme and its layouts
            Dim d As Integer = 1
            While parts.ContainsKey("/ppt/slideMasters/slideMaster" & d & ".xml")
                Dim masterEl As XElement = parts("/ppt/slideMasters/slideMaster" & d & ".xml")
                Dim design As Design
                If d = 1 Then
                    design = pres.Designs(1)
                    design.Name = CStr(masterEl.Attribute(Si + "design"))
                Else
                    design = pres.Designs.Add(CStr(masterEl.Attribute(Si + "design")))
                End If
                If masterEl.Attribute(Si + "preserved") IsNot Nothing Then design.Preserved = CType(CInt(masterEl.Attribute(Si + "preserved").Value), MsoTriState)
                Dim master As Master = design.SlideMaster
                master.Shapes.List.Clear()
                ReadContent(masterEl.Element(P + "cSld"), master)
                Dim themeEl As XElement = Nothing
                If parts.TryGetValue("/ppt/theme/theme" & d & ".xml", themeEl) Then ReadTheme(themeEl, master)
                master.CustomLayouts.List.Clear()
                d += 1
            End While
            Dim l As Integer = 1
            While parts.ContainsKey("/ppt/slideLayouts/slideLayout" & l & ".xml")
                Dim layoutEl As XElement = parts("/ppt/slideLayouts/slideLayout" & l & ".xml")
                Dim m As Integer = Math.Max(1, Math.Min(CInt(layoutEl.Attribute(Si + "master").Value), pres.Designs.Count))
                Dim master As Master = pres.Designs(m).SlideMaster
                Dim layout As New CustomLayout(master, "")
                ReadContent(layoutEl.Element(P + "cSld"), layout)
                master.CustomLayouts.List.Add(layout)
                l += 1
            End While
            For Each design As Design In pres.Designs
                If design.SlideMaster.CustomLayouts.Count = 0 Then design.SlideMaster.CustomLayouts.AddDefaults()
            Next

            Dim i As Integer = 1
            While parts.ContainsKey("/ppt/slides/slide" & i & ".xml")
                Dim sld As XElement = parts("/ppt/slides/slide" & i & ".xml")
                Dim m As Integer = Math.Max(1, Math.Min(CInt(If(sld.Attribute(Si + "master")?.Value, "1")), pres.Designs.Count))
                Dim layouts As CustomLayouts = pres.Designs(m).SlideMaster.CustomLayouts
                Dim li As Integer = CInt(If(sld.Attribute(Si + "layout")?.Value, "0"))
                Dim layout As CustomLayout = If(li >= 1 AndAlso li <= layouts.Count, layouts(li), Nothing)
                Dim s As Slide = pres.Slides.AddSlide(i, layout)
                s.Shapes.List.Clear()
                If sld.Attribute(Si + "layoutType") IsNot Nothing Then s.LayoutValue = CType(CInt(sld.Attribute(Si + "layoutType").Value), PpSlideLayout)
                If sld.Attribute(Si + "transition") IsNot Nothing Then
                    s.SlideShowTransition.EntryEffect = CType(CInt(sld.Attribute(Si + "transition").Value), PpEntryEffect)
                    s.SlideShowTransition.AdvanceOnTime = CType(CInt(sld.Attribute(Si + "advanceOnTime").Value), MsoTriState)
                    s.SlideShowTransition.AdvanceTime = Single.Parse(sld.Attribute(Si + "advanceTime").Value, Inv)
                    s.SlideShowTransition.Hidden = CType(CInt(sld.Attribute(Si + "hidden").Value), MsoTriState)
                End If
                If sld.Attribute(Si + "notes") IsNot Nothing Then s.NotesPage(1).Shapes(2).TextFrame.TextRange.Text = sld.Attribute(Si + "notes").Value
                Dim relsEl As XElement = Nothing
                parts.TryGetValue("/ppt/slides/_rels/slide" & i & ".xml.rels", relsEl)
                ReadContent(sld.Element(P + "cSld"), s, Function(relId As String) As XElement
                                                            If relsEl Is Nothing Then Return Nothing
                                                            Dim r As XElement = relsEl.Elements(Rel + "Relationship").FirstOrDefault(Function(x) x.Attribute("Id")?.Value = relId)
                                                            If r Is Nothing Then Return Nothing
                                                            Dim target As String = r.Attribute("Target")?.Value.Replace("../", "/ppt/")
                                                            Dim found As XElement = Nothing
                                                            parts.TryGetValue(target, found)
                                                            Return found
                                                        End Function)
                i += 1
            End While

            If presEl IsNot Nothing AndAlso presEl.Element(Si + "sections") IsNot Nothing Then
                For Each sec As XElement In presEl.Element(Si + "sections").Elements(Si + "section")
                    pres.SectionProperties.Names.Add(sec.Attribute("name")?.Value)
                    pres.SectionProperties.Firsts.Add(CInt(sec.Attribute("first")?.Value))
                Next
            End If
        End Sub

        Private Shared Sub ReadTheme(ByVal themeEl As XElement, ByVal master As Master)
            master.ThemeName = If(themeEl.Attribute("name")?.Value, "Office")
            Dim clr As XElement = themeEl.Descendants(A + "clrScheme").FirstOrDefault()
            If clr IsNot Nothing Then
                For k As Integer = 0 To 11
                    Dim c As XElement = clr.Element(A + SchemeNames(k))
                    If c IsNot Nothing AndAlso c.Element(A + "srgbClr") IsNot Nothing Then
                        master.Theme.ThemeColorScheme.Colors(CType(k + 1, MsoThemeColorSchemeIndex)).RGB = FromHex(c.Element(A + "srgbClr").Attribute("val")?.Value)
                    End If
                Next
            End If
            For Each major As Boolean In {True, False}
                Dim f As XElement = themeEl.Descendants(A + If(major, "majorFont", "minorFont")).FirstOrDefault()
                If f Is Nothing Then Continue For
                Dim set_ As ThemeFonts = If(major, master.Theme.ThemeFontScheme.MajorFont, master.Theme.ThemeFontScheme.MinorFont)
                Dim names() As String = {"latin", "ea", "cs"}
                For k As Integer = 0 To 2
                    If f.Element(A + names(k)) IsNot Nothing Then set_(CType(k + 1, MsoFontLanguageIndex)).Name = f.Element(A + names(k)).Attribute("typeface")?.Value
                Next
            Next
        End Sub

        Private Shared Sub ReadContent(ByVal cSld As XElement, ByVal host As SlideBase, Optional ByVal part As Func(Of String, XElement) = Nothing)
            If cSld Is Nothing Then Return
            host.Name = If(cSld.Attribute("name")?.Value, "")
            ReadTags(CStr(cSld.Attribute(Si + "tags")), host.Tags)
            Dim bg As XElement = cSld.Element(Si + "background")
            If bg IsNot Nothing Then
                host.FollowMasterBackground = CType(CInt(bg.Attribute("follow")?.Value), MsoTriState)
                ReadFill(bg.Element(Si + "fill"), host.Background.Fill)
            End If
            Dim tree As XElement = cSld.Element(P + "spTree")
            If tree Is Nothing Then Return
            For Each el As XElement In tree.Elements()
                Dim s As Shape = ReadShape(el, host.Shapes, part)
                If s IsNot Nothing Then host.Shapes.List.Add(s)
            Next
        End Sub

        Private Shared Function ReadShape(ByVal el As XElement, ByVal owner As Shapes, ByVal part As Func(Of String, XElement)) As Shape
            If el.Attribute(Si + "type") Is Nothing AndAlso el.Name <> P + "sp" Then Return Nothing
            Dim nv As XElement = el.Descendants(P + "cNvPr").FirstOrDefault()
            Dim type As MsoShapeType = If(el.Attribute(Si + "type") IsNot Nothing, CType(CInt(el.Attribute(Si + "type").Value), MsoShapeType), MsoShapeType.msoAutoShape)
            Dim ph As XElement = el.Descendants(P + "ph").FirstOrDefault()
            If el.Attribute(Si + "type") Is Nothing AndAlso ph IsNot Nothing Then type = MsoShapeType.msoPlaceholder
            Dim s As New Shape(owner, type)
            s.Name = If(nv?.Attribute("name")?.Value, "Forme")
            s.Id = CInt(If(nv?.Attribute("id")?.Value, "1"))
            If ph IsNot Nothing Then s.PlaceholderKind = CType(CInt(If(ph.Attribute("type")?.Value, "2")), PpPlaceholderType)
            Dim xfrm As XElement = el.Elements().Descendants(A + "xfrm").FirstOrDefault()
            If xfrm Is Nothing Then xfrm = el.Element(P + "xfrm")
            If xfrm IsNot Nothing Then
                Dim off As XElement = xfrm.Element(A + "off"), ext As XElement = xfrm.Element(A + "ext")
                If off IsNot Nothing Then s.Left = CSng(CLng(off.Attribute("x")?.Value) / Emu) : s.Top = CSng(CLng(off.Attribute("y")?.Value) / Emu)
                If ext IsNot Nothing Then s.Width = CSng(CLng(ext.Attribute("cx")?.Value) / Emu) : s.Height = CSng(CLng(ext.Attribute("cy")?.Value) / Emu)
                If xfrm.Attribute("rot")?.Value IsNot Nothing Then s.Rotation = CSng(CLng(xfrm.Attribute("rot")?.Value) / 60000)
            End If
            Dim geom As XElement = el.Descendants(A + "prstGeom").FirstOrDefault()
            If geom IsNot Nothing AndAlso geom.Attribute(Si + "shape") IsNot Nothing Then s.AutoShapeTypeValue = CType(CInt(geom.Attribute(Si + "shape").Value), MsoAutoShapeType)
            ReadTags(CStr(el.Attribute(Si + "tags")), s.Tags)
            s.SourceFile = If(CStr(el.Attribute(Si + "file")), "")
            If el.Attribute(Si + "media") IsNot Nothing Then s.MediaTypeValue = CType(CInt(el.Attribute(Si + "media").Value), PpMediaType)
            If el.Attribute(Si + "visible") IsNot Nothing Then s.Visible = CType(CInt(el.Attribute(Si + "visible").Value), MsoTriState)
            ReadFill(el.Element(Si + "fill"), s.Fill)
            Dim line As XElement = el.Element(P + "spPr")?.Element(A + "ln")
            If line IsNot Nothing Then
                s.Line.Weight = CSng(CLng(line.Attribute("w")?.Value) / Emu)
                Dim lc As XElement = line.Descendants(A + "srgbClr").FirstOrDefault()
                If lc IsNot Nothing Then s.Line.ForeColor.RGB = FromHex(lc.Attribute("val")?.Value)
                s.Line.Visible = MsoTriState.msoTrue
            End If
            s.HasFrame = If(el.Attribute(Si + "frame") IsNot Nothing, CBool(el.Attribute(Si + "frame").Value), el.Element(P + "txBody") IsNot Nothing)
            If el.Element(P + "txBody") IsNot Nothing Then ReadText(el.Element(P + "txBody"), s.Store)
            Dim tbl As XElement = el.Descendants(A + "tbl").FirstOrDefault()
            If tbl IsNot Nothing Then
                Dim t As New Table(0, 0, 0)
                For Each g As XElement In tbl.Element(A + "tblGrid").Elements(A + "gridCol")
                    t.Widths.Add(CSng(CLng(g.Attribute("w")?.Value) / Emu))
                Next
                For Each tr As XElement In tbl.Elements(A + "tr")
                    Dim row As New List(Of Cell)
                    For Each tc As XElement In tr.Elements(A + "tc")
                        Dim c As New Cell
                        If tc.Element(A + "txBody") IsNot Nothing Then ReadText(tc.Element(A + "txBody"), c.Store)
                        row.Add(c)
                    Next
                    t.CellStore.Add(row)
                Next
                s.TableValue = t
                s.TypeValue = MsoShapeType.msoTable
            End If
            Dim chartRef As XElement = el.Descendants(C + "chart").FirstOrDefault()
            If chartRef IsNot Nothing Then
                Dim ch As New Chart
                Dim space As XElement = If(part Is Nothing, Nothing, part(chartRef.Attribute(R + "id").Value))
                If space IsNot Nothing Then
                    If space.Attribute(Si + "type") IsNot Nothing Then ch.ChartType = CInt(space.Attribute(Si + "type").Value)
                    Dim chartEl As XElement = space.Element(C + "chart")
                    ch.HasTitle = chartEl?.Element(C + "title") IsNot Nothing
                    ch.HasLegend = chartEl?.Element(C + "legend") IsNot Nothing
                    If chartEl?.Element(C + "plotArea") IsNot Nothing Then ch.SeriesCount = chartEl.Element(C + "plotArea").Descendants(C + "ser").Count()
                End If
                s.ChartValue = ch
            End If
            Dim dgmRef As XElement = el.Descendants(Dgm + "relIds").FirstOrDefault()
            If dgmRef IsNot Nothing Then
                Dim sa As New SmartArt
                Dim relId As String = dgmRef.Attribute(R + "lo").Value
                Dim stem As String = relId.Substring(0, relId.Length - "layout".Length)
                If part IsNot Nothing Then
                    sa.LayoutId = If(part(stem & "layout")?.Attribute("uniqueId")?.Value, sa.LayoutId)
                    sa.ColorId = If(part(stem & "colors")?.Attribute("uniqueId")?.Value, sa.ColorId)
                    sa.QuickStyleId = If(part(stem & "quickStyle")?.Attribute("uniqueId")?.Value, sa.QuickStyleId)
                    Dim data As XElement = part(stem & "data")
                    If data IsNot Nothing Then
                        For Each pt As XElement In data.Descendants(Dgm + "pt")
                            Dim node As SmartArtNode = sa.AllNodes.Add()
                            node.Level = CInt(If(pt.Attribute(Si + "level")?.Value, "1"))
                            node.Store.SetText(CStr(pt.Element(Dgm + "t")))
                        Next
                    End If
                End If
                s.SmartArtValue = sa
            End If
            If el.Name = P + "grpSp" Then
                s.Group = New List(Of Shape)
                For Each child As XElement In el.Elements()
                    Dim g As Shape = ReadShape(child, owner, part)
                    If g IsNot Nothing Then
                        s.Group.Add(g)
                    End If
                Next
            End If
            Return s
        End Function

        Private Shared Sub ReadText(ByVal body As XElement, ByVal store As TextStore)
            store.Chars.Clear()
            store.Fonts.Clear()
            store.Paras.Clear()
            Dim first As Boolean = True
            For Each para As XElement In body.Elements(A + "p")
                If Not first Then
                    store.Chars.Add(ChrW(13))
                    store.Fonts.Add(If(store.Fonts.Count > 0, store.Fonts(store.Fonts.Count - 1).Clone(), New FontData))
                End If
                first = False
                Dim pd As New ParaData
                Dim pPr As XElement = para.Element(A + "pPr")
                If pPr IsNot Nothing Then
                    pd.IndentLevel = CInt(If(pPr.Attribute("lvl")?.Value, "0")) + 1
                    If pPr.Attribute("algn")?.Value IsNot Nothing AndAlso IsNumeric(pPr.Attribute("algn")?.Value) Then pd.Alignment = CType(CInt(pPr.Attribute("algn")?.Value), PpParagraphAlignment)
                    If pPr.Attribute("marL")?.Value IsNot Nothing Then pd.LeftIndent = CSng(CLng(pPr.Attribute("marL")?.Value) / Emu)
                    If pPr.Attribute("indent")?.Value IsNot Nothing Then pd.FirstLineIndent = CSng(CLng(pPr.Attribute("indent")?.Value) / Emu)
                    Dim b As String = CStr(pPr.Attribute(Si + "bullet"))
                    If b IsNot Nothing Then
                        Dim v() As String = b.Split(";"c)
                        pd.BulletType = CType(CInt(v(0)), PpBulletType) : pd.BulletVisible = CBool(v(1)) : pd.BulletCharacter = CInt(v(2)) : pd.BulletStyle = CInt(v(3)) : pd.BulletFontName = v(4)
                    End If
                    Dim sp As String = CStr(pPr.Attribute(Si + "spacing"))
                    If sp IsNot Nothing Then
                        Dim v() As String = sp.Split(";"c)
                        pd.SpaceBefore = Single.Parse(v(0), Inv) : pd.SpaceAfter = Single.Parse(v(1), Inv) : pd.SpaceWithin = Single.Parse(v(2), Inv)
                    End If
                    Dim tabs As String = CStr(pPr.Attribute(Si + "tabs"))
                    If Not String.IsNullOrEmpty(tabs) Then
                        For Each t As String In tabs.Split(";"c)
                            pd.Tabs.Add(Single.Parse(t, Inv))
                        Next
                    End If
                End If
                store.Paras.Add(pd)
                For Each run As XElement In para.Elements(A + "r")
                    Dim f As New FontData
                    Dim rPr As XElement = run.Element(A + "rPr")
                    If rPr IsNot Nothing Then
                        If rPr.Attribute("sz")?.Value IsNot Nothing Then f.Size = CSng(CInt(rPr.Attribute("sz")?.Value) / 100)
                        f.Bold = rPr.Attribute("b")?.Value = "1"
                        f.Italic = rPr.Attribute("i")?.Value = "1"
                        f.Underline = rPr.Attribute("u")?.Value IsNot Nothing AndAlso rPr.Attribute("u")?.Value <> "none"
                        If rPr.Element(A + "latin") IsNot Nothing Then f.Name = rPr.Element(A + "latin").Attribute("typeface")?.Value
                        Dim fx As String = CStr(rPr.Attribute(Si + "font"))
                        If fx IsNot Nothing Then
                            Dim v() As String = fx.Split(";"c)
                            f.Name = v(0) : f.Color = CInt(v(1)) : f.Shadow = CBool(v(2)) : f.Kerning = Single.Parse(v(3), Inv) : f.Emboss = CBool(v(4))
                            f.ShadowStyle = CType(CInt(v(5)), MsoShadowStyle) : f.ShadowOffsetX = Single.Parse(v(6), Inv) : f.ShadowOffsetY = Single.Parse(v(7), Inv)
                        ElseIf rPr.Descendants(A + "srgbClr").Any() Then
                            f.Color = FromHex(rPr.Descendants(A + "srgbClr").First().Attribute("val")?.Value)
                        End If
                    End If
                    If f.Underline Then f.UnderlineStyle = CType(1, MsoTextUnderlineType)
                    For Each ch As Char In CStr(run.Element(A + "t"))
                        store.Chars.Add(ch)
                        store.Fonts.Add(f.Clone())
                    Next
                Next
            Next
            If store.Paras.Count = 0 Then store.Paras.Add(New ParaData)
        End Sub

#End Region

    End Class

End Namespace
