' Runs one PowerPoint exercise through the AssignedUnitModel lifecycle. PreInit checks readiness
' and saves the user's application settings, Init copies the exercise file into the working folder
' and opens it, and InitComplete saves it. PreTest confirms the expected presentation is open with
' its tag and slide count, Test scores whether it is password-encrypted, and TestComplete restores
' settings and closes and cleans up files. The settings saved in PreInit live in pioUserParameters
' and are used again in Init and TestComplete, so the phases must run in order on the same
' instance.
#Region "Imports"

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Common.Exceptions

#End Region


Friend Class AU2x5609
	Inherits AssignedUnitModel

#Region "Variables privées"

       ''' <summary>
       ''' Filled by SaveParamApplication at the end of PreInit, then handed to
       ''' SaveParamPresentation and FinalTasks in Init and read back by the two Restore calls in
       ''' TestComplete; until PreInit has run to its end it holds nothing.
       ''' </summary>
       Private pioUserParameters As Tools.UserParameters

#End Region


#Region "Méthodes publiques"

       Public Overrides ReadOnly Property Guid() As System.Guid
           Get

           End Get
       End Property

#End Region

#Region "Properties"

       ''' <summary>
       ''' Wraps pioPaths; Paths(Resources) is the working folder the exercise file is copied into
       ''' and reopened from, SourceFilePath is where the original comes from, and FullTemplatePath
       ''' is cleaned up together with the working folder in TestComplete.
       ''' </summary>
       Protected Property Paths As Paths
           Get
               Return pioPaths
           End Get
           Set(value As Paths)
               pioPaths = value
           End Set
       End Property

#End Region

