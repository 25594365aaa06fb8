' Generic parameter that holds a typed value and whether one was assigned, rendered as text
' through IParameter.GetValue. ParameterList collects such parameters and joins their non-empty
' texts with commas.
Namespace SqlClient.Parameters
	Public Class Parameter(Of T)
		Implements Parameters.IParameter

		Protected _value As T
		''' <summary>
		''' True after the value constructor or the Value setter, even when the assigned value is
		''' Nothing; the parameterless constructor leaves it False.
		''' </summary>
		Protected _hasValue As Boolean

		Public Sub New()
		End Sub
		Public Sub New(ByVal value As T)
			Me._value = value
			Me._hasValue = True
		End Sub

		Public ReadOnly Property HasValue() As Boolean
			Get
				Return Me._hasValue
			End Get
		End Property

		Public Property Value() As T
			Get
				Return Me._value
			End Get
			Set(ByVal Value As T)
				Me._value = Value
				Me._hasValue = True
			End Set
		End Property

		Public Overridable Function GetValue() As String Implements IParameter.GetValue
			' For a value type T this test is False, so default values still render: 0 gives "0".
			If Me._value Is Nothing Then Return ""
			Return Me._value.ToString()
		End Function

		Public Overloads Shared Narrowing Operator CType(ByVal value As Parameter(Of T)) As T
			Return value.Value
		End Operator

		Public Overloads Shared Widening Operator CType(ByVal value As T) As Parameter(Of T)
			Return New Parameter(Of T)(value)
		End Operator
	End Class

	Public Class ParameterList
		Inherits List(Of IParameter)

		Public Overridable Function GetParametersValue() As String
			Dim sValue As String
			Dim sbValue As New Text.StringBuilder

			sValue = ""
			For Each param As IParameter In Me
				sValue = param.GetValue()
				' Empty texts are skipped, so values "1", "" and "3" give "1,3". The trailing
				' comma after the last kept value is removed below, and an empty list gives "".
				If sValue.Length > 0 Then
					sbValue.Append(sValue)
					sbValue.Append(",")
				End If
			Next
			If sbValue.Length > 0 Then
				sbValue.Remove(sbValue.Length - 1, 1)
			End If

			Return sbValue.ToString()
		End Function
	End Class
End Namespace
