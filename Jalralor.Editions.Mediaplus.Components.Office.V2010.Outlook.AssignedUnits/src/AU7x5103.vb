' Runs one graded Outlook exercise through six lifecycle overrides. PreInit checks that the
' application is usable, saves the user's settings into pioUserParameters and opens the Inbox
' explorer. Init copies a resource file, builds a subfolder under the Inbox, fills it with items
' and shows it. InitComplete applies a temporary view, runs a toolbar command and restores the
' view. PreTest checks the folder state, and Test scores the "mail-4" message by where it sits and
' whether any mail in the folder is still unread. TestComplete restores the saved user settings
' from the same pioUserParameters instance, so that field must live from PreInit to TestComplete.
Imports Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Friend Class AU7x5103
	Inherits AssignedUnitModel

#Region "Variables"

       'Objets:
       Private pioUserParameters As New Tools.UserParameters
       ''' <summary>
       ''' Creates and finds the exercise subfolder under the Inbox. Init, PreTest and Test each
       ''' look it up again through getJalralorFolder instead of keeping a reference between phases.
       ''' </summary>
       Private pioJalralorManager As New Tools.JalralorFolderManager
       ''' <summary>
       ''' Handles explorer and folder display, control execution, finding the tagged mail through
       ''' its inspector, and emptying the working folder.
       ''' </summary>
       Private pioCommon As New Tools.Common

	''' <summary>
	''' Each phase stamps its own value into ErrorNumber when it wraps a
	''' non-WindowsApplicationException error. The number in a log therefore shows which phase
	''' failed, and the values must stay distinct.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU7x5103_PreInit_Error = 2224152
		AU7x5103_Init_Error = 2224153
		AU7x5103_InitComplete_Error = 2224154
		AU7x5103_PreTest_Error = 2224155
		AU7x5103_Test_Error = 2224156
		AU7x5103_TestComplete_Error = 2224157
	End Enum

#End Region

#Region "Guid"

       Public Overrides ReadOnly Property Guid() As System.Guid
           Get

           End Get
       End Property

       ''' <summary>
       ''' Init reads SourceFilePath and FullPersonalPath from this object and passes it to
       ''' createJalralorItems. InitComplete passes it to emptyTheFolder.
       ''' </summary>
       Protected Property Paths() As Component.Paths
           Get
               Return pioPaths
           End Get
           Set(ByVal value As Component.Paths)
               pioPaths = value
           End Set
       End Property

#End Region

