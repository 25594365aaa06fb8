Imports System.Runtime.InteropServices
Imports System.Text
Imports Accessibility
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1


Namespace Tools
''' <summary>
''' Permet de récupérer certains éléments d'interface graphique
''' </summary>
Public Class UIManager

    Private pioResources As ResourceManager

#Region "Enumération Etat des objets d'interface graphiques AccessibleUIItem"


    ''' <summary>
    ''' Etat des objets  Objet Acccessible d'interface utilisateur
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum AccessibleUIItemState
        ''' <summary>
        ''' Each member is a single state bit. getAccStateText reads every member by reflection, so
        ''' adding one here adds its text to what hasAccStatetext can match. A bit not listed here
        ''' is never reported.
        ''' </summary>
        STATE_SYSTEM_FOCUSABLE = &H100000
        STATE_SYSTEM_SIZEABLE = &H20000
        STATE_SYSTEM_MOVEABLE = &H40000
        STATE_SYSTEM_INVISIBLE = &H8000
        STATE_SYSTEM_UNAVAILABLE = &H1
        STATE_SYSTEM_HASPOPUP = &H40000000
        STATE_SYSTEM_SELECTED = &H2
        STATE_SYSTEM_MULTISELECTABLE = &H1000000
        STATE_SYSTEM_SELECTABLE = &H200000
        STATE_SYSTEM_FOCUSED = &H4
        STATE_SYSTEM_OFFSCREEN = &H10000
    End Enum

    ''' <summary>
    ''' ListItem, Pane and Pane1 map to role names read from resources. Window and Unknown map to an
    ''' empty string, so a search for them matches only objects whose role text is empty.
    ''' </summary>
    Public Enum AccessibleUIItemType
        ListItem
        Pane
        Pane1
        Window
        Unknown
    End Enum

    ''' <summary>
    ''' Enumération des types d'objets d'interface graphiques
    ''' </summary>
    ''' <remarks>http://www.vbforums.com/showthread.php?319514-Accessible-Object-id-types</remarks>
    Public Enum OBJID As Integer
        WINDOW = &H0
        ''' <summary>
        ''' These values go straight to dwId as Int32, and the &amp;HFFFFFFxx literals are negative.
        ''' For example, SYSMENU &amp;HFFFFFFFF is -1 and CLIENT &amp;HFFFFFFFC is -4.
        ''' </summary>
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

#End Region

