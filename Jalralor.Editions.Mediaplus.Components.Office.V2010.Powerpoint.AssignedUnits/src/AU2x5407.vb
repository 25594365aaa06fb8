' Runs one PowerPoint exercise through ordered lifecycle overrides, from environment checks and
' setup of a working copy to scoring and cleanup. PreInit checks the machine and captures
' application settings. Init copies the exercise file into the destination folder and opens it,
' InitComplete tags and saves it, PreTest validates it and Test scores the shapes on its first
' slide. TestComplete restores settings and closes files. pioUserParameters carries the settings
' captured in PreInit through Init to TestComplete, so PreInit must run first. Most checks return
' the first ReadyState that is not Ok instead of continuing; unexpected exceptions are wrapped
' with a phase-specific error number.
Imports System.Threading
Imports Jalralor.Editions.MediaPlus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop
Imports AU = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.MediaPlus.Client.Plugin.Interfaces

Friend Class AU2x5407
    Inherits AssignedUnitModel

#Region "Implementation de enuExceptionNumber"
    ''' <summary>
    ''' Each wrapping catch block sets one of these values as ErrorNumber, so a logged failure can
    ''' be traced to the phase or helper that raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x5407_PreInit_Error = 2214334
        AU2x5407_Init_Error = 2214335
        AU2x5407_InitComplete_Error = 2214336
        AU2x5407_PreTest_Error = 2214337
        AU2x5407_Test_Error = 2214338
        AU2x5407_TestComplete_Error = 2214339
        AU2x5407_CloseWorkingFile_Error = 2214861
    End Enum
#End Region

#Region " Déclarations "
    ''' <summary>
    ''' Receives the value returned by TagDesignSM during InitComplete.
    ''' </summary>
    Private iShapeCount As Integer = 0
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and later passed to SaveParamPresentation and
    ''' FinalTasks in Init and to both restore calls in TestComplete; until PreInit reaches that
    ''' line it holds Nothing, and that is what the later calls receive.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Propriétés publiques "

    ''' <summary>
    ''' Retourne le Guid permettant d'identifier de manière unique une application.
    ''' </summary>
    ''' <remarks>cette valeur ne doit pas être modifiée une fois en production.</remarks>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Accède aux Chemins de la table des chemins
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base member instead of overriding it, so code holding a base-typed
            ' reference reaches the base property, not this cast; CType throws
            ' InvalidCastException if pioPaths holds an incompatible object.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Méthodes publiques "
    ''' <summary>
    ''' Méthode PréInit.
    ''' </summary>
    ''' <returns>AU.ReadyState</returns> 
    Public Overrides Function PreInit() As AU.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' The three checks run in order and each returns its ReadyState as soon as it is not Ok,
        ' so CommonTasks and SaveParamApplication run only after all three pass.
        Try
            ' PreInit de l'AU
            Dim oAUReadyState As AU.ReadyState = My.Component.PreInit.initAU(Resources)
            If oAUReadyState.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                Return oAUReadyState
            End If

            'Vérifie si PowerPoint est installé
            oAUReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not oAUReadyState.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oAUReadyState
            End If

            'Verifie si la fenetre d'avertissement de l'AU précédente est fermée
            oAUReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not oAUReadyState.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oAUReadyState
            End If

            'Tache commune à plusieurs AUs
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Mémorise les paramètres de l'application sans fermer Powerpoint
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5407_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base implementation is reached only when every check above returned Ok and nothing
        ' threw.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Méthode Init.
    ''' </summary>
    ''' <returns>AU.ReadyState</returns> 
    Public Overrides Function Init() As AU.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oFileinfos As Base.Component.FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Instanciation et remplissage de l'objet Infos.FolderInfos
            oFolderInfos = New Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath()
            ' Paths(Resources) gives the destination folder; PreTest and TestComplete build paths
            ' from the same expression, so all phases must agree on it.
            oFolderInfos.DestinationFolder = Paths(Resources)

            'Copie du document de travail dans le dossier <EO>
            oFileinfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileinfos)
            Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            'Ouverture du document de travail dans PowerPoint
            My.Component.ApplicationManager.Application.Activate()
            ' Presentations.Open takes FileName, ReadOnly, Untitled and WithWindow, so the copy
            ' opens editable, keeps its file name as title and gets a window; GetFullPath turns a
            ' relative destination folder into an absolute path.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
                                                                              Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' ActiveWindow is taken to be the window just opened, which holds because the file was
            ' opened with a window right after Activate.
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' Runs after the working copy is open, so presentation-level settings are read from
            ' that copy.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Tache de fin d'AU
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5407_Init_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2
        Finally
            ' These assignments only drop the managed references; the presentation stays open in
            ' PowerPoint for InitComplete, which reads it back through ActivePresentation.
            oFolderInfos = Nothing
            oFileinfos = Nothing
            oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Méthode InitComplete.
    ''' </summary>
    ''' <returns>AU.ReadyState</returns> 
    Public Overrides Function InitComplete() As AU.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim otag As New Tag
        Dim oCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Relies on the working copy opened in Init still being the active presentation; if
            ' another file has become active, the tagging below applies to it instead.
            oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
            My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

            My.Component.InitComplete.TagShapes(oPresentation, 1, False)
            iShapeCount = otag.TagDesignSM(oPresentation, 0)
            ' Finds the master layout whose name matches slide 1's custom layout; a presentation
            ' with no slides makes Slides(1) fail, and that is reported as
            ' AU2x5407_InitComplete_Error.
            otag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(oPresentation.Slides(1).CustomLayout.Name, oPresentation, 1))

            ' Saves through the ribbon command so the tags written above are stored in the working
            ' copy that PreTest later locates by its path.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tache de fin d'AU Initial 
            Dim InitCompleteResult As AU.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If Not InitCompleteResult.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return InitCompleteResult
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5407_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2
        Finally
            oPresentation = Nothing
            otag = Nothing
            oCommon = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Méthode PreTest.
    ''' </summary>
    ''' <returns>AU.ReadyState</returns> 
    Public Overrides Function PreTest() As AU.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Tache de début d'AU PreTest
            Dim oPreTestResult As AU.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not oPreTestResult.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oPreTestResult
            End If

            My.Component.ApplicationManager.Activate(False)

            'Récupération de la presentation
            oPreTestResult = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not oPreTestResult.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oPreTestResult
            End If

            'Vérifie si la presentation données est la presentation active
            oPreTestResult = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If Not oPreTestResult.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oPreTestResult
            End If

            'Vérifie les Tag de la Presentation.
            oPreTestResult = My.Component.PreTest.TagOk(Resources, oPresentation)
            If Not oPreTestResult.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oPreTestResult
            End If

            'Vérifie les pages de la presentation
            oPreTestResult = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If Not oPreTestResult.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oPreTestResult
            End If

            'Vérifie si un SM (mise en page) est créé
            oPreTestResult = My.Component.PreTest.NewShapeInMask(Resources, 1, oPresentation, 1, 0, 0)
            If Not oPreTestResult.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oPreTestResult
            End If


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5407_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2
        Finally
            oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Méthode Test.
    ''' </summary>
    ''' <returns>AU.ReadyState</returns> 
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AU.ReadyState
        Dim iIndex As Integer
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        Dim iCount As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Assigned before the Try, so the caller's ByRef variable holds a fresh Result even if a
        ' later step throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' Read outside the Try, so an exception here reaches the caller without the
        ' AU2x5407_Test_Error wrapping.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' Only slide 1 is scanned; OLEFormat is read only for shapes whose Type is an embedded
            ' OLE object, and the count grows when its ProgID equals the Var_BitmapProgId
            ' resource.
            oSlide = oPresentation.Slides(1)
            For iIndex = 1 To oSlide.Shapes.Count
                If oSlide.Shapes(iIndex).Type = Microsoft.Office.Core.MsoShapeType.msoEmbeddedOLEObject Then
                    If oSlide.Shapes(iIndex).OLEFormat.ProgID = Resources.GetStringValue("Var_BitmapProgId") Then
                        iCount += 1
                    End If
                End If
            Next
            ' Exactly one matching object scores 100 with HtmlWellDone; zero gives 0 with
            ' Html_Response_A, and two or more give 0 with Html_Response_B. For example, two such
            ' objects on slide 1 give iCount 2, score 0 and Response_B. Every branch returns Ok,
            ' so the outcome travels in result, and MyBase.Test is never called.
            If iCount = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
            Else
                If iCount > 1 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = 100
                    result.Message = Resources.HtmlWellDone
                End If
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5407_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2
        Finally
            oPresentation = Nothing
            oSlide = Nothing
        End Try

        ' Reached only on the single-object branch, which ends in this trace entry and the
        ' returned Ok instead of the early returns above.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Méthode TestComplete.
    ''' </summary>
    ''' <returns>AU.ReadyState</returns>
    Public Overrides Function TestComplete() As AU.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Tache de début d'AU TestComplete
            Dim TestCompleteResult As AU.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A None result triggers an attempt to close every file in the folders before
            ' returning. If that closing fails, its result is returned; otherwise the original
            ' None is returned. Any other non-Ok value is returned directly with no cleanup.
            If Not TestCompleteResult.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                ' Fermer tous les fichiers AU
                If TestCompleteResult.ReadyState = AU.ReadyState.EnuReadyState.None Then
                    Dim CloseAllFilesResult As AU.ReadyState = CType(My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources), AU.ReadyState)
                    If Not CloseAllFilesResult.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseAllFilesResult
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteResult
            End If

            ' Runs before the working presentation is closed, while it is still open. The
            ' application settings are restored only after the other files are closed. The
            ' remaining files, except templates, are closed after that, and FinalTasks comes last.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Ferme la présentation principale
            CloseWorkingFile(Resources, 1)

            'Ferme les autres fichiers
            TestCompleteResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here leaves the application settings unrestored, since
            ' RestoreParamApplication comes after this check.
            If Not TestCompleteResult.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteResult
            End If

            'restore parameter of application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Ferme tous les fichiers excepté les modèles
            TestCompleteResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not TestCompleteResult.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteResult
            End If

            'Tache de fin d'AU TestComplete
            TestCompleteResult = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If Not TestCompleteResult.ReadyState = AU.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteResult
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5407_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Méthodes privées "
    ''' <summary>
    ''' Ferme le fichier de travail d'avec Powerpoint
    ''' </summary>
    ''' <param name="resources">Instance du gestionnaire de ressources</param>
    ''' <param name="iNbFile">Il faut passer le nombre de fichier a fermer</param>
    Private Sub CloseWorkingFile(ByVal resources As Base.V1.ResourceManager, ByVal iNbFile As Integer)
        ' For each index from 1 to iNbFile, scans all open presentations and closes those whose
        ' Name equals the File_DestinationName_<index> resource, ignoring case. With iNbFile = 1
        ' only the File_DestinationName_1 key is used, the same one Init used for the copy.
        Dim iIndex As Integer
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "CloseWorkingFile")

        Try
            For iIndex = 1 To iNbFile

                For Each oPresentation In My.Component.ApplicationManager.Application.Presentations
                    ' Presentation.Name holds the file name without its folder, so an open file
                    ' with the same name from another folder also matches and is closed.
                    If oPresentation.Name.ToLower() = resources.GetStringValue(Convert.ToString("File_DestinationName_" & iIndex)).ToLower() Then
                        ' The switch to normal view is issued only when the presentation has a
                        ' window, since ExecuteMso acts through the application's ribbon.
                        If oPresentation.Windows.Count <> 0 Then
                            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewNormalViewPowerPoint")
                        End If
                        ' Waits one second before each Close, so closing n matching presentations
                        ' adds about n seconds.
                        Dim lps As New TimeSpan(0, 0, 1)
                        Thread.Sleep(lps)
                        oPresentation.Close()
                    End If
                Next
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CloseWorkingFile")
            Throw
        Catch ex As Exception
            ' Any failure in the loop, including a missing resource key or a Close error, is
            ' reported with AU2x5407_CloseWorkingFile_Error. TestComplete does not catch it, so
            ' its generic handler rethrows it unchanged.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la fermeture des fichiers de travail", ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x5407_CloseWorkingFile_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CloseWorkingFile")
            Throw ex2
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "CloseWorkingFile")
    End Sub

#End Region

End Class
