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
            GW_HWNDFIRST = 0
            GW_HWNDNEXT = 2
            GW_OWNER = 4
            GW_CHILD = 5
        End Enum

        Private Const WM_CLOSE As Integer = &H10
        Private Const BM_GETCHECK As Integer = &HF0
        Private Const BST_CHECKED As Integer = 1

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
        Private Declare Auto Function FindWindow Lib "user32.dll" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
        Private Declare Auto Function ShowWindow Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
        Private Declare Auto Function SetForegroundWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
        Private Declare Auto Function GetForegroundWindow Lib "user32.dll" () As IntPtr
        Private Declare Auto Function GetParent Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr
        Private Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

        <DllImport("user32.dll", EntryPoint:="GetClassName", CharSet:=CharSet.Auto)>
        Private Shared Function GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
        End Function
#End Region

        ''' <summary>
        ''' The resources of the unit being run (dialog box names); each unit sets it in PreInit.
        ''' </summary>
        Friend Shared Property getResources As Client.Plugin.Base.V1.ResourceManager

#Region "Methodes"

        ''' <summary>
        ''' Visible top-level windows whose title contains sNameWindow and whose class is sClassWindow.
        ''' </summary>
        Public Function getHwndWindowList(ByVal sNameWindow As String, ByVal sClassWindow As String) As List(Of IntPtr)
            Dim lstForms As New List(Of IntPtr)()
            TraceHelp.DebutTrace(Me.GetType.ToString, "getHwndWindowList")
            For Each lptr As IntPtr In topWindows()
                If IsWindowVisible(lptr) AndAlso isMatch(lptr, sNameWindow, sClassWindow) Then lstForms.Add(lptr)
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "getHwndWindowList")
            Return lstForms
        End Function

        ''' <summary>
        ''' The first visible top-level window whose title contains sNameWindow, or IntPtr.Zero.
        ''' </summary>
        Public Function getHwndWindow(ByVal sNameWindow As String) As IntPtr
            For Each lptr As IntPtr In topWindows()
                If IsWindowVisible(lptr) AndAlso isMatch(lptr, sNameWindow, Nothing) Then Return lptr
            Next
            Return IntPtr.Zero
        End Function

        ''' <summary>
        ''' The first window of class sClassWindow whose title contains sNameWindow: a top-level
        ''' window when iParentHwnd is 0, else a descendant of that window. IntPtr.Zero if none.
        ''' </summary>
        Public Function getHwndWindow(ByVal sNameWindow As String, ByVal sClassWindow As String, ByVal iParentHwnd As Integer) As IntPtr
            Dim candidates As IEnumerable(Of IntPtr) = If(iParentHwnd = 0, topWindows(), childWindows(New IntPtr(iParentHwnd)))
            For Each lptr As IntPtr In candidates
                If isMatch(lptr, sNameWindow, sClassWindow) Then Return lptr
            Next
            Return IntPtr.Zero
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

        ''' <summary>
        ''' The top-level window with exactly this title and class, or IntPtr.Zero.
        ''' </summary>
        Public Function findHwndWindow(ByVal sWindowName As String, ByVal sClassName As String) As IntPtr
            Return FindWindow(sClassName, sWindowName)
        End Function

        Public Function showHwndWindow(ByVal lptr As IntPtr, ByVal eState As enuWindowShowStyle) As Boolean
            Return ShowWindow(lptr, eState)
        End Function

        Public Sub setForeGroundHwnd(ByVal lHandle As IntPtr)
            SetForegroundWindow(lHandle)
        End Sub

        Public Function getForegroundHwnd() As IntPtr
            Return GetForegroundWindow()
        End Function

        Public Function getParentHwnd(ByVal hwnd As IntPtr) As IntPtr
            Return GetParent(hwnd)
        End Function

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
        ''' True when a descendant of the window has text containing sChildWindowTitle.
        ''' </summary>
        Public Function hasChildWindowTitle(ByVal parentHandle As IntPtr, ByVal sChildWindowTitle As String) As Boolean
            Return childWindows(parentHandle).Any(Function(h) foldText(h).Contains(sChildWindowTitle.ToLower.Trim()))
        End Function

        ''' <summary>
        ''' True when a descendant of class sClassName (any descendant when bChild, else a direct
        ''' child) has text containing sChildWindowTitle.
        ''' </summary>
        Public Function hasChildWindowTitle(ByVal parentHandle As IntPtr, ByVal sChildWindowTitle As String, ByVal sClassName As String, ByVal bChild As Boolean) As Boolean
            Dim candidates As IEnumerable(Of IntPtr) = If(bChild, childWindows(parentHandle), directChildren(parentHandle))
            Return candidates.Any(Function(h) className(h) = sClassName.ToLower.Trim() AndAlso foldText(h).Contains(sChildWindowTitle.ToLower.Trim()))
        End Function

        ''' <summary>
        ''' True when the explorer's search box (a descendant of the window) holds the text.
        ''' </summary>
        Public Function hasSearchText(ByVal hWnd As IntPtr, ByVal sText As String) As Boolean
            Return hasChildWindowTitle(hWnd, sText)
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
                If className(h) = "button" AndAlso foldText(h).Contains(sOptionName.ToLower.Trim()) Then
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
        ''' True when the print dialog shows the style named sStyleName.
        ''' </summary>
        Public Function isMemoPrintStyle(ByVal hWnd As IntPtr, ByVal sStyleName As String) As Boolean
            Return hasChildWindowTitle(hWnd, sStyleName)
        End Function

        Private Function isMatch(ByVal hwnd As IntPtr, ByVal sNameWindow As String, ByVal sClassWindow As String) As Boolean
            If sClassWindow IsNot Nothing AndAlso className(hwnd) <> sClassWindow.ToLower.Trim() Then Return False
            If String.IsNullOrEmpty(sNameWindow) Then Return True
            Dim sText As String = foldText(hwnd)
            Return sText <> "" AndAlso sText.Contains(sNameWindow.ToLower.Trim())
        End Function

        ''' <summary>
        ''' The title lowered and trimmed, with the curly apostrophe and the no-break space folded.
        ''' </summary>
        Private Function foldText(ByVal hwnd As IntPtr) As String
            Return GetText(hwnd).ToLower.Trim().Replace(ChrW(8217), "'"c).Replace(ChrW(160), " "c)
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

        Private Iterator Function directChildren(ByVal parentHandle As IntPtr) As IEnumerable(Of IntPtr)
            If parentHandle = IntPtr.Zero Then Return
            Dim lptr As IntPtr = GetWindow(parentHandle, enuWindowCommand.GW_CHILD)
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
