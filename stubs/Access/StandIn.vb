' Stand-in for Microsoft Office (Access object model with DAO): not the real product; only the members this project calls.
' The state behind the stand-in objects. Every object of a database (table, field, index, query,
' relation, form, report, section, control, group level) is a node: a kind, named values (its
' properties) and child nodes. A database file is the XML form of its root node: the element name
' is the kind, the attributes are the values, a <Row> holds one record of a table. Opening a file
' reads it; saving a design or closing the database writes it back, so a later phase, or a later
' opening, reads what an earlier one set.
Imports System.IO
Imports System.Xml

Namespace Microsoft.Office.Interop.Access

    Friend NotInheritable Class Node

        Friend ReadOnly Kind As String
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' Property names in the order they were first set (the Properties collection's order).
        Friend ReadOnly Order As New List(Of String)
        Friend ReadOnly Children As New List(Of Node)
        Friend Parent As Node

        Friend Sub New(ByVal kind As String, Optional ByVal name As String = Nothing)
            Me.Kind = kind
            If name IsNot Nothing Then SetValue("Name", name)
        End Sub

        Friend Property Name As String
            Get
                Return CStr(GetValue("Name", ""))
            End Get
            Set(value As String)
                SetValue("Name", value)
            End Set
        End Property

        Friend Function Has(ByVal name As String) As Boolean
            Return Values.ContainsKey(name)
        End Function

        Friend Function GetValue(ByVal name As String, Optional ByVal [default] As Object = Nothing) As Object
            Dim value As Object = Nothing
            If Values.TryGetValue(name, value) Then Return value
            Return [default]
        End Function

        Friend Sub SetValue(ByVal name As String, ByVal value As Object)
            If Not Values.ContainsKey(name) Then Order.Add(name)
            Values(name) = value
        End Sub

        Friend Sub RemoveValue(ByVal name As String)
            Values.Remove(name)
            Order.RemoveAll(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        End Sub

        Friend Function Int(ByVal name As String, Optional ByVal [default] As Integer = 0) As Integer
            Dim value As Object = GetValue(name)
            If value Is Nothing OrElse TypeOf value Is String AndAlso CStr(value) = "" Then Return [default]
            If TypeOf value Is Boolean Then Return If(CBool(value), -1, 0)
            Return CInt(value)
        End Function

        Friend Function Bool(ByVal name As String, Optional ByVal [default] As Boolean = False) As Boolean
            Dim value As Object = GetValue(name)
            If value Is Nothing OrElse TypeOf value Is String AndAlso CStr(value) = "" Then Return [default]
            Return CBool(value)
        End Function

        Friend Function Str(ByVal name As String) As String
            Dim value As Object = GetValue(name)
            Return If(value Is Nothing, "", value.ToString())
        End Function

        Friend Function Add(ByVal child As Node) As Node
            child.Parent = Me
            Children.Add(child)
            Return child
        End Function

        Friend Function Items(ByVal kind As String) As List(Of Node)
            Return Children.FindAll(Function(c) c.Kind = kind)
        End Function

        Friend Function Find(ByVal kind As String, ByVal name As String) As Node
            Return Children.Find(Function(c) c.Kind = kind AndAlso String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The database node this node belongs to.</summary>
        Friend ReadOnly Property Root As Node
            Get
                Dim n As Node = Me
                While n.Parent IsNot Nothing
                    n = n.Parent
                End While
                Return n
            End Get
        End Property

        Friend Function Clone() As Node
            Dim copy As New Node(Kind)
            For Each key As String In Order
                copy.SetValue(key, Values(key))
            Next
            For Each child As Node In Children
                copy.Add(child.Clone())
            Next
            Return copy
        End Function

#Region "File"
        Friend Shared Function Load(ByVal path As String) As Node
            Dim document As New XmlDocument()
            document.Load(path)
            Return FromXml(document.DocumentElement)
        End Function

        Private Shared Function FromXml(ByVal element As XmlElement) As Node
            Dim node As New Node(element.Name)
            For Each attribute As XmlAttribute In element.Attributes
                node.SetValue(XmlConvert.DecodeName(attribute.Name), attribute.Value)
            Next
            For Each child As XmlNode In element.ChildNodes
                If TypeOf child Is XmlElement Then node.Add(FromXml(CType(child, XmlElement)))
            Next
            Return node
        End Function

        Friend Sub Save(ByVal path As String)
            Dim document As New XmlDocument()
            document.AppendChild(ToXml(document))
            Dim settings As New XmlWriterSettings With {.Indent = True}
            Using writer As XmlWriter = XmlWriter.Create(path, settings)
                document.Save(writer)
            End Using
        End Sub

        Private Function ToXml(ByVal document As XmlDocument) As XmlElement
            Dim element As XmlElement = document.CreateElement(Kind)
            For Each key As String In Order
                Dim value As Object = Values(key)
                If value Is Nothing OrElse TypeOf value Is DBNull Then Continue For
                element.SetAttribute(XmlConvert.EncodeLocalName(key), If(TypeOf value Is Date, CDate(value).ToString("s"), If(TypeOf value Is Boolean, If(CBool(value), "True", "False"), Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))))
            Next
            For Each child As Node In Children
                element.AppendChild(child.ToXml(document))
            Next
            Return element
        End Function
#End Region

    End Class

End Namespace
