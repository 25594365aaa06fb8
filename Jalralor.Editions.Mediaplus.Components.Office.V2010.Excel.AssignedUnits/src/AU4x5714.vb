' Runs one Excel exercise through the host's lifecycle by overriding the base model's stages in
' their call order. PreInit validates the target application and saves the user's settings. Init
' copies the exercise workbook into the working folder and opens it, and InitComplete adds the
' comment, focuses a cell and rewrites the sheet's scenarios. PreTest checks that the workbook can
' still be graded, Test scores the learner's work, and TestComplete closes files and restores the
' saved settings, so the settings field links the first stage to the last. Each stage wraps
' unexpected errors in a WindowsApplicationException carrying its own enum number, passes an
' existing WindowsApplicationException on unchanged, and on success returns the base class result.
Option Strict On
Option Explicit On

Imports Xl = Microsoft.Office.Interop.Excel
Imports System.Globalization
Imports System.Reflection
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Excel.Helper
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports System.Windows.Forms
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component


''' <summary>
''' Classe 4x57xx de l'application excel
''' </summary>
Friend Class AU4x5714
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers for the wrapped exceptions, one per stage or private check; only the first
    ''' value is set explicitly, so the others follow it one by one, for instance the Init error is
    ''' 2180247.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU4x5714_PreInit_Error = 2180246
        AU4x5714_Init_Error
        AU4x5714_InitComplete_Error
        AU4x5714_PreTest_Error
        AU4x5714_Test_Error
        AU4x5714_TestComplete_Error
        AU4x5714_IsCellsOK_Error
        AU4x5714_IsScenarioOK_Error


    End Enum

#End Region

#Region "Property"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

            Return Nothing

        End Get
    End Property


    ''' <summary>
    ''' Shadows the base Paths with the Excel-specific type. The getter casts the base field
    ''' pioPaths, so an object of another type there makes CType raise an InvalidCastException, and
    ''' the setter writes that same base field so the base class sees the value.
    ''' </summary>
    Protected Shadows Property Paths() As Excel.Component.Paths
        Get

            Return CType(MyBase.pioPaths, Excel.Component.Paths)

        End Get
        Set(ByVal value As Excel.Component.Paths)

            MyBase.pioPaths = value

        End Set
    End Property

#End Region

#Region "Variables privées"

    ''' <summary>
    ''' User settings captured in PreInit before the exercise changes anything; TestComplete passes
    ''' them to RestoreParamUser, so PreInit must have run on the same instance first.
    ''' </summary>
    Private pioUserParameters As Excel.AssignedUnits.Tools.UserParameters

