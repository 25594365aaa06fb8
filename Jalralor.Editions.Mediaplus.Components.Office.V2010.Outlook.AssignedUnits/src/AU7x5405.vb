' Runs one Outlook exercise through the plugin's lifecycle: PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. PreInit checks that Outlook is ready, records how the default store is
' set up and saves the user's settings. Init and InitComplete build the JALRALOR folder, move the
' mail tagged "mail-11" to Sent Items, open it, and keep its EntryID and starting body in fields.
' Test scores 100 only when an open tagged mail window shows the From button and its body differs
' from that saved body. TestComplete closes those windows, deletes the moved mail by its EntryID
' and restores the saved user settings.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports System.Reflection
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Friend Class AU7x5405
    Inherits AssignedUnitModel

#Region " Membres Privés "
    ''' <summary>
    ''' PreInit saves the user settings into this instance and TestComplete restores them from the
    ''' same instance, so it must stay the same object for the whole run.
    ''' </summary>
    Private pioUserParameters As New UserParameters()
    Private pioJalralorManager As New JalralorFolderManager()
    Private pioCommon As New Tools.Common()
    Private pioDialogBox As New DialogBox()
    ''' <summary>
    ''' Body of the moved mail, taken in InitComplete; getMailModified treats any tagged mail whose
    ''' body differs from this text as edited.
    ''' </summary>
    Private sInitBodyMail As String = ""
    ''' <summary>
    ''' EntryID of the copy in Sent Items, set in InitComplete; TestComplete uses it to find and
    ''' delete that item.
    ''' </summary>
    Private sEntryId As String
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid("{ea626f14-64bc-4350-8af1-9721919bd0d9}")
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base field pioPaths; the DirectCast fails at run time if pioPaths holds
    ''' another type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Méthodes Publiques "
    ''' <summary>
    ''' Runs its checks in order and returns the first state that is not Ok, so later steps (store
    ''' detection, saving settings, opening the explorer) run only after the application and dialog
    ''' checks pass.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadySate As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            '//Test que l'application est ouverte et répond
            oReadySate = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oReadySate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadySate
            End If

            '//Test que la boîte de dialogue n'est pas ouverte
            oReadySate = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadySate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadySate
            End If

            '//Recherche rapide dans les boites de dialogue
            My.Component.PreInit.QuickSearchDialogBox(Me.pioUserParameters, Me.Resources)

            '//Tâches communes
            oReadySate = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If oReadySate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadySate
            End If

            '//Type de messagerie
            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = OlExchangeStoreType.olNotExchange _
            And My.Component.ApplicationManager.Application.Session.Accounts.Count = 0 Then
                ' Store kind: a non-Exchange default store with no accounts becomes None, and a
                ' non-Exchange store with at least one account becomes OtherAccount; any Exchange
                ' store keeps the Exchange default from pieStateStore. The Test method and
                ' HtmlQuery read this value later.
                DirectCast(Resources, ResourceManager).DefaultStoreType = enuStoreType.None
            End If
            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = OlExchangeStoreType.olNotExchange _
            And My.Component.ApplicationManager.Application.Session.Accounts.Count > 0 Then
                DirectCast(Resources, ResourceManager).DefaultStoreType = enuStoreType.OtherAccount
            End If

            '//Sauvegarde des paramètres utilisateur
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            '//Ouverture de l'explorateur
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Resources)

            '//Tâches finales
            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch oEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch exp As System.Exception
            ' Every other exception is wrapped with this method's error number and traced, so
            ' callers only ever see WindowsApplicationException; one that is already of that type
            ' is rethrown as is, keeping its own number.
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5405_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base call is reached only when every check above returned Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the user's personal folder, then creates, fetches, fills and
    ''' shows the JALRALOR folder under the Inbox. The folder has to be created before
    ''' getJalralorFolder can return it.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCopyFolder As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim oCopyFile As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim oDeleteFolder As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim oJalralorFolder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try

            '//Copie du fichier dans user\mes documents
            oCopyFolder = New Base.Component.FolderInfos
            ' The source and destination file names come from the resource strings
            ' File_SourceName_1 and File_DestinationName_1, so the copied file may be renamed.
            oCopyFolder.SourceFolder = Paths.SourceFilePath
            oCopyFolder.DestinationFolder = Paths.FullPersonalPath(Resources)
            oCopyFile = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oCopyFolder.FileInfosList.Add(oCopyFile)
            Base.Component.FileSystem.FileCopy(oCopyFolder)

            '//Création du dossier JALRALOR dans boite de reception
            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)

            '//Récupération dossier JALRALOR
            oJalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)

            ' Fills the JALRALOR folder that was just fetched. InitComplete later reads the
            ' tagged mail from this folder.
            pioJalralorManager.createJalralorItems(oJalralorFolder, Resources, Paths)

            '//Affichage du dossier dans l'explorateur
            pioCommon.displayFolder(oJalralorFolder)

            '//Tâches finales
            My.Component.Init.FinalTasks(Resources)

        Catch oEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch exp As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5405_Init_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newEx
        Finally
            oCopyFolder = Nothing
            oCopyFile = Nothing
            oDeleteFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Needs Init to have filled the JALRALOR folder with an item tagged "mail-11". It leaves the
    ''' moved mail open, with its EntryID and body saved in fields for Test and TestComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oJalralorFolder As MAPIFolder
        Dim oMailItem As MailItem
        Dim oMailItemMoved As MailItem
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            '//Recup Objets
            oJalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)

            oMailItem = pioJalralorManager.getObjectTaggedFromFolder("mail-11", oJalralorFolder)
            ' Move returns the item in its new folder. The inspector opened below belongs to
            ' that copy in Sent Items, not to the item left in the JALRALOR folder.
            oMailItemMoved = oMailItem.Move(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
            ' The EntryID is read from the moved copy, because that copy is the one TestComplete
            ' must find again. The body is taken after the inspector is shown, and that text is
            ' the starting point for the edit check.
            sEntryId = oMailItemMoved.EntryID
            oMailItemMoved.GetInspector.Display()
            oMailItemMoved.GetInspector.Activate()

            '// Body du mail
            sInitBodyMail = oMailItemMoved.Body

            '//Vider le dossier Jalralor
            pioCommon.emptyTheFolder(Resources, Paths)

        Catch oEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch exp As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5405_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Returns the first failing state from the common tasks, the explorer check or the open-object
    ''' check. Outlook is brought to the front only when all of them pass.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadySate As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oJalralorFolder As MAPIFolder = Nothing
        Dim oMailItem As MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            '//Tâches communes
            oReadySate = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadySate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadySate
            End If

            oReadySate = My.Component.PreTest.hasExplorer(Resources)
            If oReadySate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadySate
            End If

            ' Looks for the tagged mail among the open inspectors; isObjectOpened then decides
            ' from this result whether the test can start.
            oMailItem = pioCommon.getObjectTaggedFromInspector("mail-11", OlItemType.olMailItem)

            ''//Test l'objet n'est pas ouvert
            oReadySate = My.Component.PreTest.isObjectOpened(oMailItem, Resources)
            If oReadySate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadySate
            End If

            '//Activation de l'application
            My.Component.ApplicationManager.Activate(False)

        Catch oEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch exp As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5405_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Always returns Ok unless an exception is thrown; the outcome is carried only in result,
    ''' whose Score is either 0 or 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oJalralorFolder As MAPIFolder = Nothing
        Dim oMailItem As MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' A fresh Result is created before any check, so every early return hands the caller a
        ' filled result.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try

            ' When the default store type is None the exercise cannot apply, so the test scores 0
            ' with its own message and no windows are inspected.
            If DirectCast(Resources, ResourceManager).DefaultStoreType = enuStoreType.None Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A_NotExchange")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            Dim oHwndList As List(Of Object) = getListHwndMail()

            ' No open inspector for the tagged mail shows the From button, for example because the
            ' window was closed, so the score is 0 with message A.
            If oHwndList.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            oMailItem = getMailModified(oHwndList)

            ' Tagged windows exist, but none has a body different from sInitBodyMail. For example,
            ' one open window with an unedited body gives score 0 with message B.
            If oMailItem Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            '//Activation du message
            oMailItem.GetInspector.Activate()

            '//Si message modifié
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch exp As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5405_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newEx
        Finally
            oJalralorFolder = Nothing
            oMailItem = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Returns early if the common tasks fail; otherwise it closes the tagged mail windows and then
    ''' deletes the moved item, before restoring the user settings.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadySate As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oJalralorFolder As MAPIFolder = Nothing
        Dim oMailItem As MailItem
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            '//Tâches communes
            oReadySate = My.Component.TestComplete.CommonTasks(Resources)
            If oReadySate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadySate
            End If

            '// get Listing Inspectors
            Dim oHwndInspectorsList As List(Of Object) = getListHwndInspectors()

            '// Fermeture Inspecteurs
            For Each oListObject As Object In oHwndInspectorsList

                ' Each list entry is a two-element array: index 0 holds the window handle and
                ' index 1 holds the MailItem. Closing with olDiscard drops unsaved edits, so no
                ' changes are saved when the window closes.
                If pioCommon.isInspectorOpened(DirectCast(DirectCast(oListObject, Array).GetValue(1), MailItem).GetInspector) Then
                    DirectCast(DirectCast(oListObject, Array).GetValue(1), MailItem).GetInspector.Close(OlInspectorClose.olDiscard)
                End If

            Next

            ' Finds the Sent Items copy by the EntryID saved in InitComplete; it is deleted only
            ' when a non-Nothing item comes back.
            oMailItem = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(sEntryId)

            If Not oMailItem Is Nothing Then
                pioJalralorManager.deleteJalralorItem(oMailItem, Resources)
            End If

            '//Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            '//Tâches finales
            My.Component.TestComplete.FinalTasks(Resources)

        Catch oEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch exp As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5405_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Member Privates"
    ''' <summary>
    ''' Builds one two-element array per open inspector whose item is a mail tagged "mail-11": the
    ''' foreground window handle, then the MailItem. Both getListHwndMail and TestComplete depend on
    ''' this pairing.
    ''' </summary>
    Private Function getListHwndInspectors() As List(Of Object)
        Dim oObject As Object
        Dim listHandleMailItem As New List(Of Object)
        TraceHelp.DebutTrace(Me.GetType.ToString(), "getListHwndInspectors")
        Try
            For Each oInspector As Inspector In My.Component.ApplicationManager.Application.Inspectors

                ' A new mail item is created on each pass only to get the mail class name; an
                ' inspector matches when its current item's class name contains that name.
                oObject = My.Component.ApplicationManager.Application.CreateItem(OlItemType.olMailItem)

                If pioCommon.getClassName(oInspector.CurrentItem).Contains(pioCommon.getClassName(oObject)) _
                AndAlso pioJalralorManager.isInspectorTagged(oInspector, "mail-11") Then
                    oInspector.Activate()
                    ' The inspector is activated first so that the foreground window handle read
                    ' here belongs to that inspector's window; without the activation the handle
                    ' could point to another window.
                    Dim oObj As Object() = {pioDialogBox.getForegroundHwnd(), _
                                            CType(oInspector.CurrentItem, MailItem)}
                    listHandleMailItem.Add(oObj)
                End If

            Next
        Catch oEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "getListHwndInspectors")
            Throw
        Catch exp As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getListHwndInspectors de la classe : " & Me.GetType.ToString(), exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5405_getListHwndInspectors_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "getListHwndInspectors")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "getListHwndInspectors")
        Return listHandleMailItem
    End Function

    ''' <summary>
    ''' Keeps the entries from getListHwndInspectors whose window has a child of class Button titled
    ''' with the var_FromName resource string. The order of the entries is unchanged and the
    ''' two-element shape is passed on to getMailModified.
    ''' </summary>
    Private Function getListHwndMail() As List(Of Object)
        Dim listHwndMail As New List(Of Object)
        Dim listHwndInspectors As New List(Of Object)
        TraceHelp.DebutTrace(Me.GetType.ToString(), "getListHwndMail")
        Try

            '// Récupération des Handles Of Inspectors
            listHwndInspectors = getListHwndInspectors()

            '// Test si Mail a été formatté (onglet getListMailItemModified )
            For Each oMailItem As Object In listHwndInspectors

                '// Test si il s'agit des tags de notre mail info
                If pioDialogBox.hasChildWindowTitle(DirectCast(oMailItem, Array).GetValue(0), _
                                                    Resources.GetStringValue("var_FromName"), _
                                                    "Button", True) Then

                    listHwndMail.Add(oMailItem)

                End If

            Next

        Catch oEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "getListHwndMail")
            Throw
        Catch exp As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getListHwndMail de la classe : " & Me.GetType.ToString(), exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5405_getListHwndMail_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "getListHwndMail")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "getListHwndMail")
        Return listHwndMail
    End Function


    ''' <summary>
    ''' Checks the entries in list order and returns the first MailItem whose Body differs from
    ''' sInitBodyMail. For example, with two entries where only the second was edited, the second is
    ''' returned; it returns Nothing for an empty list or when no body has changed.
    ''' </summary>
    Private Function getMailModified(ByVal tList As List(Of Object)) As MailItem
        Dim listHandleMailItem As New List(Of Object)
        Dim oMailItemModified As MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "getMailModified")
        Try

            '// Traitement list Hwnd Mail
            For Each oListObject As Object In tList

                '// Get MailItem Identifié 
                oMailItemModified = DirectCast(DirectCast(oListObject, Array).GetValue(1), MailItem)

                '// Test Contenu Body Mail Identifié
                If oMailItemModified.Body <> sInitBodyMail Then
                    Return oMailItemModified
                End If
            Next
        Catch oEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "getMailModified")
            Throw
        Catch exp As System.Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getMailModified de la classe : " & Me.GetType.ToString(), exp)
            newEx.ErrorNumber = enuExceptionNumber.AU7x5405_getMailModified_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "getMailModified")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "getMailModified")
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' The nested ResourceManager is created here from this class's type name; the DirectCast calls
    ''' to ResourceManager in PreInit and Test need Resources to be that nested type.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType().Name, resourceAssembly)
    End Sub

#Region "ResourceManager"
    ''' <summary>
    ''' Adds the store type recorded in PreInit to the base resource manager and picks the question
    ''' text based on it.
    ''' </summary>
    Public Class ResourceManager
        Inherits Base.V1.AssignedUnit.ResourceManager

#Region "Member Privates"
        ''' <summary>
        ''' Starts as Exchange, so the store counts as Exchange unless PreInit finds a non-Exchange
        ''' default store.
        ''' </summary>
        Private pieStateStore As enuStoreType = enuStoreType.Exchange
#End Region

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

#Region "Properties Publiques"
        ''' <summary>
        ''' Only None selects the non-Exchange question; Exchange and OtherAccount both use
        ''' Html_Query.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                If DefaultStoreType = enuStoreType.None Then
                    Return GetStringValue("Html_Query_NotExchange")
                End If
                Return GetStringValue("Html_Query")
            End Get
        End Property
        Public Property DefaultStoreType() As enuStoreType
            Get
                Return pieStateStore
            End Get
            Set(ByVal value As enuStoreType)
                pieStateStore = value
            End Set
        End Property
#End Region

    End Class
#End Region

#Region " Exceptions Publiques "
    ''' <summary>
    ''' Values set by PreInit: None means a non-Exchange default store with no accounts,
    ''' OtherAccount means a non-Exchange store with at least one account, and Exchange is the
    ''' starting value.
    ''' </summary>
    Friend Enum enuStoreType
        None
        Exchange
        OtherAccount
    End Enum

    ''' <summary>
    ''' One error number per method that wraps exceptions, each set on the
    ''' WindowsApplicationException that method throws; the values are consecutive and follow the
    ''' order of the methods.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5405_PreInit_Error = 2224537
        AU7x5405_Init_Error = 2224538
        AU7x5405_InitComplete_Error = 2224539
        AU7x5405_PreTest_Error = 2224540
        AU7x5405_Test_Error = 2224541
        AU7x5405_TestComplete_Error = 2224542
        AU7x5405_getListHwndInspectors_Error = 2224543
        AU7x5405_getListHwndMail_Error = 2224544
        AU7x5405_getMailModified_Error = 2224545
    End Enum
#End Region

End Class
