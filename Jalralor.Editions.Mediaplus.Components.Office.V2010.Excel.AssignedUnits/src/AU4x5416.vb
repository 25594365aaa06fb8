' Runs one graded Excel exercise through its lifecycle: PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. PreInit checks the application and stores the user's settings in
' pioUserParameters, and TestComplete hands them back for restoring. Init copies the exercise
' workbook into the working folder and opens it. InitComplete adds a comment and sets the active
' cell on the first sheet, then saves. PreTest checks that workbook's state, Test grades the
' current selection into the caller's Result, and TestComplete closes the files. Each method
' rethrows WindowsApplicationException as it is and wraps any other exception with its own error
' number.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports Jalralor.Editions.Mediaplus.Components.Tests


''' <summary>
''' Overrides the lifecycle methods of AssignedUnitModel. After its own steps succeed, each one
''' except Test returns the base class result for that phase.
''' </summary>
Friend Class AU4x5416
    Inherits AssignedUnitModel

#Region "Consts"

    '------------------------------------------------------------------------------
    '   Les propriétés ci-dessous ont été générées automatiquement afin d'accèler 
    '   le développement.
    '------------------------------------------------------------------------------
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Only the first member has an explicit value, so the members after it count up by one.
        ''' Init_Error is 2179919 and oTextBox_Error is 2179924, so each method's wrapped exception
        ''' gets a distinct number.
        ''' </summary>
        AU4x5416_PreInit_Error = 2179918
        AU4x5416_Init_Error
        AU4x5416_InitComplete_Error
        AU4x5416_PreTest_Error
        AU4x5416_Test_Error
        AU4x5416_TestComplete_Error
        AU4x5416_oTextBox_Error
    End Enum
#End Region

#Region "Variables"
    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and passed to RestoreParamUser in TestComplete. If
    ''' PreInit returns early because the application check fails, it stays Nothing.
    ''' </summary>
    Private pioUserParameters As UserParameters
#End Region

#Region "Propriétés"

    '------------------------------------------------------------------------------
    '   Les propriétés ci-dessous ont été générées automatiquement afin d'accèler 
    '   le développement.
    '------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ' Cette propriété a été construite dans le but de convertir
    ' les interfaces implémentées dans des classes d'implémentation 
    ' de l'interface Paths
    ' Une propriété avec le mot clé Shadows doit être créée dans chacune des classes qui
    ' implémentent l'interface Paths
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            ' Narrows the base field pioPaths to the Excel Paths type. DirectCast passes Nothing
            ' through as Nothing, but any other Paths implementation in pioPaths raises
            ' InvalidCastException here.
            Return DirectCast(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            ' Writes straight into the base field, so the base class and this class share the same
            ' Paths object.
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes"

    '------------------------------------------------------------------------------
    '   Les méthodes ci-dessous ont été générées automatiquement afin d'accèler 
    '   le développement.
    '------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        '--debutcode--
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Holds the application check result, which is used only to decide whether to stop early.
        Dim objResult As AssignedUnit.ReadyState

        Try
            ' Vérifier si l'application est présente
            objResult = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok stops PreInit here, before the ASR preparation and
            ' before the user settings are saved.
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' FinTrace is called before every return and every throw, so each DebutTrace has a
                ' matching end trace on all exit paths.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objResult
            End If

            ' Préparation ASR
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarder les paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)
            '--fincode--

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown with Throw,
            ' which keeps their stack trace and error number; only other exceptions get wrapped
            ' below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception is kept as the inner exception, so the real cause stays
            ' visible in the logged ToString.
            Dim myBaseException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - " + "initialisation de la classe : " + Me.GetType.ToString, _
                ex)
            ' Tags the wrapped exception as a PreInit failure, so callers can tell which phase
            ' failed.
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x5416_PreInit_Error

            Trace.TraceError("Error : " + myBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw myBaseException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the application check returned Ok and the settings were saved; the
        ' phase result then comes from the base class.
        Return MyBase.PreInit
        '--fincode--
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        '--debutcode--

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' These three are declared outside the Try so that the Finally block can clear them.
        Dim objJalralorFolder As FolderInfos
        Dim objJalralorFiles As FileInfos
        Dim pioWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            'Copie des différents répertoires de la solution
            objJalralorFolder = New FolderInfos
            ' The source is the solution's source path and the destination is Paths(Resources).
            ' PreTest and TestComplete use the same Paths(Resources) folder, so all three must
            ' agree on it.
            objJalralorFolder.SourceFolder = Me.Paths.SourceFilePath
            objJalralorFolder.DestinationFolder = Me.Paths(Me.Resources)
            ' Pairs the source file name with a destination name read from separate resource keys,
            ' so the copy may carry a different name from the source.
            objJalralorFiles = New FileInfos( _
                    Resources.GetStringValue("File_SourceName_1"), _
                    Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file is added to the copy list; further files would need more FileInfos
            ' entries here.
            objJalralorFolder.FileInfosList.Add(objJalralorFiles)
            'Appel de la fonction copié des répertoires
            FileSystem.FileCopy(objJalralorFolder)

            ' Ouvrir le classeur
            pioWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                System.IO.Path.GetFullPath(System.IO.Path.Combine(objJalralorFolder.DestinationFolder, _
                    Resources.GetStringValue("File_DestinationName_1"))))

            ' Activer le classeur
            pioWorkbook.Activate()
            ' Maximiser la feuille de calcul
            If Not pioWorkbook Is Nothing Then
                ' Sets the application's active window to maximized, which at this point is the
                ' window of the workbook just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            'Taches finales
            My.Component.Init.FinalTasks(Resources, _
                                         Paths.SourceFilePath, _
                                         System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
            '--fincode--
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myBaseException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation " + _
                "de la classe : " + Me.GetType.ToString, _
                ex)
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x5416_Init_Error

            Trace.TraceError("Error : " + myBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw myBaseException
        Finally
            ' Runs on success and on both rethrow paths, so the method keeps no local references
            ' after Init ends.
            pioWorkbook = Nothing
            objJalralorFiles = Nothing
            objJalralorFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        '--debutcode--

        Dim activeWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' Feuillet "InitComplete"
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The active workbook is the one Init opened and activated.
            activeWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' The array bounds (0, 1) give one row with two columns, holding sheet index 1 and
            ' address "K9". PreTest's IsCommentOK checks the same sheet 1 and "K9", so both places
            ' must change together.
            Dim objListCommentCells(0, 1) As Object
            objListCommentCells(0, 0) = 1
            objListCommentCells(0, 1) = "K9"
            My.Component.InitComplete.CreateComment(Me.Resources, activeWorkbook, objListCommentCells)

            ' Same one-row layout, with sheet index 1 and address "G2", passed to ActiveCell.
            Dim objActiveCellParams(0, 1) As Object
            objActiveCellParams(0, 0) = 1
            objActiveCellParams(0, 1) = "G2"
            My.Component.InitComplete.ActiveCell(Me.Resources, activeWorkbook, objActiveCellParams)

            ' Enregistrer le classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            '--fincode--
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myBaseException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation " + _
                "de la classe : " + Me.GetType.ToString, _
                ex)
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x5416_InitComplete_Error

            Trace.TraceError("Error : " + myBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw myBaseException
        Finally
            ' Drops the workbook reference whether the method succeeds or throws.
            activeWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Reached after the comment, the active cell and the save all succeed.
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first result that is not Ok, so later checks
    ''' assume the earlier ones passed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        '--debutcode--
        Dim objResult As AssignedUnit.ReadyState
        Dim pioWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Vérifie si AU acitve
            objResult = My.Component.PreTest.CommonTasks(Me.Resources)
            ' This check fails before the application is brought to the front, so a failed common
            ' check leaves the window alone.
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objResult
            End If

            ' Activer MEP
            My.Component.ApplicationManager.Activate()

            ' Verifier si application pas en mode edition
            objResult = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Checked before any workbook access, because the remaining checks query the workbook.
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objResult
            End If

            ' Récupérer le classeur 
            objResult = My.Component.PreTest.GetWorkBook(Me.Resources, pioWorkbook, _
                System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), _
                    Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Every check after this one uses pioWorkbook, so they rely on GetWorkBook returning
            ' Ok.
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objResult
            End If

            ' Vérifier si les classeurs sont ouverts
            objResult = My.Component.PreTest.IsWorkBookHide(Me.Resources, _
                Me.Resources.GetStringValue("File_DestinationName_1"))
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objResult
            End If

            ' Vérifier si Workbook actif
            objResult = My.Component.PreTest.IsWorkBookActive(Me.Resources, pioWorkbook)
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objResult
            End If

            ' Vérifier s'il y a le nombre normal de feuilles
            objResult = My.Component.PreTest.IsSheetNumberOK(Me.Resources, pioWorkbook)
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objResult
            End If

            objResult = My.Component.PreTest.IsSheetsNameOK(Me.Resources, pioWorkbook)
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objResult
            End If

            ' Feuille "InitComplete1"
            objResult = My.Component.PreTest.IsCommentOK(Me.Resources, pioWorkbook, 1, "K9")
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objResult
            End If

            ' Vérifier si graphique présent
            objResult = My.Component.PreTest.IsChartOK(Me.Resources, pioWorkbook, 1)
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objResult
            End If

            'Verifier si il y a les 5 séries 
            objResult = My.Component.PreTest.SeriesNb5OK(Me.Resources, pioWorkbook, 1)
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objResult
            End If

            ' Marks the end of the checks once all of them pass.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            '--fincode--
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myBaseException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test " + _
                "de la classe : " + Me.GetType.ToString, _
                ex)
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x5416_PreTest_Error

            Trace.TraceError("Error : " + myBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw myBaseException
        Finally
            ' Cleared on every exit, including the early returns inside the Try.
            pioWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grading is reported through result. The returned state is Ok for both right and wrong
    ''' answers and is not Ok only when an exception is thrown.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        '--debutcode--

        Dim objSelection As Object = Nothing
        Dim objShapeParent As Object = Nothing
        Dim objTempParent As Object = Nothing
        Dim objSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objTextBox As Microsoft.Office.Interop.Excel.TextBox = Nothing
        Dim activeWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' result is replaced before the Try, so the caller's variable already holds a new Result
        ' even if grading later throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' Read outside the Try, so an exception here is not wrapped into a Test_Error exception.
        activeWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Vérification que les commentaires de cellule ne sont pas associés à des cellules
            ' mais des objets
            objSelection = My.Component.ApplicationManager.Application.Selection
            ' Erreur C
            If TypeOf objSelection Is Microsoft.Office.Interop.Excel.DrawingObjects Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                ' A wrong answer still reports Ok, because failure is carried by
                ' result.Score and result.Message, not by the ready state.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Erreur B
            If Not TypeOf objSelection Is Microsoft.Office.Interop.Excel.TextBox Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The TypeOf test above guarantees this cast succeeds.
            objTextBox = DirectCast(objSelection, Microsoft.Office.Interop.Excel.TextBox)
            ' String comparison with <> follows the default Option Compare Binary, so the name
            ' must match the resource value with the same letter case.
            If objTextBox.Name <> Resources.GetStringValue("Var_NameTextBox") Then
                ' Erreur B
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Erreur A
            If My.Component.ApplicationManager.Application.CommandBars.GetEnabledMso("IndentIncreaseExcel") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after all three checks pass, which is the only path that gives a score
            ' of 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

            '--fincode--
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myBaseException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test " + _
                "de la classe : " + Me.GetType.ToString, _
                ex)
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x5416_Test_Error

            Trace.TraceError("Error : " + myBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw myBaseException
        Finally
            ' Clears the workbook and sheet references on every exit path.
            activeWorkbook = Nothing
            objSheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Success returns a new Ok state rather than the base Test result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Closes the exercise files and puts the user's settings back, returning the first state that
    ''' is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        '--debutcode--

        Dim objResult As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' When the common tasks report None, the exercise files are still closed before
            ' returning. A failed close returns the close's own state instead of None.
            objResult = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only None leads to closing the exercise files; any other non-ready state is
                ' returned untouched. If the close succeeds, the original None is returned.
                If objResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objCloseResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If objCloseResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objCloseResult
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objResult
            End If

            ' Verifier si application pas en mode edition
            objResult = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objResult
            End If

            ' The result of closing the working file on sheet index 1 is not checked, so the steps
            ' that follow always run.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermer les documents de Excel
            objResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objResult
            End If

            'Récupérer les paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' Uses the same Paths(Resources) folder as Init, together with the template folder.
            objResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objResult
            End If

            '--fincode--
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myBaseException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete " + _
                "de la classe : " + Me.GetType.ToString, _
                ex)
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x5416_TestComplete_Error

            Trace.TraceError("Error : " + myBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw myBaseException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every closing step and the restore have finished.
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Functions"

    ''' <summary>
    ''' Looks through a worksheet's shapes and returns the first one whose type is msoTextBox. It
    ''' returns Nothing when no shape matches.
    ''' </summary>
    Private Function oTextBox(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Microsoft.Office.Interop.Excel.Shape
        '--debutcode--
        Dim i As Integer
        Dim objShape As Microsoft.Office.Interop.Excel.Shape = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "oTextBox")
        Try
            ' Pour tout les objets Shape
            For i = 1 To oSheet.Shapes.Count
                objShape = oSheet.Shapes.Item(i)
                If objShape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "oTextBox", "Ok")
                    ' Returns as soon as it finds a match, so later text boxes on the sheet are
                    ' never looked at.
                    Return objShape
                End If
            Next i
            '--fincode--
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "oTextBox")
            Throw
        Catch ex As Exception
            Dim myBaseException As New WindowsApplicationException( _
                "Une erreur est survenue la vérification de la fonction oTextBox du point : " & Me.GetType.ToString, _
                ex)
            myBaseException.ErrorNumber = enuExceptionNumber.AU4x5416_oTextBox_Error

            Trace.TraceError("Error : " & myBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "oTextBox")

            Throw myBaseException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "oTextBox", "Ok")
        ' Reached only when no text box was found; the end trace still records "Ok", so the trace
        ' alone does not show whether a shape was found.
        Return Nothing
        '--fincode--
    End Function
#End Region

End Class
