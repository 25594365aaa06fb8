' Grades a PowerPoint exercise by overriding the assigned-unit lifecycle of AssignedUnitModel and
' inspecting the shapes added to slide 1 of a copied presentation. PreInit checks the environment
' and stores a settings snapshot in pioUserParameters. Init copies the exercise file into the
' working folder and opens it. InitComplete tags the existing content and saves the file. PreTest
' confirms the right presentation is open and intact, Test grades slide 1 through NewShapeOK, and
' TestComplete restores the snapshot and closes files. The phases rely on that order:
' pioUserParameters is filled only in PreInit and read in Init and TestComplete, and Test works on
' whichever presentation is active.
Imports System.IO

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Imports MSO = Microsoft.Office

Friend Class AU2x5311
    Inherits AssignedUnitModel

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that a phase throws when it wraps an
    ''' unexpected exception. There is one value per overridden phase plus NewShapeOK, so a logged
    ''' error shows which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5311_PreInit_Error = 2214208
        AU2x5311_Init_Error = 2214209
        AU2x5311_InitComplete_Error = 2214210
        AU2x5311_PreTest_Error = 2214211
        AU2x5311_Test_Error = 2214212
        AU2x5311_TestComplete_Error = 2214213
        AU2x5311_NewShapeOK_Error = 2214214
    End Enum
#End Region

#Region "Structures"
    ''' <summary>
    ''' Holds the findings that NewShapeOK gathers from slide 1 and that Test grades in a fixed
    ''' order. A fresh value has all flags False, the count 0 and WordArtText Nothing. WordArtText
    ''' is set only when a shape's TextEffect could be read.
    ''' </summary>
    Private Structure NewShape
        Public GroupShape As Boolean
        Public WordArtExist As Boolean
        Public CountNewShape As Int32
        Public WordArtEffect As Boolean
        Public WordArtText As String
    End Structure
#End Region

#Region "Attributes"
    ''' <summary>
    ''' Settings snapshot returned by SaveParamApplication in PreInit. Init passes it to
    ''' SaveParamPresentation and FinalTasks, and TestComplete restores from it, so it stays Nothing
    ''' if PreInit never reached that call.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Receives the value that TagDesignSM returns during InitComplete.
    ''' </summary>
    Private iShapeCount As Int32 = 0
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim myGuid As New Guid

            Return myGuid
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base class's pioPaths field. DirectCast throws InvalidCastException if
    ''' pioPaths holds a different type, while Nothing passes through. Indexed with Resources, it
    ''' gives the working folder that Init copies into and that PreTest and TestComplete look in.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            ' The setter writes the base field, so base-class code that reads pioPaths sees the
            ' same object.
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"

