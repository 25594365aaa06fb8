' Runs one PowerPoint exercise through the plugin's six-phase lifecycle: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the environment and saves the
' user's application parameters. Init copies the exercise file and opens it. InitComplete tags
' shapes on slide 4 and saves. PreTest validates the presentation and records the tagged picture's
' state in oReturn. Test grades from that picture's top crop, and TestComplete restores the saved
' parameters and closes the files. The fields carry state between phases, so the phases must run
' in this order on one instance.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core

Friend Class AU2x5321
       Inherits AssignedUnitModel

#Region " Champs "
       ''' <summary>
       ''' Filled by SaveParamApplication in PreInit, extended by SaveParamPresentation in Init, and
       ''' read back by the two Restore calls in TestComplete.
       ''' </summary>
       Private pioUserParameters As Tools.UserParameters
       ''' <summary>
       ''' Shape state found by CheckPresentationShape in PreTest; Test depends on its ShapeIndex,
       ''' so Test needs PreTest to have run first on this instance.
       ''' </summary>
       Private oReturn As Tools.Tag.ShapeState
       ''' <summary>
       ''' Created with the instance and set to Nothing in TestComplete, so PreTest cannot run again
       ''' on the same instance afterwards.
       ''' </summary>
       Private oTag As New Tag

#End Region

