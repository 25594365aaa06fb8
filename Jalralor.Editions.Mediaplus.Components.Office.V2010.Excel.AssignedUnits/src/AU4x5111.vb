Option Explicit On
Option Strict On

Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports System.IO

''' <summary>
''' Explanation of Pointing    : 2. Mise en forme d'un tableau
''' Explanation number         : 4
''' Number of Exercise         : 5
''' Level of exercise          : 1
''' Number of Files            : 1
''' </summary>
''' <remarks></remarks>
Class AU4x5111
    Inherits AssignedUnitModel

#Region "Private Members"

    ''' <summary>
    ''' This is filled only by PreInit and read only by TestComplete, to put back the user's
    ''' settings.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Public Methods"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds an object of another type.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' PreInit method: verify application is validated, load parameters from config file, save user Parameters, load XML content if necessary...
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim oRetour As AssignedUnit.ReadyState
        Try
            'V2
            'Verification que l'on est bien dans l'application demandée : Excel
            oRetour = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok stops here, before the common tasks
            ' run and before the user's settings are saved.
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'end of traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oRetour
            End If


            'Commun task for all assigned units
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Save the parameters of the user.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ope As WindowsApplicationException
            'Rethrow exception
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException passes up unchanged so that an ErrorNumber set deeper
            ' is kept. Any other exception is wrapped below with this method's own number.
            Throw
        Catch ex As Exception
            Dim toex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            toex.ErrorNumber = enuExceptionNumber.AU4x5111_PreInit_Error
            'declenchement event erreur
            Trace.TraceError("Error : " & toex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw toex
        End Try

        'fin de précaution
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' This line is reached only when every step above succeeded, and the base implementation
        ' then gives the final state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Init method: copy specific file in personal folder, open specific file, set specific options, set specific display options etc.
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oWkb As Workbook = Nothing

        Dim oSource As FileInfos
        Dim oFolder As FolderInfos

        Try

            'Copy the file from the resource folder to the assigned unit directory.
            oFolder = New FolderInfos
            oFolder.SourceFolder = Paths.SourceFilePath
            ' The same Paths(Resources) folder and File_DestinationName_1 key are used again in
            ' PreTest and TestComplete. The copy, the open and the checks only agree while they
            ' stay the same.
            oFolder.DestinationFolder = Paths(Resources)

            oSource = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolder.FileInfosList.Add(oSource)

            ' copy the file witouth any check !
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolder)

            'V3
            'Open the sample for the assigned unit
            oWkb = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(Path.Combine(oFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            'We show the active worksheet
            oWkb.Activate()

            'We show Microsoft Office Excel
            If Not oWkb Is Nothing Then
                ' After Activate, ActiveWindow is the exercise workbook's window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            'Final task
            Call My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ope As WindowsApplicationException
            'Rethrow exception
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception
            Dim toex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            toex.ErrorNumber = enuExceptionNumber.AU4x5111_Init_Error
            'declenchement event erreur
            Trace.TraceError("Error : " & toex.ToString)

            'Rethrow exception
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw toex

        Finally

            ' Only the local references are cleared, and the workbook stays open for the learner.
            oWkb = Nothing

            oSource = Nothing
            oFolder = Nothing

        End Try

        'end of traces
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete method: paste specific content etc.
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim oWkb As Workbook

        Try
            ' This relies on Init having just opened and activated the exercise workbook.
            oWkb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Insert 2 comments at laying down of the assigned unit
            Dim tabComment(1, 1) As Object
            ' Each row pairs a number with a cell. PreTest checks the same pairs, 1 and 2 on D11,
            ' with IsCommentOK, so both places must change together.
            tabComment(0, 0) = 1
            tabComment(0, 1) = "D11"
            tabComment(1, 0) = 2
            tabComment(1, 1) = "D11"
            Call My.Component.InitComplete.CreateComment(Resources, oWkb, tabComment)

            ' Choose the active cell in the sheet at laying down of the assigned unit
            Dim tabSheet(1, 1) As Object
            ' Each row pairs a number with a cell: 2 with A1 and 1 with D6.
            tabSheet(0, 0) = 2
            tabSheet(0, 1) = "A1"
            tabSheet(1, 0) = 1
            tabSheet(1, 1) = "D6"
            Call My.Component.InitComplete.ActiveCell(Resources, oWkb, tabSheet)

            'Save the file.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ope As WindowsApplicationException
            'Rethrow exception
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim toex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            toex.ErrorNumber = enuExceptionNumber.AU4x5111_InitComplete_Error
            'declenchement event erreur
            Trace.TraceError("Error : " & toex.ToString)

            'Rethrow exception
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw toex

        Finally

            oWkb = Nothing

        End Try


        'end of traces
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest method: Adds a check of the comments.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oRetour As AssignedUnit.ReadyState
        Dim oWorkbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'V3
            'check of commun conditions
            oRetour = My.Component.PreTest.CommonTasks(Resources)
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRetour
            End If

            'On Active Excel
            Call My.Component.ApplicationManager.Activate()

            'mode edition
            oRetour = My.Component.PreTest.IsInEditMode(Resources)
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRetour
            End If

            'Verification que le classeur affecté existe ( donc que le joueur n'a pas fait de "enregistrer sous")
            oRetour = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRetour
            End If

            'verification que le workbook n'est pas caché
            oRetour = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRetour
            End If

            'verification que le workbook est actif
            oRetour = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRetour
            End If

            'vérification si on a toujours deux feuilles dans le classeur
            oRetour = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRetour
            End If

            'vérification si on à toujours la feuille d'origine
            oRetour = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook)
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRetour
            End If

            'vérification que la bonne feuille est active
            oRetour = My.Component.PreTest.IsSheetActive(Resources, CType(oWorkbook.Sheets(1), Worksheet))
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRetour
            End If

            'Verification que les cellules B5:B10 sont valides
            Dim oRange(0, 1) As Object
            oRange(0, 0) = 1
            oRange(0, 1) = "B5:B10"
            oRetour = My.Component.PreTest.IsValidCell(Resources, oWorkbook, oRange)
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRetour
            End If

            'Verification if the good comment is present in the template: eparse_E32:52
            oRetour = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "D11")
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRetour
            End If
            'Verification if the good comment is present in the template: eparse_E32:52
            oRetour = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 2, "D11")
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRetour
            End If

        Catch ope As WindowsApplicationException
            'Rethrow exception
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim toex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            toex.ErrorNumber = enuExceptionNumber.AU4x5111_PreTest_Error
            'declenchement event erreur
            Trace.TraceError("Error : " & toex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw toex
        Finally
            oWorkbook = Nothing
        End Try

        'end of traces
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test method: check of the work file.
    ''' </summary>
    ''' <param name="result">1: B11 must not be empty ; 2: B11 must contain a formula ;
    ''' 3: the formula must not give an error ; 4: the value must be the sum of B5:B10 ; 5: the formula must be the expected one </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test( _
        ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        'variables Excel
        Dim oWorkbook As Workbook = Nothing
        Dim oWorksheet As Worksheet = Nothing
        Dim oRange As Range = Nothing
        Dim oTools As New Tools.Common

        'Initiliases Return message
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result


        'Active Excel
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Checks run from A to E, and the first one that fails decides the message. Every failure
        ' still returns Ok with a score of 0, so a wrong answer is a graded
        ' result, not an error. oWorkbook relies on PreTest having found the exercise workbook
        ' active with its first sheet active.
        Try
            'Selection of the first sheet
            oWorksheet = CType(oWorkbook.Sheets(1), Worksheet)


            'Verification de la valeur in B11. As normaly this value must be a Formula
            oRange = oWorksheet.Range("B11")

            ' Text is what the cell displays, so an empty B11 gives "" and gets response A before
            ' HasFormula is read.
            If oRange.Text.ToString = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verification that B11 contains a formula
            If oRange.HasFormula.Equals(False) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verification that there are not errors in Formula result
            If oTools.isErrorFormula(oRange, Resources) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test the result is correct (value and position)
            If Not ResultB11OK(oWorksheet, oRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test the result has been not entered manually 
            If Not ResultOKWithoutToolAutoSum(oRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'All tests are OK : 100%
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ope As WindowsApplicationException
            'Rethrow exception
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim toex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            toex.ErrorNumber = enuExceptionNumber.AU4x5111_Test_Error
            'declenchement event erreur
            Trace.TraceError("Error : " & toex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw toex
        Finally
            oWorkbook = Nothing
            oWorksheet = Nothing
            oRange = Nothing
            oTools = Nothing
        End Try

        ' Traces
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Close all opened files: application files or files used for tests.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim oRetour As AssignedUnit.ReadyState

        'Vérification que l'on a bien pas d'autres window d'ouverte créées par le joueur.

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'V3
            'check of commun conditions
            oRetour = My.Component.TestComplete.CommonTasks(Resources)
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, every file in the work and
                ' template folders is closed before leaving. If that close fails, its own state is
                ' returned instead of the first one.
                If oRetour.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'The file used for the test has been reopened : Its content must be restored and its save date be the original one
                    'Close all files located in work folders (JalralorExercice folder and template folder)
                    Dim oReturn As AssignedUnit.ReadyState
                    oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Traces
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReturn
                    End If
                End If
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRetour
            End If

            'mode edition
            oRetour = My.Component.PreTest.IsInEditMode(Resources)
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRetour
            End If

            'Close the working file
            Call My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close other files (Other files in work folders are not to be deleted or restored)
            oRetour = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRetour
            End If

            'restore user param
            Call My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Close all files located in work folders (JalralorExercice folder and template folder)
            oRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRetour
            End If


        Catch ope As WindowsApplicationException
            'Rethrow exception
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim toex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            toex.ErrorNumber = enuExceptionNumber.AU4x5111_TestComplete_Error
            'declenchement event erreur
            Trace.TraceError("Error : " & toex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw toex
        End Try

        ' Traces
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Verify the result is correct
    ''' </summary>
    ''' <param name="oSheet">Sheet</param>
    ''' <param name="oRange">Cell to check</param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Private Function ResultB11OK(ByVal oSheet As Worksheet, ByVal oRange As Range) As Boolean


        TraceHelp.DebutTrace(Me.GetType.ToString, "ResultB11OK")
        Try
            ' A text or error value in B11 fails here before any sum is built.
            If Not IsNumeric(oRange.Value) Then
                Return False
            Else
                ' Non-numeric cells in B5:B10 are skipped. With 10, 20, empty, "x", 5, 5 the
                ' expected total is 40. B11 must equal it exactly, with no tolerance.
                Dim iSum As Double = 0.0
                ' Rows 5 to 10 must stay in step with the B5:B10 range checked in PreTest.
                For iRow As Integer = 5 To 10
                    If IsNumeric(oSheet.Range("B" & iRow).Value) Then
                        iSum = iSum + CDbl(oSheet.Range("B" & iRow).Value)
                    End If
                Next
                If CDbl(oRange.Value) <> iSum Then
                    ' Traces
                    TraceHelp.FinTrace(Me.GetType.ToString, "ResultB11OK", "False")
                    Return False
                End If
            End If
        Catch ope As WindowsApplicationException
            'Rethrow exception
            TraceHelp.FinTrace(Me.GetType.ToString, "ResultB11OK")
            Throw
        Catch ex As Exception
            Dim toex As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ResultB11OK du point : " & Me.GetType.ToString, ex)
            toex.ErrorNumber = enuExceptionNumber.AU4x5111_ResultB11OK_Error
            MsgBox("Erreur catchée !" & ControlChars.NewLine & ex.Message)
            'declenchement event erreur
            Trace.TraceError("Error : " & toex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ResultB11OK")
            Throw toex
        End Try

        ' Traces
        TraceHelp.FinTrace(Me.GetType.ToString, "ResultB11OK", "True")

        Return True

    End Function

    ''' <summary>
    ''' Verify the result is NOT fill in manually
    ''' </summary>
    ''' <param name="oRange">Cell address</param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Private Function ResultOKWithoutToolAutoSum(ByVal oRange As Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "ResultOKWithoutToolAutoSum")

        Try
            ' Range.Formula returns the formula in English A1 notation whatever the language of
            ' Excel, so Var_FormulaB11 must be stored in that form. Only letter case is ignored.
            ' Any other difference, even a space or a dollar sign, makes this return False.
            If Not oRange.Formula.ToString.ToUpper = Resources.GetStringValue("Var_FormulaB11").ToUpper Then
                ' Traces
                TraceHelp.FinTrace(Me.GetType.ToString, "ResultOKWithoutToolAutoSum", "False")
                Return False
            End If
        Catch ope As WindowsApplicationException
            'Rethrow exception
            TraceHelp.FinTrace(Me.GetType.ToString, "ResultOKWithoutToolAutoSum")
            Throw
        Catch ex As Exception
            Dim toex As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ResultOKWithoutToolAutoSum du point : " & Me.GetType.ToString, ex)
            toex.ErrorNumber = enuExceptionNumber.AU4x5111_ResultOKWithoutToolAutoSum_Error
            'declenchement event erreur
            Trace.TraceError("Error : " & toex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ResultOKWithoutToolAutoSum")
            Throw toex
        End Try

        ' Traces
        TraceHelp.FinTrace(Me.GetType.ToString, "ResultOKWithoutToolAutoSum", "True")

        Return True

    End Function

    ''' <summary>
    ''' There is one code per method, from 2179401 to 2179408. Each is set only on exceptions
    ''' wrapped in that method's own Catch block.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU4x5111_PreInit_Error = 2179401

        AU4x5111_Init_Error = 2179402

        AU4x5111_InitComplete_Error = 2179403

        AU4x5111_PreTest_Error = 2179404

        AU4x5111_Test_Error = 2179405

        AU4x5111_TestComplete_Error = 2179406

        AU4x5111_ResultB11OK_Error = 2179407

        AU4x5111_ResultOKWithoutToolAutoSum_Error = 2179408

    End Enum

#End Region

End Class
