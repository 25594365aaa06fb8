' Runs one PowerPoint exercise through the host's phase methods. It checks and prepares the
' application, copies a working presentation into place and opens it, tags and saves it, then
' scores the user by whether a chart template named JALRALOR.crtx exists in the template Charts
' folder, and finally restores settings and closes files. Each phase hands its steps to helpers
' under My.Component and stops at the first ReadyState that isn't Ok, returning it to the caller.
' Besides Paths, the only state kept across phases is pioUserParameters, which PreInit fills and
' Init and TestComplete read back.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Permissions
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint

Class AU2x5406 : Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per phase, each set only in that phase's generic catch, so a logged number
    ''' shows which phase wrapped the exception.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5406_PreInit_Error = 2214328
        AU2x5406_Init_Error = 2214329
        AU2x5406_InitComplete_Error = 2214330
        AU2x5406_PreTest_Error = 2214331
        AU2x5406_Test_Error = 2214332
        AU2x5406_TestComplete_Error = 2214333
    End Enum

    ''' <summary>
    ''' Filled only by PreInit; Init passes it to SaveParamPresentation and FinalTasks, and
    ''' TestComplete hands it to both restore calls, so it stays Nothing if PreInit did not reach
    ''' its last step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "Public Constructors"
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Public Properties"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property
#End Region

#Region "Protected Properties"
    ''' <summary>
    ''' Hides the base Paths with the PowerPoint component's own Paths type, read and written
    ''' through pioPaths; every phase takes its folders and template path from here.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Stops at the first failed check and returns its ReadyState. Only when all checks pass does
    ''' it close files, save the application settings and defer to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim colRS As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Initialisation des ressources
            colRS = My.Component.PreInit.initAU(Resources)
            ' initAU runs first because every later check is given the Resources it prepares.
            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                Return colRS
            End If

            'Vérification de la présence de l'application
            colRS = My.Component.PreInit.isApplicationInstalled(Resources)
            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return colRS
            End If

            'Vérification qu'aucune boîte de dialogue n'est ouverte
            colRS = My.Component.PreInit.isDialogBoxClosed(Resources)
            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return colRS
            End If

            'Fermeture des fichiers ouverts dans les répertoires Andromède
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Sauvegarde des paramètres spécifiques de l'application
            pioUserParameters = My.Component.PreInit.saveParamApplication(Resources)

        Catch colE As WindowsApplicationException
            ' Exceptions already of this type keep their own error number and are rethrown as is;
            ' this catch must stay above the generic one, or they would be wrapped again with this
            ' class's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch colE As Exception
            ' Any other exception is wrapped with the PreInit number and the class name, logged
            ' through Trace, and thrown in place of the original, which is kept as the inner
            ' exception.
            Dim colExeption As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, colE)
            colExeption.ErrorNumber = enuExceptionNumber.AU2x5406_PreInit_Error
            Trace.TraceError("Error : " & colExeption.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw colExeption
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only after the user settings have been captured in
        ' pioUserParameters.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim colFolderInfos As FolderInfos
        Dim colFileInfos As FileInfos
        Dim colPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'copie des fichiers nécessaires à la réalisation de cette action de formation
            colFolderInfos = New FolderInfos()

            ' Copies one file from the component's source folder into the folder given by
            ' Paths(Resources); PreTest later rebuilds this same destination path to find the
            ' working file.
            colFolderInfos.SourceFolder = Paths.SourceFilePath
            colFolderInfos.DestinationFolder = Paths(Resources)
            ' The source and destination names come from resource keys, so the working copy can
            ' carry a different name from its source.
            colFileInfos = New FileInfos(Resources().GetStringValue("File_SourceName_1"), Resources().GetStringValue("File_DestinationName_1"))
            colFolderInfos.FileInfosList.Add(colFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(colFolderInfos, False)

            'Ouverture du fichier de travail 
            My.Component.ApplicationManager.Application.Activate()

            ' Opens the copied file by its full path with a window. Untitled is false, so the
            ' presentation keeps its file name and the FileSave in InitComplete writes back to
            ' this copy.
            colPres = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(colFolderInfos.DestinationFolder, Resources().GetStringValue("File_DestinationName_1"))), Untitled:=MsoTriState.msoFalse, WithWindow:=MsoTriState.msoTrue)

            ' Maximizes only when Open returned a presentation; the active window is assumed to be
            ' the one just opened.
            If (Not (colPres Is Nothing)) Then
                CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'sauvegarde des PO
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'tâches finales
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch colE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch colE As Exception
            Dim colExeption As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, colE)
            colExeption.ErrorNumber = enuExceptionNumber.AU2x5406_Init_Error
            Trace.TraceError("Error : " & colExeption.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw colExeption
        Finally
            ' Runs on success and on failure alike, dropping the local references to the folder,
            ' file and presentation objects.
            colFolderInfos = Nothing
            colFileInfos = Nothing
            colPres = Nothing
        End Try

        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim colRS As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Works on whatever presentation is active, so it relies on Init having opened and
            ' activated the working file.
            Dim colPres As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

            'Tâches communes
            My.Component.InitComplete.CommonTasks(colPres)

            'Active le dernier slide 
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

            'TaguO ok
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            ' Saves through the ribbon FileSave command after the tagging, so the tags set on
            ' slide 4 are in the file that PreTest reopens.
            CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).CommandBars.ExecuteMso("FileSave")

            ' Removes any chart template left from an earlier run. Test scores 100 just because
            ' the file exists, so a leftover one would pass the user without any action.
            DeleteGraphModel()

            ' A non-Ok result from FinalTasks is returned, and the base InitComplete is skipped.
            colRS = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return colRS
            End If
        Catch colE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch colE As Exception
            Dim colExeption As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, colE)
            colExeption.ErrorNumber = enuExceptionNumber.AU2x5406_InitComplete_Error
            Trace.TraceError("Error : " & colExeption.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw colExeption
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim colRS As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim colPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Vérfication de la présence de l'application
            colRS = My.Component.PreTest.CommonTasks(Resources)
            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return colRS
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate(False)

            'Récupération de la présentation
            colRS = My.Component.PreTest.GetPresentation(Resources, colPres, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources().GetStringValue("File_DestinationName_1"))))
            ' The path checked here is the destination folder plus File_DestinationName_1, the
            ' same file Init copied and opened.
            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return colRS
            End If

            'Présentation active
            colRS = My.Component.PreTest.IsPresentationActive(Resources, colPres)

            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return colRS
            End If

            ' The checks that follow run in a fixed order, and the first one that isn't Ok ends
            ' PreTest with its result.
            colRS = My.Component.PreTest.TagOk(Resources, colPres)

            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return colRS
            End If

            ' The presentation is checked against the count 5 before the object check looks at
            ' slide 4.
            colRS = My.Component.PreTest.SlidesOk(Resources, colPres, 5)
            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                Return colRS
            End If

            ' Slide 4 is the slide InitComplete tagged. The tag name is read with GetStringValue
            ' and the object name with GetBaseStringValue.
            colRS = My.Component.PreTest.ObjectDeletedOrAdded(Resources, colPres, 4, Resources().GetStringValue("Var_TagName"), True, 1, Resources().GetBaseStringValue("Var_ObjectName1"))
            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return colRS
            End If

            ' SeriesGraph gets Paths as well as the presentation, unlike the earlier checks.
            colRS = My.Component.PreTest.SeriesGraph(Resources, colPres, Paths)
            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                Return colRS
            End If

        Catch colE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch colE As Exception
            Dim colExeption As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, colE)
            colExeption.ErrorNumber = enuExceptionNumber.AU2x5406_PreTest_Error
            Trace.TraceError("Error : " & colExeption.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw colExeption
        Finally
            colPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores only on the chart template file: missing gives Score 0 with the Html_Response_A
    ''' message, present gives Score 100 with HtmlWellDone. Both paths return an Ok ReadyState, so
    ''' the ReadyState tells the host that the test ran, not whether the user passed.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim pioTag As New Tag
        Dim pioCommon As New Tools.Common
        Dim piolstGraphResult As List(Of Tools.Common.GraphResult)

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result replaces whatever the caller passed in, so no earlier score or message
        ' survives.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        pioPres = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' This literal path must match the one in DeleteGraphModel. TemplatePath is joined
            ' with a leading backslash, so it is expected without a trailing one.
            If Not (System.IO.File.Exists(Paths.TemplatePath & "\Charts\JALRALOR.crtx")) Then
                result.Score = 0
                result.Message = Resources().GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' Reached only when the template file exists.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch colE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch colE As Exception
            Dim colExeption As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, colE)
            colExeption.ErrorNumber = enuExceptionNumber.AU2x5406_Test_Error
            Trace.TraceError("Error : " & colExeption.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw colExeption
        Finally
            pioPres = Nothing
            pioCommon = Nothing
            pioTag = Nothing
            piolstGraphResult = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.enuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim colRS As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Tâches communes
            colRS = My.Component.TestComplete.CommonTasks(Resources)
            ' CommonTasks can fail in two ways. If its state is None, the open files in the
            ' component folders are closed: when that succeeds, its Ok result is returned, and
            ' when it fails, its own result is returned. Any other non-Ok state is returned
            ' unchanged without that sweep. Either way, the restore and close steps below are
            ' skipped.
            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then

                If colRS.ReadyState = ReadyState.enuReadyState.None Then
                    ' The same folder sweep runs again near the end of the normal path.
                    colRS = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return colRS
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return colRS
            End If

            'Restauration des paramètres d'affichage de la fenêtre de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des autres fichers de la même famille
            colRS = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Presentation settings are restored before the working file is closed, and
            ' application settings only after the other files of the family are closed.
            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return colRS
            End If

            'Restauration des paramètres personnels de l'utilisateur dans l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermeture des fichiers qui ne seraient pas fermés 
            colRS = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Catches any file still open in the working or template folders after the targeted
            ' closes above.
            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return colRS
            End If

            ' Deletes the template the user created during the exercise, so the next run starts
            ' without it.
            DeleteGraphModel()

            colRS = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If colRS.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return colRS
            End If

        Catch colE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch colE As Exception
            Dim colExeption As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, colE)
            colExeption.ErrorNumber = enuExceptionNumber.AU2x5406_TestComplete_Error
            Trace.TraceError("Error : " & colExeption.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw colExeption
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Deletes the JALRALOR.crtx chart template if present. Any failure is only written to the
    ''' trace and never reaches the caller, so InitComplete and TestComplete carry on with the file
    ''' still in place.
    ''' </summary>
    Private Sub DeleteGraphModel()

        TraceHelp.DebutTrace(Me.GetType.ToString, "DeleteGraphModel")
        Try

            If System.IO.File.Exists(Paths.TemplatePath & "\Charts\JALRALOR.crtx") Then
                System.IO.File.Delete(Paths.TemplatePath & "\Charts\JALRALOR.crtx")
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "DeleteGraphModel", "OK")

        Catch ex As Exception
            ' A file that cannot be deleted stays on disk, and a later Test would find it and
            ' score 100.
            TraceHelp.FinTrace(Me.GetType.ToString, "DeleteGraphModel", "Error :" & ex.ToString)
        End Try

    End Sub

#End Region


End Class