#Region "AssignedUnit Base"
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Initialisation de l'unité assignée
            myReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' Each check returns its non-Ok state to the caller at once. Later checks, CommonTasks
            ' and the settings snapshot therefore run only when every earlier check passes.
            If Not myReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            'Contrôle de l'existence de l'application
            myReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If Not myReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            myReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If Not myReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            'Si un processus est déjà lancé, on ferme l'application
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)
            ' The snapshot is taken only after CommonTasks has run, and it is kept in
            ' pioUserParameters for Init and TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch mpEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the project's type are rethrown unchanged and keep their own
            ' error number. Any other exception is wrapped with AU2x5311_PreInit_Error, logged and
            ' thrown. Every phase below ends with the same pattern, each using its own number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim mpEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            mpEx.ErrorNumber = enuExceptionNumber.AU2x5311_PreInit_Error

            Trace.TraceError("Error : " & mpEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw mpEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' On success the base class decides the result: its ReadyState is returned, not a fixed
        ' Ok.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myFolderInfos As FolderInfos
        Dim myFileInfos As FileInfos
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Copie des fichiers nécessaires au bon déroulement de l'unité assignée
            myFolderInfos = New FolderInfos
            ' One file is copied from the source folder into the working folder, under the
            ' destination name from Resources. The same File_DestinationName_1 key is used again
            ' to open the copy here and to find it in PreTest.
            myFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            myFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos, False)

            'Activation de l'application et de la fenêtre
            My.Component.ApplicationManager.Application.Activate()

            ' Presentations.Open is called with its fourth argument, WithWindow, set to True, so
            ' the copy opens in a window. The path is built from the same destination folder the
            ' file was copied to.
            myPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(myFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), , , True)
            ' The window is maximised through ActiveWindow, and this step is skipped if Open
            ' returned Nothing.
            If Not myPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            'Sauvegarde des paramètres utilisateur
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Finalisation du test
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch mpEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim mpEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            mpEx.ErrorNumber = enuExceptionNumber.AU2x5311_Init_Error

            Trace.TraceError("Error : " & mpEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw mpEx

        Finally
            ' Only the local references are cleared; the presentation stays open in PowerPoint for
            ' the following phases.
            myFolderInfos = Nothing
            myFileInfos = Nothing
            myPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim mycommon As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Common
        Dim myReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mytag As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools.Tag

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Works on the active presentation, which at this point is the copy that Init opened
            ' and activated.
            myPresentation = My.Component.ApplicationManager.Application.ActivePresentation

            'Exécutions des taches communes
            My.Component.InitComplete.CommonTasks(myPresentation)

            'Sélection de la diapositive 1
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'Tag du masque de la diapositive 1
            My.Component.InitComplete.TagShapes(myPresentation, 1, False)

            ' After TagShapes has tagged slide 1, TagDesignSM tags the design side with 0 as its
            ' second argument, and its return value goes to iShapeCount.
            iShapeCount = mytag.TagDesignSM(myPresentation, 0)

            ' The layout to tag is found by the name of slide 1's CustomLayout, looked up through
            ' GetMasterCustomLayout in the same presentation.
            mytag.TagSlideMasterLayout(mycommon.GetMasterCustomLayout(myPresentation.Slides(1).CustomLayout.Name, myPresentation, 1))

            ' Saving through the FileSave ribbon command writes the tags into the working file
            ' before PreTest runs TagOk on it.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' A non-Ok FinalTasks state is returned directly, and MyBase.InitComplete is skipped.
            myReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If Not myReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If

        Catch mpEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim mpEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            mpEx.ErrorNumber = enuExceptionNumber.AU2x5311_InitComplete_Error

            Trace.TraceError("Error : " & mpEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw mpEx

        Finally
            myPresentation = Nothing
            mytag = Nothing
            mycommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Exécutions des taches communes
            myReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' The checks form a fixed chain and each returns its non-Ok state at once. First come
            ' the common tasks. Next, the working file is found by the path Init built and handed
            ' back through the ByRef myPresentation. It must then be the active presentation,
            ' carry the tags written in InitComplete, and pass SlidesOk and NewShapeInMask.
            If Not myReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate(False)

            'Contrôle de l'existence et de la bonne ouverture du fichier à contrôler
            myReadyState = My.Component.PreTest.GetPresentation(Me.Resources, myPresentation, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If Not myReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' This and the later checks all receive the object that GetPresentation filled in, so
            ' they inspect the same presentation.
            myReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, myPresentation)
            If Not myReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If


            myReadyState = My.Component.PreTest.TagOk(Me.Resources, myPresentation)
            If Not myReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.SlidesOk(Me.Resources, myPresentation, 4)
            If Not myReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, myPresentation, 1, 0, 0)
            If Not myReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

        Catch mpEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim mpEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            mpEx.ErrorNumber = enuExceptionNumber.AU2x5311_PreTest_Error

            Trace.TraceError("Error : " & mpEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw mpEx

        Finally
            myPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result is assigned before anything else, so the caller holds an object even if an
        ' exception escapes below.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        myPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Dim mySnOK As NewShape

        Try
            ' Every grading decision comes from this one pass over slide 1. The branches below
            ' test its findings in priority order and stop at the first failure, which gives score
            ' 0 and a resource message. The method still returns Ok, because readiness only
            ' reports that the check ran; the grade is carried by result.Score.
            mySnOK = NewShapeOK(myPresentation)

            'Vérification qu'il y a plusieurs éléments dans le masque
            If mySnOK.CountNewShape > 1 Then
                ' More than one counted shape fails first, before the group and WordArt checks.
                ' For example, two counted shapes give Html_Response_B even if one of them is
                ' correct WordArt.
                result.Score = 0
                result.Message = (Me.Resources.GetStringValue("Html_Response_B"))

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A counted group fails with Html_Response_D. When a single group is counted,
            ' CountNewShape is 1, so it reaches this check.
            If mySnOK.GroupShape = True Then
                result.Score = 0
                result.Message = (Me.Resources.GetStringValue("Html_Response_D"))

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification qu'un Wordart est présent dans le masque
            If mySnOK.CountNewShape = 0 Or mySnOK.WordArtExist = False Then
                ' This point is reached only with zero or one counted shape. Zero shapes, or one
                ' shape whose TextEffect was never read, gives Html_Response_A. VB's Or evaluates
                ' both sides, which is harmless here because both sides are plain fields.
                result.Score = 0
                result.Message = (Me.Resources.GetStringValue("Html_Response_A"))

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification que l'élément ajouté est un Wordart
            If mySnOK.WordArtEffect = False Then
                ' The single WordArt must carry preset msoTextEffect27, as read in NewShapeOK. Any
                ' other preset gives Html_Response_C.
                result.Score = 0
                result.Message = (Me.Resources.GetStringValue("Html_Response_C"))

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification que le texte du Wordart à changé
            If mySnOK.WordArtText = Resources.GetStringValue("Var_DefaultTextWordArt") Then
                ' Text equal to the resource default counts as unchanged. WordArtText is the text
                ' captured before carriage returns were stripped, so any Chr(13) in it takes part
                ' in this comparison.
                result.Score = 0
                result.Message = (Me.Resources.GetStringValue("Html_Response_E"))

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification que la zone de texte du Wordart n'est pas vide
            If mySnOK.WordArtText.Trim = "" Then
                ' Trim removes leading and trailing whitespace, so a text of only spaces reaches
                ' Html_Response_F.
                result.Score = 0
                result.Message = (Me.Resources.GetStringValue("Html_Response_F"))

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'TOUT EST OK
            result.Score = 100
            ' Only a shape that passes all six checks earns 100 with the HtmlWellDone message.
            result.Message = Me.Resources.HtmlWellDone


        Catch mpEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim mpEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            mpEx.ErrorNumber = enuExceptionNumber.AU2x5311_Test_Error

            Trace.TraceError("Error : " & mpEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw mpEx

        Finally
            ' Only the local reference is cleared; the presentation stays open for TestComplete to
            ' close.
            myPresentation = Nothing
            mySnOK = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myreadystate As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Exécutions des taches communes
            myreadystate = My.Component.TestComplete.CommonTasks(Me.Resources)
            'Si ce n'est pas Ok ET que ce n'est pas une erreur avec le compte utilisateur,
            'on quitte l'assigned
            If myreadystate.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A non-Ok CommonTasks state stops the normal cleanup. Only for state None are
                ' files in the working and template folders closed first. If that close fails, its
                ' state is returned; otherwise the original None state is returned. Any other
                ' non-Ok state returns straight away.
                If myreadystate.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermeture des documents possiblement ouverts dans les répertoires JalralorTemplates et JalralorFiles
                    Dim myCloseReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If Not myCloseReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return myCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myreadystate
            End If

            'Restauration des paramètres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermeture du document travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' The presentation settings were restored and then the working file was closed, in
            ' that order, so the restore runs while the working file is still open.
            ' CloseOtherFiles must succeed before the application settings are restored.
            myreadystate = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not myreadystate.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myreadystate
            End If

            'Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermeture des documents possiblement ouverts dans les répertoires JalralorTemplates et JalralorFiles
            myreadystate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' On the normal path the folder sweep runs after the application settings are
            ' restored, and a failure here returns before FinalTasks.
            If Not myreadystate.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myreadystate
            End If

            'Finalisation du test
            myreadystate = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If Not myreadystate.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myreadystate
            End If

        Catch mpEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim mpEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            mpEx.ErrorNumber = enuExceptionNumber.AU2x5311_TestComplete_Error

            Trace.TraceError("Error : " & mpEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw mpEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Fonctions Privées"
    ''' <summary>
    ''' Walks every shape on slide 1 once and records what Test needs. Shapes for which CheckTag
    ''' with an empty value returns False are ignored. Each remaining shape increments
    ''' CountNewShape, and an msoGroup sets GroupShape. Only an msoAutoShape whose ShapeStyle is
    ''' msoShapeStyleNotAPreset has its TextEffect read. With several such shapes, later ones
    ''' overwrite WordArtText, and a failed read resets WordArtExist, but Test rejects any count
    ''' above one before using these fields.
    ''' </summary>
    Private Function NewShapeOK(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As NewShape
        Dim oReturn As New NewShape

        Dim myTag As New Tag
        Dim mySourceTextEffect As Microsoft.Office.Interop.PowerPoint.TextEffectFormat = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "NewShapeOK")

        Try
            oReturn.CountNewShape = 0
            oReturn.GroupShape = False
            oReturn.WordArtEffect = False
            oReturn.WordArtExist = False
            ' Shapes is 1-based, so the loop runs from 1 to Count. An empty slide leaves every
            ' field at its reset value.
            For iCount As Int32 = 1 To oPresentation.Slides(1).Shapes.Count
                If myTag.CheckTag(oPresentation.Slides(1).Shapes(iCount), "") Then
                    If oPresentation.Slides(1).Shapes(iCount).Type = MSO.Core.MsoShapeType.msoGroup Then
                        oReturn.GroupShape = True
                    End If
                    oReturn.CountNewShape += 1
                    If oPresentation.Slides(1).Shapes(iCount).Type = MSO.Core.MsoShapeType.msoAutoShape Then

                        If oPresentation.Slides(1).Shapes(iCount).ShapeStyle = MSO.Core.MsoShapeStyleIndex.msoShapeStyleNotAPreset Then

                            Try
                                ' If reading TextEffect throws, the inner Try records WordArtExist
                                ' False and a Nothing effect. The loop then moves to the next
                                ' shape instead of failing the whole check.
                                mySourceTextEffect = oPresentation.Slides(1).Shapes(iCount).TextEffect
                            Catch e As Exception
                                oReturn.WordArtExist = False
                                mySourceTextEffect = Nothing
                            End Try

                            If Not mySourceTextEffect Is Nothing Then
                            oReturn.WordArtExist = True
                            ' The original text is saved in WordArtText, then the shape's text is
                            ' rewritten without carriage returns (Chr(13)). PresetTextEffect is
                            ' read while the stripped text is in place, and the saved text is
                            ' written back afterwards. For example, "Hello" & Chr(13) & "World"
                            ' briefly becomes "HelloWorld" and is then restored.
                            oReturn.WordArtText = mySourceTextEffect.Text
                            mySourceTextEffect.Text = mySourceTextEffect.Text.Replace(Chr(13), "")
                            ' Only preset msoTextEffect27 sets WordArtEffect, while WordArtExist
                            ' stays True for any preset. This is how Test tells Html_Response_C
                            ' apart from Html_Response_A.
                            If mySourceTextEffect.PresetTextEffect = MSO.Core.MsoPresetTextEffect.msoTextEffect27 Then
                                oReturn.WordArtEffect = True
                            End If
                            mySourceTextEffect.Text = oReturn.WordArtText
                            End If
                        End If
                    End If
                End If
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "NewShapeOK", "oReturn")
            Return oReturn
        Catch mpEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "NewShapeOK")
            Throw

        Catch ex As Exception
            Dim mpEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction NewShapeOK du point : " & Me.GetType.ToString, ex)
            mpEx.ErrorNumber = enuExceptionNumber.AU2x5311_NewShapeOK_Error
            Trace.TraceError("Error : " & mpEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "NewShapeOK")
            Throw mpEx

        Finally
            ' References are cleared in Finally, so both a normal return and a thrown error
            ' release them.
            mySourceTextEffect = Nothing
            myTag = Nothing
        End Try

    End Function

#End Region

#End Region

End Class
