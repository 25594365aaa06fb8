Imports System.Runtime.InteropServices
Imports System.Text

Namespace Tools
''' <summary>
''' Finds, tests, brings forward and closes PowerPoint's windows (and the dialogs its exercises
''' open) through user32. Title searches are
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
    ''' on PowerPoint's language, are read from them.
    ''' </summary>
    Private Shared pioResources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager

    Public Shared WriteOnly Property getResources() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager
        Set(ByVal value As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            pioResources = value
        End Set
    End Property

#Region "Methodes"

    ''' <summary>
    ''' True when PowerPoint's Find or Replace dialog is open in front of the given PowerPoint window.
    ''' </summary>
    Public Function hasFindReplaceDialogBoxOpened(ByVal powerPointHandle As IntPtr) As Boolean
        Return FindReplaceDialogs(powerPointHandle).Count > 0
    End Function

    ''' <summary>
    ''' Closes PowerPoint's Find and Replace dialogs open in front of the given PowerPoint window.
    ''' </summary>
    Public Sub CloseFindReplaceDialogBox(ByVal powerPointHandle As IntPtr)
        TraceHelp.DebutTrace(Me.GetType.ToString, "CloseFindReplaceDialogBox")
        For Each lptr As IntPtr In FindReplaceDialogs(powerPointHandle)
            closeWindow(lptr)
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "CloseFindReplaceDialogBox")
    End Sub

    Private Function FindReplaceDialogs(ByVal powerPointHandle As IntPtr) As List(Of IntPtr)
        Dim lstForms As New List(Of IntPtr)
        If pioResources Is Nothing Then Return lstForms
        For Each sKey As String In {"Dialog_Find_Title", "Dialog_Replace_Title"}
            For Each lptr As IntPtr In getHwndWindowList(pioResources.GetStringValue(sKey), "#32770")
                If GetParent(lptr) = powerPointHandle OrElse powerPointHandle = IntPtr.Zero Then lstForms.Add(lptr)
            Next
        Next
        Return lstForms
    End Function

    ''' <summary>
    ''' True when a Word window shows the given document (Word's main window title holds its name).
    ''' </summary>
    Public Function IsWordDocumentOpened(ByVal sDocumentName As String) As Boolean
        Return getHwndWindowList(IO.Path.GetFileNameWithoutExtension(sDocumentName), "OpusApp").Count > 0
    End Function

    ''' <summary>
    ''' True when a visible top-level window of class sClassName has sCaption in its title.
    ''' </summary>
    Public Function IsWindowOpened(ByVal sClassName As String, ByVal sCaption As String) As Boolean
        Return getHwndWindowList(sCaption, sClassName).Count > 0
    End Function

    ''' <summary>
    ''' True when the window is visible.
    ''' </summary>
    Public Function IsVisibleWindow(ByVal lHandle As IntPtr) As Boolean
        Return lHandle <> IntPtr.Zero AndAlso IsWindowVisible(lHandle)
    End Function

    ''' <summary>
    ''' Closes every visible window PowerPoint's main window owns (dialogs the learner left open).
    ''' </summary>
    Public Sub CloseAllPowerPointWindows(ByVal powerPointHandle As IntPtr)
        Dim lptr As IntPtr
        Dim lstForms As New List(Of IntPtr)
        TraceHelp.DebutTrace(Me.GetType.ToString, "CloseAllPowerPointWindows")
        lptr = GetWindow(GetDesktopWindow(), enuWindowCommand.GW_CHILD)
        While lptr <> IntPtr.Zero
            If powerPointHandle <> IntPtr.Zero AndAlso IsWindowVisible(lptr) AndAlso GetParent(lptr) = powerPointHandle Then lstForms.Add(lptr)
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
        End While
        For Each lptr In lstForms
            closeWindow(lptr)
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "CloseAllPowerPointWindows")
    End Sub

    ''' <summary>
    ''' Closes the "Package for CD" dialog and its options dialog (their class and titles are the
    ''' unit's Var_ClassName, Var_Caption_CDROM and Var_Caption_Options_CDROM).
    ''' </summary>
    Public Sub ClosePackageCDROMBdd(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
        TraceHelp.DebutTrace(Me.GetType.ToString, "ClosePackageCDROMBdd")
        For Each sKey As String In {"Var_Caption_Options_CDROM", "Var_Caption_CDROM"}
            For Each lptr As IntPtr In getHwndWindowList(resources.GetStringValue(sKey), resources.GetStringValue("Var_ClassName"))
                closeWindow(lptr)
            Next
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "ClosePackageCDROMBdd")
    End Sub

    ''' <summary>
    ''' Closes the "Send to Word" dialog (a standard dialog titled by the unit's Var_WindowTitle).
    ''' </summary>
    Public Sub CloseWordBdd(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
        TraceHelp.DebutTrace(Me.GetType.ToString, "CloseWordBdd")
        For Each lptr As IntPtr In getHwndWindowList(resources.GetStringValue("Var_WindowTitle"), "#32770")
            closeWindow(lptr)
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "CloseWordBdd")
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
