Imports System.Runtime.InteropServices
Imports System.Text

Namespace Tools
''' <summary>
''' Finds, tests, brings forward and closes Word's windows through user32. Title searches are
''' case-insensitive substring matches on trimmed text; class searches compare the whole class name.
''' </summary>
Public Class DialogBox

#Region "API Windows"

    ''' <summary>
    ''' Values passed to GetWindow as wCmd.
    ''' </summary>
    Private Enum enuWindowCommand As Integer
        GW_HWNDNEXT = 2
        GW_HWNDPREV = 3
        GW_CHILD = 5
    End Enum

    Private Enum enuWindowMessage As Integer
        WS_EX_DLGMODALFRAME = &H1
        GWL_EXSTYLE = (-20)
        WM_CLOSE = &H10
    End Enum

    Private Declare Auto Function GetWindow Lib "user32.dll" Alias "GetWindow" (ByVal hWnd As IntPtr, ByVal wCmd As Integer) As IntPtr
    Private Declare Auto Function GetWindowText Lib "user32.dll" Alias "GetWindowText" (ByVal hwnd As IntPtr, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer
    Private Declare Auto Function GetWindowTextLength Lib "user32.dll" Alias "GetWindowTextLength" (ByVal hwnd As IntPtr) As Integer
    Private Declare Auto Function IsWindowVisible Lib "user32.dll" Alias "IsWindowVisible" (ByVal hwnd As IntPtr) As Boolean
    Private Declare Auto Function GetDesktopWindow Lib "user32.dll" Alias "GetDesktopWindow" () As IntPtr
    Private Declare Auto Function SetForegroundWindow Lib "user32.dll" Alias "SetForegroundWindow" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Auto Function GetParent Lib "user32.dll" Alias "GetParent" (ByVal hWnd As IntPtr) As IntPtr
    Private Declare Auto Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Private Shared Function GetWindowLongPtr32(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="GetWindowLongPtr")>
    Private Shared Function GetWindowLongPtr64(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="GetClassName", CharSet:=CharSet.Auto)>
    Private Shared Sub GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer)
    End Sub

#End Region

    ''' <summary>
    ''' Resources of the running unit, set by PreInit.CommonTasks: the dialog titles, which depend
    ''' on Word's language, are read from them.
    ''' </summary>
    Private Shared pioResources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager

    Public Shared WriteOnly Property getResources() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager
        Set(ByVal value As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            pioResources = value
        End Set
    End Property

#Region "Methodes"

    ''' <summary>
    ''' Closes Word's Find and Replace dialog when it is open in front of the given Word window.
    ''' </summary>
    Public Sub CloseFindReplaceDialogBox(ByVal wordHandle As IntPtr)
        TraceHelp.DebutTrace(Me.GetType.ToString, "CloseFindReplaceDialogBox")
        If pioResources IsNot Nothing Then
            For Each lptr As IntPtr In getHwndWindowList(pioResources.GetStringValue("Dialog_FindReplace_Title"), "bosa_sdm_msword")
                If GetParent(lptr) = wordHandle OrElse wordHandle = IntPtr.Zero Then closeWindow(lptr)
            Next
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "CloseFindReplaceDialogBox")
    End Sub

    ''' <summary>
    ''' Visible top-level windows whose title contains sNameWindow and whose class is sClassWindow.
    ''' </summary>
    Public Function getHwndWindowList(ByVal sNameWindow As String, ByVal sClassWindow As String) As List(Of IntPtr)
        Dim lptr As IntPtr
        Dim sTexteWindow As String
        Dim lstForms As New List(Of IntPtr)()

        TraceHelp.DebutTrace(Me.GetType.ToString, "getHwndWindowList")

        lptr = GetWindow(GetDesktopWindow(), enuWindowCommand.GW_CHILD)
        While lptr <> IntPtr.Zero
            If IsWindowVisible(lptr) Then
                sTexteWindow = GetText(lptr).ToLower.Trim()
                If sTexteWindow <> "" AndAlso sTexteWindow.Contains(sNameWindow.ToLower.Trim()) AndAlso
                   getWindowClassName(lptr).ToLower.Trim() = sClassWindow.ToLower.Trim() Then
                    lstForms.Add(lptr)
                End If
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
        End While

        TraceHelp.FinTrace(Me.GetType.ToString, "getHwndWindowList")
        Return lstForms
    End Function

    ''' <summary>
    ''' Direct children of parentHandle whose class is sChildWindowClass.
    ''' </summary>
    Public Function getHwndChildWindowList(ByVal parentHandle As IntPtr, ByVal sChildWindowClass As String) As List(Of IntPtr)
        Return getHwndChildWindowList(parentHandle, "", sChildWindowClass)
    End Function

    ''' <summary>
    ''' Direct children of parentHandle whose class is sChildWindowClass and, when sChildWindowTitle
    ''' is not empty, whose title is sChildWindowTitle (Office's "MsoDockTop" dock, for example).
    ''' </summary>
    Public Function getHwndChildWindowList(ByVal parentHandle As IntPtr, ByVal sChildWindowTitle As String, ByVal sChildWindowClass As String) As List(Of IntPtr)
        Dim lptr As IntPtr
        Dim lstForms As New List(Of IntPtr)()

        TraceHelp.DebutTrace(Me.GetType.ToString, "getHwndChildWindowList")

        lptr = GetWindow(parentHandle, enuWindowCommand.GW_CHILD)
        While lptr <> IntPtr.Zero
            If getWindowClassName(lptr).ToLower = sChildWindowClass.ToLower AndAlso
               (sChildWindowTitle = "" OrElse GetText(lptr).ToLower.Trim() = sChildWindowTitle.ToLower.Trim()) Then
                lstForms.Add(lptr)
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
        End While

        TraceHelp.FinTrace(Me.GetType.ToString, "getHwndChildWindowList")
        Return lstForms
    End Function

    ''' <summary>
    ''' True when a visible modal window (dialog frame) owned by parentHandle is open: the
    ''' application then cannot take commands.
    ''' </summary>
    Public Function hasChildWindowsOpened(ByVal parentHandle As IntPtr) As Boolean
        Dim lptr As IntPtr

        TraceHelp.DebutTrace(Me.GetType.ToString, "hasChildWindowsOpened")

        lptr = GetWindow(parentHandle, enuWindowCommand.GW_HWNDPREV)
        While lptr <> IntPtr.Zero
            If GetWindowTextLength(lptr) > 0 AndAlso IsWindowVisible(lptr) AndAlso
               (GetWindowLongPtr(lptr, enuWindowMessage.GWL_EXSTYLE).ToInt64 And enuWindowMessage.WS_EX_DLGMODALFRAME) <> 0 AndAlso
               GetParent(lptr) = parentHandle Then
                TraceHelp.FinTrace(Me.GetType.ToString, "hasChildWindowsOpened", "True")
                Return True
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDPREV)
        End While

        TraceHelp.FinTrace(Me.GetType.ToString, "hasChildWindowsOpened", "False")
        Return False
    End Function

    ''' <summary>
    ''' Brings a window to the foreground; Windows may decline it and the caller is not told.
    ''' </summary>
    Public Sub setForeGroundHwnd(ByVal lHandle As IntPtr)
        SetForegroundWindow(lHandle)
    End Sub

    ''' <summary>
    ''' Sends WM_CLOSE to a window and leaves it a moment to close.
    ''' </summary>
    Public Sub closeWindow(ByVal lPtr As IntPtr)
        SendMessage(lPtr, enuWindowMessage.WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
        System.Threading.Thread.Sleep(1000)
    End Sub

    Public Function GetText(ByVal hWnd As IntPtr) As String
        Dim length As Integer = GetWindowTextLength(hWnd)
        If length <= 0 Then Return ""
        Dim sb As New StringBuilder(length + 1)
        GetWindowText(hWnd, sb, sb.Capacity)
        Return sb.ToString()
    End Function

    Public Function getWindowClassName(ByVal lhwnd As IntPtr) As String
        Dim sBuilder As New StringBuilder(256)
        GetClassName(lhwnd, sBuilder, 256)
        Return sBuilder.ToString()
    End Function

    Private Function GetWindowLongPtr(ByVal hWnd As IntPtr, ByVal nIndex As enuWindowMessage) As IntPtr
        If IntPtr.Size = 8 Then Return GetWindowLongPtr64(hWnd, nIndex)
        Return GetWindowLongPtr32(hWnd, nIndex)
    End Function

#End Region

End Class
End Namespace
