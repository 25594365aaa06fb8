' Finds controls in application windows and dialogs through the Windows accessibility API in
' oleacc.dll, reads their names and triggers their default actions. getAccessibleObjectFromWindow
' gets the root object of a window and getAccessibleChildrenList expands one level, and the three
' depth-first searches are built on those two calls. getChildinList reports its match through the
' shared field piogetChildControl, so getAccessibleChildByName clears that field before each
' search. The dialog methods first look up windows through DialogBox by a title and class read
' from the resource manager. They keep only windows tied to the current process's main window,
' then either read names along fixed child positions or click controls found by name.
#Region "Imports"

Imports System.Runtime.InteropServices

#End Region

Namespace Tools
''' <summary>
''' Holds per-instance search state, so a search on one instance does not see another's result.
''' </summary>
Public Class AccessibleDialog

#Region "Déclarations"

    ''' <summary>
    ''' Result slot of getChildinList: the recursive calls set it on a match and test it to stop
    ''' early, and getAccessibleChildByName resets it to Nothing before each search so a prior match
    ''' is not returned again.
    ''' </summary>
    Dim piogetChildControl As Accessibility.IAccessible = Nothing
    ''' <summary>
    ''' Source of every window title, window class, control name and action text the dialog methods
    ''' compare against, so those methods need a resource manager with these keys.
    ''' </summary>
    Private pioResources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager
    ''' <summary>
    ''' Window helper used to list top-level windows by title and class, to resolve a window's
    ''' parent and to close the dialog.
    ''' </summary>
    Private pioDlg As New DialogBox

#End Region

