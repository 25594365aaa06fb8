' Drives one Excel exercise through the plugin lifecycle. The phases are PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, and each one returns the base implementation only
' after its own checks pass. PreInit saves the user parameters into pioUserParameters, and
' TestComplete restores them. Init copies the exercise workbook to the destination folder and
' opens it. InitComplete then places a comment at K9 and the cursor at G2 and saves. PreTest
' checks the workbook, the comment and the chart. Test scores the page orientation of the first
' chart on the first sheet. Every phase rethrows WindowsApplicationException unchanged and wraps
' any other exception with a phase-specific number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports ExcelInterop = Microsoft.Office.Interop.Excel

Friend Class AU4x5412
    Inherits AssignedUnitModel

#Region " Déclarations "
    ''' <summary>
    ''' The first member is pinned at 2179870, and each following member takes the next integer, so
    ''' Init_Error is 2179871 and TestComplete_Error is 2179875; inserting a member in the middle
    ''' shifts every later number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5412_PreInit_Error = 2179870
        AU4x5412_Init_Error
        AU4x5412_InitComplete_Error
        AU4x5412_PreTest_Error
        AU4x5412_Test_Error
        AU4x5412_TestComplete_Error
    End Enum
#End Region

#Region "Déclaration des variables"
    ''' <summary>
    ''' Filled at the end of PreInit and handed back in TestComplete; if PreInit returned early
    ''' before saving, it is still Nothing when TestComplete restores it.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
#End Region

#Region " Méthodes OverridableAssignedUnit "

    Public Overrides ReadOnly Property Guid() As System.Guid

        Get
            Dim oGuid As System.Guid
            Return oGuid
        End Get

    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so only calls made through an AU4x5412
    ''' reference reach this accessor over pioPaths; calls through a base-typed reference use the
    ''' base member.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region " Pré - initialisation "

    ''' <summary>
    ''' Phase de pré - initialisation
    ''' </summary>
    ''' <returns>Etat de prêt</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path below, including early returns and both catch blocks, calls FinTrace so
        ' each DebutTrace is paired with an end trace.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            Dim oReadyState As AssignedUnit.ReadyState
            ' The checks run in a fixed order and the first state that is not Ok is returned as
            ' is, so later steps such as saving user parameters are skipped.
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            ' Runs after the application check passes and before the printer check, using the
            ' configured application process name.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            oReadyState = ApplicationManager.IsPrinterExist(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            ' Saved against the source path so TestComplete can restore the same parameters with
            ' the same path.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and the error number already set by the
            ' lower layer.
            Throw

        Catch ex As System.Exception
            ' Any other exception is wrapped so callers only ever receive
            ' WindowsApplicationException from this phase, carrying the PreInit error number.
            Dim sioErr As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            sioErr.ErrorNumber = enuExceptionNumber.AU4x5412_PreInit_Error
            Trace.TraceError("Error : " & sioErr.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw sioErr
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every check returned Ok; the base class decides the final state.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Initialisation "

    ''' <summary>
    ''' Phase de l'initialisation
    ''' </summary>
    ''' <returns>Etat de prêt</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFileInfo As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfo As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oWorkBookSource As ExcelInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try
            'Récupère le répertoire source, le répertoire de destination
            'Initialise le FolderInfo
            oFolderInfo = New Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The source folder is the configured source file path and the destination is resolved
            ' from Resources by the Paths indexer.
            oFolderInfo.SourceFolder = Paths.SourceFilePath
            oFolderInfo.DestinationFolder = Paths.Item(Resources)

            ' Pairs the source and destination file names read from the resource keys
            ' File_SourceName_1 and File_DestinationName_1; FileCopy then copies every entry in
            ' FileInfosList.
            oFileInfo = New Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                  Resources.GetStringValue("File_DestinationName_1"))

            ' Only this one file is registered, so FileCopy copies a single workbook.
            oFolderInfo.FileInfosList.Add(oFileInfo)

            'copy file
            Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfo)

            'open
            oWorkBookSource = ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            'active le classeur
            CType(oWorkBookSource, ExcelInterop._Workbook).Activate()

            ' Activate on the previous statement already runs before this test, so the window is
            ' maximised only after activation has succeeded.
            If Not oWorkBookSource Is Nothing Then
                ' Maximises whichever window is active, which is the one just activated for the
                ' opened workbook.
                ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            'S'il s'agit de la premiere version de la solution, on copy les fichiers de template
            'déclarés dans le fichier de configuration dans le(s)sous répertoire(s)
            'du repertoire Jalralor_Exercices qui sont associés aux templates

            'Suppression des fichiers temporaires
            'Vérification de l'existance du répertoire Jalralor_Exercices
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            ' The workbook opened above is not closed on failure; it stays open in Excel.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As System.Exception
            Dim sioErr As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            ' Wrapped with the Init error number, 2179871.
            sioErr.ErrorNumber = enuExceptionNumber.AU4x5412_Init_Error
            Trace.TraceError("Error : " & sioErr.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw sioErr

        Finally
            ' Clearing these drops only the local references; the workbook stays open and later
            ' phases reach it through ActiveWorkbook.
            oWorkBookSource = Nothing
            oFileInfo = Nothing
            oFolderInfo = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oWorkBookSource As ExcelInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            ' Depends on Init having left the copied workbook active; if the user switched
            ' workbooks in between, the comment and cursor go to that other workbook.
            oWorkBookSource = ApplicationManager.Application.ActiveWorkbook

            'Positionne le curseur dans le fichier dans la cellule 
            'désignée par les coordonnées

            Dim oColsRows(,) As Object

            ' Allocates a 1 by 2 table: one row whose first column holds 1 and whose second holds
            ' the cell address, the same 1 and "K9" pair that PreTest checks with IsCommentOK.
            oColsRows = New Object(0, 1) {}

            oColsRows(0, 0) = 1
            oColsRows(0, 1) = "K9"

            ' Affichage des commentaires 
            My.Component.InitComplete.CreateComment(Resources, oWorkBookSource, oColsRows)


            ' A new table is allocated rather than editing the previous one, so the array handed
            ' to CreateComment is left as it was passed.
            oColsRows = New Object(0, 1) {}

            oColsRows(0, 0) = 1
            oColsRows(0, 1) = "G2"

            ' Places the cursor on G2 with the same row layout, the value 1 and the address.
            My.Component.InitComplete.ActiveCell(Resources, oWorkBookSource, oColsRows)


            'sauvegarde le fichier
            ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim sioErr As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            ' The message is shared with Init, so only the error number, 2179872, tells the two
            ' phases apart.
            sioErr.ErrorNumber = enuExceptionNumber.AU4x5412_InitComplete_Error
            Trace.TraceError("Error : " & sioErr.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw sioErr

        Finally
            oWorkBookSource = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region " Pré - test "

    'Déroulement du post-utilisation

    ''' <summary>
    ''' Phase du pré - test 
    ''' </summary>
    ''' <returns>Etat de prêt</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oReadyState As AssignedUnit.ReadyState
        Dim oWorkBook As ExcelInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            ' The checks run in sequence and the first state that is not Ok is returned, so Test
            ' only runs once every condition below holds.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Brings Excel forward before the edit-mode check.
            ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' The path is rebuilt from the same destination folder and resource key used by Init,
            ' so both phases point at the same copied workbook.
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, _
                                                    IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Checked by file name rather than full path, using the same destination name key.
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Verifies the comment created in InitComplete using the same 1 and "K9" values.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "K9")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Confirms a chart is present; Test later reads ChartObjects.Item(1) without checking
            ' the count, so this check has to stay before Test.
            oReadyState = My.Component.PreTest.IsChartOK(Resources, oWorkBook, 1)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SeriesNb5OK(Resources, oWorkBook, 1)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As System.Exception
            Dim sioErr As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            ' Wrapped with the PreTest error number, 2179873.
            sioErr.ErrorNumber = enuExceptionNumber.AU4x5412_PreTest_Error
            Trace.TraceError("Error : " & sioErr.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw sioErr

        Finally
            ' Only the local reference is released; the workbook itself stays open.
            oWorkBook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest

    End Function

#End Region

#Region " Corrrection & Test "

    'Déroulement du post-utilisation
    ''' <summary>
    ''' Phase du test
    ''' </summary>
    ''' <returns>Etat de prêt</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oWorkBookSource As ExcelInterop.Workbook = Nothing
        Dim oWorkSheet As ExcelInterop.Worksheet = Nothing
        Dim oChartObjets As ExcelInterop.ChartObjects = Nothing
        Dim iOioSelection As Object = Nothing
        Dim iOrientation As ExcelInterop.XlPageOrientation

        'Initialisation du score pour la réponse
        result = New Global.Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' Runs before the Try block, so an exception here escapes without the Test error number.
        oWorkBookSource = ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try
            ' Sheets(1) and ChartObjects().Item(1) are 1-based Excel collection indexes: the first
            ' sheet and its first embedded chart.
            oWorkSheet = CType(oWorkBookSource.Sheets(1), ExcelInterop.Worksheet)
            ' Passing Missing.Value makes ChartObjects return the whole collection instead of a
            ' single chart object.
            oChartObjets = CType(oWorkSheet.ChartObjects(System.Reflection.Missing.Value), ExcelInterop.ChartObjects)
            ' Captured before the chart is activated so the user's selection can be put back
            ' afterwards.
            iOioSelection = ApplicationManager.Application.Selection

            ' cible du graphique
            CType(oChartObjets.Item(1), ExcelInterop.ChartObject).Activate()

            'Permet de récupèrer l'orientation de la page
            iOrientation = CType(CType(oChartObjets.Item(1), ExcelInterop.ChartObject).Chart, ExcelInterop.Chart).PageSetup.Orientation

            ' Reselects the range or object saved earlier, taking focus off the chart that
            ' Activate gave it.
            selectObject(iOioSelection)

            ' Only landscape scores: for example a portrait chart gives Score 0 with message
            ' Html_Response_A, a landscape chart gives Score 100 with HtmlWellDone. The returned
            ' state is Ok in both cases; the score carries the outcome.
            If iOrientation <> ExcelInterop.XlPageOrientation.xlLandscape Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As System.Exception
            Dim sioErr As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            ' Wrapped with the Test error number, 2179874.
            sioErr.ErrorNumber = enuExceptionNumber.AU4x5412_Test_Error
            Trace.TraceError("Error : " & sioErr.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw sioErr

        Finally
            oWorkBookSource = Nothing
            oWorkSheet = Nothing
            oChartObjets = Nothing
            iOioSelection = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " Poste-test "

    ''' <summary>
    ''' Phase du post - test
    ''' </summary>
    ''' <returns>Etat de prêt</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            ' Faire les tâches de poste actions a réalisées avant la fermeture complete du test

            Dim oReadyState As AssignedUnit.ReadyState

            ' Only a None result triggers the cleanup of the exercise folders. Any other
            ' state that is not READY is returned without cleanup.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A None state from the common tasks still triggers folder cleanup; any other state
            ' that is not Ok skips it.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState2 As AssignedUnit.ReadyState
                    ' If this cleanup itself fails, its own state is returned instead of the None
                    ' state.
                    oReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oReadyState2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Reuses the PreTest edit-mode check before any workbook is closed.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            'Ferme le classeur qui a servi à la mise en page
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'ferme tous les fichiers ouverts
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            'Restaure les parametres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Supprimme les fichiers crées par les testeurs
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim sioErr As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            ' Wrapped with the TestComplete error number, 2179875.
            sioErr.ErrorNumber = enuExceptionNumber.AU4x5412_TestComplete_Error
            Trace.TraceError("Error : " & sioErr.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw sioErr
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

#Region "Methode privée"

    ''' <summary>
    ''' enleve le focus a l'objet
    ''' </summary>
    ''' <param name="ioSelection"></param>
    ''' <remarks></remarks>
    Private Sub selectObject(ByRef ioSelection As Object)

        'Enlève le focus 
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "selectObject")

        Try
            ' Selection is typed as Object and may be a range or another Excel object, so Select
            ' is invoked late-bound by name with no arguments. If the selection is Nothing,
            ' GetType throws and the catch block handles it.
            ioSelection.GetType().InvokeMember("Select", Reflection.BindingFlags.InvokeMethod, Nothing, ioSelection, New Object() {})
        Catch ex As System.Exception
            ' The failure is swallowed after tracing, so a selection that cannot be restored never
            ' stops Test from scoring the orientation.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "selectObject")
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "selectObject")

    End Sub

#End Region

End Class
