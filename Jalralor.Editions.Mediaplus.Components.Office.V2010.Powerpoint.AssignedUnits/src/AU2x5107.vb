' Runs one PowerPoint exercise through the plugin lifecycle: it prepares a copy of the exercise
' file, grades what the user did to it, then cleans up. PreInit runs the readiness checks and
' captures the application settings into pioUserParameters. Init copies the source file to the
' destination folder, opens it maximized and adds the presentation settings to that object.
' InitComplete shows slide 1 and saves, PreTest checks that the same file is open, and Test grades
' it by slide count and slide tags. TestComplete restores both groups of settings from
' pioUserParameters, so PreInit and Init must run before it, and it closes the files.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools

Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports MsPresentation = Microsoft.Office.Interop.PowerPoint


''' --------------------------------------------------------------------------------------------
''' <summary>
''' Représente l'unité : 2.51.07
''' </summary>
''' <seealso cref="AssignedUnitModel">Héritage</seealso>
''' --------------------------------------------------------------------------------------------
Class AU2x5107

    Inherits AssignedUnitModel


#Region "Enumerations"

    ''' <summary>
    ''' Each lifecycle phase has its own code. A catch block stores it in ErrorNumber only when it
    ''' wraps an exception that is not already a WindowsApplicationException, so the code shows
    ''' which phase failed unexpectedly.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x5107_PreInit_Error = 2213990
        AU2x5107_Init_Error = 2213991
        AU2x5107_InitComplete_Error = 2213992
        AU2x5107_PreTest_Error = 2213993
        AU2x5107_Test_Error = 2213994
        AU2x5107_TestComplete_Error = 2213995
    End Enum

#End Region

#Region "Private constants and variables"

    ''' <summary>
    ''' Settings shared across phases: PreInit creates it from SaveParamApplication, Init adds the
    ''' presentation settings, and TestComplete passes it to both restore calls. It stays Nothing if
    ''' PreInit returns before its last step.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim unitGuid As System.Guid
            Return unitGuid
        End Get
    End Property

    ''' <summary>
    ''' Nous crèons une propriété Paths (Content FilePath) afin de simplifier l'écriture du code.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads the inherited pioPaths field as Component.Paths, which gives access to members
            ' such as SourceFilePath and FullTemplatePath. CType throws InvalidCastException if
            ' the field holds an unrelated type.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' Writes to the inherited field, so base-class code that reads pioPaths sees the same
            ' object.
            pioPaths = value
        End Set
    End Property

