' Grades an Outlook exercise in which the user must create a contact whose business address
' matches values held in Resources, and then undoes its side effects. The base class drives the
' phases in order. PreInit saves user parameters and the ConfirmAddress registry value and opens a
' maximized Inbox. InitComplete stamps dDateInit, Test scores 0 or 100, and TestComplete restores
' the saved values, then deletes and closes contacts created since dDateInit. Contacts count as
' new only when their CreationTime is later than dDateInit, and the shared field oCurrentContact
' is the comparison target for equalItem, so it must be set before each Exists call.
Imports System.Linq
Imports Microsoft.Win32
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
''' <summary>
''' Overrides that call a base phase do so last, so the base phase runs only when no earlier step
''' returned early or threw.
''' </summary>
Friend Class AU7x5115
    Inherits AssignedUnitModel


#Region "Enumerations"

    ''' <summary>
    ''' Error codes set on the wrapping exception, one per method that wraps failures, so a logged
    ''' number identifies the failing phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5115_PreInit_Error = 2224239
        AU7x5115_Init_Error = 2224240
        AU7x5115_InitComplete_Error = 2224241
        AU7x5115_PreTest_Error = 2224242
        AU7x5115_Test_Error = 2224243
        AU7x5115_TestComplete_Error = 2224244
        AU7x5115_getListOfNewContact_Error = 2224245
    End Enum

#End Region


#Region "Constantes"
#End Region

#Region "Variables statiques"
#End Region

#Region "Properties"

#End Region

#Region "variables"
    ''' <summary>
    ''' Receives the user parameters saved in PreInit, including confirmAddress from
    ''' saveRegistryKey, and hands them back in TestComplete, so the same instance must live between
    ''' the two phases.
    ''' </summary>
    Private pioUserParameters As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.UserParameters
    Private pioJalralorManager As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.JalralorFolderManager
    Private pioCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.Common
    Private pioDialogBox As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' Contacts judged new; replaced by a fresh getListOfNewContact result in Test and again in
    ''' TestComplete rather than carried over.
    ''' </summary>
    Private oListContact As New List(Of OutlookInterop.ContactItem)
    ''' <summary>
    ''' Set to Now in InitComplete, and a contact is new only if its CreationTime is strictly later.
    ''' Until InitComplete runs it holds the default Date, 1 January of year 1, so every contact
    ''' would count as new.
    ''' </summary>
    Private dDateInit As Date
    ''' <summary>
    ''' Shared comparison target for equalItem; each caller assigns it just before an Exists call,
    ''' and getListOfNewContact overwrites it while scanning, so after any call it holds the last
    ''' contact visited.
    ''' </summary>
    Private oCurrentContact As OutlookInterop.ContactItem
#End Region



#Region "Méthodes statiques"
#End Region

