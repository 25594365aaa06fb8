Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading


Namespace Tools
''' <summary>
''' Finds, tests, shows and closes windows through user32. Title searches are case-insensitive
''' substring matches on trimmed text. Class searches compare the whole class name.
''' </summary>
Public Class DialogBox

#Region "API Windows"

    ''' <summary>
    ''' These values go straight to GetWindow as wCmd, so they must keep their Win32 numbers.
    ''' </summary>
    Private Enum enuWindowCommand As Integer
        GW_HWNDFIRST = 0
        GW_HWNDLAST = 1
        GW_HWNDNEXT = 2
        GW_HWNDPREV = 3
        GW_OWNER = 4
        GW_CHILD = 5
        GW_ENABLEDPOPUP = 6
    End Enum

    ''' <summary>
    ''' This mixes GetWindowLong indexes, one extended-style bit and message numbers. Each value is
    ''' passed raw to user32, so none can be renumbered.
    ''' </summary>
    Private Enum enuWindowMessage As Integer
        GWL_STYLE = (-16)
        WS_EX_DLGMODALFRAME = &H1
        GWL_EXSTYLE = (-20)
        WM_CLOSE = &H10
        WM_GETTEXT = &HD
        WM_SETTEXT = &HC
    End Enum

    'Affichage d'une fenetre en COM
    Public Enum enuWindowShowStyle As Integer
        ''' <summary>
        ''' Passed unchanged as ShowWindow's nCmdShow.
        ''' </summary>
        Hide = 0 ' Cache la fenêtre
        ShowNormal = 1 ' Affiche une fenêtre normale
        ShowMinimized = 2 ' Affiche la fenêtre en icône
        ShowMaximized = 3 ' Affiche la fenêtre plein ecran
    End Enum

    ''' <summary>
    ''' Bits tested against GWL_STYLE by getWindowStyle. A window counts as having the style when
    ''' any bit of the value is set.
    ''' </summary>
    Public Enum enuWindowStyle As Integer
        Minimize = &H20000000
        Maximize = &H1000000
        Dialog = &H400000
    End Enum

    ''' <summary>
    ''' Result flag shared by hasChildWindowTitle and its recursive helper. Two searches running at
    ''' once on the same instance would share it.
    ''' </summary>
    Private bFindChildWindow As Boolean = False

    Private Declare Auto Function GetWindow Lib "user32.dll" Alias "GetWindow" (ByVal hWnd As IntPtr, ByVal wCmd As Integer) As IntPtr

    'Récupère le titre de la fenêtre de l'application 
    Private Declare Auto Function GetWindowText Lib "user32.dll" Alias "GetWindowText" (ByVal hwnd As IntPtr, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer

    'Récupère la longueur du texte de la fenêtre 
    Private Declare Auto Function GetWindowTextLength Lib "user32.dll" Alias "GetWindowTextLength" (ByVal hwnd As IntPtr) As Integer

    'Vérifie si la fenêtre est visible. 
    Private Declare Auto Function IsWindowVisible Lib "user32.dll" Alias "IsWindowVisible" (ByVal hwnd As IntPtr) As Boolean

    'Récupère la handle de la barre des tâches 
    Private Declare Auto Function GetDesktopWindow Lib "user32.dll" Alias "GetDesktopWindow" () As IntPtr

    'Récupere la premier occurence de window(s) ayant, comme nom de classe et comme nom de fenêtre,  lpClassName et LpwindowsName
    Private Declare Auto Function FindWindow Lib "user32.dll" Alias "FindWindow" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr

    'Masque ou non l'affichage d'une fenetre
    'nCmdShow spécifie la façon, dont la fenêtre doit être affichée.
    Private Declare Auto Function ShowWindow Lib "user32.dll" Alias "ShowWindow" (ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Boolean

    'Met une fenetre (pointée par hWnd) en premier plan
    Private Declare Auto Function SetForegroundWindow Lib "user32.dll" Alias "SetForegroundWindow" (ByVal hWnd As IntPtr) As Boolean

    'Retourne la handle de la fênetre parente de la fenêtre correspondant à hWnd
    Private Declare Auto Function GetParent Lib "user32.dll" Alias "GetParent" (ByVal hWnd As Integer) As Integer

    'Sends the specified message to a window or windows. The SendMessage function calls the window procedure for the specified window and does not return until the window procedure has processed the message.
    Private Declare Auto Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    ''' <summary>
    ''' StringBuilder overload, so the window can write text into the buffer (WM_GETTEXT) or read
    ''' text from it (WM_SETTEXT).
    ''' </summary>
    Private Declare Auto Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As StringBuilder) As IntPtr

    'les deux fonctions suivantes servent à récupérer le style de la fenetre
    'Elles determinent si une window est une boite modale ou pas
    <DllImport("user32.dll", EntryPoint:="GetWindowLong")> _
    Private Shared Function GetWindowLongPtr32(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' 32-bit user32 exports only GetWindowLong, so GetWindowLongPtr picks the entry point by
    ''' process size.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowLongPtr")> _
    Private Shared Function GetWindowLongPtr64(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' The class name is written into the buffer and cut to fit nMaxCount, terminator included.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetClassName", CharSet:=CharSet.Auto)> _
    Private Shared Sub GetClassName(ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer)
    End Sub

    <DllImport("user32.dll", EntryPoint:="GetForegroundWindow", SetLastError:=True)> _
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessageTimeout", SetLastError:=True)> _
    Private Shared Function SendMessageTimeout(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As String, ByVal fuFlags As UInteger, ByVal uTimeout As UInteger, ByVal lpdwResult As IntPtr) As IntPtr
    End Function
#End Region
#Region "Methodes"

    ''' <summary>
    ''' Retourner une liste de formulaires identifiés par un handle
    ''' </summary>
    ''' <param name="sNameWindow">"Titre du formulaire('Insérer la liaison hypertexte',...)"</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getHwndWindowList(ByVal sNameWindow As String) As List(Of IntPtr)
        Dim lptr As IntPtr
        Dim sTexteWindow As String
        Dim lstForms As New List(Of IntPtr)() 'Retour de la fonction

        TraceHelp.DebutTrace(Me.GetType.ToString, "getHwndWindowList")

        ' Starts at the topmost top-level window and walks down the Z order. The loop ends when
        ' GetWindow returns a zero handle.
        lptr = GetWindow(GetDesktopWindow(), enuWindowCommand.GW_CHILD)
        While (lptr.ToInt32 <> 0)

            'on vérifie si la fenêtre, identifiée par un handle,est visible
            If IsWindowVisible(lptr) Then
                ' Chr maps through the ANSI code page: under Windows-1252, 146 is the curly
                ' apostrophe and 160 the no-break space. Only the title is folded. The search term
                ' is only lowered and trimmed, so a term holding either character never matches.
                sTexteWindow = GetText(lptr).ToLower.Trim().Replace(Chr(146), "'"c).Replace(Chr(160), " "c)
                'Le handle est présent
                'Excel ;  'Insérer un signet' qui est le titre d'un dialogBox
                If sTexteWindow <> "" Then
                    ' Substring match. An empty or blank term matches every visible titled window,
                    ' and a Nothing term throws.
                    If sTexteWindow.Contains(sNameWindow.ToLower.Trim()) Then
                        lstForms.Add(lptr)
                        'ok,leForm identifié par un hwnd existe
                    End If
                End If
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
        End While
        TraceHelp.FinTrace(Me.GetType.ToString, "getHwndWindowList")

        Return lstForms

    End Function


    ''' <summary>
    ''' Retourner une liste de formulaire identifiés par un handle
    ''' </summary>
    ''' <param name="sNameWindow">le titre du formulaire</param>
    ''' <param name="sClassWindow">la classe de la windows: "Dialog" pour les boites modales</param>
    ''' <remarks></remarks>
    Public Function getHwndWindowList(ByVal sNameWindow As String, ByVal sClassWindow As String) As List(Of IntPtr)
        Dim lptr As IntPtr
        Dim sTexteWindow As String
        Dim lstForms As New List(Of IntPtr)() 'Retour de la fonction

        TraceHelp.DebutTrace(Me.GetType.ToString, "getHwndWindowList")

        lptr = GetWindow(GetDesktopWindow(), enuWindowCommand.GW_CHILD)
        While (lptr.ToInt32 <> 0)

            'on vérifie si la fenêtre, identifiée par un handle,est visible
            If IsWindowVisible(lptr) Then
                sTexteWindow = GetText(lptr).ToLower.Trim().Replace(Chr(146), "'"c).Replace(Chr(160), " "c)
                'Le handle est présent
                'Excel ;  'Insérer un signet' qui est le titre d'un dialogBox
                If sTexteWindow <> "" Then
                    If sTexteWindow.Contains(sNameWindow.ToLower.Trim()) Then
                        'si la classe de la windows(DialogBox) est identique
                        If getWindowClassName(lptr).ToLower.Trim() = sClassWindow.ToLower.Trim() Then
                            ' The class must match whole, after lowering and trimming both sides,
                            ' while the title only has to contain the term.
                            lstForms.Add(lptr)
                            'ok,le Form identifié par un hwnd existe
                        Else
                            hasChildWindowTitle(lptr, sClassWindow)
                        End If

                    End If
                End If
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
        End While

        TraceHelp.FinTrace(Me.GetType.ToString, "getHwndWindowList")

        Return lstForms

    End Function

    ''' <summary>
    ''' Sélectionner des formulaires identifiés par leur handle
    ''' </summary>
    ''' <param name="sNameWindow">Titre principal du formulaire</param>
    ''' <param name="sChildWindowTitle">Titre d'un formulaire enfant</param>
    ''' <param name="bChild">Lancer une recherche recursive pour identifier un formulaire enfant(bool</param>
    ''' <remarks></remarks>
    Public Function getHwndWindowList(ByVal sNameWindow As String, ByVal sChildWindowTitle As String, ByVal bChild As Boolean) As List(Of IntPtr)
        Dim lptr As IntPtr
        Dim sWindowText As String
        Dim lstForms As New List(Of IntPtr)() 'Retour de la fonction


        TraceHelp.DebutTrace(Me.GetType.ToString, "getHwndWindowList")


        lptr = GetWindow(GetDesktopWindow(), enuWindowCommand.GW_CHILD)
        While (lptr.ToInt32 <> 0)

            'on vérifie si la fenêtre, identifiée par un handle,est visible
            If IsWindowVisible(lptr) Then
                sWindowText = GetText(lptr).ToLower.Trim().Replace(Chr(146), "'"c).Replace(Chr(160), " "c)
                'Le handle est présent
                'Excel ;  'Insérer un signet' qui est le titre d'un dialogBox
                If sWindowText <> "" Then
                    If sWindowText.Contains(sNameWindow.ToLower.Trim()) Then
                        ' With bChild False nothing is ever added, so the list comes back empty.
                        If bChild Then
                            ' Searches every descendant, hidden ones included, for text containing
                            ' sChildWindowTitle.
                            If hasChildWindowTitle(lptr, sChildWindowTitle) Then
                                lstForms.Add(lptr)
                                'ok,leForm identifié par un hwnd a une classe identique {sclass))

                            End If
                        End If
                    End If
                End If
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
        End While
        TraceHelp.FinTrace(Me.GetType.ToString, "getHwndWindowList")

        Return lstForms
    End Function


    ''' <summary>
    ''' Returns "" for a zero handle or when the window has no text.
    ''' </summary>
    Public Function GetText(ByVal hWnd As IntPtr) As String
        TraceHelp.DebutTrace(Me.GetType.ToString, "GetText")

        'Retournes la longueur du texte de la window ou de son controle
        ' nwparam = 0 ,lpwaram=0 ,
        ' Msg=14
        If hWnd.ToInt32 <= 0 Then
            TraceHelp.FinTrace(Me.GetType.ToString, "GetText")
            Return ("")
        End If
        ' The length excludes the terminating null, so the buffer gets one more character: a
        ' 5-character title needs capacity 6.
        Dim length As Integer = GetWindowTextLength(hWnd)

        If length = 0 Then
            TraceHelp.FinTrace(Me.GetType.ToString, "GetText")
            Return ("")
        End If
        'construire d'un texte de longueur = length+1(car length commence à partir de 0)
        Dim sBuilder As New StringBuilder("", length + 1)
        ' récupération du texte du control pointé par hWnd
        GetWindowText(hWnd, sBuilder, sBuilder.Capacity)
        TraceHelp.FinTrace(Me.GetType.ToString, "GetText")
        Return sBuilder.ToString()
    End Function


    ''' <summary>
    ''' ' Trouver la première occurence d'un formulaire par son handle
    ''' </summary>
    ''' <param name="sWindowName">Libellé du formulaire</param>
    ''' <param name="sClassName">Nom de la classe(par ex: "Dialog")</param>
    ''' <returns>la Handle</returns>
    ''' <remarks></remarks>
    Public Function findHwndWindow(ByVal sWindowName As String, ByVal sClassName As String) As IntPtr

        ' FindWindow looks only at top-level windows, and the whole title must match, not a
        ' substring. Nothing for either argument matches any value. Returns IntPtr.Zero when
        ' nothing is found.
        Return FindWindow(sClassName, sWindowName)

    End Function

    ''' <summary>
    ''' vérifier si un form et sous control de l'application
    ''' </summary>
    ''' <param name="hwnd">le handle du form</param>
    ''' <param name="parentHandle">le handle de l'application Excel</param>
    ''' <returns>booléen</returns>
    ''' <remarks></remarks>
    Public Function findHwndWindow(ByVal hwnd As IntPtr, ByVal parentHandle As IntPtr) As Boolean
        Dim lptr As IntPtr
        Dim lstForms As New List(Of IntPtr)() 'Retour de la fonction

        TraceHelp.DebutTrace(Me.GetType.ToString, "findHwndWindow")

        ' Only direct children of parentHandle are checked, so a grandchild gives False.
        lptr = GetWindow(parentHandle, enuWindowCommand.GW_CHILD)
        While (lptr.ToInt32 <> 0)

            'on vérifie si la fenêtre, identifiée par un handle are comme parent Excel(si c'est un sous-control)
            If lptr = hwnd Then
                TraceHelp.FinTrace(Me.GetType.ToString, "findHwndWindow")
                Return True
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
        End While
        TraceHelp.FinTrace(Me.GetType.ToString, "findHwndWindow")
        Return False
    End Function

    ''' <summary>
    ''' Masquer la fenêtre identifiée par son handle
    ''' </summary>
    ''' <param name="lptr">la HWND</param>
    ''' <remarks>enuWindowShowStyle.Hide</remarks>
    Public Function showHwndWindow(ByVal lptr As IntPtr, ByVal eState As enuWindowShowStyle) As Boolean
        ' ShowWindow returns whether the window was visible before the call, not whether the call
        ' succeeded.
        Return ShowWindow(lptr, eState)
    End Function

    ''' <summary>
    ''' Mettre au premier plan une window identifiée par son handle
    ''' </summary>
    ''' <param name="lHandle">son handle</param>
    ''' <remarks></remarks>
    Public Sub setForeGroundHwnd(ByVal lHandle As IntPtr)
        ' The result is dropped. Windows can decline a foreground change, and the caller gets no
        ' sign of it.
        SetForegroundWindow(lHandle)
    End Sub

    ''' <summary>
    ''' Fermer tous les formulaires enfants sous contr^le de leur parent( windows),
    ''' </summary>
    ''' <param name="parentHandle">la handle principale de la window</param>
    ''' <remarks></remarks>
    Public Sub closeChildWindows(ByVal parentHandle As IntPtr)


        TraceHelp.DebutTrace(Me.GetType.ToString, "closeChildWindows")

        Dim lGWTitleLength As Integer
        Dim lGWReturnedTitle As Integer
        Dim lGWStyleReturned As Integer
        Dim lptr As IntPtr
        Dim lTempParent As Integer


        ' Starts at parentHandle and moves up the Z order through its siblings. Only windows above
        ' parentHandle are examined, not its child list.
        lptr = GetWindow(parentHandle, enuWindowCommand.GW_HWNDPREV)

        While (lptr.ToInt32 <> 0)

            lGWTitleLength = GetWindowTextLength(lptr) + 1

            'Create a buffer of lTitleLength then read Title
            Dim sBuilder As New StringBuilder("", lGWTitleLength)
            lGWReturnedTitle = GetWindowText(lptr, sBuilder, sBuilder.Capacity)
            ' Windows with no title are skipped.
            If lGWReturnedTitle > 0 Then
                If IsWindowVisible(lptr) Then
                    'Gather style information
                    lGWStyleReturned = GetWindowLongPtr(lptr, enuWindowMessage.GWL_EXSTYLE).ToInt32
                    'Determin of it's a toolwindow; if it's a tool window then will will NOT try to get the title for the child (for speed). This is necessary since tool windows although visible will return a 0 handle at this part of the code, it doesn't return 0 if the getwindow is called earlier in the code.
                    If (lGWStyleReturned And enuWindowMessage.WS_EX_DLGMODALFRAME) Then
                        'Get the parent handle and compare it to a handle that may have been presented to us;if neccessary.
                        lTempParent = GetParent(lptr.ToInt32())

                        ' GetParent returns the parent of a child window and the owner of a
                        ' top-level owned window. Only a direct match qualifies. Dialogs owned by
                        ' this window are closed first, then the window itself.
                        If lTempParent = parentHandle.ToInt32() Then
                            'Take a look to see if this window has any children
                            Me.closeChildWindows(lptr)
                            'Yes.. this child has a parent with a visible child; close this window
                            Me.closeWindow(lptr)
                            ' Stops after the first qualifying window, so each call closes at most
                            ' one chain and leaves any other matches open.
                            TraceHelp.FinTrace(Me.GetType.ToString, "closeChildWindows")
                            Exit Sub
                        End If
                    End If
                End If
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDPREV)

        End While

        TraceHelp.FinTrace(Me.GetType.ToString, "closeChildWindows")

    End Sub

    ''' <summary>
    ''' Fermer les formulaires enfants , en utilisant une liste de handles 
    ''' de tous les formulaires parents
    ''' </summary>
    ''' <param name="tlisthwnd">liste de HWNDs</param>
    ''' <remarks></remarks>
    Public Sub closeChildWindows(ByVal tlisthwnd As List(Of IntPtr))
        Dim lptr As IntPtr
        For Each lptr In tlisthwnd

            ' Each handle is handled on its own, and every window closed adds a one-second wait.
            closeChildWindows(lptr)

        Next
    End Sub

    ''' <summary>
    ''' Vérifier si la window parent possède au moins un formulaires enfant(le formulaire enfant
    ''' doit être visible
    ''' </summary>
    ''' <param name="parentHandle">HWND du formulaire</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function hasChildWindowsOpened(ByVal parentHandle As IntPtr) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "hasChildWindowsOpened")

        Dim lGWTitleLength As Integer
        Dim lGWReturnedTitle As Integer
        Dim lGWStyleReturned As Integer
        Dim lptr As IntPtr
        Dim lTempParent As Integer

        ' Same upward sibling walk as closeChildWindows, but it only reports and never closes.
        lptr = GetWindow(parentHandle, enuWindowCommand.GW_HWNDPREV)

        While (lptr.ToInt32 <> 0)

            lGWTitleLength = GetWindowTextLength(lptr) + 1

            'Create a buffer of lTitleLength then read Title
            Dim sBuilder As New StringBuilder("", lGWTitleLength)
            lGWReturnedTitle = GetWindowText(lptr, sBuilder, sBuilder.Capacity)

            If lGWReturnedTitle > 0 Then
                If IsWindowVisible(lptr) Then
                    'Gather style information
                    lGWStyleReturned = GetWindowLongPtr(lptr, enuWindowMessage.GWL_EXSTYLE).ToInt32

                    'Determin of it's a toolwindow; if it's a tool window then will will NOT try to get the title for the child (for speed).
                    'This is necessary since tool windows although visible will return a 0 handle at this part of the code, 
                    'it doesn't return 0 if the getwindow is called earlier in the code.

                    If (lGWStyleReturned And enuWindowMessage.WS_EX_DLGMODALFRAME) Then

                        'Get the parent handle and compare it to a handle that may have been presented to us;if neccessary.
                        lTempParent = getParentWindow(parentHandle.ToInt32(), lptr.ToInt32())

                        ' getParentWindow climbs the whole ancestry, so a window owned by an owned
                        ' window also counts. closeChildWindows needs a direct parent.
                        If lTempParent = parentHandle.ToInt32() Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "hasChildWindowsOpened")
                            Return True
                        End If

                    End If

                End If
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDPREV)
        End While


        TraceHelp.FinTrace(Me.GetType.ToString, "hasChildWindowsOpened")
        Return False

    End Function

    ''' <summary>
    ''' Envoyer un message "WM_CLOSE" pour fermer la fenêtre identifiée par son handle(ou refermer une sous-application)
    ''' </summary>
    ''' <param name="lPtr">sa handle</param>
    ''' <remarks>Déclanche un sleep</remarks>
    Public Sub closeWindow(ByVal lPtr As IntPtr)
        Dim lPWParam, lPLParam As IntPtr

        lPWParam = New IntPtr(0)
        lPLParam = New IntPtr(0)

        ' SendMessage blocks until the target's window procedure has handled WM_CLOSE, so a window
        ' that is not responding blocks the caller here. The window may also refuse to close, and
        ' that is not checked.
        SendMessage(lPtr, enuWindowMessage.WM_CLOSE, lPWParam, lPLParam)
        'cette commande ne supprime pas un formulaire 'en cours de réflexion' 
        'dans ce cas,il faut ajouter un 'sleep'

        System.Threading.Thread.Sleep(1000)

    End Sub

    ''' <summary>
    ''' Fermer une liste de formulaires identifiés par leurs handles dans une window parente
    ''' </summary>
    ''' <param name="tlisthwnd">HWNDs</param>
    ''' <remarks></remarks>
    Public Sub closeWindow(ByVal tlisthwnd As List(Of IntPtr))
        Dim lptr As IntPtr
        For Each lptr In tlisthwnd

            ' Each close waits one second, so a list of five handles takes at least five seconds.
            closeWindow(lptr)

        Next
    End Sub

    ''' <summary>
    ''' Vérifier si une window identifiée par son handle a un style spécifique (système,...)
    ''' </summary>
    ''' <param name="hwnd">HWND du formulaire</param>
    ''' <param name="eStateWindow">style à vérifier(Système,minimize,maximize,restore or Dialog)</param>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Public Function getWindowStyle(ByVal hwnd As IntPtr, ByVal eStateWindow As enuWindowStyle) As Boolean
        ' Reads GWL_STYLE, not the extended style, and is true when any bit of eStateWindow is
        ' set.
        Return (GetWindowLongPtr(hwnd, enuWindowMessage.GWL_STYLE).ToInt32 And eStateWindow) <> 0
    End Function
    Private Function GetWindowLongPtr(ByVal hWnd As IntPtr, ByVal nIndex As enuWindowMessage) As IntPtr

        ' IntPtr.Size is 8 only in a 64-bit process.
        If (IntPtr.Size = 8) Then
            Return GetWindowLongPtr64(hWnd, nIndex)
        End If

        Return GetWindowLongPtr32(hWnd, nIndex)
    End Function

    ''' <summary>
    ''' vérifier si un formulaire enfant a un titre donné
    ''' </summary>
    ''' <param name="parentHandle">handle du formulaire parent</param>
    ''' <param name="sChildWindowTitle">titre du formulaire enfant</param>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Private Function hasChildWindowTitle(ByVal parentHandle As IntPtr, ByVal sChildWindowTitle As String) As Boolean

        ' Reset before each search, or an earlier hit would make this search return True without
        ' looking.
        bFindChildWindow = False
        hasChildWindowTitleInWindows(parentHandle, sChildWindowTitle)
        Return bFindChildWindow
    End Function

    Public Function getParentWindow(ByVal parenthandle As Integer, ByVal childHandle As Integer) As Integer


        Dim lHandleParent As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "getParentWindow")

        ' A window is not its own ancestor, so equal handles give 0.
        If parenthandle = childHandle Then
            TraceHelp.FinTrace(Me.GetType.ToString, "getParentWindow")
            Return (0)
        End If
        'appel de la fonction GetParent Windows
        lHandleParent = GetParent(childHandle)

        ' 0 means the top was reached without meeting parenthandle.
        If lHandleParent = 0 Then
            TraceHelp.FinTrace(Me.GetType.ToString, "getParentWindow")
            Return 0
        End If
        If lHandleParent = parenthandle Then
            TraceHelp.FinTrace(Me.GetType.ToString, "getParentWindow")
            Return parenthandle
        End If

        TraceHelp.FinTrace(Me.GetType.ToString, "getParentWindow")

        ' Climbs one ancestor per call. For child → A → parent, it returns parent after two
        ' GetParent calls.
        Return getParentWindow(parenthandle, lHandleParent)

    End Function
    Public Function getWindowClassName(ByVal lhwnd As IntPtr) As String

        ' Longer class names are truncated to fit the 256-character buffer.
        Dim sBuilder As New StringBuilder(256)

        GetClassName(lhwnd, sBuilder, 256)

        Return sBuilder.ToString()

    End Function

    Private Sub hasChildWindowTitleInWindows(ByVal parentHandle As IntPtr, ByVal sChildWindowTitle As String)
        TraceHelp.DebutTrace(Me.GetType.ToString, "hasChildWindowTitleInWindows")

        ' Lets a branch stop early once another branch has already found a match.
        If bFindChildWindow Then
            TraceHelp.FinTrace(Me.GetType.ToString, "hasChildWindowTitleInWindows")
            Exit Sub
        End If

        Dim lptr As IntPtr
        Dim lptr_enfant As IntPtr
        Dim lParent As IntPtr
        Dim lPtr_result As IntPtr
        Dim sTexteForm As String

        lParent = SendMessage(parentHandle, &H1004, New IntPtr(0), New IntPtr(0))

        'on prend tous les formulaires qui sont 'frère' 
        lptr = GetWindow(parentHandle, enuWindowCommand.GW_CHILD)
        While (lptr.ToInt32 <> 0)

            lPtr_result = SendMessage(lptr, &H1004, New IntPtr(0), New IntPtr(0))
            'Excel ;  'Insérer un signet' qui est le titre d'un dialogBox
            sTexteForm = Me.GetText(lptr).ToLower.Trim().Replace(Chr(146), "'"c).Replace(Chr(160), " "c)
            If sTexteForm <> "" Then
                ' Visibility is not checked at this level, so hidden controls and their text count
                ' too.
                If sTexteForm.Contains(sChildWindowTitle.ToLower.Trim()) Then
                    bFindChildWindow = True
                    TraceHelp.FinTrace(Me.GetType.ToString, "hasChildWindowTitleInWindows")
                    Exit Sub
                End If
            End If

            ' Depth first: a child's own descendants are searched before its next sibling.
            lptr_enfant = GetWindow(lptr, enuWindowCommand.GW_CHILD)
            If lptr_enfant.ToInt32 <> 0 Then
                hasChildWindowTitleInWindows(lptr, sChildWindowTitle)
                If bFindChildWindow Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "hasChildWindowTitleInWindows")
                    Exit Sub
                End If

            End If

            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
        End While

        TraceHelp.FinTrace(Me.GetType.ToString, "hasChildWindowTitleInWindows")

    End Sub

    Public Function getHwndChildWindowList(ByVal sChildWindowTitle As String) As List(Of IntPtr)

        Dim lptr As IntPtr
        Dim sTexteWindow As String
        Dim lstForms As New List(Of IntPtr)() 'Retour de la fonction

        TraceHelp.DebutTrace(Me.GetType.ToString, "getHwndChildWindowList")

        lptr = GetWindow(GetDesktopWindow(), enuWindowCommand.GW_CHILD)
        While (lptr.ToInt32 <> 0)

            'on vérifie si la fenêtre, identifiée par un handle,est visible
            If IsWindowVisible(lptr) Then
                sTexteWindow = GetText(lptr).ToLower.Trim().Replace(Chr(146), "'"c).Replace(Chr(160), " "c)
                'Le handle est présent
                'Excel ;  'Insérer un signet' qui est le titre d'un dialogBox
                If sTexteWindow <> "" Then
                    ' The top-level window's own title is never compared, only its descendants'
                    ' text. It must still have a non-empty title to be considered.
                    If hasChildWindowTitle(lptr, sChildWindowTitle) Then
                        lstForms.Add(lptr)

                    End If
                End If
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
        End While

        TraceHelp.FinTrace(Me.GetType.ToString, "getHwndChildWindowList")

        Return lstForms
    End Function

    Public Function getHwndChildWindowList(ByVal parentHandle As IntPtr, ByVal sChildWindowClass As String) As List(Of IntPtr)

        Dim lptr As IntPtr
        Dim lstForms As New List(Of IntPtr)() 'Retour de la fonction

        TraceHelp.DebutTrace(Me.GetType.ToString, "getHwndChildWindowList")

        lptr = GetWindow(parentHandle, enuWindowCommand.GW_CHILD)
        While (lptr.ToInt32 <> 0)

            'on vérifie si la fenêtre, identifiée par un handle,est de même nom de classe et son parent est Excel
            If Me.getWindowClassName(lptr).ToLower = sChildWindowClass.ToLower Then
                ' Direct children only. The class is compared case-insensitively but without
                ' trimming, unlike the title searches.
                lstForms.Add(lptr)
            End If
            lptr = GetWindow(lptr, enuWindowCommand.GW_HWNDNEXT)
        End While
        TraceHelp.FinTrace(Me.GetType.ToString, "getHwndChildWindowList")

        Return lstForms
    End Function

    Public Function isWndVisible(ByVal hwnd As IntPtr) As Boolean
        Return IsWindowVisible(hwnd)
    End Function

    Public Function GetTextObject(ByVal Parenthandle As IntPtr) As String

        Dim lptr As IntPtr
        Dim lparam As IntPtr
        Dim intLGText As Integer
        Dim sBuilder As New StringBuilder("", 256)
        Dim Ret As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString, "GetTextObject")

        'Recuperation du childwindow par le nom du control par recursivité 
        lparam = New IntPtr(256)
        ' Only the first child in Z order is read, and the other children are ignored.
        lptr = GetWindow(Parenthandle, enuWindowCommand.GW_CHILD)
        ' wParam is the buffer size in characters including the terminator, so at most 255
        ' characters come back.
        intLGText = SendMessage(lptr, enuWindowMessage.WM_GETTEXT, lparam, sBuilder).ToInt32
        Ret = sBuilder.ToString

        TraceHelp.FinTrace(Me.GetType.ToString, "GetTextObject")

        Return Ret

    End Function

    Public Sub SetTextObject(ByVal Parenthandle As IntPtr, ByVal sText As StringBuilder)

        Dim lptr As IntPtr
        Dim lparam As IntPtr
        Dim intLGText As Integer
        Dim sBuilder As New StringBuilder("", 256)
        Dim Ret As String = ""

        'Recuperation du childwindow par le nom du control par recursivité 
        lparam = New IntPtr(256)
        lptr = GetWindow(Parenthandle, enuWindowCommand.GW_CHILD)
        ' WM_SETTEXT ignores wParam. The text goes to the first child only, and the result is not
        ' checked.
        intLGText = SendMessage(lptr, enuWindowMessage.WM_SETTEXT, lparam, sText).ToInt32

    End Sub

#End Region

End Class
End Namespace
