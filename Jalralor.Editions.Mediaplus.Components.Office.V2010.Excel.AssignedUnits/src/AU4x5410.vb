Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

Friend Class AU4x5410
    Inherits AssignedUnitModel

#Region " Private enumerations "

    ''' <summary>
    ''' Code d'erreurs de l'unité
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' Each phase has its own error number. The values count up from 2179835 (PreInit), so
        ''' Init is 2179836 and TestComplete is 2179840. Inserting or reordering a member
        ''' renumbers every member after it.
        ''' </summary>
        AU4x5410_PreInit_Error = 2179835
        AU4x5410_Init_Error
        AU4x5410_InitComplete_Error
        AU4x5410_PreTest_Error
        AU4x5410_Test_Error
        AU4x5410_TestComplete_Error

    End Enum

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Set in PreInit by SaveParamUser and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit failed before saving.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Public Members "

    ''' <summary>
    ''' GUID de l'unité
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region " Overridable functions from Assigned Unit of mediaplus "

    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Gives the base field pioPaths the Component.Paths type. CType throws
            ' InvalidCastException if the field holds an incompatible object, and returns
            ' Nothing when the field is Nothing.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' This function is called before Init
    ''' Check if all components can be used
    ''' </summary>
    ''' <returns>
    '''     ResultCode.SUCCESS = Go on building assigned unit
    '''     ResultCode.FAIL = Abort all
    ''' </returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), NameOf(PreInit))
        Try
            'Vérifie la version de l'application et de la procédure d'installation
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
#If Not DEBUG Then
            ' This check is compiled only outside DEBUG. Debug builds go on even when
            ' IsValidApplication reports a non-ready state.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreInit))
                Return oReadyState
            End If
#End If
            'Precondition OK donc
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            'Sauvegarder les paramètres utilisateur 
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so its own ErrorNumber
            ' survives. Any other exception is wrapped below with this phase's number.
            TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreInit))
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU4x5410_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreInit))
            Throw ex2
        End Try
        ' The base PreInit runs only after this unit's own steps succeed. Every early return
        ' above skips it.
        TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreInit))
        'Appeler  la couche du dessus après avoir fait sa propre traitement
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' This function is called after PreInit; You may place code needed before AssignedUnit page has been displayed
    ''' </summary>
    ''' <returns>
    ''' ResultCode.Success = Goon
    ''' ResultCode.Fail = Error. Stop execution
    ''' </returns>
    ''' <remarks>Before raising fail, you may personalize ErrorMessage and ErrorResource</remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oWorkbook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), NameOf(Init))
        Try
            'Copie des images ,documents utiles à l'unité ( trouvés dans les sources )
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' The destination name File_DestinationName_1 is also used to open the copy below
            ' and to find the workbook in PreTest. All three must use the same resource key.
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Opens the copy in the destination folder, not the source file. The learner works
            ' on the copy and the sources stay unchanged.
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(
                    IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            CType(oWorkbook, _Workbook).Activate()
            If (Not oWorkbook Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(Init))
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU4x5410_Init_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(Init))
            Throw ex2
        Finally
            ' Clears the local Interop references so this method keeps none after it returns,
            ' on success or failure.
            oWorkbook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(Init))
        'Appeler  la couche du dessus après avoir fait sa propre traitement
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' This function is called after Init; you may place code needed after assigned unit page has been displayed
    ''' </summary>
    ''' <returns>
    ''' ResultCode.Success = Goon
    ''' ResultCode.Fail = Error. Stop execution
    ''' </returns>
    ''' <remarks>Before raising fail, you may personalize ErrorMessage and ErrorResource</remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), NameOf(InitComplete))
        Try

            '*************************************************************/
            '** Placez vos instructions de personnalisation ici **/
            '*************************************************************/
            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' One row per comment. The pair 1, "K9" is the same one IsCommentOK checks in
            ' PreTest, so change both together.
            Dim ptabComments(,) As Object = {{1, "K9"}}
            My.Component.InitComplete.CreateComment(Resources, oWorkbook, ptabComments)


            ' One row per cell to select. The workbook is saved right after, so the comment
            ' and the selection are stored in the copy before the learner starts.
            Dim ptabcell(,) As Object = {{1, "G2"}}
            My.Component.InitComplete.ActiveCell(Resources, oWorkbook, ptabcell)

            'sauvegarde du fichier
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(InitComplete))
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU4x5410_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(InitComplete))
            Throw ex2
        Finally
            oWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(InitComplete))

        'Appeler  la couche du dessus après avoir fait sa propre traitement
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' This function is called before Test; you may place code needed after user has clicked "TEST" button, and before Test event fires
    ''' </summary>
    ''' <returns>
    ''' ResultCode.Success = Goon
    ''' ResultCode.Fail = Error. Stop execution
    ''' </returns>
    ''' <remarks>Before raising fail, you may personalize ErrorMessage and ErrorResource</remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioWorkbook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), NameOf(PreTest))
        Try
            ' The checks below run in a fixed order, and the first non-ready state is
            ' returned. The order decides which message the learner sees. Later checks, such
            ' as the chart on sheet 1, rely on the sheet count and names already being
            ' correct.
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))

                Return oReadyState
            End If

            'Activer la fenêtre de l'application
            My.Component.ApplicationManager.Activate()

            'test si l'us est en mode edition
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                Return oReadyState
            End If

            'Test si  classeur est accéssible
            oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, pioWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return oReadyState
            End If

            'Test si la classeur est masqué
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                Return oReadyState
            End If

            'Test si le classeur est actif
            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, pioWorkbook)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                Return oReadyState
            End If

            'Test si le nombre de feuilles est correcte
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, pioWorkbook)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                Return oReadyState
            End If

            'Tester si les noms des feuilles sont ok
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, pioWorkbook)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                Return oReadyState
            End If

            'Tester la presence des commentaires en K9
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, pioWorkbook, 1, "K9")
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                Return oReadyState
            End If

            'Test la présence du graphique
            oReadyState = My.Component.PreTest.IsChartOK(Me.Resources, pioWorkbook, 1)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                Return oReadyState
            End If

            'Test la présence des séries
            oReadyState = My.Component.PreTest.SeriesNb5OK(Me.Resources, pioWorkbook, 1)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
                Return oReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU4x5410_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
            Throw ex2
        Finally
            pioWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(PreTest))
        'Appeler la couche du dessus après avoir fait sa propre traitement
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' This function is called after user has clicked "TEST" button
    ''' </summary>
    ''' <param name="result">You can define this test's score and message by affecting this parameter's Score and Message properties.</param>
    ''' <returns>
    ''' ResultCode.Success = Goon
    ''' ResultCode.Fail = Error. Stop execution
    ''' </returns>
    ''' <remarks>Before raising fail, you may personalize ErrorMessage and ErrorResource</remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pptAppli As Workbook = Nothing
        Dim pioObjWorksheet As Worksheet = Nothing
        Dim pioObjChartObjects As ChartObjects = Nothing
        Dim pioObjChart As Chart = Nothing
        Dim pioObjChartGroup As ChartGroup = Nothing

        ' A fresh Result is created before any check, so every return path reports a score and
        ' message set in this call only.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        pptAppli = My.Component.ApplicationManager.Application.ActiveWorkbook

        'L'écart est-il supérieur à 150% ?
        TraceHelp.DebutTrace(Me.GetType().ToString(), NameOf(Test))
        Try
            ' Sheet 1, chart object 1 and chart group 1 are taken by index. A missing item
            ' raises a COM error, which is wrapped below as Test_Error.
            pioObjWorksheet = CType(pptAppli.Sheets(1), Worksheet)
            pioObjChartObjects = CType(pioObjWorksheet.ChartObjects, ChartObjects)
            pioObjChart = CType(pioObjChartObjects.Item(1), ChartObject).Chart
            pioObjChartGroup = CType(pioObjChart.ChartGroups, ChartGroups).Item(1)
            ' Excel's Overlap runs from -100 to 100. Only a negative value, which leaves space
            ' between the bars of one category, passes. 0 (bars touching) or any positive
            ' value scores 0 with Html_Response_A. This is checked first, so a chart that
            ' fails both rules gets Response_A.
            If pioObjChartGroup.Overlap >= 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(Test), "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The gap width must be strictly greater than Var_GapWidth. If the resource holds
            ' 150, a gap width of 150 scores 0 and 151 passes. CInt throws if the resource is
            ' not a whole number, and this is reported as Test_Error.
            If pioObjChartGroup.GapWidth <= CInt(Me.Resources.GetStringValue("Var_GapWidth")) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(Test), "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the overlap is negative and the gap width is above the limit.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU4x5410_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(Test))
            Throw ex2
        Finally
            pptAppli = Nothing
            pioObjWorksheet = Nothing
            pioObjChartObjects = Nothing
            pioObjChart = Nothing
            pioObjChartGroup = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(Test), "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' This function is called after Test; you may remove code that was added to the document and remove all temporary files here
    ''' </summary>
    ''' <remarks>Here, you must leave the user's documents clean, as they were before your tasks</remarks>
    ''' <returns>
    ''' ResultCode.Success = Goon
    ''' ResultCode.Fail = Error. Stop execution
    ''' </returns>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), NameOf(TestComplete))
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks answers Ignore, the exercise and template folders are still
                ' closed before returning. If that closing fails, its own state is returned
                ' instead of Ignore.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim oReadyStateResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(
                        Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oReadyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
                        Return oReadyStateResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
                Return oReadyState
            End If

            'test si l'us est en mode edition
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
                Return oReadyState
            End If
            ' The state of closing working file 1 is not checked. The steps after it run in
            ' any case.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermer les fichiers 
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
                Return oReadyState
            End If

            'enlever les mise en forme utilisateur de l'AU
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            'Fermer les fichiers 
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU4x5410_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), NameOf(TestComplete))
        'Appeler la couche du dessus après avoir fait sa propre traitement
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