#Region "Méthodes protégées"

       Public Overrides Function PreInit() As AssignedUnit.ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
           Try
               Dim ready As ReadyState
               ' The checks run in order: unit set up, application installed, no dialog box open.
               ' The first state that is not Ok ends PreInit.
               ready = My.Component.PreInit.initAU(Resources)
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   Return ready
               End If

               ready = My.Component.PreInit.isApplicationInstalled(Resources)
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return ready
               End If

               ready = My.Component.PreInit.IsDialogBoxClosed(Resources)
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return ready
               End If

               ' Runs only after all three checks returned Ok; the saved settings below are what
               ' TestComplete later restores.
               My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

               'Save des paramètres utilisateur
               pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

           Catch wEx As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw
           Catch iEx As System.Exception
               ' Other failures are wrapped with the PreInit number 2214598 and logged. A
               ' WindowsApplicationException is rethrown untouched by the catch above, so it keeps
               ' its own number.
               Dim WappEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, iEx)
               WappEx.ErrorNumber = enuExceptionNumber.AU2x5609_PreInit_Error
               Trace.TraceError("Error : " & WappEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw WappEx
           End Try
           TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
           ' On success the ReadyState comes from the base class, not from the checks above.
           Return MyBase.PreInit()
       End Function

       Public Overrides Function Init() As AssignedUnit.ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
           Dim ret As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
           Dim fi As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
           Dim app As Presentation = Nothing
           Try
               'Preparation des infos
               ret = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
               ' The working copy goes from SourceFilePath into Paths(Resources); PreTest rebuilds
               ' the same folder-plus-destination-name path to find it again.
               ret.SourceFolder = Paths.SourceFilePath
               ret.DestinationFolder = Paths(Resources)

               ' One file pair, resource keys ending in _1, is copied; the destination name is
               ' also the name opened below and closed as working file 1 in TestComplete.
               fi = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
               ret.FileInfosList.Add(fi)

               'Copie brute du support vers Exercice
               Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ret, False)

               My.Component.ApplicationManager.Application.Activate()
               ' Arguments map to ReadOnly = false, Untitled = false and WithWindow = true, so the
               ' copy opens editable, under its own file name and in a visible window, which lets
               ' the FileSave in InitComplete write it back in place.
               app = My.Component.ApplicationManager.Application.Presentations.Open( _
                           IO.Path.GetFullPath(IO.Path.Combine(ret.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

               ' The window is maximized only when Open returned a presentation.
               If app IsNot Nothing Then
                   My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
               End If

               ' Presentation settings are stored into the same parameters object before
               ' FinalTasks receives it.
               My.Component.Init.SaveParamPresentation(pioUserParameters)
               'Final tasks
               My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

           Catch wEx As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "Init")
               Throw

           Catch iEx As System.Exception
               Dim WappEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, iEx)
               WappEx.ErrorNumber = enuExceptionNumber.AU2x5609_Init_Error
               Trace.TraceError("Error : " & WappEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "Init")
               Throw WappEx
           Finally
               ' Runs on both success and failure, dropping the local references to the folder
               ' info, file info and opened presentation.
               ret = Nothing
               fi = Nothing
               app = Nothing
           End Try
           TraceHelp.FinTrace(Me.GetType.ToString, "Init")
           Return MyBase.Init()
       End Function

       Public Overrides Function InitComplete() As AssignedUnit.ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
           Try
               Dim ready As ReadyState
               ' Relies on the copy opened in Init being the active presentation.
               Dim pre As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

               'Common tasks
               My.Component.InitComplete.CommonTasks(pre)

               ' Runs the ribbon Save command through ExecuteMso, so the active presentation is
               ' written to disk before FinalTasks runs.
               My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

               'Final tasks
               ready = My.Component.InitComplete.FinalTasks(Resources, Paths)
               ' A non-Ok state from FinalTasks is returned as is; only Ok leads on to the base
               ' class result.
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                   Return ready
               End If

           Catch wEx As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw
           Catch iEx As System.Exception
               ' Wrapped with 2214600, the InitComplete number.
               Dim WappEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, iEx)
               WappEx.ErrorNumber = enuExceptionNumber.AU2x5609_InitComplete_Error
               Trace.TraceError("Error : " & WappEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw WappEx
           End Try
           TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
           Return MyBase.InitComplete()
       End Function

       Public Overrides Function PreTest() As AssignedUnit.ReadyState
           Dim pre As Presentation = Nothing

           TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
           Try
               Dim ready As ReadyState
               'Common tasks
               ready = My.Component.PreTest.CommonTasks(Resources)
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

               ' Brings the application forward before looking up the presentation at the same
               ' path Init opened, Paths(Resources) combined with File_DestinationName_1.
               My.Component.ApplicationManager.Activate(False)

               'Récupération de la présentation
               ready = My.Component.PreTest.GetPresentation(Resources, pre, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

               'On vérifie que la présentation est créée
               ready = My.Component.PreTest.IsPresentationActive(Resources, pre)
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

               'Vérification du tag
               ready = My.Component.PreTest.TagOk(Resources, pre)
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

               'Vérification du nombre de slides
               ready = My.Component.PreTest.SlidesOk(Resources, pre, 4)
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

           Catch wEx As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw

           Catch iEx As System.Exception
               Dim WappEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, iEx)
               WappEx.ErrorNumber = enuExceptionNumber.AU2x5609_PreTest_Error
               Trace.TraceError("Error : " & WappEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw WappEx
           Finally
               ' Clears the presentation reference whether the checks passed, stopped early or
               ' threw.
               pre = Nothing
           End Try
           TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
           Return MyBase.PreTest()
       End Function

       ''' <summary>
       ''' Scores all or nothing: 0 with the Html_Response_A message when the encrypt-with-password
       ''' control does not read as pressed, otherwise 100 with the well-done message. Both outcomes
       ''' return Ok, so a non-Ok state never comes from the scoring.
       ''' </summary>
       Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

           TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
           ' A fresh Result is assigned before the try, so the caller's variable is replaced even
           ' if the check below throws.
           result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
           Try

               'On vérifie que la présentation est chiffrée par un mot de passe
               If (My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileDocumentEncrypt") = False) Then
                   result.Score = 0
                   result.Message = Resources.GetStringValue("Html_Response_A")
                   TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                   ' A missing password is a valid wrong answer, not an error, so Ok
                   ' is still returned along with the failure message.
                   Return New ReadyState(ReadyState.EnuReadyState.Ok)
               Else
                   ' The passing branch falls through to the shared trace and Ok return at the end
                   ' of the method.
                   result.Score = 100
                   result.Message = Resources.HtmlWellDone
               End If


           Catch bex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "Test")
               Throw
           Catch iEx As System.Exception
               Dim WappEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, iEx)
               ' Wrapped with 2214602, the Test number.
               WappEx.ErrorNumber = enuExceptionNumber.AU2x5609_Test_Error
               Trace.TraceError("Error : " & WappEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "Test")
               Throw WappEx
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
           Return New ReadyState(ReadyState.EnuReadyState.Ok)
       End Function

       Public Overrides Function TestComplete() As AssignedUnit.ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
           Try
               ' CommonTasks decides whether the full cleanup below runs at all; any non-Ok state
               ' skips restoring settings and closing files.
               Dim ready As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   'supprimer les fichiers inutiles
                   If ready.ReadyState = ReadyState.EnuReadyState.None Then
                       ' A None state still gets the working and template folders cleared; if that
                       ' cleanup fails, its state is returned in place of None, otherwise None is
                       ' returned.
                       Dim completeResulMsg As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                       If completeResulMsg.ReadyState <> ReadyState.EnuReadyState.Ok Then
                           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                           Return completeResulMsg
                       End If

                   End If

                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   ' Any non-Ok state other than None is returned without cleanup.
                   Return ready
               End If

               'Restauration des paramètres utilisateur
               My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

               'Fermeture du fichier de travail
               My.Component.TestComplete.CloseWorkingFile(Resources, 1)


               'Fermeture des autres documents
               ready = My.Component.TestComplete.CloseOtherFiles(Resources)
               ' By this point the presentation settings are restored and working file 1 is
               ' closed; other documents must close with Ok before the application settings are
               ' restored and the folders cleared.
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return ready
               End If


               'Restauration des paramètres utilisateur

               My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

               'supprimer les fichiers inutiles
               ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
               ' Clears the working and template folders only after the application settings are
               ' back, and stops on the first non-Ok state.
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return ready
               End If

               'Final tasks
               ready = My.Component.TestComplete.FinalTasks(Resources, Paths)
               ' The last step; only when it returns Ok does the base class give the final state.
               If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return ready
               End If

           Catch wEx As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw
           Catch iEx As System.Exception
               Dim WappEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, iEx)
               ' Wrapped with 2214603, the TestComplete number.
               WappEx.ErrorNumber = enuExceptionNumber.AU2x5609_TestComplete_Error
               Trace.TraceError("Error : " & WappEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw WappEx
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
           Return MyBase.TestComplete()
       End Function

#End Region


#Region "enum"

       ''' <summary>
       ''' One number per phase, consecutive in method order from 2214598 for PreInit to 2214603 for
       ''' TestComplete; for example, a general exception during PreTest surfaces as a
       ''' WindowsApplicationException numbered 2214601.
       ''' </summary>
       Friend Enum enuExceptionNumber
           'Error
           AU2x5609_PreInit_Error = 2214598
           AU2x5609_Init_Error = 2214599
           AU2x5609_InitComplete_Error = 2214600
           AU2x5609_PreTest_Error = 2214601
           AU2x5609_Test_Error = 2214602
           AU2x5609_TestComplete_Error = 2214603
       End Enum

#End Region

   End Class
