' State parameters hold integer state codes as text. The read form accumulates requested states
' either as one OR-combined number or as a comma list with a query-type prefix on each entry. The
' write form lists additions and removals, or stores a single replacement. Both expose Value as
' read-only, so the text is built only through these methods.
Imports Jalralor.Common.Extensions
Namespace SqlClient.Parameters

	Public MustInherit Class StateParameter(Of [Enum])
		Inherits Parameter(Of String)

		Public Shadows ReadOnly Property Value() As String
			Get
				Return Me._value
			End Get
		End Property

	End Class

	Public Class ReadStateParameter(Of [Enum])
		Inherits StateParameter(Of [Enum])

		Public Overridable Shadows Sub [Get](ByVal value As [Enum])
			' Values are combined with bitwise Or, so Get 2 then Get 4 stores "6". This overload
			' needs the stored text to be a plain integer, so it cannot follow the prefixed
			' overload.
			If IsNothing(Me._value) OrElse Me._value.Length = 0 Then
				Me._value = CStr(Convert.ToInt32(value))
				Me._hasValue = True
			Else
				Me._value = CStr(Convert.ToInt32(Me._value) Or Convert.ToInt32(value))
				Me._hasValue = True
			End If
		End Sub

		''' <summary>
		''' Use when data field contain a concatenated string of states
		''' </summary>
		Public Overridable Shadows Sub [Get](ByVal value As [Enum], ByVal eQueryType As Enums.enuQueryType)
			If IsNothing(Me._value) OrElse Me._value.Length = 0 Then
				' Each call adds one entry made of the query type's string value followed by the
				' state number, with entries separated by commas.
				Me._value = eQueryType.GetStringValue() & Convert.ToInt32(value).ToString()
				Me._hasValue = True
			Else
				Me._value = Me._value & "," & eQueryType.GetStringValue() & Convert.ToInt32(value).ToString()
				Me._hasValue = True
			End If
		End Sub

	End Class

	Public Class WriteStateParameter(Of T)
		Inherits StateParameter(Of T)

		''' <summary>
		''' With no arguments nothing is added, leaving Value Nothing and HasValue False.
		''' </summary>
		Public Sub New(ByVal ParamArray values() As T)
			For Each value As T In values
				Me.Add(value)
			Next
		End Sub

		Public Overridable Shadows Sub Add(ByVal value As T)
			' Add appends "+" and the number, so 2 gives "+2", then 4 gives "+2,+4". Remove appends
			' "-2" the same way and Replace stores "2".
			Me._value = If(String.IsNullOrEmpty(Me._value), "", Me._value & ",") & "+" & Convert.ToInt32(value).ToString()
			Me._hasValue = True
		End Sub

		Public Overridable Shadows Sub Remove(ByVal value As T)
			Me._value = If(String.IsNullOrEmpty(Me._value), "", Me._value & ",") & "-" & Convert.ToInt32(value).ToString()
			Me._hasValue = True
		End Sub

		Public Overridable Shadows Sub Replace(ByVal value As T)
			' Discards all earlier additions and removals.
			Me._value = Convert.ToInt32(value).ToString()
			Me._hasValue = True
		End Sub

	End Class
End Namespace
