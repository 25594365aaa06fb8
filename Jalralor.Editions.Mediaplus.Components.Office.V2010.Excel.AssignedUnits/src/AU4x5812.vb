' Drives one Excel exercise through the plugin's assigned-unit lifecycle. PreInit validates the
' application and saves the user's parameters, and Init copies the exercise workbook into a
' working folder and opens it maximized. InitComplete adds two cell comments and saves, PreTest
' runs a chain of environment checks, Test scores the active workbook on whether it is open for
' multi-user (shared) editing, and TestComplete closes files and restores the saved parameters.
' The parameters captured in PreInit are held in a field until TestComplete restores them, so
' PreInit must run first. Every phase writes an end trace on each exit, returns early with any
' non-Ok ready state, wraps unexpected exceptions with a phase-specific error number, and
' otherwise defers to the base class.
Option Explicit On
Option Infer Off

Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU4x5812
    Inherits AssignedUnitModel

    ''' <summary>
    ''' User settings captured by SaveParamUser in PreInit and handed back to RestoreParamUser in
    ''' TestComplete; the field stays Nothing if PreInit returned early or never ran.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters


#Region " EXCEPTION NUMBERS "

    ' Private Constants ******************************************************************************************************************************
    Private Enum enuExceptionNumber
        AU4x5812_PreInit_Error = &H2144F9
        AU4x5812_Init_Error = &H2144FA
        AU4x5812_InitComplete_Error = &H2144FB
        AU4x5812_PreTest_Error = &H2144FC
        AU4x5812_Test_Error = &H2144FD
        AU4x5812_TestComplete_Error = &H2144FE
    End Enum
#End Region

    ' Public Properties *******************************************************************************************************************************

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim retGuid As System.Guid
            Return retGuid
        End Get
    End Property

    ''' <summary>
    ''' Typed access to the inherited pioPaths value. SourceFilePath is where the exercise file is
    ''' copied from, while Paths(Resources) yields the working folder that Init copies into and that
    ''' PreTest and TestComplete look in.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " PRE-INIT "
    ' ****************************************************************************
    ' Fonction        :   PreInit() 
    ' But             :   Effectue les vérifications préliminaires.
    ' ****************************************************************************
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim retReadyState As ReadyState
            retReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' Stops before any other work if the application check is not Ok; the end trace is
            ' written first so the DebutTrace above still gets its matching FinTrace.
            If Not (retReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return retReadyState
            End If

            ' Traces Informations, Title AU, Application Version,....
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Snapshot of the user's settings tied to the source path, restored near the end of
            ' TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch pclsEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch pclsEx As Exception
            ' The original exception becomes the inner exception, and the phase number tags the
            ' wrapper before it is logged and thrown.
            Dim pclsNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, pclsEx)
            pclsNewEx.ErrorNumber = enuExceptionNumber.AU4x5812_PreInit_Error
            Trace.TraceError("Error : " & pclsNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw pclsNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every check passed, so the base class decides the final ready state.
        Return MyBase.PreInit()

    End Function
#End Region

#Region " INIT "

    ' ****************************************************************************
    '  Nom             :   Init()
    '  But             :   Initialisation (Copie, ouverture de fichiers...)
    ' ****************************************************************************
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim objFileInfos As FileInfos
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook

        objWorkbook = Nothing

        Try
            Dim objFoldersInfos As FolderInfos
            objFoldersInfos = New FolderInfos
            ' Assigne les répertoires source et destination.
            objFoldersInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) gives the working folder; the same expression is used in PreTest to
            ' locate the copy and in TestComplete to close files there.
            objFoldersInfos.DestinationFolder = Paths(Resources)

            ' A single file pair is registered, and both the source name and the destination name
            ' come from resources, so the copy may carry a different name than the original.
            objFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFoldersInfos.FileInfosList.Add(objFileInfos)

            ' Copie le fichier source dans le répertoire JalralorProtectedByMP, ici cette classe utilise que les méthodes du composant car elle utilise aussi la classe FileInfos qui ce trouve dans le namespace du composant
            FileSystem.FileCopy(objFoldersInfos)

            ' Opens the copy, not the source, by combining the destination folder with the
            ' destination name and normalizing with GetFullPath; PreTest rebuilds this same full
            ' path to find the workbook again.
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            objWorkbook.Activate()

            If Not objWorkbook Is Nothing Then
                ' Acts on ActiveWindow, which after Activate is the window of the workbook just
                ' opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the source path and the exercise folder under the personal
            ' folder, also normalized to a full path.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch Excep As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch Excep As Exception
            Dim pclsNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, Excep)
            pclsNewEx.ErrorNumber = enuExceptionNumber.AU4x5812_Init_Error
            Trace.TraceError("Error : " & pclsNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw pclsNewEx
        Finally
            ' Only drops the local references; the workbook stays open in Excel for the later
            ' phases.
            objWorkbook = Nothing
            objFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region " INIT COMPLETE "

    ' ****************************************************************************
    '  Nom             :   InitComplete()
    '  But             :   Complète la phase d'initialisation
    ' ****************************************************************************
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Dim objDocument As Microsoft.Office.Interop.Excel.Workbook
        objDocument = Nothing

        Try
            ' Works on whatever workbook is active, which Init left as the opened copy.
            objDocument = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each row pairs a number with a cell address; PreTest later calls IsCommentOK with
            ' exactly these pairs (1, L13) and (2, J16), so a change here must be mirrored there.
            My.Component.InitComplete.CreateComment(Resources, objDocument, New Object(,) {{1, "L13"}, {2, "J16"}})

            ' Same row layout, placing the active cell at A1 for both entries.
            My.Component.InitComplete.ActiveCell(Resources, objDocument, New Object(,) {{1, "A1"}, {2, "A1"}})

            ' Saving writes the added comments into the working copy on disk, so the file carries
            ' them from here on.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch pclsEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch pclsEx As Exception
            Dim pclsNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, pclsEx)
            pclsNewEx.ErrorNumber = enuExceptionNumber.AU4x5812_InitComplete_Error
            Trace.TraceError("Error : " & pclsNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw pclsNewEx
        Finally
            objDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PRE - TEST "
    ' ****************************************************************************
    ' Fonction        :   PreTest() 
    ' But             :   Effectue les vérifications préliminaires afin de vérifier que 
    '   l'environnement est correct.
    ' ****************************************************************************
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook

        ' Initialisation
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        objWorkbook = Nothing

        Try

            Dim retReadyState As ReadyState

            ' Each check below returns its non-Ok state at once, so the caller sees only the first
            ' failure and every later check runs only after the earlier ones passed.
            retReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retReadyState
            End If

            ' Sélectionne l'application
            My.Component.ApplicationManager.Activate()

            ' Vérifie si on est en mode création de document
            retReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retReadyState
            End If

            ' Récupère le contexte
            ' récupère l'objet Workbook
            retReadyState = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retReadyState
            End If

            ' Matched by the destination file name from resources rather than by the workbook
            ' object.
            retReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retReadyState
            End If

            retReadyState = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retReadyState
            End If

            retReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook)
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retReadyState
            End If

            retReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook)
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retReadyState
            End If

            ' Verifies the comments InitComplete created; the numbers and addresses must match its
            ' array.
            retReadyState = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, 1, "L13")
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retReadyState
            End If

            retReadyState = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, 2, "J16")
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retReadyState
            End If

        Catch pclsEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch pclsEx As Exception
            Dim pclsNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, pclsEx)
            pclsNewEx.ErrorNumber = enuExceptionNumber.AU4x5812_PreTest_Error
            Trace.TraceError("Error : " & pclsNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw pclsNewEx
        Finally
            objWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region " TEST "

    ' ****************************************************************************
    ' Fonction        :   Test() 
    ' But             :   Effectue le test de vérification
    ' ****************************************************************************
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook

        ' Result is replaced on each call, so anything the caller passed in ByRef is discarded.
        result = New AssignedUnit.Result()
        ' Reads the active workbook, not the one located in PreTest, so the score applies to
        ' whatever workbook the user left active.
        objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' MultiUserEditing is True when Excel has the workbook open as shared: not shared
            ' scores 0 with the Html_Response_A message, shared scores 100 with the well-done
            ' message. Both outcomes return Ok, since the ready state only reports that testing
            ' ran while the score travels in result. With no active workbook, objWorkbook is
            ' Nothing and this read raises NullReferenceException, which the second Catch wraps
            ' with the Test error number.
            If Not objWorkbook.MultiUserEditing Then
                result.score = 0
                ' Récupère le message dans Resources et on assigne l'objet Result.
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' The third argument records which outcome ended the trace, Html_Response_A here
                ' and Ok at the end of the method.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                result.score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch pclsEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch pclsEx As Exception
            Dim pclsNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, pclsEx)
            pclsNewEx.ErrorNumber = enuExceptionNumber.AU4x5812_Test_Error
            Trace.TraceError("Error : " & pclsNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw pclsNewEx
        Finally
            objWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " TEST COMPLETE "

    ' ****************************************************************************
    '  Nom        :       TestComplete()
    ' ****************************************************************************
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim retReadyState As ReadyState

            ' A non-Ok state from the common tasks ends the phase. When it is None, files in the
            ' working and template folders are closed first, and a failure there is returned in
            ' place of the original state.
            retReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                If retReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim ReadyStateClose As ReadyState
                    ReadyStateClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not ReadyStateClose.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return ReadyStateClose
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retReadyState
            End If


            ' Dans tous les composants testcomplete sauf pour le AU4x5812 on vérifie si le document affiché 
            ' est bien le document de l'exercice avant de le fermer
            retReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retReadyState
            End If

            ' Closes the working file identified by 1; no ready state is read from this call, so
            ' it cannot stop the phase the way CloseOtherFiles can.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            retReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retReadyState
            End If

            ' Hands back the settings PreInit saved; if PreInit never stored them,
            ' pioUserParameters is Nothing here.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Final cleanup over the working folder and the template folder; only a failure state
            ' from it is returned, otherwise the base class result is.
            retReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not retReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retReadyState
            End If

        Catch pclsEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch pclsEx As Exception
            Dim pclsNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, pclsEx)
            pclsNewEx.ErrorNumber = enuExceptionNumber.AU4x5812_TestComplete_Error
            Trace.TraceError("Error : " & pclsNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw pclsNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