#Region "Déclaration des clases de la DLL MSAA"

    ''' <summary>
    ''' Windows Api retour la fenetre interface IAccessible
    ''' </summary>
    ''' <param name="hwnd">Pointeur handle de fenetre</param>
    ''' <param name="dwId">Type des objets d'ui</param>
    ''' <param name="riid">Identifier API Microsoft</param>
    ''' <param name="ppvObject">Objet d'interface accessible</param>
    ''' <returns>IAccessible</returns>
    ''' <remarks></remarks>
    Private Declare Auto Function AccessibleObjectFromWindow Lib "oleacc.dll" (ByVal hwnd As Integer, ByVal dwId As Integer, _
    ByRef riid As System.Guid, _
    <MarshalAs(UnmanagedType.IUnknown)> _
    ByRef ppvObject As Object) As Integer

    ''' <summary>
    ''' Windows Api récuperation des contrôles enfants
    ''' </summary>
    ''' <param name="paccContainer">Objet d'interface IAccessible pour lequel il faut retourner les enfants</param>
    ''' <param name="iChildStart">Indice du premier objet à retourner</param>
    ''' <param name="cChildren">Nombre d'enfants à retourner</param>
    ''' <param name="rgvarChildren">Tableau des objets à remplir afin de créer un objet d'accesibilté pour chaque enfant de l'objet de l'interface accessible.</param>
    ''' <param name="pcObtained">reçoit le nombre des objets qui se trouvaient dans le tableau des enfants retournés.</param>
    ''' <returns>Objet Acccessible ComVariant</returns>
    ''' <remarks></remarks>
    Private Declare Auto Function AccessibleChildren Lib "oleacc.dll" (ByVal paccContainer As IAccessible, _
          ByVal iChildStart As Integer, ByVal cChildren As Integer, _
          <Out()> <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=4)> ByVal rgvarChildren() As Object, _
          ByRef pcObtained As Integer) _
      As UInteger

    ''' <summary>
    ''' Valeur lagles associées aux DISPID_ACC_STATE pour les rôles en clair
    ''' </summary>
    ''' <param name="lStateBit">Valeur d'état de l'objet Accessiblee</param>
    ''' <param name="lpszState">Texte d'etat en clair</param>
    ''' <param name="cchState">Longueur max du texte d'état</param>
    ''' <returns>VARIANT</returns>
    ''' <remarks>http://support.microsoft.com/kb/177308</remarks>
    Private Declare Auto Function GetStateText Lib "oleacc.dll" _
      (ByVal lStateBit As UInt32, _
      <Out()> ByVal lpszState As StringBuilder, _
      ByVal cchState As Integer) As Integer

    ''' <summary>
    ''' Valeur lagles associées aux DISPID_ACC_ROLE pour les rôles en clair
    ''' </summary>
    ''' <param name="lRole">DISPID_ACC_ROLE </param>
    ''' <param name="lpszRole">text de réponse en string builder</param>
    ''' <param name="cchRoleMax">longueur du string builder</param>
    ''' <returns>VARIANT</returns>
    ''' <remarks>Obsolet: http://support.microsoft.com/kb/177317 Actuel http://msdn.microsoft.com/en-us/library/windows/desktop/dd318742(v=vs.85).aspx</remarks>
    Private Declare Auto Function GetRoleText Lib "oleacc.dll" _
        (ByVal lRole As UInt32, _
        <Out()> ByVal lpszRole As StringBuilder, _
        ByVal cchRoleMax As Integer) As Integer
#End Region

#Region "Membres"

    ''' <summary>
    ''' recupère l'objet IAccessible enfant 
    ''' </summary>
    ''' <remarks>utilisés pour l'option enregistrer les notes dans le journal: sMosaicID = Outlook.Notes.Journal.Text1 et la case à cocher associée Outlook.Notes.Journal.Check1</remarks>
    Dim piogetChildControl As IAccessible = Nothing


    Private pioDlg As New DialogBox

#End Region

#Region "Méthodes"
    Public Sub New(ByVal resources As ResourceManager)
        ' Every name, role text and state text used for matching is read from these resources, so
        ' they must be in place before any search.
        pioResources = resources
    End Sub

    ''' <summary>
    ''' Récupération de l'objet IAccessible
    ''' </summary>
    ''' <param name="Hwnd"></param>
    ''' <param name="lType"></param>
    ''' <returns>IAccessible</returns>
    ''' <remarks></remarks>
    Public Function getAccessibleObjectFromWindow(ByVal Hwnd As IntPtr, ByVal lType As OBJID) As IAccessible

        Dim rVal As Integer
        Dim ppvObject As Object = Nothing
        ' The interface requested here must stay IAccessible, because the result is cast to
        ' IAccessible on return.
        Dim guid As Guid = New Guid("618736E0-3C3D-11CF-810C-00AA00389B71")
        ' GUID for the Accessible Object

        TraceHelp.DebutTrace("UIManager", "getAccessibleObjectFromWindow")
        ' Retreive the Object based in the handle..

        rVal = UIManager.AccessibleObjectFromWindow(Hwnd.ToInt32(), lType, guid, ppvObject)
        TraceHelp.FinTrace("UIManager", "getAccessibleObjectFromWindow")
        ' The result comes from ppvObject alone; when that was left Nothing, Nothing is returned.
        Return CType(ppvObject, IAccessible)

    End Function

    ''' <summary>
    ''' Récupère les objets enfants IAccessible de l'objet container appelant
    ''' </summary>
    ''' <param name="oAccContainer"></param>
    ''' <returns> Object[]</returns>
    ''' <remarks></remarks>
    Public Function getAccessibleChildrenList(ByVal oAccContainer As IAccessible) As Object()

        ' The upper bound is accChildCount, so the array has one slot more than there are
        ' children. With 3 children it holds 4 entries, and the last one stays Nothing.
        Dim oaccChildrenList(oAccContainer.accChildCount) As Object
        Dim lret As UInteger

        Dim iChildStart As Integer = 0
        Dim istRetour As Integer
        TraceHelp.DebutTrace("UIManager", "getAccessibleChildrenList")

        ' Filled entries may be plain child IDs rather than IAccessible objects. istRetour
        ' receives how many were filled, but the array is returned untrimmed.
        lret = AccessibleChildren(oAccContainer, iChildStart, oAccContainer.accChildCount, _
                                              oaccChildrenList, istRetour)

        TraceHelp.FinTrace("UIManager", "getAccessibleChildrenList")
        Return oaccChildrenList
    End Function


    ''' <summary>
    ''' Récupère l'object child de la fentre avec le nom et le type recherché
    ''' </summary>
    ''' <param name="hwnd"></param>
    ''' <param name="lTypeObject"></param>
    ''' <param name="sControlName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getAccessibleChildByName(ByVal hwnd As IntPtr, _
                    ByVal lTypeObject As UIManager.OBJID, ByVal sControlName As String, _
                    ByVal eTypeControl As AccessibleUIItemType) As IAccessible

        Dim oIObjWin As IAccessible
        Dim IobjChildList As Object()
        Dim sTargetObjText As String = ""

        TraceHelp.DebutTrace("UIManager", "getAccessibleChildByName")
        oIObjWin = getAccessibleObjectFromWindow(hwnd, lTypeObject)
        If oIObjWin Is Nothing Then
            TraceHelp.FinTrace("UIManager", "getAccessibleChildByName")
            Return Nothing
        End If
        ' Only descendants of the window's object are searched; the object itself is never
        ' compared.
        IobjChildList = getAccessibleChildrenList(oIObjWin)
        ' This must be reset first. getChildinList returns at once while the field holds a result,
        ' so a leftover from an earlier search would come back unchanged. The field belongs to the
        ' instance, so two searches running at once on one UIManager overwrite each other.
        piogetChildControl = Nothing
        getChildinList(IobjChildList, sControlName, eTypeControl)
        TraceHelp.FinTrace("UIManager", "getAccessibleChildByName")
        Return piogetChildControl
    End Function


    ''' <summary>
    ''' Recherche récursive des enfants de la fenêtre appelante exemple les volets de lectures de rendez vous
    ''' </summary>
    ''' <param name="oAccChildList"></param>
    ''' <param name="sNameChild"></param>
    ''' <param name="eTypeControl"></param>
    ''' <remarks></remarks>
    Private Sub getChildinList(ByVal oAccChildList As Object(), ByVal sNameChild As String, ByVal eTypeControl As AccessibleUIItemType)
        ' This is a depth-first search that stops at the first object whose name and role both
        ' match and stores it in piogetChildControl. It returns nothing itself.
        Dim ooAcc As IAccessible = Nothing
        Dim oAccChild As IAccessible = Nothing
        Dim slibelleObjet As String = ""
        Dim slibelleObjetParent As String = ""

        TraceHelp.DebutTrace("UIManager", "getChildinList")
        ' Returns without scanning if a result is already held, which is why callers clear the
        ' field before a new search.
        If piogetChildControl IsNot Nothing Then
            TraceHelp.FinTrace("UIManager", "getChildinList")
            Exit Sub
        End If
        ' An invisible or unnamed object is skipped together with its whole subtree. An object
        ' whose name matches but whose role does not is not searched below either.
        For i As Integer = 0 To oAccChildList.Length - 1
            Try
                ' Entries that are not IAccessible, such as child IDs or the empty last slot, are
                ' skipped.
                If TypeOf oAccChildList(i) Is IAccessible Then
                    ooAcc = CType(oAccChildList(i), IAccessible)
                    ' Index 0 reads the object itself rather than a simple child. The name
                    ' comparison ignores case, and Chr(146) is replaced by an apostrophe only in
                    ' the object's name, so names in resources must use the plain apostrophe.
                    If ooAcc IsNot Nothing Then
                        'libellé de l'objet
                        slibelleObjet = getAccRoleText(Convert.ToUInt32(ooAcc.accRole(0)))
                        'Type de l'objet(invisible) et vérifier si le contrôle n'est pas invisible
                        'ocAcc.accState(0) récupere type object applicaiton Outlook
                        '\\|/ hasAccStatetext obtient le retour des types d'objet de l'application /|\
                        If Not hasAccStatetext(ooAcc, pioResources.GetStringValue("Var_UIInvisible_RoleName")) And ooAcc.accName(0) IsNot Nothing Then
                            'Enregistrer en mémoire le control cherché Liste avec nom recherché et type object recherché
                            If ooAcc.accName(0).ToLower().Replace(Chr(146), "'") = sNameChild.ToLower() Then
                                'objet ListItem: c'est le parent des objet pane contrôle en cours
                                If getAccessibleRoleText(eTypeControl).ToLower() = slibelleObjet.ToLower Then
                                    piogetChildControl = ooAcc
                                    TraceHelp.FinTrace("UIManager", "getChildinList")
                                    Exit For
                                End If
                            Else
                                ' Currently visible. Drill down into the child window and see
                                ' if there are any child objects...
                                If ooAcc.accChildCount > 0 Then
                                    'structure contenant le type object recherché plus le nom
                                    getChildinList(getAccessibleChildrenList(ooAcc), sNameChild, eTypeControl)
                                    ' Ending the loop here keeps the first match in depth-first
                                    ' order.
                                    If piogetChildControl IsNot Nothing Then
                                        TraceHelp.FinTrace("UIManager", "getChildinList")
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' An error on one child ends only that child's check, and the loop moves on to the
                ' next sibling.
                TraceHelp.FinTrace("UIManager", "getChildinList")
            End Try
            TraceHelp.FinTrace("UIManager", "getChildinList")
        Next
    End Sub

    ''' <summary>
    ''' Récupére les textes des propriétés d'état de l'objet pour accroitre ou non l'information disponible
    ''' ex:  disabled, selected, focused, etc
    ''' </summary>
    ''' <param name="lState"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getAccStateText(ByVal lState As UInteger) As List(Of String)
        Dim iiLen As Integer = 1024
        Dim lRetVal As Integer
        Dim sbState As New StringBuilder(iiLen)
        Dim sbDefToString As New StringBuilder(iiLen)
        Dim sbToUpper As New StringBuilder(iiLen)
        Dim sbToLower As New StringBuilder(iiLen)


        Dim aState As New StringBuilder(iiLen)
        Dim aSubState As New StringBuilder(iiLen)
        Dim bState As New StringBuilder(iiLen)
        Dim bSubState As New StringBuilder(iiLen)
        Dim cState As New StringBuilder(iiLen)
        Dim cSubState As New StringBuilder(iiLen)
        Dim dState As New StringBuilder(iiLen)
        Dim dSubState As New StringBuilder(iiLen)

        ' reflection is the technic you can
        ' enumerates the value and managed them
        Dim FI As System.Reflection.FieldInfo() = GetType(UIManager.AccessibleUIItemState).GetFields()
        Dim lstRoleList As New List(Of String)

        TraceHelp.DebutTrace("UIManager", "getAccStateText")
        For Each field As System.Reflection.FieldInfo In FI

            ' IsLiteral keeps the enum's constants and drops its value__ instance field, which is
            ' not a state.
            If field.IsLiteral Then

                ' ever returns the value
                lRetVal = CType(field.GetValue(Nothing), Integer)

                ' Each member is a single bit, so the test is true when that bit is set. For
                ' example, state &H8004 yields the texts for INVISIBLE (&H8000) and FOCUSED (&H4).
                If (CLng(lState) And lRetVal) = lRetVal Then
                    Dim objState As New StringBuilder(iiLen)
                    GetStateText(CUInt(lRetVal), objState, iiLen)
                    ' Texts are lowercased here and hasAccStatetext lowercases the text it looks
                    ' for. Matching therefore ignores case, but the whole text must be equal.
                    lstRoleList.Add(objState.ToString.ToLower)

                End If
            End If
        Next
        TraceHelp.FinTrace("UIManager", "getAccStateText")
        Return lstRoleList
    End Function

    ''' <summary>
    ''' Récupère le code du role associé au controll actuel
    ''' </summary>
    ''' <param name="role"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getAccessibleRoleText(ByVal role As AccessibleUIItemType) As String
        Dim sListItemRoleName As String
        Dim sPaneRoleName As String
        Dim sPaneReadingRoleName As String

        sListItemRoleName = pioResources.GetStringValue("Var_UIListItem_RoleName")
        sPaneRoleName = pioResources.GetStringValue("Var_UIPane_RoleName")
        sPaneReadingRoleName = pioResources.GetStringValue("Var_UIPane1_RoleName")

        Select Case role
            Case AccessibleUIItemType.ListItem
                Return sListItemRoleName
            Case AccessibleUIItemType.Pane
                Return sPaneRoleName
            Case AccessibleUIItemType.Pane1
                Return sPaneReadingRoleName
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Récupère le code du role associé au controll actuel
    ''' </summary>
    ''' <param name="lRole"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getAccRoleText(ByVal lRole As UInteger) As String
        Dim iiLen As Integer = 1024
        Dim sbRole As New StringBuilder(iiLen)

        TraceHelp.DebutTrace("UIManager", "getAccRoleText")
        ' The role text comes from oleacc in the system's language. The resource role names it is
        ' compared with must use the same language, or no search will match.
        GetRoleText(lRole, sbRole, iiLen)
        TraceHelp.FinTrace("UIManager", "getAccRoleText")
        Return sbRole.ToString()
    End Function

    ''' <summary>
    ''' Vérifier que l'objet a le texte de l'état recherché
    ''' </summary>
    ''' <param name="oAccItem"></param>
    ''' <param name="sStateText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function hasAccStatetext(ByVal oAccItem As IAccessible, ByVal sStateText As String) As Boolean
        Dim lstState As List(Of String)
        TraceHelp.DebutTrace("UIManager", "hasAccStatetext")
        ' Reads the state of the object itself (index 0). An error from accState reaches the
        ' caller, since nothing here catches it.
        lstState = getAccStateText(Convert.ToUInt32(oAccItem.accState(0)))
        If lstState.Contains(sStateText.ToLower) Then
            TraceHelp.FinTrace("UIManager", "hasAccStatetext")
            Return True
        Else
            TraceHelp.FinTrace("UIManager", "hasAccStatetext")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Récupère l'item
    ''' </summary>
    ''' <param name="oAccItem"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getListItemName(ByVal oAccItem As Object) As String
        TraceHelp.DebutTrace("UIManager", "getListItemName")
        Try
            ' Returns an empty string, never Nothing, when the object is not IAccessible, has no
            ' name, or throws while being read.
            If TypeOf oAccItem Is IAccessible Then
                If CType(oAccItem, IAccessible).accName(0) IsNot Nothing Then
                    TraceHelp.FinTrace("UIManager", "getListItemName")
                    Return CType(oAccItem, IAccessible).accName(0)
                Else
                    TraceHelp.FinTrace("UIManager", "getListItemName")
                    Return ""
                End If
            Else
                TraceHelp.FinTrace("UIManager", "getListItemName")
                Return ""
            End If
        Catch ex As Exception
            TraceHelp.FinTrace("UIManager", "getListItemName")
            Return ""
        End Try

    End Function

    ''' <Summary>
    ''' Détermine si le volet des options de saisie de notes de journal est foncé et activé
    ''' </Summary>
    Public Function isVisibleCalendarOptions(ByVal lptr As IntPtr) As Boolean
        Dim oPaneCalendarOpt As IAccessible = Nothing

        TraceHelp.DebutTrace("UIManager", "isVisibleCalendarOptions")
        ' Pane is tried first, then Pane1, and the result is True if either role carries the name.
        ' Because getChildinList skips invisible objects, a pane flagged invisible counts as
        ' absent.
        oPaneCalendarOpt = Me.getAccessibleChildByName(lptr, OBJID.WINDOW, pioResources.GetStringValue("var_calendar_optionsName"), AccessibleUIItemType.Pane)
        If oPaneCalendarOpt Is Nothing Then
            oPaneCalendarOpt = Me.getAccessibleChildByName(lptr, OBJID.WINDOW, pioResources.GetStringValue("var_calendar_optionsName"), AccessibleUIItemType.Pane1)
        End If

        If oPaneCalendarOpt IsNot Nothing Then
            TraceHelp.FinTrace("UIManager", "isVisibleCalendarOptions")
            Return True
        Else
            TraceHelp.FinTrace("UIManager", "isVisibleCalendarOptions")
            Return False
        End If
    End Function

    ''' <Summary>
    ''' Retourne le volet d'interface portant les options de saisie de notes de journal
    ''' </Summary>
    Public Function getAccnotesJournalPane(ByVal lptr As IntPtr) As IAccessible
        Dim oPaneCalendarOpt As IAccessible = Nothing

        TraceHelp.DebutTrace("UIManager", "getAccnotesJournalPane")
        ' A zero handle returns Nothing before any accessibility call is made.
        If lptr.ToInt32 = 0 Then
            Return Nothing
        End If

        oPaneCalendarOpt = Me.getAccessibleChildByName(lptr, OBJID.WINDOW, pioResources.GetStringValue("var_NotesJournal_paneName"), AccessibleUIItemType.Pane)
        If oPaneCalendarOpt Is Nothing Then
            oPaneCalendarOpt = Me.getAccessibleChildByName(lptr, OBJID.WINDOW, pioResources.GetStringValue("var_NotesJournal_paneName"), AccessibleUIItemType.Pane1)
        End If
        TraceHelp.FinTrace("UIManager", "getAccnotesJournalPane")
        Return oPaneCalendarOpt
    End Function

    ''' <Summary>
    ''' Retourne le volet d'interface portant les options d’impression
    ''' </Summary>
    Public Function getAccPrintPane(ByVal lptr As IntPtr) As IAccessible
        Dim oPaneCalendarOpt As IAccessible = Nothing

        TraceHelp.DebutTrace("UIManager", "getAccPrintPane")
        If lptr.ToInt32 = 0 Then
            Return Nothing
        End If

        ' Uses the same Pane-then-Pane1 lookup as the journal-notes pane, with the print pane
        ' name.
        oPaneCalendarOpt = Me.getAccessibleChildByName(lptr, OBJID.WINDOW, pioResources.GetStringValue("var_print_paneName"), AccessibleUIItemType.Pane)
        If oPaneCalendarOpt Is Nothing Then
            oPaneCalendarOpt = Me.getAccessibleChildByName(lptr, OBJID.WINDOW, pioResources.GetStringValue("var_print_paneName"), AccessibleUIItemType.Pane1)
        End If
        TraceHelp.FinTrace("UIManager", "getAccPrintPane")
        Return oPaneCalendarOpt
    End Function

    ''' <Summary>
    ''' Valide si l'option d'impression d'JALRALOR Mediaplus  est activé
    '''
    ''' </Summary>
    Public Function isMemoPrintSelected(ByVal accPrint As IAccessible) As Boolean
        Dim iobjChildList As Object() = Nothing 'Liste d'objet enfants

        TraceHelp.DebutTrace("UIManager", "isMemoPrintSelected")
        ' A missing print pane gives False rather than an error.
        If accPrint Is Nothing Then
            Return False
        End If

        ' The search covers only the print pane's children, not the whole window, and the item
        ' must have the ListItem role.
        iobjChildList = Me.getAccessibleChildrenList(accPrint)
        Me.piogetChildControl = Nothing
        Me.getChildinList(iobjChildList, pioResources.GetStringValue("var_memo_optionName"), AccessibleUIItemType.ListItem)

        If Me.piogetChildControl IsNot Nothing Then
            TraceHelp.FinTrace("UIManager", "isMemoPrintSelected")
            ' The result is also False when the item is found but its state texts lack the
            ' selected text. That text comes from GetBaseStringValue, not GetStringValue.
            Return Me.hasAccStatetext(Me.piogetChildControl, pioResources.GetBaseStringValue("Var_UISelected_StateText"))
        End If
        TraceHelp.FinTrace("UIManager", "isMemoPrintSelected")
        Return False
    End Function

#End Region

End Class
End Namespace
