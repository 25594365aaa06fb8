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
        Public Function Add(ByVal Type As MsoTabStopType, ByVal Position As Single) As Object
            _tabs.Add(Position)
            Return Nothing
        End Function
    End Class

    Public Class Font2
        Private ReadOnly _gn As Func(Of String), _sn As Action(Of String)
        Private ReadOnly _gs As Func(Of Single), _ss As Action(Of Single)
        Private ReadOnly _gb As Func(Of MsoTriState), _sb As Action(Of MsoTriState)
        Private ReadOnly _gi As Func(Of MsoTriState), _si As Action(Of MsoTriState)

        Public Sub New(ByVal gn As Func(Of String), ByVal sn As Action(Of String), ByVal gs As Func(Of Single), ByVal ss As Action(Of Single),
                       ByVal gb As Func(Of MsoTriState), ByVal sb As Action(Of MsoTriState), ByVal gi As Func(Of MsoTriState), ByVal si As Action(Of MsoTriState))
            _gn = gn : _sn = sn : _gs = gs : _ss = ss : _gb = gb : _sb = sb : _gi = gi : _si = si
        End Sub

        Public Property Name As String
            Get
                Return _gn()
            End Get
            Set(ByVal value As String)
                _sn(value)
            End Set
        End Property
        Public Property Size As Single
            Get
                Return _gs()
            End Get
            Set(ByVal value As Single)
                _ss(value)
            End Set
        End Property
        Public Property Bold As MsoTriState
            Get
                Return _gb()
            End Get
            Set(ByVal value As MsoTriState)
                _sb(value)
            End Set
        End Property
        Public Property Italic As MsoTriState
            Get
                Return _gi()
            End Get
            Set(ByVal value As MsoTriState)
                _si(value)
            End Set
        End Property
    End Class

End Namespace
