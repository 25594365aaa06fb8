' Runs one Outlook Contacts exercise through the lifecycle inherited from AssignedUnitModel,
' always in the order PreInit, Init, InitComplete, PreTest, Test, TestComplete. The early phases
' check the environment, save the user's settings, build the working subfolder under Contacts and
' reset the configured contacts view. PreTest stops scoring until the folder, view, categories and
' tagged contacts are as expected. Test scores a temporary copy of the folder's current view.
' State passes between phases through the saved UserParameters and three flags set in Init and
' read in TestComplete. Each phase, and hasFieldCategory, wraps unexpected errors in a
' WindowsApplicationException with its own error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports MsOutlook = Microsoft.Office.Interop.Outlook
Imports MsOffice = Microsoft.Office.Core
Imports PluginBase = Jalralor.Editions.Mediaplus.Client.Plugin.Base


''' <summary>
''' Contacts exercise. Init creates the Jalralor subfolder, its items and any missing
''' categories. PreTest checks the previous exercise. Test scores whether the category column is
''' gone. TestComplete restores the user's settings, categories and view.
''' </summary>
Friend Class AU7x5411
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete, so
    ''' this one instance must live across all phases of the exercise.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    ''' <summary>
    ''' Used by Init, InitComplete, PreTest and Test to create or look up the subfolder under the
    ''' default Contacts folder, and to find tagged contacts in it.
    ''' </summary>
    Private pioJalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Opens the maximized Contacts explorer in PreInit, displays the subfolder in Init and runs
    ''' the command bar control found in InitComplete.
    ''' </summary>
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New DialogBox

    '22/07/2011 - Jalralor.JFZR9087_Outlook - Changement des catégories
    'On rajoute 3 catégories "jalralor"
    Private bAddCategory1 As Boolean = False
    ''' <summary>
    ''' Like the first flag, these start False and become True only in Init, when category_name_2 or
    ''' category_name_3 is missing and gets added. TestComplete removes only flagged categories, so
    ''' any the user already had are kept.
    ''' </summary>
    Private bAddCategory2 As Boolean = False
    Private bAddCategory3 As Boolean = False

#Region "✔ ENUM PRIVEES"
    ''' <summary>
    ''' One error number per phase, consecutive from 2224511 to 2224517. Each is set as the
    ''' ErrorNumber of the wrapping exception, so the caller can tell which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5411_PreInit_Error = 2224511
        AU7x5411_Init_Error = 2224512
        AU7x5411_InitComplete_Error = 2224513
        AU7x5411_PreTest_Error = 2224514
        AU7x5411_Test_Error = 2224515
        AU7x5411_TestComplete_Error = 2224516
        AU7x5411_hasFieldCategory_Error = 2224517
    End Enum
#End Region


#Region "✔ PROPRIETES VIRTUELLES"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "⊕ PropertyGet : Paths"
    ''' <summary>
    ''' Shadows hides the base member: a call made through a base-type reference reaches the base
    ''' property, not this one. Init reads SourceFilePath and FullPersonalPath from it and passes it
    ''' whole to createJalralorItems.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region


#Region "✔ METHODES VIRTUELLES"

