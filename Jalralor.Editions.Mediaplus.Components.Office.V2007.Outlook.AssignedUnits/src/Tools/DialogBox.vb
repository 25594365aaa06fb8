Imports System.Runtime.InteropServices
Imports System.Text

Namespace Tools
    ''' <summary>
    ''' Finds, reads, shows and closes Outlook's windows and dialog boxes through user32. Title
    ''' searches are case-insensitive substring matches on trimmed text; class searches compare
    ''' the whole class name.
    ''' </summary>
    Friend Class DialogBox

#Region "API Windows"

        Private Enum enuWindowCommand As Integer
            GW_HWNDNEXT = 2
            GW_OWNER = 4
            GW_CHILD = 5
        End Enum

        Private Const WM_CLOSE As Integer = &H10
        Private Const BM_GETCHECK As Integer = &HF0
        Private Const BST_CHECKED As Integer = 1
        Private Const LB_GETTEXT As Integer = &H189
        Private Const LB_GETTEXTLEN As Integer = &H18A
        Private Const LB_GETCURSEL As Integer = &H188

        'Affichage d'une fenetre
        Public Enum enuWindowShowStyle As Integer
            Hide = 0
            ShowNormal = 1
            ShowMinimized = 2
            ShowMaximized = 3
        End Enum

        Private Declare Auto Function GetWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal wCmd As Integer) As IntPtr
        Private Declare Auto Function GetWindowText Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer
        Private Declare Auto Function GetWindowTextLength Lib "user32.dll" (ByVal hwnd As IntPtr) As Integer
        Private Declare Auto Function IsWindowVisible Lib "user32.dll" (ByVal hwnd As IntPtr) As Boolean
        Private Declare Auto Function GetDesktopWindow Lib "user32.dll" () As IntPtr
        Private Declare Auto Function ShowWindow Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
        Private Declare Auto Function SetForegroundWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
        Private Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        Private Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As StringBuilder) As IntPtr

        <DllImport("user32.dll", EntryPoint:="GetClassName", CharSet:=CharSet.Auto)>
        Private Shared Function GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
        End Function
#End Region

        ''' <summary>
        ''' The resources of the unit being run (the print preview window's title); each unit sets
        ''' it in PreInit.
        ''' </summary>
        Friend Shared Property getResources As Client.Plugin.Base.V1.ResourceManager

#Region "Methodes"

        ''' <summary>
        ''' The first visible top-level window whose title contains sNameWindow, or IntPtr.Zero.
        ''' </summary>
        Public Function getHwndWindow(ByVal sNameWindow As String) As IntPtr
            For Each lptr As IntPtr In topWindows()
                If IsWindowVisible(lptr) AndAlso isMatch(lptr, sNameWindow) Then Return lptr
            Next
            Return IntPtr.Zero
        End Function

        ''' <summary>
        ''' The print preview window (its title is the resources' PrintPreview_WindowName), or
        ''' IntPtr.Zero.
        ''' </summary>
        Public Function getHwndPrintViewWindow() As IntPtr
            If getResources Is Nothing Then Return IntPtr.Zero
            Return getHwndWindow(getResources.GetStringValue("PrintPreview_WindowName"))
        End Function

        Public Function getHwndPrintViewWindow1() As IntPtr
            Return getHwndPrintViewWindow()
        End Function

        ''' <summary>
        ''' Returns "" for a zero handle or when the window has no text.
        ''' </summary>
        Public Function GetText(ByVal hWnd As IntPtr) As String
            If hWnd.ToInt64 <= 0 Then Return ""
            Dim length As Integer = GetWindowTextLength(hWnd)
            If length = 0 Then Return ""
            Dim sBuilder As New StringBuilder("", length + 1)
            GetWindowText(hWnd, sBuilder, sBuilder.Capacity)
            Return sBuilder.ToString()
        End Function

        Public Function showHwndWindow(ByVal lptr As IntPtr, ByVal eState As enuWindowShowStyle) As Boolean
            Return ShowWindow(lptr, eState)
        End Function

        Public Sub setForeGroundHwnd(ByVal lHandle As IntPtr)
            SetForegroundWindow(lHandle)
        End Sub

        ''' <summary>
        ''' Sends WM_CLOSE and gives the window a second to go.
        ''' </summary>
        Public Sub closeWindow(ByVal lPtr As IntPtr)
            closeHwnd(lPtr)
            System.Threading.Thread.Sleep(1000)
        End Sub

        Public Sub closeHwnd(ByVal lPtr As IntPtr)
            SendMessage(lPtr, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
        End Sub

        ''' <summary>
        ''' True when the explorer's search box (a descendant of the window) holds the text.
        ''' </summary>
        Public Function hasSearchText(ByVal hWnd As IntPtr, ByVal sText As String) As Boolean
            Return childWindows(hWnd).Any(Function(h) isMatch(h, sText) AndAlso sText <> "")
        End Function

        ''' <summary>
        ''' True when a visible dialog box (#32770) is owned by the application's main window.
        ''' </summary>
        Public Function hasDialogBoxOpened(ByVal mainHwnd As IntPtr) As Boolean
            If mainHwnd = IntPtr.Zero Then Return False
            For Each lptr As IntPtr In topWindows()
                If IsWindowVisible(lptr) AndAlso GetWindow(lptr, enuWindowCommand.GW_OWNER) = mainHwnd AndAlso className(lptr) = "#32770" Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' True when the check box or option button whose text contains sOptionName is checked.
        ''' </summary>
        Public Function isCheckedOption(ByVal hWnd As IntPtr, ByVal sOptionName As String) As Boolean
            For Each h As IntPtr In childWindows(hWnd)
                If className(h) = "button" AndAlso isMatch(h, sOptionName) Then
                    Return SendMessage(h, BM_GETCHECK, IntPtr.Zero, IntPtr.Zero).ToInt32() = BST_CHECKED
                End If
            Next
            Return False
        End Function

        Public Function isCheckedButtonOutOfOffice(ByVal hWnd As IntPtr, ByVal sOptionName As String) As Boolean
            Return isCheckedOption(hWnd, sOptionName)
        End Function

        Public Function isCheckedPrintWorkingDays(ByVal hWnd As IntPtr, ByVal sOptionName As String) As Boolean
            Return isCheckedOption(hWnd, sOptionName)
        End Function

        ''' <summary>
        ''' True when the print dialog's selected style is sStyleName.
        ''' </summary>
        Public Function isMemoPrintStyle(ByVal hWnd As IntPtr, ByVal sStyleName As String) As Boolean
            Return getPrintStyleSelected(hWnd, Nothing).ToLower.Trim() = sStyleName.ToLower.Trim()
        End Function

        ''' <summary>
        ''' The selected line of the print dialog's style list: the first list box after the group
        ''' whose text contains sGroupName (the first list box of the dialog when no group is named);
        ''' "" when there is none.
        ''' </summary>
        Public Function getPrintStyleSelected(ByVal hWnd As IntPtr, ByVal sGroupName As String) As String
            Dim bGroupFound As Boolean = String.IsNullOrEmpty(sGroupName)
            For Each h As IntPtr In childWindows(hWnd)
                If Not bGroupFound Then
                    bGroupFound = isMatch(h, sGroupName)
                ElseIf className(h) = "listbox" Then
                    Dim index As IntPtr = SendMessage(h, LB_GETCURSEL, IntPtr.Zero, IntPtr.Zero)
                    If index.ToInt32() < 0 Then Return ""
                    Dim sb As New StringBuilder(SendMessage(h, LB_GETTEXTLEN, index, IntPtr.Zero).ToInt32() + 1)
                    SendMessage(h, LB_GETTEXT, index, sb)
                    Return sb.ToString()
                End If
            Next
            Return ""
        End Function

        Private Function isMatch(ByVal hwnd As IntPtr, ByVal sNameWindow As String) As Boolean
            If String.IsNullOrEmpty(sNameWindow) Then Return True
            Dim sText As String = GetText(hwnd).ToLower.Trim().Replace(ChrW(8217), "'"c).Replace(ChrW(160), " "c)
            Return sText <> "" AndAlso sText.Contains(sNameWindow.ToLower.Trim())
        End Function

        Private Function className(ByVal hwnd As IntPtr) As String
            Dim sb As New StringBuilder(256)
            GetClassName(hwnd, sb, sb.Capacity)
            Return sb.ToString().ToLower.Trim()
        End Function

        Private Iterator Function topWindows() As IEnumerable(Of IntPtr)
            Dim lptr As IntPtr = GetWindow(GetDesktopWindow(), enuWindowCommand.GW_CHILD)
            While lptr <> IntPtr.Zero
                Yield lptr
                lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
            End While
        End Function

        ''' <summary>
        ''' Every descendant, depth first.
        ''' </summary>
        Private Iterator Function childWindows(ByVal parentHandle As IntPtr) As IEnumerable(Of IntPtr)
            If parentHandle = IntPtr.Zero Then Return
            Dim lptr As IntPtr = GetWindow(parentHandle, enuWindowCommand.GW_CHILD)
            While lptr <> IntPtr.Zero
                Yield lptr
                For Each d As IntPtr In childWindows(lptr)
                    Yield d
                Next
                lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
            End While
        End Function
#End Region

    End Class
End Namespace
