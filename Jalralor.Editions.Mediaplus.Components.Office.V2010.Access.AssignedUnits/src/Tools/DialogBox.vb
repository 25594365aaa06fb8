Imports System.Runtime.InteropServices
Imports System.Text

Namespace Tools
''' <summary>
''' Finds, brings forward and closes the host application's windows through user32: its modal
''' dialogs (the Find and Replace dialog of the datasheets, the database window). Title searches
''' are substring matches on lowered, trimmed text; class searches compare the whole class name.
''' </summary>
Public Class DialogBox

#Region "API Windows"

    ''' <summary>Passed straight to GetWindow as wCmd: the Win32 numbers.</summary>
    Private Enum enuWindowCommand As Integer
        GW_HWNDNEXT = 2
        GW_OWNER = 4
        GW_CHILD = 5
    End Enum

    ''' <summary>Message numbers and GetWindowLong indexes, passed raw to user32.</summary>
    Private Enum enuWindowMessage As Integer
        GWL_STYLE = (-16)
        WM_CLOSE = &H10
    End Enum

    ''' <summary>The dialog-frame style bit of GWL_STYLE.</summary>
    Private Const WS_DLGFRAME As Integer = &H400000

    Private Declare Auto Function GetWindow Lib "user32.dll" Alias "GetWindow" (ByVal hWnd As IntPtr, ByVal wCmd As Integer) As IntPtr
    Private Declare Auto Function GetWindowText Lib "user32.dll" Alias "GetWindowText" (ByVal hwnd As IntPtr, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer
    Private Declare Auto Function GetWindowTextLength Lib "user32.dll" Alias "GetWindowTextLength" (ByVal hwnd As IntPtr) As Integer
    Private Declare Auto Function IsWindowVisible Lib "user32.dll" Alias "IsWindowVisible" (ByVal hwnd As IntPtr) As Boolean
    Private Declare Auto Function GetDesktopWindow Lib "user32.dll" Alias "GetDesktopWindow" () As IntPtr
    Private Declare Auto Function SetForegroundWindow Lib "user32.dll" Alias "SetForegroundWindow" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Auto Function GetParent Lib "user32.dll" Alias "GetParent" (ByVal hWnd As Integer) As Integer
    Private Declare Auto Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    <DllImport("user32.dll", EntryPoint:="GetClassName", CharSet:=CharSet.Auto)> _
    Private Shared Sub GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer)
    End Sub

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")> _
    Private Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr
    End Function

#End Region

    ''' <summary>
    ''' The resources of the running unit (set by PreInit.CommonTasks): they name the Find and
    ''' Replace dialog (Var_FindReplaceTitle, Var_FindReplaceClass).
    ''' </summary>
    Public Shared Property getResources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager

