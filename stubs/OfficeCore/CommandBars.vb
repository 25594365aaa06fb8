' Stand-in for Microsoft Office (Office shared library, Microsoft.Office.Core): not the real product; only the members this project calls.
' Command bars and ribbon commands of a stand-in application. The application that owns them handles
' MsoExecuted / ControlExecuted to do what the command does in its own in-memory state.
Imports System.Reflection

Namespace Microsoft.Office.Core

    Public Class _CommandBars
        Implements IEnumerable

        Private ReadOnly _bars As New List(Of CommandBar)
        Private ReadOnly _pressed As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>A ribbon command was run by ExecuteMso.</summary>
        Public Event MsoExecuted(ByVal idMso As String)
        ''' <summary>A control of these bars was run by its Execute.</summary>
        Public Event ControlExecuted(ByVal control As CommandBarControl)

        ''' <summary>Runs a ribbon command; a toggle command flips its pressed state.</summary>
        Public Sub ExecuteMso(ByVal idMso As String)
            ' Every id gets its pressed state flipped here, whether or not it names a toggle
            ' command, and nothing else happens unless the owner handles MsoExecuted; in Office,
            ' ExecuteMso runs the built-in command itself.
            _pressed(idMso) = Not GetPressedMso(idMso)
            RaiseEvent MsoExecuted(idMso)
        End Sub

        Public Function GetPressedMso(ByVal idMso As String) As Boolean
            Dim pressed As Boolean
            Return _pressed.TryGetValue(idMso, pressed) AndAlso pressed
        End Function

        Public Function GetEnabledMso(ByVal idMso As String) As Boolean
            ' This stub always answers True, for any id; Office returns whether that command is
            ' enabled at that moment.
            Return True
        End Function

        ''' <summary>First control, in any bar and at any depth, whose Id (and Tag, when given) matches; Nothing if none.</summary>
        Public Function FindControl(Optional ByVal [Type] As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Tag As Object = Nothing, Optional ByVal Visible As Object = Nothing, Optional ByVal Recursive As Object = Nothing) As CommandBarControl
            ' Type, Visible and Recursive are ignored, and the search always goes down into
            ' popups; in Office, Type narrows the match and popups are searched only when
            ' Recursive is True.
            For Each bar As CommandBar In _bars
                Dim found As CommandBarControl = bar.Controls.Find(Given(Id), Given(Tag))
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Private Shared Function Given(ByVal value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is Missing Then Return Nothing
            Return value
        End Function

        Public Function Add(Optional ByVal Name As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal MenuBar As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBar
            Dim bar As New CommandBar(Me, Given(Name))
            _bars.Add(bar)
            Return bar
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _bars.Count
            End Get
        End Property

        ''' <summary>A bar by its 1-based index or its name.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                ' An unknown name gives Nothing here, and the match ignores case; in Office,
                ' asking for a bar that does not exist raises an error.
                If TypeOf Index Is String Then Return _bars.Find(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return _bars(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _bars.GetEnumerator()
        End Function

        Friend Sub OnControlExecuted(ByVal control As CommandBarControl)
            RaiseEvent ControlExecuted(control)
        End Sub

    End Class

    Public Class CommandBars
        Inherits _CommandBars
    End Class

    Public Class CommandBar

        Private ReadOnly _owner As _CommandBars

        Friend Sub New(ByVal owner As _CommandBars, ByVal name As Object)
            _owner = owner
            Me.Name = If(name Is Nothing, "", CStr(name))
            Controls = New CommandBarControls(owner, Nothing)
        End Sub

        Public Property Name As String
        Public Property Id As Integer
        Public Property Visible As Boolean = True
        Public ReadOnly Property Controls As CommandBarControls

    End Class

    Public Class CommandBarControls
        Implements IEnumerable

        Private ReadOnly _owner As _CommandBars
        Private ReadOnly _parent As CommandBarControl
        Private ReadOnly _items As New List(Of CommandBarControl)

        Friend Sub New(ByVal owner As _CommandBars, ByVal parent As CommandBarControl)
            _owner = owner
            _parent = parent
        End Sub

        ''' <summary>Adds a button, or a popup when Type is 10 (a menu).</summary>
        Public Function Add(Optional ByVal [Type] As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarControl
            Dim control As CommandBarControl
            If [Type] IsNot Nothing AndAlso Not TypeOf [Type] Is Missing AndAlso CInt([Type]) = 10 Then
                control = New CommandBarPopup()
            Else
                control = New CommandBarControl()
            End If
            If Id IsNot Nothing AndAlso Not TypeOf Id Is Missing Then control.Id = CInt(Id)
            ' Before is ignored, so the new control always goes at the end of the list, and
            ' Parameter and Temporary are dropped; in Office, Before places the control ahead of
            ' the control at that position.
            control.Attach(_owner, Me)
            _items.Add(control)
            Return control
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>A control by its 1-based index or its caption.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBarControl
            Get
                ' An unknown caption gives Nothing here, where Office raises an error.
                If TypeOf Index Is String Then Return _items.Find(Function(c) String.Equals(c.Caption, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return _items(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Friend Sub Remove(ByVal control As CommandBarControl)
            _items.Remove(control)
        End Sub

        Friend Function Find(ByVal id As Object, ByVal tag As Object) As CommandBarControl
            For Each control As CommandBarControl In _items
                If (id Is Nothing OrElse control.Id = CInt(id)) AndAlso (tag Is Nothing OrElse control.Tag = CStr(tag)) Then Return control
                Dim popup As CommandBarPopup = TryCast(control, CommandBarPopup)
                If popup IsNot Nothing Then
                    Dim found As CommandBarControl = popup.Controls.Find(id, tag)
                    If found IsNot Nothing Then Return found
                End If
            Next
            Return Nothing
        End Function

    End Class

    Public Class CommandBarControl

        Private _owner As _CommandBars
        Private _container As CommandBarControls
        Private _accState As Object = 0

        Public Property Id As Integer
        Public Property Caption As String = ""
        Public Property Tag As String = ""
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True

        ''' <summary>The accessible state flags of the control (checked, focusable...).</summary>
        Public Property accState(Optional ByVal varChild As Object = Nothing) As Object
            Get
                Return _accState
            End Get
            Set(ByVal value As Object)
                _accState = value
            End Set
        End Property

        Friend Overridable Sub Attach(ByVal owner As _CommandBars, ByVal container As CommandBarControls)
            _owner = owner
            _container = container
        End Sub

        ''' <summary>Runs the control: the application that owns the bars does what it does.</summary>
        Public Sub Execute()
            If _owner IsNot Nothing Then _owner.OnControlExecuted(Me)
        End Sub

        Public Sub Delete(Optional ByVal Temporary As Object = Nothing)
            If _container IsNot Nothing Then _container.Remove(Me)
            _container = Nothing
        End Sub

    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl

        Private _controls As CommandBarControls

        Public ReadOnly Property Controls As CommandBarControls
            Get
                Return _controls
            End Get
        End Property

        Friend Overrides Sub Attach(ByVal owner As _CommandBars, ByVal container As CommandBarControls)
            MyBase.Attach(owner, container)
            _controls = New CommandBarControls(owner, Me)
        End Sub

    End Class

End Namespace