#Region "Accurate Methods"

    ''' --------------------------------------------------------------------------------------------
    ''' <exclude />
    ''' <include file='docExterne.xml' path='Localization/Seealso[@name="AssignedUnitModel-PreInit"]/*' />      
    ''' --------------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim enuResult As AssignedUnit.ReadyState

        Try

            ' The checks run in order, and the first non-Ok ReadyState is returned at once. The
            ' later checks and the settings capture then never run.
            enuResult = My.Component.PreInit.initAU(Me.Resources)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return enuResult

            enuResult = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuResult
            End If

            enuResult = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuResult
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            ' The application settings are captured after CommonTasks and kept for
            ' RestoreParamApplication in TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


        Catch exp As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged, so an error number set deeper
            ' in the call chain is kept. Only the closing trace is added.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped, with the original as inner exception, and given this
            ' phase's code before it is logged and thrown.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU2x5107_PreInit_Error)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the ReadyState comes from the base implementation. The Ok values returned by
        ' the local checks are dropped.
        Return MyBase.PreInit()

    End Function

    ''' --------------------------------------------------------------------------------------------
    ''' <exclude />
    ''' <include file='docExterne.xml' path='Localization/Seealso[@name="AssignedUnitModel-Init"]/*' />      
    ''' --------------------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim FoldersInfos As Base.Component.FolderInfos
        Dim FileInfos As Base.Component.FileInfos
        Dim PowerPointDoc As MsPresentation.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Création de la liste des Fichiers et dossiers à copier
            FoldersInfos = New Base.Component.FolderInfos
            ' The file is copied into the folder that Paths(Resources) yields. PreTest builds the
            ' same destination path from Paths(Resources) and File_DestinationName_1, so the two
            ' methods must keep using the same folder and key.
            FoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            FoldersInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Création de l'objet "Fichiers"
            FileInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' The list holds a single file, mapped from the File_SourceName_1 resource name to the
            ' File_DestinationName_1 resource name for the copy.
            FoldersInfos.FileInfosList.Add(FileInfos)

            ' Copie des fichiers dans le dossier de destination
            Base.Component.FileSystem.FileCopy(FoldersInfos, False)

            My.Component.ApplicationManager.Application.Activate()

            ' Ouvre la présentation copiée
            PowerPointDoc = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(FoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The Open arguments ask for a writable, titled presentation with a window, so the
            ' copy keeps its file name for the FileSave in InitComplete. The maximize is applied
            ' to the application's ActiveWindow, and only when Open returned a presentation.
            If PowerPointDoc IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsPresentation.PpWindowState.ppWindowMaximized
            End If

            ' Récupère les paramètres de l'utilisateur
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' The presentation settings were captured into pioUserParameters just above, after the
            ' file was opened, so TestComplete can restore them. FinalTasks receives the filled
            ' object.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU2x5107_Init_Error)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exp

        Finally

            ' Libération des objets
            FoldersInfos = Nothing
            ' Only the local references are cleared. The presentation stays open in PowerPoint for
            ' the later phases.
            FileInfos = Nothing
            PowerPointDoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' --------------------------------------------------------------------------------------------
    ''' <exclude />
    ''' <include file='docExterne.xml' path='Localization/Seealso[@name="AssignedUnitModel-InitComplete"]/*' />      
    ''' --------------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim enuResult As AssignedUnit.ReadyState
        Dim PowerPointDocument As MsPresentation.Presentation

        Try

            ' This phase works on whichever presentation is active and relies on the one opened in
            ' Init still being in front.
            PowerPointDocument = My.Component.ApplicationManager.Application.ActivePresentation

            My.Component.InitComplete.CommonTasks(PowerPointDocument)

            ' Shows slide 1 in normal view before the save.
            My.Component.InitComplete.ActiveSlide(MsPresentation.PpViewType.ppViewNormal, 1, True)

            ' Runs PowerPoint's built-in Save command on the active presentation, which writes the
            ' prepared state to the copied file.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Only FinalTasks can end this phase with a non-Ok state. The earlier steps report
            ' problems only by throwing.
            enuResult = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return enuResult
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU2x5107_InitComplete_Error)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' --------------------------------------------------------------------------------------------
    ''' <exclude />
    ''' <include file='docExterne.xml' path='Localization/Seealso[@name="AssignedUnitModel-PreTest"]/*' />      
    ''' --------------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim enuResult As AssignedUnit.ReadyState
        Dim PowerPointDoc As MsPresentation.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Four checks run in order, and the first non-Ok result is returned at once.
            enuResult = My.Component.PreTest.CommonTasks(Me.Resources)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuResult
            End If

            My.Component.ApplicationManager.Activate(False)

            ' The path is built the same way Init built it. PowerPointDoc starts as Nothing, and
            ' the same variable is then passed to IsPresentationActive and TagOk.
            enuResult = My.Component.PreTest.GetPresentation(Me.Resources, PowerPointDoc, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuResult
            End If

            enuResult = My.Component.PreTest.IsPresentationActive(Me.Resources, PowerPointDoc)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuResult
            End If

            enuResult = My.Component.PreTest.TagOk(Me.Resources, PowerPointDoc)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuResult
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU2x5107_PreTest_Error)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exp

        Finally
            PowerPointDoc = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' When every check is Ok, the base implementation supplies the returned ReadyState.
        Return MyBase.PreTest()

    End Function

    ''' --------------------------------------------------------------------------------------------
    ''' <exclude />
    ''' <include file='docExterne.xml' path='Localization/Seealso[@name="AssignedUnitModel-Test"]/*' />      
    ''' --------------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim PowerPointDoc As MsPresentation.Presentation = Nothing
        Dim Tags As New Tag()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The ByRef result is replaced with a new object, so the caller never sees values from an
        ' earlier call. The score set below is always 0 or 100.
        result = New Interfaces.AssignedUnit.Result
        ' This value is read before the Try, so an exception from ActivePresentation propagates
        ' unchanged, without this phase's error code or the closing trace.
        PowerPointDoc = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' Moins de 3 slides
            If PowerPointDoc.Slides.Count < 3 Then
                ' The checks run from first to last, and the first match decides. A wrong answer
                ' still returns ReadyState Ok, and the outcome is carried by Score and Message.
                ' For example, 2 slides gives Html_Response_C.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' compter le nombre de slides JALRALOR2_1, JALRALOR2_2, JALRALOR2_3                             
            If Tags.CountTag(PowerPointDoc) < 3 Then
                ' Having three slides is not enough: CountTag must also report 3 or more,
                ' otherwise the same Html_Response_C message is given.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' 4 slides
            If PowerPointDoc.Slides.Count = 4 Then
                ' With exactly 4 slides the answer gets Html_Response_D, even when all the tags
                ' are present.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Plus de 4 slides
            If PowerPointDoc.Slides.Count > 4 Then
                ' For example, 5 or more slides gives Html_Response_A.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' il ne doit plus y avoir de tag de type JALRALOR4
            For i As Integer = 1 To PowerPointDoc.Slides.Count
                ' This loop is reached only with exactly 3 slides, because fewer than 3, exactly 4
                ' and more than 4 have all returned above. Slides is 1-based, so the loop runs
                ' from 1 to Count. Any slide that still carries JALRALOR4 gives Html_Response_B.
                If Tags.CheckTag(PowerPointDoc.Slides(i), "JALRALOR4") Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
                End If
            Next

            ' For example, 3 slides with a CountTag of 3 and no JALRALOR4 on any slide gets the
            ' full score.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU2x5107_Test_Error)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exp

        Finally

            PowerPointDoc = Nothing
            Tags = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns Ok directly. Unlike the other phases, Test does not call the base
        ' implementation.
        Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))

    End Function

    ''' --------------------------------------------------------------------------------------------
    ''' <exclude />
    ''' <include file='docExterne.xml' path='Localization/Seealso[@name="AssignedUnitModel-TestComplete"]/*' />      
    ''' --------------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim enuResult As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            enuResult = My.Component.TestComplete.CommonTasks(Me.Resources)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, the open files in the working and template
                ' folders are closed before leaving. If that close fails, its state is returned;
                ' otherwise the original None is returned. Any other non-Ok state is returned
                ' without closing anything.
                If enuResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim enuCloseResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If enuCloseResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return enuCloseResult
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuResult
            End If

            ' Réinitialise aux valeurs d'origine les paramètres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Ferme tout les fichiers chargés non initialisés
            enuResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuResult
            End If

            ' Réinitialise aux valeurs d'origine les paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The presentation settings were restored while the working file was still open. The
            ' application settings are restored only after the working and other files are closed,
            ' which is the reverse of the order they were captured in. Then the same folder-wide
            ' close used in the None branch runs.
            enuResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuResult
            End If

            ' FinalTasks is the last step that can stop with a non-Ok state. Only after it passes
            ' does the base TestComplete supply the result.
            enuResult = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuResult
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw


        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU2x5107_TestComplete_Error)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exp

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