#Region "Methodes"

    ''' <summary>
    ''' The visible top-level windows whose title holds sNameWindow and whose class is sClassWindow.
    ''' </summary>
    Public Function getHwndWindowList(ByVal sNameWindow As String, ByVal sClassWindow As String) As List(Of IntPtr)
        Dim lstForms As New List(Of IntPtr)()
        TraceHelp.DebutTrace(Me.GetType.ToString, "getHwndWindowList")
        Dim lptr As IntPtr = GetWindow(GetDesktopWindow(), enuWindowCommand.GW_CHILD)
        While lptr <> IntPtr.Zero
            If IsWindowVisible(lptr) Then
                Dim sTexteWindow As String = GetText(lptr).ToLower.Trim()
                If sTexteWindow <> "" AndAlso sTexteWindow.Contains(sNameWindow.ToLower.Trim()) AndAlso getWindowClassName(lptr).ToLower.Trim() = sClassWindow.ToLower.Trim() Then
                    lstForms.Add(lptr)
                End If
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
        End While
        TraceHelp.FinTrace(Me.GetType.ToString, "getHwndWindowList")
        Return lstForms
    End Function

    ''' <summary>The text of a window ("" for a zero handle or a window without text).</summary>
    Public Function GetText(ByVal hWnd As IntPtr) As String
        If hWnd = IntPtr.Zero Then Return ""
        Dim length As Integer = GetWindowTextLength(hWnd)
        If length = 0 Then Return ""
        Dim sBuilder As New StringBuilder("", length + 1)
        GetWindowText(hWnd, sBuilder, sBuilder.Capacity)
        Return sBuilder.ToString()
    End Function

    Public Function getWindowClassName(ByVal lhwnd As IntPtr) As String
        Dim sBuilder As New StringBuilder(256)
        GetClassName(lhwnd, sBuilder, 256)
        Return sBuilder.ToString()
    End Function

    ''' <summary>
    ''' Climbs the parents of childHandle: parenthandle when it is met, 0 when the top is reached
    ''' (or when both handles are the same window).
    ''' </summary>
    Public Function getParentWindow(ByVal parenthandle As Integer, ByVal childHandle As Integer) As Integer
        If parenthandle = childHandle Then Return 0
        Dim lHandleParent As Integer = GetParent(childHandle)
        If lHandleParent = 0 Then Return 0
        If lHandleParent = parenthandle Then Return parenthandle
        Return getParentWindow(parenthandle, lHandleParent)
    End Function

    ''' <summary>Sends WM_CLOSE to the window, then leaves it a second to go.</summary>
    Public Sub closeWindow(ByVal lPtr As IntPtr)
        SendMessage(lPtr, enuWindowMessage.WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
        System.Threading.Thread.Sleep(1000)
    End Sub

    Public Sub setForeGroundHwnd(ByVal lHandle As IntPtr)
        SetForegroundWindow(lHandle)
    End Sub

    ''' <summary>
    ''' True when a visible dialog-framed window is owned by the application window parentHandle
    ''' (a modal dialog keeps the application busy).
    ''' </summary>
    Public Function hasDialogBoxOpened(ByVal parentHandle As IntPtr) As Boolean
        Dim lptr As IntPtr = GetWindow(GetDesktopWindow(), enuWindowCommand.GW_CHILD)
        While lptr <> IntPtr.Zero
            If parentHandle <> IntPtr.Zero AndAlso IsWindowVisible(lptr) AndAlso GetWindow(lptr, enuWindowCommand.GW_OWNER) = parentHandle _
               AndAlso (GetWindowLong(lptr, enuWindowMessage.GWL_STYLE).ToInt64 And WS_DLGFRAME) <> 0 Then
                Return True
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
        End While
        Return False
    End Function

    ''' <summary>The Find and Replace dialogs of the application window parentHandle.</summary>
    Private Function findReplaceDialogs(ByVal parentHandle As IntPtr) As List(Of IntPtr)
        Dim found As New List(Of IntPtr)
        If getResources Is Nothing Then Return found
        For Each hwnd As IntPtr In getHwndWindowList(getResources.GetStringValue("Var_FindReplaceTitle"), getResources.GetStringValue("Var_FindReplaceClass"))
            If getParentWindow(parentHandle.ToInt32, hwnd.ToInt32) = parentHandle.ToInt32 OrElse GetWindow(hwnd, enuWindowCommand.GW_OWNER) = parentHandle Then found.Add(hwnd)
        Next
        Return found
    End Function

    ''' <summary>True when the application's Find and Replace dialog is open.</summary>
    Public Function hasFindReplaceDialogBoxOpened(ByVal parentHandle As IntPtr) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "hasFindReplaceDialogBoxOpened")
        Dim bOpened As Boolean = findReplaceDialogs(parentHandle).Count > 0
        TraceHelp.FinTrace(Me.GetType.ToString, "hasFindReplaceDialogBoxOpened", bOpened.ToString)
        Return bOpened
    End Function

    ''' <summary>Closes the application's Find and Replace dialogs.</summary>
    Public Sub CloseFindReplaceDialogBox(ByVal parentHandle As IntPtr)
        TraceHelp.DebutTrace(Me.GetType.ToString, "CloseFindReplaceDialogBox")
        For Each hwnd As IntPtr In findReplaceDialogs(parentHandle)
            closeWindow(hwnd)
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "CloseFindReplaceDialogBox")
    End Sub

#End Region

End Class
End Namespace
