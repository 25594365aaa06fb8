' Stand-in for Microsoft Office (Word object model): not the real product; only the members this project calls.
' The text of a stand-in document: stories (lists of paragraphs and tables), paragraphs made of text
' runs and fields, ranges over them, sections with headers and footers, tables, floating shapes.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    ''' <summary>Helpers over a story: a list whose items are Paragraph or Table.</summary>
    Friend NotInheritable Class Story

        Friend Shared Sub CollectParagraphs(ByVal blocks As List(Of Object), ByVal into As List(Of Paragraph))
            For Each block As Object In blocks
                If TypeOf block Is Paragraph Then
                    into.Add(DirectCast(block, Paragraph))
                Else
                    For Each row As Row In DirectCast(block, Table).RowList
                        For Each cell As Cell In row.CellList
                            CollectParagraphs(cell.Blocks, into)
                        Next
                    Next
                End If
            Next
        End Sub

        ''' <summary>A range over a whole story; setting its text replaces the story.</summary>
        Friend Shared Function RangeOf(ByVal doc As Document, ByVal blocks As Func(Of List(Of Object))) As Range
            Return New Range(doc, Function() Paragraphs(blocks()), Nothing, Sub(text) SetText(doc, blocks(), text))
        End Function

        Friend Shared Function Paragraphs(ByVal blocks As List(Of Object)) As List(Of Paragraph)
            Dim list As New List(Of Paragraph)
            CollectParagraphs(blocks, list)
            Return list
        End Function

        ''' <summary>Replaces the story by the paragraphs of a text (vbCr separates them); the first alignment stays.</summary>
        Friend Shared Sub SetText(ByVal doc As Document, ByVal blocks As List(Of Object), ByVal text As String)
            Dim first As List(Of Paragraph) = Paragraphs(blocks)
            Dim alignment As WdParagraphAlignment = If(first.Count > 0, first(0).Alignment, WdParagraphAlignment.wdAlignParagraphLeft)
            blocks.Clear()
            If text.EndsWith(vbCr) Then text = text.Substring(0, text.Length - 1)
            For Each line As String In text.Split(ChrW(13))
                Dim p As New Paragraph(doc)
                p.Alignment = alignment
                If line.Length > 0 Then p.Runs.Add(line)
                blocks.Add(p)
            Next
        End Sub

        Friend Shared Function Copy(ByVal doc As Document, ByVal blocks As List(Of Object)) As List(Of Object)
            Dim list As New List(Of Object)
            ' Tables are flattened: only their paragraphs are copied, so an unlinked header or
            ' footer keeps the text of the previous one's tables but not the tables, unlike Word,
            ' which copies them whole.
            For Each p As Paragraph In Paragraphs(blocks)
                list.Add(p.Copy())
            Next
            If list.Count = 0 Then list.Add(New Paragraph(doc))
            Return list
        End Function

    End Class

    Public Class Paragraph

        Private ReadOnly _doc As Document

        ''' <summary>Each run is a String (text) or a Field.</summary>
        Friend ReadOnly Runs As New List(Of Object)
        Friend Property ContentControlCount As Integer

        Friend Sub New(ByVal doc As Document)
            _doc = doc
        End Sub

        Public Property Alignment As WdParagraphAlignment = WdParagraphAlignment.wdAlignParagraphLeft

        Public ReadOnly Property Range As Range
            Get
                ' Setting this range's text drops every vbCr in the value and keeps the paragraph,
                ' so it neither splits nor merges paragraphs, unlike Word, where the paragraph
                ' range includes its mark and replacing it joins the next paragraph or makes new
                ' ones.
                Return New Range(_doc, Function() New List(Of Paragraph) From {Me}, Nothing, AddressOf SetText)
            End Get
        End Property

        Friend ReadOnly Property Fields As List(Of Field)
            Get
                Dim list As New List(Of Field)
                For Each run As Object In Runs
                    If TypeOf run Is Field Then list.Add(DirectCast(run, Field))
                Next
                Return list
            End Get
        End Property

        ''' <summary>The text with its paragraph mark; a field shows its code between Chr(19) and Chr(21) when codes are shown, else its result.</summary>
        Friend Function GetText() As String
            Dim showCodes As Boolean = _doc.ActiveWindow.View.ShowFieldCodes
            Dim sb As New System.Text.StringBuilder
            For Each run As Object In Runs
                If TypeOf run Is Field Then
                    Dim f As Field = DirectCast(run, Field)
                    If showCodes Then
                        sb.Append(ChrW(19)).Append(f.CodeText).Append(ChrW(21))
                    Else
                        sb.Append(f.ResultText)
                    End If
                Else
                    sb.Append(CStr(run))
                End If
            Next
            Return sb.Append(vbCr).ToString()
        End Function

        Private Sub SetText(ByVal text As String)
            Runs.Clear()
            text = text.Replace(vbCr, "")
            If text.Length > 0 Then Runs.Add(text)
        End Sub

        Friend Function Copy() As Paragraph
            Dim p As New Paragraph(_doc)
            p.Alignment = Alignment
            p.ContentControlCount = ContentControlCount
            For Each run As Object In Runs
                If TypeOf run Is Field Then
                    p.Runs.Add(DirectCast(run, Field).Copy())
                Else
                    p.Runs.Add(run)
                End If
            Next
            Return p
        End Function

    End Class

    Public Class Paragraphs
        Implements IEnumerable

        Private ReadOnly _list As List(Of Paragraph)

        Friend Sub New(ByVal list As List(Of Paragraph))
            _list = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Paragraph
            Get
                Return Items.Get(_list, Index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function

    End Class

    ''' <summary>1-based access to a collection, failing as Word does past its end.</summary>
    Friend NotInheritable Class Items
        Friend Shared Function [Get](Of T)(ByVal list As List(Of T), ByVal index As Integer) As T
            If index < 1 OrElse index > list.Count Then Throw New COMException("The requested member of the collection does not exist.", &H800A16C9)
            Return list(index - 1)
        End Function
    End Class

    ''' <summary>A part of a story (its paragraphs), or the text of a field code or result.</summary>
    Public Class Range

        Private ReadOnly _doc As Document
        Private ReadOnly _paragraphs As Func(Of List(Of Paragraph))
        Private ReadOnly _getText As Func(Of String)
        Private ReadOnly _setText As Action(Of String)
        Friend Property Table As Table

        Friend Sub New(ByVal doc As Document, ByVal paragraphs As Func(Of List(Of Paragraph)), Optional ByVal getText As Func(Of String) = Nothing, Optional ByVal setText As Action(Of String) = Nothing)
            _doc = doc
            _paragraphs = paragraphs
            _getText = getText
            _setText = setText
        End Sub

        Public Property Text As String
            Get
                If _getText IsNot Nothing Then Return _getText()
                Dim sb As New System.Text.StringBuilder
                For Each p As Paragraph In _paragraphs()
                    sb.Append(p.GetText())
                Next
                Return sb.ToString()
            End Get
            Set(ByVal value As String)
                If _setText Is Nothing Then Throw New COMException("This method or property is not available because the object refers to a protected area of the document.", &H800A17EC)
                _setText(value)
                _doc.Saved = False
            End Set
        End Property

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return New Paragraphs(_paragraphs())
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Friend ReadOnly Property ParagraphList As List(Of Paragraph)
            Get
                Return _paragraphs()
            End Get
        End Property

        Friend ReadOnly Property Document As Document
            Get
                Return _doc
            End Get
        End Property

        Public ReadOnly Property ContentControls As ContentControls
            Get
                Dim count As Integer = 0
                For Each p As Paragraph In _paragraphs()
                    count += p.ContentControlCount
                Next
                Return New ContentControls(count)
            End Get
        End Property

        Public ReadOnly Property Cells As Cells
            Get
                Dim list As New List(Of Cell)
                If Table IsNot Nothing Then
                    For Each row As Row In Table.RowList
                        list.AddRange(row.CellList)
                    Next
                End If
                Return New Cells(list)
            End Get
        End Property

        Public ReadOnly Property Sentences As Sentences
            Get
                Dim list As New List(Of Range)
                For Each m As Match In Regex.Matches(Text, "[^.!?\r]+[.!?]*\s*\r?")
                    Dim sentence As String = m.Value
                    ' Each sentence range holds only a copy of its text: it has no paragraphs or
                    ' fields, and setting its text throws the protected-area error, whereas a Word
                    ' sentence range lies in the document and can be edited.
                    list.Add(New Range(_doc, Function() New List(Of Paragraph), Function() sentence))
                Next
                Return New Sentences(list)
            End Get
        End Property

        ''' <summary>Pages are counted as one per section plus one per manual page break.</summary>
        Public ReadOnly Property Information(ByVal Type As WdInformation) As Object
            Get
                Select Case Type
                    Case WdInformation.wdNumberOfPagesInDocument
                        Return _doc.SectionList.Count + _doc.PageBreaks
                    Case Else
                        ' Every other type gives 1 here, wdActiveEndPageNumber included, where
                        ' Word works it out from the layout.
                        Return 1
                End Select
            End Get
        End Property

    End Class

    Public Class Sentences
        Private ReadOnly _list As List(Of Range)
        Friend Sub New(ByVal list As List(Of Range))
            _list = list
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Range
            Get
                Return Items.Get(_list, Index)
            End Get
        End Property
    End Class

    Public Class ContentControls
        Friend Sub New(ByVal count As Integer)
            Me.Count = count
        End Sub
        Public ReadOnly Property Count As Integer
    End Class

    Public Class Field

        Private ReadOnly _doc As Document
        Private _result As String

        Friend Sub New(ByVal doc As Document, ByVal code As String, ByVal result As String)
            _doc = doc
            CodeText = code
            _result = result
        End Sub

        Friend Property CodeText As String

        Friend Function Copy() As Field
            Return New Field(_doc, CodeText, _result)
        End Function

        Private ReadOnly Property Keyword As String
            Get
                Dim words As String() = CodeText.Trim().Split(New Char() {" "c}, 2)
                Return words(0).ToUpperInvariant()
            End Get
        End Property

        Public ReadOnly Property Type As WdFieldType
            Get
                ' Only these keywords get a type; any other field, such as REF or HYPERLINK,
                ' reports wdFieldEmpty here, where Word reports that field's own type.
                Select Case Keyword
                    Case "IF" : Return WdFieldType.wdFieldIf
                    Case "PAGE" : Return WdFieldType.wdFieldPage
                    Case "NUMPAGES" : Return WdFieldType.wdFieldNumPages
                    Case "MERGEFIELD" : Return WdFieldType.wdFieldMergeField
                    Case "NEXTIF" : Return WdFieldType.wdFieldNextIf
                    Case "SKIPIF" : Return WdFieldType.wdFieldSkipIf
                    Case "DATE" : Return WdFieldType.wdFieldDate
                    Case "TOC" : Return WdFieldType.wdFieldTOC
                    Case Else : Return WdFieldType.wdFieldEmpty
                End Select
            End Get
        End Property

        ''' <summary>A page field shows 1 (the stand-in has no pagination), a page count the document's pages.</summary>
        Friend ReadOnly Property ResultText As String
            Get
                Select Case Type
                    Case WdFieldType.wdFieldPage : Return "1"
                    Case WdFieldType.wdFieldNumPages : Return CStr(_doc.SectionList.Count + _doc.PageBreaks)
                    Case Else : Return If(_result, "")
                End Select
            End Get
        End Property

        Public ReadOnly Property Code As Range
            Get
                ' The code and result ranges have no paragraphs, so their Paragraphs.Count is 0
                ' and Fields.Add on them throws "This command is not available", unlike Word,
                ' where such a range lies within a paragraph.
                Return New Range(_doc, Function() New List(Of Paragraph), Function() CodeText, Sub(text) CodeText = text)
            End Get
        End Property

        Public ReadOnly Property Result As Range
            Get
                Return New Range(_doc, Function() New List(Of Paragraph), Function() ResultText, Sub(text) _result = text)
            End Get
        End Property

    End Class

    Public Class Fields
        Implements IEnumerable

        Private ReadOnly _range As Range

        Friend Sub New(ByVal range As Range)
            _range = range
        End Sub

        Private Function List() As List(Of Field)
            Dim result As New List(Of Field)
            For Each p As Paragraph In _range.ParagraphList
                result.AddRange(p.Fields)
            Next
            Return result
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Field
            Get
                Return Items.Get(List(), Index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function

        ''' <summary>Inserts a field at the end of the last paragraph of Range; Text is the code (after the type's keyword when a type is given).</summary>
        Public Function Add(ByVal Range As Range, Optional ByVal Type As Object = Nothing, Optional ByVal Text As Object = Nothing, Optional ByVal PreserveFormatting As Object = Nothing) As Field
            Dim code As String = If(Text Is Nothing OrElse TypeOf Text Is System.Reflection.Missing, "", CStr(Text)).Trim()
            If Type IsNot Nothing AndAlso Not TypeOf Type Is System.Reflection.Missing AndAlso CInt(Type) <> WdFieldType.wdFieldEmpty Then
                Dim keyword As String = [Enum].GetName(GetType(WdFieldType), CInt(Type)).Substring("wdField".Length).ToUpperInvariant()
                code = (keyword & " " & code).Trim()
            End If
            Dim paragraphs As List(Of Paragraph) = Range.ParagraphList
            If paragraphs.Count = 0 Then Throw New COMException("This command is not available.", &H800A1066)
            ' The new field's stored result is empty until set through Result; only PAGE and
            ' NUMPAGES show a value here, whereas Word updates a field as it inserts it.
            Dim field As New Field(Range.Document, " " & code & " ", "")
            paragraphs(paragraphs.Count - 1).Runs.Add(field)
            Range.Document.Saved = False
            Return field
        End Function

    End Class

    Public Class Sections
        Implements IEnumerable

        Private ReadOnly _list As List(Of Section)

        Friend Sub New(ByVal list As List(Of Section))
            _list = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Section
            Get
                Return Items.Get(_list, Index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function

    End Class

    Public Class Section

        Private ReadOnly _doc As Document
        Friend ReadOnly Body As New List(Of Object)
        Friend ReadOnly Previous As Section
        Friend ReadOnly HeaderList As New Dictionary(Of WdHeaderFooterIndex, HeaderFooter)
        Friend ReadOnly FooterList As New Dictionary(Of WdHeaderFooterIndex, HeaderFooter)

        Friend Sub New(ByVal doc As Document, ByVal previous As Section)
            _doc = doc
            Me.Previous = previous
            For Each index As WdHeaderFooterIndex In [Enum].GetValues(GetType(WdHeaderFooterIndex))
                HeaderList(index) = New HeaderFooter(doc, Me, index, True)
                FooterList(index) = New HeaderFooter(doc, Me, index, False)
            Next
        End Sub

        Public ReadOnly Property Headers As HeadersFooters
            Get
                Return New HeadersFooters(HeaderList)
            End Get
        End Property

        Public ReadOnly Property Footers As HeadersFooters
            Get
                Return New HeadersFooters(FooterList)
            End Get
        End Property

        Public ReadOnly Property Range As Range
            Get
                Return Story.RangeOf(_doc, Function() Body)
            End Get
        End Property

    End Class

    Public Class HeadersFooters
        Private ReadOnly _items As Dictionary(Of WdHeaderFooterIndex, HeaderFooter)
        Friend Sub New(ByVal items As Dictionary(Of WdHeaderFooterIndex, HeaderFooter))
            _items = items
        End Sub
        Default Public ReadOnly Property Item(ByVal Index As WdHeaderFooterIndex) As HeaderFooter
            Get
                Return _items(Index)
            End Get
        End Property
    End Class

    ''' <summary>A header or footer of a section; while linked to the previous section it shows (and edits) that one.</summary>
    Public Class HeaderFooter

        Private ReadOnly _doc As Document
        Private ReadOnly _section As Section
        Private ReadOnly _index As WdHeaderFooterIndex
        Private ReadOnly _isHeader As Boolean
        Private _link As Boolean
        Friend OwnBlocks As New List(Of Object)
        Friend OwnShapes As New List(Of Shape)

        Friend Sub New(ByVal doc As Document, ByVal section As Section, ByVal index As WdHeaderFooterIndex, ByVal isHeader As Boolean)
            _doc = doc
            _section = section
            _index = index
            _isHeader = isHeader
            _link = section.Previous IsNot Nothing
            OwnBlocks.Add(New Paragraph(doc))
        End Sub

        Private ReadOnly Property PreviousOne As HeaderFooter
            Get
                If _section.Previous Is Nothing Then Return Nothing
                Return If(_isHeader, _section.Previous.HeaderList(_index), _section.Previous.FooterList(_index))
            End Get
        End Property

        Friend ReadOnly Property Effective As HeaderFooter
            Get
                If _link AndAlso PreviousOne IsNot Nothing Then Return PreviousOne.Effective
                Return Me
            End Get
        End Property

        ''' <summary>Unlinking copies the previous section's content, as Word does.</summary>
        Public Property LinkToPrevious As Boolean
            Get
                Return _link AndAlso _section.Previous IsNot Nothing
            End Get
            Set(ByVal value As Boolean)
                If _section.Previous Is Nothing Then Return
                If _link AndAlso Not value Then
                    Dim source As HeaderFooter = PreviousOne.Effective
                    OwnBlocks = Story.Copy(_doc, source.OwnBlocks)
                    ' Only the list is new: the previous header's Shape objects are shared, so
                    ' editing a shape's text after unlinking changes both sections, unlike Word,
                    ' which gives the unlinked header its own copies.
                    OwnShapes = New List(Of Shape)(source.OwnShapes)
                End If
                _link = value
            End Set
        End Property

        Public ReadOnly Property Range As Range
            Get
                Return Story.RangeOf(_doc, Function() Effective.OwnBlocks)
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(_doc, Effective.OwnShapes)
            End Get
        End Property

    End Class

    Public Class Tables
        Implements IEnumerable

        Private ReadOnly _list As List(Of Table)

        Friend Sub New(ByVal list As List(Of Table))
            _list = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Table
            Get
                Return Items.Get(_list, Index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function

    End Class

    Public Class Table

        Private ReadOnly _doc As Document
        Friend ReadOnly RowList As New List(Of Row)

        Friend Sub New(ByVal doc As Document)
            _doc = doc
        End Sub

        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(RowList)
            End Get
        End Property

        Public ReadOnly Property Columns As Columns
            Get
                Return New Columns(Me)
            End Get
        End Property

        Public ReadOnly Property Range As Range
            Get
                Dim r As Range = Story.RangeOf(_doc, Function() New List(Of Object) From {Me})
                r.Table = Me
                Return r
            End Get
        End Property

    End Class

    Public Class Rows
        Implements IEnumerable

        Private ReadOnly _list As List(Of Row)

        Friend Sub New(ByVal list As List(Of Row))
            _list = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Row
            Get
                Return Items.Get(_list, Index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function

    End Class

    Public Class Row

        Friend ReadOnly CellList As New List(Of Cell)

        Public ReadOnly Property Cells As Cells
            Get
                Return New Cells(CellList)
            End Get
        End Property

    End Class

    ''' <summary>The columns of a table; one column cannot be taken from a table whose rows have different cell counts.</summary>
    Public Class Columns

        Private ReadOnly _table As Table

        Friend Sub New(ByVal table As Table)
            _table = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Dim most As Integer = 0
                For Each row As Row In _table.RowList
                    most = Math.Max(most, row.CellList.Count)
                Next
                Return most
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Column
            Get
                For Each row As Row In _table.RowList
                    If row.CellList.Count <> Count Then Throw New COMException("Cannot access individual columns in this collection because the table has mixed cell widths.", &H800A1767)
                Next
                If Index < 1 OrElse Index > Count Then Throw New COMException("The requested member of the collection does not exist.", &H800A16C9)
                Return New Column()
            End Get
        End Property

    End Class

    Public Class Column
    End Class

    Public Class Cells
        Implements IEnumerable

        Private ReadOnly _list As List(Of Cell)

        Friend Sub New(ByVal list As List(Of Cell))
            _list = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Cell
            Get
                Return Items.Get(_list, Index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function

    End Class

    Public Class Cell

        Private ReadOnly _doc As Document
        Friend ReadOnly Blocks As New List(Of Object)

        Friend Sub New(ByVal doc As Document)
            _doc = doc
        End Sub

        Public ReadOnly Property Borders As New Borders
        Public ReadOnly Property Shading As New Shading

        Public ReadOnly Property Range As Range
            Get
                ' Each cell paragraph ends with vbCr only, with no Chr(13) & Chr(7) end-of-cell
                ' mark as in Word's Cell.Range.Text, and Cells on this range is empty because only
                ' Table.Range sets Table, where Word gives this cell.
                Return Story.RangeOf(_doc, Function() Blocks)
            End Get
        End Property

    End Class

    Public Class Borders

        Private ReadOnly _items As New Dictionary(Of WdBorderType, Border)

        Default Public ReadOnly Property Item(ByVal Index As WdBorderType) As Border
            Get
                Dim b As Border = Nothing
                If Not _items.TryGetValue(Index, b) Then
                    b = New Border
                    _items(Index) = b
                End If
                Return b
            End Get
        End Property

    End Class

    Public Class Border
        Public Property LineStyle As WdLineStyle = WdLineStyle.wdLineStyleNone
        Public Property LineWidth As WdLineWidth = WdLineWidth.wdLineWidth050pt
    End Class

    Public Class Shading
        Public Property ForegroundPatternColor As WdColor = WdColor.wdColorAutomatic
        Public Property BackgroundPatternColor As WdColor = WdColor.wdColorAutomatic
    End Class

    Public Class Shapes
        Implements IEnumerable

        Private ReadOnly _doc As Document
        Private ReadOnly _list As List(Of Shape)

        Friend Sub New(ByVal doc As Document, ByVal list As List(Of Shape))
            _doc = doc
            _list = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Shape
            Get
                ' A name that matches no shape gives Nothing here, unlike Word, which throws an
                ' error.
                If TypeOf Index Is String Then Return _list.Find(Function(s) s.Name = CStr(Index))
                Return Items.Get(_list, CInt(Index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function

        ''' <summary>A new, empty text box at the given place (points).</summary>
        Public Function AddTextbox(ByVal Orientation As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, Optional ByVal Anchor As Object = Nothing) As Shape
            ' Orientation and Anchor are ignored here, whereas Word sets the text direction from
            ' Orientation and anchors the shape to the Anchor range.
            Dim shape As New Shape(_doc, MsoShapeType.msoTextBox, "Text Box " & (_list.Count + 1))
            shape.Left = Left
            shape.Top = Top
            shape.Width = Width
            shape.Height = Height
            _list.Add(shape)
            _doc.Saved = False
            Return shape
        End Function

    End Class

    Public Class Shape

        Private ReadOnly _doc As Document
        Friend ReadOnly Blocks As New List(Of Object)

        Friend Sub New(ByVal doc As Document, ByVal type As MsoShapeType, ByVal name As String)
            _doc = doc
            Me.Type = type
            Me.Name = name
            Blocks.Add(New Paragraph(doc))
        End Sub

        Public ReadOnly Property Type As MsoShapeType
        Public Property Name As String
        ''' <summary>Position and size in points.</summary>
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single
        Public Property Height As Single

        Public ReadOnly Property TextFrame As TextFrame
            Get
                Return New TextFrame(Story.RangeOf(_doc, Function() Blocks))
            End Get
        End Property

    End Class

    Public Class TextFrame
        Friend Sub New(ByVal range As Range)
            TextRange = range
        End Sub
        Public ReadOnly Property TextRange As Range
    End Class

End Namespace
