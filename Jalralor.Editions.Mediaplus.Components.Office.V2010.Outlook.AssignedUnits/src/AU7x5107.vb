' Runs one Outlook exercise through the plugin's phase sequence, in order: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks Outlook and its dialog boxes, saves
' the user's settings and opens a maximized Inbox explorer. Init copies two resource files into
' the learner's personal folder, and InitComplete opens a prepared mail tagged with a JALRALOR
' user property. PreTest and Test find that mail again by its tag; Test scores it by its
' attachment, and TestComplete restores the saved settings and closes both copied files. The
' fields pioUserParameters and hwndTopMost carry state from the early phases to the later ones.
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Common.Exceptions.WindowsApplicationException
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Friend Class AU7x5107
  Inherits AssignedUnitModel

  ''' <summary>
  ''' Each phase has its own consecutive number, set only on the wrapping exception built when an
  ''' error of another type escapes that phase.
  ''' </summary>
  Friend Enum enuExceptionNumber

    AU7x5107_PreInit_Error = 2224176
    AU7x5107_Init_Error = 2224177
    AU7x5107_InitComplete_Error = 2224178
    AU7x5107_PreTest_Error = 2224179
    AU7x5107_Test_Error = 2224180
    AU7x5107_TestComplete_Error = 2224181

  End Enum

  'Objet dll implémentant les paramètres utilisateur 
  Private pioUserParameters As New Tools.UserParameters()

  'Objet dll implémentant des méthodes standards MAPI
  Private pioJalralorManager As New Tools.JalralorFolderManager()

  'Objet dll implémentant les méthodes communes à toutes les UT Outlook
  Private pioCommon As New Tools.Common()
  ''' <summary>
  ''' Set in InitComplete from the Outlook process's main window and read in PreTest, so PreTest
  ''' needs InitComplete to have run first on the same instance.
  ''' </summary>
  Private hwndTopMost As IntPtr

  'Obket dll permettant de gerer les boites de dialogues
  Private pioDialogBox As New Tools.DialogBox()

  Public Overrides ReadOnly Property Guid As System.Guid
    Get
      Return System.Guid.Empty
    End Get
  End Property

  ''' <summary>
  ''' Shadows hides the base member of the same name and reads the base field through DirectCast,
  ''' which throws InvalidCastException if pioPaths holds another type.
  ''' </summary>
  Protected Shadows Property Paths As Component.Paths 'Paths
    Get
      Return DirectCast(pioPaths, Component.Paths)
    End Get
    Set(value As Component.Paths)
      pioPaths = value
    End Set
  End Property

