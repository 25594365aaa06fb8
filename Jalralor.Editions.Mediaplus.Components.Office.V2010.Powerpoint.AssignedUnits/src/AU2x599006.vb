' Runs one assigned unit through the lifecycle stages PreInit, Init, InitComplete, PreTest, Test
' and TestComplete, each overriding AssignedUnitModel. PreInit checks the resources and that the
' HTML page exists under the animated base URI, then prepares the HTML container. Init copies and
' extracts the animation file into the personal folder and points the container at the page. Test
' reads variables from the "flash" element in that container to fill the score and message, and
' TestComplete deletes the personal folder and closes the container, or returns a warning dialog
' state when deletion fails. The stages share Paths and Resources, so the folder Init fills sits
' inside the path TestComplete removes, and each stage rethrows a WindowsApplicationException
' unchanged but wraps any other exception with its own number from the enum.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports System.Windows.Forms

Friend Class AU2x599006
       Inherits AssignedUnitModel

	''' <summary>
	''' Error numbers set on wrapped exceptions, one per stage, so a logged number tells which stage
	''' failed; the values run from 2214892 for PreInit to 2214897 for TestComplete.
	''' </summary>
	Private Enum enuExceptionNumber
		AU2x599006_PreInit_Error = 2214892
		AU2x599006_Init_Error = 2214893
		AU2x599006_InitComplete_Error = 2214894
		AU2x599006_PreTest_Error = 2214895
		AU2x599006_Test_Error = 2214896
		AU2x599006_TestComplete_Error = 2214897
	End Enum

