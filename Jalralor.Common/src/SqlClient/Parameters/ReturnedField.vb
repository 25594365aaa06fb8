' Field selection built from enum members: each ReturnedField renders one enum value as text, and
' the list's comma join gives the field list.
Imports Jalralor.Common.Extensions
Imports Jalralor.Common.SqlClient.Enums
Namespace SqlClient.Parameters
	Public Class ReturnedField(Of T As Structure)
		Inherits Parameter(Of T)

#Region " Members "
		Private _field As T
#End Region

#Region " Public Properties "
		Public Overridable Shadows Property Field() As T
			Get
				Return Me._field
			End Get
			Set(ByVal Value As T)
				Me._field = Value
			End Set
		End Property
#End Region


		Public Sub New(ByVal [field] As T)
			Me.Field = [field]
		End Sub

#Region " Public Overridable Methods "

		Public Overrides Function GetValue() As String
			Dim value As String

			value = CType(Convert.ChangeType(Me.Field, GetType(System.Enum)), System.Enum).GetStringValue()

			Return value
		End Function
#End Region
	End Class

	Public Class ReturnedFieldList(Of T As Structure)
		Inherits ParameterList

		''' <summary>
		''' Shadows hides every inherited Add by name, so through this type only enum values can be
		''' added. OrderByClauseList uses Overloads instead and keeps List.Add(IParameter) visible.
		''' </summary>
		Public Shadows Sub Add(ByVal item As T)
			MyBase.Add(New ReturnedField(Of T)(item))
		End Sub
	End Class

End Namespace
