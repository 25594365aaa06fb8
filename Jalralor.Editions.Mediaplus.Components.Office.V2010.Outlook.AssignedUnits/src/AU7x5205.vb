' Decides inside Outlook whether a dialog window has one of three named radio options selected,
' and scores the outcome 0 or 100. PreInit runs the readiness checks, classifies the default store
' and saves the user parameters. Init and PreTest bring the explorer forward. Test reads the store
' type and the dialog state, and TestComplete restores the saved parameters. PreInit must
' therefore run before Test and TestComplete. The nested ResourceManager carries the store type
' between those phases, and every phase wraps unexpected exceptions in a
' WindowsApplicationException carrying a number for that phase.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports enc = Jalralor.Editions.Common
Imports core = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop.Outlook

Friend Class AU7x5205
    Inherits AssignedUnitModel

#Region "Declaration"
    ''' <summary>
    ''' QuickSearchDialogBox and SaveParamUser use this instance in PreInit, and RestoreParamUser
    ''' uses it in TestComplete, so the same object must live across phases for the restore to see
    ''' what was saved.
    ''' </summary>
    Dim pioUserParameters As New Tools.UserParameters
    Dim pioJalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Shows the inbox explorer maximized in PreInit and selects the current folder in Init.
    ''' </summary>
    Dim pioCommon As New Tools.Common
    ''' <summary>
    ''' Used in Test to find the dialog window by name and to read its radio buttons from that
    ''' window handle.
    ''' </summary>
    Dim pioDialogBox As New Tools.DialogBox
    Dim pieStateStore As enuStoreType
#End Region