#Region " Propriétés "
       ''' <summary>
       ''' Returns the empty Guid rather than a value specific to this unit.
       ''' </summary>
       Public Overrides ReadOnly Property Guid() As System.Guid
           Get
               Return System.Guid.Empty
           End Get
       End Property

       ''' <summary>
       ''' Typed view over the base class's pioPaths field; the getter's CType throws if the stored
       ''' object is not a Component.Paths.
       ''' </summary>
       Protected Property Paths() As Component.Paths
           Get
               Return CType(MyBase.pioPaths, Component.Paths)
           End Get
           Set(ByVal value As Component.Paths)
               MyBase.pioPaths = value
           End Set
       End Property
#End Region

#Region " Méthodes "

       ''' <summary>
       ''' PreInit method (note: is call just one time for all unit)
       ''' </summary>
       ''' <remarks>Should not throw exception</remarks>
       Public Overrides Function PreInit() As AssignedUnit.ReadyState
           Dim oReadyState As AssignedUnit.ReadyState

           ' trace
           TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
           ' Each check below returns the first non-Ok ReadyState it gets, so later checks and the
           ' base PreInit run only when every earlier one is Ok.
           Try

               'Initialisation application
               oReadyState = My.Component.PreInit.initAU(Resources)
               ' Unlike the two checks after it, this early return does not call FinTrace.
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then Return oReadyState


               'Verification if a software is Active
               oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                   Return oReadyState
               End If

               'Verification if a dialogbox is open
               oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                   Return oReadyState
               End If

               ' Runs only after the install and dialog-box checks succeed. The parameters saved
               ' next are the ones TestComplete restores.
               My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

               'Save parameters
               pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
           Catch ex As Common.Exceptions.WindowsApplicationException
               ' A WindowsApplicationException is rethrown unchanged. Any other exception goes to
               ' the next handler, which wraps it with this phase's enuExceptionNumber, logs it
               ' and throws the wrapper. Every phase uses this same pattern.
               TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
               Throw
           Catch ex As System.Exception
               Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
               _ex.ErrorNumber = enuExceptionNumber.AU2x5321_PreInit_Error

               ' Alimente les traces
               Trace.TraceError("Error : " & _ex.ToString())
               ' trace
               TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
               Throw _ex
           End Try
           ' trace
           TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
           ' The base result is returned only when every check above passed and no exception was
           ' raised.
           Return MyBase.PreInit()
       End Function


       ''' <summary>
       ''' Init method (note: is call for each unit)
       ''' </summary>
       ''' <remarks>Should not throw exception</remarks>
       Public Overrides Function Init() As AssignedUnit.ReadyState


           Dim _FileInfos As Client.Plugin.Base.Component.FileInfos
           Dim _FoldersInfos As Client.Plugin.Base.Component.FolderInfos
           Dim _Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
           ' trace
           TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

           Try
               ' The source folder comes from Paths.SourceFilePath. The destination comes from
               ' Paths indexed by Resources, the same expression PreTest uses to locate the copied
               ' file.
               _FoldersInfos = New Client.Plugin.Base.Component.FolderInfos
               _FoldersInfos.SourceFolder = Paths.SourceFilePath
               _FoldersInfos.DestinationFolder = Paths(Resources)
               ' One source/destination name pair is taken from resources, and only this pair is
               ' copied.
               _FileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
               _FoldersInfos.FileInfosList.Add(_FileInfos)
               ' Copy file
               Client.Plugin.Base.Component.FileSystem.FileCopy(_FoldersInfos, False)

               ' Opens the copied file by its full path. With the PowerPoint interop arguments, it
               ' opens not read-only, not untitled, and with a window.
               _Presentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(_FoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
                                                                                         MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

               ' Maximizing only happens when Open returned a presentation. It acts on
               ' ActiveWindow, meaning the window just opened.
               If Not _Presentation Is Nothing Then
                   My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
               End If

               'Save parameters
               My.Component.Init.SaveParamPresentation(pioUserParameters)

               ' Runs after SaveParamPresentation, so the presentation-level parameters are
               ' already in pioUserParameters.
               My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

           Catch ex As Common.Exceptions.WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
               Throw
           Catch ex As System.Exception
               Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
               _ex.ErrorNumber = enuExceptionNumber.AU2x5321_Init_Error

               ' Alimente les traces
               Trace.TraceError("Error : " & _ex.ToString())
               ' trace
               TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
               Throw _ex
           Finally
               ' Only drops the local references. The presentation stays open in PowerPoint for
               ' the later phases.
               _FoldersInfos = Nothing
               _FileInfos = Nothing
               _Presentation = Nothing
           End Try
           ' trace
           TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
           Return MyBase.Init()
       End Function

       ''' <summary>
       ''' InitComplete method (note: is call for each unit)
       ''' </summary>
       ''' <remarks>Should not throw exception</remarks>
       Public Overrides Function InitComplete() As AssignedUnit.ReadyState
           Dim oReadyState As AssignedUnit.ReadyState
           Dim MyPresentation As Microsoft.Office.Interop.PowerPoint.Presentation

           ' trace
           TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
           Try

               ' The phase works on whatever presentation is active, which is expected to be the
               ' one Init opened.
               MyPresentation = My.Component.ApplicationManager.Application.ActivePresentation
               My.Component.InitComplete.CommonTasks(MyPresentation)

               ' Slide 4 is passed here and to ActiveSlide below, and Test reads the picture from
               ' Slides(4) as well.
               My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)
               My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)
               ' Saves through the ribbon's FileSave command, so the tags and slide selection are
               ' persisted in the copied file.
               My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

               ' A non-Ok result from FinalTasks is returned in place of the base InitComplete
               ' result.
               oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                   Return oReadyState
               End If

           Catch ex As Common.Exceptions.WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
               Throw
           Catch ex As System.Exception
               Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
               _ex.ErrorNumber = enuExceptionNumber.AU2x5321_InitComplete_Error

               ' Alimente les traces
               Trace.TraceError("Error : " & _ex.ToString())
               ' trace
               TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
               Throw _ex
           End Try
           ' trace
           TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
           Return MyBase.InitComplete()
       End Function


       ''' <summary>
       ''' PreTest method (note: is call for each unit)
       ''' </summary>
       ''' <remarks>Should not throw exception</remarks>
       Public Overrides Function PreTest() As AssignedUnit.ReadyState

           Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
           Dim oReadyState As AssignedUnit.ReadyState

           ' trace
           TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
           Try

               ' These checks run in a fixed order and stop at the first non-Ok state. Any earlier
               ' state short-circuits the rest, including the CheckPresentationShape call that
               ' fills oReturn.
               oReadyState = My.Component.PreTest.CommonTasks(Resources)
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                   Return oReadyState
               End If

               ' Activates the application manager before any presentation lookup. The False
               ' argument is passed through as is.
               My.Component.ApplicationManager.Activate(False)

               ' oPresentation starts as Nothing and is passed with the path of the file Init
               ' copied. The checks that follow all receive the same variable.
               oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1")))
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                   Return oReadyState
               End If

               oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                   Return oReadyState
               End If

               oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                   Return oReadyState
               End If

               ' CInt on Var_SlideNumber throws if the resource is not numeric. That falls into
               ' the generic handler and is reported as AU2x5321_PreTest_Error.
               oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, CInt(Resources.GetStringValue("Var_SlideNumber")))
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                   Return oReadyState
               End If

               ' This searches ActivePresentation rather than oPresentation, using the slide
               ' number and the Var_TagPicture tag from resources. The result is kept in the field
               ' so Test can reuse ShapeIndex.
               oReturn = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, CInt(Resources.GetStringValue("Var_SlideNumber")), _
                                                                        Resources.GetStringValue("Var_TagPicture"), True)

               ' Both this check and the next compare against Var_NbFormExcepted and use the shape
               ' state just found. This one also passes its AutoShapeType.
               oReadyState = My.Component.PreTest.IsFormDeleted(Resources, oPresentation, CInt(Resources.GetStringValue("Var_NbFormExcepted")), oReturn, oReturn.AutoShapeType)
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                   Return oReadyState
               End If

               oReadyState = My.Component.PreTest.IsFormGrouped(Resources, oPresentation, CInt(Resources.GetStringValue("Var_NbFormExcepted")), oReturn)
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                   Return oReadyState
               End If

           Catch ex As Common.Exceptions.WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
               Throw
           Catch ex As System.Exception
               Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
               _ex.ErrorNumber = enuExceptionNumber.AU2x5321_PreTest_Error

               ' Alimente les traces
               Trace.TraceError("Error : " & _ex.ToString())
               ' trace
               TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
               Throw _ex
           Finally
               ' Only the local reference is cleared; oReturn keeps the shape state for Test.
               oPresentation = Nothing
           End Try
           ' trace
           TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
           Return MyBase.PreTest()
       End Function


       ''' <summary>
       ''' Test method (note: is call for each unit)
       ''' </summary>
       ''' <remarks>Could throw exception</remarks>
       Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
           Dim MyPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

           ' trace
           TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

           ' The caller's result is replaced before any check, so the caller always gets a fresh
           ' Result, even if grading throws.
           result = New AssignedUnit.Result

           ' Recuperation de la présentation active
           MyPresentation = My.Component.ApplicationManager.Application.ActivePresentation

           Try

               With MyPresentation
                   ' The reads before Try are not covered by its handlers. Here, grading uses the
                   ' shape at oReturn.ShapeIndex on slide 4. A CropTop of 0 means the picture was
                   ' not cropped from the top and scores 0; any other value, for example 12.5,
                   ' falls through to 100. If oReturn is Nothing, this throws and is wrapped as
                   ' AU2x5321_Test_Error.
                   If .Slides(4).Shapes(oReturn.ShapeIndex).PictureFormat.CropTop = 0 Then
                       result.Score = 0
                       result.Message = Resources.GetStringValue("Html_Response_A")

                       ' trace
                       TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                       Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                   End If
               End With

               ' This is reached only when CropTop is non-zero, which gives full marks and the
               ' common success message.
               result.Score = 100
               result.Message = Resources.HtmlWellDone

           Catch ex As Common.Exceptions.WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
               Throw
           Catch ex As System.Exception
               Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
               _ex.ErrorNumber = enuExceptionNumber.AU2x5321_Test_Error

               ' Alimente les traces
               Trace.TraceError("Error : " & _ex.ToString())
               ' trace
               TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
               Throw _ex
           Finally
               MyPresentation = Nothing
           End Try
           ' trace
           TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
       End Function


       ''' <summary>
       ''' TestComplete method (note: is call for each unit)
       ''' </summary>
       ''' <remarks>Should not throw exception</remarks>
       Public Overrides Function TestComplete() As AssignedUnit.ReadyState
           Dim oReadyState As AssignedUnit.ReadyState

           ' trace
           TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
           Try

               ' Common Task
               oReadyState = My.Component.TestComplete.CommonTasks(Resources)
               ' When CommonTasks is not Ok, the cleanup below is skipped and that state is
               ' returned. Only the None state first tries to close the files in the working and
               ' template folders, and a failed close returns its own state instead.
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                       Dim oCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                       If Not oCloseState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                           ' trace
                           TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                           Return oCloseState
                       End If
                   End If
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                   Return oReadyState
               End If

               'Restore parameters
               My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
               ' Presentation parameters are restored before the working file is closed.
               ' Application parameters are restored only after the other files are closed, which
               ' undoes the saves of Init and PreInit in reverse order.
               My.Component.TestComplete.CloseWorkingFile(Resources, 1)


               oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                   Return oReadyState
               End If


               My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

               ' The same folder-wide close is done here on the normal path, after the parameters
               ' have been restored.
               oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                   Return oReadyState
               End If

               ' A non-Ok result from FinalTasks takes the place of the base TestComplete result.
               oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
               If Not oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' trace
                   TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                   Return oReadyState
               End If

           Catch ex As Common.Exceptions.WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
               Throw
           Catch ex As System.Exception
               Dim _ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
               _ex.ErrorNumber = enuExceptionNumber.AU2x5321_TestComplete_Error

               ' Alimente les traces
               Trace.TraceError("Error : " & _ex.ToString())
               ' trace
               TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
               Throw _ex
           Finally
               ' This runs on every exit, including the early Returns and rethrows above. It
               ' clears the tag helper and the shape state from PreTest.
               oTag = Nothing
               oReturn = Nothing
           End Try
           ' trace
           TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
           Return MyBase.TestComplete()
       End Function

#End Region

#Region " Les Constantes "

       ''' <summary>
       ''' Liste des constantes octroyées aux erreurs possibles dans le code
       ''' </summary>
       Friend Enum enuExceptionNumber
           ''' <summary>
           ''' There is one consecutive code per phase. Each code is set on the wrapping
           ''' WindowsApplicationException only when a phase catches some other exception type.
           ''' </summary>
           AU2x5321_PreInit_Error = 2214309
           AU2x5321_Init_Error = 2214310
           AU2x5321_InitComplete_Error = 2214311
           AU2x5321_PreTest_Error = 2214312
           AU2x5321_Test_Error = 2214313
           AU2x5321_TestComplete_Error = 2214314
       End Enum
#End Region

   End Class
