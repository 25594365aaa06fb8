' Stand-in for Microsoft Office (Word object model): not the real product; only the members this project calls.
' Reads what the stand-in keeps of a document from a .docx file (WordprocessingML in a zip package):
' sections and their headers/footers, paragraphs (text, alignment, simple and complex fields, content
' controls, bookmarks), tables (cell borders and shading), floating shapes (pictures and text boxes
' with their place and size), the odd/even and first-page header settings, the mail-merge main
' document type, the theme colours and fonts, the title. A file that is not a .docx is read as text.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    Friend NotInheritable Class DocxReader

        Private Shared ReadOnly W As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
        Private Shared ReadOnly R As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Private Shared ReadOnly WP As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"
        Private Shared ReadOnly A As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
        Private Shared ReadOnly PKG As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
        Private Shared ReadOnly DC As XNamespace = "http://purl.org/dc/elements/1.1/"
        Private Const EmuPerPoint As Single = 12700

        Private ReadOnly _doc As Document
        Private ReadOnly _zip As ZipArchive
        Private ReadOnly _rels As New Dictionary(Of String, String)

        Private Sub New(ByVal doc As Document, ByVal zip As ZipArchive)
            _doc = doc
            _zip = zip
        End Sub

        Friend Shared Sub Load(ByVal doc As Document, ByVal path As String)
            Dim bytes As Byte() = File.ReadAllBytes(path)
            Dim zip As ZipArchive = Nothing
            Try
                zip = New ZipArchive(New MemoryStream(bytes), ZipArchiveMode.Read)
            Catch ex As InvalidDataException
                ' Any file that is not a zip package becomes plain paragraphs of its bytes read as
                ' UTF-8 here, a binary .doc or an .rtf file included, whereas Word converts such
                ' formats and detects the encoding of a text file.
                LoadText(doc, Text.Encoding.UTF8.GetString(bytes))
                Return
            End Try
            Using zip
                Dim reader As New DocxReader(doc, zip)
                If zip.GetEntry("word/document.xml") Is Nothing Then
                    ' A zip package without a main document part opens here as an empty
                    ' one-paragraph document, where Word refuses the file as unreadable.
                    LoadText(doc, "")
                Else
                    reader.Read()
                End If
            End Using
        End Sub

        Private Shared Sub LoadText(ByVal doc As Document, ByVal text As String)
            Dim body As List(Of Object) = doc.SectionList(0).Body
            body.Clear()
            For Each line As String In text.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr).TrimEnd(ChrW(13)).Split(ChrW(13))
                Dim p As New Paragraph(doc)
                If line.Length > 0 Then p.Runs.Add(line)
                body.Add(p)
            Next
        End Sub

        Private Function Part(ByVal name As String) As XDocument
            Dim entry As ZipArchiveEntry = _zip.GetEntry(name)
            If entry Is Nothing Then Return Nothing
            Using s As Stream = entry.Open()
                Return XDocument.Load(s)
            End Using
        End Function

        Private Sub Read()
            Dim rels As XDocument = Part("word/_rels/document.xml.rels")
            If rels IsNot Nothing Then
                For Each rel As XElement In rels.Root.Elements(PKG + "Relationship")
                    _rels(CStr(rel.Attribute("Id"))) = CStr(rel.Attribute("Target"))
                Next
            End If

            Dim body As XElement = Part("word/document.xml").Root.Element(W + "body")
            _doc.SectionList.Clear()
            Dim section As New Section(_doc, Nothing)
            _doc.SectionList.Add(section)
            For Each el As XElement In body.Elements()
                If el.Name = W + "sectPr" Then
                    ApplySection(section, el)
                Else
                    ReadBlock(el, section.Body, _doc.ShapeList)
                    Dim sectPr As XElement = If(el.Name = W + "p", el.Element(W + "pPr")?.Element(W + "sectPr"), Nothing)
                    If sectPr IsNot Nothing Then
                        ApplySection(section, sectPr)
                        section = New Section(_doc, section)
                        _doc.SectionList.Add(section)
                    End If
                End If
            Next
            For Each s As Section In _doc.SectionList
                If s.Body.Count = 0 Then s.Body.Add(New Paragraph(_doc))
            Next

            Dim settings As XDocument = Part("word/settings.xml")
            If settings IsNot Nothing Then
                If settings.Root.Element(W + "evenAndOddHeaders") IsNot Nothing AndAlso IsOn(settings.Root.Element(W + "evenAndOddHeaders")) Then _doc.PageSetup.OddAndEvenPagesHeaderFooter = -1
                Dim mainType As XElement = settings.Root.Element(W + "mailMerge")?.Element(W + "mainDocumentType")
                If mainType IsNot Nothing Then _doc.MailMerge.MainDocumentType = MergeType(Value(mainType))
            End If

            ReadTheme(Part("word/theme/theme1.xml"))

            Dim core As XDocument = Part("docProps/core.xml")
            If core IsNot Nothing AndAlso core.Root.Element(DC + "title") IsNot Nothing Then _doc.Title = core.Root.Element(DC + "title").Value
        End Sub

        Private Shared Function Value(ByVal el As XElement) As String
            Return If(CStr(el.Attribute(W + "val")), "")
        End Function

        Private Shared Function IsOn(ByVal el As XElement) As Boolean
            Dim v As String = Value(el).ToLowerInvariant()
            Return Not (v = "0" OrElse v = "false" OrElse v = "off")
        End Function

        Private Shared Function MergeType(ByVal value As String) As WdMailMergeMainDocType
            Select Case value
                Case "formLetters" : Return WdMailMergeMainDocType.wdFormLetters
                Case "mailingLabels" : Return WdMailMergeMainDocType.wdMailingLabels
                Case "envelopes" : Return WdMailMergeMainDocType.wdEnvelopes
                Case "catalog" : Return WdMailMergeMainDocType.wdCatalog
                Case "email" : Return WdMailMergeMainDocType.wdEMail
                Case "fax" : Return WdMailMergeMainDocType.wdFax
                Case Else : Return WdMailMergeMainDocType.wdNotAMergeDocument
            End Select
        End Function

        ''' <summary>Headers and footers a section defines (the others stay linked to the previous section), and its first-page setting.</summary>
        Private Sub ApplySection(ByVal section As Section, ByVal sectPr As XElement)
            For Each reference As XElement In sectPr.Elements()
                Dim isHeader As Boolean = reference.Name = W + "headerReference"
                If Not isHeader AndAlso reference.Name <> W + "footerReference" Then Continue For
                Dim index As WdHeaderFooterIndex
                Select Case CStr(reference.Attribute(W + "type"))
                    Case "even" : index = WdHeaderFooterIndex.wdHeaderFooterEvenPages
                    Case "first" : index = WdHeaderFooterIndex.wdHeaderFooterFirstPage
                    Case Else : index = WdHeaderFooterIndex.wdHeaderFooterPrimary
                End Select
                Dim target As String = Nothing
                If Not _rels.TryGetValue(CStr(reference.Attribute(R + "id")), target) Then Continue For
                Dim xml As XDocument = Part("word/" & target.TrimStart("/"c))
                If xml Is Nothing Then Continue For
                Dim hf As HeaderFooter = If(isHeader, section.HeaderList(index), section.FooterList(index))
                hf.LinkToPrevious = False
                hf.OwnBlocks.Clear()
                hf.OwnShapes.Clear()
                For Each el As XElement In xml.Root.Elements()
                    ReadBlock(el, hf.OwnBlocks, hf.OwnShapes)
                Next
                If hf.OwnBlocks.Count = 0 Then hf.OwnBlocks.Add(New Paragraph(_doc))
            Next
            ' The first-page setting goes on the document's page setup and is never cleared, so
            ' one section with w:titlePg turns it on for all, unlike Word, where each section's
            ' PageSetup holds its own DifferentFirstPageHeaderFooter.
            If sectPr.Element(W + "titlePg") IsNot Nothing AndAlso IsOn(sectPr.Element(W + "titlePg")) Then _doc.PageSetup.DifferentFirstPageHeaderFooter = -1
        End Sub

        ''' <summary>A block-level element: paragraph, table, or content control around blocks.</summary>
        Private Sub ReadBlock(ByVal el As XElement, ByVal blocks As List(Of Object), ByVal shapes As List(Of Shape))
            If el.Name = W + "p" Then
                blocks.Add(ReadParagraph(el, shapes))
            ElseIf el.Name = W + "tbl" Then
                blocks.Add(ReadTable(el, shapes))
            ElseIf el.Name = W + "sdt" Then
                Dim first As Integer = blocks.Count
                Dim content As XElement = el.Element(W + "sdtContent")
                If content IsNot Nothing Then
                    For Each child As XElement In content.Elements()
                        ReadBlock(child, blocks, shapes)
                    Next
                End If
                If blocks.Count = first Then blocks.Add(New Paragraph(_doc))
                If TypeOf blocks(first) Is Paragraph Then DirectCast(blocks(first), Paragraph).ContentControlCount += 1
            ElseIf el.Name = W + "bookmarkStart" Then
                ' Every bookmark start is collected here, including hidden ones whose name begins
                ' with an underscore, which Word's Bookmarks collection leaves out unless
                ' ShowHidden is set.
                _doc.BookmarkNames.Add(CStr(el.Attribute(W + "name")))
            End If
        End Sub

        Private Class FieldState
            Public Depth As Integer
            Public Code As New Text.StringBuilder
            Public Result As New Text.StringBuilder
            Public InResult As Boolean
        End Class

        Private Function ReadParagraph(ByVal el As XElement, ByVal shapes As List(Of Shape)) As Paragraph
            Dim p As New Paragraph(_doc)
            ' Only the paragraph's own w:jc is read, so alignment a paragraph takes from its style
            ' stays left here, unlike Word, which resolves the style; "left", "start" and any
            ' other value also give left.
            Dim jc As XElement = el.Element(W + "pPr")?.Element(W + "jc")
            If jc IsNot Nothing Then
                Select Case Value(jc)
                    Case "center" : p.Alignment = WdParagraphAlignment.wdAlignParagraphCenter
                    Case "right", "end" : p.Alignment = WdParagraphAlignment.wdAlignParagraphRight
                    Case "both" : p.Alignment = WdParagraphAlignment.wdAlignParagraphJustify
                End Select
            End If
            Walk(el, p, New FieldState, shapes)
            Return p
        End Function

        Private Sub AddText(ByVal p As Paragraph, ByVal state As FieldState, ByVal text As String)
            If state.Depth > 0 Then
                If state.InResult Then state.Result.Append(text)
            ElseIf p.Runs.Count > 0 AndAlso TypeOf p.Runs(p.Runs.Count - 1) Is String Then
                p.Runs(p.Runs.Count - 1) = CStr(p.Runs(p.Runs.Count - 1)) & text
            Else
                p.Runs.Add(text)
            End If
        End Sub

        Private Sub Walk(ByVal node As XElement, ByVal p As Paragraph, ByVal state As FieldState, ByVal shapes As List(Of Shape))
            For Each child As XElement In node.Elements()
                Select Case child.Name.LocalName
                    Case "t"
                        AddText(p, state, child.Value)
                    Case "tab"
                        If child.Parent.Name = W + "r" Then AddText(p, state, vbTab)
                    Case "br"
                        If CStr(child.Attribute(W + "type")) = "page" Then _doc.PageBreaks += 1
                    Case "fldChar"
                        Select Case CStr(child.Attribute(W + "fldCharType"))
                            Case "begin"
                                state.Depth += 1
                                If state.Depth = 1 Then
                                    state.Code.Clear()
                                    state.Result.Clear()
                                    state.InResult = False
                                End If
                            Case "separate"
                                If state.Depth = 1 Then state.InResult = True
                            Case "end"
                                If state.Depth = 1 Then p.Runs.Add(New Field(_doc, state.Code.ToString(), state.Result.ToString()))
                                If state.Depth > 0 Then state.Depth -= 1
                        End Select
                    Case "instrText"
                        If state.Depth > 0 AndAlso Not state.InResult Then state.Code.Append(child.Value)
                    Case "fldSimple"
                        Dim result As New Text.StringBuilder
                        For Each t As XElement In child.Descendants(W + "t")
                            result.Append(t.Value)
                        Next
                        p.Runs.Add(New Field(_doc, CStr(child.Attribute(W + "instr")), result.ToString()))
                    Case "bookmarkStart"
                        ' Hidden bookmarks are collected here too, as in ReadBlock.
                        _doc.BookmarkNames.Add(CStr(child.Attribute(W + "name")))
                    Case "sdt"
                        p.ContentControlCount += 1
                        Dim content As XElement = child.Element(W + "sdtContent")
                        If content IsNot Nothing Then Walk(content, p, state, shapes)
                    Case "drawing"
                        ReadDrawing(child, shapes)
                    Case "r", "hyperlink", "ins", "smartTag", "customXml", "fldSimpleContent"
                        Walk(child, p, state, shapes)
                End Select
            Next
        End Sub

        ''' <summary>A floating drawing becomes a shape: a text box (with its text) or a picture; inline drawings are not shapes.</summary>
        Private Sub ReadDrawing(ByVal drawing As XElement, ByVal shapes As List(Of Shape))
            Dim anchor As XElement = drawing.Element(WP + "anchor")
            If anchor Is Nothing Then Return
            Dim txbx As XElement = anchor.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "txbxContent")
            Dim isPicture As Boolean = anchor.Descendants().Any(Function(e) e.Name.LocalName = "pic")
            Dim type As MsoShapeType = If(txbx IsNot Nothing, MsoShapeType.msoTextBox, If(isPicture, MsoShapeType.msoPicture, MsoShapeType.msoAutoShape))
            Dim name As String = If(CStr(anchor.Element(WP + "docPr")?.Attribute("name")), "Shape " & (shapes.Count + 1))
            Dim shape As New Shape(_doc, type, name)
            ' Only a w:posOffset is read, so a shape placed by w:align gets 0 here, where Word
            ' positions it by that alignment.
            shape.Left = Emu(anchor.Element(WP + "positionH")?.Element(WP + "posOffset"))
            shape.Top = Emu(anchor.Element(WP + "positionV")?.Element(WP + "posOffset"))
            Dim extent As XElement = anchor.Element(WP + "extent")
            If extent IsNot Nothing Then
                shape.Width = CSng(CLng(extent.Attribute("cx")) / EmuPerPoint)
                shape.Height = CSng(CLng(extent.Attribute("cy")) / EmuPerPoint)
            End If
            If txbx IsNot Nothing Then
                shape.Blocks.Clear()
                For Each el As XElement In txbx.Elements()
                    ReadBlock(el, shape.Blocks, New List(Of Shape))
                Next
                If shape.Blocks.Count = 0 Then shape.Blocks.Add(New Paragraph(_doc))
            End If
            shapes.Add(shape)
        End Sub

        Private Shared Function Emu(ByVal el As XElement) As Single
            If el Is Nothing Then Return 0
            Return CSng(CLng(el.Value) / EmuPerPoint)
        End Function

        Private Function ReadTable(ByVal el As XElement, ByVal shapes As List(Of Shape)) As Table
            Dim table As New Table(_doc)
            ' Borders come only from the table's and the cell's direct properties, so borders a
            ' table style supplies are missing here, unlike Word, which applies the style.
            Dim tableBorders As XElement = el.Element(W + "tblPr")?.Element(W + "tblBorders")
            Dim rows As List(Of XElement) = el.Elements(W + "tr").ToList()
            For r As Integer = 0 To rows.Count - 1
                Dim row As New Row
                Dim cells As List(Of XElement) = rows(r).Elements(W + "tc").ToList()
                For c As Integer = 0 To cells.Count - 1
                    Dim cell As New Cell(_doc)
                    SetBorder(cell, WdBorderType.wdBorderTop, tableBorders, If(r = 0, "top", "insideH"))
                    SetBorder(cell, WdBorderType.wdBorderBottom, tableBorders, If(r = rows.Count - 1, "bottom", "insideH"))
                    SetBorder(cell, WdBorderType.wdBorderLeft, tableBorders, If(c = 0, "left", "insideV"))
                    SetBorder(cell, WdBorderType.wdBorderRight, tableBorders, If(c = cells.Count - 1, "right", "insideV"))
                    Dim tcPr As XElement = cells(c).Element(W + "tcPr")
                    Dim cellBorders As XElement = tcPr?.Element(W + "tcBorders")
                    SetBorder(cell, WdBorderType.wdBorderTop, cellBorders, "top")
                    SetBorder(cell, WdBorderType.wdBorderBottom, cellBorders, "bottom")
                    SetBorder(cell, WdBorderType.wdBorderLeft, cellBorders, "left")
                    SetBorder(cell, WdBorderType.wdBorderRight, cellBorders, "right")
                    Dim shd As XElement = tcPr?.Element(W + "shd")
                    If shd IsNot Nothing Then
                        cell.Shading.BackgroundPatternColor = Colour(CStr(shd.Attribute(W + "fill")))
                        cell.Shading.ForegroundPatternColor = Colour(CStr(shd.Attribute(W + "color")))
                    End If
                    For Each child As XElement In cells(c).Elements()
                        ReadBlock(child, cell.Blocks, shapes)
                    Next
                    If cell.Blocks.Count = 0 Then cell.Blocks.Add(New Paragraph(_doc))
                    row.CellList.Add(cell)
                Next
                table.RowList.Add(row)
            Next
            Return table
        End Function

        Private Shared Sub SetBorder(ByVal cell As Cell, ByVal type As WdBorderType, ByVal borders As XElement, ByVal side As String)
            If borders Is Nothing Then Return
            Dim b As XElement = borders.Element(W + side)
            If b Is Nothing Then b = borders.Element(W + If(side = "left", "start", If(side = "right", "end", side)))
            If b Is Nothing Then Return
            Select Case Value(b)
                Case "nil", "none" : cell.Borders(type).LineStyle = WdLineStyle.wdLineStyleNone
                Case "double" : cell.Borders(type).LineStyle = WdLineStyle.wdLineStyleDouble
                Case "dotted" : cell.Borders(type).LineStyle = WdLineStyle.wdLineStyleDot
                Case "dashSmallGap" : cell.Borders(type).LineStyle = WdLineStyle.wdLineStyleDashSmallGap
                ' Every border style other than those above becomes single here, where Word keeps
                ' each of its own line styles.
                Case Else : cell.Borders(type).LineStyle = WdLineStyle.wdLineStyleSingle
            End Select
            If b.Attribute(W + "sz") IsNot Nothing Then cell.Borders(type).LineWidth = CType(CInt(b.Attribute(W + "sz")), WdLineWidth)
        End Sub

        ''' <summary>"RRGGBB" as Word's colour number (R + G*256 + B*65536); "auto" or none is automatic.</summary>
        Private Shared Function Colour(ByVal hex As String) As WdColor
            If String.IsNullOrEmpty(hex) OrElse hex = "auto" Then Return WdColor.wdColorAutomatic
            Dim rgb As Integer = Convert.ToInt32(hex, 16)
            Return CType(((rgb >> 16) And &HFF) Or (rgb And &HFF00) Or ((rgb And &HFF) << 16), WdColor)
        End Function

        Private Sub ReadTheme(ByVal theme As XDocument)
            If theme Is Nothing Then Return
            Dim scheme As XElement = theme.Descendants(A + "clrScheme").FirstOrDefault()
            If scheme IsNot Nothing Then
                Dim i As Integer = 1
                For Each colourElement As XElement In scheme.Elements()
                    If i > 12 Then Exit For
                    Dim spec As XElement = colourElement.Elements().FirstOrDefault()
                    Dim hex As String = If(CStr(spec?.Attribute("lastClr")), CStr(spec?.Attribute("val")))
                    If hex IsNot Nothing Then _doc.DocumentTheme.ThemeColorScheme.Colors(CType(i, MsoThemeColorSchemeIndex)).RGB = CInt(Colour(hex))
                    i += 1
                Next
            End If
            SetFonts(theme.Descendants(A + "majorFont").FirstOrDefault(), _doc.DocumentTheme.ThemeFontScheme.MajorFont)
            SetFonts(theme.Descendants(A + "minorFont").FirstOrDefault(), _doc.DocumentTheme.ThemeFontScheme.MinorFont)
        End Sub

        Private Shared Sub SetFonts(ByVal fonts As XElement, ByVal target As ThemeFonts)
            If fonts Is Nothing Then Return
            target(MsoFontLanguageIndex.msoThemeLatin).Name = If(CStr(fonts.Element(A + "latin")?.Attribute("typeface")), "")
            target(MsoFontLanguageIndex.msoThemeEastAsian).Name = If(CStr(fonts.Element(A + "ea")?.Attribute("typeface")), "")
            target(MsoFontLanguageIndex.msoThemeComplexScript).Name = If(CStr(fonts.Element(A + "cs")?.Attribute("typeface")), "")
        End Sub

    End Class

End Namespace
