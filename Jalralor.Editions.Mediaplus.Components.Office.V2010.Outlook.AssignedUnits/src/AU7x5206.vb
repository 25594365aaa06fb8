' Runs one Outlook exercise through its lifecycle phases. PreInit checks the application and
' dialogs, records whether the session is online, saves user settings and opens the inbox
' explorer. Init copies a resource file, builds the working folder and its items, and recreates an
' inbox subfolder whose EntryID it keeps. InitComplete empties the folder and, when online,
' removes matching rules and takes a snapshot of the remaining rule names. Test scores 100 when at
' least one rule moves mail into that subfolder on a matching text, and 0 otherwise or when
' offline. TestComplete removes rules absent from the snapshot, deletes the subfolder found by its
' EntryID and restores the saved settings.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports AssignedUnit = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports OutlookInterop = Microsoft.Office.Interop.Outlook

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Each lifecycle method handles errors the same way. A WindowsApplicationException is rethrown
''' unchanged after the trace is closed. Any other exception is logged and wrapped in a new
''' WindowsApplicationException that carries that phase's number from enuExceptionNumber.
''' </summary>
Friend Class AU7x5206
    Inherits AssignedUnitModel


#Region "Enumerations"

    ''' <summary>
    ''' Records whether the Exchange session could be used. PreInit sets it, and InitComplete and
    ''' the nested ResourceManager read it.
    ''' </summary>
    Friend Enum enuConnectionType
        OnLine
        Offline
    End Enum

#End Region

#Region "Exceptions"

    ''' <summary>
    ''' Only the first member has an explicit value and each later one counts up by one, so
    ''' Init_Error is 2224310 and TestComplete_Error is 2224314.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5206_PreInit_Error = 2224309
        AU7x5206_Init_Error
        AU7x5206_InitComplete_Error
        AU7x5206_PreTest_Error
        AU7x5206_Test_Error
        AU7x5206_TestComplete_Error
    End Enum

#End Region

