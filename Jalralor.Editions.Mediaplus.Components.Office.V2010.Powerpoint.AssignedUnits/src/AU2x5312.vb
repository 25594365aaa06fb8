' Runs one PowerPoint exercise through the phases inherited from AssignedUnitModel. PreInit checks
' the application and saves user settings. Init copies the source presentation into the working
' folder and opens it. InitComplete tags shapes, the slide master and the layout, then saves.
' PreTest validates the file, Test scores the answer, and TestComplete restores settings and
' closes files. State passes between phases only through the private fields, so the phases must
' run in that order: settings saved in PreInit, the shape count from InitComplete, and the title
' state and layout from PreTest are all reused later. Errors that are not
' WindowsApplicationException are wrapped with a phase-specific number, and the class is compiled
' only when DTctPPT2007 is defined.
#If DTctPPT2007 Then
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports System.IO
Imports System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.My
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Représente la classe de la component pptx.component.002.521.12.vb
''' </summary>
Friend Class AU2x5312
    Inherits AssignedUnitModel

    #Region " Var prives "
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then given to Init and to both restore calls in
    ''' TestComplete. It is never cleared, so it holds the values from the last PreInit.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Handed to TagShapeOk in PreTest together with the title tag name. Test reads its ShapeIndex
    ''' to find the title shape on slide 1, and TestComplete resets it.
    ''' </summary>
    Dim oShapeStateTitle As Tools.Tag.ShapeState
    ''' <summary>
    ''' Set from the count returned by TagDesignSM in InitComplete and given to IsSlideMasterOK in
    ''' PreTest. It stays 0 if InitComplete has not run on this instance.
    ''' </summary>
    Dim iShapeCount As Integer = 0
    ''' <summary>
    ''' Given to IsSlideMasterOK in PreTest and then read by CheckMask, which dereferences its first
    ''' shape. TestComplete resets it in its Finally block.
    ''' </summary>
    Dim oCustomlayout As CustomLayout = Nothing
    #End Region

    #Region " Constructeur "
    ''' <summary>
    ''' Contructeur d'initialisation de la classe
    ''' </summary>
    Public Sub New()

    End Sub
    #End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Paths is used both as an object (SourceFilePath, FullTemplatePath) and through its default
    ''' member with Resources. The default member yields the working folder that receives the copied
    ''' file, and PreTest looks in that folder for the file.
    ''' </summary>
    Protected Property Paths() As Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Components.Office.V2010.Powerpoint.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    #Region " PreInit "
    ''' <summary>
    ''' PreInitialisation de la classe 
    ''' </summary>
    ''' <returns> Return the readystate of the component </returns>
    ''' <remarks>Do actions needing to get a working powerpoint file
    ''' the working file are searched and assigned in init workflow function.
    ''' Must be overriden in every calss that inherits from AssignedUnit
    ''' </remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Dim oReadyState As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Each check returns at its first state other than Ok, and MyBase.PreInit is
            ' reached only when all of them pass.
            oReadyState = My.Component.PreInit.initAU(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Runs only after initAU, the installation check and the dialog check have all
            ' returned Ok.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Saved here, before later phases change anything, so TestComplete can put the
            ' application back with RestoreParamApplication.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim genericExceptionToThrow As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) _
                With {.ErrorNumber = enuExceptionNumber.AU2x5312_PreInit_Error}

            Trace.TraceError("Error : " & genericExceptionToThrow.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw genericExceptionToThrow
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok. The base PreInit then supplies the final
        ' state.
        Return MyBase.PreInit()

    End Function
    #End Region

    #Region " Init "
    ''' <summary>
    ''' Initialisation de la classe 
    ''' </summary>
    ''' <remarks>Do actions needing to get a working powerpoint file
    ''' the working file are searched and assigned in init workflow function.
    ''' Must be overriden in every calss that inherits from AssignedUnit
    ''' </remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim myFileInfo As Base.Component.FileInfos
        Dim infosCompleteFolder As Base.Component.FolderInfos
        Dim oPresentation As Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Le bloc qui suit et le bloc suivant s'occupe de la copie du fichier de travail
            infosCompleteFolder = New Base.Component.FolderInfos
            ' The source is the template folder and the destination is the working folder. Both
            ' file names come from resources, so the copy can give the file a new name.
            infosCompleteFolder.SourceFolder = Me.Paths.SourceFilePath
            infosCompleteFolder.DestinationFolder = Me.Paths(Resources)

            myFileInfo = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            infosCompleteFolder.FileInfosList.Add(myFileInfo)

            ' The copy must finish before Open, because Open uses the destination folder and the
            ' destination name.
            Base.Component.FileSystem.FileCopy(infosCompleteFolder, False)

            ApplicationManager.Application.Activate()
            ' The three flags are ReadOnly, Untitled and WithWindow. The copy therefore opens
            ' editable, under its own file name, and in a window, which the next line needs
            ' because it maximizes ActiveWindow.
            oPresentation = ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(infosCompleteFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            If oPresentation IsNot Nothing Then ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

            ' Both calls receive the object filled in PreInit, so Init depends on PreInit having
            ' run first.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim genericExceptionToThrow As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) _
                With {.ErrorNumber = enuExceptionNumber.AU2x5312_Init_Error}

            Trace.TraceError("Error : " & genericExceptionToThrow.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw genericExceptionToThrow
        Finally
            ' Libération des objets
            infosCompleteFolder = Nothing
            ' These locals are released whether or not Init fails. The presentation itself stays
            ' open in PowerPoint; only the reference is dropped.
            myFileInfo = Nothing
            oPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only when no exception occurred. The base Init gives the state.
        Return MyBase.Init()

    End Function
    #End Region

    #Region " InitComplete "
    ''' <summary>
    ''' InitComplete de la classe 
    ''' </summary>
    ''' <returns> Return the readystate of the component </returns>
    ''' <remarks>Do actions needing to get a working powerpoint file
    ''' the working file are searched and assigned in init workflow function.
    ''' Must be overriden in every calss that inherits from AssignedUnit
    ''' </remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim oTag As New Tools.Tag

        Dim oReadyState As Base.AssignedUnit.ReadyState

        Dim oPresentation As Presentation = Nothing

        Dim myCommon As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Create you tags here
            ' Récupération de la présentation active

            oPresentation = ApplicationManager.Application.ActivePresentation
            ' Works on whatever presentation is active, which after Init is the working copy that
            ' Init opened and maximized.
            My.Component.InitComplete.CommonTasks(oPresentation)
            ' Simplification du document

            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
            ' Tags slide 1, the same slide where PreTest later looks for the title tag and where
            ' Test reads the answer.
            My.Component.InitComplete.TagShapes(oPresentation, 1, False)

            ' The count returned here is kept in iShapeCount so IsSlideMasterOK can compare
            ' against it in PreTest.
            iShapeCount = oTag.TagDesignSM(oPresentation, 0)
            ' The layout is looked up by the name of slide 1's custom layout, so the tags land on
            ' the layout that slide actually uses.
            oTag.TagSlideMasterLayout(myCommon.GetMasterCustomLayout(oPresentation.Slides(1).CustomLayout.Name, oPresentation, 1))

            ' The FileSave ribbon command writes the tags into the working file on disk, which
            ' PreTest locates by path.
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


            ' A state other than Ok is returned without calling MyBase.InitComplete.
            oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim genericExceptionToThrow As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) _
                With {.ErrorNumber = enuExceptionNumber.AU2x5312_InitComplete_Error}

            Trace.TraceError("Error : " & genericExceptionToThrow.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw genericExceptionToThrow
        Finally

            oPresentation = Nothing
            oTag = Nothing
            myCommon = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Reached only when FinalTasks returned Ok.
        Return MyBase.InitComplete()
    End Function
    #End Region

    #Region " PreTest "
    ''' <summary>
    ''' PreTest de la classe 
    ''' </summary>
    ''' <returns> Return the readystate of the component </returns>
    ''' <remarks>Do actions needing to get a working powerpoint file
    ''' the working file are searched and assigned in init workflow function.
    ''' Must be overriden in every calss that inherits from AssignedUnit
    ''' </remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim oReadyState As Base.AssignedUnit.ReadyState

            ' Every check below follows the same pattern: trace the exit and return the first
            ' state that is not Ok. The later checks rely on the earlier ones having passed.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ApplicationManager.Activate(False)

            ' The path is rebuilt the same way Init built it: the working folder plus
            ' File_DestinationName_1. The checks that follow all use the oPresentation that is
            ' passed here.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 4)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Slide 1 and the Var_TagTitle name match what InitComplete tagged. The state passed
            ' in here is the one Test uses for the shape index.
            oReadyState = My.Component.PreTest.TagShapeOk(Resources, oPresentation, 1, Resources.GetStringValue("Var_TagTitle"), oShapeStateTitle, True)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            ' Uses iShapeCount from InitComplete and the oCustomlayout field. CheckMask reads the
            ' same layout, so it must stay after this check.
            oReadyState = My.Component.PreTest.IsSlideMasterOK(Resources, oPresentation, iShapeCount, 1, oCustomlayout, 0, 1)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Runs last, and only on a presentation that passed every structural check above.
            oReadyState = CheckMask(Resources, oPresentation, oCustomlayout)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim genericExceptionToThrow As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) _
                With {.ErrorNumber = enuExceptionNumber.AU2x5312_PreTest_Error}

            Trace.TraceError("Error : " & genericExceptionToThrow.ToString)


            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw genericExceptionToThrow
        Finally

            oPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check, including CheckMask, returned Ok.
        Return MyBase.PreTest()
    End Function
    #End Region

    #Region " Test "
    ''' <summary>
    ''' Test de la classe 
    ''' </summary>
    ''' <param name="result">Return the result of the cas test </param>
    ''' <returns> Return the readystate of the component </returns>
    ''' <remarks>Do actions needing to get a working powerpoint file
    ''' the working file are searched and assigned in init workflow function.
    ''' Must be overriden in every calss that inherits from AssignedUnit
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced at the start of every call, so the caller never sees a score left
        ' over from an earlier run.
        result = New Interfaces.AssignedUnit.Result

        ' This line sits outside the Try, so a failure while reading ActivePresentation reaches
        ' the caller without the Test error wrapping.
        oPresentation = ApplicationManager.Application.ActivePresentation
        Try

            ' The shape is found through the index stored in PreTest. If that title shape's preset
            ' is msoTextEffect24, the score is 100 with the well-done message; any other preset
            ' gives 0 with Html_Response_A.
            If oPresentation.Slides(1).Shapes(oShapeStateTitle.ShapeIndex).TextEffect.PresetTextEffect <> MsoPresetTextEffect.msoTextEffect24 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer still returns Ok, because readiness and the score are
                ' separate. The score goes back through result.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the title shape carries the expected preset.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim genericExceptionToThrow As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) _
                With {.ErrorNumber = enuExceptionNumber.AU2x5312_Test_Error}

            Trace.TraceError("Error : " & genericExceptionToThrow.ToString)


            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw genericExceptionToThrow
        Finally

            oPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Both branches return Ok, so callers must read result.Score to know whether the answer
        ' was right.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    #End Region

    #Region " TestComplete "
    ''' <summary>
    ''' TestComplete de la classe 
    ''' </summary>
    ''' <returns> Return the readystate of the component </returns>
    ''' <remarks>Do actions needing to get a working powerpoint file
    ''' the working file are searched and assigned in init workflow function.
    ''' Must be overriden in every calss that inherits from AssignedUnit
    ''' </remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' La fonction vérifie d'abord si l'application a été lancée

            Dim oReadyState As Base.AssignedUnit.ReadyState

            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' None is the only state that triggers the extra folder
                ' cleanup.
                If oReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Cleans up the working folder and the full template path. If the cleanup
                    ' fails, its state replaces the original one.
                    Dim oReadyStateBis As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyStateBis.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateBis
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Otherwise the original state is returned, including None after a successful
                ' cleanup.
                Return oReadyState
            End If

            ' Presentation parameters are restored while the working file is still open.
            ' Application parameters are restored only after the other files are closed.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The same folder cleanup also runs on the normal path, after application settings are
            ' restored.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Only when every earlier step returned Ok does control reach the base TestComplete.
            oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim genericExceptionToThrow As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) _
                With {.ErrorNumber = enuExceptionNumber.AU2x5312_TestComplete_Error}

            Trace.TraceError("Error : " & genericExceptionToThrow.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw genericExceptionToThrow
        Finally

            ' Because this is in Finally, early returns and exceptions also reset the title state
            ' and layout. pioUserParameters and iShapeCount keep their values.
            oShapeStateTitle = Nothing
            oCustomlayout = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
    #End Region

    #Region " Autres "
    ''' <summary>
    ''' Returns ShowDialogAndStartAgain when msoTextEffect24, the preset Test expects on slide 1's
    ''' title, sits on the slide master's third shape or on the layout's first shape. Test only
    ''' credits the effect when it is on slide 1's title.
    ''' </summary>
    Private Function CheckMask(ByVal resources As Base.V1.ResourceManager, ByVal oPresentation As Presentation, ByVal oCustomLayout As CustomLayout) As Base.AssignedUnit.ReadyState
        Dim oReadyState As Base.AssignedUnit.ReadyState
        Dim messageReadyState As New Base.V1.Forms.MessageBoxContent
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckMask")

        Try
            ' The warning is built before the check and attached to the returned state in both
            ' branches.
            With messageReadyState
                .Message = resources.GetStringValue("General_Message_N")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With


            ' VB Or does not short-circuit, so both sides are always evaluated. A missing third
            ' master shape or a Nothing layout throws and comes back wrapped with the CheckMask
            ' number.
            If oPresentation.SlideMaster.Shapes(3).TextEffect.PresetTextEffect = MsoPresetTextEffect.msoTextEffect24 _
       Or oCustomLayout.Shapes(1).TextEffect.PresetTextEffect = MsoPresetTextEffect.msoTextEffect24 Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckMask", "ShowDialogAndStartAgain")
                ' PreTest returns this state unchanged, so the caller shows the warning and starts
                ' again.
                oReadyState = New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageReadyState)
            Else
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckMask", "OK")
                oReadyState = New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok, messageReadyState)
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckMask")
            Throw
        Catch ex As Exception
            Dim genericExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex) _
       With {.ErrorNumber = enuExceptionNumber.AU2x5312_CheckMask_Error}

            Trace.TraceError("Error : " & genericExceptionToThrow.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckMask")
            Throw genericExceptionToThrow
        End Try

        ' oReadyState is always assigned here, because every path out of the Try either sets it or
        ' throws.
        Return oReadyState
    End Function
    #End Region

    #Region " Erreurs "
    ''' <summary>
    ''' Each member is set as ErrorNumber by exactly one method when it wraps an unexpected
    ''' exception, so a logged number identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5312_PreInit_Error = 2214215
        AU2x5312_Init_Error = 2214216
        AU2x5312_InitComplete_Error = 2214217
        AU2x5312_PreTest_Error = 2214218
        AU2x5312_Test_Error = 2214219
        AU2x5312_TestComplete_Error = 2214220
        AU2x5312_CheckMask_Error = 2214858
    End Enum
    #End Region
End Class
#End If
