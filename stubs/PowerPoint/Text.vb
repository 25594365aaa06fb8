' Stand-in for Microsoft Office (PowerPoint object model): not the real product; only the members this project calls.
' Text of a shape: characters, each with its own font, split into paragraphs (by vbCr) that carry
' their indent level and paragraph format. A TextRange is a window (start, length) on that text.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Friend Class FontData
        ''' <summary>
        ''' Every new text store starts in Calibri at 18 points here, whatever the placeholder,
        ''' slide master or theme would give it in PowerPoint, where new text takes its font from
        ''' those.
        ''' </summary>
        Public Name As String = "Calibri"
        Public Size As Single = 18
        Public Bold As Boolean
        Public Italic As Boolean
        Public Underline As Boolean
        Public Shadow As Boolean
        Public Color As Integer = 0
        Public Kerning As Single
        Public Emboss As Boolean
        Public UnderlineStyle As MsoTextUnderlineType = MsoTextUnderlineType.msoNoUnderline
        Public ShadowStyle As MsoShadowStyle = MsoShadowStyle.msoShadowStyleMixed
        Public ShadowOffsetX As Single
        Public ShadowOffsetY As Single
        Public Function Clone() As FontData
            Return DirectCast(MemberwiseClone(), FontData)
        End Function
    End Class

    Friend Class ParaData
        Public IndentLevel As Integer = 1
        Public Alignment As PpParagraphAlignment = PpParagraphAlignment.ppAlignLeft
        Public BulletVisible As Boolean
        Public BulletType As PpBulletType = PpBulletType.ppBulletNone
        Public BulletCharacter As Integer = 8226
        Public BulletStyle As Integer = 1
        Public BulletFontName As String = "Arial"
        Public BulletColor As Integer = 0
        Public SpaceBefore As Single
        Public SpaceAfter As Single
        Public SpaceWithin As Single = 1
        Public LeftIndent As Single
        Public FirstLineIndent As Single
        Public Tabs As New List(Of Single)
        Public Function Clone() As ParaData
            Dim c As ParaData = DirectCast(MemberwiseClone(), ParaData)
            c.Tabs = New List(Of Single)(Tabs)
            Return c
        End Function
    End Class

    ''' <summary>The text of one shape (or one table cell).</summary>
    Friend Class TextStore
        Public Const OutlineSample As String = "Modifiez les styles du texte du masque" & vbCr & "Deuxième niveau" & vbCr & "Troisième niveau" & vbCr & "Quatrième niveau" & vbCr & "Cinquième niveau"
        Public ReadOnly Chars As New List(Of Char)
        Public ReadOnly Fonts As New List(Of FontData)
        Public ReadOnly Paras As New List(Of ParaData) From {New ParaData}
        Public DefaultFont As New FontData
        Public ReadOnly TextThreeD As New ThreeDFormat

        Public ReadOnly Property Text As String
            Get
                Return New String(Chars.ToArray())
            End Get
        End Property

        ''' <summary>Start offsets (0-based) of each paragraph, and its length including its trailing vbCr.</summary>
        Public Function ParagraphSpans() As List(Of Integer())
            Dim spans As New List(Of Integer())
            Dim start As Integer = 0
            For i As Integer = 0 To Chars.Count - 1
                If Chars(i) = ChrW(13) Then
                    spans.Add({start, i - start + 1})
                    start = i + 1
                End If
            Next
            spans.Add({start, Chars.Count - start})
            Return spans
        End Function

        Public Function ParagraphAt(ByVal offset As Integer) As Integer
            Dim n As Integer = 0
            For i As Integer = 0 To Math.Min(offset, Chars.Count) - 1
                If Chars(i) = ChrW(13) Then n += 1
            Next
            Return n
        End Function

        Public Function FontAt(ByVal offset As Integer) As FontData
            If Fonts.Count = 0 Then Return DefaultFont
            Return Fonts(Math.Max(0, Math.Min(offset, Fonts.Count - 1)))
        End Function

        ''' <summary>Replaces length characters at start by value; new characters take the font at start.</summary>
        Public Sub Replace(ByVal start As Integer, ByVal length As Integer, ByVal value As String)
            value = If(value, "").Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
            Dim baseFont As FontData = FontAt(start)
            Dim firstPara As Integer = ParagraphAt(start)
            Dim removedBreaks As Integer = 0
            For i As Integer = start To start + length - 1
                If Chars(i) = ChrW(13) Then removedBreaks += 1
            Next
            Chars.RemoveRange(start, length)
            Fonts.RemoveRange(start, length)
            For i As Integer = 0 To value.Length - 1
                Chars.Insert(start + i, value(i))
                Fonts.Insert(start + i, baseFont.Clone())
            Next
            If removedBreaks > 0 Then Paras.RemoveRange(firstPara + 1, Math.Min(removedBreaks, Paras.Count - firstPara - 1))
            Dim added As Integer = value.Count(Function(c) c = ChrW(13))
            For i As Integer = 1 To added
                Paras.Insert(firstPara + 1, Paras(firstPara).Clone())
            Next
            While Paras.Count < ParagraphSpans().Count
                Paras.Add(Paras(Paras.Count - 1).Clone())
            End While
        End Sub

        Public Sub SetText(ByVal value As String)
            Replace(0, Chars.Count, value)
        End Sub

        Public Function Clone() As TextStore
            Dim c As New TextStore
            c.Chars.AddRange(Chars)
            For Each f As FontData In Fonts
                c.Fonts.Add(f.Clone())
            Next
            c.Paras.Clear()
            For Each p As ParaData In Paras
                c.Paras.Add(p.Clone())
            Next
            c.DefaultFont = DefaultFont.Clone()
            Return c
        End Function
    End Class

    Public Class TextFrame
        Friend ReadOnly Store As TextStore
        Friend ReadOnly Owner As Shape

        Friend Sub New(ByVal store As TextStore, ByVal owner As Shape)
            Me.Store = store
            Me.Owner = owner
        End Sub

        Public ReadOnly Property HasText As MsoTriState
            Get
                Return If(Store.Chars.Count > 0, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property TextRange As TextRange
            Get
                Return New TextRange(Store, 0, Store.Chars.Count)
            End Get
        End Property

        Public ReadOnly Property Ruler As New Ruler(Me)
        ''' <summary>
        ''' AutoSize is only stored in this stub; setting it never resizes the shape or the text,
        ''' unlike PowerPoint, which grows or shrinks the shape to fit its text when asked to.
        ''' </summary>
        Public Property AutoSize As Integer
        Public Property Orientation As MsoOrientation = MsoOrientation.msoOrientationHorizontal
        Public Property VerticalAnchor As MsoVerticalAnchor = MsoVerticalAnchor.msoAnchorMiddle

        Public Sub DeleteText()
            Store.SetText("")
        End Sub
    End Class

    Public Class Ruler
        Private ReadOnly _frame As TextFrame
        Friend Sub New(ByVal frame As TextFrame)
            _frame = frame
        End Sub
        Public ReadOnly Property TabStops As TabStops
            Get
                Return New TabStops(_frame.Store.Paras(0).Tabs)
            End Get
        End Property
        Public ReadOnly Property Levels As RulerLevels
            Get
                Return New RulerLevels(_frame.Store)
            End Get
        End Property
    End Class

    Public Class RulerLevels
        Inherits PpCollection(Of RulerLevel)
        Friend Sub New(ByVal store As TextStore)
            For i As Integer = 1 To 5
                List.Add(New RulerLevel(store, i))
            Next
        End Sub
    End Class

    ''' <summary>The indents of one outline level: read and set on the paragraphs of that level.</summary>
    Public Class RulerLevel
        Private ReadOnly _store As TextStore
        Private ReadOnly _level As Integer
        Friend Sub New(ByVal store As TextStore, ByVal level As Integer)
            _store = store
            _level = level
        End Sub
        Private Function Paras() As IEnumerable(Of ParaData)
            Return _store.Paras.Where(Function(p) p.IndentLevel = _level)
        End Function
        ''' <summary>
        ''' In this stub a level exists only through the paragraphs that carry it. With no paragraph
        ''' at the level, FirstMargin and LeftMargin read 0 and setting them changes nothing.
        ''' PowerPoint keeps the indents of all five levels whether or not any paragraph uses them.
        ''' </summary>
        Public Property FirstMargin As Single
            Get
                Dim p = Paras().FirstOrDefault()
                Return If(p Is Nothing, 0, p.LeftIndent + p.FirstLineIndent)
            End Get
            Set(ByVal value As Single)
                For Each p In Paras()
                    Dim left As Single = p.LeftIndent
                    p.FirstLineIndent = value - left
                Next
            End Set
        End Property
        Public Property LeftMargin As Single
            Get
                Dim p = Paras().FirstOrDefault()
                Return If(p Is Nothing, 0, p.LeftIndent)
            End Get
            Set(ByVal value As Single)
                For Each p In Paras()
                    Dim first As Single = p.LeftIndent + p.FirstLineIndent
                    p.LeftIndent = value
                    p.FirstLineIndent = first - value
                Next
            End Set
        End Property
    End Class

    Public Class TabStops
        Inherits PpCollection(Of TabStop)
        Private ReadOnly _tabs As List(Of Single)
        Friend Sub New(ByVal tabs As List(Of Single))
            _tabs = tabs
            For Each t As Single In tabs
                List.Add(New TabStop(t))
            Next
        End Sub
        ''' <summary>
        ''' The Type argument is ignored here: the new stop always reports msoTabStopLeft, unlike
        ''' PowerPoint, which gives the stop the type it was asked for.
        ''' </summary>
        Public Function Add(ByVal Type As MsoTabStopType, ByVal Position As Single) As TabStop
            _tabs.Add(Position)
            Dim t As New TabStop(Position)
            List.Add(t)
            Return t
        End Function
    End Class

    Public Class TabStop
        Friend Sub New(ByVal position As Single)
            Me.Position = position
        End Sub
        Public Property Position As Single
        Public Property Type As MsoTabStopType = MsoTabStopType.msoTabStopLeft
    End Class

    Public Class TextRange
        Friend ReadOnly Store As TextStore
        Friend ReadOnly Start0 As Integer
        Friend ReadOnly Len As Integer
        ' How many paragraphs, words or lines the range was made of (1 for a plain range).
        Friend PartCount As Integer = 1

        Friend Sub New(ByVal store As TextStore, ByVal start As Integer, ByVal length As Integer)
            Me.Store = store
            Start0 = Math.Max(0, Math.Min(start, store.Chars.Count))
            Len = Math.Max(0, Math.Min(length, store.Chars.Count - Start0))
        End Sub

        Public Property Text As String
            Get
                Return Store.Text.Substring(Start0, Len)
            End Get
            Set(ByVal value As String)
                Store.Replace(Start0, Len, value)
            End Set
        End Property

        Public ReadOnly Property Start As Integer
            Get
                Return Start0 + 1
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return Len
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return PartCount
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return New ParagraphFormat(Me)
            End Get
        End Property

        Friend Function ParaIndexes() As List(Of Integer)
            Dim first As Integer = Store.ParagraphAt(Start0)
            Dim last As Integer = Store.ParagraphAt(Math.Max(Start0, Start0 + Len - 1))
            Dim l As New List(Of Integer)
            For i As Integer = first To Math.Min(last, Store.Paras.Count - 1)
                l.Add(i)
            Next
            Return l
        End Function

        Public Property IndentLevel As Integer
            Get
                Return Store.Paras(ParaIndexes()(0)).IndentLevel
            End Get
            Set(ByVal value As Integer)
                For Each i As Integer In ParaIndexes()
                    Store.Paras(i).IndentLevel = value
                Next
            End Set
        End Property

        ''' <summary>The parts of this range split at separators; each part keeps its trailing separators.</summary>
        Private Function Parts(ByVal isSeparator As Func(Of Char, Boolean), ByVal keepTrailing As Boolean) As List(Of Integer())
            Dim parts_ As New List(Of Integer())
            Dim i As Integer = Start0
            Dim [end] As Integer = Start0 + Len
            While i < [end]
                Dim s As Integer = i
                While i < [end] AndAlso Not isSeparator(Store.Chars(i))
                    i += 1
                End While
                If keepTrailing Then
                    While i < [end] AndAlso isSeparator(Store.Chars(i))
                        i += 1
                    End While
                    parts_.Add({s, i - s})
                Else
                    If i > s Then parts_.Add({s, i - s})
                    i += 1
                End If
            End While
            Return parts_
        End Function

        Private Function Pick(ByVal parts_ As List(Of Integer()), ByVal Start As Integer, ByVal Length As Integer) As TextRange
            If Start < 0 Then
                If parts_.Count = 0 Then Return New TextRange(Store, Start0, Len) With {.PartCount = 0}
                Return New TextRange(Store, parts_(0)(0), parts_(parts_.Count - 1)(0) + parts_(parts_.Count - 1)(1) - parts_(0)(0)) With {.PartCount = parts_.Count}
            End If
            If Start > parts_.Count OrElse Start < 1 Then Return New TextRange(Store, Start0 + Len, 0) With {.PartCount = 0}
            If Length < 0 Then Length = 1
            Dim lastIdx As Integer = Math.Min(parts_.Count, Start + Length - 1)
            Return New TextRange(Store, parts_(Start - 1)(0), parts_(lastIdx - 1)(0) + parts_(lastIdx - 1)(1) - parts_(Start - 1)(0)) With {.PartCount = lastIdx - Start + 1}
        End Function

        Public Function Paragraphs(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = 1) As TextRange
            Dim spans As New List(Of Integer())
            For Each sp As Integer() In Store.ParagraphSpans()
                Dim s As Integer = Math.Max(sp(0), Start0)
                Dim e As Integer = Math.Min(sp(0) + sp(1), Start0 + Len)
                If e > s OrElse (sp(1) = 0 AndAlso sp(0) >= Start0 AndAlso sp(0) <= Start0 + Len) Then spans.Add({s, e - s})
            Next
            Return Pick(spans, Start, Length)
        End Function

        Public Function Words(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = 1) As TextRange
            Return Pick(Parts(Function(c) c = " "c OrElse c = ChrW(13) OrElse c = ChrW(11) OrElse c = ChrW(9), True), Start, Length)
        End Function

        Public Function Sentences(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = 1) As TextRange
            Return Pick(Parts(Function(c) c = "."c OrElse c = ChrW(13), True), Start, Length)
        End Function

        ''' <summary>
        ''' Lines are split only at paragraph breaks and vertical tabs in this stub. PowerPoint also
        ''' counts the lines that word wrap makes inside the shape.
        ''' </summary>
        Public Function Lines(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = 1) As TextRange
            Return Pick(Parts(Function(c) c = ChrW(13) OrElse c = ChrW(11), True), Start, Length)
        End Function

        ''' <summary>
        ''' Runs are the same parts as Words in this stub. PowerPoint splits runs where the
        ''' character formatting changes instead.
        ''' </summary>
        Public Function Runs(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = 1) As TextRange
            Return Words(Start, Length)
        End Function

        Public Function Characters(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = 1) As TextRange
            If Start < 0 Then Return New TextRange(Store, Start0, Len)
            Return New TextRange(Store, Start0 + Start - 1, Math.Min(Length, Len - (Start - 1)))
        End Function

        ''' <summary>
        ''' WholeWords is accepted but never used here, so a match inside a longer word is still
        ''' returned, and Replace inherits this. PowerPoint honours WholeWords and skips such
        ''' matches.
        ''' </summary>
        Public Function Find(ByVal FindWhat As String, Optional ByVal After As Integer = 0, Optional ByVal MatchCase As MsoTriState = MsoTriState.msoFalse, Optional ByVal WholeWords As MsoTriState = MsoTriState.msoFalse) As TextRange
            Dim cmp As StringComparison = If(MatchCase = MsoTriState.msoFalse, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            Dim i As Integer = Text.IndexOf(FindWhat, Math.Min(After, Len), cmp)
            If i < 0 Then Return Nothing
            Return New TextRange(Store, Start0 + i, FindWhat.Length)
        End Function

        Public Function Replace(ByVal FindWhat As String, ByVal ReplaceWhat As String, Optional ByVal After As Integer = 0, Optional ByVal MatchCase As MsoTriState = MsoTriState.msoFalse, Optional ByVal WholeWords As MsoTriState = MsoTriState.msoFalse) As TextRange
            Dim found As TextRange = Find(FindWhat, After, MatchCase, WholeWords)
            If found Is Nothing Then Return Nothing
            found.Text = ReplaceWhat
            Return New TextRange(Store, found.Start0, If(ReplaceWhat, "").Length)
        End Function

        Public Function TrimText() As TextRange
            Dim t As String = Text
            Dim s As Integer = 0
            While s < t.Length AndAlso Char.IsWhiteSpace(t(s))
                s += 1
            End While
            Dim e As Integer = t.Length
            While e > s AndAlso Char.IsWhiteSpace(t(e - 1))
                e -= 1
            End While
            Return New TextRange(Store, Start0 + s, e - s)
        End Function

        Public Sub Delete()
            Store.Replace(Start0, Len, "")
        End Sub

        ''' <summary>
        ''' An empty body: nothing is selected in this stub, where PowerPoint would select the text
        ''' in its window.
        ''' </summary>
        Public Sub [Select]()
        End Sub

        ''' <summary>
        ''' An empty body: nothing reaches the clipboard in this stub, where PowerPoint copies the
        ''' text there.
        ''' </summary>
        Public Sub Copy()
        End Sub

        ''' <summary>
        ''' Each TextRange object gets its own fresh ActionSettings, and every property that hands
        ''' out a range builds a new one. Settings made through one range are therefore not seen
        ''' through the next, while PowerPoint keeps them on the text itself.
        ''' </summary>
        Public ReadOnly Property ActionSettings As New ActionSettings
    End Class

    ''' <summary>The font of a text range: read from its first character, set on all of them.</summary>
    Public Class Font
        Private ReadOnly _range As TextRange
        Friend Sub New(ByVal range As TextRange)
            _range = range
        End Sub
        Private Function First() As FontData
            Return _range.Store.FontAt(_range.Start0)
        End Function
        Private Sub Apply(ByVal a As Action(Of FontData))
            If _range.Store.Chars.Count = 0 Then a(_range.Store.DefaultFont)
            For i As Integer = _range.Start0 To _range.Start0 + _range.Len - 1
                a(_range.Store.Fonts(i))
            Next
        End Sub
        Private Function Tri(ByVal f As Func(Of FontData, Boolean)) As MsoTriState
            Dim any As Boolean = False, all As Boolean = True
            For i As Integer = _range.Start0 To _range.Start0 + _range.Len - 1
                If f(_range.Store.Fonts(i)) Then any = True Else all = False
            Next
            If _range.Len = 0 Then Return If(f(First()), MsoTriState.msoTrue, MsoTriState.msoFalse)
            If all Then Return MsoTriState.msoTrue
            If any Then Return MsoTriState.msoTriStateMixed
            Return MsoTriState.msoFalse
        End Function

        Public Property Name As String
            Get
                Return First().Name
            End Get
            Set(ByVal value As String)
                Apply(Sub(f) f.Name = value)
            End Set
        End Property
        Public Property Size As Single
            Get
                Return First().Size
            End Get
            Set(ByVal value As Single)
                Apply(Sub(f) f.Size = value)
            End Set
        End Property
        Public Property Bold As MsoTriState
            Get
                Return Tri(Function(f) f.Bold)
            End Get
            Set(ByVal value As MsoTriState)
                Apply(Sub(f) f.Bold = value <> MsoTriState.msoFalse)
            End Set
        End Property
        Public Property Italic As MsoTriState
            Get
                Return Tri(Function(f) f.Italic)
            End Get
            Set(ByVal value As MsoTriState)
                Apply(Sub(f) f.Italic = value <> MsoTriState.msoFalse)
            End Set
        End Property
        Public Property Underline As MsoTriState
            Get
                Return Tri(Function(f) f.Underline)
            End Get
            Set(ByVal value As MsoTriState)
                Apply(Sub(f) f.Underline = value <> MsoTriState.msoFalse)
            End Set
        End Property
        Public Property Shadow As MsoTriState
            Get
                Return Tri(Function(f) f.Shadow)
            End Get
            Set(ByVal value As MsoTriState)
                Apply(Sub(f) f.Shadow = value <> MsoTriState.msoFalse)
            End Set
        End Property
        Public Property Emboss As MsoTriState
            Get
                Return Tri(Function(f) f.Emboss)
            End Get
            Set(ByVal value As MsoTriState)
                Apply(Sub(f) f.Emboss = value <> MsoTriState.msoFalse)
            End Set
        End Property
        Public ReadOnly Property Color As ColorFormat
            Get
                Return New ColorFormat(Function() First().Color, Sub(v) Apply(Sub(f) f.Color = v))
            End Get
        End Property
    End Class

    ''' <summary>The format of the paragraphs a range touches: read from the first, set on all.</summary>
    Public Class ParagraphFormat
        Private ReadOnly _range As TextRange
        Friend Sub New(ByVal range As TextRange)
            _range = range
        End Sub
        Friend Function First() As ParaData
            Return _range.Store.Paras(_range.ParaIndexes()(0))
        End Function
        Friend Sub Apply(ByVal a As Action(Of ParaData))
            For Each i As Integer In _range.ParaIndexes()
                a(_range.Store.Paras(i))
            Next
        End Sub
        Public Property Alignment As PpParagraphAlignment
            Get
                Return First().Alignment
            End Get
            Set(ByVal value As PpParagraphAlignment)
                Apply(Sub(p) p.Alignment = value)
            End Set
        End Property
        Public Property SpaceBefore As Single
            Get
                Return First().SpaceBefore
            End Get
            Set(ByVal value As Single)
                Apply(Sub(p) p.SpaceBefore = value)
            End Set
        End Property
        Public Property SpaceAfter As Single
            Get
                Return First().SpaceAfter
            End Get
            Set(ByVal value As Single)
                Apply(Sub(p) p.SpaceAfter = value)
            End Set
        End Property
        Public Property SpaceWithin As Single
            Get
                Return First().SpaceWithin
            End Get
            Set(ByVal value As Single)
                Apply(Sub(p) p.SpaceWithin = value)
            End Set
        End Property
        Public ReadOnly Property Bullet As BulletFormat
            Get
                Return New BulletFormat(Me)
            End Get
        End Property
    End Class

    Public Class BulletFormat
        Private ReadOnly _format As ParagraphFormat
        Friend Sub New(ByVal format As ParagraphFormat)
            _format = format
        End Sub
        Public Property Visible As MsoTriState
            Get
                Return If(_format.First().BulletVisible, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                _format.Apply(Sub(p) p.BulletVisible = value <> MsoTriState.msoFalse)
            End Set
        End Property
        Public Property Type As PpBulletType
            Get
                Dim p As ParaData = _format.First()
                Return If(p.BulletVisible, If(p.BulletType = PpBulletType.ppBulletNone, PpBulletType.ppBulletUnnumbered, p.BulletType), PpBulletType.ppBulletNone)
            End Get
            Set(ByVal value As PpBulletType)
                _format.Apply(Sub(p)
                                  p.BulletType = value
                                  p.BulletVisible = value <> PpBulletType.ppBulletNone
                              End Sub)
            End Set
        End Property
        Public Property Character As Integer
            Get
                Return _format.First().BulletCharacter
            End Get
            Set(ByVal value As Integer)
                _format.Apply(Sub(p) p.BulletCharacter = value)
            End Set
        End Property
        Public Property Style As Integer
            Get
                Return _format.First().BulletStyle
            End Get
            Set(ByVal value As Integer)
                _format.Apply(Sub(p) p.BulletStyle = value)
            End Set
        End Property
        Public ReadOnly Property Font As BulletFont
            Get
                Return New BulletFont(_format)
            End Get
        End Property
    End Class

    Public Class BulletFont
        Private ReadOnly _format As ParagraphFormat
        Friend Sub New(ByVal format As ParagraphFormat)
            _format = format
        End Sub
        Public Property Name As String
            Get
                Return _format.First().BulletFontName
            End Get
            Set(ByVal value As String)
                _format.Apply(Sub(p) p.BulletFontName = value)
            End Set
        End Property
        Public ReadOnly Property Color As ColorFormat
            Get
                Return New ColorFormat(Function() _format.First().BulletColor, Sub(v) _format.Apply(Sub(p) p.BulletColor = v))
            End Get
        End Property
    End Class

    ''' <summary>A colour held somewhere else (font, fill, line, bullet).</summary>
    Public Class ColorFormat
        Private ReadOnly _get As Func(Of Integer)
        Private ReadOnly _set As Action(Of Integer)
        Friend Sub New(ByVal getter As Func(Of Integer), ByVal setter As Action(Of Integer))
            _get = getter
            _set = setter
        End Sub
        Friend Sub New()
            Dim v As Integer = 0
            _get = Function() v
            _set = Sub(x) v = x
        End Sub
        Public Property RGB As Integer
            Get
                Return _get()
            End Get
            Set(ByVal value As Integer)
                _set(value)
            End Set
        End Property
        ''' <summary>
        ''' These four are plain stored values in this stub: setting ObjectThemeColor, SchemeColor,
        ''' TintAndShade or Brightness never changes RGB. In PowerPoint, each of them recomputes the
        ''' colour that RGB then reports.
        ''' </summary>
        Public Property ObjectThemeColor As Integer
        Public Property SchemeColor As Integer
        Public Property TintAndShade As Single
        Public Property Brightness As Single
    End Class

    ' TextFrame2 / TextRange2: the same text read through the Office 2010 text model.
    Public Class TextFrame2
        Friend ReadOnly Store As TextStore
        Friend Sub New(ByVal store As TextStore)
            Me.Store = store
        End Sub
        Public ReadOnly Property TextRange As TextRange2
            Get
                Return New PptTextRange2(Store, 0, Store.Chars.Count)
            End Get
        End Property
        Public ReadOnly Property HasText As MsoTriState
            Get
                Return If(Store.Chars.Count > 0, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property
        Public ReadOnly Property ThreeD As ThreeDFormat
            Get
                Return Store.TextThreeD
            End Get
        End Property
    End Class

    Friend Class PptTextRange2
        Inherits TextRange2
        Private ReadOnly _range As TextRange
        Friend Sub New(ByVal store As TextStore, ByVal start As Integer, ByVal length As Integer)
            _range = New TextRange(store, start, length)
        End Sub
        Private Sub New(ByVal range As TextRange)
            _range = range
        End Sub
        Public Overrides Property Text As String
            Get
                Return _range.Text
            End Get
            Set(ByVal value As String)
                _range.Text = value
            End Set
        End Property
        Public Overrides ReadOnly Property Length As Integer
            Get
                Return _range.Length
            End Get
        End Property
        Public Overrides ReadOnly Property Start As Integer
            Get
                Return _range.Start
            End Get
        End Property
        Public Overrides Function Paragraphs(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange2
            Return New PptTextRange2(_range.Paragraphs(Start, If(Length < 0, 1, Length)))
        End Function
        Public Overrides Function Words(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange2
            Return New PptTextRange2(_range.Words(Start, If(Length < 0, 1, Length)))
        End Function
        Public Overrides Function Characters(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange2
            Return New PptTextRange2(_range.Characters(Start, If(Length < 0, 1, Length)))
        End Function
        Public Overrides Function Find(ByVal FindWhat As String, Optional ByVal After As Integer = 0, Optional ByVal MatchCase As MsoTriState = MsoTriState.msoFalse, Optional ByVal WholeWords As MsoTriState = MsoTriState.msoFalse) As TextRange2
            Dim r As TextRange = _range.Find(FindWhat, After, MatchCase, WholeWords)
            Return If(r Is Nothing, Nothing, New PptTextRange2(r))
        End Function
        ''' <summary>
        ''' Only the first paragraph the range touches is read and written through this
        ''' ParagraphFormat2. PowerPoint applies indent changes to every paragraph in the range.
        ''' </summary>
        Public Overrides ReadOnly Property ParagraphFormat As ParagraphFormat2
            Get
                Dim p As ParaData = _range.Store.Paras(_range.ParaIndexes()(0))
                Return New ParagraphFormat2(Function() p.LeftIndent, Sub(v) p.LeftIndent = v,
                                            Function() p.FirstLineIndent, Sub(v) p.FirstLineIndent = v, p.Tabs)
            End Get
        End Property
        Public Overrides ReadOnly Property Font As Font2
            Get
                Dim r As TextRange = _range
                Dim f As Font = r.Font
                Dim first As Func(Of FontData) = Function() r.Store.FontAt(r.Start0)
                Dim apply As Action(Of Action(Of FontData)) = Sub(a)
                                                                 If r.Store.Chars.Count = 0 Then a(r.Store.DefaultFont)
                                                                 For i As Integer = r.Start0 To r.Start0 + r.Len - 1
                                                                     a(r.Store.Fonts(i))
                                                                 Next
                                                             End Sub
                Return New Font2(New StandInValue(Of String)(Function() f.Name, Sub(v) f.Name = v),
                                 New StandInValue(Of Single)(Function() f.Size, Sub(v) f.Size = v),
                                 New StandInValue(Of MsoTriState)(Function() f.Bold, Sub(v) f.Bold = v),
                                 New StandInValue(Of MsoTriState)(Function() f.Italic, Sub(v) f.Italic = v),
                                 New StandInValue(Of Single)(Function() first().Kerning, Sub(v) apply(Sub(d) d.Kerning = v)),
                                 New StandInValue(Of MsoTextUnderlineType)(Function() first().UnderlineStyle, Sub(v) apply(Sub(d)
                                                                                                                             d.UnderlineStyle = v
                                                                                                                             d.Underline = v <> MsoTextUnderlineType.msoNoUnderline
                                                                                                                         End Sub)),
                                 New Microsoft.Office.Core.ShadowFormat(New StandInValue(Of MsoTriState)(Function() f.Shadow, Sub(v) f.Shadow = v),
                                                   New StandInValue(Of MsoShadowStyle)(Function() first().ShadowStyle, Sub(v) apply(Sub(d) d.ShadowStyle = v)),
                                                   New StandInValue(Of Single)(Function() first().ShadowOffsetX, Sub(v) apply(Sub(d) d.ShadowOffsetX = v)),
                                                   New StandInValue(Of Single)(Function() first().ShadowOffsetY, Sub(v) apply(Sub(d) d.ShadowOffsetY = v))),
                                 New Microsoft.Office.Core.FillFormat(New StandInValue(Of Integer)(Function() first().Color, Sub(v) apply(Sub(d) d.Color = v))))
            End Get
        End Property
        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _range.Count
            End Get
        End Property
        Public Overrides Function Lines(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange2
            Return New PptTextRange2(_range.Lines(Start, If(Length < 0, 1, Length)))
        End Function
    End Class

End Namespace