#Region "--- Assigned Unit core ------------------------------------------------------------------------------------------------------------"

  ''' <summary>
  ''' Runs the checks in a fixed order, stopping at the first one that fails. The user parameters
  ''' are read by QuickSearchDialogBox and saved by SaveParamUser before any change, so that
  ''' TestComplete can restore them later.
  ''' </summary>
  Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

    Try

      ' No instance is created here: the cast of Nothing only lets the With block name the type,
      ' so the calls made through it can only succeed on shared members.
      With CType(Nothing, My.Component.PreInit)

        Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState

        'Verification de la version d'Outlook
        oReadyState = .IsValidApplication(Resources)

        ' A state other than Ok is handed back unchanged, so the caller sees which check failed
        ' and the later steps do not run.
        If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

        'Verification de l'état des boites de dialogues
        oReadyState = .IsDialogBoxClosed(Resources)

        If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

        'Parametres de la boite de dialogue 'Outlook rapide' 
        .QuickSearchDialogBox(pioUserParameters, Resources)

        'Taches standards (sauvegarde des Folder, ...)
        oReadyState = .CommonTasks(Resources.ApplicationProcessName, Resources)

        If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

        'Sauvegarde dans le registre des paramètres utilisateurs 
        .SaveParamUser(pioUserParameters, Resources)

        'Affichage d'un explorer
        pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized, Resources)

        'Finalisation
        .FinalTasks(Resources)

      End With

    Catch ex As Common.Exceptions.WindowsApplicationException
      ' An exception already of the plugin's own type is rethrown with a bare Throw, which keeps
      ' its stack trace and the error number set where it was first raised.
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
      Throw

    Catch ex As Exception

      'Assignation du numero d'erreur de la classe a l'objet exception
      Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
      ' Any other exception is wrapped, so the caller always receives a
      ' WindowsApplicationException whose number names this phase.
      oWinAppEx.ErrorNumber = enuExceptionNumber.AU7x5107_PreInit_Error

      Trace.TraceError("Error : " & oWinAppEx.ToString())

      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

      Throw oWinAppEx

    End Try

    'Tasse
    TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
    ' The base phase runs only after every step here has passed.
    Return MyBase.PreInit()

  End Function

  ''' <summary>
  ''' Copies both resource files in one call, from the component's source folder into the learner's
  ''' personal path. The two destination names are the same ones that Test and TestComplete later
  ''' look up.
  ''' </summary>
  Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
    Dim oFolderInfos As FolderInfos
    Dim oFileInfos As FileInfos
    Try
      'Copie des fichiers dans l'espace de l'apprenant
      oFolderInfos = New FolderInfos
      oFolderInfos.SourceFolder = Paths.SourceFilePath
      oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
      oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
      oFolderInfos.FileInfosList.Add(oFileInfos)
      oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
      oFolderInfos.FileInfosList.Add(oFileInfos)

      ' The file list must hold both entries before this call, since the list is handed over
      ' whole.
      Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)
      ' Uses the explorer opened in PreInit; if Outlook has no active explorer, ActiveExplorer
      ' returns Nothing and the failure is wrapped with the Init error number.
      pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

      With CType(Nothing, My.Component.Init)

        .FinalTasks(Resources)
      End With

    Catch ex As Common.Exceptions.WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
      Throw

    Catch ex As Exception
      'Assignation du numero d'erreur de la classe a l'objet exception
      Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
      oWinAppEx.ErrorNumber = enuExceptionNumber.AU7x5107_Init_Error

      Trace.TraceError("Error : " & oWinAppEx.ToString())

      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

      Throw oWinAppEx

    Finally

      'Libérer les objets cree sous pointeur
      oFolderInfos = Nothing
      oFileInfos = Nothing
    End Try



    'Tasse
    TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
    Return MyBase.Init

  End Function

  ''' <summary>
  ''' Builds the mail the learner is to complete, with its subject and body taken from resources. It
  ''' tags the mail with a JALRALOR text property, then shows it maximized and records Outlook's
  ''' main window handle for PreTest.
  ''' </summary>
  Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

    Dim myMail As OutlookInterop.MailItem
    Try
      ' creer l'email
      myMail = DirectCast(My.Component.ApplicationManager.Application.CreateItem(OutlookInterop.OlItemType.olMailItem), OutlookInterop.MailItem)

      ' ajouter le corps du mail en variable globale
      myMail.Body = Resources.GetStringValue("var_mailbody")
      ' ajouter le sujet du mail en variable globale
      myMail.Subject = Resources.GetStringValue("var_subject")

      ' The recipient list comes from pioJalralorManager, looked up with the property name stored
      ' under mail-5_property_from.
      myMail.To = pioJalralorManager.getUserNames(Resources, Resources.GetStringValue("mail-5_property_from"))

      ' taguer le mail
      myMail.UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText, System.Type.Missing, System.Type.Missing)
      ' afficher le mail
      myMail.Display()

      ' The inspector is activated before it is maximized, so the mail window is in front when the
      ' handle below is read.
      myMail.GetInspector.Activate()
      myMail.GetInspector.WindowState = OutlookInterop.OlWindowState.olMaximized

      ' The handle is taken after Display, so it is read once the mail has been shown.
      hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle

    Catch ex As Common.Exceptions.WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
      Throw

    Catch ex As Exception                                                                         'Assignation du numero d'erreur de la classe a l'objet exception
      ' This message text is the same as Init's; only the error number set below tells the two
      ' phases apart.
      Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

      oWinAppEx.ErrorNumber = enuExceptionNumber.AU7x5107_InitComplete_Error

      Trace.TraceError("Error : " & oWinAppEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

      Throw oWinAppEx
    Finally
      myMail = Nothing
    End Try

    'Tasse
    TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
    Return MyBase.InitComplete

  End Function

  ''' <summary>
  ''' Checks, in order, the common tasks, the explorer, that the tagged mail is open and that the
  ''' window recorded in InitComplete is active. The first check that is not Ok is returned as is.
  ''' </summary>
  Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

    Dim myFolder As OutlookInterop.MAPIFolder
    Dim myMailItem As OutlookInterop.MailItem

    Try
      With CType(Nothing, My.Component.PreTest)

        Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState

        'taches standards
        oReadyState = .CommonTasks(Resources)

        If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

        'verification de l'existance et du statut de l'exploreur
        oReadyState = .hasExplorer(Resources)

        If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

        'activation de la classe de gestion de Outlook
        My.Component.ApplicationManager.Activate(False)

        'Récupération de l'email préparé
        ' grace a la methode 'getObjectTaggedFromInspector' de la dll commune jalralor folders
        myMailItem = DirectCast(pioCommon.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olMailItem), OutlookInterop.MailItem)

        ' The mail check runs before the window check, so a closed mail is reported even when the
        ' window would also fail.
        oReadyState = .isObjectOpened(myMailItem, Resources)

        If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

        ' Compares against the handle stored by InitComplete, not against a fresh lookup.
        oReadyState = .isActiveWindow(hwndTopMost, Resources)

        If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

        ' The mail window is maximized again only once every check has passed.
        myMailItem.GetInspector.WindowState = OutlookInterop.OlWindowState.olMaximized

      End With

    Catch ex As Common.Exceptions.WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Throw

    Catch ex As Exception
      'Assignation du numero d'erreur de la classe a l'objet exception
      Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
      oWinAppEx.ErrorNumber = enuExceptionNumber.AU7x5107_PreTest_Error

      Trace.TraceError("Error : " & oWinAppEx.ToString())

      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Throw oWinAppEx

    Finally
      'Libérer les objets cree sous pointeur
      myMailItem = Nothing

    End Try

    'Tasse
    TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
    Return MyBase.PreTest()

  End Function

  ''' <summary>
  ''' Scores the tagged mail on its attachments alone and always returns Ok; the outcome is carried
  ''' in result, not in the ReadyState.
  ''' </summary>
  Public Overrides Function Test(ByRef result As Result) As Plugin.Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
    Dim oMailItem As OutlookInterop.MailItem

    ' Result is replaced before the Try, so the caller's variable holds a fresh object even when
    ' an exception follows.
    result = New Result

    Try
      ' The prepared mail is found again by the JALRALOR user property added in InitComplete;
      ' the tag text must match in InitComplete, PreTest and Test.
      oMailItem = DirectCast(pioCommon.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olMailItem), OutlookInterop.MailItem)

      ' The branches are checked in order. With two attachments the score is 0 with
      ' Html_Response_C, even if one of them is the expected file.
      If oMailItem.Attachments.Count = 0 Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_A")
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

      ElseIf oMailItem.Attachments.Count > 1 Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_C")
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

      ElseIf oMailItem.Attachments(1).FileName.ToLower() <> Resources.GetStringValue("File_DestinationName_1").ToLower() Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

      Else
        ' Only this branch, with exactly one attachment named like the first copied file, gives a
        ' score of 100.
        result.Score = 100
        result.Message = Resources.HtmlWellDone
      End If


    Catch ex As Common.Exceptions.WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
      Throw

    Catch ex As Exception
      'Assignation du numero d'erreur de la classe a l'objet exception
      Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
      oWinAppEx.ErrorNumber = enuExceptionNumber.AU7x5107_Test_Error

      Trace.TraceError("Error : " & oWinAppEx.ToString())

      TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

      Throw oWinAppEx
    Finally
      oMailItem = Nothing
    End Try

    'Tasse
    TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
    ' Reached only on the full-marks path, because every other branch has already returned Ok.
    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

  End Function

  ''' <summary>
  ''' Restores the settings saved in PreInit and then closes the two files copied in Init. The
  ''' second file is closed only if closing the first returned Ok.
  ''' </summary>
  Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
    Dim oFolder As OutlookInterop.MAPIFolder
    Dim myMailItem As OutlookInterop.MailItem

    Try
      With CType(Nothing, My.Component.TestComplete)
        Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState

        'taches standards
        oReadyState = .CommonTasks(Resources)

        ' If the common tasks fail, the method returns before RestoreParamUser, so the user's
        ' settings are not restored on that path.
        If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

        'Restaure la sauvegarde des paramètres utilisateur
        .RestoreParamUser(pioUserParameters, Resources)

        'fermer le fichier
        oReadyState = .CloseFile(Resources.GetStringValue("File_DestinationName_1"), Resources)

        If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

        'fermer le fichier
        oReadyState = .CloseFile(Resources.GetStringValue("File_DestinationName_2"), Resources)

        ' FinalTasks runs only after both files have closed.
        If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState

        'taches de fin
        .FinalTasks(Resources)
      End With

    Catch ex As Common.Exceptions.WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
      Throw

    Catch ex As Exception
      'Assignation du numero d'erreur de la classe a l'objet exception
      Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
      oWinAppEx.ErrorNumber = enuExceptionNumber.AU7x5107_TestComplete_Error

      Trace.TraceError("Error : " & oWinAppEx.ToString())

      TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

      Throw oWinAppEx

    Finally
      'Libérer les objets cree sous pointeur
      myMailItem = Nothing

    End Try

    'Tasse
    TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
    ' The base phase runs last, after this class's own cleanup.
    Return MyBase.TestComplete()

  End Function

#End Region

End Class