#Region "Sub Pre-Init"
       ''' <summary>
       ''' Traitement de début d'exercice
       ''' </summary>
       Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
           Dim pioRes As Client.Plugin.Base.AssignedUnit.ReadyState

           Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

           Try
               ' The checks act as gates: the first ReadyState that is not Ok is returned at once,
               ' and no later step runs. That includes saving user parameters and opening the
               ' explorer.
               pioRes = My.Component.PreInit.IsValidApplication(Me.Resources)
               If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Return pioRes
               End If
               'On s'assure qu'il n'y a pas une boite de dialogue ouverte
               pioRes = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
               If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Return pioRes
               End If
               'On lance une recherche
               My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Me.Resources)

               'taches communes 
               pioRes = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
               'Renvoi si erreur sinon on continue
               If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' On quitte !
                   Return pioRes
               End If

               ' Runs only after CommonTasks returned Ok. On an early return nothing is saved for
               ' TestComplete to restore.
               My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

               'On lance explorer un peu avant Outlook : 
               Me.pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Me.Resources)

               'Finalise le traitement PreInit
               My.Component.PreInit.FinalTasks(Me.Resources)
           Catch ex As WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
               ' A bare Throw passes the already-typed exception up unchanged, keeping its own
               ' ErrorNumber and stack.
               Throw
           Catch ex As Exception
               ' Any other error is wrapped with the phase message, given the PreInit number,
               ' logged through Trace and thrown, with the original kept as the inner exception.
               Dim pioWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
               pioWinEx.ErrorNumber = enuExceptionNumber.AU7x5103_PreInit_Error
               Trace.TraceError("Error : " & pioWinEx.ToString)

               Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
               Throw pioWinEx
           End Try

           Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
           ' On success the caller receives the base class result, not the last pioRes checked
           ' above.
           Return MyBase.PreInit()
       End Function
#End Region

#Region "Sub Init"

       Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
           ' Declared outside the Try so the Finally block can release the folder reference on
           ' every exit path.
           Dim pioFolderManager As MAPIFolder = Nothing

           Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")


           Try
               'copie des fichiers
               Dim pioFolders As New Client.Plugin.Base.Component.FolderInfos
               ' The file is copied from the component's source path into the user's personal
               ' path, which FullPersonalPath resolves with the current Resources.
               pioFolders.SourceFolder = Me.Paths.SourceFilePath  'chemin source
               pioFolders.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources) 'chemin de destination


               ' Source and destination file names both come from resource keys, so the copied
               ' file can have a different name from the original.
               Dim pioFiles As New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
               pioFolders.FileInfosList.Add(pioFiles) 'ajout du fichier a la collection

               ' The copy runs before the subfolder and its items are created, so
               ' createJalralorItems is called only after FileCopy has returned without an error.
               Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolders)

               'creation du sous-dossier
               Me.pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)

               'recuperer le sous-dossier
               pioFolderManager = Me.pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)

               'on cree les items
               Me.pioJalralorManager.createJalralorItems(pioFolderManager, Me.Resources, Me.Paths)

               'affichage du sous-dossier
               Me.pioCommon.displayFolder(pioFolderManager)

               ' Reached only if creation, lookup, item creation and display all succeed. Any
               ' exception skips it and goes to the catch blocks.
               My.Component.Init.FinalTasks(Me.Resources)
           Catch ex As WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
               Throw
           Catch ex As Exception
               Dim pioWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
               pioWinEx.ErrorNumber = enuExceptionNumber.AU7x5103_Init_Error
               Trace.TraceError("Error : " & pioWinEx.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
               Throw pioWinEx
           Finally
               ' This clears only the local variable. The folder itself is untouched.
               pioFolderManager = Nothing
           End Try

           Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
           ' As in PreInit, a successful run returns the base implementation's state.
           Return MyBase.Init()
       End Function
#End Region

#Region "Sub Init Complete"
       ''' <summary>
       ''' Traitement de début d'exercice
       ''' </summary>
       Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
           ' Cleared in Finally, like the folder references in the other phases.
           Dim pioControl As Microsoft.Office.Core.CommandBarControl = Nothing
           ' Holds whether the first command control reported that it ran. This decides whether
           ' the second control is tried.
           Dim pioExecute As Boolean
           ' Holds the name of the view that was active before the temporary one. Views.Item later
           ' looks the view up by this name to restore it.
           Dim pioLayoutInitial As String

           Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

           Try

               'Sauvegarde layout par defaut
               pioLayoutInitial = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Name

               ' On cree le layout
               My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Copy("JALRALOR", OlViewSaveOption.olViewSaveOptionThisFolderEveryone)
               ' The copy is saved as a view named "JALRALOR" for everyone on this folder and then
               ' applied by name. If a view with that name already exists, the outcome depends on
               ' Outlook. Any error there ends up wrapped as an InitComplete error.
               My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item("JALRALOR").Apply()


               'on deplye Tous des groupes
               pioControl = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 7623)
               ' FindControl can return Nothing when no control with that ID exists. In that case
               ' no command runs and the method goes straight on to restore the view.
               If Not pioControl Is Nothing Then
                   pioExecute = Me.pioCommon.executeControl(pioControl)

                   ' The second ID is tried only when the first control was found but
                   ' executeControl returned False. If the first control was not found at all, the
                   ' fallback is never attempted.
                   If pioExecute = False Then
                       pioControl = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 7626)
                       If Not pioControl Is Nothing Then
                           Me.pioCommon.executeControl(pioControl)
                       End If
                   End If
               End If

               'on restore le layout
               My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item(pioLayoutInitial).Apply()


               'mise au 1er plan de outlook
               My.Component.ApplicationManager.Application.ActiveExplorer.Activate()

               'vider dossier temporaire
               Me.pioCommon.emptyTheFolder(Me.Resources, Me.Paths)
           Catch ex As WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
               Throw
           Catch ex As Exception
               Dim pioWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
               pioWinEx.ErrorNumber = enuExceptionNumber.AU7x5103_InitComplete_Error
               Trace.TraceError("Error : " & pioWinEx.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
               Throw pioWinEx
           Finally
               ' Clears the control reference whether the method succeeded or threw.
               pioControl = Nothing
           End Try
           Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
           Return MyBase.InitComplete()
       End Function
#End Region

#Region "Sub pre-test"
       Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
           Dim pioRes As Client.Plugin.Base.AssignedUnit.ReadyState
           ' Holds the folder returned by getJalralorFolder. Each later check receives this value,
           ' and JalralorFolderExists decides whether it is acceptable.
           Dim pioFolderManager As MAPIFolder = Nothing
           Dim pioMail As MailItem = Nothing

           Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

           ' The checks run in a fixed order: common tasks, explorer present, folder exists,
           ' folder active, item count, then mail "mail-4" shown. The first check that is not Ok
           ' is returned, so later checks can assume the earlier ones passed.
           Try
               ' Faire les taches communes 
               pioRes = My.Component.PreTest.CommonTasks(Me.Resources)
               'Renvoi si erreur sinon on continue
               If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' On quitte !
                   Return pioRes
               End If
               'On s'assure que l'Explorer est affiche.
               pioRes = My.Component.PreTest.hasExplorer(Me.Resources)
               'Renvoi si erreur sinon on continue
               If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' On quitte !
                   Return pioRes
               End If

               ' on s'assure que l'application n'est pas reduite ou en arriere plan
               My.Component.ApplicationManager.Activate(False)

               'on verifie que le dossier existe et que c'est bien lui qui a ete affiche
               pioFolderManager = Me.pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)

               'on verifie qu'il existe
               pioRes = My.Component.PreTest.JalralorFolderExists(pioFolderManager, Me.Resources)
               'Renvoi si erreur sinon on continue
               If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' On quitte !
                   Return pioRes
               End If

               'on verifie que c'est bien lui qui a ete affiche
               pioRes = My.Component.PreTest.isJalralorFolderActive(pioFolderManager, Me.Resources)
               'Renvoi si erreur sinon on continue
               If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' On quitte !
                   Return pioRes
               End If

               ' Runs only after the folder is known to exist and to be the active one. The
               ' expected count itself is decided inside the called method.
               pioRes = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(pioFolderManager, Me.Resources)
               'Renvoi si erreur sinon on continue
               If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' On quitte !
                   Return pioRes
               End If

               'on verifie que le mail est affiche
               pioRes = My.Component.PreTest.hasCorrectItemInFolder("mail-4", pioFolderManager, Me.Resources, True)
               'Renvoi si erreur sinon on continue
               If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' On quitte !
                   Return pioRes
               End If


           Catch ex As WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
               Throw
           Catch ex As Exception
               Dim pioWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
               pioWinEx.ErrorNumber = enuExceptionNumber.AU7x5103_PreTest_Error
               Trace.TraceError("Error : " & pioWinEx.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
               Throw pioWinEx
           End Try


           Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
           Return MyBase.PreTest()
       End Function
#End Region

#Region "Sub Test"
       Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
           Dim pioFolderManager As MAPIFolder = Nothing
           Dim pioMail As MailItem = Nothing

           Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

           ' The new Result is assigned before the Try. Because the parameter is ByRef, the caller
           ' gets a fresh Result even if the test then throws.
           result = New Client.Plugin.Interfaces.AssignedUnit.Result


           ' Every graded outcome returns an Ok ReadyState. Only an exception reports a failure
           ' state, so a score of 0 is a result, not an error.
           Try
               'dossier dans lequel le mail doit se trouver
               pioFolderManager = Me.pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)
               'recuperer le mail depuis le dossier ciblé
               pioMail = Me.pioCommon.getObjectTaggedFromInspector("mail-4", OlItemType.olMailItem)

               'si le mail n'existe pas
               If (pioMail Is Nothing) Then
                   ' Html_Response_A covers a tagged mail that no open inspector yields, for
                   ' example when the message window was closed.
                   result.Score = 0
                   result.Message = Resources.GetStringValue("Html_Response_A")
                   Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
               Else
                   'le mail doit se trouver dans le dossier cible, sinon le resultat est mauvais
                   If TypeOf pioMail.Parent Is MAPIFolder Then
                       ' The paths are compared in lower case, so paths that differ only in letter
                       ' case still match. A mail in any other folder falls through to
                       ' Html_Response_C.
                       If CType(pioMail.Parent, MAPIFolder).FolderPath.ToLower = pioFolderManager.FolderPath.ToLower Then
                           'on verifie que le mail est non lu
                           Dim pioCollection As Items = pioFolderManager.Items
                           ' The loop checks every MailItem in the target folder, not just the
                           ' tagged one. For example, with three mails where only the second is
                           ' unread, the loop returns Html_Response_B on the second. Non-mail
                           ' items are skipped.
                           For Each pioObjet As Object In pioCollection
                               If TypeOf (pioObjet) Is MailItem Then
                                   If CType(pioObjet, MailItem).UnRead Then
                                       result.Score = 0
                                       result.Message = Resources.GetStringValue("Html_Response_B")
                                       Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                                   End If

                               End If
                           Next


                       Else
                           ' The mail's parent is a folder, but not the target folder.
                           result.Score = 0
                           result.Message = Resources.GetStringValue("Html_Response_C")
                           Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                       End If
                   Else
                       ' Same message as a wrong folder: the parent is not a MAPIFolder, so the
                       ' mail is treated as not being in the target folder.
                       result.Score = 0
                       result.Message = Resources.GetStringValue("Html_Response_C")
                       Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                   End If
               End If


               'on active le mail
               pioMail.GetInspector.Activate()

               'on maximise le mail
               pioMail.GetInspector.WindowState = OlWindowState.olMaximized


               'resultat
               result.Score = 100
               ' Reached only when the tagged mail is in the target folder and no mail there is
               ' unread. Its inspector is brought forward and maximised before the full score of
               ' 100 is set.
               result.Message = Me.Resources.HtmlWellDone

           Catch ex As WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
               Throw
           Catch ex As Exception
               Dim pioWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
               pioWinEx.ErrorNumber = enuExceptionNumber.AU7x5103_Test_Error
               Trace.TraceError("Error : " & pioWinEx.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
               Throw pioWinEx
           Finally
               pioFolderManager = Nothing
               pioMail = Nothing
           End Try

           Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
           ' The success path returns Ok directly instead of calling the base Test, unlike the
           ' other phases.
           Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
       End Function
#End Region

#Region "Sub Test complete"
       ''' <summary>
       ''' Traitements réalisés à la suite du test
       ''' </summary>
       Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
           ' Holds the CommonTasks result, which is returned as is if it is not Ok.
           Dim pioRes As Client.Plugin.Base.AssignedUnit.ReadyState
           Dim pioFolderManager As MAPIFolder = Nothing

           Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

           ' RestoreParamUser runs only after CommonTasks returns Ok. It receives the same
           ' pioUserParameters that SaveParamUser filled in PreInit.
           Try
               ' Faire les taches communes 
               pioRes = My.Component.TestComplete.CommonTasks(Me.Resources)
               'Renvoi si erreur sinon on continue
               If pioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' On quitte !
                   Return pioRes
               End If
               'restitution des parmametres de l'utilisateurs
               My.Component.TestComplete.RestoreParamUser(Me.pioUserParameters, Me.Resources)
               'Finalise le traitement TestComplete
               My.Component.TestComplete.FinalTasks(Me.Resources)
           Catch ex As WindowsApplicationException
               Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
               Throw
           Catch ex As Exception
               Dim pioWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
               pioWinEx.ErrorNumber = enuExceptionNumber.AU7x5103_TestComplete_Error
               Trace.TraceError("Error : " & pioWinEx.ToString)
               Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
               Throw pioWinEx
           End Try

           Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
           ' On success the base TestComplete result is returned, as in the other lifecycle phases
           ' except Test.
           Return MyBase.TestComplete()
       End Function
#End Region

   End Class