#Region "Declaration of variables"

    'Variables prives

    Dim pioUserParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates, fetches and fills the working folder in Init, and deletes folders in Init and
    ''' TestComplete.
    ''' </summary>
    Dim pioJalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Opens the explorer, shows and empties folders, and finds a subfolder by name, for PreInit,
    ''' Init, InitComplete and PreTest.
    ''' </summary>
    Dim pioCommon As New Tools.Common
    Dim pioDialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Folder that getJalralorFolder returns in Init; it receives the created items and is the
    ''' folder displayed at the end of Init.
    ''' </summary>
    Dim oJalralorFolder As OutlookInterop.MAPIFolder = Nothing

    ''' <summary>
    ''' EntryID of the inbox subfolder recreated in Init. TestComplete uses it to reach that exact
    ''' folder again rather than searching by name.
    ''' </summary>
    Dim pisFolderId As String

    'Récupérer l'état des règles juste apres l'opération initcomplete
    Private tListInitRules As List(Of String)

    ''' <summary>
    ''' Holds the rule name that deleteRules is checking. findInitRule is passed as a Predicate(Of
    ''' String) and cannot take an extra argument, so it reads the name from here.
    ''' </summary>
    Private sNameRule As String


    'Variables prives

    Private pieStateConnection As enuConnectionType

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths. It supplies the source path and the personal destination path in Init, and
    ''' it is handed to item creation and to folder emptying.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
        Get
            Return pioPaths
        End Get
    End Property

#End Region

#Region "Methods"

#Region "Lifecycle"

    ''' <summary>
    ''' Steps run in a fixed order: validity and dialog checks, capture of user settings, common
    ''' tasks, connection state, saving the settings, opening the inbox explorer maximized, then
    ''' final tasks.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            '----------------------
            'Verifie que l'applicatiion est OK
            'Verifie que toutes les boites de dialogues sont bien fermees
            '----------------------
            Dim oReadyState As AssignedUnit.ReadyState
            ' Each check hands its non-Ok state back to the caller at once, so the later steps run
            ' only when the application and its dialogs are in order.
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If


            '----------------------
            'Recuperer les parametres utilisateur
            'Si Recherche en-tete fenetre apparait a l'ouverture de contact
            'Si taille d'onglet active
            'Si mode quick contact apparait
            'Si le sélecteur de dossiers dans outlook est visible
            'Enregistre ces parametres dans une zone de memoire
            'Par defaut, lorsque le module s'ouvre, ces parametres sont forces selon la configuration du labo 
            '----------------------
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            oReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            'Récupération de l'etat de la connexion
            'Déconnecter si setup
            If My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = Microsoft.Office.Interop.Outlook.OlExchangeConnectionMode.olOffline Or _
            My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = Microsoft.Office.Interop.Outlook.OlExchangeConnectionMode.olCachedOffline Or _
            My.Component.ApplicationManager.Application.Session.Accounts.Count = 0 Then
                ' Offline, cached offline, or no account at all count as Offline. The state goes
                ' to the resource manager, where it selects the query text, and to the field read
                ' by InitComplete. Test and TestComplete check the live session again instead.
                CType(pioResources, ResourceManager).ConnectionType = enuConnectionType.Offline
                pieStateConnection = enuConnectionType.Offline
            Else
                CType(pioResources, ResourceManager).ConnectionType = enuConnectionType.OnLine
                pieStateConnection = enuConnectionType.OnLine
            End If

            '----------------------
            'Sauvegarder quelques parametres pour etre sur que le labo
            'a un environnement correct a son debut
            '----------------------
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            '----------------------
            'Lance l'explorateur outlook si ce n'est pas deja fait
            '----------------------
            pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized, Resources)

            '----------------------
            'Verifie que toutes les boites de dialogues sont bien fermees
            '----------------------
            My.Component.PreInit.FinalTasks(Resources)

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim ePersEx As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString), ex)
            ePersEx.ErrorNumber = enuExceptionNumber.AU7x5206_PreInit_Error
            Trace.TraceError("Error : " & ePersEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ePersEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when no check returned early; the base class supplies the final ready
        ' state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Prepares the exercise material: the resource file copy, the working folder with its items,
    ''' and a freshly created inbox subfolder whose ID is kept for TestComplete.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim foldType As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFolderInfos, oOtherFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Try
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The resource file named by File_SourceName_1 is copied from the source path into the
            ' personal path under the name given by File_DestinationName_1.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' The working folder is created under the inbox first, then fetched back so its items
            ' can be created inside it.
            pioJalralorManager.createJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, Resources)

            oJalralorFolder = pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, Resources)
            pioJalralorManager.createJalralorItems(oJalralorFolder, Resources, Paths)

            '############################
            'Supprimer le query le cas echeant
            For Each foldType In My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox).Folders
                ' Any existing inbox subfolder whose name equals var_folder_name, compared without
                ' regard to case, is removed before the Add below, so each run starts with a new
                ' subfolder.
                If foldType.Name.ToLower = Resources.GetStringValue("var_folder_name").ToLower Then
                    pioJalralorManager.deleteJalralorItem(foldType, Resources)
                End If
            Next

            foldType = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox).Folders.Add(Resources.GetStringValue("var_folder_name"))

            ' Kept so TestComplete can reach this subfolder by ID even if its name has changed in
            ' the meantime.
            pisFolderId = foldType.EntryID

            pioCommon.displayFolder(oJalralorFolder)

            My.Component.Init.FinalTasks(Resources)

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim ePersEx As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            ePersEx.ErrorNumber = enuExceptionNumber.AU7x5206_Init_Error
            Trace.TraceError("Error : " & ePersEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ePersEx
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oOtherFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Clears the working folder, then records which rules already exist, so that TestComplete can
    ''' later tell them apart from rules created during the exercise.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim myControl As Microsoft.Office.Core.CommandBarControl = Nothing
        Dim oRulesList As New List(Of OutlookInterop.Rule)
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            pioCommon.emptyTheFolder(Resources, Paths)

            '##########################
            'L'ensemble des taches de l'initialisation du module
            'doivent être alors supprimees

            tListInitRules = New List(Of String)

            ' Uses the connection state recorded in PreInit, not the live session. When that state
            ' is Offline the snapshot stays empty, and a later deleteRules call then finds no rule
            ' to keep.
            If pieStateConnection = enuConnectionType.OnLine Then
                ' Matching rules are removed first, so the snapshot taken next holds only the
                ' other rules. TestComplete later keeps exactly those rules and removes the rest.
                deleteJALRALORRules(My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules)

                For Each oRule As OutlookInterop.Rule In My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules
                    tListInitRules.Add(oRule.Name)
                Next
            End If

            '##########################

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim ePersEx As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            ePersEx.ErrorNumber = enuExceptionNumber.AU7x5206_InitComplete_Error
            Trace.TraceError("Error : " & ePersEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ePersEx
        Finally
            myControl = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks dialogs and the explorer, brings the application forward, and confirms that the inbox
    ''' subfolder exists before the test can start.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim myFolder As OutlookInterop.MAPIFolder = Nothing
        Dim MapiFolder As OutlookInterop.MAPIFolder
        Dim mailItem As OutlookInterop.MailItem = Nothing

        MapiFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            '----------------------
            'Verifie qu il n' y a aucune boite de dialogue ouverte
            '----------------------
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            '----------------------
            'Verifie que l'explorateur est lancé et actif
            '----------------------
            oReadyState = My.Component.PreTest.hasExplorer(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            '----------------------
            'Active l'explorateur outlook si ce n'est pas deja fait
            '----------------------
            My.Component.ApplicationManager.Activate(False)

            '----------------------
            'Verifie que le dossier "JALRALOR" existe (pas de dialogue ouvert)
            '----------------------
            MapiFolder = pioCommon.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_folder_name"))
            oReadyState = My.Component.PreTest.JalralorFolderExists(MapiFolder, Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If


        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim ePersEx As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString), ex)
            ePersEx.ErrorNumber = enuExceptionNumber.AU7x5206_PreTest_Error
            Trace.TraceError("Error : " & ePersEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ePersEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced before any check, so the caller gets a fresh Result even when an
        ' exception follows.
        result = New Interfaces.AssignedUnit.Result
        Try
            'Si connexion erreur

            If My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = Microsoft.Office.Interop.Outlook.OlExchangeConnectionMode.olOffline Or _
            My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = Microsoft.Office.Interop.Outlook.OlExchangeConnectionMode.olCachedOffline Or _
            My.Component.ApplicationManager.Application.Session.Accounts.Count = 0 Then
                ' An offline session, or one with no account, scores 0 with the not-connected
                ' message but still reports Ok, so the run goes on.
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NotConnection")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim oRulesList As List(Of OutlookInterop.Rule)


            ' Only rules that isJALRALORRule accepts are counted, and one is enough to pass.
            oRulesList = getListJALRALORRules(My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules)


            ' Example: three rules, none of them moving mail into the subfolder, give Count 0 and
            ' a score of 0. One matching rule among them gives a score of 100.
            If oRulesList.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '################



            result.Score = 100
            'Afficher le message "Bravo"
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim ePersEx As New WindowsApplicationException(("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString), ex)
            ePersEx.ErrorNumber = enuExceptionNumber.AU7x5206_Test_Error
            Trace.TraceError("Error : " & ePersEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ePersEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after the test: rules created during the exercise, the subfolder from Init and the
    ''' user settings changed in PreInit.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            '----------------------
            'Verifie que toutes les boites de dialogues sont bien fermees
            '----------------------
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If


            ' The negated conditions joined by And are the exact complement of the Or test in
            ' PreInit and Test, so rules are cleaned up only when the session is live at this
            ' moment.
            If Not My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = Microsoft.Office.Interop.Outlook.OlExchangeConnectionMode.olOffline And _
              Not My.Component.ApplicationManager.Application.Session.ExchangeConnectionMode = Microsoft.Office.Interop.Outlook.OlExchangeConnectionMode.olCachedOffline And _
              Not My.Component.ApplicationManager.Application.Session.Accounts.Count = 0 Then
                ' deleteRules reads tListInitRules, so InitComplete must have run before this
                ' point.
                deleteRules()
            End If

            Dim myFolder As OutlookInterop.MAPIFolder

            myFolder = Nothing
            Try
                ' A COMException from the lookup is treated as no folder, and the deletion below
                ' is then skipped.
                myFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(pisFolderId)
            Catch exFolder As System.Runtime.InteropServices.COMException
                myFolder = Nothing
            End Try

            If Not myFolder Is Nothing Then

                myFolder.Name = "JALRALOR"
                pioJalralorManager.deleteJalralorItem(myFolder, Resources)

            End If

            '----------------------
            'Restaure les parametres utilisateur qui ont ete changes 
            'au debut pour etre sur que le labo commence dans un environnement correct
            '----------------------
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            '----------------------
            'Verifie que toutes les boites de dialogues sont bien fermees
            'si ce n'est pas deja fait
            '----------------------
            My.Component.TestComplete.FinalTasks(Resources)

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim ePersEx As New WindowsApplicationException(("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString), ex)
            ePersEx.ErrorNumber = enuExceptionNumber.AU7x5206_TestComplete_Error
            Trace.TraceError("Error : " & ePersEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ePersEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Functions"

    ''' <summary>
    ''' Collects the matching rules into a separate list before removing them by name, so the Rules
    ''' collection is not changed while it is being walked. The store is saved after each removal,
    ''' without a progress display.
    ''' </summary>
    Private Sub deleteJALRALORRules(ByVal oRules As Microsoft.Office.Interop.Outlook.Rules)
        TraceHelp.DebutTrace(Me.GetType.ToString, "deleteJALRALORRules")

        Dim oRulesList As List(Of OutlookInterop.Rule) = getListJALRALORRules(oRules)

        For Each orule As OutlookInterop.Rule In oRulesList
            oRules.Remove(orule.Name)
            oRules.Save(False)
        Next

        TraceHelp.FinTrace(Me.GetType.ToString, "deleteJALRALORRules")
    End Sub

    ''' <summary>
    ''' Walks every rule in the collection and keeps the ones isJALRALORRule accepts; an empty
    ''' collection gives an empty list.
    ''' </summary>
    Private Function getListJALRALORRules(ByVal oRules As Microsoft.Office.Interop.Outlook.Rules) As List(Of Microsoft.Office.Interop.Outlook.Rule)
        Dim oRulesList As New List(Of OutlookInterop.Rule)
        Dim orule As OutlookInterop.Rule = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "getListJALRALORRules")

        For Each orule In oRules
            If isJALRALORRule(orule) Then
                oRulesList.Add(orule)
            End If
        Next

        TraceHelp.FinTrace(Me.GetType.ToString, "getListJALRALORRules")
        Return oRulesList
    End Function

    ''' <summary>
    ''' A rule matches when its move-to-folder action targets a folder named exactly var_folder_name
    ''' (case-sensitive). The first text of its BodyOrSubject or Body condition must also equal
    ''' var_searchcriteria, ignoring case. Example: with var_searchcriteria "Report", BodyOrSubject
    ''' text {"report", "x"} matches, but {"x", "report"} does not, because only index 0 is
    ''' compared.
    ''' </summary>
    Private Function isJALRALORRule(ByVal orule As OutlookInterop.Rule) As Boolean
        Dim pbRes As Boolean = False
        TraceHelp.DebutTrace(Me.GetType.ToString, "isJALRALORRule")

        ' A rule without a move-to-folder target is rejected here before its name is read.
        If Not orule.Actions.MoveToFolder.Folder Is Nothing AndAlso _
        orule.Actions.MoveToFolder.Folder.Name = Resources.GetStringValue("var_folder_name") Then
            ' The Nothing and Length checks keep an empty condition text from failing on index 0.
            If Not orule.Conditions.BodyOrSubject.Text Is Nothing AndAlso _
            CType(orule.Conditions.BodyOrSubject.Text, String()).Length > 0 AndAlso _
            CType(orule.Conditions.BodyOrSubject.Text, String())(0).ToLower = Resources.GetStringValue("var_searchcriteria").ToLower Then
                pbRes = True
            End If

            If Not orule.Conditions.Body.Text Is Nothing AndAlso _
            CType(orule.Conditions.Body.Text, String()).Length > 0 AndAlso _
            CType(orule.Conditions.Body.Text, String())(0).ToLower = Resources.GetStringValue("var_searchcriteria").ToLower Then
                pbRes = True
            End If
        End If

        TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORRule")
        Return pbRes
    End Function

    ''' <summary>
    ''' Removes each rule in the default store whose name is not in the snapshot taken by
    ''' InitComplete. Example: snapshot {"A", "B"} and current rules {"A", "B", "C"} remove only C.
    ''' The names are copied first so removals do not disturb the loop, and the store is saved after
    ''' each removal.
    ''' </summary>
    Private Sub deleteRules()
        Dim oRules As OutlookInterop.Rules
        Dim oRulesListName As New List(Of String)
        TraceHelp.DebutTrace(Me.GetType.ToString, "deleteRules")

        oRules = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules

        For Each orule As OutlookInterop.Rule In oRules
            oRulesListName.Add(orule.Name)
        Next

        For Each sRuleName As String In oRulesListName

            sNameRule = sRuleName

            ' Exists calls findInitRule for each snapshot name and compares it with sNameRule,
            ' which is set just above. The comparison is case-sensitive.
            If Not tListInitRules.Exists(AddressOf findInitRule) Then
                oRules.Remove(sNameRule)
                oRules.Save(False)
            End If

        Next

        TraceHelp.FinTrace(Me.GetType.ToString, "deleteRules")
    End Sub

    ''' <summary>
    ''' Predicate for List.Exists; returns True only when the given name equals the current
    ''' sNameRule exactly.
    ''' </summary>
    Public Function findInitRule(ByVal pisNameRule As String) As Boolean
        If pisNameRule = sNameRule Then
            Return True
        End If

        Return False
    End Function

#End Region

#End Region

#Region "Ressources manager"

    ''' <summary>
    ''' Builds the nested ResourceManager keyed by the runtime type's name. PreInit casts
    ''' pioResources to this nested type, so it depends on this method having run first.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

    ''' <summary>
    ''' Extends the base resource manager with the connection state, so that HtmlQuery can choose
    ''' the text shown to the user.
    ''' </summary>
    Public Shadows Class ResourceManager
        Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager
        ''' <summary>
        ''' Separate from the outer class's field of the same name; PreInit writes to both.
        ''' </summary>
        Private pieStateConnection As enuConnectionType

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' Offline selects Html_Query_NotConnection. OnLine selects Html_Query, and OnLine is also
        ''' the default enum value before PreInit sets the state.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                If ConnectionType = enuConnectionType.Offline Then
                    Return GetStringValue("Html_Query_NotConnection")
                Else
                    Return GetStringValue("Html_Query")
                End If
            End Get
        End Property

        Public Property ConnectionType() As enuConnectionType
            Get
                Return pieStateConnection
            End Get
            Set(ByVal value As enuConnectionType)
                pieStateConnection = value
            End Set
        End Property
    End Class

#End Region

End Class
