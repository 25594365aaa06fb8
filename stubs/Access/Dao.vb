' Stand-in for Microsoft Office (Access object model with DAO): not the real product; only the members this project calls.
' DAO: the engine, the current database, its table and query definitions, fields, indexes,
' relations, properties and recordsets, over the nodes of the open database (StandIn.vb).
Imports System.Collections
Imports Microsoft.Office.Interop.Access

Namespace Microsoft.Office.Interop.Access.Dao

    ''' <summary>A named value of a DAO object (field, table, query…).</summary>
    Public Class [Property]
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
                If Not _owner.Has(_name) Then Throw New Global.System.Runtime.InteropServices.COMException("Property not found.", &H800A0CC6)
                Return _owner.GetValue(_name)
            End Get
            Set(value As Object)
                _owner.SetValue(_name, value)
            End Set
        End Property
        ''' <summary>
        ''' Type is a plain stored value, not tied to the owner's data, so it reads 0 unless set; in
        ''' DAO a property's Type reports its data type.
        ''' </summary>
        Public Property Type As Short
    End Class

    ''' <summary>The properties of a DAO object: each value it holds, by name or position.</summary>
    Public Class Properties
        Implements IEnumerable
        Private ReadOnly _owner As Node
        Friend Sub New(ByVal owner As Node)
            _owner = owner
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _owner.Order.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As [Property]
            Get
                If TypeOf Index Is String Then
                    If Not _owner.Has(CStr(Index)) Then Throw New Global.System.Runtime.InteropServices.COMException("Property not found.", &H800A0CC6)
                    Return New [Property](_owner, CStr(Index))
                End If
                Return New [Property](_owner, _owner.Order(CInt(Index)))
            End Get
        End Property
        Public Sub Append(ByVal [Object] As Object)
            Dim p As [Property] = CType([Object], [Property])
            ' Append only rewrites the value of a property the owner already holds, and one it
            ' lacks raises the not-found error from Value; DAO's Append adds a new property made
            ' by CreateProperty.
            p.Value = p.Value
        End Sub
        Public Sub Delete(ByVal Name As String)
            _owner.RemoveValue(Name)
        End Sub
        Public Sub Refresh()
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim list As New List(Of [Property])
            For Each name As String In _owner.Order
                list.Add(New [Property](_owner, name))
            Next
            Return list.GetEnumerator()
        End Function
    End Class

    ''' <summary>A list of DAO objects of one kind, by name or position.</summary>
    Public MustInherit Class NodeCollection(Of T)
        Implements IEnumerable
        Friend ReadOnly Owner As Node
        Friend ReadOnly Kind As String
        Friend Sub New(ByVal owner As Node, ByVal kind As String)
            Me.Owner = owner
            Me.Kind = kind
        End Sub
        Friend MustOverride Function Wrap(ByVal node As Node) As T
        Public ReadOnly Property Count As Integer
            Get
                Return Owner.Items(Kind).Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As T
            Get
                If TypeOf Index Is String Then
                    Dim found As Node = Owner.Find(Kind, CStr(Index))
                    If found Is Nothing Then Throw New Global.System.Runtime.InteropServices.COMException("Index not found in this collection.", &H800A0CC1)
                    Return Wrap(found)
                End If
                Return Wrap(Owner.Items(Kind)(CInt(Index)))
            End Get
        End Property
        Public Sub Delete(ByVal Name As String)
            Dim found As Node = Owner.Find(Kind, Name)
            ' A name that is not in the collection is ignored here, while DAO's Delete raises an
            ' "item not found in this collection" error.
            If found IsNot Nothing Then Owner.Children.Remove(found)
        End Sub
        ''' <summary>
        ''' Refresh does nothing in this stub; DAO's Refresh re-reads the collection's members from
        ''' the database.
        ''' </summary>
        Public Sub Refresh()
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Owner.Items(Kind).ConvertAll(Function(n) Wrap(n)).GetEnumerator()
        End Function
    End Class

    Public Class DBEngine
        Private ReadOnly _application As _Application
        Friend Sub New(ByVal application As _Application)
            _application = application
        End Sub
        Public ReadOnly Property Workspaces(ByVal Item As Object) As Workspace
            Get
                ' The Item argument is ignored and any index gives a workspace over the current
                ' database, while DAO looks the workspace up and raises an error for an unknown
                ' index.
                Return New Workspace(_application)
            End Get
        End Property
        Public ReadOnly Property Version As String
            Get
                ' This is a fixed string in this stub; DAO's DBEngine.Version reports the version
                ' of the installed engine.
                Return "14.0"
            End Get
        End Property
    End Class

    Public Class Workspace
        Private ReadOnly _application As _Application
        Friend Sub New(ByVal application As _Application)
            _application = application
        End Sub
        Public ReadOnly Property Databases As Databases
            Get
                Return New Databases(_application)
            End Get
        End Property
    End Class

    Public Class Databases
        Implements IEnumerable
        Private ReadOnly _application As _Application
        Friend Sub New(ByVal application As _Application)
            _application = application
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return If(_application.CurrentDb() Is Nothing, 0, 1)
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As Database
            Get
                ' The Index argument is ignored and the current database is always returned,
                ' whereas DAO returns the open database at that position or raises an error.
                Return _application.CurrentDb()
            End Get
        End Property
        Public Sub Refresh()
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim list As New List(Of Database)
            If _application.CurrentDb() IsNot Nothing Then list.Add(_application.CurrentDb())
            Return list.GetEnumerator()
        End Function
    End Class

    ''' <summary>The open database file: its full path, tables, queries and relations.</summary>
    Public Class Database
        Friend ReadOnly Node As Node
        Friend ReadOnly Path As String
        Friend Sub New(ByVal node As Node, ByVal path As String)
            Me.Node = node
            Me.Path = path
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return Path
            End Get
        End Property
        Public ReadOnly Property Version As String
            Get
                ' This is a fixed string here; DAO's Database.Version reports the format version
                ' of the open file.
                Return "12.0"
            End Get
        End Property
        Public ReadOnly Property TableDefs As TableDefs
            Get
                Return New TableDefs(Node)
            End Get
        End Property
        Public ReadOnly Property QueryDefs As QueryDefs
            Get
                Return New QueryDefs(Node)
            End Get
        End Property
        Public ReadOnly Property Relations As Relations
            Get
                Return New Relations(Node)
            End Get
        End Property
        Public ReadOnly Property Properties As Properties
            Get
                Return New Properties(Node)
            End Get
        End Property
        Public ReadOnly Property Containers(ByVal Item As Object) As Container
            Get
                ' Any name gives a container, while DAO raises an "item not found" error for a
                ' container the database does not have.
                Return New Container(Node, CStr(Item))
            End Get
        End Property
        ''' <summary>Sets the database password (stored with the file).</summary>
        Public Sub NewPassword(ByVal bstrOld As String, ByVal bstrNew As String)
            If Node.Str("Password") <> If(bstrOld, "") Then Throw New Global.System.Runtime.InteropServices.COMException("Not a valid password.", &H800A0C2D)
            Node.SetValue("Password", bstrNew)
        End Sub
        ''' <summary>Opens the records of a table, of a saved query or of a SELECT statement.</summary>
        Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            ' Type, Options and LockEdit are ignored, while DAO uses them to choose the recordset
            ' kind (table, dynaset or snapshot) and its locking.
            Return Recordset.Open(Node, Name)
        End Function
        ''' <summary>
        ''' Close does nothing in this stub; DAO's Close closes the database object.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class TableDefs
        Inherits NodeCollection(Of TableDef)
        Friend Sub New(ByVal owner As Node)
            MyBase.New(owner, "Table")
        End Sub
        Friend Overrides Function Wrap(ByVal node As Node) As TableDef
            Return New TableDef(node)
        End Function
    End Class

    Public Class TableDef
        Inherits _TableDef
        Friend Sub New(ByVal node As Node)
            MyBase.New(node)
        End Sub
    End Class

    ''' <summary>A table: its fields, indexes, properties and records (the Row children).</summary>
    Public Class _TableDef
        Friend ReadOnly Node As Node
        Friend Sub New(ByVal node As Node)
            Me.Node = node
        End Sub
        Public Property Name As String
            Get
                Return Node.Name
            End Get
            Set(value As String)
                Node.Name = value
            End Set
        End Property
        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Node)
            End Get
        End Property
        Public ReadOnly Property Indexes As Indexes
            Get
                Return New Indexes(Node)
            End Get
        End Property
        Public ReadOnly Property Properties As Properties
            Get
                Return New Properties(Node)
            End Get
        End Property
        Public ReadOnly Property RecordCount As Integer
            Get
                Return Node.Items("Row").Count
            End Get
        End Property
        Public Property Attributes As Integer
            Get
                Return Node.Int("Attributes")
            End Get
            Set(value As Integer)
                Node.SetValue("Attributes", value)
            End Set
        End Property
        Public Function OpenRecordset(Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing) As Recordset
            Return Recordset.Open(Node.Root, Node.Name)
        End Function
    End Class

    Public Class Fields
        Inherits NodeCollection(Of Field)
        Friend Sub New(ByVal owner As Node)
            MyBase.New(owner, "Field")
        End Sub
        Friend Overrides Function Wrap(ByVal node As Node) As Field
            Return New Field(node, Nothing)
        End Function
    End Class

    Public Class Field
        Inherits _Field
        Friend Sub New(ByVal node As Node, ByVal record As Recordset)
            MyBase.New(node, record)
        End Sub
    End Class

    ''' <summary>A field of a table or a query; in a recordset, also the value of the current record.</summary>
    Public Class _Field
        Friend ReadOnly Node As Node
        Private ReadOnly _record As Recordset
        Friend Sub New(ByVal node As Node, ByVal record As Recordset)
            Me.Node = node
            _record = record
        End Sub
        Public Property Name As String
            Get
                Return Node.Name
            End Get
            Set(value As String)
                Node.Name = value
            End Set
        End Property
        Public Property Type As Short
            Get
                Return CShort(Node.Int("Type", DataTypeEnum.dbText))
            End Get
            Set(value As Short)
                Node.SetValue("Type", value)
            End Set
        End Property
        Public Property Size As Integer
            Get
                Return Node.Int("Size")
            End Get
            Set(value As Integer)
                Node.SetValue("Size", value)
            End Set
        End Property
        Public Property Required As Boolean
            Get
                Return Node.Bool("Required")
            End Get
            Set(value As Boolean)
                Node.SetValue("Required", value)
            End Set
        End Property
        Public Property DefaultValue As Object
            Get
                Return Node.GetValue("DefaultValue", "")
            End Get
            Set(value As Object)
                Node.SetValue("DefaultValue", value)
            End Set
        End Property
        Public Property ValidationRule As String
            Get
                Return Node.Str("ValidationRule")
            End Get
            Set(value As String)
                Node.SetValue("ValidationRule", value)
            End Set
        End Property
        Public Property ValidationText As String
            Get
                Return Node.Str("ValidationText")
            End Get
            Set(value As String)
                Node.SetValue("ValidationText", value)
            End Set
        End Property
        Public Property Attributes As Integer
            Get
                Return Node.Int("Attributes")
            End Get
            Set(value As Integer)
                Node.SetValue("Attributes", value)
            End Set
        End Property
        Public ReadOnly Property SourceTable As String
            Get
                Return If(Node.Has("SourceTable"), Node.Str("SourceTable"), If(Node.Parent Is Nothing, "", Node.Parent.Name))
            End Get
        End Property
        Public ReadOnly Property SourceField As String
            Get
                Return If(Node.Has("SourceField"), Node.Str("SourceField"), Name)
            End Get
        End Property
        Public ReadOnly Property Properties As Properties
            Get
                Return New Properties(Node)
            End Get
        End Property
        ''' <summary>The value of this field in the current record of the recordset.</summary>
        Public Property Value As Object
            Get
                ' Outside a recordset this stub throws a .NET InvalidOperationException, whereas
                ' DAO raises a COM "invalid operation" error for Value on a field of a table or
                ' query definition.
                If _record Is Nothing Then Throw New InvalidOperationException("No current record.")
                Return _record.ValueOf(Name)
            End Get
            Set(value As Object)
                If _record Is Nothing Then Throw New InvalidOperationException("No current record.")
                _record.SetValueOf(Name, value)
            End Set
        End Property
    End Class

    Public Class Indexes
        Inherits NodeCollection(Of Index)
        Friend Sub New(ByVal owner As Node)
            MyBase.New(owner, "Index")
        End Sub
        Friend Overrides Function Wrap(ByVal node As Node) As Index
            Return New Index(node)
        End Function
    End Class

    ''' <summary>An index of a table; its fields are listed in the Fields value ("A;B").</summary>
    Public Class Index
        Friend ReadOnly Node As Node
        Friend Sub New(ByVal node As Node)
            Me.Node = node
        End Sub
        Public Property Name As String
            Get
                Return Node.Name
            End Get
            Set(value As String)
                Node.Name = value
            End Set
        End Property
        Public Property Primary As Boolean
            Get
                Return Node.Bool("Primary")
            End Get
            Set(value As Boolean)
                Node.SetValue("Primary", value)
            End Set
        End Property
        Public Property Unique As Boolean
            Get
                Return Node.Bool("Unique") OrElse Primary
            End Get
            Set(value As Boolean)
                Node.SetValue("Unique", value)
            End Set
        End Property
        Public ReadOnly Property Fields As IndexFields
            Get
                Return New IndexFields(Me)
            End Get
        End Property
        Public ReadOnly Property Properties As Properties
            Get
                Return New Properties(Node)
            End Get
        End Property
        Friend ReadOnly Property FieldNames As String()
            Get
                Return Node.Str("Fields").Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            End Get
        End Property
    End Class

    ''' <summary>The fields of an index, each by name.</summary>
    Public Class IndexFields
        Implements IEnumerable
        Private ReadOnly _index As Index
        Friend Sub New(ByVal index As Index)
            _index = index
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _index.FieldNames.Length
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                ' A name is accepted without checking that it is one of the index's fields, while
                ' DAO raises an "item not found" error for a field outside the index.
                Dim name As String = If(TypeOf Index Is String, CStr(Index), _index.FieldNames(CInt(Index)))
                Return New Field(New Node("Field", name), Nothing)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Array.ConvertAll(_index.FieldNames, Function(n) New Field(New Node("Field", n), Nothing)).GetEnumerator()
        End Function
    End Class

    Public Class QueryDefs
        Inherits NodeCollection(Of QueryDef)
        Friend Sub New(ByVal owner As Node)
            MyBase.New(owner, "Query")
        End Sub
        Friend Overrides Function Wrap(ByVal node As Node) As QueryDef
            Return New QueryDef(node)
        End Function
    End Class

    ''' <summary>A saved query: its SQL text and type.</summary>
    Public Class QueryDef
        Friend ReadOnly Node As Node
        Friend Sub New(ByVal node As Node)
            Me.Node = node
        End Sub
        Public Property Name As String
            Get
                Return Node.Name
            End Get
            Set(value As String)
                Node.Name = value
            End Set
        End Property
        Public Property SQL As String
            Get
                Return Node.Str("SQL")
            End Get
            Set(value As String)
                Node.SetValue("SQL", value)
            End Set
        End Property
        Public ReadOnly Property Type As QueryDefTypeEnum
            Get
                Return CType(Node.Int("Type"), QueryDefTypeEnum)
            End Get
        End Property
        ''' <summary>The output fields of the query: those of its SELECT list, resolved against its tables.</summary>
        Public ReadOnly Property Fields As Fields
            Get
                Dim list As New Node("Query")
                For Each f As Node In Global.Microsoft.Office.Interop.Access.Dao.Sql.SelectFields(Node.Root, SQL)
                    list.Add(f)
                Next
                Return New Fields(list)
            End Get
        End Property
        Public ReadOnly Property Properties As Properties
            Get
                Return New Properties(Node)
            End Get
        End Property
        Public Function OpenRecordset(Optional ByVal Type As Object = Nothing, Optional ByVal Options As Object = Nothing) As Recordset
            Return Recordset.Open(Node.Root, SQL)
        End Function
        Public Sub Close()
        End Sub
    End Class

    Public Class Relations
        Inherits NodeCollection(Of Relation)
        Friend Sub New(ByVal owner As Node)
            MyBase.New(owner, "Relation")
        End Sub
        Friend Overrides Function Wrap(ByVal node As Node) As Relation
            Return New Relation(node)
        End Function
    End Class

    ''' <summary>A relation between two tables (Table is the primary side, ForeignTable the other).</summary>
    Public Class Relation
        Friend ReadOnly Node As Node
        Friend Sub New(ByVal node As Node)
            Me.Node = node
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return Node.Name
            End Get
        End Property
        Public ReadOnly Property Table As String
            Get
                Return Node.Str("Table")
            End Get
        End Property
        Public ReadOnly Property ForeignTable As String
            Get
                Return Node.Str("ForeignTable")
            End Get
        End Property
        Public ReadOnly Property Attributes As Integer
            Get
                Return Node.Int("Attributes")
            End Get
        End Property
        ''' <summary>The joined fields: Name is the primary field, ForeignName the foreign one.</summary>
        Public ReadOnly Property Fields As Fields
            Get
                Dim list As New Node("Relation")
                ' The relation always has exactly one field pair, built from the Field and
                ' ForeignField values, whereas a DAO relation can join several field pairs.
                Dim field As New Node("Field", Node.Str("Field"))
                field.SetValue("ForeignName", Node.Str("ForeignField"))
                list.Add(field)
                Return New Fields(list)
            End Get
        End Property
    End Class

    ''' <summary>The documents of one kind (Forms, Reports, Tables…) saved in the database.</summary>
    Public Class Container
        Private ReadOnly _database As Node
        Private ReadOnly _name As String
        Friend Sub New(ByVal database As Node, ByVal name As String)
            _database = database
            _name = name
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property Documents As Documents
            Get
                Return New Documents(_database, If(_name.EndsWith("s", StringComparison.OrdinalIgnoreCase), _name.Substring(0, _name.Length - 1), _name))
            End Get
        End Property
    End Class

    Public Class Documents
        Inherits NodeCollection(Of Document)
        Friend Sub New(ByVal owner As Node, ByVal kind As String)
            MyBase.New(owner, kind)
        End Sub
        Friend Overrides Function Wrap(ByVal node As Node) As Document
            Return New Document(node)
        End Function
    End Class

    Public Class Document
        Friend ReadOnly Node As Node
        Friend Sub New(ByVal node As Node)
            Me.Node = node
        End Sub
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
    End Class

End Namespace