#Region "Property"
       Public Overrides ReadOnly Property Type() As enuAuType
           Get
               ' Reports the unit as the Html kind, matching the HTML container the stages drive.
               Return enuAuType.Html
           End Get
       End Property
       Public Overrides ReadOnly Property Guid() As Guid
           Get

           End Get
       End Property

       ''' <summary>
       ''' Shadows rather than overrides the base member, so code that reaches this object through
       ''' an AssignedUnitModel reference gets the base Paths, while the stages here read the
       ''' backing field pioPaths.
       ''' </summary>
       Protected Shadows Property Paths() As Component.Paths
           Get
               Return pioPaths
           End Get
           Set(ByVal value As Component.Paths)
               pioPaths = value
           End Set
       End Property
#End Region

#Region "Methodes"
       ''' <summary>
       ''' Ends with MyBase.PreInit only when both checks return Ok; a non-Ok state from either
       ''' check is handed back as is, so the caller sees the reason and the container is not
       ''' prepared.
       ''' </summary>
       Public Overrides Function PreInit() As ReadyState


           '-------------------------------------------------------------------
           '-Déclarations des variables
           '-------------------------------------------------------------------
           Dim pioCommon As New Tools.Common()

           '-------------------------------------------------------------------
           '-Trace
           '-------------------------------------------------------------------
           TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
           Try
               '-------------------------------------------------------------------
               '-Initialisation de la ressource
               '-------------------------------------------------------------------
               Dim oState As ReadyState = My.Component.PreInit.initAU(Resources)
               If oState.ReadyState <> enuReadyState.Ok Then
                   Return oState
               End If

               '-------------------------------------------------------------------
               '-Vérification de l'existance du fichier html 
               '-------------------------------------------------------------------
               Dim pathfile As String = pioCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetStringValue("HtmlContainer_FileName_MES"))
               oState = My.Component.PreInit.IsHtmlFileExist(pathfile, Resources)
               If oState.ReadyState <> enuReadyState.Ok Then
                   Return oState
               End If
               '--------------------------------------------------------------------------------
               '-Initialisation du Html Container
               '--------------------------------------------------------------------------------
               My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
               Throw
           Catch ex As Exception
               ' Any other exception is wrapped with the PreInit number, logged through Trace, and
               ' the new exception is thrown with the original kept as inner exception.
               Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la " &
                               "classe : " & Me.GetType.ToString(), ex)
               err.ErrorNumber = enuExceptionNumber.AU2x599006_PreInit_Error
               Trace.TraceError("Error : " & err.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
               Throw err

           Finally
               ' Runs on success, on the early returns and on a throw alike.
               pioCommon = Nothing
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
           ' On success the caller receives the state produced by the base model.
           Return MyBase.PreInit()
       End Function
       ''' <summary>
       ''' Puts the unit's files into the personal folder and sets the container's content; a
       ''' failure anywhere stops before MyBase.Init is reached.
       ''' </summary>
       Public Overrides Function Init() As ReadyState
           '-------------------------------------------------------------------
           '-Déclarations des variables
           '-------------------------------------------------------------------
           Dim foldersInfos As FolderInfos = Nothing
           Dim fileInfos As FileInfos = Nothing
           Dim pioCommon As New Tools.Common()
           TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

           Try

               '----------------------------------------------------------------------------------------------------------
               '-On instancie les objets nécessaires à la copie des fichiers sources vers le répertoire de destination --
               '----------------------------------------------------------------------------------------------------------
               foldersInfos = New FolderInfos()
               ' Source is the Anims folder under SourceFilePath; the destination is the
               ' Var_MES_Reference folder under the personal path, which TestComplete later
               ' deletes as a whole.
               foldersInfos.SourceFolder = System.IO.Path.Combine(Paths.SourceFilePath, "Anims")
               foldersInfos.DestinationFolder = System.IO.Path.Combine(Paths.FullPersonalPath(Resources), Resources.GetStringValue("Var_MES_Reference"))

               ' One source/destination name pair is added, File_SourceName_1 to
               ' File_DestinationName_1, although the list can hold more.
               fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
               foldersInfos.FileInfosList.Add(fileInfos)
               ' Copying runs before extraction; the extraction below reads the source file in
               ' Anims, not the copied one, and writes into the same destination folder.
               Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos, False)
               ' On extrait le composant depuis son ressource
               Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.ExtractFile(System.IO.Path.Combine(foldersInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), foldersInfos.DestinationFolder, True)

               ' Set only after the files are in place, so the container is pointed at content
               ' that has just been copied and extracted.
               My.Component.ApplicationManager.HtmlContainer().SetContentPath(pioCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
               Throw
           Catch ex As Exception

               Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la " &
                                   "classe : " & Me.GetType.ToString(), ex)
               err.ErrorNumber = enuExceptionNumber.AU2x599006_Init_Error
               Trace.TraceError("Error : " & err.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
               Throw err
           Finally
               ' Clears the locals whether Init succeeds or throws.
               foldersInfos = Nothing
               fileInfos = Nothing
               '--------------------------------------------------------------------------------
               '-Libération de la mémoire initialisée ci-dessus
               '--------------------------------------------------------------------------------
               pioCommon = Nothing
           End Try
           TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
           Return MyBase.Init()
       End Function

       ''' <summary>
       ''' Runs the final tasks with the shared Resources and Paths and ends with
       ''' MyBase.InitComplete only when they return Ok.
       ''' </summary>
       Public Overrides Function InitComplete() As ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
           Try
               ' The flag is set to False before FinalTasks runs, so every InitComplete call
               ' starts with it off.
               My.Component.InitComplete.testSave = False
               '----------------------------------------------------------------------------------
               '-Exécution des taches finales dans Initcomplete
               '----------------------------------------------------------------------------------

               Dim oState As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
               ' A non-Ok state closes the trace and returns early, skipping MyBase.InitComplete.
               If oState.ReadyState <> enuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                   Return oState
               End If
           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
               Throw
           Catch ex As Exception
               ' The message reuses the Init wording; the InitComplete number is what tells the
               ' two stages apart in the log.
               Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la " &
                               "classe : " & Me.GetType.ToString(), ex)
               err.ErrorNumber = enuExceptionNumber.AU2x599006_InitComplete_Error
               Trace.TraceError("Error : " & err.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
               Throw err
           End Try
           TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

           Return MyBase.InitComplete()
       End Function

       ''' <summary>
       ''' Adds only tracing and the shared error handling around MyBase.PreTest.
       ''' </summary>
       Public Overrides Function PreTest() As ReadyState
           '-------------------------------------------------------------------
           '-Trace
           '-------------------------------------------------------------------
           TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

           Try

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
               Throw
           Catch ex As Exception
               '--------------------------------------------------------------------------------
               '-Gestion des erreurs non connues
               '--------------------------------------------------------------------------------
               Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
               err.ErrorNumber = enuExceptionNumber.AU2x599006_PreTest_Error
               Trace.TraceError("Error : " & err.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
               Throw err
           End Try
           '-------------------------------------------------------------------
           '-Trace
           '-------------------------------------------------------------------
           TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
           Return MyBase.PreTest()
       End Function
       ''' <summary>
       ''' Fills the ByRef result from variables of the "flash" element: Bravo gives the score,
       ''' ItemsChecked or ItemsNotChecked give the item list, and NoCheck picks the message when
       ''' the score is 0.
       ''' </summary>
       Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
           '-------------------------------------------------------------------
           '-Déclarations des variables
           '-------------------------------------------------------------------
           Dim checkedItems As String
           Dim notCheckedItems As String
           '-------------------------------------------------------------------
           '-Trace
           '-------------------------------------------------------------------
           TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

           Try
               '--------------------------------------------------------------------------------
               '-Instance du test
               '--------------------------------------------------------------------------------
               result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
               ' Bravo goes through CBool, so true gives 100 and false gives 0, with no partial
               ' score; a value CBool cannot convert raises InvalidCastException, which the
               ' general catch wraps with the Test number.
               result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})) = True, 100, 0)
               ' Read before the branch although only the failure branch uses it, so a bad NoCheck
               ' value fails the stage even when Bravo is true.
               Dim noCheckItem = CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))
               If result.Score = 100 Then
                   ' If GetVariable returns Nothing, ToString throws NullReferenceException and
                   ' the error is wrapped with the Test number.
                   checkedItems = My.Component.ApplicationManager.HtmlContainer().InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString
                   ' The checked items are HTML-encoded before CreateMESItems puts them into the
                   ' Html_WellDone_MES text.
                   result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), My.Component.Test.HtmlEncode(checkedItems))

               Else
                   ' Example: Bravo false and NoCheck true give score 0 and a message from
                   ' Html_Response_A_MES; NoCheck false gives Html_Response_B_MES with the same
                   ' encoded ItemsNotChecked list.
                   notCheckedItems = My.Component.ApplicationManager.HtmlContainer().InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString
                   If noCheckItem Then
                       result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(notCheckedItems))
                   Else

                       result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(notCheckedItems))
                   End If
               End If

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
               Throw
           Catch ex As Exception
               '--------------------------------------------------------------------------------
               '-Gestion des erreurs non connues
               '--------------------------------------------------------------------------------
               Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
               err.ErrorNumber = enuExceptionNumber.AU2x599006_Test_Error
               Trace.TraceError("Error : " & err.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
               Throw err

           End Try
           '-------------------------------------------------------------------
           '-Trace
           '-------------------------------------------------------------------
           TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
           ' Returns Ok directly rather than calling MyBase.Test, so the outcome reaches the
           ' caller only through the ByRef result.
           Return New ReadyState(ReadyState.EnuReadyState.Ok)


       End Function
       ''' <summary>
       ''' Deletes the whole personal path; when that fails the container stays open and
       ''' MyBase.TestComplete is not reached.
       ''' </summary>
       Public Overrides Function TestComplete() As ReadyState
           '-------------------------------------------------------------------
           '-Déclarations des variables
           '-------------------------------------------------------------------
           Dim boiteTest As New MessageBoxContent
           Dim pioCommon As New Tools.Common
           '-------------------------------------------------------------------
           '-Trace
           '-------------------------------------------------------------------
           TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

           Try

               ' A false return, not an exception, marks the failed deletion, and it turns into a
               ' dialog state instead of an error.
               If Not pioCommon.DeleteComplete(Paths.FullPersonalPath(Resources)) Then
                   With boiteTest
                       '--------------------------------------------------------------------------------
                       '-Le fichier courant n'a pas pu être supprimé pour le moment, c'est certainement déjà le cas. 
                       'On informe l'utilisateur afin qu'il soit en mesure de corriger par la suite
                       '--------------------------------------------------------------------------------
                       .Message = Resources.GetStringValue("General_Message_AO")
                       .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                       .Buttons = MessageBoxButtons.OK
                       .Icon = MessageBoxIcon.Exclamation
                   End With
                   '-------------------------------------------------------------------
                   '-Trace
                   '-------------------------------------------------------------------
                   TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
                   ' The state carries the message box content so the caller can show it and wait
                   ' for the user before going on.
                   Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, boiteTest)
                   '--------------------------------------------------------------------------------
                   '-Si l'objet a bien été supprimé alors on ferme le conteneur Html
                   '--------------------------------------------------------------------------------
               Else
                   ' The container is closed only after the folder it displayed from has been
                   ' removed.
                   My.Component.ApplicationManager.CloseHtmlContainer()
               End If

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
               Throw
           Catch ex As Exception
               '--------------------------------------------------------------------------------
               '-Gestion des erreurs non connues
               '--------------------------------------------------------------------------------
               Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
               err.ErrorNumber = enuExceptionNumber.AU2x599006_TestComplete_Error
               Trace.TraceError("Error : " & err.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
               ' Wrapped with the TestComplete number, so a failed close or delete that throws is
               ' told apart from the dialog path above.
               Throw err

           End Try
           '-------------------------------------------------------------------
           '-Trace
           '-------------------------------------------------------------------
           TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
           ' Reached only when deletion succeeded and the container was closed.
           Return MyBase.TestComplete()
       End Function

#End Region

End Class