#Region "Accesseurs"
    ''' <summary>
    ''' Returns Guid.Empty rather than a unit-specific identifier.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so this accessor, backed by pioPaths, is
    ''' reached only through a reference typed as this class.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property



#End Region

#Region "Evènements"
#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Prepares Outlook before the exercise. It validates the application, requires that no dialog
    ''' box be open, runs the shared PreInit tasks, saves user parameters and the ConfirmAddress
    ''' value, then maximizes the Inbox explorer. A non-Ok ReadyState from any check is returned at
    ''' once, so later steps are skipped, including the registry save that TestComplete relies on.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim Result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'tester si l'application est valide
            Result = My.Component.PreInit.IsValidApplication(Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return Result

            'tester si aucune boite de dialogue n'est ouverte
            Result = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return Result

            ' The return value is not checked, so this step never stops the sequence.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            'dépot des tâches courantes
            Result = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Result
            End If

            ' Paired with RestoreParamUser in TestComplete, which receives the same
            ' pioUserParameters instance.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Captures the current ConfirmAddress value before findContact overwrites it with 0
            ' during Test.
            saveRegistryKey()

            ' Opens the Inbox, so the user starts outside the Contacts folder that Test requires.
            pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)

        Catch wappEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            Dim wappEx_sup As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString), ex)
            wappEx_sup.ErrorNumber = enuExceptionNumber.AU7x5115_PreInit_Error

            Trace.TraceError("Error : " & wappEx_sup.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wappEx_sup
        End Try
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when no check returned early; the base result becomes this method's result.
        Return MyBase.PreInit() ' Toujours en dernier

    End Function

    ''' <summary>
    ''' Builds source and destination folder information from Paths and hands the active explorer's
    ''' current folder to displayFolder. It then runs the shared Init final tasks before deferring
    ''' to the base Init.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim myMAPIFolder As OutlookInterop.MAPIFolder = Nothing
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFoldersInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFodlerInfos_DestInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try

            oFoldersInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Me.Paths.FullPersonalPath(Resources)

            ' If no explorer is active, this member access fails and the error is wrapped with the
            ' Init code.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)


            My.Component.Init.FinalTasks(Resources)


        Catch wappEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim wappEx_sup As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wappEx_sup.ErrorNumber = enuExceptionNumber.AU7x5115_Init_Error

            Trace.TraceError("Error : " & wappEx_sup.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wappEx_sup

        Finally

            'Libérer la mémoire.
            oFoldersInfos = Nothing
            oFileInfos = Nothing
            oFodlerInfos_DestInfos = Nothing

        End Try

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init() ' Toujours en dernier

    End Function


    ''' <summary>
    ''' Stamps the start time used by getListOfNewContact, so anything created before this instant
    ''' is ignored by grading and cleanup. Example: with InitComplete at 10:00:00, a contact created
    ''' at 10:02 is new and one created at 09:59 is not.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            dDateInit = Now

        Catch wappEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim wappEx_sup As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wappEx_sup.ErrorNumber = enuExceptionNumber.AU7x5115_InitComplete_Error

            Trace.TraceError("Error : " & wappEx_sup.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wappEx_sup

        End Try

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete() ' Toujours en dernier

    End Function

    ''' <summary>
    ''' Runs the shared pre-test tasks and requires an explorer window, returning the first non-Ok
    ''' state. It then calls Activate(False) on the application manager before the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim myMAPIFolder As OutlookInterop.MAPIFolder = Nothing
        Dim myItem As OutlookInterop.MailItem = Nothing

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim Result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'dépot des tâches communes 
            Result = My.Component.PreTest.CommonTasks(Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return Result

            Result = My.Component.PreTest.hasExplorer(Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return Result

            My.Component.ApplicationManager.Activate(False)

        Catch wappEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim wappEx_sup As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wappEx_sup.ErrorNumber = enuExceptionNumber.AU7x5115_PreTest_Error

            Trace.TraceError("Error : " & wappEx_sup.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wappEx_sup

        End Try
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest() ' Toujours en dernier

    End Function


    ''' <summary>
    ''' Grades the exercise into result. It gives 0 with message A when the active folder is not the
    ''' default Contacts folder, and 0 with message B when no contact is new. It gives 0 with
    ''' message C when no new contact has the expected business address, and otherwise 100 with the
    ''' well-done message. Every graded outcome returns an Ok ReadyState, so only exceptions signal
    ''' failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myMAPIFolder As OutlookInterop.MAPIFolder = Nothing
        Dim oCurrentItem As OutlookInterop.ContactItem = Nothing
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced before any check, so the caller gets a fresh object even on an early
        ' return.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            myMAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder IsNot Nothing Then
                ' Folder paths are compared case-insensitively; for example \\Personal\Contacts
                ' and \\personal\contacts count as the same folder.
                If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower <> myMAPIFolder.FolderPath.ToLower Then

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")  'Votre dossier ouvert n'est pas le dossier Contacts.
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Else

                ' Having no current folder at all is graded the same as being in the wrong folder.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")  'Votre dossier ouvert n'est pas le dossier Contacts.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Collects contacts that are open in inspectors or stored in the Contacts folder and
            ' whose CreationTime is after dDateInit.
            oListContact = getListOfNewContact()

            If oListContact.Count = 0 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B") 'Vous n'avez créer aucun contact.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Si le contact est toujours ouvert lors du test, Il s'active.
            oCurrentItem = oListContact.Find(AddressOf inspectorOpenened)
            ' Find returns the first contact with an open inspector, so when several are open only
            ' that one is brought to the front.
            If oCurrentItem IsNot Nothing Then
                oCurrentItem.GetInspector.Activate()
            End If

            ' Retrouver le contact créer par l'utilisateur
            ' Si le contact est trouvé, on active son inspecteur.
            oCurrentItem = oListContact.Find(AddressOf findContact)
            ' findContact saves each contact it examines and Find stops at the first match, so
            ' contacts after the match are neither saved nor tested.
            If oCurrentItem Is Nothing Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C") 'Le contact cible n'a pas été créé.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Activating the matching contact after the earlier activation leaves its inspector on
            ' top.
            If pioCommon.isInspectorOpened(oCurrentItem.GetInspector) Then
                oCurrentItem.GetInspector.Activate()
            End If

            ' Score 100 is reached only when the folder, new-contact and address checks all pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch wappEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim wappEx_sup As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wappEx_sup.ErrorNumber = enuExceptionNumber.AU7x5115_Test_Error

            Trace.TraceError("Error : " & wappEx_sup.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wappEx_sup
        Finally

            myMAPIFolder = Nothing

        End Try

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Test returns a new Ok state instead of the base Test result.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Undoes the exercise. It runs the shared tasks, restores user parameters and the
    ''' ConfirmAddress value, and deletes each new contact from the default Contacts folder. It then
    ''' closes inspectors still showing new contacts without saving, and finishes with the shared
    ''' final tasks. A non-Ok result from the shared tasks returns before any restoration.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myMAPIFolder As OutlookInterop.MAPIFolder = Nothing
        Dim objInspectors As OutlookInterop.Inspector = Nothing
        Dim myContact As OutlookInterop.ContactItem = Nothing

        Dim myItem As Object = Nothing
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim Result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            '-- CommonTasks
            Result = My.Component.TestComplete.CommonTasks(Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return Result

            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            ' Restores the value captured by saveRegistryKey, replacing the 0 that findContact may
            ' have written during Test.
            restoreRegistryKey()

            ' ------------------------------------------------------ '
            ' -- Suppression des objets créés par l'unité d'assistance (Contact)
            ' ------------------------------------------------------ '
            myMAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)

            ' Rebuilt from the current state, so contacts created after Test ran are also removed.
            oListContact = getListOfNewContact()

            ' Enumerates a copy made with ToList, so deleting items does not disturb enumeration
            ' of the live Items collection.
            For Each myItem In myMAPIFolder.Items.Cast(Of Object)().ToList()
                If TypeOf myItem Is OutlookInterop.ContactItem Then
                    ' Assigned before Exists so that equalItem compares list entries against this
                    ' folder item by CreationTime.
                    oCurrentContact = DirectCast(myItem, OutlookInterop.ContactItem)
                    If oListContact.Exists(AddressOf equalItem) Then
                        ' An open inspector is closed with olDiscard before the delete, dropping
                        ' its unsaved edits.
                        If pioCommon.isInspectorOpened(oCurrentContact.GetInspector) Then
                            oCurrentContact.GetInspector.Close(OutlookInterop.OlInspectorClose.olDiscard)
                        End If
                        pioJalralorManager.deleteJalralorItem(oCurrentContact, Resources)
                    End If
                End If
            Next myItem

            ' Walks the 1-based Inspectors collection from the end because closing one removes it.
            ' For example, with 3 open, closing number 3 leaves 1 and 2 at their indexes.
            For iInspector As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                objInspectors = My.Component.ApplicationManager.Application.Inspectors.Item(iInspector)
                ' Closes new contacts whose inspector is still open after the folder loop, without
                ' saving.
                If TypeOf objInspectors.CurrentItem Is OutlookInterop.ContactItem Then
                    oCurrentContact = DirectCast(objInspectors.CurrentItem, OutlookInterop.ContactItem)
                    If oListContact.Exists(AddressOf equalItem) Then
                        objInspectors.Close(OutlookInterop.OlInspectorClose.olDiscard)
                    End If
                End If
            Next

            ' ------------------------------------------------------ '
            ' -- FinalTasks
            ' ------------------------------------------------------ '

            My.Component.TestComplete.FinalTasks(Resources)

        Catch wappEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim wappEx_sup As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wappEx_sup.ErrorNumber = enuExceptionNumber.AU7x5115_TestComplete_Error

            Trace.TraceError("Error : " & wappEx_sup.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wappEx_sup
        Finally
            myMAPIFolder = Nothing
        End Try

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete() ' Toujours en dernier

    End Function

    ''' <summary>
    ''' Gathers contacts created after dDateInit from two sources: items shown in open inspectors,
    ''' then items of the default Contacts folder. Inspector items are added without a duplicate
    ''' check. Folder items are skipped when an entry with the same CreationTime is already present.
    ''' Returns an empty list when nothing qualifies.
    ''' </summary>
    Private Function getListOfNewContact() As List(Of OutlookInterop.ContactItem)

        Dim oContactList As New List(Of OutlookInterop.ContactItem)
        Dim objInspectors As OutlookInterop.Inspector = Nothing
        Dim Contact As OutlookInterop.ContactItem = Nothing

        Dim Obj As Object = Nothing
        Dim myMAPIFolder As OutlookInterop.MAPIFolder = Nothing

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewContact")
        Try
            ' -- Déplacement des nouveaux contacts crées dans la list oListContact
            For Each objInspectors In My.Component.ApplicationManager.Application.Inspectors
                ' Only inspectors showing a ContactItem are considered; mail and other items are
                ' skipped.
                If TypeOf objInspectors.CurrentItem Is OutlookInterop.ContactItem Then
                    Contact = DirectCast(objInspectors.CurrentItem, OutlookInterop.ContactItem)

                    ' The comparison is strictly later, so a contact created at exactly dDateInit
                    ' is not new.
                    If Contact.CreationTime > dDateInit Then
                        oContactList.Add(DirectCast(objInspectors.CurrentItem, OutlookInterop.ContactItem))
                    End If

                End If
            Next

            myMAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)

            For Each Obj In myMAPIFolder.Items
                If TypeOf Obj Is OutlookInterop.ContactItem Then
                    ' Sets the shared field used by equalItem; after the loop it still holds the
                    ' last contact in the folder.
                    oCurrentContact = DirectCast(Obj, OutlookInterop.ContactItem)

                    ' Two contacts with equal CreationTime are treated as the same item, so an
                    ' inspector entry blocks the folder copy of that contact.
                    If Not oContactList.Exists(AddressOf equalItem) Then
                        If oCurrentContact.CreationTime > dDateInit Then
                            oContactList.Add(oCurrentContact)
                        End If
                    End If

                End If
            Next Obj

        Catch wappEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewContact")
            Throw

        Catch ex As Exception
            Dim wappEx_sup As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewContact de la classe : " & Me.GetType.ToString, ex)
            wappEx_sup.ErrorNumber = enuExceptionNumber.AU7x5115_getListOfNewContact_Error

            Trace.TraceError("Error : " & wappEx_sup.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewContact")
            Throw wappEx_sup
        Finally
            myMAPIFolder = Nothing
        End Try

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewContact")
        Return oContactList

    End Function

    ''' <summary>
    ''' Predicate for List.Find that is true when the contact's business street, city and postal
    ''' code all equal the expected Resources values, ignoring case. Before checking, it sets
    ''' ConfirmAddress to 0 when the registry key exists, and it saves the item. Example: a street
    ''' of "Main St" matches an expected "main st", but a missing city returns false.
    ''' </summary>
    Private Function findContact(ByVal item As OutlookInterop.ContactItem) As Boolean


        Dim rc As RegistryKey = Nothing
        Dim sReg As String = Resources.GetStringValue("Var_RegistryPath_OutlookContact")

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "findContact")


        ' Package Outlook 2010
        '  Forcer l'ouverture de l'onglet Adressee
        rc = Registry.CurrentUser.OpenSubKey(sReg, True)
        ' The value is written only if the key already exists; the key is not created here.
        If rc IsNot Nothing Then
            rc.SetValue("ConfirmAddress", 0, RegistryValueKind.DWord)
            rc.Close()
        End If

        ' Each examined contact is saved, including ones that will not match.
        item.Save()

        ' A missing BusinessAddress, or any of its three parts missing, yields false without any
        ' comparison.
        If item.BusinessAddress IsNot Nothing Then

            If item.BusinessAddressStreet Is Nothing Or item.BusinessAddressCity Is Nothing Or item.BusinessAddressPostalCode Is Nothing Then
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "findContact")
                Return False
            ElseIf item.BusinessAddressStreet.ToLower = Resources.GetStringValue("contact-9_property_address").ToLower And _
                item.BusinessAddressCity.ToLower = Resources.GetStringValue("contact-9_property_city").ToLower And _
                item.BusinessAddressPostalCode.ToLower = Resources.GetStringValue("contact-9_property_zipcode").ToLower Then

                Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "findContact")
                Return True
            Else
                Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "findContact")
                Return False
            End If
        Else
            Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "findContact")
            Return False

        End If
    End Function

    ''' <summary>
    ''' Matches by CreationTime alone against oCurrentContact, so callers must set that field first.
    ''' Two different contacts created at the same instant compare equal.
    ''' </summary>
    Private Function equalItem(ByVal item As OutlookInterop.ContactItem) As Boolean
        If item.CreationTime = oCurrentContact.CreationTime Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Predicate form of isInspectorOpened, used with List.Find in Test.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As OutlookInterop.ContactItem) As Boolean
        If pioCommon.isInspectorOpened(item.GetInspector) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies the existing ConfirmAddress value into pioUserParameters.confirmAddress. When the key
    ''' or the value is absent, nothing is written, so confirmAddress keeps its earlier value and
    ''' restoreRegistryKey acts on that.
    ''' </summary>
    Private Sub saveRegistryKey()

        Dim rc As RegistryKey = Nothing
        Dim sReg As String = Resources.GetStringValue("Var_RegistryPath_OutlookContact")

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "saveRegistryKey")

        rc = Registry.CurrentUser.OpenSubKey(sReg, True)

        If rc IsNot Nothing Then
            If rc.GetValue("ConfirmAddress") IsNot Nothing Then
                pioUserParameters.confirmAddress = CInt(rc.GetValue("ConfirmAddress"))
            End If
            rc.Close()
        End If

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "saveRegistryKey")
    End Sub

    ''' <summary>
    ''' Puts ConfirmAddress back as saved. A confirmAddress other than -1 is written as a DWORD,
    ''' creating the key if needed, while -1 removes the value when present. Example: a saved 1 is
    ''' rewritten as 1 after findContact set it to 0, while -1 leaves no ConfirmAddress value
    ''' behind.
    ''' </summary>
    Private Sub restoreRegistryKey()

        Dim rc As RegistryKey = Nothing
        Dim sReg As String = Resources.GetStringValue("Var_RegistryPath_OutlookContact")

        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "restoreRegistryKey")
        If pioUserParameters.confirmAddress <> -1 Then
            rc = Registry.CurrentUser.OpenSubKey(sReg, True)

            If rc Is Nothing Then
                ' The key returned by CreateSubKey is closed at once and then reopened writable,
                ' so SetValue below has an open key.
                Registry.CurrentUser.CreateSubKey(sReg).Close()
                rc = Registry.CurrentUser.OpenSubKey(sReg, True)
            End If
            rc.SetValue("ConfirmAddress", pioUserParameters.confirmAddress, RegistryValueKind.DWord)
            rc.Close()
        Else
            rc = Registry.CurrentUser.OpenSubKey(sReg, True)

            If rc IsNot Nothing Then
                If rc.GetValue("ConfirmAddress") IsNot Nothing Then
                    rc.DeleteValue("ConfirmAddress")
                End If
                rc.Close()
            End If
        End If
        Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "restoreRegistryKey")
    End Sub

#End Region


End Class
