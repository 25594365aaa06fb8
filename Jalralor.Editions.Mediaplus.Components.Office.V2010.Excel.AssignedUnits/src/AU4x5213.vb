' Runs one Excel exercise through the phases defined by the base AssignedUnitModel. PreInit checks
' the host application and saves the user's settings. Init copies the exercise workbook into the
' working folder and opens it. InitComplete adds comments, selects cells and saves. PreTest
' verifies the workbook's state, Test grades cells C5:C11 of the first sheet, and TestComplete
' closes files and restores the settings kept in pioUserParameters. Each phase wraps unexpected
' exceptions in a numbered WindowsApplicationException and, on success, returns the base class's
' result for that phase.
Option Strict On
Option Explicit On

Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Microsoft.Office.Interop.Excel

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

''' <summary>
''' Test grades whatever workbook is active when it runs, so it depends on the copy opened in Init
''' still being the active workbook, which PreTest checks beforehand.
''' </summary>
Friend Class AU4x5213
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete; if
    ''' TestComplete runs on an instance whose PreInit did not reach that step, Nothing is passed
    ''' instead.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "Enumeration"

    ''' <summary>
    ''' The values match the literal ErrorNumber codes set in the catch blocks. 2179705 through
    ''' 2179710 cover PreInit through TestComplete, and 2179711 to 2179713 cover the three private
    ''' checks.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5213_PreInit_Error = 2179705
        AU4x5213_Init_Error = 2179706
        AU4x5213_InitComplete_Error = 2179707
        AU4x5213_PreTest_Error = 2179708
        AU4x5213_Test_Error = 2179709
        AU4x5213_TestComplete_Error = 2179710
        AU4x5213_hasRefValue_Error = 2179711
        AU4x5213_hasFormula_Error = 2179712
        AU4x5213_noCorrectValues_Error = 2179713
    End Enum