#Region "Enumération"

    ''' <summary>
    ''' Local role list whose members are numbered from CheckBox = 0 up to Unknown = 22; the numbers
    ''' are not passed to the system, they are only mapped by getAccessibleRoleText to the role
    ''' texts compared in getChildinList.
    ''' </summary>
    Public Enum AccessibleUIItemType As Integer
        ''' <summary>Un flag à cocher, une case d'option, qui peut exister ou ne
        ''' pas être renseigné, ou être partiellement renseigné dans le cas
        ''' de trois statuts d'options de case à cocher.</summary>
        CheckBox = 0
        ''' <summary>Une zone d'affichage de données graphiques.</summary>
        Client
        ''' <summary>Une boîte comprenant un champ d'affichage et des valeurs
        ''' pré-sélectionnées.</summary>
        ComboBox
        ''' <summary>Une fenêtre de l'application.</summary>
        Dialog
        ''' <summary>Une zone de texte qui peut avoir la propriété d'accepter 
        ''' une saisie.</summary>
        EditableText
        ''' <summary>Une image ou une icône qui identifie un objet ou un
        ''' élément de la fenêtre.</summary>
        Image
        ''' <summary>Un champ d'affichage associé avec un bouton pour
        ''' afficher une liste.</summary>
        GridDropDownButton
        ''' <summary>Un conteneur d'objets, tels que des choix.</summary>
        List
        ''' <summary>Un choix à l'intérieur d'une liste.</summary>
        [ListItem]
        ''' <summary>Une zone contenant les commandes de la fenêtre.</summary>
        MenuBar
        ''' <summary>Un élément de menu qui active une commande, affiche une
        ''' liste de menu, et ainsi de suite.</summary>
        [MenuItem]
        ''' <summary>Une page de propriétés qui affiche une information
        ''' d'onglet.</summary>
        [PageTab]
        ''' <summary>Une zone utilisée pour regrouper des objets.</summary>
        Pane
        ''' <summary>Une page d'une feuille de propriétés.</summary>
        PropertyPage
        ''' <summary>Un bouton cliquable pour exécuter une commande. En outre,
        ''' il peut aussi être un bouton de bascule.</summary>
        PushButton
        ''' <summary>Un bouton avec une option supplémentaire (généralement
        ''' un bouton de menu) qui peut être indépendamment cliqué.</summary>
        SplitButton
        ''' <summary>Un conteneur avec des boutons de commande ou des contrôles.</summary>
        ToolBar
        ''' <summary>Un bouton affichant une liste déroulante sous forme d'un
        ''' menu pour que plus d'options puissent être choisies.</summary>
        DropDown
        ''' <summary>A top-level window, which is a generic role.</summary>
        Window
        ''' <summary>The title or caption bar for a window.</summary>
        TitleBar
        ''' <summary>A scrollbar control that can be horizontal or vertical. 
        ''' Scrollbars are control of applications or windows and are returned 
        ''' to accessible applications. Scrollbar children are the thumb, 
        ''' up arrows, down arrows, page up, and page down controls.</summary>
        ScrollBar
        ''' <summary>A grip that is generally used to resize objects or
        ''' windows.</summary>
        Grip
        ''' <summary>Invalid Role.</summary>
        Unknown
    End Enum

    ''' <summary>
    ''' Object identifiers passed as dwId to AccessibleObjectFromWindow; as Integer the hex literals
    ''' are negative, so &amp;HFFFFFFFF is -1 and &amp;HFFFFFFFC is -4.
    ''' </summary>
    Public Enum OBJID As Integer
        WINDOW = &H0
        ' Hex 0x00000000
        SYSMENU = &HFFFFFFFF
        ' 0xFFFFFFFF
        TITLEBAR = &HFFFFFFFE
        ' 0xFFFFFFFE
        MENU = &HFFFFFFFD
        ' 0xFFFFFFFD
        CLIENT = &HFFFFFFFC
        ' 0xFFFFFFFC
        VSCROLL = &HFFFFFFFB
        ' 0xFFFFFFFB
        HSCROLL = &HFFFFFFFA
        ' 0xFFFFFFFA
        SIZEGRIP = &HFFFFFFF9
        ' 0xFFFFFFF9
        CARET = &HFFFFFFF8
        ' 0xFFFFFFF8
        CURSOR = &HFFFFFFF7
        ' 0xFFFFFFF7
        ALERT = &HFFFFFFF6
        ' 0xFFFFFFF6
        SOUND = &HFFFFFFF5
        ' 0xFFFFFFF5
        NATIVEOM = &HFFFFFFF0
        QUERYCLASSNAMEIDX = &HFFFFFFF4
    End Enum

#End Region

#Region "Accessibles"

    ''' <summary>
    ''' Fills ppvObject with the accessible object of the given window part for the requested
    ''' interface; the window handle is passed as a 32-bit Integer.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function AccessibleObjectFromWindow(ByVal Hwnd As Integer, ByVal dwId As Integer, _
                             ByRef riid As System.Guid, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)> _
                             ByRef ppvObject As Object) As Integer
    End Function

    ''' <summary>
    ''' Copies up to cChildren entries starting at iChildStart into rgvarChildren; each entry is
    ''' either an accessible object or a plain child ID, and SizeParamIndex 4 ties the marshalled
    ''' array length to pcObtained.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function AccessibleChildren(ByVal paccContainer As Accessibility.IAccessible, ByVal iChildStart As Integer, _
                                               ByVal cChildren As Integer, <System.Runtime.InteropServices.Out()> _
                                               <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray, SizeParamIndex:=4)> _
                                               ByVal rgvarChildren() As Object, ByRef pcObtained As Integer) As UInt32
    End Function

    ''' <summary>
    ''' Writes the text for one state value into the buffer, limited to cchState characters.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function GetStateText(ByVal lStateBit As UInt32, <System.Runtime.InteropServices.Out()> _
                ByVal lpszState As System.Text.StringBuilder, ByVal cchState As Integer) As Long
    End Function

    ''' <summary>
    ''' Writes the text for a role number into the buffer, limited to cchRoleMax characters.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("oleacc.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function GetRoleText(ByVal lRole As UInt32, <System.Runtime.InteropServices.Out()> _
                ByVal lpszRole As System.Text.StringBuilder, ByVal cchRoleMax As Integer) As Long
    End Function

    ''' <summary>
    ''' The stored resource manager is read by every method that locates the dialog, so it must be
    ''' usable before those calls.
    ''' </summary>
    Sub New(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
        pioResources = resources
    End Sub

    ''' <summary>
    ''' Returns the accessible object of one part of a window, chosen by lType, with OBJID.WINDOW
    ''' for the whole window.
    ''' </summary>
    Public Function getAccessibleObjectFromWindow(ByVal Hwnd As IntPtr, _
                                                  ByVal lType As OBJID) As Accessibility.IAccessible

        Dim hr As Integer
        Dim accPtr As Object = Nothing
        Dim guid As New System.Guid("618736E0-3C3D-11CF-810C-00AA00389B71")
        'constante
        'IID_IAccessible obtenue avec oleview
        TraceHelp.DebutTrace("AccessibleDialog", "getAccessibleObjectFromWindow")

        ' The result code is kept in hr but is not returned; callers only see accPtr, which stays
        ' Nothing unless the call fills it.
        hr = AccessibleObjectFromWindow(Hwnd.ToInt32(), lType, guid, accPtr)
        TraceHelp.FinTrace("AccessibleDialog", "getAccessibleObjectFromWindow")
        Return accPtr
    End Function

    ''' <summary>
    ''' Returns one array slot per child reported by accChildCount; slots the system does not fill
    ''' stay Nothing, and a container with no children gives an empty array.
    ''' </summary>
    Public Function getAccessibleChildrenList(ByVal oAccContainer As Accessibility.IAccessible) As Object()
        ' With accChildCount = 0 the upper bound is -1, which gives a zero-length array.
        Dim accChildArray(oAccContainer.accChildCount - 1) As Object
        Dim obtained As Integer
        Dim nwResult As New UInt32
        Dim lngChildDeb As Integer = 0
        TraceHelp.DebutTrace("AccessibleDialog", "getAccessibleChildrenList")
        ' Reads all children from index 0 in one call; the status and the obtained count are not
        ' checked, so callers must handle entries of any kind.
        nwResult = AccessibleChildren(oAccContainer, lngChildDeb, oAccContainer.accChildCount, accChildArray, obtained)
        TraceHelp.FinTrace("AccessibleDialog", "getAccessibleChildrenList")
        Return accChildArray
    End Function

    ''' <summary>
    ''' Returns the first descendant, depth-first, whose name and role text match, or Nothing when
    ''' none does.
    ''' </summary>
    Public Function getAccessibleChildByName(ByVal hwnd As IntPtr, ByVal lTypeObject As OBJID, _
                    ByVal sControlName As String, ByVal eTypeControl As AccessibleUIItemType) As Accessibility.IAccessible

        Dim accMainWindow As Accessibility.IAccessible
        Dim accChildArray() As Object
        Dim sChildType As String = ""

        TraceHelp.DebutTrace("AccessibleDialog", "getAccessibleChildByName")
        accMainWindow = getAccessibleObjectFromWindow(hwnd, lTypeObject)
        accChildArray = getAccessibleChildrenList(accMainWindow)
        ' Must precede getChildinList, which stops at once if this field is already set.
        piogetChildControl = Nothing
        getChildinList(accChildArray, sControlName, eTypeControl)
        TraceHelp.FinTrace("AccessibleDialog", "getAccessibleChildByName")
        Return piogetChildControl

    End Function

    ''' <summary>
    ''' Depth-first walk over the given entries: entries that are not accessible objects are
    ''' skipped, visible named objects are compared, and non-matching objects with children are
    ''' searched in turn before the next sibling.
    ''' </summary>
    Private Sub getChildinList(ByVal oAccChildList() As Object, ByVal sNameChild As String, _
                                      ByVal eTypeControl As AccessibleUIItemType)

        Dim oNewAccContainer As Accessibility.IAccessible = Nothing
        Dim oCurrentAccChild As Accessibility.IAccessible = Nothing
        Dim sChildType As String = ""
        Dim sChildState As String = ""

        TraceHelp.DebutTrace("AccessibleDialog", "getChildinList")
        ' Once a match is stored, any call still on the stack returns at once.
        If piogetChildControl IsNot Nothing Then
            TraceHelp.FinTrace("AccessibleDialog", "getChildinList")
            Exit Sub
        End If
        For i As Integer = 0 To oAccChildList.Length - 1
            Try
                If TypeOf oAccChildList(i) Is Accessibility.IAccessible Then
                    oCurrentAccChild = oAccChildList(i)
                    If oCurrentAccChild IsNot Nothing Then
                        '19/10/2010 bug decouverte 16299 modif a rattrapé si l'objet est décrit sous la forme OXXXXX
                        sChildType = getAccRoleText(Convert.ToUInt32(oCurrentAccChild.accRole(0)))
                        ' Both role and state are read for child ID 0, the object itself, and
                        ' turned into text so they can be compared as strings.
                        sChildState = getAccStateText(Convert.ToUInt32(oCurrentAccChild.accState(0)))
                        ' Objects whose state text contains "invisible" or whose name is Nothing
                        ' are neither compared nor searched further. Names are compared without
                        ' case after replacing Chr(146) with a straight apostrophe, and the role
                        ' text must equal the French text from getAccessibleRoleText, so a match
                        ' needs the system to return role text in that language.
                        If sChildState.Contains("invisible") = False And oCurrentAccChild.accName(0) IsNot Nothing Then
                            '17/06/2010 le '  décrit par word doit être décrit par '
                            If (oCurrentAccChild.accName(0).ToLower().Replace(Chr(146), "'") _
                            = sNameChild.ToLower) _
                             And getAccessibleRoleText(eTypeControl).ToLower = sChildType.ToLower Then
                                piogetChildControl = oCurrentAccChild
                                TraceHelp.FinTrace("AccessibleDialog", "getChildinList")
                                Exit For
                            ElseIf oCurrentAccChild.accChildCount > 0 Then
                                ' After the recursive call, the shared field tells whether the
                                ' subtree held the match, which ends this loop too.
                                getChildinList(getAccessibleChildrenList(oCurrentAccChild), sNameChild, eTypeControl)
                                If piogetChildControl IsNot Nothing Then
                                    TraceHelp.FinTrace("AccessibleDialog", "getChildinList")
                                    Exit For
                                End If
                            End If
                        End If
                    End If

                End If
            Catch ex As Exception
                TraceHelp.FinTrace("AccessibleDialog", "getChildinList")
                ' An error on one child is shown in a message box and the loop goes on with the
                ' next sibling.
                MsgBox(ex.Message)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Turns a combined state value into text. The four listed values are split into single-bit
    ''' parts, each part is converted on its own and the texts are joined with commas, for example
    ''' 1441792 = 1048576 + 131072 + 262144 gives three texts. Any other value is passed whole in
    ''' one call.
    ''' </summary>
    Private Function getAccStateText(ByVal lState As UInt32) As String
        Dim lSize As Integer = 1024
        Dim sDefaultState As New System.Text.StringBuilder(lSize)
        Dim sfocused As New System.Text.StringBuilder(lSize)
        Dim sFocusable As New System.Text.StringBuilder(lSize)
        Dim sFlagChecked As New System.Text.StringBuilder(lSize)
        Dim sOtherState As New System.Text.StringBuilder(lSize)
        Dim sSelected As New System.Text.StringBuilder(lSize)

        TraceHelp.DebutTrace("AccessibleDialog", "getAccStateText")
        ' Each branch gives its parts a 1024-character buffer each; 1081344 = 1048576 + 32768,
        ' 1048577 = 1048576 + 1 and 1073741825 = 1073741824 + 1.
        If lState = 1441792UI Then
            GetStateText(1048576, sDefaultState, lSize)
            GetStateText(131072, sfocused, lSize)
            GetStateText(262144, sFocusable, lSize)
            Return sDefaultState.ToString & "," & sfocused.ToString & "," & sFocusable.ToString
        ElseIf lState = 1081344UI Then
            GetStateText(1048576, sDefaultState, lSize)
            GetStateText(32768, sFlagChecked, lSize)
            Return sDefaultState.ToString & "," & sFlagChecked.ToString
        ElseIf lState = 1048577UI Then
            GetStateText(1048576, sDefaultState, lSize)
            GetStateText(1, sOtherState, lSize)
            Return sDefaultState.ToString & "," & sOtherState.ToString
        ElseIf lState = 1073741825UI Then
            GetStateText(1073741824, sSelected, lSize)
            GetStateText(1, sOtherState, lSize)
            Return sSelected.ToString & "," & sOtherState.ToString
        Else
            Dim Output As New System.Text.StringBuilder(lSize)
            GetStateText(lState, Output, lSize)
            TraceHelp.FinTrace("AccessibleDialog", "getAccStateText")
            Return Output.ToString
        End If


    End Function

    ''' <summary>
    ''' Maps a local role to the French role text used in the comparison in getChildinList; a value
    ''' outside the listed members gives an empty string, which matches only an empty role text.
    ''' </summary>
    Private Function getAccessibleRoleText(ByVal role As AccessibleUIItemType) As String
        Select Case role
            Case AccessibleUIItemType.CheckBox
                Return "case à cocher"
            Case AccessibleUIItemType.Client
                Return "client"
            Case AccessibleUIItemType.ComboBox
                Return "boîte combinée"
            Case AccessibleUIItemType.Dialog
                Return "boîte de dialogue"
            Case AccessibleUIItemType.DropDown
                Return "liste déroulante"
            Case AccessibleUIItemType.EditableText
                Return "texte modifiable"
            Case AccessibleUIItemType.GridDropDownButton
                Return "poignée de redimensionnement"
            Case AccessibleUIItemType.Grip
                Return "poignée"
            Case AccessibleUIItemType.Image
                Return "image"
            Case AccessibleUIItemType.List
                Return "liste"
            Case AccessibleUIItemType.ListItem
                Return "élément de liste"
            Case AccessibleUIItemType.MenuBar
                Return "barre de menus"
            Case AccessibleUIItemType.MenuItem
                Return "élément de menu"
            Case AccessibleUIItemType.PageTab
                Return "liste d'onglets"
            Case AccessibleUIItemType.Pane
                Return "volet"
            Case AccessibleUIItemType.PropertyPage
                Return "liste de propriétés"
            Case AccessibleUIItemType.PushButton
                Return "bouton poussoir"
            Case AccessibleUIItemType.ScrollBar
                Return "barre de défilement"
            Case AccessibleUIItemType.SplitButton
                Return "bouton partagé"
            Case AccessibleUIItemType.TitleBar
                Return "barre de titre"
            Case AccessibleUIItemType.ToolBar
                Return "barre d'outils"
            Case AccessibleUIItemType.Window
                Return "fenêtre"
            Case AccessibleUIItemType.Unknown
                Return "objet inconnu"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Converts a role number to its system text through GetRoleText with a 1024-character buffer.
    ''' </summary>
    Private Function getAccRoleText(ByVal lRole As UInt32) As String
        Dim maxLen As Integer = 1024
        Dim Output As New System.Text.StringBuilder(maxLen)
        TraceHelp.DebutTrace("AccessibleDialog", "getAccRoleText")
        GetRoleText(lRole, Output, maxLen)
        TraceHelp.FinTrace("AccessibleDialog", "getAccRoleText")
        Return Output.ToString
    End Function

    ''' <summary>
    ''' True when at least one window with the resource title and class belongs to the current
    ''' process's main window, False when none does.
    ''' </summary>
    Public Function getFormulaCheckErrors() As Boolean

        Dim hwnds As List(Of IntPtr) = Nothing
        TraceHelp.DebutTrace("AccessibleDialog", "getFormulaCheckErrors")
        hwnds = pioDlg.getHwndWindowList(pioResources.GetStringValue("Var_BddTitle"), pioResources.GetStringValue("Var_BddClass"))
        ' Runs from the end so that RemoveAt does not shift the indices still to be visited; a
        ' window is kept only when getParentWindow returns the main window handle of the current
        ' process.
        For i As Integer = hwnds.Count - 1 To 0 Step -1
            'Verifie si le process de la fenetre trouvée correspond
            'au process de la fenetre courante
            If pioDlg.getParentWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32, hwnds.Item(i).ToInt32) <> My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32 Then
                hwnds.RemoveAt(i)
            End If
        Next
        If hwnds.Count = 0 Then
            TraceHelp.FinTrace("AccessibleDialog", "getFormulaCheckErrors")
            Return False
        Else
            TraceHelp.FinTrace("AccessibleDialog", "getFormulaCheckErrors")
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reads two names from the dialog along fixed child positions and returns them through the
    ''' ByRef arguments; returns False without touching them when no dialog of this process is
    ''' found.
    ''' </summary>
    Public Function GetEvaluateFormulaInfo(ByRef sCellule As String, ByRef sFormule As String) As Boolean

        Dim hwnds As List(Of IntPtr) = Nothing
        Dim accMainWindow As Accessibility.IAccessible = Nothing
        Dim accChildArray() As Object = Nothing
        Dim accContainer As Accessibility.IAccessible = Nothing
        TraceHelp.DebutTrace("AccessibleDialog", "GetEvaluateFormulaInfo")
        hwnds = pioDlg.getHwndWindowList(pioResources.GetStringValue("Var_BddTitle"), pioResources.GetStringValue("Var_BddClass"))
        For i As Integer = hwnds.Count - 1 To 0 Step -1
            'Verifie si le process de la fenetre trouvée correspond
            'au process de la fenetre courante
            If pioDlg.getParentWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32, hwnds.Item(i).ToInt32) <> My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32 Then
                hwnds.RemoveAt(i)
            End If
        Next
        If hwnds.Count = 0 Then
            TraceHelp.FinTrace("AccessibleDialog", "GetEvaluateFormulaInfo")
            Return False
        End If

        ' When several windows qualify, the first one left in the filtered list is used.
        accMainWindow = getAccessibleObjectFromWindow(hwnds.Item(0), OBJID.WINDOW)
        accChildArray = getAccessibleChildrenList(accMainWindow)
        ' The path relies on the dialog's layout: its fourth child must be an accessible object
        ' whose second and fourth children are accessible objects too, or the conversion fails.
        accContainer = accChildArray(3)
        accChildArray = getAccessibleChildrenList(accContainer)
        accContainer = accChildArray(1)
        ' accName(1) reads the name of child ID 1 of that object, not the object's own name.
        sCellule = accContainer.accName(1)
        accContainer = accChildArray(3)
        sFormule = accContainer.accName(1)
        TraceHelp.FinTrace("AccessibleDialog", "GetEvaluateFormulaInfo")
        Return True
    End Function

    ''' <summary>
    ''' Closes the dialog only when exactly one window of this process matches; with none or with
    ''' several nothing is closed.
    ''' </summary>
    Public Sub CloseEvaluateBdd()
        Dim hwnds As List(Of IntPtr) = Nothing
        TraceHelp.DebutTrace("AccessibleDialog", "CloseEvaluateBdd")
        hwnds = pioDlg.getHwndWindowList(pioResources.GetStringValue("Var_BddTitle"), pioResources.GetStringValue("Var_BddClass"))

        For i As Integer = hwnds.Count - 1 To 0 Step -1
            'Verifie si le process de la fenetre trouvée correspond
            'au process de la fenetre courante
            If pioDlg.getParentWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32, hwnds.Item(i).ToInt32) <> My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32 Then
                hwnds.RemoveAt(i)
            End If
        Next
        If hwnds.Count = 1 Then
            pioDlg.closeWindow(hwnds(0))
        End If
        TraceHelp.FinTrace("AccessibleDialog", "CloseEvaluateBdd")
    End Sub

    ''' <summary>
    ''' Returns True and fills sText after following the fixed child positions 3, 0, 3, 1 and then 0
    ''' from the window's root object; returns False with sText untouched when no dialog of this
    ''' process is found.
    ''' </summary>
    Public Function GetSolverInfo(ByRef sText As String) As Boolean
        Dim hwnds As List(Of IntPtr) = Nothing
        Dim accMainWindow As Accessibility.IAccessible = Nothing
        Dim accChildArray() As Object = Nothing
        Dim accContainer As Accessibility.IAccessible = Nothing
        Dim accObject As Accessibility.IAccessible = Nothing
        TraceHelp.DebutTrace("AccessibleDialog", "GetSolverInfo")
        hwnds = pioDlg.getHwndWindowList(pioResources.GetStringValue("Var_BddTitle"), pioResources.GetStringValue("Var_BddClass"))
        For i As Integer = hwnds.Count - 1 To 0 Step -1
            'Verifie si le process de la fenetre trouvée correspond
            'au process de la fenetre courante
            If pioDlg.getParentWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32, hwnds.Item(i).ToInt32) <> My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32 Then
                hwnds.RemoveAt(i)
            End If
        Next
        If hwnds.Count = 0 Then
            TraceHelp.FinTrace("AccessibleDialog", "GetSolverInfo")
            Return False
        End If
        accMainWindow = getAccessibleObjectFromWindow(hwnds.Item(0), OBJID.WINDOW)
        accChildArray = getAccessibleChildrenList(accMainWindow)
        accContainer = accChildArray(3)
        accChildArray = getAccessibleChildrenList(accContainer)
        accContainer = accChildArray(0)
        accChildArray = getAccessibleChildrenList(accContainer)
        accContainer = accChildArray(3)
        accChildArray = getAccessibleChildrenList(accContainer)
        accContainer = accChildArray(1)
        accChildArray = getAccessibleChildrenList(accContainer)
        accObject = accChildArray(0)
        ' accName is called without a child argument here, unlike the accName(1) calls in
        ' GetEvaluateFormulaInfo.
        sText = accObject.accName()

        TraceHelp.FinTrace("AccessibleDialog", "GetSolverInfo")
        Return True
    End Function

    ''' <summary>
    ''' Sets the dialog's controls by name and then presses its OK button; each control is acted on
    ''' only if found, and the method does nothing when no dialog of this process is found.
    ''' </summary>
    Public Sub CloseSolverBdd()
        Dim hwnds As List(Of IntPtr) = Nothing
        Dim accMainWindow As Accessibility.IAccessible = Nothing
        Dim accCheckBox As Accessibility.IAccessible = Nothing
        Dim accRadio As Accessibility.IAccessible = Nothing
        Dim accParam As Accessibility.IAccessible = Nothing
        Dim accChildArray() As Object = Nothing
        TraceHelp.DebutTrace("AccessibleDialog", "CloseSolverBdd")
        hwnds = pioDlg.getHwndWindowList(pioResources.GetStringValue("Var_BddTitle"), pioResources.GetStringValue("Var_BddClass"))
        For i As Integer = hwnds.Count - 1 To 0 Step -1
            'Verifie si le process de la fenetre trouvée correspond
            'au process de la fenetre courante
            If pioDlg.getParentWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32, hwnds.Item(i).ToInt32) <> My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32 Then
                hwnds.RemoveAt(i)
            End If
        Next
        If hwnds.Count = 0 Then
            TraceHelp.FinTrace("AccessibleDialog", "CloseSolverBdd")
            Exit Sub
        End If
        accMainWindow = getAccessibleObjectFromWindow(hwnds.Item(0), OBJID.WINDOW)

        ' Names come from the resource manager, so they must match the dialog's accessible names
        ' exactly as FindAccessibleItem compares them.
        accRadio = FindAccessibleItem(pioResources.GetStringValue("Var_RadioKeepValues"), accMainWindow)
        If accRadio IsNot Nothing Then
            accRadio.accDoDefaultAction(Nothing)
        End If
        accCheckBox = FindAccessibleItem(pioResources.GetStringValue("Var_TxtCheck1"), accMainWindow)
        If accCheckBox IsNot Nothing Then
            ' The box is toggled once; if its default action then equals the Var_CheckAction text
            ' it is toggled back, so the box ends in the state whose default action is not that
            ' text.
            accCheckBox.accDoDefaultAction(Nothing)
            If accCheckBox.accDefaultAction() = pioResources.GetStringValue("Var_CheckAction") Then
                accCheckBox.accDoDefaultAction(Nothing)
            End If
        End If
        accCheckBox = FindAccessibleItem(pioResources.GetStringValue("Var_TxtCheck2"), accMainWindow)
        If accCheckBox IsNot Nothing Then
            accCheckBox.accDoDefaultAction(Nothing)
            If accCheckBox.accDefaultAction() = pioResources.GetStringValue("Var_CheckAction") Then
                accCheckBox.accDoDefaultAction(Nothing)
            End If
        End If
        ' The OK button is pressed last, after the radio button and both check boxes have been
        ' set.
        accParam = FindAccessibleItem(pioResources.GetStringValue("Var_BtnOk"), accMainWindow)
        If accParam IsNot Nothing Then
            accParam.accDoDefaultAction(Nothing)
        End If
        TraceHelp.FinTrace("AccessibleDialog", "CloseSolverBdd")
    End Sub

    ''' <summary>
    ''' Depth-first search for the first entry named sName, checking each entry before its subtree;
    ''' an error on any entry is swallowed and the search goes on, and Nothing is returned when no
    ''' entry matches.
    ''' </summary>
    Private Function FindAccessibleItem(ByVal sName As String, ByVal parent As Accessibility.IAccessible) As Accessibility.IAccessible

        Dim accComputer As Accessibility.IAccessible = Nothing
        Dim accChildArray() As Object = Nothing
        Dim accContainer As Accessibility.IAccessible = Nothing
        TraceHelp.DebutTrace("AccessibleDialog", "FindAccessibleItem")
        accChildArray = getAccessibleChildrenList(parent)
        For i As Integer = 0 To accChildArray.Length - 1
            Try
                ' COM entries are full accessible objects and are named and searched directly;
                ' other entries go to the branch below.
                If System.Runtime.InteropServices.Marshal.IsComObject(accChildArray(i)) Then
                    accComputer = accChildArray(i)
                    ' Missing.Value is passed as the child argument so that the name of the object
                    ' itself is read.
                    If accComputer.accName(System.Reflection.Missing.Value) = sName Then
                        TraceHelp.FinTrace("AccessibleDialog", "FindAccessibleItem")
                        Return accComputer
                    Else
                        ' Only objects that report children are searched; a match found in a
                        ' subtree ends the search at once.
                        If accComputer.accChildCount > 0 Then
                            accContainer = FindAccessibleItem(sName, accComputer)
                            If accContainer IsNot Nothing Then
                                TraceHelp.FinTrace("AccessibleDialog", "FindAccessibleItem")
                                Return accContainer
                            End If
                        End If
                    End If
                Else
                    ' For a simple element, the entry is the child ID and the name is read with it. On a
                    ' match the container itself is returned, so the caller acts on the container.
                    If parent.accName(accChildArray(i)) = sName Then
                        TraceHelp.FinTrace("AccessibleDialog", "FindAccessibleItem")
                        Return parent
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        TraceHelp.FinTrace("AccessibleDialog", "FindAccessibleItem")
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search over the wrapper objects: a roleIndex of -1 accepts any role, any other
    ''' value must equal RoleIndex. A child whose name matches but whose role does not is still
    ''' searched below.
    ''' </summary>
    Private Function FindAccessibleItem2(ByVal sName As String, ByVal roleIndex As Integer, ByVal parent As SystemAccessibleObject) As SystemAccessibleObject
        ' Recursively search for item in the children of parent
        Dim accComputer As SystemAccessibleObject
        Dim accContainer As SystemAccessibleObject = Nothing

        TraceHelp.DebutTrace("AccessibleDialog", "FindAccessibleItem2")
        ' Children are checked in the order the wrapper gives them, so the first match in that
        ' order wins.
        For Each accComputer In parent.Children
            If accComputer.Name = sName Then
                If roleIndex = -1 Then
                    TraceHelp.FinTrace("AccessibleDialog", "FindAccessibleItem2")
                    Return accComputer
                ElseIf roleIndex = accComputer.RoleIndex Then

                    TraceHelp.FinTrace("AccessibleDialog", "FindAccessibleItem2")
                    Return accComputer
                End If
            End If
            ' Children is read again here to decide whether to recurse; a match in the subtree is
            ' returned without visiting later siblings.
            If accComputer.Children.Length > 0 Then
                accContainer = FindAccessibleItem2(sName, roleIndex, accComputer)
                If accContainer IsNot Nothing Then
                    TraceHelp.FinTrace("AccessibleDialog", "FindAccessibleItem2")
                    Return accContainer
                End If
            End If
        Next
        TraceHelp.FinTrace("AccessibleDialog", "FindAccessibleItem2")
        Return Nothing
    End Function

    ''' <summary>
    ''' True once the Options item has been found and clicked. The loop polls up to 100 tries 50 ms
    ''' apart for the item after the tab is opened; False when the tab or the item is not found.
    ''' </summary>
    Public Function FindJALRALORGroup(ByVal GroupName As String) As Boolean
        Dim accMainWindow As Accessibility.IAccessible = Nothing
        Dim o As SystemAccessibleObject = Nothing
        Dim accClient As SystemAccessibleObject

        accMainWindow = Nothing
        TraceHelp.DebutTrace("AccessibleDialog", "FindJALRALORGroup")

        ' accMainWindow is filled but not used again; the search below starts from the client area
        ' of the same main window.
        accMainWindow = Me.getAccessibleObjectFromWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle, OBJID.WINDOW)
        My.Component.ApplicationManager.getProcess.Refresh()

        accClient = SystemAccessibleObject.FromWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle, AccessibleObjectID.OBJID_CLIENT)
        ' Role index 43 narrows the search to items of that role named "Onglet Fichier"; if none
        ' exists the method returns False without clicking anything.
        o = FindAccessibleItem2("Onglet Fichier", 43, accClient)
        If o Is Nothing Then
            TraceHelp.FinTrace("AccessibleDialog", "FindJALRALORGroup")
            Return False
        End If
        ' Opening the tab builds the items searched for next, which may take a moment, hence the
        ' polling loop.
        o.DoDefaultAction()
        Dim iTry As Integer = 0
        ' A failed search sleeps 50 ms before the next try; with 100 misses the wait is about 100
        ' × 50 = 5000 ms plus the search time.
        Do
            o = FindAccessibleItem2("Options", 12, accClient)
            If o Is Nothing Then System.Threading.Thread.Sleep(50)
            iTry += 1
        Loop While o Is Nothing AndAlso iTry < 100
        ' Returns False when the item with role index 12 is still missing after the last try; the
        ' tab opened above stays open.
        If o Is Nothing Then
            TraceHelp.FinTrace("AccessibleDialog", "FindJALRALORGroup")
            Return False
        End If
        o.DoDefaultAction()
        TraceHelp.FinTrace("AccessibleDialog", "FindJALRALORGroup")
        Return True

    End Function

#End Region

End Class
End Namespace
