' Implements one PowerPoint exercise unit driven through six phases: PreInit, Init and
' InitComplete prepare the exercise, PreTest and Test grade it, and TestComplete tears it down.
' Preparation copies a source presentation into the user's personal folder, opens it maximized,
' tags the shapes on slide 2 and saves it. Grading finds that same file again, runs a chain of
' checks on it, and then scores the table on slide 2 by its row heights and column widths. User
' settings captured in PreInit are kept in a field and handed on in Init and TestComplete, so
' PreInit must run before those phases. Each phase returns the first non-Ok ReadyState it meets,
' rethrows a WindowsApplicationException unchanged, and wraps any other exception with a
' phase-specific error number.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.V1
Imports System.Globalization

''' <summary>
''' Exercise unit whose lifecycle methods override AssignedUnitModel. When a phase passes all of its
''' own checks, it ends by returning the base class implementation. Test is the exception: it builds
''' its own Ok state.
''' </summary>
Friend Class AU2x5411

#Region " Membres "

    Inherits AssignedUnitModel
    ''' <summary>
    ''' User parameters returned by SaveParamApplication in PreInit. Init passes them to
    ''' SaveParamPresentation and FinalTasks, and TestComplete passes them to both restore calls, so
    ''' this one instance spans the whole lifecycle.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get

    End Property
#End Region


#Region " Propriétés "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Propriété : Path
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region


    ''' --------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Erreurs associées à la classe
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------------------------------------------
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Error numbers set on the wrapping WindowsApplicationException, one per phase in call
        ''' order, so a logged error shows which phase failed. They are used only when an exception
        ''' other than WindowsApplicationException is caught.
        ''' </summary>
        AU2x5411_PreInit_Error = 2214367
        AU2x5411_Init_Error = 2214368
        AU2x5411_InitComplete_Error = 2214369
        AU2x5411_PreTest_Error = 2214370
        AU2x5411_Test_Error = 2214371
        AU2x5411_TestComplete_Error = 2214372
    End Enum
#Region " PreInit "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode est appelée avant la création de l'unité. 
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        ' Opens the trace for this phase; FinTrace with the same method name closes it.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' First readiness check. A non-Ok state goes straight back to the caller, so none of
            ' the later checks and no settings capture run.
            Dim udtReadyState As ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return udtReadyState
            End If
            ' Checks that the application is installed, then that no dialog box is open; each
            ' check is reached only if the previous one returned Ok.
            udtReadyState = My.Component.PreInit.isApplicationInstalled(CType(Me.Resources, ResourceManager))
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return udtReadyState
            End If
            udtReadyState = My.Component.PreInit.IsDialogBoxClosed(CType(Me.Resources, ResourceManager))
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return udtReadyState
            End If

            ' Reached only after all three checks pass. The settings captured on the next line are
            ' kept in pioUserParameters so TestComplete can restore them.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, CType(Resources, ResourceManager), Paths)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(CType(Me.Resources, ResourceManager))

        Catch ex As WindowsApplicationException
            ' Errors that are already wrapped, coming from the called helpers, are rethrown
            ' untouched so their own error number survives. This clause must stay before the
            ' generic Exception clause, or those errors would be wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number and logged before it is
            ' thrown.
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objEx.ErrorNumber = enuExceptionNumber.AU2x5411_PreInit_Error
            Trace.TraceError("Error : " & objEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check passed; the result then comes from the base class.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode initialise l'unité. Il est possible de générer un fichier avec d'autres fichiers ici. 
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        Dim objFolderInfos As FolderInfos
        Dim objFileInfos As FileInfos
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Builds a one-file copy job from the source folder to the user's personal folder,
            ' using the source and destination file names from the resources.
            objFolderInfos = New FolderInfos
            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(CType(Resources, ResourceManager))
            objFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            ' The copy must finish before Open below, which loads the copied file by the same
            ' destination folder and file name.
            FileSystem.FileCopy(objFolderInfos, False)
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy with ReadOnly and Untitled set to false and WithWindow set to true.
            ' The user therefore gets an editable presentation under its own file name in a
            ' visible window. GetFullPath turns the combined path into an absolute one.
            myPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Maximizes the active window only when Open returned a presentation.
            If Not myPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Both calls receive the settings captured in PreInit, so this phase depends on
            ' PreInit having run first.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(CType(Resources, ResourceManager), Paths, pioUserParameters)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objEx.ErrorNumber = enuExceptionNumber.AU2x5411_Init_Error
            Trace.TraceError("Error : " & objEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objEx
        Finally
            ' Clears the local references on every exit, including the rethrow paths.
            objFolderInfos = Nothing
            objFileInfos = Nothing
            myPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only after the copy, the open and the final tasks have all succeeded.
        Return MyBase.Init()
    End Function

#End Region


#Region "InitComplete"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode termine l'unité. Généralement la fermeture des fichiers, la destruction des objets.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim objReadyState As ReadyState
            ' Takes the active presentation rather than a stored reference, relying on Init having
            ' opened and activated the copied file.
            Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(myPresentation)
            ' Shows slide 2 in normal view, then tags the shapes on slide 2. PreTest and Test
            ' later look up shapes on slide 2 by tag name.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)
            ' Runs PowerPoint's built-in Save command on the active presentation, so the tagged
            ' file is written to disk before the user works on it.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok result from the final tasks is returned to the caller in place of the base
            ' class result.
            objReadyState = My.Component.InitComplete.FinalTasks(CType(Resources, ResourceManager), Paths)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return objReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objEx.ErrorNumber = enuExceptionNumber.AU2x5411_InitComplete_Error
            Trace.TraceError("Error : " & objEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region


#Region " PreTest "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode est la première étape du test. On va vérifier que l'on peut ouvrir le fichier validé.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Checks run in a fixed order and the first non-Ok state is returned, so the order
            ' decides which problem is reported when several apply.
            Dim udtReadyState As ReadyState = My.Component.PreTest.CommonTasks(CType(Resources, ResourceManager))
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If
            My.Component.ApplicationManager.Activate(False)
            ' Locates the presentation at the path Init created (personal folder plus
            ' File_DestinationName_1) and hands it back through myPresentation for the checks that
            ' follow.
            udtReadyState = My.Component.PreTest.GetPresentation(CType(Resources, ResourceManager), myPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullPersonalPath(CType(Resources, ResourceManager)), Resources.GetStringValue("File_DestinationName_1"))))
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            udtReadyState = My.Component.PreTest.IsPresentationActive(CType(Resources, ResourceManager), myPresentation)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If


            ' Runs only once the presentation is found and active; it checks the tags on that same
            ' presentation.
            udtReadyState = My.Component.PreTest.TagOk(CType(Me.Resources, ResourceManager), myPresentation)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            ' Passes 5 to the slide check. The next check receives slide 2 with the tag name and
            ' object name from the resources, matching the slide tagged in InitComplete.
            udtReadyState = My.Component.PreTest.SlidesOk(CType(Me.Resources, ResourceManager), myPresentation, 5)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            udtReadyState = My.Component.PreTest.ObjectDeletedOrAdded(CType(Me.Resources, ResourceManager), myPresentation, 2, Resources.GetStringValue("Var_TagName"), True, 1, Resources.GetBaseStringValue("Var_ObjectName2"))
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            objEx.ErrorNumber = enuExceptionNumber.AU2x5411_PreTest_Error
            Trace.TraceError("Error : " & objEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objEx
        Finally
            ' Clears the presentation reference on every exit, including the early returns.
            myPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all five checks returned Ok.
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode réalise le test principal de l'unité.
    ''' </summary>
    ''' 
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim objCommon As New Tools.Common
        ' Expected sizes. Despite the int prefix they are Single, compared against the Single
        ' sizes the interop table reports.
        Dim intHeightStartLine As Single
        Dim intHeightEndLine As Single
        Dim intWidthStartColulmn As Single
        Dim intWidthEndColulmn As Single
        Dim objTag As New Tag
        Dim oShapeState As Tag.ShapeState = New Tag.ShapeState
        Dim oTable As Microsoft.Office.Interop.PowerPoint.Table = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result is assigned to the ByRef parameter first, so the caller has a Result
        ' object even when a check below returns early.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' Reads the active presentation outside the Try, so a failure here is not wrapped with the
        ' Test error number.
        myPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            ' Chooses the centimetre or inch resource values from the current region's metric
            ' setting. Each string goes through convertDecimalSeparator before CType converts it
            ' to Single.
            If RegionInfo.CurrentRegion.IsMetric Then 'si on est dans un pays Métrique
                intHeightStartLine = CType(objCommon.convertDecimalSeparator(Resources.GetStringValue("Var_HeightStart_Cm")), Single)
                intHeightEndLine = CType(objCommon.convertDecimalSeparator(Resources.GetStringValue("Var_HeightEnd_Cm")), Single)
                intWidthStartColulmn = CType(objCommon.convertDecimalSeparator(Resources.GetStringValue("Var_WidthStart_Cm")), Single)
                intWidthEndColulmn = CType(objCommon.convertDecimalSeparator(Resources.GetStringValue("Var_WidthEnd_Cm")), Single)
            Else 'si on est dans un pays Anglosaxon
                intHeightStartLine = CType(objCommon.convertDecimalSeparator(Resources.GetStringValue("Var_HeightStart_Pouce")), Single)
                intHeightEndLine = CType(objCommon.convertDecimalSeparator(Resources.GetStringValue("Var_HeightEnd_Pouce")), Single)
                intWidthStartColulmn = CType(objCommon.convertDecimalSeparator(Resources.GetStringValue("Var_WidthStart_Pouce")), Single)
                intWidthEndColulmn = CType(objCommon.convertDecimalSeparator(Resources.GetStringValue("Var_WidthEnd_Pouce")), Single)
            End If
            ' Finds the tagged shape on slide 2 and takes its table. If that shape holds no table,
            ' the interop call fails and the error is wrapped as a Test error below.
            oShapeState = objTag.CheckPresentationShape(myPresentation, 2, Resources.GetStringValue("Var_TagName"), True)
            oTable = myPresentation.Slides(2).Shapes(oShapeState.ShapeIndex).Table

            ' Grading stops at the first mismatch and reports its message: A for a table that is
            ' not 4 rows by 3 columns, then B for rows 2 to 4, C for row 1, D for columns 2 and 3,
            ' and E for column 1. Only a table that passes all five checks gets a score of 100.
            If oTable.Rows.Count = 4 And oTable.Columns.Count = 3 Then

                ' Rows 2 to 4 are rounded to two decimals before comparison. For example, a height
                ' of 28.3465 becomes 28.35 and passes only if the HeightEnd resource for the
                ' current unit converts to that value.
                For nLine As Integer = 2 To 4
                    If CType(Math.Round(oTable.Rows(nLine).Height, 2), Single) <> intHeightEndLine Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        ' A wrong size still returns Ok: the ReadyState signals that grading ran,
                        ' while the score of 0 and the message carry the outcome.
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                Next
                ' Row 1 is compared exactly, without the rounding applied to the other rows.
                If oTable.Rows(1).Height <> intHeightStartLine Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    For nCol As Integer = 2 To 3
                        ' Columns 2 and 3 are rounded to two decimals in the same way as rows 2 to
                        ' 4; column 1 below is compared without rounding.
                        If CType(Math.Round(oTable.Columns(nCol).Width, 2), Single) <> intWidthEndColulmn Then
                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_D")
                            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                            Return New ReadyState(ReadyState.EnuReadyState.Ok)
                        End If
                    Next

                    If oTable.Columns(1).Width <> intWidthStartColulmn Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_E")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                    ' Score and message are set here, and the Ok state is returned after the Try
                    ' block.
                    result.Score = 100
                    result.Message = Resources.HtmlWellDone
                End If

            Else
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objEx.ErrorNumber = enuExceptionNumber.AU2x5411_Test_Error
            Trace.TraceError("Error : " & objEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objEx
        Finally
            ' Runs on the early returns too, clearing every local reference.
            myPresentation = Nothing
            objCommon = Nothing
            objTag = Nothing
            oTable = Nothing
            oShapeState = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test does not call the base class; it returns Ok directly once
        ' the result is filled.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " TestComplete "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode est la dernière étape du test.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' If the common checks fail with state None, the files in the personal and template
            ' folders are closed before that None state is returned. If that close fails, its own
            ' state is returned instead. Any other non-Ok state is returned without closing
            ' anything.
            Dim udtReadyState As ReadyState = My.Component.TestComplete.CommonTasks(CType(Resources, ResourceManager))
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If udtReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim udtCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(CType(Resources, ResourceManager)), Paths.FullTemplatePath(CType(Resources, ResourceManager)), CType(Resources, ResourceManager))
                    If udtCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return udtCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return udtReadyState

            End If
            ' Presentation settings saved in PreInit are restored while working file 1 is still
            ' open; the file is closed right after.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(CType(Resources, ResourceManager), 1)

            ' Other open files are closed next. A non-Ok state here ends the phase before the
            ' application settings are restored.
            udtReadyState = My.Component.TestComplete.CloseOtherFiles(CType(Resources, ResourceManager))
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return udtReadyState
            End If
            ' Application settings are restored, then the files still open in the personal and
            ' template folders are closed, and the final tasks run last. Each non-Ok state is
            ' returned at once.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            udtReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullPersonalPath(CType(Resources, ResourceManager)), Paths.FullTemplatePath(CType(Resources, ResourceManager)), CType(Resources, ResourceManager))
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return udtReadyState
            End If
            udtReadyState = My.Component.TestComplete.FinalTasks(CType(Resources, ResourceManager), Paths)
            If udtReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return udtReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            objEx.ErrorNumber = enuExceptionNumber.AU2x5411_TestComplete_Error
            Trace.TraceError("Error : " & objEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