#Region "Implémentation des Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Shadows the base Paths with a typed view over pioPaths; the CType throws if pioPaths holds
    ''' another type, and Init reads SourceFilePath through it.
    ''' </summary>
    Protected  Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths,Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Each check returns its non-Ok state at once, so the later steps, including saving user
    ''' parameters and showing the explorer, are skipped; only when every step passes is the base
    ''' PreInit state returned.
    ''' </summary>
    Public Overrides Function PreInit() As core.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString() , "PreInit")
        Try
            Dim rs As core.AssignedUnit.ReadyState

            'Vérification si l'application est lancée
            rs = My.Component.PreInit.IsValidApplication(Me.Resources)
            If rs.ReadyState <> core.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            'Ferme les fenêtres de dialogue Outlook
            rs = My.Component.PreInit.IsDialogBoxClosed(Me.pioResources)
            If rs.ReadyState <> core.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs


            My.Component.PreInit.QuickSearchDialogBox(Me.pioUserParameters, Me.Resources)
            'Vérification Photo - Kits - JalralorProgram - Matrix -Default user
            rs = My.Component.PreInit.CommonTasks(pioResources.ApplicationProcessName, Me.pioResources)
            If rs.ReadyState <> core.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            'Vérification de la configuration...
            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = OlExchangeStoreType.olNotExchange And My.Component.ApplicationManager.Application.Session.Accounts.Count = 0 Then
                CType(Me.pioResources, ResourceManager).DefaultStoreType = enuStoreType.None
            End If
            If (My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = OlExchangeStoreType.olNotExchange And My.Component.ApplicationManager.Application.Session.Accounts.Count > 0) Then
                CType(Me.pioResources, ResourceManager).DefaultStoreType = enuStoreType.OtherAccount
            End If

            'Sauvegarde des valeurs 
            My.Component.PreInit.SaveParamUser(Me.pioUserParameters, Me.pioResources)

            'Affichage & configuration explorer
            Me.pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Me.Resources)

            'Vérification des fichiers à installer
            My.Component.PreInit.FinalTasks(Me.pioResources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "PreInit")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString , ex)
            waex.ErrorNumber = enuExceptionNumber.AU7x5205_PreInit_Error
            Trace.TraceError("Error : " & waex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "PreInit")
            Throw waex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Selects the active explorer's current folder and runs the Init final tasks before returning
    ''' the base Init state.
    ''' </summary>
    Public Overrides Function Init() As core.AssignedUnit.ReadyState
        Dim oMFi As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString() , "Init")
        Try
            Dim SrcDst As core.Component.FolderInfos
            Dim FnD As core.Component.FileInfos

            'Copie des fichiers
            SrcDst = New core.Component.FolderInfos
            SrcDst.SourceFolder = Me.Paths.SourceFilePath
            SrcDst.DestinationFolder = Me.Paths.FullPersonalPath(Me.pioResources)
            'Definition du dossier Source - Destination


            'Selection du répertoire de la boite de réception
            Me.pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            oMFi = Nothing


            'Vérification des fichiers à installer
            My.Component.Init.FinalTasks(Me.pioResources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "Init")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU7x5205_Init_Error
            Trace.TraceError("Error : " & waex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "Init")
            Throw waex
        Finally
            oMFi = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Adds no work before the base InitComplete call; the try block is empty, so only the tracing
    ''' runs.
    ''' </summary>
    Public Overrides Function InitComplete() As core.AssignedUnit.ReadyState
        Dim oCBP As Microsoft.Office.Core.CommandBarPopup = Nothing ' Variable CommandBarPopup OFFICE pour récupérer le Menu inCell
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString() , "InitComplete")
        Try
            'Liberation de la mémoire
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "InitComplete")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU7x5205_InitComplete_Error
            Trace.TraceError("Error : " & waex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "InitComplete")
            Throw waex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks the common state and that an explorer is present; a non-Ok state from either returns
    ''' at once, before Activate is called.
    ''' </summary>
    Public Overrides Function PreTest() As core.AssignedUnit.ReadyState
        Dim oMFi As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString() , "PreTest")
        Try
            Dim rs As core.AssignedUnit.ReadyState

            'Vérification Photo - ApplicationManager - Explorer - Inspector - UFJalralor....
            rs = My.Component.PreTest.CommonTasks(Me.pioResources)
            If rs.ReadyState <> core.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            'traitement spécifique

            'vérifie la présence de la fenêtre de dialogue et qu'elle est active pour le réglage 1
            rs = My.Component.PreTest.hasExplorer(Me.pioResources)
            If rs.ReadyState <> core.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            'si alert à l'écran on le touch enter ....
            My.Component.ApplicationManager.Activate(False)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "PreTest")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU7x5205_PreTest_Error
            Trace.TraceError("Error : " & waex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "PreTest")
            Throw waex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Applies three checks in order, and the first one that fails gives score 0 with its own
    ''' message. They ask whether the store is Exchange, whether the dialog window is found, and
    ''' whether any of the three options is checked. Score 100 is set only when all three pass.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As core.AssignedUnit.ReadyState
        Dim arrDC() As String
        
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString() , "Test")
        ' The caller's result object is always replaced here. Every scored outcome, 0 or 100,
        ' returns Ok, so a failed check reports through Score and Message and not through
        ' the ready state.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Reads the type PreInit recorded; with None or OtherAccount the dialog is never
            ' looked for.
            If CType(Me.pioResources, ResourceManager).DefaultStoreType <> enuStoreType.Exchange Then
                result.Score = 0
                result.Message = Me.pioResources.GetStringValue("Html_Response_A_NotExchange")
                Return New core.AssignedUnit.ReadyState(core.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Chr(59) is a semicolon, and only the first name in the list is searched. Example: a
            ' value of "X;Y" looks only for a window named "X".
            arrDC = Me.pioResources.GetStringValue("var_dialogboxnames").Split(Chr(59))
            Dim hwndDB As IntPtr = pioDialogBox.getHwndWindow(arrDC(0))
            ' A zero handle means no window with that name was found.
            If hwndDB.ToInt32 = 0 Then
                result.Score = 0
                result.Message = Me.pioResources.GetStringValue("Html_Response_A")
                Return New core.AssignedUnit.ReadyState(core.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'vérifie si le bouton radio "résider dans le dossier " est coché "rb_inmailBox"
            If Not pioDialogBox.isCheckedButtonOutOfOffice(hwndDB, Me.pioResources.GetStringValue("var_optionname")) And Not pioDialogBox.isCheckedButtonOutOfOffice(hwndDB, Me.pioResources.GetStringValue("var_optionname1")) And Not pioDialogBox.isCheckedButtonOutOfOffice(hwndDB, Me.pioResources.GetStringValue("var_optionname2")) Then
                result.Score = 0
                result.Message = Me.pioResources.GetStringValue("Html_Response_B")
                Return New core.AssignedUnit.ReadyState(core.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' All three checks passed.
            result.Score = 100
            result.Message = pioResources.HtmlWellDone


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "Test")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU7x5205_Test_Error
            Trace.TraceError("Error : " & waex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "Test")
            Throw waex
        End Try
        'end traitement part

        Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "Test")
        ' Reached only on the score 100 path, because each failing check has already returned.
        Return New core.AssignedUnit.ReadyState(core.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' After the common checks pass, restores the parameters PreInit saved and runs the final
    ''' tasks. A non-Ok state returns before the restore, leaving those values unrestored.
    ''' </summary>
    Public Overrides Function TestComplete() As core.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString() , "TestComplete")
        Try
            Dim rs As core.AssignedUnit.ReadyState

            'Vérification Photo - ApplicationManager - Explorer - Inspector - UFJalralor....
            rs = My.Component.TestComplete.CommonTasks(Me.pioResources)
            If rs.ReadyState <> core.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rs

            'Restauration des valeurs
            My.Component.TestComplete.RestoreParamUser(Me.pioUserParameters, Resources)

            'vérifie si tous les fichiers d'installation sont bien présents
            My.Component.TestComplete.FinalTasks(Me.pioResources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "TestComplete")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU7x5205_TestComplete_Error
            Trace.TraceError("Error : " & waex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "TestComplete")
            Throw waex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString() , "TestComplete")
        Return MyBase.TestComplete()
    End Function

#Region "ResourceManager"

    ''' <summary>
    ''' PreInit and Test cast pioResources to this nested ResourceManager, so SetResource must run
    ''' before them or those calls throw; the resources are keyed by the short class name.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

    ''' <summary>
    ''' Extends the base resource manager with the store type that PreInit records and that Test and
    ''' HtmlQuery read.
    ''' </summary>
    Public Class ResourceManager
        Inherits core.V1.AssignedUnit.ResourceManager
        ''' <summary>
        ''' Starts as Exchange, so a store stays Exchange unless PreInit assigns None or
        ''' OtherAccount.
        ''' </summary>
        Dim pieStateStore As enuStoreType = enuStoreType.Exchange

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' Any value other than Exchange, that is None or OtherAccount, gives the query text for a
        ''' store that is not Exchange.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery As String
            Get
                If DefaultStoreType <> enuStoreType.Exchange Then
                    Return Me.GetStringValue("Html_Query_NotExchange")
                Else
                    Return Me.GetStringValue("Html_Query")
                End If

            End Get
        End Property

        Public Property DefaultStoreType() As enuStoreType
            Get
                Return Me.pieStateStore
            End Get
            Set(value As enuStoreType)
                Me.pieStateStore = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' None is a non-Exchange default store with no accounts, and OtherAccount is one with at least
    ''' one account. Exchange is the initial value, which PreInit leaves in place for an Exchange
    ''' store.
    ''' </summary>
    Friend Enum enuStoreType
        None
        Exchange
        OtherAccount
    End Enum

#End Region

#Region "Traduction des numéros d'erreurs"
    ''' <summary>
    ''' One number per phase, increasing by one from PreInit to TestComplete, set on the wrapped
    ''' exception in that phase's catch block.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x5205_PreInit_Error = 2224303
        AU7x5205_Init_Error = 2224304
        AU7x5205_InitComplete_Error = 2224305
        AU7x5205_PreTest_Error = 2224306
        AU7x5205_Test_Error = 2224307
        AU7x5205_TestComplete_Error = 2224308
    End Enum
#End Region

End Class
