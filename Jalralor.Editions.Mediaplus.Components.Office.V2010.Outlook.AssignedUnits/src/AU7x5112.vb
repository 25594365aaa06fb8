Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports CommandBars = Microsoft.Office.Core

Friend Class AU7x5112
    Inherits AssignedUnitModel

#Region " Initialisation "

    ''' <summary>
    ''' Each phase wraps unexpected exceptions with its own number, so the logged error tells
    ''' which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x5112_PreInit_Error = 2224215
        AU7x5112_Init_Error = 2224216
        AU7x5112_InitComplete_Error = 2224217
        AU7x5112_PreTest_Error = 2224218
        AU7x5112_Test_Error = 2224219
        AU7x5112_TestComplete_Error = 2224220
    End Enum

    ''' <summary>
    ''' PreInit fills this through SaveParamUser, and TestComplete reads it back through
    ''' RestoreParamUser. The object must live for the whole sequence of phases.
    ''' </summary>
    Private pioUserParameters As UserParameters = New UserParameters
    Private pioJalralorManager As JalralorFolderManager = New JalralorFolderManager
    Private pioCommon As Tools.Common = New Tools.Common
    Private pioDialogBox As DialogBox = New DialogBox

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base Paths property. Both the getter and setter use
            ' MyBase.pioPaths, so this class and the base see the same value.
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes "

#Region " PreInit "
    ''' <summary>
    ''' Vérifie que l'application est valide et traite les taches à effectuer ou
    ''' vérifier avant l'initialisation du poste pour la réalisation du test
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim ReadyState As Plugin.Base.AssignedUnit.ReadyState
            ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Each check returns its own non-success ReadyState at once. MyBase.PreInit is
            ' only reached when every check passed.
            If Not ReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ReadyState

            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not ReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ReadyState

            ' This runs between the dialog-box check and CommonTasks. Its result is not
            ' checked, so it cannot stop PreInit.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            ReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If Not ReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ReadyState

            ' The user's settings are saved only once CommonTasks has succeeded. Any earlier
            ' failure returns before anything is saved, and TestComplete later restores
            ' whatever was saved here.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            'affichage de la vue standard (mail boite de reception)
            Me.pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized, Me.Resources)

            ' Après avoir vérifier que tout est conforme pour la réalisation du test, nous pouvons effectuer quelques actions
            ' pour préparer le poste et faciliter son utilisation.
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as it is, keeping the error number set
            ' where it was raised. Any other exception is wrapped with this phase's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim objException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU7x5112_PreInit_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "
    ''' <summary>
    ''' Prépare les outils de communication et exécute les tâches pour initialiser le poste en vue de la réalisation du test
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        Dim objOutlookFolder As OutlookInterop.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim objFolderInfos As Plugin.Base.Component.FolderInfos = Nothing
        Dim objFileInfos As Plugin.Base.Component.FileInfos = Nothing
        Try
            'copie des fichiers source
            objFolderInfos = New Plugin.Base.Component.FolderInfos
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
            ' The source and destination file names come from resources, and a single file is
            ' copied into the personal path.
            objFileInfos = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            ' The files are copied before the JALRALOR folder and its mails are created.
            ' createJalralorItems receives the same Paths.
            Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            'crée le dossier JALRALOR dans la boite de réception
            pioJalralorManager.createJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, Resources)

            'obtenir un objet de type folder qui appartient au dossier JALRALOR
            objOutlookFolder = Me.pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, Me.Resources)

            'crée et taggue les mails dans le folder
            pioJalralorManager.createJalralorItems(objOutlookFolder, Me.Resources, Me.Paths)

            'affiche le dossier JALRALOR dans la liste des dossiers Outlook
            pioCommon.displayFolder(objOutlookFolder)

            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x5112_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            ' This only clears the local references. It runs on success and on failure alike.
            objFolderInfos = Nothing
            objFileInfos = Nothing
            objOutlookFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " InitComplete "
    ''' <summary>
    ''' L'opération d'InitComplete supprime les phases successives d'un message, 
    ''' supprime la vue" JALRALOR" et affiche la vue standard.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim boolResult As Boolean
        Dim objCommandbar As CommandBars.CommandBarControl = Nothing
        Dim objMail As OutlookInterop.MailItem = Nothing
        Dim objFolder As OutlookInterop.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Obtenir un objet de type Folder représentant le dossier des éléments supprimés : Environnement de nommage
            objFolder = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI"), OutlookInterop._NameSpace).GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDeletedItems)

            'obtenir un objet de type MailItem
            objMail = CType(pioJalralorManager.getObjectTaggedFromFolder("mail-3", objFolder), OutlookInterop.MailItem)

            'suppression de l'objet
            If Not objMail Is Nothing Then pioCommon.deleteObject(objMail)

            'sauvegarde de la vue actif pour la restaurée plus tard
            Dim strViewActiveName As String
            ' The active view name must be read before the copy and apply below. It is the
            ' only way to return to this view once JALRALOR has been applied.
            strViewActiveName = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Name

            'crée une copie de la vue
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Copy("JALRALOR", OutlookInterop.OlViewSaveOption.olViewSaveOptionThisFolderEveryone)

            'applique de la vue sur le dossier JALRALOR
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item("JALRALOR").Apply()

            'récupère un control de type Commandbar
            objCommandbar = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 7623)

            'déplir le noeud où se trouve le dossier JALRALOR
            If Not objCommandbar Is Nothing Then 'replier le noeud quand on se trouve à la racine du dossier JALRALOR
                ' The control found by id 7623 is run first. Only when it reports failure is
                ' the control with id 7626 looked up and run. Either lookup may return
                ' Nothing, and that step is then skipped.
                boolResult = pioCommon.executeControl(objCommandbar)
                If Not boolResult Then
                    objCommandbar = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 7626)
                    If Not objCommandbar Is Nothing Then pioCommon.executeControl(objCommandbar)
                End If
            End If

            'restaure la vue précedemment sauvegarder
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item(strViewActiveName).Apply()

            ' suppression du repertoire Jalralor en MAPI
            pioCommon.emptyTheFolder(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x5112_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " PreTest "
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        Dim objJalralorFolder As OutlookInterop.MAPIFolder = Nothing
        Dim objMail As OutlookInterop.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim ReadyState As Plugin.Base.AssignedUnit.ReadyState
            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not ReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ReadyState

            ReadyState = My.Component.PreTest.hasExplorer(Resources)
            If Not ReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ReadyState

            ' Activate(False) runs before the JALRALOR folder is looked up, and
            ' JalralorFolderExists then decides whether the test may go on.
            My.Component.ApplicationManager.Activate(False)

            'obtenir un objet de type folder qui appartient au dossier JALRALOR
            objJalralorFolder = Me.pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, Me.Resources)

            ReadyState = My.Component.PreTest.JalralorFolderExists(objJalralorFolder, Resources)
            If Not ReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ReadyState

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x5112_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        Dim objJalralorFolder As OutlookInterop.MAPIFolder = Nothing
        Dim objMail As Object = Nothing
        ' This variable holds the deleted-items folder, not the inbox.
        Dim objInboxFolder As OutlookInterop.MAPIFolder = Nothing
        Dim strFolderPath As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The result is replaced before the Try. Because it is ByRef, the caller's reference
        ' holds a fresh Result even when an exception is thrown later.
        result = New Plugin.Interfaces.AssignedUnit.Result

        Try
            'obtenir un objet de type folder qui appartient au dossier JALRALOR
            objJalralorFolder = Me.pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderInbox, Me.Resources)

            'obtenir un objet de type MailItem -> si le deplacement s'est mal passe, le mail est present dans le folder Jalralor.
            objMail = Me.pioJalralorManager.getObjectTaggedFromFolder("mail-3", objJalralorFolder)
            ' Scoring runs in a fixed order, and the first failure wins. First, mail-3 still
            ' in JALRALOR gives A. Next, another tagged mail missing gives D. Then, mail-3
            ' absent from deleted items gives C. Last, deleted items not the folder on screen
            ' gives B. Only when every check passes is the score 100.
            If Not objMail Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                ' A wrong answer still returns Succes, because the phase itself worked. The
                ' verdict is carried by result.Score and result.Message, not by the
                ' ReadyState.
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                Dim intIndex As Integer
                For intIndex = 1 To 8
                    ' Mail-3 is the only message the learner should remove. The other seven
                    ' tagged mails (mail-1 to mail-8, skipping 3) must all still be in
                    ' JALRALOR. If any one is missing, the wrong message was deleted or moved,
                    ' and that gives response D.
                    If intIndex <> 3 AndAlso Me.pioJalralorManager.getObjectTaggedFromFolder("mail-" & intIndex.ToString, objJalralorFolder) Is Nothing Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")
                        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next


                'obtenir un objet de type Folder pour le dossier des éléments supprimés : Environnement de nommage
                objInboxFolder = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI"), OutlookInterop._NameSpace).GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDeletedItems)
                'obtenir un objet de type MailItem cense etre present lors de ce test 
                objMail = Me.pioJalralorManager.getObjectTaggedFromFolder("mail-3", objInboxFolder)
                ' Mail-3 is gone from JALRALOR but is not in deleted items. It was either
                ' moved to another folder or removed for good.
                If objMail Is Nothing Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    'test si on est deplace dans le dossier approprie
                    strFolderPath = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath
                    Dim strFolderPath2 As String = objInboxFolder.FolderPath
                    ' The folder paths are compared without regard to case. The learner must
                    ' be looking at the deleted-items folder itself, not only have deleted the
                    ' mail.
                    If Not strFolderPath.ToLower = strFolderPath2.ToLower Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")
                        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    Else
                        result.Score = 100
                        result.Message = Me.Resources.HtmlWellDone
                    End If
                End If
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x5112_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Only reached on the score-100 path, since every other outcome returns earlier.
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim objMail As OutlookInterop.MailItem = Nothing
        Dim objFolder As OutlookInterop.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim ReadyState As Plugin.Base.AssignedUnit.ReadyState
            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not ReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ReadyState


            ' This restores the settings saved in PreInit, so it relies on the same
            ' pioUserParameters instance.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            'obtenir un objet de type folder éléments supprimés
            objFolder = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI"), OutlookInterop._NameSpace).GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDeletedItems)

            'obtenir un objet de type MailItem
            objMail = CType(pioJalralorManager.getObjectTaggedFromFolder("mail-3", objFolder), OutlookInterop.MailItem)

            'suppression de l'objet
            If Not objMail Is Nothing Then pioCommon.deleteObject(objMail)

            ' Après avoir effectué la vérification, efffaçage des données temporaires et autres inutiles.
            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU7x5112_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region


#End Region
End Class
