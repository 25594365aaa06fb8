' Stand-in for Microsoft Office (Access object model with DAO): not the real product; only the members this project calls.
' Recordsets over the records of a table, of a saved query or of a SELECT statement, and the small
' SELECT reader they need (field list, FROM with INNER JOIN … ON a = b, WHERE comparisons joined
' by AND / OR, ORDER BY).
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop.Access

Namespace Microsoft.Office.Interop.Access.Dao

    Public Class Recordset
        Private ReadOnly _fields As List(Of Node)
        Private ReadOnly _rows As List(Of Dictionary(Of String, Object))
        ' The table rows behind the records (Nothing for a query), so an update reaches the table.
        Private ReadOnly _source As List(Of Node)
        Private _position As Integer
        Private _index As String = ""

        Private Sub New(ByVal fields As List(Of Node), ByVal rows As List(Of Dictionary(Of String, Object)), ByVal source As List(Of Node))
            _fields = fields
            _rows = rows
            _source = source
        End Sub

        Friend Shared Function Open(ByVal database As Node, ByVal source As String) As Recordset
            Dim table As Node = database.Find("Table", source)
            If table IsNot Nothing Then
                Dim rows As List(Of Node) = table.Items("Row")
                Return New Recordset(table.Items("Field"), rows.ConvertAll(Function(r) RowValues(r)), rows)
            End If
            Dim query As Node = database.Find("Query", source)
            Dim text As String = If(query Is Nothing, source, query.Str("SQL"))
            Return New Recordset(Sql.SelectFields(database, text), Sql.SelectRows(database, text), Nothing)
        End Function

        Friend Shared Function RowValues(ByVal row As Node) As Dictionary(Of String, Object)
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each key As String In row.Order
                values(key) = row.Values(key)
            Next
            Return values
        End Function

        Public ReadOnly Property Fields As Fields
            Get
                Dim list As New Node("Recordset")
                For Each f As Node In _fields
                    list.Children.Add(f)
                Next
                Return New RecordFields(list, Me)
            End Get
        End Property

        ''' <summary>
        ''' Unlike DAO, where a dynaset or snapshot reports only the records reached so far until
        ''' MoveLast is called, this stub always returns the full number of rows.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                Return _rows.Count
            End Get
        End Property
        Public ReadOnly Property EOF As Boolean
            Get
                Return _position >= _rows.Count
            End Get
        End Property
        Public ReadOnly Property BOF As Boolean
            Get
                Return _position < 0 OrElse _rows.Count = 0
            End Get
        End Property
        Public Property NoMatch As Boolean

        Public Sub MoveFirst()
            _position = 0
        End Sub
        ''' <summary>
        ''' Unlike DAO, which raises "No current record" when MoveNext is called at EOF, this stub
        ''' just moves the position further past the end.
        ''' </summary>
        Public Sub MoveNext()
            _position += 1
        End Sub
        Public Sub MoveLast()
            _position = _rows.Count - 1
        End Sub
        ''' <summary>
        ''' StartBookmark is ignored in this stub. DAO moves relative to the bookmarked record when
        ''' one is given.
        ''' </summary>
        Public Sub Move(ByVal Rows As Integer, Optional ByVal StartBookmark As Object = Nothing)
            _position += Rows
        End Sub

        ''' <summary>The index Seek looks in (its first field is the one compared).</summary>
        Public Property Index As String
            Get
                Return _index
            End Get
            Set(value As String)
                _index = value
            End Set
        End Property

        ''' <summary>Goes to the first record whose index field compares to Key1 as Comparison says.</summary>
        Public Sub Seek(ByVal Comparison As String, ByVal Key1 As Object, ParamArray ByVal Keys() As Object)
            ' This stub seeks in any recordset, compares only the first index field with Key1 and
            ' ignores Keys. DAO allows Seek only on a table-type recordset with Index set, and it
            ' matches one key per index field.
            Dim field As String = IndexField()
            Dim found As Integer = _rows.FindIndex(Function(r) Sql.Compare(ValueIn(r, field), Comparison, Key1))
            NoMatch = found < 0
            If Not NoMatch Then _position = found
        End Sub

        Public Sub FindFirst(ByVal Criteria As String)
            FindFrom(0, Criteria)
        End Sub
        Public Sub FindNext(ByVal Criteria As String)
            FindFrom(_position + 1, Criteria)
        End Sub
        Private Sub FindFrom(ByVal start As Integer, ByVal criteria As String)
            For i As Integer = Math.Max(start, 0) To _rows.Count - 1
                If Sql.Matches(_rows(i), criteria) Then
                    _position = i
                    NoMatch = False
                    Return
                End If
            Next
            NoMatch = True
        End Sub

        ''' <summary>
        ''' Edit and Update do nothing in this stub because SetValueOf writes to the row and its
        ''' table at once. In DAO, assigning a field needs Edit or AddNew first, and the change is
        ''' saved only by Update.
        ''' </summary>
        Public Sub Edit()
        End Sub
        Public Sub Update()
        End Sub
        ''' <summary>
        ''' In this stub Close does nothing, so the recordset stays usable, whereas DAO raises an
        ''' error on any later use of a closed recordset.
        ''' </summary>
        Public Sub Close()
        End Sub

        Private Function IndexField() As String
            If _fields.Count = 0 Then Return ""
            Dim table As Node = _fields(0).Parent
            Dim index As Node = If(table Is Nothing, Nothing, table.Find("Index", _index))
            If index IsNot Nothing Then Return index.Str("Fields").Split(";"c)(0)
            Return _fields(0).Name
        End Function

        Private Shared Function ValueIn(ByVal row As Dictionary(Of String, Object), ByVal field As String) As Object
            Dim value As Object = Nothing
            row.TryGetValue(field, value)
            Return value
        End Function

        Friend Function ValueOf(ByVal field As String) As Object
            If EOF OrElse BOF Then Throw New Global.System.Runtime.InteropServices.COMException("No current record.", &H800A0BCD)
            Dim value As Object = ValueIn(_rows(_position), field)
            If value Is Nothing Then Return DBNull.Value
            Dim definition As Node = _fields.Find(Function(f) String.Equals(f.Name, field, StringComparison.OrdinalIgnoreCase))
            Return If(definition Is Nothing, value, Typed(value, CType(definition.Int("Type", DataTypeEnum.dbText), DataTypeEnum)))
        End Function

        ''' <summary>A value read from the file (text) as the field's type holds it.</summary>
        Friend Shared Function Typed(ByVal value As Object, ByVal type As DataTypeEnum) As Object
            If Not TypeOf value Is String Then Return value
            Dim text As String = CStr(value)
            Dim invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Select Case type
                Case DataTypeEnum.dbDate : Return Date.Parse(text, invariant)
                Case DataTypeEnum.dbBoolean : Return Boolean.Parse(text)
                Case DataTypeEnum.dbByte : Return Byte.Parse(text, invariant)
                Case DataTypeEnum.dbInteger : Return Short.Parse(text, invariant)
                Case DataTypeEnum.dbLong : Return Integer.Parse(text, invariant)
                Case DataTypeEnum.dbCurrency, DataTypeEnum.dbDecimal : Return Decimal.Parse(text, invariant)
                Case DataTypeEnum.dbSingle : Return Single.Parse(text, invariant)
                Case DataTypeEnum.dbDouble : Return Double.Parse(text, invariant)
            End Select
            Return text
        End Function

        Friend Sub SetValueOf(ByVal field As String, ByVal value As Object)
            If EOF OrElse BOF Then Throw New Global.System.Runtime.InteropServices.COMException("No current record.", &H800A0BCD)
            _rows(_position)(field) = value
            If _source IsNot Nothing Then _source(_position).SetValue(field, value)
        End Sub
    End Class

    ''' <summary>The fields of a recordset, whose Value reads the current record.</summary>
    Friend Class RecordFields
        Inherits Fields
        Private ReadOnly _record As Recordset
        Friend Sub New(ByVal owner As Node, ByVal record As Recordset)
            MyBase.New(owner)
            _record = record
        End Sub
        Friend Overrides Function Wrap(ByVal node As Node) As Field
            Return New Field(node, _record)
        End Function
    End Class

    ''' <summary>The SELECT statements the stand-in reads.</summary>
    Friend NotInheritable Class Sql

        ''' <summary>
        ''' The stub matches DISTINCT, DISTINCTROW, TOP, GROUP BY and ORDER BY, but it never applies
        ''' them, so duplicates stay, there is no row limit, and rows keep table order. Access would
        ''' apply each of these clauses.
        ''' </summary>
        Private Shared ReadOnly SelectPattern As New Regex("^\s*SELECT\s+(?:DISTINCT\s+|DISTINCTROW\s+|TOP\s+\d+\s+)?(?<list>.*?)\s+FROM\s+(?<from>.*?)(?:\s+WHERE\s+(?<where>.*?))?(?:\s+GROUP\s+BY\s+.*?)?(?:\s+ORDER\s+BY\s+(?<order>.*?))?\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        Friend Shared Function Clean(ByVal name As String) As String
            Return name.Trim().Trim("("c, ")"c).Replace("[", "").Replace("]", "").Trim()
        End Function

        ''' <summary>The tables named in FROM (with their joins) of a statement.</summary>
        Friend Shared Function Tables(ByVal database As Node, ByVal text As String) As List(Of Node)
            Dim result As New List(Of Node)
            Dim m As Match = SelectPattern.Match(If(text, ""))
            If Not m.Success Then Return result
            For Each part As String In Regex.Split(Regex.Replace(m.Groups("from").Value, "\s+ON\s+.*?(?=(\s+(INNER|LEFT|RIGHT)\s+JOIN\s+)|$)", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline), "\s*(?:,|(?:INNER|LEFT|RIGHT)\s+JOIN)\s*", RegexOptions.IgnoreCase)
                Dim name As String = Clean(Regex.Replace(part, "\s+AS\s+.*$", "", RegexOptions.IgnoreCase))
                Dim table As Node = database.Find("Table", name)
                If table Is Nothing Then
                    Dim query As Node = database.Find("Query", name)
                    If query IsNot Nothing Then
                        table = New Node("Table", name)
                        For Each f As Node In SelectFields(database, query.Str("SQL"))
                            table.Add(f)
                        Next
                        For Each r As Dictionary(Of String, Object) In SelectRows(database, query.Str("SQL"))
                            Dim row As Node = table.Add(New Node("Row"))
                            For Each pair As KeyValuePair(Of String, Object) In r
                                row.SetValue(pair.Key, pair.Value)
                            Next
                        Next
                    End If
                End If
                If table IsNot Nothing Then result.Add(table)
            Next
            Return result
        End Function

        ''' <summary>The output fields: copies of the table fields named in the SELECT list (AS gives another name).</summary>
        Friend Shared Function SelectFields(ByVal database As Node, ByVal text As String) As List(Of Node)
            Dim result As New List(Of Node)
            Dim m As Match = SelectPattern.Match(If(text, ""))
            If Not m.Success Then Return result
            Dim sources As List(Of Node) = Tables(database, text)
            For Each item As String In SplitList(m.Groups("list").Value)
                Dim aliasName As String = Nothing
                Dim expression As String = item
                Dim asMatch As Match = Regex.Match(item, "^(?<e>.*)\s+AS\s+(?<a>.+)$", RegexOptions.IgnoreCase)
                If asMatch.Success Then
                    expression = asMatch.Groups("e").Value
                    aliasName = Clean(asMatch.Groups("a").Value)
                End If
                Dim qualified As String() = Clean(expression).Split("."c)
                Dim fieldName As String = qualified(qualified.Length - 1)
                ' A computed column (Count(…) AS N, an expression AS N) is a field of its own.
                If aliasName IsNot Nothing AndAlso expression.Contains("(") Then
                    ' A computed column has no SourceTable or SourceField, so SelectRows finds no
                    ' value for it and ValueOf gives DBNull. Access would compute Count, Sum or
                    ' the expression.
                    Dim computed As New Node("Field", aliasName)
                    computed.SetValue("Type", If(Regex.IsMatch(expression, "^\s*(Count|Sum)\s*\(", RegexOptions.IgnoreCase), CInt(DataTypeEnum.dbLong), CInt(DataTypeEnum.dbText)))
                    computed.SetValue("Expression", expression.Trim())
                    result.Add(computed)
                    Continue For
                End If
                For Each table As Node In sources
                    If qualified.Length > 1 AndAlso Not String.Equals(table.Name, qualified(0), StringComparison.OrdinalIgnoreCase) Then Continue For
                    If fieldName = "*" Then
                        For Each f As Node In table.Items("Field")
                            result.Add(Copy(f, table, Nothing))
                        Next
                        Exit For
                    End If
                    Dim field As Node = table.Find("Field", fieldName)
                    If field IsNot Nothing Then
                        result.Add(Copy(field, table, aliasName))
                        Exit For
                    End If
                Next
            Next
            Return result
        End Function

        Private Shared Function Copy(ByVal field As Node, ByVal table As Node, ByVal aliasName As String) As Node
            Dim result As Node = field.Clone()
            result.SetValue("SourceTable", table.Name)
            result.SetValue("SourceField", field.Name)
            If aliasName IsNot Nothing Then result.Name = aliasName
            Return result
        End Function

        Private Shared Function SplitList(ByVal list As String) As List(Of String)
            Dim result As New List(Of String)
            Dim depth As Integer = 0
            Dim current As New Text.StringBuilder()
            For Each c As Char In list
                If c = "("c Then depth += 1
                If c = ")"c Then depth -= 1
                If c = ","c AndAlso depth = 0 Then
                    result.Add(current.ToString().Trim())
                    current.Clear()
                Else
                    current.Append(c)
                End If
            Next
            If current.ToString().Trim() <> "" Then result.Add(current.ToString().Trim())
            Return result
        End Function

        ''' <summary>The records of a statement: rows of its first table joined on ON equalities, kept where WHERE holds.</summary>
        Friend Shared Function SelectRows(ByVal database As Node, ByVal text As String) As List(Of Dictionary(Of String, Object))
            Dim result As New List(Of Dictionary(Of String, Object))
            Dim m As Match = SelectPattern.Match(If(text, ""))
            If Not m.Success Then Return result
            Dim sources As List(Of Node) = Tables(database, text)
            If sources.Count = 0 Then Return result
            Dim joins As MatchCollection = Regex.Matches(m.Groups("from").Value, "ON\s+(?<a>[\w\[\]\.\s]+?)\s*=\s*(?<b>[\w\[\]\.\s]+?)(?=\)|\s+(INNER|LEFT|RIGHT)\s|$)", RegexOptions.IgnoreCase)
            Dim rows As New List(Of Dictionary(Of String, Object))
            For Each r As Node In sources(0).Items("Row")
                rows.Add(Qualify(r, sources(0).Name))
            Next
            ' Every join here keeps only pairs that have a right-hand row. A LEFT or RIGHT JOIN in
            ' Access would also keep unmatched rows with Nulls, but this stub drops them.
            For i As Integer = 1 To sources.Count - 1
                Dim joined As New List(Of Dictionary(Of String, Object))
                For Each left As Dictionary(Of String, Object) In rows
                    For Each r As Node In sources(i).Items("Row")
                        Dim combined As New Dictionary(Of String, Object)(left, StringComparer.OrdinalIgnoreCase)
                        For Each pair As KeyValuePair(Of String, Object) In Qualify(r, sources(i).Name)
                            If Not combined.ContainsKey(pair.Key) Then combined(pair.Key) = pair.Value
                        Next
                        Dim keep As Boolean = True
                        For Each j As Match In joins
                            Dim a As Object = Nothing, b As Object = Nothing
                            If combined.TryGetValue(Clean(j.Groups("a").Value), a) AndAlso combined.TryGetValue(Clean(j.Groups("b").Value), b) Then
                                keep = keep AndAlso Compare(a, "=", b)
                            End If
                        Next
                        If keep Then joined.Add(combined)
                    Next
                Next
                rows = joined
            Next
            Dim fields As List(Of Node) = SelectFields(database, text)
            For Each row As Dictionary(Of String, Object) In rows
                If m.Groups("where").Success AndAlso Not Matches(row, m.Groups("where").Value) Then Continue For
                Dim output As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each f As Node In fields
                    Dim value As Object = Nothing
                    If Not row.TryGetValue(f.Str("SourceTable") & "." & f.Str("SourceField"), value) Then row.TryGetValue(f.Str("SourceField"), value)
                    output(f.Name) = value
                Next
                result.Add(output)
            Next
            Return result
        End Function

        ' A row's values under their own names and under Table.Field.
        Private Shared Function Qualify(ByVal row As Node, ByVal table As String) As Dictionary(Of String, Object)
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each key As String In row.Order
                values(key) = row.Values(key)
                values(table & "." & key) = row.Values(key)
            Next
            Return values
        End Function

        ''' <summary>WHERE / FindFirst criteria: comparisons (=, &lt;&gt;, &lt;, &gt;, &lt;=, &gt;=, Like) joined by AND / OR.</summary>
        Friend Shared Function Matches(ByVal row As Dictionary(Of String, Object), ByVal criteria As String) As Boolean
            Dim text As String = criteria.Trim()
            While text.StartsWith("(") AndAlso text.EndsWith(")")
                text = text.Substring(1, text.Length - 2).Trim()
            End While
            Dim orParts As String() = Regex.Split(text, "\s+OR\s+", RegexOptions.IgnoreCase)
            If orParts.Length > 1 Then Return Array.Exists(orParts, Function(p) Matches(row, p))
            Dim andParts As String() = Regex.Split(text, "\s+AND\s+", RegexOptions.IgnoreCase)
            If andParts.Length > 1 Then Return Array.TrueForAll(andParts, Function(p) Matches(row, p))
            Dim m As Match = Regex.Match(text, "^(?<f>.+?)\s*(?<op><>|<=|>=|=|<|>|\s+Like\s+)\s*(?<v>.+)$", RegexOptions.IgnoreCase)
            ' A criterion this reader cannot parse counts as true, so every row is kept, where
            ' Access would report a syntax error.
            If Not m.Success Then Return True
            Dim value As Object = Nothing
            row.TryGetValue(Clean(m.Groups("f").Value), value)
            Return Compare(value, m.Groups("op").Value.Trim(), Literal(m.Groups("v").Value.Trim()))
        End Function

        Private Shared Function Literal(ByVal text As String) As Object
            If text.Length >= 2 AndAlso (text(0) = """"c OrElse text(0) = "'"c) Then Return text.Substring(1, text.Length - 2)
            If text.Length >= 2 AndAlso text(0) = "#"c Then Return Date.Parse(text.Trim("#"c), Globalization.CultureInfo.InvariantCulture)
            Return text
        End Function

        Friend Shared Function Compare(ByVal value As Object, ByVal op As String, ByVal other As Object) As Boolean
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return False
            Dim c As Integer
            Dim a As Double, b As Double
            Dim da As Date, db As Date
            If Double.TryParse(value.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, a) AndAlso Double.TryParse(other.ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, b) Then
                c = a.CompareTo(b)
            ElseIf (TypeOf value Is Date OrElse Date.TryParse(value.ToString(), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, da)) AndAlso (TypeOf other Is Date OrElse Date.TryParse(other.ToString(), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, db)) Then
                If TypeOf value Is Date Then da = CDate(value)
                If TypeOf other Is Date Then db = CDate(other)
                c = da.CompareTo(db)
            Else
                If op.Equals("Like", StringComparison.OrdinalIgnoreCase) Then Return value.ToString() Like other.ToString().Replace("%", "*")
                c = String.Compare(value.ToString(), other.ToString(), StringComparison.OrdinalIgnoreCase)
            End If
            Select Case op.ToLowerInvariant()
                Case "=", "like" : Return c = 0
                Case "<>" : Return c <> 0
                Case "<" : Return c < 0
                Case ">" : Return c > 0
                Case "<=" : Return c <= 0
                Case ">=" : Return c >= 0
            End Select
            Return False
        End Function

    End Class

End Namespace
