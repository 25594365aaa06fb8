Imports MFControl = Microsoft.Office.Interop.Access

Namespace Tools
	''' <summary>
	''' Reads controls and record sources of forms open in the Access application held by
	''' ApplicationManager. Names are always compared case-insensitively through ToLower.
	''' </summary>
	Public Class MyForm
		
		''' <summary>
		'''     F()° Récupère les controls nom et type d'un form
		''' </summary>
		''' <param name="sNameForm">Nom du form</param>
		''' <returns>Liste de string[Nom Control][Type Control]</returns>
		Public Function GetControlNameType(ByVal sNameForm As String) _
			As Generic.List(Of String())
			Dim oControlAcces As MFControl.Control
			Dim oListForm As New Generic.List(Of String())

			' Every exit path below calls FinTrace, so each DebutTrace is balanced. Keep that
			' pairing on any new Return.
			TraceHelp.DebutTrace("MyForm", "GetControlNameType")
			' The form is looked up again on every pass. sNameForm must name a form that is open
			' in Access.
			For i As Integer = 0 To _
				My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls.Count - 1
				oControlAcces = My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls.Item(i)
				' The second entry is the type name of the runtime object, not the Access
				' ControlType number that getControlType returns.
				oListForm.Add(New String() {oControlAcces.Name, TypeName(oControlAcces)})
			Next
			TraceHelp.FinTrace("MyForm", "GetControlNameType")
			Return oListForm
		End Function

		''' <summary>
		'''     F()° Récupère les controls nom et type d'un form dont le nom est passé en paramètre (si formulaire ouvert)
		'''     sinon regarde si le subform est appelé par un autre form sinon recherche dans le sfrmpadre
		''' </summary>
		''' <param name="sNameForm">
		''' Nom du subform ou du form possédant le subform, cas subform d'un subform il faut aller chercher
		''' le subform dans le subform d'où le deuxième paramètre
		''' </param>
		''' <param name="sNameSubForm">Nom du subform le plus profond </param>
		''' <param name="sNameSourceSubForm">Nom du subform si MouseOver </param>
		''' <returns>Liste de string[Nom Control][Type Control]</returns>
		Public Function GetControlNameType(ByVal sNameForm As String, ByVal sNameSubForm As String, _
		                                   ByVal sNameSourceSubForm As String) As Generic.List(Of String())
			Dim oControlAcces As MFControl.Control
			Dim oFormAcces As MFControl.Form = Nothing
			Dim oListControl As New Generic.List(Of String())
			Dim bForm As Boolean = False

			TraceHelp.DebutTrace("MyForm", "GetControlNameType")
			'Provient d'un form ouvert
			For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Count - 1
				' The loop does not stop at the first match. If several open forms share the name,
				' the controls of each are appended to the same list.
				If My.Component.ApplicationManager.Application.Forms.Item(i).Name.ToLower = sNameSourceSubForm.ToLower Then
					bForm = True
					For j As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Item(i).Controls.Count - 1
						oControlAcces = My.Component.ApplicationManager.Application.Forms.Item(i).Controls.Item(j)
						oListControl.Add(New String() {oControlAcces.Name, TypeName(oControlAcces)})
					Next
				End If
			Next
			'N'est pas ouvert
			If Not bForm Then
				For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Count - 1
					If TypeOf My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls.Item(i) Is MFControl.SubForm Then
						If DirectCast(My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls.Item(i), _
						              MFControl.SubForm).Name.ToLower = sNameSubForm.ToLower Then
							' The list is filled from the Form hosted by the matching subform
							' control, not from the subform control itself.
							oFormAcces = DirectCast(My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls. _
							                        Item(i), MFControl.SubForm).Form
							For j As Integer = 0 To oFormAcces.Controls.Count - 1
								oControlAcces = oFormAcces.Controls.Item(j)
								oListControl.Add(New String() {oControlAcces.Name, TypeName(oControlAcces)})
							Next
						End If
					End If
				Next
			End If
			TraceHelp.FinTrace("MyForm", "GetControlNameType")
			Return oListControl
		End Function

		''' <summary>
		'''     F()° Récupère la source d'un form
		''' </summary>
		''' <param name="sNameForm">Nom du form</param>
		''' <returns>String de la source</returns>
		Public Function GetControlSource(ByVal sNameForm As String) As String
			TraceHelp.DebutTrace("MyForm", "GetControlSource")
			For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Count - 1
				If My.Component.ApplicationManager.Application.Forms.Item(i).Name.ToLower = sNameForm.ToLower Then
					' This return skips the trace call after the loop, so it closes the trace
					' itself.
					TraceHelp.FinTrace("MyForm", "GetControlSource")
					Return My.Component.ApplicationManager.Application.Forms.Item(i).RecordSource
				End If
			Next
			TraceHelp.FinTrace("MyForm", "GetControlSource")
			' An empty string means no open form has that name.
			Return ""
		End Function

		''' <summary>
		'''     F()° Récupère la source d'un form dont le nom est passé en paramètre (si formulaire ouvert)
		'''     sinon regarde si le subform est appelé par un autre form sinon recherche dans le sfrmpadre
		''' </summary>
		''' <param name="sNameForm">
		''' Nom du subform ou du form possédant le subform, cas subform d'un subform il faut aller chercher
		''' le subform dans le subform d'où le deuxième paramètre
		''' </param>
		''' <param name="sNameSubForm">Nom du Subform le plus profond</param>
		''' <param name="sNameParentSubForm">Nom du Subform d'où on a appelé le subform</param>
		''' <returns>String de la source</returns>
		Public Function GetControlSource(ByVal sNameForm As String, ByVal sNameSubForm As String, _
		                                 ByVal sNameParentSubForm As String) As String
			Dim bForm As Boolean = False
			Dim bSubForm As Boolean = False
			Dim sSource As String = ""
			TraceHelp.DebutTrace("MyForm", "GetControlSource")
			' Unlike the overload above, this stops at the first open form whose name matches.
			For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Count - 1
				If My.Component.ApplicationManager.Application.Forms.Item(i).Name.ToLower = sNameParentSubForm.ToLower Then
					sSource = My.Component.ApplicationManager.Application.Forms.Item(i).RecordSource
					bForm = True
					Exit For
				End If
			Next
			' When no open form matched, sSource stays empty unless a subform control on sNameForm
			' carries the name sNameSubForm.
			If Not bForm Then
				For i As Integer = 0 To My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls.Count - 1
					If TypeOf My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls.Item(i) Is _
					   MFControl.SubForm Then
						If DirectCast(My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls. _
						              Item(i), MFControl.SubForm).Name.ToLower = sNameSubForm.ToLower Then
							bSubForm = True
							sSource = _
								DirectCast(My.Component.ApplicationManager.Application.Forms.Item(sNameForm).Controls.Item(i), _
								           MFControl.SubForm).Form.RecordSource
							Exit For
						End If
					End If
				Next
			End If
			TraceHelp.FinTrace("MyForm", "GetControlSource")
			Return sSource
		End Function

		''' <summary>
		'''     F()° Recherche un control dans un form ouvert prendre touteois en compte l'instanre de form
		'''     et de plus il faut être sur en Mode Étudiant de toujour faire un On Error Resume Next
		'''     sinon ca plante meme en utilisation de try/Catch. Après que le contenu de ce form soit
		'''     déchargès
		''' </summary>
		''' <param name="sNameControl">Nom du Control a vérifier</param>
		''' <param name="oForm">Form ou chercher</param>
		''' <returns>True si trouvé ou non</returns>
		Public Function FindControlName(ByVal oForm As MFControl.Form, ByVal sNameControl As String) As Boolean
			TraceHelp.DebutTrace("MyForm", "FindControlName")
			' A form with no controls gives False.
			For i As Integer = 0 To oForm.Controls.Count - 1
				If oForm.Controls.Item(i).Name.ToLower = sNameControl.ToLower Then
					TraceHelp.FinTrace("MyForm", "FindControlName")
					Return True
				End If
			Next
			TraceHelp.FinTrace("MyForm", "FindControlName")
			Return False
		End Function


		''' <summary>
		'''     F()° Recherche un type de control dans un form ouvert prendre touteois en compte l'instanre de form
		'''     et de plus il faut être sur en Mode Étudiant de toujour faire un On Error Resume Next
		'''     sinon ca plante meme en utilisation de try/Catch. Après que le contenu de ce form soit
		'''     déchargès
		''' </summary>
		''' <param name="eTypecontrol">idem msdn acctype</param>
		''' <param name="oForm">Form ou chercher</param>
		''' <returns>True si trouvé ou non</returns>
		Public Function FindControlType(ByVal oForm As MFControl.Form, ByVal eTypecontrol As MFControl.AcControlType) As Boolean
			TraceHelp.DebutTrace("MyForm", "FindControlType")
			' Any error raised while walking the controls is reported as not found rather than
			' passed to the caller.
			Try
				For i As Integer = 0 To oForm.Controls.Count - 1
					If getControlType(oForm.Controls.Item(i)) = eTypecontrol Then
						TraceHelp.FinTrace("MyForm", "FindControlType")
						Return True
					End If
				Next
			Catch ex As System.Exception
				TraceHelp.FinTrace("MyForm", "FindControlType")
				Return False
			End Try
			TraceHelp.FinTrace("MyForm", "FindControlType")
			Return False
		End Function

		''' <summary>
		'''     F()° Recherche un control avec nom et type dans un form ouvert prendre touteois en compte l'instanre de form
		'''     et de plus il faut être sur en Mode Étudiant de toujour faire un On Error Resume Next
		'''     sinon ca plante meme en utilisation de try/Catch. Après que le contenu de ce form soit
		'''     déchargès
		''' </summary>
		''' <param name="sNameControl">Nom du Control a vérifier</param>
		''' <param name="eTypecontrol">idem msdn acctype</param>
		''' <param name="oForm">Form ou chercher</param>
		''' <returns>True si trouvé ou non</returns>
		Public Function FindControlNameType(ByVal oForm As MFControl.Form, ByVal sNameControl As String, _
		                                    ByVal eTypecontrol As MFControl.AcControlType) As Boolean
			TraceHelp.DebutTrace("MyForm", "FindControlNameType")
			Try
				For i As Integer = 0 To oForm.Controls.Count - 1
					' Because of AndAlso, the control type is read only for controls whose name
					' already matches.
					If oForm.Controls.Item(i).Name.ToLower = sNameControl.ToLower AndAlso _
					   getControlType(oForm.Controls.Item(i)) = eTypecontrol Then
						TraceHelp.FinTrace("MyForm", "FindControlNameType")
						Return True
					End If
				Next
			Catch ex As System.Exception
				TraceHelp.FinTrace("MyForm", "FindControlNameType")
				Return False
			End Try
			TraceHelp.FinTrace("MyForm", "FindControlNameType")
			Return False
		End Function

		''' <summary>
		'''     F()° Récupère le type d'un Control avec numero de type
		''' </summary>
		''' <param name="oControl">Control</param>
		''' <returns>Numéro de type</returns>
		Public Function getControlType(ByVal oControl As MFControl.Control) As Integer
			TraceHelp.DebutTrace("MyForm", "getControlType")
			Dim iType As Integer
			Try
				' ControlType is read by reflection on the runtime object. Any failure, including
				' a control without that property, yields 0.
				iType = CInt(oControl.GetType.InvokeMember("ControlType", Reflection.BindingFlags.GetProperty, Nothing, _
				                                           oControl, New Object() {}).ToString)
			Catch ex As System.Exception
				TraceHelp.FinTrace("MyForm", "getControlType")
				iType = 0
				Return iType
			End Try
			TraceHelp.FinTrace("MyForm", "getControlType")
			Return iType
		End Function
	End Class
End Namespace
