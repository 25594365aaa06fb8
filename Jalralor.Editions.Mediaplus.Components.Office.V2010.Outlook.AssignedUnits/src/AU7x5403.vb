Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports OutlookInterop = Microsoft.Office.Interop.Outlook

Friend Class AU7x5403
    Inherits AssignedUnitModel
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Déclenchement de la trace debutTrace
        TraceHelp.debutTrace(Me.GetType.ToString, "PreInit")

        Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' On vérifie que l'application est valide
            result = My.Component.PreInit.isValidApplication(Me.Resources)

            ' Any state other than Ok is returned at once and skips the remaining
            ' PreInit steps.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Si le dialogBox est encore ouvert coté client
            result = My.Component.PreInit.isDialogBoxClosed(Me.Resources)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' quickSearchDialogBox
            My.Component.PreInit.quickSearchDialogBox(Me.pioUserParameters, Me.Resources)

            ' commonTasks
            result = My.Component.PreInit.commonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Detection du type de boite mail 
            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = OutlookInterop.OlExchangeStoreType.olNotExchange And My.Component.ApplicationManager.Application.Session.Accounts.Count = 0 Then
                ' And evaluates both sides. This branch applies only to a non-Exchange default
                ' store with no accounts. Any other store type keeps the Exchange value that
                ' ResourceManager starts with.
                CType(Me.pioResources, ResourceManager).DefaultStoreType = enuStoreType.None
            End If

            '******************************************************************************************************************************************'
            'c'est ici que l'on détecte le type de la boite mail par rapport à ce qui est configuré sous Outlook
            'ne pas toucher
            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = OutlookInterop.OlExchangeStoreType.olNotExchange And My.Component.ApplicationManager.Application.Session.Accounts.Count > 0 Then
                ' A non-Exchange default store with at least one account is marked
                ' OtherAccount. Test then scores zero with the NotExchange message.
                CType(Me.pioResources, ResourceManager).DefaultStoreType = enuStoreType.OtherAccount
            End If
            '**************************************************************************************************************************************'


            ' Detection du type de connexion au serveur de messagerie
            If My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = OutlookInterop.OlExchangeConnectionMode.olOffline Or _
                My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = OutlookInterop.OlExchangeConnectionMode.olCachedOffline Then
                ' Connexion hors ligne
                CType(Me.pioResources, ResourceManager).ConnectionType = enuConnectionType.Offline
                ' This class-level field is set alongside the ResourceManager copy. HtmlQuery
                ' reads only the ResourceManager copy.
                Me.pieStateConnection = enuConnectionType.Offline
            Else
                ' Connexion en ligne
                CType(Me.pioResources, ResourceManager).ConnectionType = enuConnectionType.OnLine
                Me.pieStateConnection = enuConnectionType.OnLine
            End If

            ' Sauvegarde des parametres de présentation utilisateur
            My.Component.PreInit.saveParamUser(Me.pioUserParameters, Me.Resources)

            ' Affiche l'explorer Outlook
            Me.pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderTasks, OutlookInterop.OlWindowState.olMaximized, Me.Resources)  ' Taches

            ' pre-Init - final Tasks 
            My.Component.PreInit.finalTasks(Me.Resources)

        Catch ex As WindowsApplicationException

            ' Déclenchement de la trace finTrace
            TraceHelp.finTrace(Me.GetType.ToString, "PreInit")

            ' Remontée de l'exception
            Throw

        Catch ex As Exception

            ' Unexpected exceptions are wrapped with this class's PreInit error number. A
            ' WindowsApplicationException is rethrown unchanged so its own number is kept.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5403.enuExceptionNumber.AU7x5403_PreInit_Error

            ' Mise en clair de cette erreur dans les traces
            Trace.TraceError("Error : " & newEx.ToString)

            ' Déclenchement de la trace finTrace
            TraceHelp.finTrace(Me.GetType.ToString, "PreInit")

            ' Remontée de l'exception
            Throw newEx

        End Try

        ' Déclenchement de la trace finTrace
        TraceHelp.finTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit runs only after every check above has returned Ok.
        Return MyBase.PreInit()
    End Function
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objFolder As OutlookInterop.MAPIFolder = Nothing
        Dim folderInfo As FolderInfos
        Dim fileInfo As FileInfos
        Dim destinationFolderInfo As FolderInfos

        ' Déclenchement de la trace debutTrace
        TraceHelp.debutTrace(Me.GetType.ToString, "Init")

        Try
            ' Initialisation des structures folderInfo contenant les information concernant les repertoires utiles pour la copie des fichiers medias
            folderInfo = New FolderInfos
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.FullPersonalPath(Me.Resources)

            ' Affiche le répertoire dans la vue de l'outil sinon cela affiche la boite de reception par defaut
            Me.pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            ' Init - final tasks
            My.Component.Init.finalTasks(Me.Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5403.enuExceptionNumber.AU7x5403_Init_Error

            ' Mise en clair de cette erreur dans les traces
            Trace.TraceError("Error : " & newEx.ToString)

            ' Déclenchement de la trace finTrace
            TraceHelp.finTrace(Me.GetType.ToString, "Init")

            ' Remontée de l'exception
            Throw newEx

        Finally
            folderInfo = Nothing
            fileInfo = Nothing
            destinationFolderInfo = Nothing
        End Try

        ' Déclenchement de la trace finTrace
        TraceHelp.finTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' The snapshot taken here is the baseline for the test. Sharing items already open at this
    ''' point are never counted as the learner's new request.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objPopup As Microsoft.Office.Core.CommandBarPopup = Nothing

        ' Déclenchement de la trace debutTrace
        TraceHelp.debutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Obtenir la liste des objets de classe "ShareItem" à ce moment là pour s'en servir en phase de test 
            oListInitOpenedShareItem = Me.getListOfShareItem

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5403.enuExceptionNumber.AU7x5403_InitComplete_Error

            ' Mise en clair de cette erreur dans les traces
            Trace.TraceError("Error : " & newEx.ToString)

            ' Déclenchement de la trace finTrace
            TraceHelp.finTrace(Me.GetType.ToString, "InitComplete")

            ' Remontée de l'exception
            Throw newEx

        End Try

        ' Déclenchement de la trace finTrace
        TraceHelp.finTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objFolder As OutlookInterop.MAPIFolder = Nothing
        Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Déclenchement de la trace debutTrace
        TraceHelp.debutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Any state other than Ok is returned at once and the application is not
            ' activated.
            result = My.Component.PreTest.commonTasks(Me.Resources)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' PreTest stops here unless hasExplorer returns Ok; the application is
            ' activated only after both checks pass.
            result = My.Component.PreTest.hasExplorer(Me.Resources)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            '*************************************************************'
            'Activation de l'application par besoin' 
            '*************************************************************'
            My.Component.ApplicationManager.Activate(False)
            '*************************************************************'

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.finTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5403.enuExceptionNumber.AU7x5403_PreTest_Error

            ' Mise en clair de cette erreur dans les traces
            Trace.TraceError("Error : " & newEx.ToString)

            ' Déclenchement de la trace finTrace
            TraceHelp.finTrace(Me.GetType.ToString, "PreTest")

            ' Remontée de l'exception
            Throw newEx

        End Try

        ' Déclenchement de la trace finTrace
        TraceHelp.finTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Déclenchement de la trace debutTrace
        TraceHelp.debutTrace(Me.GetType.ToString, "Test")

        ' result is replaced before the Try, so the caller receives a fresh Result even when
        ' an exception is thrown.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' verifier le type de boite mail'
            If Not (CType(Me.pioResources, ResourceManager).DefaultStoreType = enuStoreType.Exchange) Or _
                My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = OutlookInterop.OlExchangeConnectionMode.olOffline Or _
                My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = OutlookInterop.OlExchangeConnectionMode.olCachedOffline Then
                ' The connection mode is read again from the session here instead of using the
                ' value PreInit stored. A mode change since PreInit therefore affects the
                ' score. With Or, every operand is evaluated.
                result.Score = 0
                result.Message = Me.pioResources.GetStringValue("Html_Response_A_NotExchange")

                ' A zero score still returns Ok; the outcome is carried by result, not
                ' by the ready state.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            oListNewOpenedShareItem = Me.getListOfNewOpenedShareItem

            ' No new task-sharing item open in an inspector means the attempt scores zero.
            If oListNewOpenedShareItem.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'current one
            oListNewOpenedShareItem(0).GetInspector.Activate()

            ' Full marks as soon as at least one new task-sharing item is open; the first one
            ' was brought to the front just above. Extra new items do not change the score.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.finTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5403.enuExceptionNumber.AU7x5403_Test_Error

            ' Mise en clair de cette erreur dans les traces
            Trace.TraceError("Error : " & newEx.ToString)

            ' Déclenchement de la trace finTrace
            TraceHelp.finTrace(Me.GetType.ToString, "Test")

            ' Remontée de l'exception
            Throw newEx

        End Try

        ' Déclenchement de la trace finTrace
        TraceHelp.finTrace(Me.GetType.ToString, "Test")
        ' Test returns Ok itself and does not call the base Test.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim result As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objInspector As OutlookInterop.Inspector

        ' Déclenchement de la trace debutTrace
        TraceHelp.debutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '  TestComplete -- CommonTasks
            result = My.Component.TestComplete.commonTasks(Me.Resources)

            ' When common tasks do not return Ok, the user settings are not restored
            ' and no sharing window is closed.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Restauration des parametres de présentation utilisateur
            My.Component.TestComplete.restoreParamUser(Me.pioUserParameters, Me.Resources)

            'si on a une nouvelle fenetre de CI qui s'est ouverte
            oListNewOpenedShareItem = Me.getListOfNewOpenedShareItem

            'on la ferme
            For iCpt As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                objInspector = My.Component.ApplicationManager.Application.Inspectors(iCpt)
                ' TypeOf is checked before the item is used, because an inspector can show any
                ' kind of Outlook item.
                If TypeOf objInspector.CurrentItem Is OutlookInterop.SharingItem Then
                    oCurrentShareItem = objInspector.CurrentItem
                    ' oCurrentShareItem was set just above, as equalItem requires. Sharing
                    ' windows that were already open at InitComplete do not match and are left
                    ' open.
                    If oListNewOpenedShareItem.Exists(AddressOf equalItem) Then
                        ' Closing with olDiscard drops changes made since the last Save.
                        ' getListOfShareItem has just saved every open sharing item, so only
                        ' edits made after that call are lost.
                        objInspector.Close(OutlookInterop.OlInspectorClose.olDiscard)
                    End If
                End If
            Next

            ' TestComplete -- finalTasks
            My.Component.TestComplete.finalTasks(Me.Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5403.enuExceptionNumber.AU7x5403_TestComplete_Error

            ' Mise en clair de cette erreur dans les traces
            Trace.TraceError("Error : " & newEx.ToString)

            ' Déclenchement de la trace finTrace
            TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")

            ' Remontée de l'exception
            Throw newEx

        End Try

        ' Déclenchement de la trace finTrace
        TraceHelp.finTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

    '---------------------------------------------------------------------------------------
    ' Function : Recupère la liste des objets "ShareItem" actuellement ouverts
    '---------------------------------------------------------------------------------------
    Private Function getListOfShareItem() As System.Collections.Generic.List(Of OutlookInterop.SharingItem)
        ' Déclaration de la variable contenant list de ShareItem
        Dim listOfShareItem As New System.Collections.Generic.List(Of OutlookInterop.SharingItem)
        Dim objInspector As OutlookInterop.Inspector = Nothing
        Dim objCurrentItem As OutlookInterop.SharingItem = Nothing

        ' Déclenchement de la trace debutTrace
        TraceHelp.debutTrace(Me.GetType.ToString, "getListOfShareItem")

        Try

            ' Only items open in an inspector window are seen. A request that was created and
            ' then closed is not counted.
            For Each objInspector In My.Component.ApplicationManager.Application.Inspectors

                ' Est ce un objet "ShareItem" ?
                If TypeOf (objInspector.CurrentItem) Is OutlookInterop.SharingItem Then

                    objCurrentItem = CType(objInspector.CurrentItem, OutlookInterop.SharingItem)

                    ' Save the shared item af the time
                    objCurrentItem.Save()

                    ' Est ce une tache ?
                    If CType(objCurrentItem.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/id/{00062040-0000-0000-C000-000000000046}/8A1D001F"), Object).ToString = "IPF.Task" Then
                        ' Only items whose property reads "IPF.Task" are listed; sharing items
                        ' that give any other value are ignored. Any exception raised while
                        ' reading it is rethrown with the getListOfShareItem error number.
                        listOfShareItem.Add(objInspector.CurrentItem)
                    End If
                End If

            Next

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.finTrace(Me.GetType.ToString, "getListOfShareItem")
            Throw
        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfShareItem de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5403.enuExceptionNumber.AU7x5403_getListOfShareItem_Error

            ' Mise en clair de cette erreur dans les traces
            Trace.TraceError("Error : " & newEx.ToString)

            ' Déclenchement de la trace finTrace
            TraceHelp.finTrace(Me.GetType.ToString, "getListOfShareItem")

            ' Remontée de l'exception
            Throw newEx

        Finally
            objInspector = Nothing
            objCurrentItem = Nothing
        End Try

        ' Déclenchement de la trace finTrace
        TraceHelp.finTrace(Me.GetType.ToString, "getListOfShareItem")

        Return listOfShareItem
    End Function

    '---------------------------------------------------------------------------------------
    ' Function : Recupère la liste des objets "ShareItem" qui se sont ouvert apres le InitComplete
    '            car l'utilisateur a crée sa CI
    '---------------------------------------------------------------------------------------
    Private Function getListOfNewOpenedShareItem() As System.Collections.Generic.List(Of OutlookInterop.SharingItem)
        ' Déclaration de la variable contenant list de ShareItem
        Dim listEndOfShareItem As New System.Collections.Generic.List(Of OutlookInterop.SharingItem)
        Dim iCpt As Integer
        Dim listOfShareItem As New System.Collections.Generic.List(Of OutlookInterop.SharingItem)

        ' Déclenchement de la trace debutTrace
        TraceHelp.debutTrace(Me.GetType.ToString, "getListOfNewOpenedShareItem")

        Try

            '' Obtention de la liste des objets de classe "ShareItem" en ce moment là
            listOfShareItem = Me.getListOfShareItem
            ' With an empty list the loop does not run and an empty list is returned.
            For iCpt = 0 To listOfShareItem.Count - 1

                ' Current Task has to be compared to the initial list of shared items
                oCurrentShareItem = listOfShareItem(iCpt)

                ' Find returns Nothing when no item in the InitComplete snapshot has this
                ' creation time, so only items that appeared after the snapshot are kept.
                If oListInitOpenedShareItem.Find(AddressOf equalItem) Is Nothing Then
                    listEndOfShareItem.Add(oCurrentShareItem)
                End If

            Next

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.finTrace(Me.GetType.ToString, "getListOfNewOpenedShareItem")
            Throw
        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewOpenedShareItem de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.AU7x5403.enuExceptionNumber.AU7x5403_getListOfNewOpenedShareItem_Error

            ' Mise en clair de cette erreur dans les traces
            Trace.TraceError("Error : " & newEx.ToString)

            ' Déclenchement de la trace finTrace
            TraceHelp.finTrace(Me.GetType.ToString, "getListOfNewOpenedShareItem")

            ' Remontée de l'exception
            Throw newEx

        End Try

        ' Déclenchement de la trace finTrace
        TraceHelp.finTrace(Me.GetType.ToString, "getListOfNewOpenedShareItem")

        Return listEndOfShareItem
    End Function

    '---------------------------------------------------------------------------------------
    ' Function : Permet de verifier si un objet sharingItem existe deja
    '---------------------------------------------------------------------------------------
    Private Function equalItem(ByVal item As OutlookInterop.SharingItem) As Boolean
        ' Est on sur la meme tache ?
        If item.CreationTime = oCurrentShareItem.CreationTime Then
            ' Items match on CreationTime alone, read from the shared field oCurrentShareItem,
            ' because a List predicate takes one argument. Every caller must set
            ' oCurrentShareItem before calling Find or Exists. Two different items with the
            ' same CreationTime count as the same item.
            Return True
        End If

        Return False
    End Function
    Public Overrides Sub setResource(ByVal resourceAssembly As System.Reflection.Assembly)
        ' The resource set is created from this class's type name, so renaming the class
        ' changes the name it is created with.
        Me.pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase wraps its unexpected exceptions with its own number from this list, so
        ''' each value must stay unique.
        ''' </summary>
        AU7x5403_PreInit_Error = 2224496
        AU7x5403_Init_Error = 2224497
        AU7x5403_InitComplete_Error = 2224498
        AU7x5403_PreTest_Error = 2224499
        AU7x5403_Test_Error = 2224500
        AU7x5403_TestComplete_Error = 2224501
        AU7x5403_getListOfNewOpenedShareItem_Error = 2224502
        AU7x5403_getListOfShareItem_Error = 2224503

    End Enum
    Friend Enum enuConnectionType As Integer
        OnLine
        Offline
    End Enum
    ''' <summary>
    ''' None is the zero value, but ResourceManager starts DefaultStoreType at Exchange rather
    ''' than at this default.
    ''' </summary>
    Friend Enum enuStoreType As Integer
        None
        Exchange
        OtherAccount
    End Enum

    Public Class ResourceManager
        Inherits Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                ' The NotExchange query text is shown under the same store and offline
                ' conditions that make Test score zero.
                If Not (DefaultStoreType = enuStoreType.Exchange) Or ConnectionType = enuConnectionType.Offline Then
                    Return Me.GetStringValue("Html_Query_NotExchange")
                Else
                    Return Me.GetStringValue("Html_Query")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Exchange is the starting value. PreInit only overrides it for non-Exchange default
        ''' stores.
        ''' </summary>
        Private pieStateStore As enuStoreType = enuStoreType.Exchange
        Property DefaultStoreType() As enuStoreType
            Get
                Return pieStateStore
            End Get
            Set(ByVal value As enuStoreType)
                pieStateStore = value
            End Set
        End Property

        ''' <summary>
        ''' Until PreInit sets it, this holds OnLine, the enum's zero value.
        ''' </summary>
        Private pieStateConnection As enuConnectionType
        Property ConnectionType() As enuConnectionType
            Get
                Return pieStateConnection
            End Get
            Set(ByVal value As enuConnectionType)
                pieStateConnection = value
            End Set
        End Property


    End Class


    '---------------------------------------------------------------------------------------
    ' Objets de rapport contenant tous les objets de la mailbox
    '---------------------------------------------------------------------------------------
    Dim pioUserParameters As New Tools.UserParameters
    Dim pioJalralorManager As New Tools.JalralorFolderManager
    Dim pioCommon As New Tools.Common
    Dim pioDialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Holds the item currently being compared and is shared by equalItem and its callers. It
    ''' is overwritten on every comparison.
    ''' </summary>
    Dim oCurrentShareItem As OutlookInterop.SharingItem = Nothing
    ''' <summary>
    ''' Filled once in InitComplete and used as the baseline in Test and TestComplete.
    ''' </summary>
    Dim oListInitOpenedShareItem As New System.Collections.Generic.List(Of OutlookInterop.SharingItem)
    ''' <summary>
    ''' Rebuilt in both Test and TestComplete; it is not carried over from one to the other.
    ''' </summary>
    Dim oListNewOpenedShareItem As New System.Collections.Generic.List(Of OutlookInterop.SharingItem)

    Private pieStateStore As enuStoreType
    Private pieStateConnection As enuConnectionType

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' CType fails if pioPaths holds a type other than the Outlook Paths class.
    ''' </summary>
    Protected Shadows Property Paths() As Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            Return CType(Me.pioPaths, Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
        End Get
        Set(ByVal value As Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


End Class
