' Locates a control in an application window through the oleacc accessibility API and triggers its
' default action. FindButtonClose narrows window handles by class name through DialogBox, taking
' the first match at each level down to a NetUIHWND window. It then gets that window's accessible
' object and descends fixed child positions. FindExemple instead searches the accessible tree
' under the process's main window by name and role. getAccessibleObjectFromWindow and
' getAccessibleChildrenList wrap the native calls for both paths.
Imports System
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Tools
	Public Class AccessibleDialog

		''' <summary>
		''' VB reads these unsuffixed hex literals as negative Integers, so SYSMENU is -1, CLIENT is
		''' -4 and NATIVEOM is -16; only WINDOW is zero.
		''' </summary>
		Enum OBJID
			WINDOW = &H0
			SYSMENU = &HFFFFFFFF
			TITLEBAR = &HFFFFFFFE
			MENU = &HFFFFFFFD
			CLIENT = &HFFFFFFFC
			VSCROLL = &HFFFFFFFB
			HSCROLL = &HFFFFFFFA
			SIZEGRIP = &HFFFFFFF9
			CARET = &HFFFFFFF8
			CURSOR = &HFFFFFFF7
			ALERT = &HFFFFFFF6
			SOUND = &HFFFFFFF5
			NATIVEOM = &HFFFFFFF0
			QUERYCLASSNAMEIDX = &HFFFFFFF4
		End Enum

		''' <summary>
		''' The window handle is declared as Integer, so callers pass IntPtr.ToInt32, and the
		''' resulting COM object comes back through ppvObject.
		''' </summary>
		<DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
		Private Shared Function AccessibleObjectFromWindow(ByVal Hwnd As Integer, ByVal dwId As Integer, ByRef riid As Guid, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppvObject As Object) As Integer
		End Function

		<DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
		Private Shared Function AccessibleChildren(ByVal paccContainer As Accessibility.IAccessible, ByVal iChildStart As Integer, ByVal cChildren As Integer, <Out()> <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=4)> _
															ByVal rgvarChildren() As Object, ByRef pcObtained As Integer) As UInteger
		End Function

		<DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
		Private Shared Function GetStateText(ByVal lStateBit As UInteger, <Out()> ByVal lpszState As StringBuilder, ByVal cchState As Long) As Long
		End Function

		<DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
		Private Shared Function GetRoleText(ByVal lRole As UInteger, <Out()> ByVal lpszRole As StringBuilder, ByVal cchRoleMax As Long) As Long
		End Function

		Private pioResources As Client.Plugin.Base.V1.ResourceManager
		''' <summary>
		''' Set by the constructor.
		''' </summary>
		Private _pioResources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager

		''' <summary>
		''' Supplies the window-handle lookups that FindButtonClose chains together.
		''' </summary>
		Private pioDlg As New DialogBox

		''' <summary>
		''' Depth-first, pre-order search returning the first descendant whose Name equals sName; a
		''' roleIndex of -1 accepts any role, otherwise RoleIndex must also match, and Nothing comes
		''' back when no node matches.
		''' </summary>
		Private Function FindAccessibleItem(sName As String, roleIndex As Integer, parent As SystemAccessibleObject) As SystemAccessibleObject
			Dim child As SystemAccessibleObject
			Dim returnVal As SystemAccessibleObject = Nothing

			TraceHelp.DebutTrace(Me.GetType().ToString(), "FindAccessibleItem")
			' Loop through the children of the parent.
			For Each child In parent.Children
				' Determine whether this is the object we are looking for based on the role.
				If child.Name = sName Then
					If roleIndex = -1 Then
						TraceHelp.FinTrace(Me.GetType().ToString(), "FindAccessibleItem")
						Return child
					End If

					' A child with the right name but the wrong role is not returned, yet its own
					' children are still searched below.
					If roleIndex = child.RoleIndex Then
						TraceHelp.FinTrace(Me.GetType().ToString(), "FindAccessibleItem")
						Return child
					End If
				End If

				' Search recursively in the child objects.
				If child.Children.Length > 0 Then
					' Example: in a tree A(B(C)) searched for C, A's children are checked and B is
					' searched next, so the match returns from the deepest call up through every
					' level.
					returnVal = FindAccessibleItem(sName, roleIndex, child)

					' Return the object if it is found.
					If Not (returnVal Is Nothing) Then
						TraceHelp.FinTrace(Me.GetType().ToString(), "FindAccessibleItem")
						Return returnVal
					End If
				End If
			Next child
			TraceHelp.FinTrace(Me.GetType().ToString(), "FindAccessibleItem")
			Return Nothing
		End Function


		Public Sub New(pioResources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager)
			_pioResources = pioResources
		End Sub

		Public Sub FindButtonClose(sNameWindow As String)
			Dim oHwnd As List(Of IntPtr) = Nothing
			Dim oHwndChild As List(Of IntPtr) = Nothing
			Dim oHwndChild2 As List(Of IntPtr) = Nothing
			Dim oAcc As Accessibility.IAccessible = Nothing
			Dim oAccControl As Object() = Nothing
			Dim oAccControl2 As Accessibility.IAccessible = Nothing

			TraceHelp.DebutTrace(Me.GetType().ToString(), "FindButtonClose")
			Try
				' Each lookup's first result feeds the next one, and any empty list ends the
				' method quietly without touching the UI.
				oHwnd = pioDlg.getHwndWindowList(sNameWindow, "OpusApp")
				If oHwnd.Count > 0 Then
					oHwndChild = pioDlg.getHwndChildWindowList(oHwnd(0), "MsoDockTop", "MsoCommandBarDock")
				Else
					Exit Sub
				End If

				If oHwndChild.Count > 0 Then
					oHwndChild2 = pioDlg.getHwndChildWindowList(oHwndChild(0), "", "MsoCommandBar")
				Else
					Exit Sub
				End If

				If oHwndChild2.Count > 0 Then
					oHwndChild2 = pioDlg.getHwndChildWindowList(oHwndChild2(0), "MsoWorkPane")
				Else
					Exit Sub
				End If

				If oHwndChild2.Count > 0 Then
					oHwndChild2 = pioDlg.getHwndChildWindowList(oHwndChild2(0), "NUIPane")
				Else
					Exit Sub
				End If
				If oHwndChild2.Count > 0 Then
					oHwndChild2 = pioDlg.getHwndChildWindowList(oHwndChild2(0), "NetUIHWND")
				Else
					Exit Sub
				End If
				'onglet Fichier
				oAcc = getAccessibleObjectFromWindow(oHwndChild2(0), AccessibleDialog.OBJID.WINDOW)
				' The native call's result is not checked, so a failed lookup shows up here as
				' Nothing.
				If Not oAcc Is Nothing Then
					oAccControl = getAccessibleChildrenList(oAcc)
				Else
					Exit Sub
				End If
				'onglet accueil
				If oAccControl.Length > 3 Then
					' Needs at least four children to take the fourth one, at index 3.
					oAccControl2 = DirectCast(oAccControl(3), Accessibility.IAccessible)
				Else
					Exit Sub
				End If
				'opglet police
				If Not oAccControl2 Is Nothing AndAlso oAccControl2.accChildCount > 0 Then
					' accChild takes child ids counted from 1, so the count guards make sure the
					' requested id exists, here at least one child and below at least five.
					oAccControl2 = DirectCast(oAccControl2.accChild(1), Accessibility.IAccessible)
				Else
					Exit Sub
				End If
				'bloc police
				If Not oAccControl2 Is Nothing AndAlso oAccControl2.accChildCount > 4 Then
					oAccControl2 = DirectCast(oAccControl2.accChild(5), Accessibility.IAccessible)
				Else
					Exit Sub
				End If
				If Not oAccControl2 Is Nothing Then
					' Child id 0 applies the default action to this object itself rather than to
					' one of its children.
					oAccControl2.accDoDefaultAction(0)
				Else
					Exit Sub
				End If

			Catch oExc As Exception
				' Any exception ends the walk without being rethrown, so callers cannot tell a
				' failure apart from an early exit.
				TraceHelp.FinTrace(Me.GetType().ToString(), "FindButtonClose")
			Finally
				' Finally also runs after every Exit Sub above, so the locals are cleared and the
				' closing trace is written on every path.
				oHwnd = Nothing
				oHwndChild = Nothing
				oHwndChild2 = Nothing
				oAcc = Nothing
				oAccControl = Nothing
				oAccControl2 = Nothing
				TraceHelp.FinTrace(Me.GetType().ToString(), "FindButtonClose")
			End Try

		End Sub

		Public Function FindExemple(ByVal GroupName As String, ByVal Role As Integer) As Boolean
			Dim PrbFind As SystemAccessibleObject = Nothing
			' Starts from the client area of the managed process's main window.
			Dim saWordWindow As SystemAccessibleObject = SystemAccessibleObject.FromWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle, AccessibleObjectID.OBJID_CLIENT)
			TraceHelp.DebutTrace(Me.GetType().ToString(), "FindExemple")
			' When no match is found PrbFind is Nothing and the function returns False.
			PrbFind = FindAccessibleItem("Onglet Fichier", 43, saWordWindow)
			If PrbFind Is Nothing Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "FindExemple")
				Return False
			End If
			' Triggers the matched item and reports True; the GroupName and Role arguments are not
			' used in the search.
			PrbFind.DoDefaultAction()
			TraceHelp.FinTrace(Me.GetType().ToString(), "FindExemple")
			Return True
		End Function

		Public Function getAccessibleObjectFromWindow(ByVal Hwnd As IntPtr, ByVal lType As AccessibleDialog.OBJID) As Accessibility.IAccessible
			Dim rtn As Integer
			Dim ptr As Object = Nothing
			Dim oGuid As New Guid("618736E0-3C3D-11CF-810C-00AA00389B71")
			TraceHelp.DebutTrace(Me.GetType().ToString(), "getAccessibleObjectFromWindow")
			' The HRESULT in rtn is not inspected, and on failure ptr stays Nothing, so the method
			' returns Nothing.
			rtn = AccessibleObjectFromWindow(Hwnd.ToInt32, lType, oGuid, ptr)
			TraceHelp.FinTrace(Me.GetType().ToString(), "getAccessibleObjectFromWindow")
			Return DirectCast(ptr, Accessibility.IAccessible)
		End Function

		Public Function getAccessibleChildrenList(ByVal oAccContainer As Accessibility.IAccessible) As Object()
			Dim lpdwCount As Integer
			' The array is sized from accChildCount; with no children it has length zero.
			Dim oChildren As Object() = New Object(oAccContainer.accChildCount - 1) {}
			Dim rtn As UInteger
			lpdwCount = 0
			TraceHelp.DebutTrace(Me.GetType().ToString(), "getAccessibleChildrenList")
			' Asks for every child starting at index 0, and the number actually obtained is
			' written back into lpdwCount.
			rtn = AccessibleChildren(oAccContainer, lpdwCount, oAccContainer.accChildCount, oChildren, lpdwCount)
			TraceHelp.FinTrace(Me.GetType().ToString(), "getAccessibleChildrenList")
			' The full-size array is returned whatever count was obtained, so any slots that were
			' not filled stay Nothing.
			Return oChildren
		End Function

	End Class
End Namespace
