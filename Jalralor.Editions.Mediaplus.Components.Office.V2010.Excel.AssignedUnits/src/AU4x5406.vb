' Defines a graded exercise on an Excel workbook that a host drives through PreInit, Init,
' InitComplete, PreTest, Test and TestComplete in turn. PreInit checks the application and keeps
' the user's parameter file in pioUserParameters, which TestComplete later restores. Init copies
' the exercise file into the working folder and opens it. InitComplete adds a comment and sets the
' active cell, then saves. PreTest and Test inspect the first chart on the first sheet and score
' it, and TestComplete closes files and puts the user's settings back.
Imports System.IO
Imports System.Reflection
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop
''' <summary>
''' Every phase follows one pattern: it traces its start and end, returns a non-Ok ReadyState as
''' soon as a helper reports one, rethrows WindowsApplicationException unchanged, and wraps any
''' other exception with the error number for that phase.
''' </summary>
Friend Class AU4x5406
    Inherits AssignedUnitModel

#Region "Exceptions"
    ''' <summary>
    ''' Each phase and LabelOK has its own error number, so a wrapped exception shows where it
    ''' arose. An exception that is already a WindowsApplicationException keeps the number it was
    ''' given first.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x5406_PreInit_Error = 2179794
        AU4x5406_Init_Error = 2179795
        AU4x5406_InitComplete_Error = 2179796
        AU4x5406_PreTest_Error = 2179797
        AU4x5406_Test_Error = 2179798
        AU4x5406_TestComplete_Error = 2179799
        AU4x5406_LabelOK_Error = 2179800
    End Enum
#End Region

#Region " Déclaration des variables locales "
    ''' <summary>
    ''' Filled by PreInit and read only by TestComplete's RestoreParamUser. If PreInit returns early
    ''' because the application is not valid, it stays Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            'Pour un document : récupérer le GUID ou en générer un nouveau à l'aide de GuidGen 

        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths member so callers get the base pioPaths field typed as Component.Paths.
    ''' The getter raises InvalidCastException if pioPaths holds some other type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get

        Set(ByVal value As Component.Paths)
            ' Writes the shared base field, so the base class sees the same object.
            pioPaths = value
        End Set
    End Property
#End Region

#Region " PreInit "
    ''' <summary>
    ''' Returns early with the helper's state when the application is not usable. In that case
    ''' neither CommonTasks nor SaveParamUser runs, and the base PreInit is not called.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'On teste que l'application utile soit disponible 
            Dim objState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' Any state other than Ok is passed back to the host as it is.
            If objState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objState
            End If

            'Il est souvent nécessaire de sauvegarder le fichier de paramètres personnels utilisés par l'application utile. 
            'De plus on force l'effacement complet de la liste des derniers documents ouverts. La liste sera restaurée  dans la phase de testcomplete. 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' The saved parameters must outlive the exercise, because TestComplete needs them to
            ' restore the user's own settings once grading ends.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
        Catch paExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrowing with Throw keeps the original stack trace and error number.
            Throw
        Catch paException As Exception
            ' The original exception is kept as the inner exception, and the phase's code from
            ' enuExceptionNumber is attached.
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, paException)
            oExcept.ErrorNumber = enuExceptionNumber.AU4x5406_PreInit_Error
            Trace.TraceError("Error : " & oExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base implementation gives the final state only after every local step has succeeded.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' Copies one source file into the working folder, opens the copy in Excel, maximizes its
    ''' window and runs the final setup tasks. The copy's folder and name are the same ones PreTest
    ''' uses later to find the workbook.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oSourceFile As Client.Plugin.Base.Component.FileInfos
        Dim oSourceFolder As Client.Plugin.Base.Component.FolderInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            oSourceFolder = New Client.Plugin.Base.Component.FolderInfos
            oSourceFolder.SourceFolder = Me.Paths.SourceFilePath
            ' The destination folder comes from the indexed Paths member, the same expression used
            ' later by PreTest and TestComplete.
            oSourceFolder.DestinationFolder = Me.Paths(Me.Resources)
            oSourceFile = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oSourceFolder.FileInfosList.Add(oSourceFile)
            ' The copy must finish before the Open call, because Excel opens the destination copy
            ' and not the source file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oSourceFolder)

            ' The path is Path.Combine of the destination folder and File_DestinationName_1, made
            ' absolute with GetFullPath.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oSourceFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oWorkBook.Activate()
            ' Maximizing the active window assumes the workbook just activated is the one shown in
            ' that window.
            If (Not oWorkBook Is Nothing) Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            'voir tâches à exécuter a la fin de la méthode init. 
            'Par exemple récupérer les fichiers du dossier de l'apprenant placés dans le dossier Jalralor du dossier de l'apprenant afin d'éviter toute erreur au chargement des modules (le module peut charger automatiquement un fichier CSV par exemple) 
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch paExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch paException As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, paException)
            oExcept.ErrorNumber = enuExceptionNumber.AU4x5406_Init_Error
            Trace.TraceError("Error : " & oExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExcept
        Finally
            ' Only local references are cleared here; the workbook itself stays open for the user
            ' and for the later phases.
            oWorkBook = Nothing
            oSourceFile = Nothing
            oSourceFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only when the copy, the opening of the workbook and FinalTasks all succeeded.
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Adds a comment and sets the active cell in the workbook that is active at this moment, which
    ''' is the one Init opened, then saves it.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oWbkCurrentWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim aParam(,) As Object

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            oWbkCurrentWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Builds a one-row array with two columns, holding the value 1 and the cell address
            ' K9. PreTest's IsCommentOK later checks the same pair (1, "K9").
            aParam = New Object(0, 1) {}
            aParam(0, 0) = 1
            aParam(0, 1) = "K9"
            My.Component.InitComplete.CreateComment(Me.Resources, oWbkCurrentWorkBook, aParam)

            aParam = New Object(0, 1) {}
            aParam(0, 0) = 1
            aParam(0, 1) = "G2"
            ' The same array shape is reused, this time for ActiveCell with the pair (1, "G2").
            My.Component.InitComplete.ActiveCell(Me.Resources, oWbkCurrentWorkBook, aParam)
            ' Saving writes the added comment and the active-cell change into the copied file.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch paExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch paException As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, paException)
            oExcept.ErrorNumber = enuExceptionNumber.AU4x5406_InitComplete_Error
            Trace.TraceError("Error : " & oExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExcept
        Finally
            oWbkCurrentWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' The base InitComplete runs only after the save has succeeded.
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " PreTest "
    ''' <summary>
    ''' Runs a fixed chain of checks before grading and stops at the first one that does not report
    ''' Ok. The order matters because the later checks need the workbook that GetWorkBook supplies.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWbkCurrentWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Tester quelques éléments sur lesquels on devrait être toujours assuré. 
            oState = My.Component.PreTest.CommonTasks(Me.Resources)

            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' Brings the application forward before the edit-mode check and the workbook lookups.
            My.Component.ApplicationManager.Activate()

            'Vérifier que le logiciel soit bien associé à un fichier 
            oState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' OK ! Classeur existe et bon
            oState = My.Component.PreTest.GetWorkBook(Me.Resources, oWbkCurrentWorkBook, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' oWbkCurrentWorkBook is Nothing until the GetWorkBook call assigns it. The path
            ' passed to that call is built exactly as Init built the copy's path, so a renamed
            ' file or folder makes this check fail.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' IsWorkBookHide looks up the workbook by its file name. The checks after it are
            ' passed the workbook object instead.
            oState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            oState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWbkCurrentWorkBook)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            oState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWbkCurrentWorkBook)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            oState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWbkCurrentWorkBook)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' OK ! Feuille Graphique 1
            oState = My.Component.PreTest.IsCommentOK(Me.Resources, oWbkCurrentWorkBook, 1, "K9")
            ' Sheet 1 must still hold the comment at K9 that InitComplete created.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' The chart checks and the series check both look at sheet 1, the same sheet that Test
            ' reads.
            oState = My.Component.PreTest.IsChartOK(Me.Resources, oWbkCurrentWorkBook, 1)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If


            ' A non-Ok result here ends PreTest. Only when every check passes does control reach
            ' the base PreTest below.
            oState = My.Component.PreTest.SeriesNb4OK(Me.Resources, oWbkCurrentWorkBook, 1)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
        Catch paExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch paException As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, paException)
            oExcept.ErrorNumber = enuExceptionNumber.AU4x5406_PreTest_Error
            Trace.TraceError("Error : " & oExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExcept
        Finally
            oWbkCurrentWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "
    ''' <summary>
    ''' Grades the chart with four checks in a fixed order: chart-area font, category labels,
    ''' tick-label font name, then tick-label font size. The first check that fails sets Score 0 and
    ''' its own message. A failed check still returns an Ok ReadyState, because Ok means grading
    ''' finished and the score holds the verdict.
    ''' </summary>
    Public Overrides Function Test(ByRef Result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oWbkCurrentWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWshGraphique As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oChoColChartObjects As Microsoft.Office.Interop.Excel.ChartObjects = Nothing
        Dim oChrGraphique1 As Microsoft.Office.Interop.Excel.Chart = Nothing
        Dim oAxe As Microsoft.Office.Interop.Excel.Axis = Nothing

        'On initialise le résultat
        Result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' This read happens before the Try block, so an error here reaches the caller without
        ' being wrapped.
        oWbkCurrentWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Only the first sheet and the first chart object on it are examined. If the sheet is
            ' not a worksheet, or it holds no chart, the exception is wrapped with the Test error
            ' number.
            oWshGraphique = CType(oWbkCurrentWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            oChoColChartObjects = CType(oWshGraphique.ChartObjects(), Microsoft.Office.Interop.Excel.ChartObjects)
            oChrGraphique1 = CType(oChoColChartObjects.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart

            ' Both the font size and the name are compared as strings against resource values. Or
            ' evaluates both sides, so a chart area with the expected size but a different font
            ' name still gives response D.
            If oChrGraphique1.ChartArea.Font.Size.ToString <> Resources.GetStringValue("Var_FontSizeChart") _
               Or oChrGraphique1.ChartArea.Font.Name.ToString <> Resources.GetStringValue("Var_FontChart") Then
                Result.Score = 0
                Result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The primary category axis is the one whose labels are graded.
            oAxe = CType(oChrGraphique1.Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlCategory, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary), Microsoft.Office.Interop.Excel.Axis)

            ' LabelOK returns False for a failed check. Its own unexpected errors arrive here as
            ' WindowsApplicationException and are rethrown with the LabelOK number, not the Test
            ' number.
            If Not LabelOK(oAxe) Then
                Result.Score = 0
                Result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The test passes only if the axis tick labels do not use Var_FontChart. For example,
            ' a chart area in Var_FontChart whose axis labels are still in Var_FontChart gets
            ' response C.
            If oAxe.TickLabels.Font.Name.ToString = Resources.GetStringValue("Var_FontChart") Then
                Result.Score = 0
                Result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Checked only once the name differs. Tick labels whose size as a string equals
            ' Var_FontSizeChart get response B.
            If oAxe.TickLabels.Font.Size.ToString = Resources.GetStringValue("Var_FontSizeChart") Then
                Result.Score = 0
                Result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when none of the four checks returned early.
            Result.Score = 100
            Result.Message = Me.Resources.HtmlWellDone

        Catch paExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch paException As Exception
            ' The workbook, sheet, chart and axis references are cleared in Finally whether the
            ' method returns or throws.
            Dim poExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, paException)
            poExcept.ErrorNumber = enuExceptionNumber.AU4x5406_Test_Error
            Trace.TraceError("Error : " & poExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw poExcept
        Finally
            oWbkCurrentWorkBook = Nothing
            oWshGraphique = Nothing
            oChoColChartObjects = Nothing
            oChrGraphique1 = Nothing
            oAxe = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Success gives a new Ok state directly, without calling the base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "
    ''' <summary>
    ''' Cleans up after grading in this order: common tasks, edit-mode check, closing the working
    ''' file, closing other files, restoring the user parameters, then closing every file in the
    ''' working and template folders. The first non-Ok state returned by a checked step ends the
    ''' method.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' When CommonTasks does not report Ok, the method returns that state, and none of the
            ' closing or restoring steps below run.
            oState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'c'est la seule AU qui ne travaille pas ne dossiers E..i , elle doit donc avoir ses fichiers ouverts
                'donc on fait cette vérification avant .
                If oState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Dim objRetour As Client.Plugin.Base.AssignedUnit.ReadyState
                    objRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders _
                       (Paths(Resources), _
                        Paths.TemplateFolder(Me.Resources), _
                        Me.Resources)
                    If objRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objRetour
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            ' The same edit-mode check as PreTest is reused so that the files are closed only when
            ' the application reports Ok for it.
            oState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            'Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermer les fichier ouverts automatiquement par l'application utile (genre CSV) 
            oState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The result of CloseWorkingFile is not checked. A non-Ok result from CloseOtherFiles
            ' stops the sequence before RestoreParamUser puts back pioUserParameters.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            'Restauration du fichier de paramètre personnels. 
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            'Fermer les fichier ouverts automatiquement par l'application utile (genre CSV) 
            oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders _
            (Paths(Resources), _
             Paths.TemplateFolder(Me.Resources), _
             Me.Resources)

            ' Runs after the parameters are restored. It uses the destination path from Init and
            ' the template folder, both derived from Resources.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If
        Catch paExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch paException As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, paException)
            oExcept.ErrorNumber = enuExceptionNumber.AU4x5406_TestComplete_Error
            Trace.TraceError("Error : " & oExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns True only when the axis has tick labels placed next to the axis, and the category
    ''' names form an array with upper bound 4 whose entries 1 to 4 are all non-empty. Example:
    ''' category names with upper bound 4 and one empty entry return False, while an upper bound of
    ''' 5 returns False before any entry is read.
    ''' </summary>
    Private Function LabelOK(ByVal oAxis As Microsoft.Office.Interop.Excel.Axis) As Boolean
        Dim oTickLabels As Microsoft.Office.Interop.Excel.TickLabels = Nothing
        Dim oCategoryNames As Object = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "LabelOK")

        Try
            Dim sLabel1 As String
            Dim sLabel2 As String
            Dim sLabel3 As String
            Dim sLabel4 As String

            Try
                ' Reading TickLabels is the only step where an exception is turned into False
                ' rather than wrapped.
                oTickLabels = oAxis.TickLabels
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "False")
                Return False
            End Try

            ' Any placement other than next to the axis fails, including labels that are hidden.
            If oAxis.TickLabelPosition <> Microsoft.Office.Interop.Excel.XlTickLabelPosition.xlTickLabelPositionNextToAxis Then
                TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "False")
                Return False
            End If

            ' CategoryNames is late-bound. The CType to Array below raises an exception, which is
            ' wrapped, if the value is not an array.
            oCategoryNames = oAxis.CategoryNames

            ' Only the upper bound is tested. Entries 1 to 4 are then read, so any entry below
            ' index 1 is never examined.
            If UBound(CType(oCategoryNames, Array)) <> 4 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "False")
                Return False
            End If

            ' ToString on a missing entry raises NullReferenceException, which is wrapped with the
            ' LabelOK error number instead of returning False.
            sLabel1 = CType(oCategoryNames, Array).GetValue(1).ToString
            sLabel2 = CType(oCategoryNames, Array).GetValue(2).ToString
            sLabel3 = CType(oCategoryNames, Array).GetValue(3).ToString
            sLabel4 = CType(oCategoryNames, Array).GetValue(4).ToString

            ' Or checks all four labels, so any single empty label makes the result False.
            If sLabel1 = "" Or sLabel2 = "" Or sLabel3 = "" Or sLabel4 = "" Then
                TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "False")
                Return False
            End If

        Catch paExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK")
            Throw
        Catch paException As Exception
            ' Test rethrows this WindowsApplicationException unchanged, so the LabelOK number is
            ' the one the host sees.
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction LabelOK du point : " & Me.GetType.ToString, paException)
            oExcept.ErrorNumber = enuExceptionNumber.AU4x5406_LabelOK_Error
            Trace.TraceError("Error : " & oExcept.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK")
            Throw oExcept
        Finally
            oTickLabels = Nothing
            oCategoryNames = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "True")

        ' Reached only after every check above has passed. The Finally block has already cleared
        ' the local references.
        Return True
    End Function

#End Region

End Class
