' Builds order-by terms from enum members. Each clause pairs a field enum value with a direction
' and renders both as text, and ParameterList's comma join gives the full ordering, such as "Name
' ASC,Date DESC" if those are the members' string values.
Imports Jalralor.Common.Extensions
Imports Jalralor.Common.SqlClient.Enums
Namespace SqlClient.Parameters
	Public Class OrderByClause(Of T As Structure)
		Inherits Parameter(Of T)

		''' <summary>
		''' Kept apart from the base Value, so HasValue stays False for clauses.
		''' </summary>
		Private _field As T
		Private _order As enuOrder

		Public Overridable Shadows Property Field() As T
			Get
				Return Me._field
			End Get
			Set(ByVal Value As T)
				Me._field = Value
			End Set
		End Property

		Public Overridable Shadows Property Order() As enuOrder
			Get
				Return Me._order
			End Get
			Set(ByVal Value As enuOrder)
				Me._order = Value
			End Set
		End Property

		Public Sub New(ByVal [field] As T)
			Me.New([field], enuOrder.Ascending)
		End Sub

		Public Sub New(ByVal [field] As T, ByVal order As enuOrder)
			Me.Field = [field]
			Me.Order = order
		End Sub

		Public Overrides Function GetValue() As String
			Dim value As String

			' Boxing to System.Enum lets the Enum extension apply; T must be an enum, because any
			' other structure fails this conversion.
			value = CType(Convert.ChangeType(Me.Field, GetType(System.Enum)), System.Enum).GetStringValue()
			value &= " " & Me.Order.GetStringValue()

			Return value
		End Function
	End Class

	Public Class OrderByClauseList(Of T As Structure)
		Inherits ParameterList

		Public Overloads Sub Add(ByVal item As T)
			MyBase.Add(New OrderByClause(Of T)(item))
		End Sub

		Public Overloads Sub Add(ByVal item As T, ByVal order As enuOrder)
			MyBase.Add(New OrderByClause(Of T)(item, order))
		End Sub

	End Class

End Namespace
