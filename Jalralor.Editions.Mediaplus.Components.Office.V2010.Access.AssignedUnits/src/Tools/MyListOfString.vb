Namespace Tools
	''' <summary>
	'''     C() ° Class permetant de manipuler ou de contrôler des List of string,
	'''     Equals peut être utiliser avec des Linq (--> Equals peut être utilisé)
	'''     il vaut quand meme mierux utiliser Generic.List(Of String)
	''' </summary>
	Public Class MyListOfString
		Inherits Generic.List(Of String)

		''' <summary>
		'''     F()° Comparer deux listes
		''' </summary>
		''' <param name="obj">Liste de string a comparer</param>
		''' <returns>True si les listes sont égales</returns>
		Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
			' Returns before tracing starts, so null or non-list arguments leave no trace. A
			' MyListOfString also passes this check because it inherits List(Of String).
			If (obj Is Nothing OrElse Not (TypeOf obj Is Generic.List(Of String))) Then
				Return False
			End If
			Dim oListeCible As Generic.List(Of String) = CType(obj, Generic.List(Of String))
			TraceHelp.DebutTrace(Me.GetType.ToString(), "Equals")
			' Different lengths end the comparison before any item is read.
			If Me.Count <> oListeCible.Count Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "Equals")
				Return False
			End If
			For i As Integer = 0 To oListeCible.Count - 1
				' Ordered comparison: the same strings in another order give False.
				If Item(i) <> oListeCible.Item(i) Then
					TraceHelp.FinTrace(Me.GetType.ToString(), "Equals")
					Return False
				End If
			Next
			TraceHelp.FinTrace(Me.GetType.ToString(), "Equals")
			Return True
		End Function

		''' <summary>
		'''     F()° Comparer deux listes dans l'ordre ou non
		''' </summary>
		''' <param name="bSort">False = Non trié, comparaison couteuse, True = Trié, comparaison moins couteuse</param>
		''' <param name="obj">Liste de string a comparer</param>
		''' <returns>True si les listes sont égales</returns>
		Public Overloads Function Equals(ByVal obj As Object,
		                                 ByVal bSort As Boolean) As Boolean
			Dim iCount As Integer = 0
			If (obj Is Nothing OrElse Not (TypeOf obj Is Generic.List(Of String))) Then
				Return False
			End If
			Dim oListeCible As Generic.List(Of String) = CType(obj, Generic.List(Of String))
			' The null and type checks above run before tracing, as in the other Equals.
			TraceHelp.DebutTrace(Me.GetType.ToString(), "Equals")
			If Me.Count <> oListeCible.Count Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "Equals")
				Return False
			End If
			' True means the caller takes both lists as already in the same order, so the cheaper
			' positional comparison is used.
			If bSort Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "Equals")
				Return Equals(obj)
			End If
			' Each item here counts at most once, at its first match among target items not yet used.
			' iCount therefore ranges from 0 to Count. Example: {"a","b"} against {"b","a"} counts
			' 2 and gives True.
			Dim bUtilise(oListeCible.Count - 1) As Boolean
			For i As Integer = 0 To Count - 1
				For j As Integer = 0 To oListeCible.Count - 1
					If Not bUtilise(j) AndAlso Item(i) = oListeCible.Item(j) Then
						bUtilise(j) = True
						iCount = iCount + 1
						Exit For
					End If
				Next
			Next
			' The counts were already checked equal, so this holds only when every item here found
			' a match.
			If iCount <> oListeCible.Count Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "Equals")
				Return False
			End If
			TraceHelp.FinTrace(Me.GetType.ToString(), "Equals")
			Return True
		End Function

		''' <summary>
		'''     F()° Copie et trie une liste
		''' </summary>
		''' <returns>Liste de string triée</returns>
		Public Function copyAndSort() As Generic.List(Of String)
			' GetRange copies the items, so sorting the copy leaves this list's order unchanged.
			Dim bl2 As Generic.List(Of String) = GetRange(0, Count)
			bl2.Sort()
			Return bl2
		End Function
	End Class
End Namespace