#End Region

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view of pioPaths; CType throws an InvalidCastException if the stored object cannot be
    ''' converted to Component.Paths.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Phases"

    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        ' Same exception pattern as every method here. A WindowsApplicationException is rethrown
        ' unchanged so its error number survives. Any other exception is wrapped, numbered, traced
        ' and thrown. The end-of-trace call is made on each exit path.
        Try
            ' Check environment
            Dim pioReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state from the environment check is returned as is, before the common tasks
            ' or the settings snapshot run, so pioUserParameters stays unset.
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return pioReadyState
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' Snapshot of the user's settings taken before the exercise changes anything;
            ' TestComplete hands it back to RestoreParamUser.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch ioWae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ioEx As Exception
            Dim ioWae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ioEx)
            ioWae.ErrorNumber = 2179705

            Trace.TraceError("Error : " + ioWae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw ioWae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every step above succeeded; the phase's result is then whatever the
        ' base class reports.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As ReadyState
        Dim poFold As FolderInfos, oFilInfo As FileInfos
        Dim wkb As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            poFold = New FolderInfos()
            poFold.SourceFolder = Paths.SourceFilePath
            ' The working folder; PreTest and TestComplete use the same Paths(Resources) to find
            ' the copy again.
            poFold.DestinationFolder = Paths(Resources)

            ' Initialisation des fichiers
            oFilInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one source/destination pair is queued, so a single workbook is copied; the
            ' destination name is reused below to open it and in PreTest to locate it.
            poFold.FileInfosList.Add(oFilInfo)

            ' Copie du fichier
            FileSystem.FileCopy(poFold)

            ' Ouverture des nouveaux classeurs

            wkb = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(poFold.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The copy in the working folder is what gets opened, activated and maximized, so the
            ' learner's edits land in the copy and not in the source file.
            CType(wkb, _Workbook).Activate()
            If wkb IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Lien vers le Common
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ioWae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ioEx As Exception
            Dim ioWae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ioEx)
            ioWae.ErrorNumber = 2179706

            Trace.TraceError("Error : " + ioWae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw ioWae
        Finally
            ' These assignments only drop the local references; the workbook itself stays open for
            ' the learner.
            wkb = Nothing
            oFilInfo = Nothing
            poFold = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState
        Dim Workbk As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            ' Relies on the workbook opened in Init still being the active workbook.
            Workbk = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Insertion des commentaires
            'arborescence tableau avec donnée de test
            'Nomper du sheet + mettre un coefficient 1 au sheet
            'Objet: type, nom, parent (cell ou sheet)
            Dim objectsArray(,) As Object = {{1, "L11"},
                                              {1, "E12"},
                                              {2, "D11"},
                                              {3, "D11"},
                                              {4, "D11"}}
            ' Each row pairs a number, which the comments above describe as the sheet, with a cell
            ' address. PreTest later verifies exactly these pairs with IsCommentOK, so the two
            ' lists must be kept in step.
            My.Component.InitComplete.CreateComment(Resources, Workbk, objectsArray)

            'Activation des cellules après saisie avec leur coef de résultat décroissant
            Dim objectsArray2(,) As Object = {{4, "A1"},
                                              {3, "A1"},
                                              {2, "A1"},
                                              {1, "K12"}}
            ' Rows run from 4 down to 1, so the entry for the first sheet, with cell K12, comes
            ' last; PreTest later requires the first sheet to be the active sheet.
            My.Component.InitComplete.ActiveCell(Resources, Workbk, objectsArray2)

            ' Saving keeps the added comments and cell selections in the working copy before the
            ' learner starts.
            CType(My.Component.ApplicationManager.Application.ActiveWorkbook, _Workbook).Save()
        Catch ioWae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ioEx As Exception
            Dim ioWae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ioEx)
            ioWae.ErrorNumber = 2179707

            Trace.TraceError("Error : " + ioWae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw ioWae
        Finally
            Workbk = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Dim ret As ReadyState
        Dim wb As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            ' Each check below returns its first non-Ok state at once, so the order decides which
            ' problem is reported first. The order is edit mode, finding the workbook, hidden
            ' workbooks, active workbook, sheet count, sheet names, active sheet, and finally the
            ' comments.
            ret = My.Component.PreTest.CommonTasks(Resources)
            ' Sortir si erreur
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If

            My.Component.ApplicationManager.Activate()

            ' On vérifie que Excel est en mode édition
            ret = My.Component.PreTest.IsInEditMode(Resources)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If
            ' wb is dereferenced by the later checks, which are only reached when this lookup of
            ' the working copy by its full path returns Ok.
            ret = My.Component.PreTest.GetWorkBook(Resources, wb, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If
            ' Vérifie que les classeurs ne sont pas ouvert en mode caché
            ret = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If
            ' On vérifie que le classeur est bien actif
            ret = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If
            ' On vérifie que les bon nombre de feuille s'affiche
            ret = My.Component.PreTest.IsSheetNumberOK(Resources, wb)

            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If
            ' Vérifie que aucunes feuilles ne sont vide
            ret = My.Component.PreTest.IsSheetsNameOK(Resources, wb)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If
            ' On vérifie que la sheet est bien active
            Dim wkt = CType(wb.Sheets(1), Worksheet)
            ' The first sheet is the one Test grades, and it must be the active sheet.
            ret = My.Component.PreTest.IsSheetActive(Resources, wkt)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If

            ' Vérification que les commentaires sont bien predifinit 
            ret = My.Component.PreTest.IsCommentOK(Resources, wb, 1, "E12")
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If
            ret = My.Component.PreTest.IsCommentOK(Resources, wb, 1, "L11")
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If

            ret = My.Component.PreTest.IsCommentOK(Resources, wb, 2, "D11")
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If

            ret = My.Component.PreTest.IsCommentOK(Resources, wb, 3, "D11")
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If

            ret = My.Component.PreTest.IsCommentOK(Resources, wb, 4, "D11")
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If

        Catch ioWae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ioEx As Exception
            Dim ioWae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ioEx)
            ioWae.ErrorNumber = 2179708

            Trace.TraceError("Error : " + ioWae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw ioWae
        Finally
            wb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' Reached only after every check returned Ok; the base result is then returned.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' result is replaced on entry, so any value from the caller is discarded. The grade travels in
    ''' result, while the returned state is Ok for all three failure branches and for success;
    ''' exceptions are the only other outcome.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Dim wkb As Workbook = Nothing
        Dim wks As Worksheet = Nothing
        Dim r As Range = Nothing

        result = New Result()
        wkb = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            wks = CType(wkb.Sheets(1), Worksheet)
            ' C5:C11 is seven cells, the same seven that noCorrectValues reads one by one.
            r = wks.Range("C5:C11")

            ' The checks run in a fixed order and the first hit decides the message. A reference
            ' error beats a formula, and a formula beats wrong values, so a cell with a formula
            ' scores 0 with Html_Response_C even if it displays the right number.
            If hasRefValue(r) = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If hasFormula(r) = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' noCorrectValues takes the whole sheet and reads C5 to C11 itself rather than using
            ' r.
            If noCorrectValues(wks) = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Full marks only when no cell shows the reference error text, none holds a formula
            ' and all seven values match their references.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ioWae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ioEx As Exception
            Dim ioWae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ioEx)
            ioWae.ErrorNumber = 2179709

            Trace.TraceError("Error : " + ioWae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw ioWae
        Finally
            wkb = Nothing
            wks = Nothing
            r = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState

        Dim iRes As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            ' When the common tasks fail with state None, files in the working and template
            ' folders are closed first. A failure of that cleanup is returned in place of the
            ' original state; otherwise the original state is returned.
            iRes = My.Component.TestComplete.CommonTasks(Resources)
            ' Sortie si erreur
            If iRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Nettoyage selon erreur
                If iRes.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim iready As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If iready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return iready
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return iRes
            End If


            ' A non-Ok result here stops the phase before any file is closed or any setting
            ' restored.
            iRes = My.Component.PreTest.IsInEditMode(Resources)
            If iRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return iRes
            End If

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            iRes = My.Component.TestComplete.CloseOtherFiles(Resources)
            If iRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return iRes
            End If

            ' Puts back the settings snapshot taken in PreInit, then closes every remaining file
            ' in the working and template folders.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            iRes = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If iRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return iRes
            End If
        Catch ioWae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ioEx As Exception
            Dim ioWae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ioEx)
            ioWae.ErrorNumber = 2179710

            Trace.TraceError("Error : " + ioWae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw ioWae
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Private"

    ''' <summary>
    ''' Compares each cell's displayed Text, not its Value, with the Var_CellRefError resource and
    ''' stops at the first match; an empty range returns False. Because Text is what Excel shows,
    ''' formatting or column width can change what is compared.
    ''' </summary>
    Private Function hasRefValue(ByVal oRange As Range) As Boolean

        Dim r As Range = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "hasRefValue")
        Try
            For Each r In oRange
                If r.Text.ToString() = Resources.GetStringValue("Var_CellRefError") Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "hasRefValue", "True")
                    Return True
                End If
            Next r
        Catch ioWae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "hasRefValue")
            Throw
        Catch ioEx As Exception
            Dim ioWae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction hasNoValue de la classe : " & Me.GetType().ToString(), ioEx)
            ioWae.ErrorNumber = 2179711

            Trace.TraceError("Error : " + ioWae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "hasRefValue")
            Throw ioWae
        Finally
            r = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "hasRefValue", "False")
        Return False

    End Function

    ''' <summary>
    ''' Returns True at the first cell holding a formula, so one formula among the seven cells is
    ''' enough. HasFormula comes through the interop as an Object, hence the Equals(True)
    ''' comparison; for a single cell it holds a Boolean.
    ''' </summary>
    Private Function hasFormula(ByVal oRange As Range) As Boolean

        Dim r As Range = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "hasFormula")
        Try
            For Each r In oRange
                If r.HasFormula.Equals(True) Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "hasFormula", "True")
                    Return True
                End If
            Next r
        Catch ioWae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "hasFormula")
            Throw
        Catch ioEx As Exception
            Dim ioWae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction hasFormula de la classe : " & Me.GetType().ToString(), ioEx)
            ioWae.ErrorNumber = 2179712

            Trace.TraceError("Error : " + ioWae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "hasFormula")
            Throw ioWae
        Finally
            r = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "hasFormula", "False")
        Return False

    End Function

    ''' <summary>
    ''' Reads C5 to C11 into seven strings and compares each with its reference resource, after
    ''' turning the reference into a Double and back into a string. It returns True at the first
    ''' mismatch.
    ''' </summary>
    Private Function noCorrectValues(ByVal osheet As Worksheet) As Boolean
        Dim common As New Tools.Common()
        Dim tabResult(), tabRef() As String
        Dim i As Integer
        Dim second, minute, hour, solar, lunar, moon, year As String

        TraceHelp.DebutTrace(Me.GetType().ToString, "noCorrectValues")

        ' Any failure while reading counts as a wrong answer and returns True rather than raising
        ' an error. An example is an empty cell, whose Value is Nothing, so ToString throws.
        Try
            second = osheet.Range("C5").Value.ToString
            minute = osheet.Range("C6").Value.ToString
            hour = osheet.Range("C7").Value.ToString
            solar = osheet.Range("C8").Value.ToString
            lunar = osheet.Range("C9").Value.ToString
            moon = osheet.Range("C10").Value.ToString
            year = osheet.Range("C11").Value.ToString
        Catch ex As Exception
            Return True
        End Try
        Try

            ' Order must match tabRef below: index 0 is C5 and index 6 is C11.
            tabResult = {second, minute, hour, solar, lunar, moon, year}

            tabRef = {Resources.GetStringValue("Var_CellC5Value"),
                      Resources.GetStringValue("Var_CellC6Value"),
                      Resources.GetStringValue("Var_CellC7Value"),
                      Resources.GetStringValue("Var_CellC8Value"),
                      Resources.GetStringValue("Var_CellC9Value"),
                      Resources.GetStringValue("Var_CellC10Value"),
                      Resources.GetStringValue("Var_CellC11Value")}

            For i = 0 To tabResult.Length - 1
                If tabResult(i) <> Convert.ToDouble(common.convertDecimalSeparator(tabRef(i))).ToString Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "noCorrectValues", "True")
                    Return True
                End If
            Next i
        Catch ioWae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "noCorrectValues")
            Throw
        Catch ioEx As Exception
            Dim ioWae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction noCorrectValues de la classe : " & Me.GetType().ToString(), ioEx)
            ioWae.ErrorNumber = 2179713

            Trace.TraceError("Error : " + ioWae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "noCorrectValues")
            Throw ioWae
        Finally
            common = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "noCorrectValues", "False")
        Return False

    End Function

#End Region

End Class
