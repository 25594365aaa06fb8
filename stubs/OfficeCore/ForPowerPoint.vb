' Stand-in for Microsoft Office (Office shared library, Microsoft.Office.Core): not the real product; only the members this project calls.
' The Office 2010 text model (TextRange2 and its formats) as the PowerPoint stand-in hands it out:
' the PowerPoint stand-in derives TextRange2 over its own text.
Namespace Microsoft.Office.Core

    Public MustInherit Class TextRange2
        Public MustOverride Property Text As String
        Public MustOverride ReadOnly Property Length As Integer
        Public MustOverride ReadOnly Property Start As Integer
        Public MustOverride Function Paragraphs(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange2
        Public MustOverride Function Words(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange2
        Public MustOverride Function Characters(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange2
        Public MustOverride Function Find(ByVal FindWhat As String, Optional ByVal After As Integer = 0, Optional ByVal MatchCase As MsoTriState = MsoTriState.msoFalse, Optional ByVal WholeWords As MsoTriState = MsoTriState.msoFalse) As TextRange2
        Public MustOverride ReadOnly Property ParagraphFormat As ParagraphFormat2
        Public MustOverride ReadOnly Property Font As Font2
        Public MustOverride ReadOnly Property Count As Integer
        Public MustOverride Function Lines(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange2
    End Class

    Public Class ParagraphFormat2
        Private ReadOnly _getLeft As Func(Of Single), _setLeft As Action(Of Single)
        Private ReadOnly _getFirst As Func(Of Single), _setFirst As Action(Of Single)
        Private ReadOnly _tabs As List(Of Single)

        Public Sub New(ByVal getLeft As Func(Of Single), ByVal setLeft As Action(Of Single), ByVal getFirst As Func(Of Single), ByVal setFirst As Action(Of Single), ByVal tabs As List(Of Single))
            _getLeft = getLeft : _setLeft = setLeft : _getFirst = getFirst : _setFirst = setFirst : _tabs = tabs
        End Sub

        Public Property LeftIndent As Single
            Get
                Return _getLeft()
            End Get
            Set(ByVal value As Single)
                _setLeft(value)
            End Set
        End Property

        Public Property FirstLineIndent As Single
            Get
                Return _getFirst()
            End Get
            Set(ByVal value As Single)
                _setFirst(value)
            End Set
        End Property

        Public ReadOnly Property TabStops As TabStops2
            Get
                Return New TabStops2(_tabs)
            End Get
        End Property

        ''' <summary>
        ''' IndentLevel is kept only in this object and does not pass through the owner's text the
        ''' way the indents do; in PowerPoint it is the level of the paragraph itself.
        ''' </summary>
        Public Property IndentLevel As Integer = 1
    End Class

    Public Class TabStops2
        Private ReadOnly _tabs As List(Of Single)
        Public Sub New(ByVal tabs As List(Of Single))
            _tabs = tabs
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _tabs.Count
            End Get
        End Property
        Public Function Add(ByVal Type As MsoTabStopType, ByVal Position As Single) As TabStop2
            ' The Type argument is dropped, and the stop is appended after the others without
            ' being placed by its position; every stop then reads back as a left tab.
            _tabs.Add(Position)
            Return New TabStop2(Position)
        End Function
        Default Public ReadOnly Property Item(ByVal Index As Object) As TabStop2
            Get
                Return New TabStop2(_tabs(CInt(Index) - 1))
            End Get
        End Property
    End Class

    Public Class TabStop2
        Public Sub New(ByVal position As Single)
            Me.Position = position
        End Sub
        Public ReadOnly Property Position As Single
        Public ReadOnly Property Type As MsoTabStopType
            Get
                ' Every stop reports a left tab here, whatever type it was added with; in Office,
                ' a stop keeps its own type.
                Return MsoTabStopType.msoTabStopLeft
            End Get
        End Property
    End Class

    ''' <summary>A value held by the application that hands the object out: read and written through it.</summary>
    Public NotInheritable Class StandInValue(Of T)
        Private ReadOnly _get As Func(Of T)
        Private ReadOnly _set As Action(Of T)
        Public Sub New(ByVal getter As Func(Of T), ByVal setter As Action(Of T))
            _get = getter
            _set = setter
        End Sub
        Public Property Value As T
            Get
                Return _get()
            End Get
            Set(ByVal v As T)
                _set(v)
            End Set
        End Property
    End Class

    Public Class Font2
        Private ReadOnly _name As StandInValue(Of String), _size As StandInValue(Of Single)
        Private ReadOnly _bold As StandInValue(Of MsoTriState), _italic As StandInValue(Of MsoTriState)
        Private ReadOnly _kerning As StandInValue(Of Single), _underline As StandInValue(Of MsoTextUnderlineType)

        Public Sub New(ByVal name As StandInValue(Of String), ByVal size As StandInValue(Of Single), ByVal bold As StandInValue(Of MsoTriState), ByVal italic As StandInValue(Of MsoTriState),
                       ByVal kerning As StandInValue(Of Single), ByVal underline As StandInValue(Of MsoTextUnderlineType), ByVal shadow As ShadowFormat, ByVal fill As FillFormat)
            _name = name : _size = size : _bold = bold : _italic = italic : _kerning = kerning : _underline = underline
            Me.Shadow = shadow
            Me.Fill = fill
        End Sub

        Public ReadOnly Property Shadow As ShadowFormat
        Public ReadOnly Property Fill As FillFormat

        Public Property Name As String
            Get
                Return _name.Value
            End Get
            Set(ByVal value As String)
                _name.Value = value
            End Set
        End Property
        Public Property Size As Single
            Get
                Return _size.Value
            End Get
            Set(ByVal value As Single)
                _size.Value = value
            End Set
        End Property
        Public Property Bold As MsoTriState
            Get
                Return _bold.Value
            End Get
            Set(ByVal value As MsoTriState)
                _bold.Value = value
            End Set
        End Property
        Public Property Italic As MsoTriState
            Get
                Return _italic.Value
            End Get
            Set(ByVal value As MsoTriState)
                _italic.Value = value
            End Set
        End Property
        Public Property Kerning As Single
            Get
                Return _kerning.Value
            End Get
            Set(ByVal value As Single)
                _kerning.Value = value
            End Set
        End Property
        Public Property UnderlineStyle As MsoTextUnderlineType
            Get
                Return _underline.Value
            End Get
            Set(ByVal value As MsoTextUnderlineType)
                _underline.Value = value
            End Set
        End Property
    End Class

    ''' <summary>The shadow of text (Font2.Shadow).</summary>
    Public Class ShadowFormat
        Private ReadOnly _visible As StandInValue(Of MsoTriState), _style As StandInValue(Of MsoShadowStyle)
        Private ReadOnly _x As StandInValue(Of Single), _y As StandInValue(Of Single)
        Public Sub New(ByVal visible As StandInValue(Of MsoTriState), ByVal style As StandInValue(Of MsoShadowStyle), ByVal offsetX As StandInValue(Of Single), ByVal offsetY As StandInValue(Of Single))
            _visible = visible : _style = style : _x = offsetX : _y = offsetY
        End Sub
        Public Property Visible As MsoTriState
            Get
                Return _visible.Value
            End Get
            Set(ByVal value As MsoTriState)
                _visible.Value = value
            End Set
        End Property
        Public Property Style As MsoShadowStyle
            Get
                Return _style.Value
            End Get
            Set(ByVal value As MsoShadowStyle)
                _style.Value = value
            End Set
        End Property
        Public Property OffsetX As Single
            Get
                Return _x.Value
            End Get
            Set(ByVal value As Single)
                _x.Value = value
            End Set
        End Property
        Public Property OffsetY As Single
            Get
                Return _y.Value
            End Get
            Set(ByVal value As Single)
                _y.Value = value
            End Set
        End Property
    End Class

    ''' <summary>The fill of text (Font2.Fill): its fore colour.</summary>
    Public Class FillFormat
        Public Sub New(ByVal rgb As StandInValue(Of Integer))
            ForeColor = New ColorFormat(rgb)
        End Sub
        Public ReadOnly Property ForeColor As ColorFormat
    End Class

    Public Class ColorFormat
        Private ReadOnly _rgb As StandInValue(Of Integer)
        Public Sub New(ByVal rgb As StandInValue(Of Integer))
            _rgb = rgb
        End Sub
        Public Property RGB As Integer
            Get
                Return _rgb.Value
            End Get
            Set(ByVal value As Integer)
                _rgb.Value = value
            End Set
        End Property
    End Class

    ''' <summary>The digital signatures of a document.</summary>
    Public Class SignatureSet
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of Signature)
        ''' <summary>
        ''' ShowSignaturesPane is only stored here and shows nothing; in Office, setting it shows or
        ''' hides the signatures pane.
        ''' </summary>
        Public Property ShowSignaturesPane As Boolean
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal iSig As Integer) As Signature
            Get
                Return Items(iSig - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' The loop runs over a copy of the list, so a Signature.Delete inside a For Each over
            ' the set does not disturb it.
            Return New List(Of Signature)(Items).GetEnumerator()
        End Function
    End Class

    Public Class Signature
        Private ReadOnly _set As SignatureSet
        Friend Sub New(ByVal owner As SignatureSet)
            _set = owner
        End Sub
        Public Sub Delete()
            _set.Items.Remove(Me)
        End Sub
    End Class

End Namespace