#End Region

    ''' <summary>
    ''' Première procédure exécutée par JalralorChallenge
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' If the target application is not valid the method stops early with that state, so no
        ' common tasks run and no settings are saved.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '********************************************************************************
            '*** Vérification de la validité de l'application ciblée (Excel uniquement)
            '********************************************************************************
            Dim ioReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' Any state other than OK goes up to the host unchanged and the base PreInit is not
            ' called.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return ioReadyState

            End If


            '********************************************************************************
            '*** Tâches communes
            '********************************************************************************
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)


            '********************************************************************************
            '*** Sauvegarde des paramètres de l'utilisateurs
            '********************************************************************************
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

        Catch OleException As WindowsApplicationException

            ' An exception already of this type carries its own error number and is passed on as
            ' it is; only other exceptions are wrapped below.
            Throw

        Catch ex As Exception

            Dim objBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)

            objBaseException.ErrorNumber = enuExceptionNumber.AU4x5714_PreInit_Error

            Trace.TraceError("Error : " + objBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw objBaseException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base result is returned only after the validity check, the common tasks and the
        ' settings save have all succeeded.
        Return MyBase.PreInit()

    End Function



    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState


        Dim ioFoldersInfos As FolderInfos
        Dim ioFileInfos As FileInfos
        Dim objWorkbook As Xl.Workbook = Nothing


        ' Copies the exercise file from the source folder to the destination folder, opens the
        ' copy in Excel, maximizes its window and then runs the final setup tasks.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' The destination is the folder that Paths gives for these resources; PreTest rebuilds
            ' the same path to find the opened workbook again.
            ioFoldersInfos = New FolderInfos
            ioFoldersInfos.SourceFolder = Paths.SourceFilePath
            ioFoldersInfos.DestinationFolder = Paths.Item(Me.Resources)

            ' One source and destination name pair from the resources. The copy gets the
            ' destination name, which is also the name opened below and the name PreTest checks
            ' with IsWorkBookHide.
            ioFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ioFoldersInfos.FileInfosList.Add(ioFileInfos)


            ' The copy must finish before Open runs, because Open reads the file from the
            ' destination folder and not from the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFoldersInfos)

            ' Path.Combine joins the destination folder and the file name, and GetFullPath turns a
            ' relative result into an absolute path before Excel opens it.
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(ioFoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))


            objWorkbook.Activate()

            If objWorkbook IsNot Nothing Then

                ' Maximizes the window that is active after Activate, which belongs to the
                ' workbook that was just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Xl.XlWindowState.xlMaximized

            End If


            ' The final tasks receive the source path and the exercise folder under the user's
            ' personal folder, combined and made absolute the same way as the workbook path.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))


        Catch OleException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            Dim objBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)

            objBaseException.ErrorNumber = enuExceptionNumber.AU4x5714_Init_Error

            Trace.TraceError("Error : " + objBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw objBaseException

        Finally

            ' The references are cleared here so the method holds none after it returns, whether
            ' it succeeded or failed.
            objWorkbook = Nothing
            ioFileInfos = Nothing
            ioFoldersInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Focntion appelée juste après l'initialisation du point et avant que JalralorChallenge n'affiche la page web
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oWorkBook As Xl.Workbook = Nothing
        Dim objWorksheet As Xl.Worksheet = Nothing
        Dim oRange As Xl.Range = Nothing
        Dim objScenario As Xl.Scenario = Nothing
        ' Rates are always written with a dot, and the loop swaps the dot for Excel's decimal
        ' separator before use. They are matched by position, so scenario i receives entry i - 1;
        ' for example, scenario 2 gets "0.06".
        Dim arrValeurTaux As String() = {"0.08", "0.06", "0.075"}
        Dim objCommon As New Tools.Common
        Dim objCultureInfo As CultureInfo = Nothing
        Dim bRet As Boolean = False
        Dim bTaux As String
        Dim ioCellsCoords(,) As Object
        Dim ioCommentCoords(,) As Object
        Dim i As Integer


        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


            '********************************************************************************
            '*** Création du commentaire
            '********************************************************************************
            oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' A one-row, two-column array pairing 1 with H12; PreTest later checks the comment
            ' with the same pair through IsCommentOK.
            ioCommentCoords = New Object(0, 1) {{1, "H12"}}


            My.Component.InitComplete.CreateComment(Me.Resources, oWorkBook, ioCommentCoords)


            '********************************************************************************
            '*** Placement du focus de l'utilisateur sur une cellule
            '********************************************************************************
            ioCellsCoords = New Object(0, 1) {{1, "A1"}}


            ' Puts the selection on A1, using the same one-row layout as the comment coordinates.
            My.Component.InitComplete.ActiveCell(Me.Resources, oWorkBook, ioCellsCoords)


            '********************************************************************************
            '*** Création des Scénarios
            '********************************************************************************
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then

                ' Scenarios are read from the first worksheet of the active workbook, the same
                ' sheet that IsScenarioOK and Test inspect.
                objWorksheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets(1), Xl.Worksheet)

                ' Visits the existing scenarios in order, and each one receives its rate from
                ' arrValeurTaux by position.
                For i = 1 To CType(objWorksheet.Scenarios, Xl.Scenarios).Count

                    objScenario = CType(objWorksheet.Scenarios, Xl.Scenarios).Item(i)

                    ' Showing the scenario writes its stored values into its changing cells before
                    ' the scenario is redefined.
                    objScenario.Show()

                    oRange = objWorksheet.Range("D5")

                    ' The scenario's comment is kept aside here so it can be written back once
                    ' ChangeScenario has run.
                    bTaux = objScenario.Comment

                    ' Redefines the scenario so that D5 is its single changing cell with a single
                    ' value. When Excel's culture uses a comma, "0.08" becomes "0,08" before it is
                    ' passed.
                    objScenario.ChangeScenario(oRange, {arrValeurTaux(i - 1).ToString.Replace(".", My.Component.ApplicationManager.CultureInfo.NumberFormat.NumberDecimalSeparator)})


                    ' Writes back the comment read before the change, so the scenario keeps its
                    ' original comment whatever ChangeScenario did to it.
                    objScenario.Comment = bTaux

                Next i

                ' This save stores the redefined scenarios in the copied workbook on disk.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

                ' Showing the first scenario puts its rate back into D5, and that is the value the
                ' formatting steps below convert.
                CType(objWorksheet.Scenarios, Xl.Scenarios).Item(1).Show()

                '********************************************************************************************************************************
                '** JALRALOR100 : Probème Version CultureInfo.CurrentCulture Differente Excel avec format de cellule "Pourcentage"
                '********************************************************************************************************************************
                objWorksheet.Range("D5").NumberFormat = objWorksheet.Range("AW25").NumberFormat

                ' D5 has just taken the number format of AW25. Its value is now converted to a
                ' Double using Excel's culture, so text such as "0,08" under a comma culture
                ' becomes the number 0.08.
                objWorksheet.Range("D5").Value = Convert.ToDouble(objWorksheet.Range("D5").Value, My.Component.ApplicationManager.CultureInfo)
                ' The invariant format is set first, then the local format built with Excel's own
                ' separator. D5 then shows 0.08 as 8.00% or 8,00%, depending on that separator.
                objWorksheet.Range("D5").NumberFormat = "0.00%"
                objWorksheet.Range("D5").NumberFormatLocal = "0" + My.Component.ApplicationManager.CultureInfo.NumberFormat.NumberDecimalSeparator + "00%"

                ' Saves the reformatted D5 so that the file on disk matches what the learner sees.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            End If


        Catch OleException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim objBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)

            objBaseException.ErrorNumber = enuExceptionNumber.AU4x5714_InitComplete_Error

            Trace.TraceError("Error : " + objBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw objBaseException

        Finally

            oWorkBook = Nothing
            objWorksheet = Nothing
            oRange = Nothing
            objScenario = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Procédure exécutée juste après que l’utilisateur ait cliqué sur le bouton “Contrôler”
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim objWorkbook As Xl.Workbook = Nothing
        Dim arrSource As Object(,)


        ' Runs a fixed chain of checks and returns the first state that is not OK, so each later
        ' check may assume the earlier ones passed. Only when every check passes is the base
        ' PreTest result returned.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try


            '********************************************************************************
            '*** Traitement commun au démarrage de la phase de contrôle
            '********************************************************************************
            Dim ioReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return ioReadyState

            End If

            ' Brings the Excel application forward before the edit-mode check and the workbook
            ' lookups.
            My.Component.ApplicationManager.Activate()

            '********************************************************************************
            '*** Vérification de l´état de l´application (if it is in edit mode)
            '********************************************************************************
            ioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return ioReadyState

            End If


            '********************************************************************************
            '*** Récupération de l´objet WorkBook cible
            '********************************************************************************
            ioReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, objWorkbook, Path.GetFullPath(Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' GetWorkBook fills objWorkbook by reference from the destination path, built the same
            ' way as in Init. Every later check uses that workbook, so this check has to come
            ' before them.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return ioReadyState

            End If


            '********************************************************************************
            '*** Vérification de la visibilité du Workbook
            '********************************************************************************
            ioReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return ioReadyState

            End If


            '********************************************************************************
            '*** Vérification qu´un Workbook a été créé par l´apprenant
            '********************************************************************************
            ioReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, objWorkbook)

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return ioReadyState

            End If


            '********************************************************************************
            '*** Vérification du nombre de feuille
            '********************************************************************************
            ioReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objWorkbook)

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return ioReadyState

            End If

            '********************************************************************************
            '*** Vérification du nom des feuilles
            '********************************************************************************
            ioReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objWorkbook)

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return ioReadyState

            End If

            '********************************************************************************
            '*** Vérification de la page de calcul
            '********************************************************************************
            arrSource = New Object(0, 1) {{1, "D8"}}

            ' Checks the cell given by the one-row pair 1 and D8, the formula cell that IsCellsOK
            ' and Test also examine.
            ioReadyState = My.Component.PreTest.IsValidCell(Me.Resources, objWorkbook, arrSource)

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return ioReadyState

            End If

            '********************************************************************************
            '*** Vérification du commentaire 
            '********************************************************************************
            ioReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkbook, 1, "H12")

            ' Uses 1 and H12, the same coordinates InitComplete used to create the comment.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return ioReadyState

            End If


            '********************************************************************************
            '*** Vérification des cellules source et destination
            '********************************************************************************
            ioReadyState = Me.IsCellsOK(Me.Resources, objWorkbook)

            ' IsCellsOK runs before IsScenarioOK, so a workbook whose input cells were altered is
            ' reported before its scenarios are looked at.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return ioReadyState

            End If

            '********************************************************************************
            '*** Vérification des scenarios
            '********************************************************************************
            ioReadyState = Me.IsScenarioOK(Me.Resources, objWorkbook)

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return ioReadyState

            End If


        Catch OleException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim objBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, ex)

            objBaseException.ErrorNumber = enuExceptionNumber.AU4x5714_PreTest_Error

            Trace.TraceError("Error : " + objBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw objBaseException

        Finally

            objWorkbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Procédure appelée au moment du contrôle
    ''' </summary>
    ''' <param name="result">result</param>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oWorkBook As Xl.Workbook = Nothing
        Dim objWorksheet As Xl.Worksheet = Nothing
        Dim objScenario As Xl.Scenario = Nothing
        Dim objCommon As New Tools.Common
        Dim oRangeA1 As Xl.Range = Nothing


        ' A new Result is created before anything else, so the caller always gets a fresh object,
        ' even if a later step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Grading reads the active workbook, not the workbook found by path in PreTest.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook


        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try

            objWorksheet = CType(oWorkBook.Worksheets(1), Xl.Worksheet)


            ' Finds the first scenario on the first sheet whose name equals Var_NameScenario,
            ' ignoring case, and stops at the first match.
            For i As Integer = 1 To CType(objWorksheet.Scenarios(Missing.Value), Xl.Scenarios).Count

                If CType(objWorksheet.Scenarios(Missing.Value), Xl.Scenarios).Item(i).Name.ToLower = Me.Resources.GetStringValue("Var_NameScenario").ToLower Then

                    objScenario = CType(objWorksheet.Scenarios, Xl.Scenarios).Item(i)

                    Exit For

                End If

            Next

            '********************************************************************************
            '*** Vérifier que le scénario pour 8 % a été créé
            '********************************************************************************
            '*** Sortie dans la cas d´un résultat critique à ce test
            '********************************************************************************
            If objScenario Is Nothing Then

                ' Every failed check below follows the same pattern: score 0, a resource message
                ' and a ready state of OK. A wrong answer is therefore reported through result and
                ' never as an error state.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A") 'Html_Response_A

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            End If

            '********************************************************************************
            '*** Vérifier que le scénario pour 8 % ne contient qu´une valeur
            '********************************************************************************
            '*** Sortie dans la cas d´un résultat critique à ce test
            '********************************************************************************
            If Not UBound(CType(objScenario.Values(Missing.Value), Array)) = 1 Then

                ' Only an upper bound of exactly 1 is accepted, which is the bound Excel gives for
                ' a scenario holding one value; any other bound gives message C.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C") 'Html_Response_C

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            End If


            '********************************************************************************
            '*** Tester que le scenario pour 8% porte bien sur la cellule D5
            '********************************************************************************
            If Not (objScenario.ChangingCells.Column = 4 And objScenario.ChangingCells.Row = 5) Then

                ' Column 4 and row 5 is cell D5, the cell InitComplete set as every scenario's
                ' changing cell.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C") 'Html_Response_C

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            End If

            '********************************************************************************
            '*** Tester que le scenario pour 8 % contient la valeur 8 %, sinon ce n'est pas bon
            '********************************************************************************
            If objScenario.Values(1).ToString <> objCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_TauxScenario4")).Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, My.Component.ApplicationManager.CultureInfo.NumberFormat.NumberDecimalSeparator) Then

                ' The stored value is compared as text with the expected rate, after the rate's
                ' decimal separator has been switched from the current culture's to Excel's. For
                ' example, "0,08" becomes "0.08" when the current culture uses a comma and Excel
                ' uses a dot.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B") 'Html_Response_B

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            End If


            '********************************************************************************
            '*** Tester que D8 contient une valeur numérique, sinon ce n'est pas bon
            '********************************************************************************
            oRangeA1 = objWorksheet.Range("D8")

            ' IsNumeric guards the Format call below, so an empty or text D8 gets message D
            ' without any formatting.
            If Not IsNumeric(oRangeA1.Value(Missing.Value)) Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D") 'Html_Response_D

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            End If

            '********************************************************************************
            '*** Tester que D8 contient la valeur attendue, sinon ce n'est pas bon
            '********************************************************************************
            If Not Format(oRangeA1.Value(Missing.Value), "###0.000000") = objCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_ValueD8")) Then

                ' D8 is formatted with six decimals, for example 1234.5 becomes 1234.500000 with
                ' the current culture's separator, and must equal the resource value as text. A
                ' numeric D8 with the wrong value gets the same message D as a non-numeric one.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D") 'Html_Response_D

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            End If


            '********************************************************************************
            '*** Fin ok
            '********************************************************************************
            result.Score = 100
            ' All checks passed, so the result gets full marks and the well-done message.
            result.Message = Me.Resources.HtmlWellDone 'Html_WellDone

        Catch OleException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            Throw

        Catch ex As Exception

            Dim objBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString, ex)

            objBaseException.ErrorNumber = enuExceptionNumber.AU4x5714_Test_Error

            Trace.TraceError("Error : " + objBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            Throw objBaseException

        Finally

            oWorkBook = Nothing
            objWorksheet = Nothing
            objScenario = Nothing
            oRangeA1 = Nothing
            objCommon = Nothing

        End Try

        ' Reached only on the full-score path, because every failed check has already returned.
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function

    ''' <summary>
    ''' Procédure appelée juste avant que l’utilisateur ne revienne en mode apprentissage
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' Undoes the exercise setup. It runs the common tasks and the edit-mode check, closes the
        ' working workbook and any other open files, restores the settings saved by PreInit, and
        ' finally closes every file in the exercise folders.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '********************************************************************************
            '*** Tâches communes à la fin de la phase de test
            '********************************************************************************
            Dim ioReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                ' When the common tasks return None, the exercise folders' files are still closed
                ' before leaving. A failed close replaces the None state; otherwise None is
                ' returned.
                If ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim ioCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)

                    If ioCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return ioCloseReadyState

                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return ioReadyState

            End If


            '********************************************************************************
            '*** Vérification de l´état de l´application (in edit mode ?)
            '********************************************************************************
            ioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return ioReadyState

            End If


            '********************************************************************************
            '*** Fermer uniquement le classeur créé pendant le chapitre !
            '********************************************************************************
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)


            '********************************************************************************
            '*** Fermer les éventuels fichiers encore ouverts
            '********************************************************************************
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' Only the state from CloseOtherFiles can stop the sequence at this point; once it is
            ' OK, the settings restore below runs.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return ioReadyState

            End If


            '********************************************************************************
            '*** Restauration des paramètres de l'utilisateur
            '********************************************************************************
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)


            '********************************************************************************
            '*** Fermer tous les fichiers Jalralor ouverts
            '********************************************************************************
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)

            ' This final close uses the same folder and template paths as the None branch near the
            ' start.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return ioReadyState

            End If


        Catch OleException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim objBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString, ex)

            objBaseException.ErrorNumber = enuExceptionNumber.AU4x5714_TestComplete_Error

            Trace.TraceError("Error : " + objBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw objBaseException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#Region "Fonctions privées"

    ''' <summary>
    ''' Vérification des cellules source et destination
    ''' </summary>
    ''' <returns>vrai si ok</returns>
    Private Function IsCellsOK(ByVal ioResources As Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As Xl.Workbook) As AssignedUnit.ReadyState

        Dim io_MessageBoxContent As New MessageBoxContent
        Dim objWorksheet As Xl.Worksheet = Nothing
        Dim oRange1 As Xl.Range = Nothing
        Dim oRange2 As Xl.Range = Nothing
        Dim oRange3 As Xl.Range = Nothing
        Dim objCommon As New Tools.Common

        Dim sFormula As String = String.Empty


        ' Both failure branches return the same General_Message_D warning, and the trace tags #1
        ' and #2 tell them apart.
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCellsOK")

        Try

            ' D4, D6 and D8 on the first sheet must still hold the starting inputs and the
            ' formula. ShowDialogAndWaitForManualAction is returned otherwise.
            objWorksheet = CType(oWorkbook.Sheets(1), Xl.Worksheet)
            oRange1 = CType(objWorksheet.Range("D4"), Xl.Range)
            oRange2 = CType(objWorksheet.Range("D6"), Xl.Range)
            oRange3 = CType(objWorksheet.Range("D8"), Xl.Range)


            '********************************************************************************
            '*** Le fichier est # du état initial, donc on souhaite un nouveau démarrage
            '********************************************************************************
            If oRange1.Value(Missing.Value) Is Nothing Or oRange2.Value(Missing.Value) Is Nothing Or oRange3.Value(Missing.Value) Is Nothing Then

                ' Or evaluates all three reads, and an empty D4, D6 or D8 gives the warning before
                ' any conversion is tried.
                With io_MessageBoxContent
                    .Message = ioResources.GetStringValue("General_Message_D")
                    .Title = ioResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK", "ShowDialogAndStartAgain#1")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, io_MessageBoxContent)

            Else 'Partie test dans la cellule D8

                ' sFormula starts as the cell's own formula text. It is replaced by the first
                ' resource formula if the cell contains it, and by the second if the cell contains
                ' that one; when both are present, the second wins.
                sFormula = oRange3.Formula.ToString

                If oRange3.Formula.ToString.IndexOf(Me.Resources.GetStringValue("Var_FormulaD8")) <> -1 Then sFormula = Me.Resources.GetStringValue("Var_FormulaD8")

                If oRange3.Formula.ToString.IndexOf(Me.Resources.GetStringValue("Var_FormulaD8_1")) <> -1 Then sFormula = Me.Resources.GetStringValue("Var_FormulaD8_1")


                ' CDbl converts both the cell text and the resource text using the current
                ' culture, so both sides of the D4 and D6 comparisons are parsed the same way.
                ' D8's formula must equal sFormula after convertListSeparator, as exact text.
                If Not CDbl(oRange1.Value(Missing.Value).ToString) = CDbl(Me.Resources.GetStringValue("Var_ValueD4")) Or Not CDbl(oRange2.Value(Missing.Value).ToString) = CDbl(Me.Resources.GetStringValue("Var_ValueD6")) Or Not oRange3.Formula.ToString = objCommon.convertListSeparator(sFormula) Then

                    '********************************************************************************
                    '*** Les contenus ne sont pas les même, je ne suis pas dans mon cas de figure
                    '********************************************************************************
                    With io_MessageBoxContent
                        .Message = ioResources.GetStringValue("General_Message_D")
                        .Title = ioResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK", "ShowDialogAndStartAgain#2")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, io_MessageBoxContent)

                End If


            End If


        Catch OleException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK")

            Throw

        Catch ex As Exception

            Dim objBaseException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCellsOK du point : " + Me.GetType().ToString, ex)

            objBaseException.ErrorNumber = enuExceptionNumber.AU4x5714_IsCellsOK_Error

            Trace.TraceError("Error : " + objBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK")

            Throw objBaseException

        Finally

            objWorksheet = Nothing
            oRange1 = Nothing
            oRange2 = Nothing
            oRange3 = Nothing
            objCommon = Nothing

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function

    ''' <summary>
    ''' Vérification des scénarios
    ''' </summary>
    ''' <returns>vrai si ok</returns>
    Private Function IsScenarioOK(ByVal ioResources As Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As Xl.Workbook) As AssignedUnit.ReadyState

        Dim io_MessageBoxContent As New MessageBoxContent
        Dim objWorksheet As Xl.Worksheet = Nothing
        Dim objCommon As New Tools.Common
        Dim objScenario1, objScenario2, objScenario3 As Xl.Scenario


        ' Checks the first three scenarios on the first sheet, by position. There must be at least
        ' three, their names must equal Var_NameScenario1 to 3 exactly (case matters here, unlike
        ' the lookup in Test), each must hold one value, and each value must match its rate.
        ' Scenarios past the third are not examined.
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsScenarioOK")

        Try

            objWorksheet = CType(oWorkbook.Sheets(1), Xl.Worksheet)

            If CType(objWorksheet.Scenarios(Missing.Value), Xl.Scenarios).Count < 3 Then

                With io_MessageBoxContent

                    .Message = ioResources.GetStringValue("General_Message_D")
                    .Title = ioResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation

                End With

                ' All four failure branches show the same warning, and the trace tags #1 to #4
                ' tell their causes apart.
                TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK", "ShowDialogAndStartAgain#1")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, io_MessageBoxContent)

            Else

                ' Position decides which name each scenario must carry, so the right three
                ' scenarios in another order still fail the name check.
                objScenario1 = CType(objWorksheet.Scenarios(Missing.Value), Xl.Scenarios).Item(1)
                objScenario2 = CType(objWorksheet.Scenarios(Missing.Value), Xl.Scenarios).Item(2)
                objScenario3 = CType(objWorksheet.Scenarios(Missing.Value), Xl.Scenarios).Item(3)

                If Not objScenario1.Name = Me.Resources.GetStringValue("Var_NameScenario1") Or Not objScenario2.Name = Me.Resources.GetStringValue("Var_NameScenario2") Or Not objScenario3.Name = Me.Resources.GetStringValue("Var_NameScenario3") Then

                    With io_MessageBoxContent

                        .Message = ioResources.GetStringValue("General_Message_D")
                        .Title = ioResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation

                    End With

                    TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK", "ShowDialogAndStartAgain#2")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, io_MessageBoxContent)

                Else

                    ' The same single-value check as in Test, applied to all three scenarios.
                    If Not UBound(CType(objScenario1.Values(Missing.Value), Array)) = 1 Or Not UBound(CType(objScenario2.Values(Missing.Value), Array)) = 1 Or Not UBound(CType(objScenario3.Values(Missing.Value), Array)) = 1 Then

                        With io_MessageBoxContent

                            .Message = ioResources.GetStringValue("General_Message_D")
                            .Title = ioResources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation

                        End With

                        TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK", "ShowDialogAndStartAgain#3")

                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, io_MessageBoxContent)

                    Else

                        ' Each value is compared as text with its resource rate, after the same
                        ' separator swap as in Test. For example, "0,06" becomes "0.06" when the
                        ' current culture uses a comma and Excel uses a dot.
                        If Not (objScenario1.Values(1).ToString = objCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_TauxScenario1")).Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, My.Component.ApplicationManager.CultureInfo.NumberFormat.NumberDecimalSeparator)) Or Not (objScenario2.Values(1).ToString = objCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_TauxScenario2")).Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, My.Component.ApplicationManager.CultureInfo.NumberFormat.NumberDecimalSeparator)) Or Not (objScenario3.Values(1).ToString = objCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_TauxScenario3")).Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, My.Component.ApplicationManager.CultureInfo.NumberFormat.NumberDecimalSeparator)) Then

                            With io_MessageBoxContent

                                .Message = ioResources.GetStringValue("General_Message_D")
                                .Title = ioResources.GetStringValue("MessageBox_Title_Warning")
                                .Buttons = MessageBoxButtons.OK
                                .Icon = MessageBoxIcon.Exclamation

                            End With

                            TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK", "ShowDialogAndStartAgain#4")

                            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, io_MessageBoxContent)

                        End If

                    End If

                End If

            End If


        Catch OleException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK")

            Throw

        Catch ex As Exception

            Dim objBaseException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsScenarioOK du point : " + Me.GetType().ToString, ex)

            objBaseException.ErrorNumber = enuExceptionNumber.AU4x5714_IsScenarioOK_Error

            Trace.TraceError("Error : " + objBaseException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK")

            Throw objBaseException

        Finally

            objWorksheet = Nothing
            objScenario1 = Nothing
            objScenario2 = Nothing
            objScenario3 = Nothing
            objCommon = Nothing

        End Try

        ' Reached only when the count, names, value counts and values of the first three scenarios
        ' all pass.
        TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function

#End Region

End Class
