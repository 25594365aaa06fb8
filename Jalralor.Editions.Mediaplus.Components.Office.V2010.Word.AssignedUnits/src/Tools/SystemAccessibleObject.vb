Imports System.Text
Imports Accessibility
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Namespace Tools
''' <summary>
''' Wraps one MSAA element as an IAccessible plus a ChildID. ChildID is 0 when the element has its
''' own IAccessible, and nonzero when it is a simple child addressed through its container.
''' </summary>
Public Class SystemAccessibleObject

	''' <summary>
	''' Interface to the object.
	''' </summary>
	Dim iacc As IAccessible
	''' <summary>
	''' Gets the interface to the object.
	''' </summary>
	''' <value>The IAccessible interface to the object.</value>
	Public ReadOnly Property IAccessible() As IAccessible
		Get
			Return iacc
		End Get
	End Property

	''' <summary>
	''' ID of "simple child" represented by this object.
	''' </summary>
	Dim m_childID As Integer
	''' <summary>
	''' Gets the ID of "simple child" represented by this object.
	''' </summary>
	''' <value>
	''' Either the object is represented as an IAccessible with the ChildID
	''' set to zero, or it is represented as a simple child of its parent
	''' with a unique nonzero ChildID.
	''' </value>
	Public ReadOnly Property ChildID() As Integer
		Get
			Return m_childID
		End Get
	End Property

	Private pioResources As ResourceManager

	''' <summary>
	''' Only pioResources is set here. iacc stays Nothing and ChildID stays 0, so members that read
	''' iacc cannot be used on an instance built this way.
	''' </summary>
	Public Sub New(ByVal resources As ResourceManager)
		pioResources = resources
	End Sub

	''' <summary>Create an <see cref="SystemAccessibleObject"/></summary>
	''' <param name="iacc">The IAccessible interface for the object.</param>
	''' <param name="childID">An ID that identifies a "simple child" of the
	''' object, or 0 if the object is not a simple child.
	''' </param>
	Public Sub New(ByVal iacc As IAccessible, ByVal childID As Integer)
		' Only a null interface is rejected. Any childID, including a negative one, is passed on
		' as given.
		If iacc Is Nothing Then
			Throw New ArgumentNullException()
		End If

		' Optimise, if possible:
		If childID <> 0 Then
			' Only ArgumentException is absorbed. Any other error from accChild, or from the cast
			' below, reaches the caller.
			Try
				Dim child As Object = iacc.accChild(childID)
				If child IsNot Nothing Then
					' We should have a SAO for the subobject with id 0.
					' (MSAA documentation is strangely vague on the essential point
					' of what to do in this situation, but it seems to work.)
					iacc = CType(child, IAccessible)
					' A child that exposes its own IAccessible is always stored as that interface
					' with ID 0, so it has one representation rather than two.
					childID = 0
				End If
			Catch exArgument As ArgumentException
				' The child is not available as an object; keep the simple child.
			End Try
		End If

		Me.iacc = iacc
		Me.m_childID = childID
	End Sub

	Public Shared Function FromWindow(ByVal window As IntPtr, ByVal objectID As AccessibleObjectID) As SystemAccessibleObject
		Dim obj As IAccessible
		' The requested interface ID must match the IAccessible cast below. With PreserveSig
		' False, a failing HRESULT is raised as an exception instead of being returned.
		Dim iid As New Guid("{618736E0-3C3D-11CF-810C-00AA00389B71}")
		obj = DirectCast(AccessibleObjectFromWindow(window, objectID, iid), IAccessible)
		Return New SystemAccessibleObject(obj, 0)
	End Function

	Public Shared ReadOnly Property MouseCursor() As SystemAccessibleObject
		Get
			' window is left as IntPtr.Zero, so the object is chosen by objectID alone.
			Dim window As IntPtr
			Return FromWindow(window, AccessibleObjectID.OBJID_CURSOR)
		End Get
	End Property

	Public Shared ReadOnly Property Caret() As SystemAccessibleObject
		Get
			Dim window As IntPtr
			Try
				' A COMException here yields Nothing, whereas MouseCursor lets the same exception
				' reach the caller.
				Return FromWindow(window, AccessibleObjectID.OBJID_CARET)
			Catch e As COMException
				Return Nothing
			End Try
		End Get
	End Property

	Public Shared Function RoleToString(ByVal roleNumber As Integer) As String
		Dim sb As New StringBuilder(1024)
		' The return value is the number of characters written, and 0 means failure. The 1024
		' passed must not exceed the StringBuilder capacity.
		Dim len As UInteger = GetRoleText(CUInt(roleNumber), sb, 1024UI)
		If len = 0 Then
			Throw New Exception("Invalid role number")
		End If
		Return sb.ToString()
	End Function

	''' <summary>
	''' Returns the name of the specified state number.
	''' </summary>
	''' <param name="stateNumber">Numeric value of the item state.</param>
	''' <returns>A useful name for the state.</returns>
	Public Shared Function StateToString(ByVal stateNumber As Integer) As String
		TraceHelp.DebutTrace("AccessibleDialog", "StateToString")

		If stateNumber = 0 Then
			TraceHelp.FinTrace("AccessibleDialog", "StateToString")
			Return "None"
		End If

		' Turn a combination of flags into a comma-separated string of state names.

		' Start by finding the lowest bit:
		Dim lowestBit As Integer = stateNumber And (-stateNumber)

		Dim higherBits As Integer = stateNumber - lowestBit
		Dim s1 As String = StateBitToString(lowestBit)

		If higherBits = 0 Then
			TraceHelp.FinTrace("AccessibleDialog", "StateToString")
			Return s1
		Else
			TraceHelp.FinTrace("AccessibleDialog", "StateToString")
			' Recursing on the higher bits first puts names in order from highest bit to lowest,
			' e.g. name(8) & ", " & name(2).
			Return StateToString(higherBits) & ", " & s1
		End If
	End Function

	''' <summary>Returns the name of the specified state bit</summary>
	''' <param name="stateBit">Value of a single state bit.
	''' Behaviour is undefined if more than one bit is set.</param>
	''' <returns>A useful name for the state.</returns>
	Public Shared Function StateBitToString(ByVal stateBit As Integer) As String
		Dim sb As New StringBuilder(1024)
		Dim len As UInteger = GetStateText(CUInt(stateBit), sb, 1024UI)
		TraceHelp.DebutTrace("AccessibleDialog", "StateBitToString")

		If len = 0 Then
			Throw New Exception("Invalid role number")
		End If
		TraceHelp.FinTrace("AccessibleDialog", "StateBitToString")
		Return sb.ToString()
	End Function

	Public ReadOnly Property Description() As String
		Get
			Return Me.iacc.accDescription(Me.m_childID)
		End Get
	End Property

	Public ReadOnly Property Name() As String
		Get
			Return iacc.accName(Me.m_childID)
		End Get
	End Property

	Public ReadOnly Property Role() As Object
		Get
			Return iacc.accRole(Me.m_childID)
		End Get
	End Property

	Public ReadOnly Property RoleIndex() As Integer
		Get
			Dim objRole As Object = Me.Role
			If TypeOf objRole Is Integer Then
				' -1 stands for any role reported as something other than an Integer, such as a
				' string role.
				Return CInt(objRole)
			Else
				Return -1
			End If
		End Get
	End Property

	Public ReadOnly Property RoleString() As String
		Get
			Dim objRole As Object = Me.Role
			If TypeOf objRole Is Integer Then
				Return RoleToString(CInt(objRole))
			ElseIf TypeOf objRole Is String Then
				Return DirectCast(objRole, String)
			Else
				Return objRole.ToString()
			End If
		End Get
	End Property

	Public ReadOnly Property Value() As String
		Get
			Return iacc.accValue(Me.m_childID)
		End Get
	End Property

	Public ReadOnly Property State() As Integer
		Get
			Return CInt(iacc.accState(Me.m_childID))
		End Get
	End Property


	Public ReadOnly Property StateString() As String
		Get
			Return StateToString(Me.State)
		End Get
	End Property
	Public ReadOnly Property Visible() As Boolean
		Get
			' True only when bit 32768 of State is clear.
			Return (Me.State And 32768) = 0
		End Get
	End Property

	Public ReadOnly Property Parent() As SystemAccessibleObject
		Get
			' For a simple child, the parent is the container it is addressed through, taken as ID
			' 0.
			If Me.m_childID <> 0 Then
				Return New SystemAccessibleObject(Me.iacc, 0)
			Else
				Dim parentAcc As IAccessible = CType(Me.iacc.accParent, IAccessible)
				If parentAcc Is Nothing Then
					Return Nothing
				Else
					Return New SystemAccessibleObject(parentAcc, 0)
				End If
			End If
		End Get
	End Property

	Public ReadOnly Property KeyboardShortcut() As String
		Get
			Try
				' Empty string when the element rejects the call or does not implement it; Nothing
				' on a COMException. Callers must handle both.
				Return Me.iacc.accKeyboardShortcut(Me.m_childID)
			Catch ex As ArgumentException
				Return ""
			Catch ex As NotImplementedException
				Return ""
			Catch ex As COMException
				Return Nothing
			End Try
		End Get
	End Property

	Public ReadOnly Property DefaultAction() As String
		Get
			Try
				Return Me.iacc.accDefaultAction(Me.m_childID)
			Catch ex As COMException
				Return Nothing
			End Try
		End Get
	End Property

	Public Sub DoDefaultAction()
		Me.iacc.accDoDefaultAction(Me.ChildID)
	End Sub

	Public ReadOnly Property SelectedObjects() As SystemAccessibleObject()
		Get
			' Simple children have no selection of their own.
			If Me.m_childID <> 0 Then
				Return New SystemAccessibleObject(-1) {}
			End If
			Dim selection As Object
			Try
				selection = Me.iacc.accSelection
			Catch ex As NotImplementedException
				Return New SystemAccessibleObject(-1) {}
			Catch ex As COMException
				Return New SystemAccessibleObject(-1) {}
			End Try
			If selection Is Nothing Then
				Return New SystemAccessibleObject(-1) {}
			End If
			If TypeOf selection Is System.Runtime.InteropServices.ComTypes.IEnumVARIANT Then
				Dim selEnum = CType(selection, System.Runtime.InteropServices.ComTypes.IEnumVARIANT)
				' The enumerator is rewound before reading so that all items are returned.
				selEnum.Reset()
				Dim list = New List(Of SystemAccessibleObject)()
				Dim items As Object() = New Object(0) {}
				' Next returns 0 only when it fetched the one item requested; any other value ends
				' the loop.
				While selEnum.[Next](1, items, IntPtr.Zero) = 0
					' A negative integer ID ends the enumeration, and the items already collected
					' are kept.
					If TypeOf items(0) Is Integer AndAlso CInt(items(0)) < 0 Then
						Exit While
					End If
					list.Add(ObjectToSAO(items(0)))
				End While
				Return list.ToArray()
			Else
				If TypeOf selection Is Integer AndAlso CInt(selection) < 0 Then
					' This happens when the selection shouldn't be traversed, e.g. if it spans a subtree
					Return New SystemAccessibleObject(-1) {}
				End If
				' A single selected item can be either an integer child ID or an IAccessible.
				Return New SystemAccessibleObject() {ObjectToSAO(selection)}
			End If
		End Get
	End Property

	Private Function ObjectToSAO(ByVal obj As Object) As SystemAccessibleObject
		' Integers become simple children of this container. Anything else must cast to
		' IAccessible, or an InvalidCastException is thrown.
		If TypeOf obj Is Integer Then
			Return New SystemAccessibleObject(iacc, CInt(obj))
		Else
			Return New SystemAccessibleObject(CType(obj, IAccessible), 0)
		End If
	End Function

	Public ReadOnly Property Children() As SystemAccessibleObject()
		Get
			' Don't traverse into fake tree structures based on list selections, etc:
			If Me.m_childID <> 0 Then
				Return New SystemAccessibleObject(-1) {}
			End If

			' Documentation for GetAccessibleChildren technique is pretty poor.  All built-in MSAA
			' containers seem to put all their children at the top level (e.g. menu items inside menu bar are
			' direct children of window) so we just do a flat enumeration.

			' Returned children may be interfaces and/or integer IDs
			Dim childCount As Integer = iacc.accChildCount
			' The buffer holds twice the reported count, e.g. 3 children give 6 slots. A count of
			' 0 gives an empty array.
			Dim returnArray As Object() = New Object(childCount * 2 - 1) {}
			Dim count As Integer
			Dim hr As UInteger = AccessibleChildren(iacc, 0, childCount * 2, returnArray, _
				count)
			' 0 (S_OK) and 1 (S_FALSE, fewer children than requested) are both accepted. Any other
			' result yields no children.
			If hr <> 0 AndAlso hr <> 1 Then
				Return New SystemAccessibleObject(-1) {}
			End If

			' The docs don't mention that it does this, but it seems to:
			If count = 1 AndAlso TypeOf returnArray(0) Is Integer AndAlso CInt(returnArray(0)) < 0 Then
				Return New SystemAccessibleObject(-1) {}
			End If

			Dim list As New List(Of SystemAccessibleObject)()
			' The whole buffer is scanned rather than only count entries. Unfilled slots stay
			' Nothing and are skipped.
			For i As Integer = 0 To returnArray.Length - 1
				Dim o As Object = returnArray(i)
				If o IsNot Nothing Then
					Try
						list.Add(ObjectToSAO(o))
					Catch ex As InvalidCastException
						' I've seen some applications where an extra (non-existent) null item is
						' returned in Accessible children.  I'm not sure whether this is a bug in
						' the accessible object model of the application concerned, or a bug in
						' AccessibleChildren.
					End Try
				End If
			Next i

			Return list.ToArray()
		End Get
	End Property


	Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
		If obj Is Nothing Then
			Return False
		End If
		Dim other As SystemAccessibleObject = TryCast(obj, SystemAccessibleObject)
		If other Is Nothing Then
			Return False
		End If

		' Both the child ID and the interface must match. GetHashCode combines the same two
		' fields.
		Return Me.m_childID = other.m_childID AndAlso Object.Equals(Me.iacc, other.iacc)
	End Function

	Public Overrides Function GetHashCode() As Integer
		Return m_childID Xor iacc.GetHashCode()
	End Function

	''' <summary>
	''' A basic ToString for debugging convenience.  Not guaranteed to be
	''' useful for all objects.
	''' </summary>
	''' <returns>A string representing the object</returns>
	Public Overrides Function ToString() As String
		Try
			' Any exception while reading Name or RoleString yields "??".
			Return Name & " [" & RoleString & "]"
		Catch
			Return "??"
		End Try
	End Function

#Region "imports"
	'''<summary>
	''' P/Invoke to get a description for a system role value.
	'''</summary>
	<DllImport("oleacc.dll", EntryPoint:="GetRoleText")> _
	Private Shared Function GetRoleText(ByVal dwRole As UInteger, <Out()> ByVal lpszRole As StringBuilder, ByVal cchRoleMax As UInteger) As UInteger
	End Function

	'''<summary>
	''' P/Invoke to get a system-provided AccessibleObject for a system item
	'''</summary>
	<DllImport("oleacc.dll", EntryPoint:="AccessibleObjectFromWindow", ExactSpelling:=True, PreserveSig:=False)> _
	Private Shared Function AccessibleObjectFromWindow(ByVal hwnd As IntPtr, ByVal dwObjectID As UInteger, <[In](), MarshalAs(UnmanagedType.LPStruct)> ByVal riid As Guid) As <MarshalAs(UnmanagedType.Interface)> Object
	End Function
	'''<summary>
	''' P/Invoke to get a description for a system state bit.
	'''</summary>
	<DllImport("oleacc.dll", EntryPoint:="GetStateText")> _
	Private Shared Function GetStateText(ByVal dwStateBit As UInteger, <Out()> ByVal lpszStateBit As StringBuilder, ByVal cchStateBitMax As UInteger) As UInteger
	End Function
	'''<summary>
	''' P/Invoke to get the window handle of an accessible object
	'''</summary>
	<DllImport("oleacc.dll", EntryPoint:="WindowFromAccessibleObject")> _
	Private Shared Function WindowFromAccessibleObject(ByVal pacc As IAccessible, ByVal phwnd As IntPtr) As UInteger
	End Function
	'''<summary>
	''' P/Invoke to get the children of an accessible container
	'''</summary>
	<DllImport("oleacc.dll", EntryPoint:="AccessibleChildren")> _
	Private Shared Function AccessibleChildren(ByVal paccContainer As IAccessible, ByVal iChildStart As Integer, ByVal cChildren As Integer, <Out()> ByVal rgvarChildren() As Object, ByRef pcObtained As Integer) As UInteger
	End Function
#End Region

End Class
End Namespace