#Region "✝ PreInit"
    ''' <summary>
    ''' Each check returns its non-Ok ReadyState at once. The user's settings are saved only after
    ''' all checks pass, so a refused start leaves nothing for TestComplete to restore.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            'Check The Application
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' The application check comes first; the dialog box check and the common tasks run
            ' only for a valid application.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            'Check The DialogBox is closed
            result = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            '----------------------------------------
            'Quick search for finding the DialogBox
            '----------------------------------------
            My.Component.PreInit.QuickSearchDialogBox(Me.pioUserParameters, Me.Resources)

            '--------------------------------------------------
            'Prétests spécifiques à l'application / système
            '--------------------------------------------------
            result = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' When the common tasks fail, the method returns before SaveParamUser or
            ' displayExplorer, so Outlook's window and the user's settings stay as they were.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result


            'Sauvegarde les paramètres de l'utilisateur
            My.Component.PreInit.SaveParamUser(Me.pioUserParameters, Me.Resources)

            'create the Jalralor Explorer
            pioCommon.displayExplorer(MsOutlook.OlDefaultFolders.olFolderContacts, MsOutlook.OlWindowState.olMaximized, Me.Resources)

            '-----------------------------------------------
            'Tâches tardives dans le temps par juste avant 
            'PreInit()
            '-----------------------------------------------
            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch oAppExcept As WindowsApplicationException
            'Dans le cas d'une exception « WindowsApplicationException », retour de l'erreur au client
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' A bare Throw rethrows the same object with its stack, so the error number set by the
            ' helper that raised it reaches the client unchanged.
            Throw
        Catch ex As Exception
            'Gestion des exceptions inattendues
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Any other exception is wrapped with the original as inner exception and tagged with
            ' the PreInit number before it is logged and thrown.
            oException.ErrorNumber = enuExceptionNumber.AU7x5411_PreInit_Error

            Trace.TraceError("Error : " & _
                oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base result is returned only on the success path; every failure path above either
        ' returns early or throws.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "✝ Init"
    ''' <summary>
    ''' Init creates the subfolder before looking it up, so the lookup finds it. Missing categories
    ''' are added before the items are created, and the folder is shown only after its items exist.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oJalralorFolder As MsOutlook.MAPIFolder = Nothing
        Dim colfInfos As PluginBase.Component.FileInfos
        Dim finfosparam1 As PluginBase.Component.FolderInfos
        Dim finfosparam2 As PluginBase.Component.FolderInfos

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            finfosparam1 = New PluginBase.Component.FolderInfos
            finfosparam1.SourceFolder = Me.Paths.SourceFilePath
            finfosparam1.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources) 'Dirname

            '#########################################################
            '### Création du dossier "Jalralor" dans le ContactFolder   ###
            '#########################################################
            Me.pioJalralorManager.createJalralorFolder(MsOutlook.OlDefaultFolders.olFolderContacts, Me.Resources)


            '#########################################################
            '### Récupération du dossier "Jalralor" dans le ContactFolder ###
            '#########################################################
            oJalralorFolder = Me.pioJalralorManager.getJalralorFolder(MsOutlook.OlDefaultFolders.olFolderContacts, Me.Resources)

            '-------------------------------
            '22/07/2011
            'Modification des catégories
            ' 1 - Sélectionner les catégories suivantes
            For iCntCateg As Integer = 1 To 3
                ' Checks category_name_1 to category_name_3 in turn, treating Nothing from the
                ' lookup by name as absent. If only category_name_2 already exists, the flags end
                ' as True, False, True and two categories are added.
                If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories(Me.Resources.GetStringValue("category_name_" & iCntCateg.ToString)) Is Nothing Then
                    Select Case iCntCateg
                        Case 1
                            bAddCategory1 = True
                        Case 2
                            bAddCategory2 = True
                        Case 3
                            bAddCategory3 = True
                    End Select

                    ' The flag is set before the Add call, so if Add throws, the flag is already
                    ' True. TestComplete still checks that the category exists before it removes
                    ' it.
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Add(Me.Resources.GetStringValue("category_name_" & iCntCateg.ToString))
                End If
            Next iCntCateg

            '################################################
            '### Création des items dans le dossier "Jalralor" ###
            '################################################
            Me.pioJalralorManager.createJalralorItems(oJalralorFolder, Me.Resources, Me.Paths)

            ' Sets the folder's ShowAsOutlookAB property to True after its items are created,
            ' which lists the folder as an address book in Outlook.
            oJalralorFolder.ShowAsOutlookAB = True

            pioCommon.displayFolder(oJalralorFolder)

            'Tâches tardives dans le temps par juste avant l'init
            My.Component.Init.FinalTasks(Me.Resources)

        Catch oAppExcept As WindowsApplicationException
            'Dans le cas d'une exception « WindowsApplicationException », retour de l'erreur au client
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            'Gestion des exceptions inattendues
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU7x5411_Init_Error

            Trace.TraceError("Error : " & _
                oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oException
        Finally
            ' Runs on every exit, including the rethrows, and only clears the local references.
            finfosparam1 = Nothing
            colfInfos = Nothing
            finfosparam2 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "✝ InitComplete"
    ''' <summary>
    ''' Resets and saves the view named by category_viewname on the default Contacts folder, applies
    ''' it to the active explorer, and then sets up grouping and the folder selection.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oView As MsOutlook.View = Nothing
        Dim oJalralorFolder As MsOutlook.MAPIFolder = Nothing
        Dim oField As MsOutlook.ViewField = Nothing
        Dim IVComRef As MsOffice.CommandBarControl = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            '#2) Sauvegarde de la vue dans les contacts
            oView = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderContacts).Views(Me.Resources.GetStringValue("category_viewname"))
            ' Reset followed by Save returns the named view to its default layout and stores that
            ' layout before the view is applied. TestComplete repeats this pair to undo whatever
            ' the candidate did to the view.
            DirectCast(oView, MsOutlook.TableView).Reset()
            DirectCast(oView, MsOutlook.TableView).Save()

            '#3) Ajout de la vue dans les Explorateurs
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentView = oView
            ' The explorer's CurrentView is cast back to TableView so Apply can be called on it;
            ' this cast assumes the named view is a table view.
            DirectCast(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentView, MsOutlook.TableView).Apply()

            oJalralorFolder = Me.pioJalralorManager.getJalralorFolder(MsOutlook.OlDefaultFolders.olFolderContacts, Me.Resources)

            '#4) On ouvre le menu déroulant en code
            ' - On lance alors la vue de la liste
            IVComRef = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 7620)
            ' FindControl looks the control up by ID. The control is run only when the lookup
            ' finds it, so a command bar without it is skipped silently.
            If IVComRef Is Nothing = False Then pioCommon.executeControl(IVComRef)

            '#5) On affiche la nouvelle vue
            DirectCast(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentView, MsOutlook.TableView).ShowItemsInGroups = True

            '#6) On sélectionne la boîte de réception puis le dossier Jalralor
            My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderInbox))
            ' The Jalralor folder is selected last, so it is the folder shown when
            ' InitComplete ends.
            My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(oJalralorFolder)

        Catch oAppExcept As WindowsApplicationException
            'Dans le cas d'une exception « WindowsApplicationException », retour de l'erreur au client
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            'Gestion des exceptions inattendues
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU7x5411_InitComplete_Error

            Trace.TraceError("Error : " & _
                oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "✝ PreTest"
    ''' <summary>
    ''' Checks run in a fixed order and the first non-Ok ReadyState is returned. The last check
    ''' sends back a warning and asks the client to show it and start again.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oJalralorFolder As MsOutlook.MAPIFolder = Nothing
        Dim ofoundcontact As MsOutlook.ContactItem = Nothing
        Dim msgbox As New MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            '-----------------------------
            'Prétests communs à tous les ACs
            '-----------------------------
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            '-------------------------------------------------
            'Vérifications liées à la présence de l'explorateur
            '-------------------------------------------------
            oReadyState = My.Component.PreTest.hasExplorer(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            'Positionnement du focus sur Outlook
            My.Component.ApplicationManager.Activate(False)

            'Vérification de l'existence du dossier JALRALOR
            oJalralorFolder = Me.pioJalralorManager.getJalralorFolder(MsOutlook.OlDefaultFolders.olFolderContacts, Me.Resources)

            ' Checks the result of the lookup, so the checks after this one only run when the
            ' subfolder was found.
            oReadyState = My.Component.PreTest.JalralorFolderExists(oJalralorFolder, Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            'Vois si le dossier jalralor est développé
            oReadyState = My.Component.PreTest.isJalralorFolderActive(oJalralorFolder, Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            ' (22/01/2014) : Test 3490 : Adaptation test pour ajout de vue
            oReadyState = My.Component.PreTest.isCurrentViewActive(Me.Resources.GetStringValue("category_viewname"), oJalralorFolder, Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            ' The item count is checked before the contact loop, so each tagged lookup below runs
            ' against a folder with the expected number of items.
            oReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(oJalralorFolder, Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            ' (06/09/2011) : Test 3011 : Vérifier la présence des catégories JALRALOR sur le poste du candidat De façon à ce qu'il ait déjà démarré Outlook
            For iCntCateg As Integer = 1 To 3
                ' Each of the three categories that Init may have added must still exist. The
                ' first one missing ends PreTest with that check's ReadyState.
                oReadyState = My.Component.PreTest.hasStillCategory(Me.Resources.GetStringValue("category_name_" & iCntCateg.ToString), Me.Resources)
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState
            Next

            'vérifie si l'utilisateur a exécuté l'exercice précédent
            For iContact As Int32 = 9 To 16
                ' Looks up eight contacts, tagged contact_9 through contact_16, inside the
                ' subfolder.
                ofoundcontact = pioJalralorManager.getObjectTaggedFromFolder("contact_" & iContact.ToString, oJalralorFolder)
                ' A missing contact comes back as Nothing from the lookup and is not checked.
                If ofoundcontact IsNot Nothing AndAlso My.Component.PreTest.isCorrectContact(ofoundcontact, Me.Resources, True) = False Then
                    ' The warning uses General_Message_D with an OK button and a warning icon, and
                    ' is built only for the first contact that fails the check.
                    With msgbox
                        .Message = Me.Resources.GetStringValue("General_Message_D")
                        .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = Windows.Forms.MessageBoxButtons.OK
                        .Icon = Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    ' Returns at the first wrong contact, so later contacts in the range are not
                    ' checked.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgbox)
                End If
            Next

        Catch oAppExcept As WindowsApplicationException
            'Dans le cas d'une exception « WindowsApplicationException », retour de l'erreur au client
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            'Gestion des exceptions inattendues
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU7x5411_PreTest_Error
            Trace.TraceError("Error : " & _
                oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' The base PreTest is reached only when every check passed and no contact failed.
        Return MyBase.PreTest()
    End Function
#End Region

#Region "✝ Test"
    ''' <summary>
    ''' Scoring is all or nothing: 0 when the category column is still in the view, 100 when it is
    ''' gone. Both outcomes return Ok, so the score alone carries the verdict.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim FieldPresence As Boolean
        Dim oJalralorFolder As MsOutlook.MAPIFolder = Nothing
        Dim oView As MsOutlook.View = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' A fresh Result is assigned before the Try, so the caller never gets back the instance it
        ' passed in, even when an exception follows.
        result = New AssignedUnit.Result

        Try
            'Existence du champ catégorie
            oJalralorFolder = Me.pioJalralorManager.getJalralorFolder(MsOutlook.OlDefaultFolders.olFolderContacts, Me.Resources)

            oView = oJalralorFolder.CurrentView

            ' 2) create a custom table view based on the current table view

            Dim oTableView As MsOutlook.TableView
            ' Inspects a copy of the folder's current view, saved for this folder and this user
            ' only, rather than the live view. The copy is deleted right after the check, so the
            ' candidate's view is left as it was.
            oTableView = oJalralorFolder.CurrentView.Copy("JALRALORView", MsOutlook.OlViewSaveOption.olViewSaveOptionThisFolderOnlyMe)

            ' Whatever hasFieldCategory returns is stored before the copy is deleted, so deleting
            ' the copy does not affect the result.
            FieldPresence = hasFieldCategory(oTableView)

            ' (22/01/2014) : Test 3490 : Adaptation test pour ajout de vue
            oTableView.Delete()


            ' Field still present means the candidate did not remove the category column; the
            ' Html_Response_A message explains this to them.
            If FieldPresence = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Reached only when no column label matched, which includes a view with no columns
                ' at all.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If


        Catch oAppExcept As WindowsApplicationException
            'Dans le cas d'une exception « WindowsApplicationException », retour de l'erreur au client
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            'Gestion des exceptions inattendues
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU7x5411_Test_Error
            Trace.TraceError("Error : " & _
                oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
        ' Reached only on the success branch, since the failure branch returns earlier.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "✝ TestComplete"
    ''' <summary>
    ''' Runs the common tasks, restores the saved user settings, removes the categories that Init
    ''' added and resets the contacts view. Finishing tasks run last.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oLink As MsOutlook.Inspector = Nothing
        Dim oJalralorFolder As MsOutlook.MAPIFolder = Nothing
        Dim oView2 As MsOutlook.View = Nothing
        Dim oReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            '-----------------------------
            'Tâches communes à tous les ACs
            '-----------------------------
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok result from the common tasks returns before anything is restored, so the
            ' settings, categories and view stay as the candidate left them.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

            My.Component.TestComplete.RestoreParamUser(Me.pioUserParameters, Me.Resources)

            '22/07/2011 - Jalralor.JFZR9087_Outlook - Changement des catégories
            'On enlève les catégories "jalralor"
            If bAddCategory1 = True Then
                ' Removes a category only when Init flagged it as added and it still exists, so a
                ' category the candidate deleted does not make Remove fail.
                If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories(Me.Resources.GetStringValue("category_name_1")) Is Nothing = False Then My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Me.Resources.GetStringValue("category_name_1"))
            End If
            If bAddCategory2 = True Then
                If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories(Me.Resources.GetStringValue("category_name_2")) Is Nothing = False Then My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Me.Resources.GetStringValue("category_name_2"))
            End If
            If bAddCategory3 = True Then
                If My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories(Me.Resources.GetStringValue("category_name_3")) Is Nothing = False Then My.Component.ApplicationManager.Application.GetNamespace("MAPI").Categories.Remove(Me.Resources.GetStringValue("category_name_3"))
            End If

            ' (22/01/2014) : Test 3490 : Adaptation test pour ajout de vue
            oView2 = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderContacts).Views(Me.Resources.GetStringValue("category_viewname"))
            ' Same Reset and Save pair as InitComplete, returning the named contacts view to its
            ' default layout after the candidate's changes.
            DirectCast(oView2, MsOutlook.TableView).Reset()
            DirectCast(oView2, MsOutlook.TableView).Save()

            '-----------------------------
            'Tâches finales après tous les
            'autres TestComplete...
            '-----------------------------
            My.Component.TestComplete.FinalTasks(Me.Resources)

        Catch oAppExcept As WindowsApplicationException
            'Dans le cas d'une exception « WindowsApplicationException », retour de l'erreur au client
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            'Gestion des exceptions inattendues
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU7x5411_TestComplete_Error
            Trace.TraceError("Error : " & _
                oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

#Region "✔ METHODES PRIVEES"

#Region "⊕ Function : hasFieldCategory"
    ''' <summary>
    ''' Scans the view's columns with a 1-based index and returns True at the first column whose
    ''' ColumnFormat label equals the var_categoryfield_name resource. For example, with columns
    ''' labelled Name, Company and the resource's value, it returns True at v = 3. A view with no
    ''' columns skips the loop and returns False.
    ''' </summary>
    Private Function hasFieldCategory(ByVal oview As MsOutlook.TableView) As Boolean
        Dim ioEnifolder As MsOutlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "hasFieldCategory")

        Try
            ' Count is read from ViewFields once at loop start, and Item is called with indexes 1
            ' through Count, matching the collection's 1-based indexing.
            For v As Integer = 1 To oview.ViewFields.Count
                If DirectCast(DirectCast(oview.ViewFields.Item(v), MsOutlook.ViewField).ColumnFormat, MsOutlook.ColumnFormat).Label = Me.Resources.GetStringValue("var_categoryfield_name") Then
                    Return True
                End If
            Next
            ' Reached only when no label matched; for Test this means the category column was
            ' removed.
            Return False
        Catch oAppExcept As WindowsApplicationException
            'Dans le cas d'une exception « WindowsApplicationException », retour de l'erreur au client
            TraceHelp.FinTrace(Me.GetType.ToString(), "hasFieldCategory")
            ' Rethrown as is; any other exception gets the hasFieldCategory number. Test does not
            ' catch either kind, so it rethrows the error without adding its own number.
            Throw
        Catch ex As Exception
            'Gestion des exceptions inattendues
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du hasFieldCategory de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU7x5411_hasFieldCategory_Error

            Trace.TraceError("Error : " & _
                oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "hasFieldCategory")
            Throw oException
        End Try
    End Function
#End Region
#End Region

End Class
