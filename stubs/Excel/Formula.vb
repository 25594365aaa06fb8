' Stand-in for Microsoft Office (Excel object model, Microsoft.Office.Interop.Excel): not the real product; only the members this project calls.
' A small formula evaluator for the stand-in's cells and Worksheet.Evaluate: numbers, text, TRUE/FALSE,
' cell and range references (other sheets too), defined names, + - * / ^ & % and comparisons, and
' the common functions (SUM, AVERAGE, MIN, MAX, COUNT, COUNTA, IF, AND, OR, NOT, ROUND, ABS,
' ISERROR, ISNUMBER, CONCATENATE, SUMIF, COUNTIF, DATE, TODAY, NOW, PMT). French function names are read too.
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Tokenizes a formula in the constructor, then evaluates it by recursive descent from
    ''' Comparison down to Primary, each level binding tighter than the one above. Ranges stay Range
    ''' objects until Scalar or Values reads them, and Evaluate turns FormatException, COMException
    ''' and InvalidCastException into #NAME?, #REF! and #VALUE!.
    ''' </summary>
    Friend NotInheritable Class FormulaEngine

        ''' <summary>
        ''' A number must start with a digit here, so "=.5", which Excel reads as 0.5, gives #NAME?.
        ''' </summary>
        Private Shared ReadOnly Tokenizer As New Regex(
            "\s*(?:(?<str>""(?:[^""]|"""")*"")|(?<ref>(?:(?:'[^']+'|[A-Za-z_][\w\.]*)!)?\$?[A-Za-z]{1,3}\$?\d+(?::\$?[A-Za-z]{1,3}\$?\d+)?(?![\w(]))|(?<num>\d+(?:\.\d+)?(?:[eE][+-]?\d+)?)|(?<name>[A-Za-z_][\w\.]*)|(?<op><>|<=|>=|[-+*/^&=<>%(),;:]))")

        Private ReadOnly _sheet As Worksheet
        Private ReadOnly _tokens As New List(Of KeyValuePair(Of String, String))
        Private _pos As Integer

        Private Sub New(ByVal sheet As Worksheet, ByVal text As String)
            _sheet = sheet
            Dim at As Integer = 0
            Do While at < text.Length
                Dim m As Match = Tokenizer.Match(text, at)
                If Not m.Success OrElse m.Index <> at OrElse m.Length = 0 Then
                    If text.Substring(at).Trim().Length = 0 Then Exit Do
                    Throw New FormatException("#NAME?")
                End If
                For Each kind As String In {"str", "ref", "num", "name", "op"}
                    If m.Groups(kind).Success Then _tokens.Add(New KeyValuePair(Of String, String)(kind, m.Groups(kind).Value))
                Next
                at += m.Length
            Loop
        End Sub

        ''' <summary>The value of a formula (without "="); an error value when it cannot be computed.</summary>
        Friend Shared Function Evaluate(ByVal sheet As Worksheet, ByVal formula As String, Optional ByVal forCell As Boolean = False) As Object
            Try
                Dim engine As New FormulaEngine(sheet, formula)
                Dim result As Object = engine.Comparison()
                If engine._pos < engine._tokens.Count Then Return New ErrorValue("#NAME?")
                If TypeOf result Is Range Then
                    Dim r As Range = CType(result, Range)
                    result = If(forCell OrElse r.Count = 1, r.CellValue(), r.Value)
                End If
                Return If(forCell AndAlso result Is Nothing, 0.0, result)
            Catch ex As FormatException
                Return New ErrorValue("#NAME?")
            Catch ex As System.Runtime.InteropServices.COMException
                Return New ErrorValue("#REF!")
            Catch ex As InvalidCastException
                Return New ErrorValue("#VALUE!")
            End Try
        End Function

        ''' <summary>A formula as the user's language writes it: ";" between arguments where "," is the decimal mark.</summary>
        Friend Shared Function ToLocal(ByVal formula As String) As String
            If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "," Then Return formula
            Return Regex.Replace(formula, "(""[^""]*"")|,|(\d)\.(\d)", Function(m) If(m.Groups(1).Success, m.Value, If(m.Value = ",", ";", m.Groups(2).Value & "," & m.Groups(3).Value)))
        End Function

        Friend Shared Function FromLocal(ByVal formula As String) As String
            If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator <> "," Then Return formula
            Return Regex.Replace(formula, "(""[^""]*"")|;|(\d),(\d)", Function(m) If(m.Groups(1).Success, m.Value, If(m.Value = ";", ",", m.Groups(2).Value & "." & m.Groups(3).Value)))
        End Function

        Private Function Peek() As String
            Return If(_pos < _tokens.Count, _tokens(_pos).Value, Nothing)
        End Function

        Private Function Accept(ByVal ParamArray ops As String()) As String
            If _pos < _tokens.Count AndAlso _tokens(_pos).Key = "op" AndAlso ops.Contains(_tokens(_pos).Value) Then
                _pos += 1
                Return _tokens(_pos - 1).Value
            End If
            Return Nothing
        End Function

        Private Function Comparison() As Object
            Dim left As Object = Concatenation()
            Do
                Dim op As String = Accept("=", "<>", "<", ">", "<=", ">=")
                If op Is Nothing Then Return left
                Dim right As Object = Concatenation()
                Dim l As Object = Scalar(left), r As Object = Scalar(right)
                If TypeOf l Is ErrorValue Then Return l
                If TypeOf r Is ErrorValue Then Return r
                Dim c As Integer
                ' Text that parses as a number compares numerically here, so "1"=1 is TRUE, where
                ' Excel gives FALSE and ranks any text above any number.
                If IsNumber(l) AndAlso IsNumber(r) Then c = ToNumber(l).CompareTo(ToNumber(r)) Else c = String.Compare(ToText(l), ToText(r), StringComparison.OrdinalIgnoreCase)
                Select Case op
                    Case "=" : left = (c = 0)
                    Case "<>" : left = (c <> 0)
                    Case "<" : left = (c < 0)
                    Case ">" : left = (c > 0)
                    Case "<=" : left = (c <= 0)
                    Case ">=" : left = (c >= 0)
                End Select
            Loop
        End Function

        Private Function Concatenation() As Object
            Dim left As Object = Additive()
            Do While Accept("&") IsNot Nothing
                Dim right As Object = Additive()
                Dim l As Object = Scalar(left), r As Object = Scalar(right)
                If TypeOf l Is ErrorValue Then Return l
                If TypeOf r Is ErrorValue Then Return r
                left = ToText(l) & ToText(r)
            Loop
            Return left
        End Function

        Private Function Additive() As Object
            Dim left As Object = Multiplicative()
            Do
                Dim op As String = Accept("+", "-")
                If op Is Nothing Then Return left
                left = Arithmetic(left, Multiplicative(), op)
            Loop
        End Function

        Private Function Multiplicative() As Object
            Dim left As Object = Power()
            Do
                Dim op As String = Accept("*", "/")
                If op Is Nothing Then Return left
                left = Arithmetic(left, Power(), op)
            Loop
        End Function

        Private Function Power() As Object
            Dim left As Object = Unary()
            Do While Accept("^") IsNot Nothing
                left = Arithmetic(left, Unary(), "^")
            Loop
            Return left
        End Function

        Private Function Unary() As Object
            Dim op As String = Accept("-", "+")
            If op IsNot Nothing Then
                Dim operand As Object = Unary()
                Return If(op = "-", Arithmetic(0.0, operand, "-"), Arithmetic(0.0, operand, "+"))
            End If
            Dim value As Object = Primary()
            If Accept("%") IsNot Nothing Then value = Arithmetic(value, 100.0, "/")
            Return value
        End Function

        Private Function Arithmetic(ByVal left As Object, ByVal right As Object, ByVal op As String) As Object
            Dim l As Object = Scalar(left), r As Object = Scalar(right)
            If TypeOf l Is ErrorValue Then Return l
            If TypeOf r Is ErrorValue Then Return r
            If Not IsNumber(l) OrElse Not IsNumber(r) Then Return New ErrorValue("#VALUE!")
            Dim a As Double = ToNumber(l), b As Double = ToNumber(r)
            Select Case op
                Case "+" : Return a + b
                Case "-" : Return a - b
                Case "*" : Return a * b
                Case "/" : Return If(b = 0, CObj(New ErrorValue("#DIV/0!")), a / b)
                Case Else : Return Math.Pow(a, b)
            End Select
        End Function

        Private Function Primary() As Object
            If _pos >= _tokens.Count Then Throw New FormatException()
            Dim token As KeyValuePair(Of String, String) = _tokens(_pos)
            _pos += 1
            Select Case token.Key
                Case "num"
                    Return Double.Parse(token.Value, Globalization.CultureInfo.InvariantCulture)
                Case "str"
                    Return token.Value.Substring(1, token.Value.Length - 2).Replace("""""", """")
                Case "ref"
                    Return Range.Parse(_sheet, token.Value)
                Case "name"
                    If Accept("(") IsNot Nothing Then
                        Dim args As New List(Of Object)
                        If Accept(")") Is Nothing Then
                            Do
                                args.Add(Comparison())
                            Loop While Accept(",", ";") IsNot Nothing
                            If Accept(")") Is Nothing Then Throw New FormatException()
                        End If
                        Return CallFunction(token.Value.ToUpperInvariant(), args)
                    End If
                    Select Case token.Value.ToUpperInvariant()
                        Case "TRUE", "VRAI" : Return True
                        Case "FALSE", "FAUX" : Return False
                    End Select
                    Return Range.Parse(_sheet, token.Value)
                Case Else
                    If token.Value = "(" Then
                        Dim inner As Object = Comparison()
                        If Accept(")") Is Nothing Then Throw New FormatException()
                        Return inner
                    End If
            End Select
            Throw New FormatException()
        End Function

        Private Shared Function Values(ByVal args As IEnumerable(Of Object)) As List(Of Object)
            Dim all As New List(Of Object)
            For Each a As Object In args
                If TypeOf a Is Range Then
                    all.AddRange(CType(a, Range).CellList().Select(Function(c) c.CellValue()))
                Else
                    all.Add(a)
                End If
            Next
            Return all
        End Function

        Private Function CallFunction(ByVal name As String, ByVal args As List(Of Object)) As Object
            Select Case name
                Case "ISERROR", "ESTERREUR"
                    Return TypeOf Scalar(args(0)) Is ErrorValue
                Case "ISNUMBER", "ESTNUM"
                    ' Nothing and TRUE/FALSE count as numbers in IsNumber, so ISNUMBER(TRUE) gives
                    ' TRUE here, where Excel gives FALSE.
                    Return IsNumber(Scalar(args(0))) AndAlso Not TypeOf Scalar(args(0)) Is String
                Case "IF", "SI"
                    Dim test As Object = Scalar(args(0))
                    If TypeOf test Is ErrorValue Then Return test
                    ' Text other than "TRUE" is simply false here, where Excel gives #VALUE! for a
                    ' test such as "abc".
                    If ToBool(test) Then Return If(args.Count > 1, args(1), True)
                    Return If(args.Count > 2, args(2), False)
                Case "AND", "ET"
                    ' A cell value of Nothing or text counts as FALSE through ToBool, so AND over
                    ' a range holding a blank gives FALSE, whereas Excel ignores blanks and text
                    ' in references.
                    Return Values(args).All(Function(v) ToBool(v))
                Case "OR", "OU"
                    Return Values(args).Any(Function(v) ToBool(v))
                Case "NOT", "NON"
                    Return Not ToBool(Scalar(args(0)))
                Case "CONCATENATE", "CONCATENER"
                    Return String.Concat(args.Select(Function(a) ToText(Scalar(a))))
                Case "TODAY", "AUJOURDHUI"
                    Return Date.Today
                Case "NOW", "MAINTENANT"
                    Return Date.Now
                Case "PMT", "VPM"
                    Dim rate As Double = ToNumber(Scalar(args(0))), periods As Double = ToNumber(Scalar(args(1))), present As Double = ToNumber(Scalar(args(2)))
                    Dim future As Double = If(args.Count > 3, ToNumber(Scalar(args(3))), 0)
                    If rate = 0 Then Return -(present + future) / periods
                    Dim factor As Double = Math.Pow(1 + rate, periods)
                    Return -(present * factor + future) * rate / ((factor - 1) * If(args.Count > 4 AndAlso ToBool(Scalar(args(4))), 1 + rate, 1))
                Case "DATE"
                    ' Years are taken as written, so DATE(99,1,1) falls in year 99, whereas Excel
                    ' adds 1900 to years below 1900.
                    Return New Date(CInt(ToNumber(Scalar(args(0)))), 1, 1).AddMonths(CInt(ToNumber(Scalar(args(1)))) - 1).AddDays(ToNumber(Scalar(args(2))) - 1)
            End Select
            Dim all As List(Of Object) = Values(args)
            Dim errorValue As Object = all.FirstOrDefault(Function(v) TypeOf v Is ErrorValue)
            If errorValue IsNot Nothing Then Return errorValue
            ' Text is always dropped and TRUE/FALSE always kept, whether typed or read from cells,
            ' so SUM("3",1) gives 1 here and 4 in Excel, which also ignores logicals in
            ' references.
            Dim numbers As List(Of Double) = all.Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is String AndAlso IsNumber(v)).Select(Function(v) ToNumber(v)).ToList()
            Select Case name
                Case "SUM", "SOMME" : Return numbers.Sum()
                Case "AVERAGE", "MOYENNE" : Return If(numbers.Count = 0, CObj(New ErrorValue("#DIV/0!")), numbers.Average())
                Case "MIN" : Return If(numbers.Count = 0, 0.0, numbers.Min())
                Case "MAX" : Return If(numbers.Count = 0, 0.0, numbers.Max())
                Case "COUNT", "NB" : Return CDbl(numbers.Count)
                Case "COUNTA", "NBVAL" : Return CDbl(all.Where(Function(v) v IsNot Nothing).Count())
                Case "ABS" : Return Math.Abs(ToNumber(Scalar(args(0))))
                ' Math.Round throws ArgumentOutOfRangeException for negative digits, and Evaluate
                ' does not catch it, so ROUND(x,-1), valid in Excel, fails here.
                Case "ROUND", "ARRONDI" : Return Math.Round(ToNumber(Scalar(args(0))), CInt(ToNumber(Scalar(args(1)))), MidpointRounding.AwayFromZero)
                Case "SUMIF", "SOMME.SI", "COUNTIF", "NB.SI"
                    Dim cells As List(Of Range) = CType(args(0), Range).CellList()
                    Dim sumCells As List(Of Range) = If(args.Count > 2, CType(args(2), Range).CellList(), cells)
                    Dim criteria As Object = Scalar(args(1))
                    Dim total As Double = 0, count As Double = 0
                    For i As Integer = 0 To cells.Count - 1
                        If Matches(cells(i).CellValue(), criteria) Then
                            count += 1
                            If i < sumCells.Count AndAlso IsNumber(sumCells(i).CellValue()) Then total += ToNumber(sumCells(i).CellValue())
                        End If
                    Next
                    Return If(name.StartsWith("COUNT") OrElse name.StartsWith("NB"), count, total)
            End Select
            Return New ErrorValue("#NAME?")
        End Function

        Private Shared Function Matches(ByVal value As Object, ByVal criteria As Object) As Boolean
            Dim text As String = ToText(criteria)
            Dim m As Match = Regex.Match(text, "^(<>|<=|>=|<|>|=)?(.*)$")
            Dim op As String = m.Groups(1).Value, operand As String = m.Groups(2).Value
            Dim n As Double
            Dim c As Integer
            ' Criteria take no * or ? wildcards, unlike Excel, and a Nothing cell value counts as
            ' the number 0, so "<5" matches blank cells, which Excel skips.
            If Double.TryParse(operand, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, n) AndAlso IsNumber(value) Then
                c = ToNumber(value).CompareTo(n)
            Else
                c = String.Compare(ToText(value), operand, StringComparison.OrdinalIgnoreCase)
            End If
            Select Case op
                Case "<>" : Return c <> 0
                Case "<=" : Return c <= 0
                Case ">=" : Return c >= 0
                Case "<" : Return c < 0
                Case ">" : Return c > 0
            End Select
            Return c = 0
        End Function

        Private Shared Function Scalar(ByVal value As Object) As Object
            If TypeOf value Is Range Then Return CType(value, Range).CellValue()
            Return value
        End Function

        Private Shared Function IsNumber(ByVal value As Object) As Boolean
            If value Is Nothing OrElse TypeOf value Is Boolean OrElse TypeOf value Is Date Then Return True
            If TypeOf value Is String Then
                Dim n As Double
                Return Double.TryParse(CStr(value), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, n)
            End If
            Return TypeOf value Is Double OrElse TypeOf value Is Integer OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal OrElse TypeOf value Is Long OrElse TypeOf value Is Short
        End Function

        Private Shared Function ToNumber(ByVal value As Object) As Double
            If value Is Nothing Then Return 0
            If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
            If TypeOf value Is Date Then Return CDate(value).ToOADate()
            If TypeOf value Is String Then Return Double.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
            Return Convert.ToDouble(value)
        End Function

        Private Shared Function ToBool(ByVal value As Object) As Boolean
            If TypeOf value Is String Then Return String.Equals(CStr(value), "TRUE", StringComparison.OrdinalIgnoreCase)
            Return ToNumber(value) <> 0
        End Function

        Private Shared Function ToText(ByVal value As Object) As String
            If value Is Nothing Then Return ""
            If TypeOf value Is Boolean Then Return If(CBool(value), "TRUE", "FALSE")
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
