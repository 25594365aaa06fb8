' Runs one Word exercise through the assigned-unit lifecycle of PreInit, Init, PreTest, Test and
' TestComplete. It grades whether the user added exactly one shape or field whose text starts with
' "1", has more text after it, and sits below a picture. PreInit saves application parameters into
' pioUserParameters, and Init adds document parameters to the same object. TestComplete restores
' both from that object, so PreInit must run before Init and before TestComplete. PreTest passes
' the oPicture field to isPreTest610Ok, and Test compares positions against it and then clears it.
' Every phase traces its entry and exit, rethrows WindowsApplicationException unchanged and wraps
' any other exception with a phase-specific error number.
#Region " Imports "
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Msword
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.FunctionShapes
Imports W = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools

#End Region


Partial Class AU3x5610
    Inherits AssignedUnitModel

#Region " Document's constants "

#Region " CnsExceptionNumber "
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException built in each phase's generic catch, so
    ''' a logged failure shows which phase failed; keep each value distinct when adding entries.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x5610_PreInit_Error = 2204041
        AU3x5610_Init_Error = 2204048
        AU3x5610_InitComplete_Error = 2204049
        AU3x5610_PreTest_Error = 2204050
        AU3x5610_Test_Error = 2204051
        AU3x5610_TestComplete_Error = 2204052
        AU3x5610_isPreTest610Ok_Error = 2204060
        AU3x5610_AnalyseShapes_Error = 2204063
    End Enum
#End Region

#End Region

#Region " Component's constants "

#End Region

#Region " Member variables "

    '=======================================================
    'User parameters
    '=======================================================
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.UserParameters
#End Region

#Region " Member Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    '*******************************************************************************************************
    'Summary : Paths
    'Remarks : Surcharge de la propriété de base
    '*******************************************************************************************************
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths
        Get
            ' Returns pioPaths directly; because the property is declared Shadows, Me.Paths inside
            ' this class goes through here, while calls made through a base-typed reference reach
            ' the base property instead.
            Return Me.pioPaths
        End Get

        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths)
            ' The value stored here is what every phase later uses to build the source, personal
            ' and template paths.
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region " Member functions "

    '*******************************************************************************************************
    'Summary : PreInit
    'Remarks : Test préalable à l'initialisation de la classe du composant
    '*******************************************************************************************************
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Holds the result of each check in turn; any state other than Ok ends PreInit early and
        ' is returned as it is.
        Dim oState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Opens the trace for PreInit; every exit below, whether a return or a throw, calls
        ' FinTrace first so the entry and exit traces stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Everything inside the Try is wrapped on failure, so errors from folder emptying or from
        ' saving parameters get the PreInit error number.
        Try
            '================================================================================================
            'Check if application is installed
            '================================================================================================
            oState = My.Component.PreInit.isApplicationInstalled(Me.Resources)


            ' When the application check fails, the folder emptying and the parameter save are
            ' skipped, so pioUserParameters keeps whatever value it had before.
            If oState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oState
            End If

            '================================================================================================
            'Empty the selected Folder
            '================================================================================================
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))


            '================================================================================================
            'Application Manager and Browsezo Management
            '================================================================================================
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' '================================================================================================
            ' 'Saving current user parameters and setting up the ones necessary
            ' '================================================================================================
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Throw with no argument rethrows the same exception with its stack, so an error that
            ' already carries a number is not wrapped a second time.
            Throw
        Catch oEx As Exception
            ' Any other failure is wrapped, with the original kept as the inner exception, and
            ' tagged with the PreInit number.
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x5610_PreInit_Error
            ' Logs the whole wrapped exception, inner exception included, before it is thrown.
            Trace.TraceError("Error : " & oNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is called only after all of this class's own steps succeed, and its
        ' state becomes the result.
        Return MyBase.PreInit()
    End Function

    '*******************************************************************************************************
    'Summary : Initialization
    'Remarks :
    '*******************************************************************************************************
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' These locals describe a single-file copy from the source folder to the personal folder.
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oDocument As W.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Any failure during the copy, the open or the parameter calls is wrapped with the Init
        ' error number unless it is already a WindowsApplicationException.
        Try
            '================================================================================================'
            'Folder copy and opening of the document working file
            '================================================================================================
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' The source comes from Paths.SourceFilePath and the destination from the personal
            ' folder, so FileCopy works between exactly these two folders.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            ' File_DestinationName_1 is used here, again in the Open call below, and again in
            ' PreTest to find the document, so all three places depend on this one resource key.
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Only one FileInfos entry is added, so FileCopy is given exactly one file for this
            ' exercise.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before the open below, which reads the file from the
            ' destination folder.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)
            ' GetFullPath turns the combined destination folder and file name into an absolute
            ' path before Word opens it.
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            oDocument.Activate()

            ' '================================================================================================
            ' 'Set window state
            ' '================================================================================================
            If Not oDocument Is Nothing Then
                ' Activate has just been called on the opened document, so ActiveWindow here is
                ' that document's window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = W.WdWindowState.wdWindowStateMaximize

            End If

            ' Document settings are added to the pioUserParameters object filled in PreInit;
            ' TestComplete later passes the same object to RestoreParamDocument.
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' '================================================================================================
            ' 'User parameters modification regarding the version number
            ' '================================================================================================
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x5610_Init_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oNewEx
        Finally
            ' Only the local references are released, whether Init succeeds or throws; nothing
            ' here closes the document in Word.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init runs only after the copy, the open and the parameter steps succeed.
        Return MyBase.Init()
    End Function



    '*******************************************************************************************************
    'Summary : PreTest
    'Remarks :
    '*******************************************************************************************************
    Dim oPicture As W.Shape = Nothing

    ''' <summary>
    ''' Runs the readiness checks in a fixed order, and each non-Ok state is returned at once with
    ''' no later check run; the last check receives the oPicture field, which stays in place for
    ''' Test.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oDocument As W.Document = Nothing
        Dim oState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Bookmarks() As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Only exceptions are caught here; non-Ok states leave through the early returns inside
        ' the Try.
        Try

            '================================================================================================
            'PreTest Initial pour les exercices concernant les captures en plan large:
            'On vérifie que la fenetre est en plein écran et on vérifie si elle est maximisée.
            '================================================================================================
            oState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Common checks run before the application is activated, so a failure here leaves Word
            ' untouched.
            If oState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            '================================================================================================
            'Application Manager initialization 
            'Pour that the file is currently activated
            '================================================================================================
            My.Component.ApplicationManager.Activate()

            '================================================================================================
            'Get the current active document
            'Test if it is active than return it
            '================================================================================================
            oState = My.Component.PreTest.GetDocument(Me.Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path built just above is the same personal-folder path that Init opened; a
            ' non-Ok state returns before oDocument is used by the later checks.
            If oState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            '================================================================================================
            'Check if the document is active
            '================================================================================================
            oState = My.Component.PreTest.IsDocumentActive(Me.Resources, oDocument)
            ' The document found must also be the active one before the bookmark and shape checks
            ' read it.
            If oState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' These are the bookmark names passed to IsBookmarkOK; if the exercise document's
            ' bookmarks change, this array must change with them.
            Dim oBookmarks() As String = {"e01", "s01"}
            Bookmarks = oBookmarks

            '***************************************************************************************************
            '***Vérification de la presence des signets nécessaires à la demande de test. 
            oState = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDocument, Bookmarks)
            If oState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            '***************************************************************************************************

            '***************************************************************************************************        
            '***Vérification de la VAC

            oState = My.Component.PreTest.isShapesOk(Me.Resources, oDocument)
            If oState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' Test later reads oPicture.Top and oPicture.Height, so oPicture must refer to the
            ' picture by the time a single shape reaches the position check.
            oState = isPreTest610Ok(oDocument, oPicture)
            If oState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            '***************************************************************************************************        

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x5610_PreTest_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oNewEx
        Finally
            ' Finally releases the local reference on every path, including the early returns
            ' inside the Try.
            oDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest decides the final state only after every local check returns Ok.
        Return MyBase.PreTest()
    End Function

    '*******************************************************************************************************
    'Summary : Test
    'Remarks :
    '*******************************************************************************************************
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        ' Both lists start as Nothing and are passed to AnalyseShapes; Test reads Count on each
        ' right after that call.
        Dim oDocument As W.Document = Nothing
        Dim oListShapes As List(Of W.Shape) = Nothing
        Dim oListFields As List(Of W.Field) = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is assigned to the ByRef parameter first, so the caller always gets a fresh
        ' object and never a previous run's score.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result


        'récupération du document de travail           
        oDocument = My.Component.ApplicationManager.Application.ActiveDocument

        ' The ActiveDocument read above is outside the Try, so a failure there is not wrapped with
        ' the Test error number.
        Try

            AnalyseShapes(oDocument, oListShapes, oListFields)

            ' Shapes and fields are counted together: none gives A and more than one gives B, e.g.
            ' one shape plus one field makes 2 and gives B, so only a single element goes on.
            If oListShapes.Count + oListFields.Count = 0 Then   ' Aucun éléments
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf oListShapes.Count + oListFields.Count > 1 Then   ' plusieurs éléments
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf oListShapes.Count <> 0 Then

                ' The text must start with "1" at index 0: "1 Title" passes, " 1 Title" returns 1
                ' and gets C, and text without any "1" returns -1 and also gets C.
                If oListShapes(0).TextFrame.TextRange.Text.IndexOf("1") <> 0 Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ElseIf oListShapes(0).TextFrame.TextRange.Text.Replace(" ", "") = "1" & vbCr Then
                    ' Reached when the text starts with "1" but, once spaces are removed, is only
                    ' "1" plus the paragraph mark, e.g. "1 " & vbCr becomes "1" & vbCr and gets D;
                    ' more text must follow the digit.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ElseIf oListShapes(0).Top < (oPicture.Top + oPicture.Height) Then
                    ' Word's Top grows downward, so a shape whose Top is less than the picture's
                    ' bottom edge starts above it, e.g. a picture at Top 100 with Height 200 ends
                    ' at 300, so a shape Top of 250 gets E and 300 or more passes.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            End If

            ' With a total of one element, a shape that passed all three checks arrives here with
            ' an empty field list and skips this block; otherwise the single element is a field.
            If oListFields.Count <> 0 Then
                ' A field result with no sentences skips both text checks and goes straight to E.
                If oListFields(0).Result.Sentences.Count <> 0 Then
                    ' Word collections are 1-based, so Sentences(1) is the first sentence; the
                    ' same start-with-"1" rule as for shapes applies, e.g. " 1" gives C.
                    If oListFields(0).Result.Sentences(1).Text.IndexOf("1") <> 0 Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_C")

                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                    ElseIf oListFields(0).Result.Sentences(1).Text.Replace(" ", "") = "1" & vbCr Then
                        ' As for shapes, a first sentence that is only "1" once spaces are
                        ' removed, plus the paragraph mark, gets D.
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")

                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If

                ' A field that passes both text checks still gets E, so a field never reaches a
                ' score of 100; only a shape can.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Exercice réussi à 100%
            result.Score = 100
            ' Reached only by a single shape that starts with "1", has more text after it, and
            ' starts at or below the picture's bottom edge.
            result.Message = Me.Resources.HtmlWellDone


        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x5610_Test_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oNewEx
        Finally
            oDocument = Nothing
            oListShapes = Nothing
            oListFields = Nothing
            ' oPicture is cleared on every exit, so each Test needs a fresh PreTest to set it
            ' again before a single shape reaches the position check.
            oPicture = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Ok here means grading finished; the pass or fail result is carried in result.Score and
        ' result.Message, and the earlier branches also return Ok with a score of 0.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    '*******************************************************************************************************
    'Summary : TestComplete
    'Remarks : 
    '*******************************************************************************************************
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oStateReady As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oStateReadyBis As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Opens the trace for TestComplete; every exit below calls FinTrace first.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' A non-Ok state skips all restoration below, so pioUserParameters is not applied;
            ' only a None state also triggers the folder cleanup before the state is returned.
            oStateReady = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oStateReady.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oStateReady.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Close all opened file in Jalralor Folders
                    oStateReadyBis = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    ' If that cleanup fails, its state is returned in place of the None state.
                    If oStateReadyBis.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oStateReadyBis
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oStateReady
            End If


            ''================================================================================================
            ''User Parameters Restoration 
            ''================================================================================================
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Document parameters are restored before the working file is closed, and application
            ' parameters only after the other files are closed, which reverses the order in which
            ' PreInit and Init saved them.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            oStateReady = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' When CloseOtherFiles fails, TestComplete returns before RestoreParamApplication, so
            ' the application parameters set in PreInit stay as they are.
            If oStateReady.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oStateReady
            End If

            '================================================================================================
            'User Parameters Restoration 
            '================================================================================================
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '================================================================================================
            'Close all opened file in Jalralor Folders
            '================================================================================================
            oStateReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' The final cleanup closes any files still open in the personal and template folders;
            ' a failure is returned without calling the base TestComplete.
            If oStateReady.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oStateReady
            End If
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x5610_TestComplete_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is called only after restoration and every close step return Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
