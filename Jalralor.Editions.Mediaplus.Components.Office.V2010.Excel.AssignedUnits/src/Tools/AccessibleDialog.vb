Imports System.Text
Imports System.Collections.Generic
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Accessibility
Imports System.Runtime.InteropServices

Namespace Tools
''' <summary>
''' Finds the spreadsheet program's dialogs by title and class and keeps only those under its main
''' window. It then reads or operates their controls through accessible objects. Child indexes and
''' control names depend on each dialog's layout and on the interface language.
''' </summary>
Public Class AccessibleDialog

#Region "Variables"
   ''' <summary>
   ''' Holds the result of the recursive name search in getChildinList. getAccessibleChildByName
   ''' resets it before each search.
   ''' </summary>
   Dim piogetChildControl As Accessibility.IAccessible = Nothing
   ''' <summary>
   ''' Différents types de control disponibles sur Excel (tous les types ne sont pas présents)
   ''' </summary>
   Enum AccessibleUIItemType As Integer
      ''' <summary>
      ''' These are not MSAA role numbers. getAccessibleRoleText turns each one into role text, so a
      ''' new member needs a case there, or it maps to "".
      ''' </summary>
      CheckBox = 0
      Client = 1
      ComboBox = 2
      [Dialog] = 3
      EditableText = 4
      Image = 5
      GridDropDownButton = 6
      List = 7
      ListItem = 8
      MenuBar = 9
      MenuItem = 10
      PageTab = 11
      Pane = 12
      PropertyPage = 13
      PushButton = 14
      SplitButton = 15
      ToolBar = 16
      DropDown = 17
      Window = 18
      TitleBar = 19
      ScrollBar = 20
      Grip = 21
      Unknown = 22
   End Enum
   ''' <summary>
   ''' Différentes valeurs de la propriété ObjectId
   ''' </summary>
   Enum OBJID As Integer
      ''' <summary>
      ''' Written in hex so they fit an Integer: &amp;HFFFFFFFF is -1 and &amp;HFFFFFFFC is -4. The
      ''' values are passed unchanged as dwId to AccessibleObjectFromWindow.
      ''' </summary>
      SYSMENU = &HFFFFFFFF 'CONSTANT
      TITLEBAR = &HFFFFFFFE 'CONSTANT
      MENU = &HFFFFFFFD 'CONSTANT
      CLIENT = &HFFFFFFFC 'CONSTANT
      VSCROLL = &HFFFFFFFB 'CONSTANT
      HSCROLL = &HFFFFFFFA 'CONSTANT
      SIZEGRIP = &HFFFFFFF9 'CONSTANT
      CARET = &HFFFFFFF8 'CONSTANT
      CURSOR = &HFFFFFFF7 'CONSTANT
      ALERT = &HFFFFFFF6 'CONSTANT
      SOUND = &HFFFFFFF5 'CONSTANT
      NATIVEOM = &HFFFFFFF0 'CONSTANT
      ''' <summary>
      ''' 0 asks for the window object itself. The dialog readers start from here.
      ''' </summary>
      WINDOW = &H0
      QUERYCLASSNAMEIDX = &HFFFFFFF4
   End Enum



   Private pioResources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager

   Private pioDlg As New DialogBox

   ''' <summary>
   ''' The caller fills this before GetSolverInfo and CloseSolverBdd. BddTitle finds the window, and
   ''' RadioKeepValues, TxtCheckOne, TxtCheckTwo and BtnOk are exact accessible names. CheckAction
   ''' is compared with a control's default action, and GetSolverInfo writes CorrectValue.
   ''' </summary>
   Public solverParam As AccessibleDialog.SolverParameters
   Public Structure SolverParameters
      Dim BddTitle As String
      Dim BtnOk As String
      Dim CheckAction As String
      Dim CorrectValue As String
      Dim language As String
      Dim RadioKeepValues As String
      Dim TxtCheckOne As String
      Dim TxtCheckTwo As String
   End Structure
#End Region

#Region "Constructeurs"
   ''' <summary>
   ''' Constructeur de la Class
   ''' </summary>
   ''' <param name="resources">Resources du Plugin</param>
   Sub New(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
      '' Récupération des ressources
      Me.pioResources = resources
   End Sub

#End Region

#Region "Fonctions 'Systeme'"
   'Déclaration des API Windows 
   '******************************************************************************
   'Access 1.1 Declarations 
   '******************************************************************************
   Private Declare Auto Function AccessibleObjectFromWindow Lib "oleacc.dll" ( _
      ByVal Hwnd As Int32, _
      ByVal dwId As Int32, _
      ByRef riid As System.Guid, _
      <MarshalAs(UnmanagedType.IUnknown)> ByRef ppvObject As Object) As Int32

   Private Declare Auto Function AccessibleChildren Lib "oleacc.dll" ( _
      ByVal paccContainer As Accessibility.IAccessible, _
      ByVal iChildStart As Integer, _
      ByVal cChildren As Integer, _
      <Out(), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=4)> ByVal rgvarChildren() As Object, _
      ByRef pcObtained As Integer) As UInteger


   '******************************************************************************
   'Access 1.3 Declarations 
   '******************************************************************************
   Private Declare Auto Function GetStateText Lib "oleacc.dll" ( _
   ByVal lStateBit As UInt32, _
   <Out()> ByVal lpszState As StringBuilder, _
   ByVal cchState As Integer) As Integer

   Private Declare Auto Function GetRoleText Lib "oleacc.dll" ( _
      ByVal lRole As UInteger, _
      <Out()> ByVal lpszRole As StringBuilder, _
      ByVal cchRoleMax As Integer) As Integer

   ''' <summary>
   ''' Fonction principale, qui permet d'avoir des informations sur n'importe quel objet MSAA que l'on cible
   ''' </summary>
   ''' <param name="Hwnd">Handle de la fenêtre/BDD</param>
   ''' <param name="lType">Type d'objet que l'on souhaite manipuler</param>
   ''' <returns>Objet Accessible</returns>
   Public Function getAccessibleObjectFromWindow(ByVal Hwnd As IntPtr, ByVal lType As OBJID) As Accessibility.IAccessible

      Dim bRes As Integer
      Dim piCLSIDDesiredInterface As Guid
      Dim poResultAccessible As Object

      ' This starts as Nothing, so when AccessibleObjectFromWindow fills nothing in, Nothing is
      ' returned. bRes is not examined, so only the returned object shows the outcome.
      poResultAccessible = Nothing
      ' The IAccessible interface id, asked for as riid so that the returned object can be cast to
      ' IAccessible below.
      piCLSIDDesiredInterface = New Guid("618736E0-3C3D-11CF-810C-00AA00389B71")

      TraceHelp.DebutTrace(Me.GetType.ToString, "getAccessibleObjectFromWindow")

      bRes = AccessibleObjectFromWindow(Hwnd.ToInt32, lType, piCLSIDDesiredInterface, poResultAccessible)
      TraceHelp.FinTrace(Me.GetType.ToString, "getAccessibleObjectFromWindow")
      Return CType(poResultAccessible, IAccessible)

   End Function

   ''' <summary>
   ''' Retourne une liste d'enfants à partir d'un objet IAccessible
   ''' </summary>
   ''' <param name="oAccContainer">IAccessible qui a des enfants</param>
   ''' <returns>Tableau de fils d'ascendance</returns>
   Public Function getAccessibleChildrenList(ByVal oAccContainer As Accessibility.IAccessible) As Object()

      Dim iChildCount As Integer
      Dim iIndex As Integer
      Dim lResult As UInteger
      ' The array is sized from accChildCount, so with no children it is empty. Entries can be
      ' plain child ids rather than IAccessible objects, which is why callers test each entry's
      ' type.
      Dim poChildList(oAccContainer.accChildCount - 1) As Object

      iIndex = 0
      TraceHelp.DebutTrace(Me.GetType.ToString, "getAccessibleChildrenList")
      ' Neither the count returned in iChildCount nor the result code is looked at, so callers
      ' rely on the array alone.
      lResult = AccessibleChildren(oAccContainer, iIndex, oAccContainer.accChildCount, poChildList, iChildCount)
      TraceHelp.FinTrace(Me.GetType.ToString, "getAccessibleChildrenList")
      Return poChildList
   End Function

   ''' <summary>
   ''' Permet à partir du Handle du Parent d'obtenir un IAccessible d'un de ses enfants
   ''' Par exemple, on passe le Handle de la boite de dialogue et en paramètre le nom d'un Label
   ''' et la fonction retourne un IAccessible (de type label) qui a son nom de control = label
   ''' </summary>
   ''' <param name="hwnd">Handle du parent</param>
   ''' <param name="sControlName">Nom du control recherché</param>
   ''' <returns>IAccessible</returns>
   ''' <remarks>Fonction publique</remarks>
   Public Function getAccessibleChildByName(ByVal hwnd As IntPtr, ByVal lTypeObject As OBJID, ByVal sControlName As String, ByVal eTypeControl As AccessibleUIItemType) As Accessibility.IAccessible
      Dim oObjects As Object()
      Dim oAccRoot As Accessibility.IAccessible
      Dim lUIType As String = ""
      TraceHelp.DebutTrace(Me.GetType.ToString, "getAccessibleChildByName")
      ' The root object itself is never tested, since the search starts among its children.
      oAccRoot = getAccessibleObjectFromWindow(hwnd, lTypeObject)
      oObjects = getAccessibleChildrenList(oAccRoot)
      ' The match comes out of the recursion through piogetChildControl, so it is cleared before
      ' every search. If it were left set, getChildinList would return at once with the previous
      ' result.
      piogetChildControl = Nothing
      getChildinList(oObjects, sControlName, eTypeControl)
      TraceHelp.FinTrace(Me.GetType.ToString, "getAccessibleChildByName")
      Return piogetChildControl

   End Function

   ''' <summary>
   ''' Recursive de la fonction getAccessibleChildByName. Elle recherche le fils d'une ascendance par son nom de control.
   ''' Attention, l'objet recherché doit être direct. dans le cas où l'objet est un indirect, il suffit de passer en paramètre
   ''' de getAccessibleChildByName, le IAccessible d'un parent qui a lui un nom de control (et que l'on peut atteindre).
   ''' </summary>
   Private Sub getChildinList(ByVal oAccChildList As Object(), ByVal sNameChild As String, ByVal eTypeControl As AccessibleUIItemType)
      Dim oCurrentAccChild As Object
      Dim oCurrentChild As Accessibility.IAccessible = Nothing
      Dim oRetacc As Accessibility.IAccessible = Nothing
      Dim sCurrentRole As String = ""
      Dim sCurrentState As String = ""
      TraceHelp.DebutTrace(Me.GetType.ToString, "getChildinList")
      ' Once any branch has found the control, the remaining siblings and callers stop searching,
      ' so the first depth-first match wins.
      If piogetChildControl IsNot Nothing Then
         TraceHelp.FinTrace(Me.GetType.ToString, "getChildinList")
         Exit Sub
      End If
      For index As Integer = 0 To oAccChildList.Length - 1
         ' A child whose properties throw is skipped, and the loop moves on to the next one.
         Try
            If TypeOf (oAccChildList(index)) Is Accessibility.IAccessible Then

               oCurrentChild = CType(oAccChildList(index), Accessibility.IAccessible)
               If oCurrentChild IsNot Nothing Then
                  'Nous allons étudier les caractéristiques de l'objet
                  sCurrentRole = getAccRoleText(Convert.ToUInt32(oCurrentChild.accRole(0)))
                  sCurrentState = getAccStateText(Convert.ToUInt32(oCurrentChild.accState(0)))
                  ' A hidden or unnamed child is skipped together with its whole subtree, because
                  ' the descent into children happens only inside this branch.
                  If sCurrentState.Contains("invisible") = False And oCurrentChild.accName(0) IsNot Nothing Then
                     'S'il s'agit de l'objet recherché
                     If oCurrentChild.accName(0).ToLower.Replace(Chr(146), "'") = sNameChild.ToLower And getAccessibleRoleText(eTypeControl).ToLower = sCurrentRole.ToLower Then
                        piogetChildControl = oCurrentChild
                        TraceHelp.FinTrace(Me.GetType.ToString, "getChildinList")
                        Exit Sub
                     Else
                        'Il n'a pas le nom recherché, mais il peut avoir un fils (c'est souvent le cas)
                        If oCurrentChild.accChildCount > 0 Then
                           'On ré-appelle cette fonction avec comme paramètre les enfants de cet IAccessible
                           getChildinList(getAccessibleChildrenList(oCurrentChild), sNameChild, eTypeControl)
                           If piogetChildControl IsNot Nothing Then
                              TraceHelp.FinTrace(Me.GetType.ToString, "getChildinList")
                              Exit Sub
                           End If
                        End If
                     End If
                  End If
               End If
            End If
         Catch ex As Exception
         End Try
      Next
      TraceHelp.FinTrace(Me.GetType.ToString, "getChildinList")
   End Sub

   ''' <summary>
   ''' Retourne l'état de l'objet sous forme de chaîne de caractères
   ''' </summary>
   Private Function getAccStateText(ByVal lState As UInt32) As String
      'Taille maximale de la chaine de caractères à générer
      Dim nLen As Integer = 1024
      'Chaines originales
      Dim oState0 As New StringBuilder(nLen)
      Dim oState1 As New StringBuilder(nLen)
      Dim oState4 As New StringBuilder(nLen)
      'Chaines interprétées par MSAA
      Dim Inter32768 As New StringBuilder(nLen)
      Dim Inter1 As New StringBuilder(nLen)
      Dim oState30 As New StringBuilder(nLen)
      'Chaîne retournée par défaut
      Dim Res As New StringBuilder(nLen)
      TraceHelp.DebutTrace(Me.GetType.ToString, "getAccStateText")
      ' GetStateText turns a single state bit into text, so the combined values seen here are
      ' split into their bits and the texts are joined with commas. Here 1441792 = 1048576 +
      ' 131072 + 262144. Any other combination is passed to GetStateText whole, below.
      If lState = 1441792 Then ' &H160000
         GetStateText(1048576, oState0, nLen)
         GetStateText(131072, oState1, nLen)
         GetStateText(262144, oState4, nLen)
         Return oState0.ToString + "," + oState1.ToString + "," + oState4.ToString
      ElseIf lState = 1081344 Then ' &H108000 
         GetStateText(1048576, oState0, nLen)
         GetStateText(32768, Inter32768, nLen)
         Return oState0.ToString + "," + Inter32768.ToString
      ElseIf lState = 1048577 Then ' &H100001 
         GetStateText(1048576, oState0, nLen)
         GetStateText(1, Inter1, nLen)
         Return oState0.ToString + "," + Inter1.ToString
      ElseIf lState = 1073741825 Then '&H40000001
         GetStateText(1073741824, oState30, nLen)
         GetStateText(1, Inter1, nLen)
         Return oState30.ToString + "," + Inter1.ToString
      End If
      GetStateText(lState, Res, nLen)
      TraceHelp.FinTrace(Me.GetType.ToString, "getAccStateText")
      Return Res.ToString()
   End Function

   ''' <summary>
   ''' Retourne le type approximatif du control
   ''' </summary>
   Private Function getAccessibleRoleText(ByVal role As AccessibleUIItemType) As String
      ' These texts are compared, lower-cased, with what GetRoleText returns, so they must read
      ' exactly like the system's role names in that language.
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
            Return "liste d’onglets"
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
            Return "barre d’outils"
         Case AccessibleUIItemType.Window
            Return "fenêtre"
         Case AccessibleUIItemType.Unknown
            Return "objet inconnu"
         Case Else
            Return ""
      End Select

   End Function

   ''' <summary>
   ''' Retourne le type réel de l'objet
   ''' </summary>
   Private Function getAccRoleText(ByVal lRole As UInteger) As String
      'Taille maximale de la chaine de caractères à générer
      Dim nLen As Integer = 1024
      Dim oRole As New StringBuilder(nLen)
      TraceHelp.DebutTrace(Me.GetType.ToString, "getAccRoleText")
      GetRoleText(lRole, oRole, nLen)
      TraceHelp.FinTrace(Me.GetType.ToString, "getAccRoleText")
      Return oRole.ToString
   End Function

#End Region

#Region "Fonctions 'Métier'"
   ''' <summary>
   ''' Indique la présence d'une erreur dans le choix de formule
   ''' </summary>
   Public Function getFormulaCheckErrors() As Boolean
      Dim processWindowList As List(Of IntPtr) = Nothing
      TraceHelp.DebutTrace(Me.GetType.ToString, "getFormulaCheckErrors")
      processWindowList = Me.pioDlg.getHwndWindowList(Me.pioResources.GetStringValue("Var_BddTitle"), Me.pioResources.GetStringValue("Var_BddClass"))

      'Nous n'avons pas trouver des boites de dialogue enfant de Excel avec ce titre, donc il n'y a pas d'erreur de formule
      For index1 As Integer = processWindowList.Count - 1 To 0 Step -1
         ' The list is walked backwards so that RemoveAt does not shift entries not yet visited.
         ' Only handles for which getParentWindow gives the main window of the spreadsheet process
         ' are kept.
         If Me.pioDlg.getParentWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32, CType(processWindowList.Item(index1), System.IntPtr).ToInt32) <> My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32 Then
            processWindowList.RemoveAt(index1)
         End If

      Next
      ' True as soon as one matching dialog remains.
      If processWindowList.Count = 0 Then
         TraceHelp.FinTrace(Me.GetType.ToString, "getFormulaCheckErrors")
         Return False
      Else
         TraceHelp.FinTrace(Me.GetType.ToString, "getFormulaCheckErrors")
         Return True
      End If


   End Function

   ''' <summary>
   ''' Lit les informations de la boite de dialogue d'erreur de saisie d'équation
   ''' Pour l'instant, cette fonction retourne des paramètres poousés par ref , mais il serait correct de faire une struct qui contiendrait tous les éléments de la boite de dialogue
   ''' </summary>
   Public Function GetEvaluateFormulaInfo(ByRef sCellule As String, ByRef sFormule As String) As Boolean
      Dim processWindowList As List(Of IntPtr) = Nothing
      Dim oAccParentDialog As Accessibility.IAccessible = Nothing
      Dim oChildList As Object() = Nothing
      Dim oCurrentChild As Accessibility.IAccessible = Nothing

      TraceHelp.DebutTrace(Me.GetType.ToString, "GetEvaluateFormulaInfo")

      processWindowList = Me.pioDlg.getHwndWindowList(Me.pioResources.GetStringValue("Var_BddTitle"), Me.pioResources.GetStringValue("Var_BddClass"))

      'Nous n'avons pas trouver des boites de dialogue enfant de Excel avec ce titre, donc il n'y a pas d'erreur de formule
      For index1 As Integer = processWindowList.Count - 1 To 0 Step -1
         If Me.pioDlg.getParentWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32, CType(processWindowList.Item(index1), System.IntPtr).ToInt32) <> My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32 Then
            processWindowList.RemoveAt(index1)
         End If
      Next

      If processWindowList.Count = 0 Then
         TraceHelp.FinTrace(Me.GetType.ToString, "GetEvaluateFormulaInfo")
         Return False
      End If

      'Récupération du parent de la dialog
      oAccParentDialog = Me.getAccessibleObjectFromWindow(processWindowList.Item(0), OBJID.WINDOW)
      'Récupération de ces fils
      oChildList = Me.getAccessibleChildrenList(oAccParentDialog)

      'Informations sur la cellule
      oCurrentChild = CType(oChildList(3), Accessibility.IAccessible) 'pane1
      oChildList = Me.getAccessibleChildrenList(oCurrentChild)
      oCurrentChild = CType(oChildList(1), Accessibility.IAccessible)
      ' accName(1) gives the name of the first simple child of this object, not of the object
      ' itself.
      sCellule = oCurrentChild.accName(1)

      'Information sur la formule
      oCurrentChild = CType(oChildList(3), Accessibility.IAccessible) 'pane3
      sFormule = oCurrentChild.accName(1)

      TraceHelp.FinTrace(Me.GetType.ToString, "GetEvaluateFormulaInfo")
      Return True
   End Function

   ''' <summary>
   ''' Ferme la boite de dialohgue gérant les erreurs de syntaxe
   ''' </summary>
   Public Sub CloseEvaluateBdd()
      Dim processWindowList As List(Of IntPtr) = Nothing
      TraceHelp.DebutTrace(Me.GetType.ToString, "CloseEvaluateBdd")
      processWindowList = Me.pioDlg.getHwndWindowList(Me.pioResources.GetStringValue("Var_BddTitle"), Me.pioResources.GetStringValue("Var_BddClass"))

      For index1 As Integer = processWindowList.Count - 1 To 0 Step -1
         If Me.pioDlg.getParentWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32, CType(processWindowList.Item(index1), System.IntPtr).ToInt32) <> My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32 Then
            processWindowList.RemoveAt(index1)
         End If
      Next

      ' The dialog is closed only when exactly one matches. With two or more matches, none is
      ' closed.
      If processWindowList.Count = 1 Then
         'Nous avons trouver une boite de dialogue enfant de Excel avec ce titre, on la ferme
         Me.pioDlg.closeWindow(CType(processWindowList.Item(0), System.IntPtr))
      End If
      TraceHelp.FinTrace(Me.GetType.ToString, "CloseEvaluateBdd")
   End Sub


   ''' <summary>
   ''' Lit les informations de la boite de dialogue Solveur
   ''' </summary>
   Public Function GetSolverInfo() As Boolean
      Dim processWindowList As List(Of IntPtr) = Nothing
      Dim oAccParentDialog As Accessibility.IAccessible = Nothing
      Dim oChildList As Object() = Nothing
      Dim oCurrentChild As Accessibility.IAccessible = Nothing
      TraceHelp.DebutTrace(Me.GetType.ToString, "GetSolverInfo")

      ' The title comes from solverParam.BddTitle, which must be set before this call. The class
      ' still comes from the resources.
      processWindowList = Me.pioDlg.getHwndWindowList(Me.solverParam.BddTitle, Me.pioResources.GetStringValue("Var_BddClass"))
      'Nous n'avons trouver une boite de dialogue enfant de Excel avec ce titre
      For index1 As Integer = processWindowList.Count - 1 To 0 Step -1
         If Me.pioDlg.getParentWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32, CType(processWindowList.Item(index1), System.IntPtr).ToInt32) <> My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32 Then
            processWindowList.RemoveAt(index1)
         End If
      Next


      If processWindowList.Count = 0 Then
         TraceHelp.FinTrace(Me.GetType.ToString, "GetSolverInfo")
         Return False
      End If
      'Récupération du parent de la dialog
      oAccParentDialog = Me.getAccessibleObjectFromWindow(processWindowList.Item(0), OBJID.WINDOW)
      'Récupération de ces fils
      oChildList = Me.getAccessibleChildrenList(oAccParentDialog)
      'Le troisième fils match avec element visible ou pas
      oCurrentChild = CType(oChildList(3), Accessibility.IAccessible)
      oChildList = Me.getAccessibleChildrenList(oCurrentChild)

      'oChildList(0) = le client contenant le groupe Cellules variables
      oCurrentChild = CType(oChildList(0), Accessibility.IAccessible)
      oChildList = Me.getAccessibleChildrenList(oCurrentChild)


      'Le cinquième fils match avec 3 objets (ecrans de validation de contraintes ou pas / Valider)
      oCurrentChild = CType(oChildList(3), Accessibility.IAccessible)
      oChildList = Me.getAccessibleChildrenList(oCurrentChild)
      
      'le second fils d'ascendance est soit l'écran de validation, soit liste des éléments cochés, soit pas d'éléments cochés
      oCurrentChild = CType(oChildList(1), Accessibility.IAccessible)
      oChildList = Me.getAccessibleChildrenList(oCurrentChild)

      ' accName without an argument reads the name of the object itself.
      Me.solverParam.CorrectValue = CType(oChildList(0), Accessibility.IAccessible).accName
      TraceHelp.FinTrace(Me.GetType.ToString, "GetSolverInfo")
      Return True

   End Function

   ''' <summary>
   ''' Ends the Solver dialog by operating its controls rather than closing the window. The
   ''' keep-values radio goes first, then the two check boxes, and OK last, so that everything is
   ''' set before OK is pressed.
   ''' </summary>
   Public Sub CloseSolverBdd()
      Dim processWindowList As List(Of IntPtr) = Nothing
      Dim oAccParentDialog As Accessibility.IAccessible = Nothing
      Dim oAccTmp As Accessibility.IAccessible = Nothing
      Dim oAccCheckBox As Accessibility.IAccessible = Nothing
      Dim oChildList As Object() = Nothing

      TraceHelp.DebutTrace(Me.GetType.ToString, "CloseSolverBdd")
      processWindowList = Me.pioDlg.getHwndWindowList(Me.solverParam.BddTitle, Me.pioResources.GetStringValue("Var_BddClass"))

      For index1 As Integer = processWindowList.Count - 1 To 0 Step -1
         If Me.pioDlg.getParentWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32, CType(processWindowList.Item(index1), System.IntPtr).ToInt32) <> My.Component.ApplicationManager.getProcess.MainWindowHandle.ToInt32 Then
            processWindowList.RemoveAt(index1)
         End If
      Next


      If processWindowList.Count = 0 Then
         TraceHelp.FinTrace(Me.GetType.ToString, "CloseSolverBdd")
         Exit Sub
      End If
      'Il y a une bdd enfant de Excel, ok, on la ferme en actionnant des Accesibleobject

      'Récupération du parent de la dialog
      oAccParentDialog = Me.getAccessibleObjectFromWindow(processWindowList.Item(0), OBJID.WINDOW)
      ' When no accessible object comes back, nothing is clicked.
      If oAccParentDialog IsNot Nothing Then
         'Tout d'abord, nous devons cocher le bouton radio pour effectuer une inscription des resultats que l'on obtient par le bouton Valeurs de cellule
         oAccCheckBox = Me.FindAccessibleItem(Me.solverParam.RadioKeepValues, oAccParentDialog)
         If oAccCheckBox IsNot Nothing Then
            oAccCheckBox.accDoDefaultAction(Nothing)
         End If

         'Ensuite, nous supprimons les bornes que nous avons creer
         'Nous devons cocher les checkBox en premier
         'Avant le click proprement dit, nous verifions que le controle est au meme niveau que l'original
         'dans le cas de l'option espagnol, le controle avec l'AccActionItem est un fils du control recherché
         oAccTmp = Me.FindAccessibleItem(Me.solverParam.TxtCheckOne, oAccParentDialog)
         ' A control not found by name is passed over, and the later steps still run.
         If oAccTmp IsNot Nothing Then
            oAccTmp.accDoDefaultAction(Nothing)
         End If
         ' The default action is read after the first click. When it still equals CheckAction, the
         ' control gets a second click.
         If oAccTmp IsNot Nothing AndAlso Me.getAccActionDescription(oAccTmp) IsNot Nothing AndAlso Me.getAccActionDescription(oAccTmp) = Me.solverParam.CheckAction Then
            oAccTmp.accDoDefaultAction(Nothing)
         End If


         oAccTmp = Me.FindAccessibleItem(Me.solverParam.TxtCheckTwo, oAccParentDialog)
         If oAccTmp IsNot Nothing Then
            oAccTmp.accDoDefaultAction(Nothing)
         End If
         ' The second check box gets the same two-step click.
         If oAccTmp IsNot Nothing AndAlso Me.getAccActionDescription(oAccTmp) IsNot Nothing AndAlso Me.getAccActionDescription(oAccTmp) = Me.solverParam.CheckAction Then
            oAccTmp.accDoDefaultAction(Nothing)
         End If

         'Nous pouvons cliquer sur OK
         oAccTmp = Me.FindAccessibleItem(Me.solverParam.BtnOk, oAccParentDialog)
         If oAccTmp IsNot Nothing Then
            oAccTmp.accDoDefaultAction(Nothing)
         End If


      End If
      TraceHelp.FinTrace(Me.GetType.ToString, "CloseSolverBdd")
   End Sub

   ''' <summary>
   ''' Retourne la description de l'objet, le plus souvent la langue ou Not Ok
   ''' </summary>
   Private Function getAccActionDescription(ByVal oAccObject As Accessibility.IAccessible) As String


      ' A control with no default action, or one that throws, gives Nothing, which callers test
      ' before comparing.
      Try
         Return oAccObject.accDefaultAction
      Catch ex As Exception
         Return Nothing
      End Try

   End Function

   ''' <summary>
   ''' Searches depth-first, and the first match wins. Unlike getChildinList, names are compared
   ''' exactly and case-sensitively, and hidden controls are not skipped.
   ''' </summary>
   Private Function FindAccessibleItem(ByVal sName As String, ByVal parent As Accessibility.IAccessible) As Accessibility.IAccessible

      Dim oChildList As Object() = Nothing
      Dim oCurrent As Accessibility.IAccessible = Nothing
      Dim oFound As Accessibility.IAccessible = Nothing
      TraceHelp.DebutTrace(Me.GetType.ToString, "FindAccessibleItem")
      oChildList = getAccessibleChildrenList(parent)
      For index As Integer = 0 To oChildList.Length - 1
         Try
            'La fonction getChildinList ne peut pas recevoir comme  paramètre un variant (VT26) par exemple
            If System.Runtime.InteropServices.Marshal.IsComObject(oChildList(index)) Then
               oCurrent = CType(oChildList(index), Accessibility.IAccessible)
               If oCurrent.accName = sName Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
                  Return oCurrent
               Else
                  If oCurrent.accChildCount > 0 Then
                     oFound = FindAccessibleItem(sName, oCurrent)
                     If oFound IsNot Nothing Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
                        Return oFound
                     End If
                  End If
               End If
            Else
               ' An entry that is not a COM object is a simple element named through its parent.
               ' On a match the parent itself is returned, so the caller's action goes to the
               ' parent.
               If parent.accName(oChildList(index)) = sName Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
                  Return parent
               End If
            End If
         Catch ex As Exception
         End Try
      Next
      TraceHelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem")
      Return Nothing
   End Function

   ''' <summary>
   ''' A roleIndex of -1 accepts any role. A name match with a different role does not stop the
   ''' search, and that child's subtree is still searched.
   ''' </summary>
   Private Function FindAccessibleItem2(ByVal sName As String, ByVal roleIndex As Integer, ByVal parent As SystemAccessibleObject) As SystemAccessibleObject

      Dim oFound As SystemAccessibleObject = Nothing
      TraceHelp.DebutTrace(Me.GetType.ToString, "FindAccessibleItem2")
      For Each child As SystemAccessibleObject In parent.Children
         If child.Name = sName Then
            If roleIndex = -1 Then
               TraceHelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem2")
               Return child
            Else
               If roleIndex = child.RoleIndex Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem2")
                  Return child
               End If
            End If
         End If
         If child.Children.Length > 0 Then
            oFound = FindAccessibleItem2(sName, roleIndex, child)
            If oFound IsNot Nothing Then
               TraceHelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem2")
               Return oFound
            End If
         End If
      Next
      TraceHelp.FinTrace(Me.GetType.ToString, "FindAccessibleItem2")
      Return Nothing
   End Function

   ''' <summary>
   ''' Recherche le groupe JALRALOR
   ''' </summary>
   Public Function FindJALRALORGroup(ByVal GroupName As String) As Boolean
      Dim oAcc As SystemAccessibleObject = Nothing
      Dim oAccParentDialog As Accessibility.IAccessible = Nothing

      TraceHelp.DebutTrace(Me.GetType.ToString, "FindJALRALORGroup")

      'Récupération du parent de la fenetre
      oAccParentDialog = Me.getAccessibleObjectFromWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle, OBJID.WINDOW)
      'Le ruban s'affich-il? Je ne sais pas, mais sans cette ligne, on ne le voit pas!
      DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Excel._Application).ScreenUpdating = True

      'GetAccessible from window pour le menu fichier / options.
      My.Component.ApplicationManager.getProcess.Refresh()
      ' The Refresh above discards the cached process data, so MainWindowHandle is read afresh
      ' here.
      Dim oAccWord As SystemAccessibleObject = SystemAccessibleObject.FromWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle, AccessibleObjectID.OBJID_CLIENT)

      'Click sur l'onglet fichier
      oAcc = FindAccessibleItem2("Onglet Fichier", 43, oAccWord)
      If oAcc Is Nothing Then
         TraceHelp.FinTrace(Me.GetType.ToString, "FindJALRALORGroup")
         Return False
      End If
      oAcc.DoDefaultAction()

      ' Polls until Options appears after the File tab opens, up to 100 tries 50 ms apart; False
      ' when it never appears.
      Dim iTry As Integer = 0
      Do
         oAcc = FindAccessibleItem2("Options", 12, oAccWord)
         If oAcc Is Nothing Then System.Threading.Thread.Sleep(50)
         iTry += 1
      Loop While oAcc Is Nothing AndAlso iTry < 100
      If oAcc Is Nothing Then
         TraceHelp.FinTrace(Me.GetType.ToString, "FindJALRALORGroup")
         Return False
      End If
      oAcc.DoDefaultAction()

      TraceHelp.FinTrace(Me.GetType.ToString, "FindJALRALORGroup")
      ' True once both clicks are made, whatever they did.
      Return True
   End Function


#End Region

End Class
End Namespace
