' Stand-in for Microsoft Office (Access object model with DAO): not the real product; only the members this project calls.
' Forms, reports and datasheets open in a window: their sections, controls, group levels and
' pivot-table view. A form or report works on its saved node (its design); a table or query
' datasheet shows one text box per field, whose column layout is kept with the field.
Imports System.Collections
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Access

    ''' <summary>A named value of a form, report, section or control.</summary>
    Public Class AccessProperty
        Private ReadOnly _owner As Node
        Private ReadOnly _name As String
        Friend Sub New(ByVal owner As Node, ByVal name As String)
            _owner = owner
            _name = name
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public Property Value As Object
            Get
                Return _owner.GetValue(_name, "")
            End Get
            Set(value As Object)
                _owner.SetValue(_name, value)
            End Set
        End Property
    End Class

    Public Class Properties
        Implements IEnumerable
        Private ReadOnly _owner As Node
        Friend Sub New(ByVal owner As Node)
            _owner = owner
        End Sub
        ''' <summary>
        ''' Count and enumeration follow only the node's own list of names. Access's Properties
        ''' collection holds every built-in property of the object.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return _owner.Order.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As AccessProperty
            Get
                ' Any name gives a property here, and a name the node lacks reads as an empty
                ' string. Access raises an error for a property name the object does not have.
                If TypeOf Index Is String Then Return New AccessProperty(_owner, CStr(Index))
                Return New AccessProperty(_owner, _owner.Order(CInt(Index)))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _owner.Order.ConvertAll(Function(n) New AccessProperty(_owner, n)).GetEnumerator()
        End Function
    End Class

    ''' <summary>A form, or the datasheet of a table or query, open in a window.</summary>
    Public Class _Form3
        Friend ReadOnly Open As OpenObject
        Friend Sub New(ByVal open As OpenObject)
            Me.Open = open
        End Sub

        Friend ReadOnly Property Node As Node
            Get
                Return Open.Node
            End Get
        End Property

        Friend ReadOnly Property IsDatasheet As Boolean
            Get
                Return Open.Type = AcObjectType.acTable OrElse Open.Type = AcObjectType.acQuery
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Node.Name
            End Get
        End Property

        Public ReadOnly Property Properties As Properties
            Get
                Return New Properties(Node)
            End Get
        End Property

        Public ReadOnly Property CurrentView As Integer
            Get
                Return Open.View
            End Get
        End Property

        ''' <summary>The number of controls.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return Controls.Count
            End Get
        End Property

        Public Property RecordSource As String
            Get
                Return Node.Str("RecordSource")
            End Get
            Set(value As String)
                Node.SetValue("RecordSource", value)
            End Set
        End Property

        Public Property Caption As String
            Get
                Return Node.Str("Caption")
            End Get
            Set(value As String)
                Node.SetValue("Caption", value)
            End Set
        End Property

        Public Property DefaultView As Byte
            Get
                Return CByte(Node.Int("DefaultView"))
            End Get
            Set(value As Byte)
                Node.SetValue("DefaultView", value)
            End Set
        End Property

        ''' <summary>The controls: the form's (all sections), or one text box per field of a datasheet.</summary>
        Public ReadOnly Property Controls As Controls
            Get
                If IsDatasheet Then
                    Dim fields As List(Of Node) = If(Node.Kind = "Query", Dao.Sql.SelectFields(Node.Root, Node.Str("SQL")), Node.Items("Field"))
                    Return New Controls(fields, Me)
                End If
                Dim all As New List(Of Node)
                For Each section As Node In Node.Items("Section")
                    all.AddRange(section.Items("Control"))
                Next
                Return New Controls(all, Me)
            End Get
        End Property

        Public ReadOnly Property Section(ByVal Index As Object) As Section
            Get
                Dim found As Node = Nothing
                For Each s As Node In Node.Items("Section")
                    If (TypeOf Index Is String AndAlso String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase)) OrElse (Not TypeOf Index Is String AndAlso s.Int("Index", -1) = CInt(Index)) Then found = s
                Next
                If found Is Nothing Then Throw New COMException("The section number you entered is invalid.", &H800A0839)
                Return New Section(found, Me)
            End Get
        End Property

        Public ReadOnly Property Dirty As Boolean
            Get
                Return Open.Window.Bool("Dirty")
            End Get
        End Property

        Public ReadOnly Property NewRecord As Integer
            Get
                Return Open.Window.Int("NewRecord")
            End Get
        End Property

#Region "Window state (datasheet)"
        Public Property SelTop As Integer
            Get
                Return Open.Window.Int("SelTop", 1)
            End Get
            Set(value As Integer)
                Open.Window.SetValue("SelTop", value)
                Open.Window.SetValue("CurrentRecord", value)
            End Set
        End Property

        Public Property CurrentRecord As Integer
            Get
                Return Open.Window.Int("CurrentRecord", 1)
            End Get
            Set(value As Integer)
                Open.Window.SetValue("CurrentRecord", value)
            End Set
        End Property

        Public Property OrderBy As String
            Get
                Return Node.Str("OrderBy")
            End Get
            Set(value As String)
                Node.SetValue("OrderBy", value)
            End Set
        End Property

        Public Property OrderByOn As Boolean
            Get
                Return Node.Bool("OrderByOn")
            End Get
            Set(value As Boolean)
                Node.SetValue("OrderByOn", value)
            End Set
        End Property

        Public Property Filter As String
            Get
                Return Node.Str("Filter")
            End Get
            Set(value As String)
                Node.SetValue("Filter", value)
            End Set
        End Property

        Public Property FilterOn As Boolean
            Get
                Return Node.Bool("FilterOn")
            End Get
            Set(value As Boolean)
                Node.SetValue("FilterOn", value)
            End Set
        End Property

        ''' <summary>The control of the active field of the datasheet.</summary>
        Public ReadOnly Property ActiveControl As Control
            Get
                ' With no active field recorded, this stub returns the first column. Access raises
                ' an error when no control has the focus.
                Dim name As String = Open.Window.Str("ActiveField")
                Dim all As Controls = Controls
                If name = "" Then Return all(0)
                Return all(name)
            End Get
        End Property

        ''' <summary>The pivot-table view of the datasheet (its layout is kept with the table or query).</summary>
        Public ReadOnly Property PivotTable As Object
            Get
                Return New PivotTable(Node)
            End Get
        End Property
#End Region
    End Class

    Public Class Form
        Inherits _Form3
        Friend Sub New(ByVal open As OpenObject)
            MyBase.New(open)
        End Sub
    End Class

    ''' <summary>A report open in a window.</summary>
    Public Class _Report3
        Inherits Form
        ''' <summary>
        ''' Report derives from Form here, so a report passes a TypeOf test for Form and carries
        ''' every form member. In Access, Report and Form are separate classes.
        ''' </summary>
        Friend Sub New(ByVal open As OpenObject)
            MyBase.New(open)
        End Sub

        ''' <summary>The page set-up bytes (margins, in twips, as DEVMODE-like PRTMIP values); kept with the report.</summary>
        Public Property PrtMip As Object
            Get
                Return Node.GetValue("PrtMip")
            End Get
            Set(value As Object)
                Node.SetValue("PrtMip", value)
            End Set
        End Property

        Public Property FilterOnLoad As Boolean
            Get
                Return Node.Bool("FilterOnLoad")
            End Get
            Set(value As Boolean)
                Node.SetValue("FilterOnLoad", value)
            End Set
        End Property

        Public ReadOnly Property GroupLevel(ByVal Index As Integer) As GroupLevel
            Get
                Dim levels As List(Of Node) = Node.Items("GroupLevel")
                If Index < 0 OrElse Index >= levels.Count Then Throw New COMException("The number you used to refer to the group level is invalid.", &H800A0874)
                Return New GroupLevel(levels(Index))
            End Get
        End Property
    End Class

    Public Class Report
        Inherits _Report3
        Friend Sub New(ByVal open As OpenObject)
            MyBase.New(open)
        End Sub
    End Class

    Public Class GroupLevel
        Friend ReadOnly Node As Node
        Friend Sub New(ByVal node As Node)
            Me.Node = node
        End Sub
        Public Property ControlSource As String
            Get
                Return Node.Str("ControlSource")
            End Get
            Set(value As String)
                Node.SetValue("ControlSource", value)
            End Set
        End Property
        Public Property GroupHeader As Boolean
            Get
                Return Node.Bool("GroupHeader")
            End Get
            Set(value As Boolean)
                Node.SetValue("GroupHeader", value)
            End Set
        End Property
        Public Property GroupFooter As Boolean
            Get
                Return Node.Bool("GroupFooter")
            End Get
            Set(value As Boolean)
                Node.SetValue("GroupFooter", value)
            End Set
        End Property
        Public Property SortOrder As Boolean
            Get
                Return Node.Bool("SortOrder")
            End Get
            Set(value As Boolean)
                Node.SetValue("SortOrder", value)
            End Set
        End Property
        Public Property GroupOn As Short
            Get
                Return CShort(Node.Int("GroupOn"))
            End Get
            Set(value As Short)
                Node.SetValue("GroupOn", value)
            End Set
        End Property
    End Class

    ''' <summary>A section of a form or report (detail, headers, footers, group levels).</summary>
    Public Class Section
        Friend ReadOnly Node As Node
        Private ReadOnly _form As Form
        Friend Sub New(ByVal node As Node, ByVal form As Form)
            Me.Node = node
            _form = form
        End Sub
        Public Property ForceNewPage As Byte
            Get
                Return CByte(Node.Int("ForceNewPage"))
            End Get
            Set(value As Byte)
                Node.SetValue("ForceNewPage", value)
            End Set
        End Property
        Public Property InSelection As Boolean
            Get
                Return Node.Bool("InSelection")
            End Get
            Set(value As Boolean)
                Node.SetValue("InSelection", value)
            End Set
        End Property
        Public Property Name As String
            Get
                Return Node.Name
            End Get
            Set(value As String)
                Node.Name = value
            End Set
        End Property
        Public ReadOnly Property Controls As Controls
            Get
                Return New Controls(Node.Items("Control"), _form)
            End Get
        End Property
        Public Property Visible As Boolean
            Get
                Return Node.Bool("Visible", True)
            End Get
            Set(value As Boolean)
                Node.SetValue("Visible", value)
            End Set
        End Property
        Public Property Height As Integer
            Get
                Return Node.Int("Height")
            End Get
            Set(value As Integer)
                Node.SetValue("Height", value)
            End Set
        End Property
        Public ReadOnly Property Properties As Properties
            Get
                Return New Properties(Node)
            End Get
        End Property
    End Class

    Public Class Controls
        Implements IEnumerable
        Private ReadOnly _nodes As List(Of Node)
        Private ReadOnly _form As Form
        Friend Sub New(ByVal nodes As List(Of Node), ByVal form As Form)
            _nodes = nodes
            _form = form
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _nodes.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As Control
            Get
                Dim found As Node
                If TypeOf Index Is String Then
                    found = _nodes.Find(Function(n) String.Equals(n.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("The control '" & CStr(Index) & "' could not be found.", &H800A09F5)
                Else
                    ' An index outside the list raises the list's own ArgumentOutOfRangeException
                    ' here. Access raises a COM error for a control number it does not have.
                    found = _nodes(CInt(Index))
                End If
                Return Control.Wrap(found, _form)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _nodes.ConvertAll(Function(n) Control.Wrap(n, _form)).GetEnumerator()
        End Function
    End Class

    ''' <summary>A control of a form or report (ControlType says which), or a field column of a datasheet.</summary>
    Public Class Control
        Friend ReadOnly Node As Node
        Friend ReadOnly Form As Form
        Friend Sub New(ByVal node As Node, ByVal form As Form)
            Me.Node = node
            Me.Form = form
        End Sub

        Friend Shared Function Wrap(ByVal node As Node, ByVal form As Form) As Control
            If node.Kind = "Field" Then Return New TextBox(node, form)
            ' Rectangles, images, command buttons, check boxes, list boxes and bound object frames
            ' fall through to a plain Control in this stub, while Access gives each its own
            ' control class. A node with no ControlType is treated as a text box.
            Select Case CType(node.Int("ControlType", AcControlType.acTextBox), AcControlType)
                Case AcControlType.acLabel : Return New Label(node, form)
                Case AcControlType.acLine : Return New Line(node, form)
                Case AcControlType.acComboBox : Return New ComboBox(node, form)
                Case AcControlType.acOptionGroup : Return New OptionGroup(node, form)
                Case AcControlType.acOptionButton : Return New OptionButton(node, form)
                Case AcControlType.acTextBox : Return New TextBox(node, form)
                Case AcControlType.acSubform : Return New SubForm(node, form)
            End Select
            Return New Control(node, form)
        End Function

        ''' <summary>
        ''' Every control here exposes all the properties below, whatever its type. In Access,
        ''' reading a property that a control type lacks, such as ControlSource on a label, raises
        ''' an error.
        ''' </summary>
        Public Property Name As String
            Get
                Return Node.Name
            End Get
            Set(value As String)
                Node.Name = value
            End Set
        End Property
        Public ReadOnly Property ControlType As Byte
            Get
                If Node.Kind = "Field" Then Return AcControlType.acTextBox
                Return CByte(Node.Int("ControlType", AcControlType.acTextBox))
            End Get
        End Property
        Public ReadOnly Property Properties As Properties
            Get
                Return New Properties(Node)
            End Get
        End Property
        ''' <summary>The section holding the control.</summary>
        Public ReadOnly Property Section As Integer
            Get
                Return If(Node.Parent Is Nothing, 0, Node.Parent.Int("Index"))
            End Get
        End Property
        Public ReadOnly Property Controls As Controls
            Get
                Return New Controls(Node.Items("Control"), Form)
            End Get
        End Property
        Public Property ControlSource As String
            Get
                Return If(Node.Kind = "Field", Node.Name, Node.Str("ControlSource"))
            End Get
            Set(value As String)
                Node.SetValue("ControlSource", value)
            End Set
        End Property
        Public Property Caption As String
            Get
                Return Node.Str("Caption")
            End Get
            Set(value As String)
                Node.SetValue("Caption", value)
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return Node.Bool("Visible", True)
            End Get
            Set(value As Boolean)
                Node.SetValue("Visible", value)
            End Set
        End Property
        Public Property Left As Integer
            Get
                Return Node.Int("Left")
            End Get
            Set(value As Integer)
                Node.SetValue("Left", value)
            End Set
        End Property
        Public Property Top As Integer
            Get
                Return Node.Int("Top")
            End Get
            Set(value As Integer)
                Node.SetValue("Top", value)
            End Set
        End Property
        Public Property Width As Integer
            Get
                Return Node.Int("Width")
            End Get
            Set(value As Integer)
                Node.SetValue("Width", value)
            End Set
        End Property
        Public Property Height As Integer
            Get
                Return Node.Int("Height")
            End Get
            Set(value As Integer)
                Node.SetValue("Height", value)
            End Set
        End Property
        Public Property Tag As String
            Get
                Return Node.Str("Tag")
            End Get
            Set(value As String)
                Node.SetValue("Tag", value)
            End Set
        End Property
        Public Property TextAlign As Byte
            Get
                Return CByte(Node.Int("TextAlign"))
            End Get
            Set(value As Byte)
                Node.SetValue("TextAlign", value)
            End Set
        End Property
        Public Property FontSize As Integer
            Get
                Return Node.Int("FontSize")
            End Get
            Set(value As Integer)
                Node.SetValue("FontSize", value)
            End Set
        End Property
        Public Property FontName As String
            Get
                Return Node.Str("FontName")
            End Get
            Set(value As String)
                Node.SetValue("FontName", value)
            End Set
        End Property
        Public Property FontItalic As Boolean
            Get
                Return Node.Bool("FontItalic")
            End Get
            Set(value As Boolean)
                Node.SetValue("FontItalic", value)
            End Set
        End Property
        Public Property FontBold As Integer
            Get
                Return Node.Int("FontBold")
            End Get
            Set(value As Integer)
                Node.SetValue("FontBold", value)
            End Set
        End Property
        Public Property ForeColor As Integer
            Get
                Return Node.Int("ForeColor")
            End Get
            Set(value As Integer)
                Node.SetValue("ForeColor", value)
            End Set
        End Property
        Public Property BackColor As Integer
            Get
                Return Node.Int("BackColor")
            End Get
            Set(value As Integer)
                Node.SetValue("BackColor", value)
            End Set
        End Property
        Public Property Enabled As Boolean
            Get
                Return Node.Bool("Enabled", True)
            End Get
            Set(value As Boolean)
                Node.SetValue("Enabled", value)
            End Set
        End Property
        Public Property InSelection As Boolean
            Get
                Return Node.Bool("InSelection")
            End Get
            Set(value As Boolean)
                Node.SetValue("InSelection", value)
            End Set
        End Property
        Public Property BorderWidth As Byte
            Get
                Return CByte(Node.Int("BorderWidth"))
            End Get
            Set(value As Byte)
                Node.SetValue("BorderWidth", value)
            End Set
        End Property
        Public Property BorderColor As Integer
            Get
                Return Node.Int("BorderColor")
            End Get
            Set(value As Integer)
                Node.SetValue("BorderColor", value)
            End Set
        End Property
        Public Property DefaultValue As String
            Get
                Return Node.Str("DefaultValue")
            End Get
            Set(value As String)
                Node.SetValue("DefaultValue", value)
            End Set
        End Property
        Public Property SourceObject As String
            Get
                Return Node.Str("SourceObject")
            End Get
            Set(value As String)
                Node.SetValue("SourceObject", value)
            End Set
        End Property
        Public Property LinkChildFields As String
            Get
                Return Node.Str("LinkChildFields")
            End Get
            Set(value As String)
                Node.SetValue("LinkChildFields", value)
            End Set
        End Property
        Public Property LinkMasterFields As String
            Get
                Return Node.Str("LinkMasterFields")
            End Get
            Set(value As String)
                Node.SetValue("LinkMasterFields", value)
            End Set
        End Property
        ''' <summary>The value shown: for a datasheet column, the field's value in the current record.</summary>
        Public Property Value As Object
            Get
                Dim row As Node = CurrentRow()
                If row IsNot Nothing Then Return Dao.Recordset.Typed(row.GetValue(Node.Name, DBNull.Value), CType(Node.Int("Type", Dao.DataTypeEnum.dbText), Dao.DataTypeEnum))
                Return Node.GetValue("Value")
            End Get
            Set(value As Object)
                Dim row As Node = CurrentRow()
                If row IsNot Nothing Then
                    ' The value goes straight into the stored row, and the window's Dirty flag is
                    ' left as it was. In Access, an edit of a bound control stays pending and
                    ' marks the form dirty until the record is saved.
                    row.SetValue(Node.Name, value)
                Else
                    Node.SetValue("Value", value)
                End If
            End Set
        End Property

        Private Function CurrentRow() As Node
            If Node.Kind <> "Field" OrElse Node.Parent Is Nothing OrElse Form Is Nothing Then Return Nothing
            Dim rows As List(Of Node) = Node.Parent.Items("Row")
            Dim index As Integer = Form.CurrentRecord - 1
            Return If(index >= 0 AndAlso index < rows.Count, rows(index), Nothing)
        End Function
    End Class

    Public Class _TextBox
        Inherits Control
        Friend Sub New(ByVal node As Node, ByVal form As Form)
            MyBase.New(node, form)
        End Sub
        Public Property ColumnHidden As Boolean
            Get
                Return Node.Bool("ColumnHidden")
            End Get
            Set(value As Boolean)
                Node.SetValue("ColumnHidden", value)
            End Set
        End Property
        ''' <summary>The position of the column in the datasheet (from 1; its field's position when not moved).</summary>
        Public Property ColumnOrder As Integer
            Get
                If Node.Has("ColumnOrder") Then Return Node.Int("ColumnOrder")
                Return If(Node.Parent Is Nothing, 1, Node.Parent.Items(Node.Kind).IndexOf(Node) + 1)
            End Get
            Set(value As Integer)
                Node.SetValue("ColumnOrder", value)
            End Set
        End Property
        Public Property ColumnWidth As Integer
            Get
                Return Node.Int("ColumnWidth", -1)
            End Get
            Set(value As Integer)
                Node.SetValue("ColumnWidth", value)
            End Set
        End Property
        Public Property Format As String
            Get
                Return Node.Str("Format")
            End Get
            Set(value As String)
                Node.SetValue("Format", value)
            End Set
        End Property
        Public ReadOnly Property FormatConditions As FormatConditions
            Get
                Return New FormatConditions(Node)
            End Get
        End Property
    End Class

    Public Class TextBox
        Inherits _TextBox
        Friend Sub New(ByVal node As Node, ByVal form As Form)
            MyBase.New(node, form)
        End Sub
    End Class

    ''' <summary>A subform control: SourceObject names the form it shows.</summary>
    Public Class SubForm
        Inherits Control
        Friend Sub New(ByVal node As Node, ByVal form As Form)
            MyBase.New(node, form)
        End Sub
        ''' <summary>The form shown, open with its parent.</summary>
        Public ReadOnly Property Form As Form
            Get
                ' Each read builds a new wrapper over the saved form's design node, so changes
                ' made through it go into that design. Access returns the form instance loaded in
                ' the subform control.
                Dim saved As Node = Node.Root.Find("Form", SourceObject.Replace("Form.", "").Replace("Formulaire.", ""))
                If saved Is Nothing Then Throw New COMException("The form '" & SourceObject & "' doesn't exist.", &H800A09B6)
                Return New Form(New OpenObject With {.Type = AcObjectType.acForm, .Name = saved.Name, .Node = saved, .View = MyBase.Form.Open.View})
            End Get
        End Property
    End Class

    Public Class Label
        Inherits Control
        Friend Sub New(ByVal node As Node, ByVal form As Form)
            MyBase.New(node, form)
        End Sub
    End Class

    Public Class Line
        Inherits Control
        Friend Sub New(ByVal node As Node, ByVal form As Form)
            MyBase.New(node, form)
        End Sub
    End Class

    Public Class OptionButton
        Inherits Control
        Friend Sub New(ByVal node As Node, ByVal form As Form)
            MyBase.New(node, form)
        End Sub
        Public Property OptionValue As Integer
            Get
                Return Node.Int("OptionValue")
            End Get
            Set(value As Integer)
                Node.SetValue("OptionValue", value)
            End Set
        End Property
    End Class

    Public Class OptionGroup
        Inherits Control
        Friend Sub New(ByVal node As Node, ByVal form As Form)
            MyBase.New(node, form)
        End Sub
    End Class

    Public Class ComboBox
        Inherits Control
        Friend Sub New(ByVal node As Node, ByVal form As Form)
            MyBase.New(node, form)
        End Sub
        Public Property RowSource As String
            Get
                Return Node.Str("RowSource")
            End Get
            Set(value As String)
                Node.SetValue("RowSource", value)
            End Set
        End Property
        Public Property RowSourceType As String
            Get
                Return Node.Str("RowSourceType")
            End Get
            Set(value As String)
                Node.SetValue("RowSourceType", value)
            End Set
        End Property
        Public Property LimitToList As Boolean
            Get
                Return Node.Bool("LimitToList")
            End Get
            Set(value As Boolean)
                Node.SetValue("LimitToList", value)
            End Set
        End Property
    End Class

    ''' <summary>The conditional formats of a text box (FormatCondition children).</summary>
    Public Class FormatConditions
        Implements IEnumerable
        Private ReadOnly _owner As Node
        Friend Sub New(ByVal owner As Node)
            _owner = owner
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _owner.Items("FormatCondition").Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As FormatCondition
            Get
                Return New FormatCondition(_owner.Items("FormatCondition")(CInt(Index)))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _owner.Items("FormatCondition").ConvertAll(Function(n) New FormatCondition(n)).GetEnumerator()
        End Function
    End Class

    Public Class FormatCondition
        Friend ReadOnly Node As Node
        Friend Sub New(ByVal node As Node)
            Me.Node = node
        End Sub
        Public ReadOnly Property [Operator] As Integer
            Get
                Return Node.Int("Operator")
            End Get
        End Property
        Public ReadOnly Property Expression1 As String
            Get
                Return Node.Str("Expression1")
            End Get
        End Property
        Public ReadOnly Property Expression2 As String
            Get
                Return Node.Str("Expression2")
            End Get
        End Property
        ''' <summary>
        ''' BackColor is read-only in this stub, as are ForeColor and FontBold. Access lets code set
        ''' these on a FormatCondition.
        ''' </summary>
        Public ReadOnly Property BackColor As Integer
            Get
                Return Node.Int("BackColor")
            End Get
        End Property
        Public ReadOnly Property ForeColor As Integer
            Get
                Return Node.Int("ForeColor")
            End Get
        End Property
        Public ReadOnly Property FontBold As Boolean
            Get
                Return Node.Bool("FontBold")
            End Get
        End Property
    End Class

#Region "Pivot-table view (read by reflection with the lower-case names of its scripting model)"
    ''' <summary>
    ''' The pivot table of a datasheet: PivotField children of the table or query, each with its
    ''' axis (columnaxis, rowaxis, dataaxis, filteraxis) and, on the data axis, a total function.
    ''' </summary>
    Public Class PivotTable
        Private ReadOnly _owner As Node
        Friend Sub New(ByVal owner As Node)
            _owner = owner
        End Sub
        Public ReadOnly Property activedata As PivotView
            Get
                Return New PivotView(_owner)
            End Get
        End Property
    End Class

    Public Class PivotView
        Private ReadOnly _owner As Node
        Friend Sub New(ByVal owner As Node)
            _owner = owner
        End Sub
        Public ReadOnly Property columnaxis As PivotAxis
            Get
                Return New PivotAxis(_owner, "columnaxis")
            End Get
        End Property
        Public ReadOnly Property rowaxis As PivotAxis
            Get
                Return New PivotAxis(_owner, "rowaxis")
            End Get
        End Property
        Public ReadOnly Property dataaxis As PivotAxis
            Get
                Return New PivotAxis(_owner, "dataaxis")
            End Get
        End Property
        Public ReadOnly Property filteraxis As PivotAxis
            Get
                Return New PivotAxis(_owner, "filteraxis")
            End Get
        End Property
    End Class

    Public Class PivotAxis
        Private ReadOnly _fields As List(Of Node)
        Friend Sub New(ByVal owner As Node, ByVal axis As String)
            _fields = owner.Items("PivotField").FindAll(Function(f) String.Equals(f.Str("Axis"), axis, StringComparison.OrdinalIgnoreCase))
        End Sub
        Public ReadOnly Property fields As PivotList
            Get
                Return New PivotList(_fields.FindAll(Function(f) Not f.Has("Function")))
            End Get
        End Property
        ''' <summary>
        ''' This returns the same non-total fields as the fields property, with no field-set level
        ''' between axis and field. In the Office Web Components model, an axis's field sets each
        ''' hold their own fields.
        ''' </summary>
        Public ReadOnly Property fieldsets As PivotList
            Get
                Return New PivotList(_fields.FindAll(Function(f) Not f.Has("Function")))
            End Get
        End Property
        Public ReadOnly Property totals As PivotList
            Get
                Return New PivotList(_fields.FindAll(Function(f) f.Has("Function")))
            End Get
        End Property
    End Class

    Public Class PivotList
        Private ReadOnly _items As List(Of Node)
        Friend Sub New(ByVal items As List(Of Node))
            _items = items
        End Sub
        Public ReadOnly Property count As Integer
            Get
                Return _items.Count
            End Get
        End Property
        Public ReadOnly Property item(ByVal index As Object) As PivotField
            Get
                If TypeOf index Is String Then Return New PivotField(_items.Find(Function(f) String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase)))
                Return New PivotField(_items(CInt(index)))
            End Get
        End Property
    End Class

    Public Class PivotField
        Private ReadOnly _node As Node
        Friend Sub New(ByVal node As Node)
            If node Is Nothing Then Throw New COMException("Invalid index.", &H80070057)
            _node = node
        End Sub
        Public ReadOnly Property name As String
            Get
                Return _node.Name
            End Get
        End Property
        Public ReadOnly Property caption As String
            Get
                Return If(_node.Has("Caption"), _node.Str("Caption"), _node.Name)
            End Get
        End Property
        ''' <summary>The grouping of a date field's values (by years, months, weeks…).</summary>
        Public Property groupon As Integer
            Get
                Return _node.Int("GroupOn")
            End Get
            Set(value As Integer)
                _node.SetValue("GroupOn", value)
            End Set
        End Property
        Public ReadOnly Property [function] As Integer
            Get
                Return _node.Int("Function")
            End Get
        End Property
    End Class
#End Region

End Namespace
