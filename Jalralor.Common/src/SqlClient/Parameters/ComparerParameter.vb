' Typed parameter value paired with a comparison operator, which GetComparer exposes as text.
' Converting a bare T to this type gives the Equals comparer, and converting back returns only the
' value.
Imports Jalralor.Common.Extensions
Imports Jalralor.Common.SqlClient.Enums
Namespace SqlClient.Parameters
	Public Class ComparerParameter(Of T)
		Inherits Parameter(Of T)

		Private _comparer As enuComparer

		Public Sub New(ByVal value As T, Optional ByVal comparer As enuComparer = enuComparer.Equals)
			MyBase.New(value)
			Me._comparer = comparer
		End Sub

		Public Function GetComparer() As String
			Return Me._comparer.GetStringValue
		End Function

		''' <summary>
		''' Converting a Nothing parameter throws NullReferenceException, because Value is read on
		''' it.
		''' </summary>
		Public Overloads Shared Narrowing Operator CType(ByVal value As ComparerParameter(Of T)) As T
			Return value.Value
		End Operator

		Public Overloads Shared Widening Operator CType(ByVal value As T) As ComparerParameter(Of T)
			Return New ComparerParameter(Of T)(value, enuComparer.Equals)
		End Operator
	End Class

End Namespace
