' Grades an Excel exercise built around series 2 of a clustered column chart on sheet 1. The
' framework calls the lifecycle overrides in this order: PreInit checks the application and stores
' user parameters; Init copies the template into the working folder and opens it; InitComplete
' adds a comment at K9 and saves. PreTest then runs a chain of gates that can stop grading with a
' dialog, Test scores fill and border colours against resource values, and TestComplete closes
' files and restores the stored parameters. The file path built from Paths(Resources) and
' File_DestinationName_1, and the sheet 1 and K9 pair, are shared between phases and must stay in
' step.
Imports System.Reflection
Imports System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU4x5405
    Inherits AssignedUnitModel

#Region " Enum "

    ''' <summary>
    ''' Each value becomes the ErrorNumber of the WindowsApplicationException that wraps an
    ''' unexpected failure in one method. There are eight values, one for each method with a Try
    ''' block, so a new method using the same wrapping pattern needs a new value here.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU4x5405_PreInit_Error = 2179785
        AU4x5405_Init_Error = 2179786
        AU4x5405_InitComplete_Error = 2179787
        AU4x5405_PreTest_Error = 2179788
        AU4x5405_Test_Error = 2179789
        AU4x5405_TestComplete_Error = 2179790
        AU4x5405_Serie2OK_Error = 2179791
        AU4x5405_HasWrongColorPoints_Error = 2179792

    End Enum

#End Region 'Enum

#Region " Membres "

    ''' <summary>
    ''' Holds the user parameters that PreInit captures through SaveParamUser and that TestComplete
    ''' hands back to RestoreParamUser. If PreInit returns early on a failed application check, or
    ''' throws, this is still Nothing when TestComplete runs.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region ' Membres

#Region " Constructeurs "

#End Region ' Constructeurs

#Region " Propriétés "

#Region " Public "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            'Code Généré
            '!!!! Ne pas modifier le Guid !!!!
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region " Protected "

    'Return the instance of Paths that is declared at the top of the Unit (and shadows the base property) .
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reinterprets the base field pioPaths as Component.Paths. DirectCast throws
            ' InvalidCastException if the field holds any other type, so every phase that reads
            ' Paths depends on that field holding this type.
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#End Region ' Propriétés

#Region " Méthodes "

#Region " PreInit "
    ''' <summary>
    ''' Returns the IsValidApplication state unchanged when it is not OK, before anything is
    ''' launched. User parameters are saved only after CommonTasks has run, and MyBase.PreInit
    ''' supplies the final state when every step succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Code Généré
        DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim eReadyState As AssignedUnit.ReadyState

            eReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return eReadyState
            End If

            'Lancer l'application ou arrêter l'exécution
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            'Buisness Tasks
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            ' This exception already carries its own ErrorNumber, so it is rethrown as is rather
            ' than wrapped a second time. The same split recurs in every method below.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As System.Exception
            ' Any other exception is wrapped with the PreInit number and logged through
            ' Trace.TraceError. It is thrown after FinTrace closes the trace opened by DebutTrace.
            Dim expFinale As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            expFinale.ErrorNumber = enuExceptionNumber.AU4x5405_PreInit_Error
            Trace.TraceError("Error : " & expFinale.ToString())
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw expFinale

        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' Copies one file, File_SourceName_1 from the source path, to File_DestinationName_1 in the
    ''' folder given by Paths(Resources). It then opens that copy in Excel and runs the framework's
    ''' final init tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFileInfos As FileInfos = Nothing
        Dim oFolderInfos As FolderInfos = Nothing

        'Obligatoire pour ouvrir un Book d'Excel
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Code Généré
        DebutTrace(Me.GetType.ToString, "Init")

        Try

            oFolderInfos = New FolderInfos()

            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination comes from the indexed Paths(Resources). PreTest and TestComplete
            ' use the same expression, so changing it here alone would make PreTest look for the
            ' workbook in a different folder.
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' A single FileInfos pair holds the source and destination names. FileCopy receives
            ' the whole FolderInfos, so any further files must be added to FileInfosList before
            ' that call.
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)

            FileCopy(oFolderInfos)
            ' The path is the destination folder combined with File_DestinationName_1, normalised
            ' by GetFullPath. PreTest rebuilds exactly this path for GetWorkBook.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            'On active la Workbook
            DirectCast(oWorkBook, Microsoft.Office.Interop.Excel._Workbook).Activate()
            If Not (oWorkBook Is Nothing) Then
                ' The window is maximised only when Open returned a workbook.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the source path and a folder built from the personal folder plus
            ' the resource's exercise folder name, again normalised by GetFullPath.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As System.Exception
            Dim expFinale As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            expFinale.ErrorNumber = enuExceptionNumber.AU4x5405_Init_Error
            Trace.TraceError("Error : " & expFinale.ToString())
            FinTrace(Me.GetType.ToString, "Init")
            Throw expFinale

        Finally
            ' Clearing the locals in Finally drops this method's references on every exit path,
            ' including the rethrows in the Catch blocks.
            oWorkBook = Nothing

            oFileInfos = Nothing
            oFolderInfos = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function
#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Works on whatever workbook is active, so it relies on the copy activated in Init still being
    ''' the active one. After the comment is created, that workbook is saved.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'Obligatoire pour ouvrir un Book d'Excel
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Déclaration spécifique est declaré dans le InitComplete
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing 'nécéssaire pour travailler sur la worksheet.
        Dim oChartObjects As Microsoft.Office.Interop.Excel.ChartObjects = Nothing 'obligatoire pour ajouter des chartobject.
        Dim oChart As Microsoft.Office.Interop.Excel.Chart = Nothing 'nécéssaire pour récupérer l'instance du chart dans le chartobject.
        Dim oSerie As Microsoft.Office.Interop.Excel.Series = Nothing 'nécéssaire pour travailler sur les séries.

        'Code Généré
        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            '**********
            'PARAMETERS : CreateComment
            '    Resources as ResourceManager
            '    oWorkBook as Excel.Workbook
            '    oCommentList(0,0) as Integer -> Index Sheet contain Comment
            '    oCommentList(0,1) as String -> Reference Cell contain Comment
            'RETURN :
            '*********
            Dim oCommentList(0, 1) As [Object] 'le deuxième est toujours fixe et définit la structure du tableau des commentaires.
            ' The array has one row and two columns: column 0 is the sheet index and column 1 is
            ' the cell address. PreTest's IsCommentOK checks sheet 1 and K9, so both places must
            ' change together.
            oCommentList(0, 0) = 1 'index feuille = 1
            oCommentList(0, 1) = "K9"
            '*********

            My.Component.InitComplete.CreateComment(Me.Resources, oWorkBook, oCommentList)

            'SAVE
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim expFinale As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            expFinale.ErrorNumber = enuExceptionNumber.AU4x5405_InitComplete_Error
            Trace.TraceError("Error : " & expFinale.ToString())
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw expFinale

        Finally
            oWorkBook = Nothing

            oWorkSheet = Nothing
            oChartObjects = Nothing
            oChart = Nothing
            oSerie = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region " PreTest "

    ''' <summary>
    ''' Runs the gates in a fixed order and returns the first state that is not OK, so later gates
    ''' are never evaluated. Only when every gate passes does MyBase.PreTest give the result.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim eReadyState As AssignedUnit.ReadyState

        'Obligatoire pour récupérer le Book de l'utilisateur
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Code Généré
        DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' CommonTasks runs before Activate brings the application forward. The edit-mode check
            ' comes after activation and before any workbook is touched.
            eReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            eReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If
            ' The path here is built exactly as in Init. The oWorkBook passed to this call is the
            ' same variable every later gate inspects.
            eReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If
            eReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If
            eReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If
            ' The sheet count is checked before the sheet names, and both before sheet 1 is
            ' indexed by the comment, chart and series checks.
            eReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If
            eReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If
            ' Sheet 1 and K9 must match the comment created in InitComplete.
            eReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "K9")
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If
            ' The chart on sheet 1, and then its series count, are verified before Serie2OK.
            ' Serie2OK reads SeriesCollection(2), so it depends on a second series existing.
            eReadyState = My.Component.PreTest.IsChartOK(Me.Resources, oWorkBook, 1)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If
            'Contrôle du nombre de séries
            eReadyState = My.Component.PreTest.SeriesNb4OK(Me.Resources, oWorkBook, 1)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If
            'Contrôle des valeurs obligatoires de la série 2
            eReadyState = Serie2OK(Me.Resources, oWorkBook, 1)
            ' A dialog state from Serie2OK is passed straight back to the caller, just like the
            ' states from the framework gates.
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception
            Dim expFinale As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            expFinale.ErrorNumber = enuExceptionNumber.AU4x5405_PreTest_Error
            Trace.TraceError("Error : " & expFinale.ToString())
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw expFinale

        Finally
            oWorkBook = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' The grade is reported through result, not the return value: every scored path, including
    ''' score 0, returns an OK ReadyState. The check order is chart type first, then series fill,
    ''' then borders, and the first failure decides the response key.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        'Obligatoire pour ouvrir un Book d'Excel
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Déclaration spécifique est declaré dans le Test
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing 'nécéssaire pour travailler sur la worksheet.
        Dim oChartObjects As Microsoft.Office.Interop.Excel.ChartObjects = Nothing 'obligatoire pour ajouter des chartobject.
        Dim oChart As Microsoft.Office.Interop.Excel.Chart = Nothing 'nécéssaire pour récupérer l'instance du chart dans le chartobject.
        Dim oSerie As Microsoft.Office.Interop.Excel.Series = Nothing 'nécéssaire pour travailler sur les séries.
        Dim oPoints As Microsoft.Office.Interop.Excel.Points = Nothing

        ' result is replaced with a fresh instance before anything else, so nothing set on the
        ' caller's previous object carries over.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Code Généré
        DebutTrace(Me.GetType.ToString, "Test")

        Try
            'Mise à jour de notre Classeur de Test
            oWorkSheet = oWorkBook.Sheets.Item(1)
            ' Missing.Value requests the whole ChartObjects collection. Item(1) then takes the
            ' first chart, the same index Serie2OK checked during PreTest.
            oChartObjects = oWorkSheet.ChartObjects(Missing.Value)

            'Mise à jour du Graphique
            oChart = CType(oChartObjects.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart

            ' Any chart type other than clustered columns ends grading immediately with response C
            ' and score 0, before any colour is read.
            If oChart.ChartType <> Microsoft.Office.Interop.Excel.XlChartType.xlColumnClustered Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK) 'Si le test nécéssite d'être arrêté fournir une valeure en paramètre du ReadyState
            End If

            'Mise à jour de la série
            oSerie = oChart.SeriesCollection(2)

            'Mise à jour des points de la série
            oPoints = oSerie.Points()
            '------------------------------------------------------------------------ 
            'COLORATION -> FOND
            '------------------------------------------------------------------------ 
            If oSerie.Format.Fill.BackColor.RGB <> CInt(Resources.GetStringValue("Var_BackColor")) Then
                'test pour savoir si les points sont correctement coloré. si oui donc l'erreur vient du point du let tue ou B
                If HasRightColorPoints(oPoints) Then
                    ' Reached when the series fill colour differs from Var_BackColor but at least
                    ' one point has that colour. This gives response B rather than A.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK) 'Si le test nécéssite d'être arrêté fournir une valeure en paramètre du ReadyState
                Else
                    'sinon la couleur de fond est mauvaise.
                    result.Score = 0
                    ' Neither the series nor any point has Var_BackColor, so response A is given.
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK) 'Si le test nécéssite d'être arrêté fournir une valeure en paramètre du ReadyState
                End If
            End If

            '----------------------------------------------------------------------
            'COLORATION -> BORDURE
            '----------------------------------------------------------------------
            If CInt(oSerie.Border.ColorIndex) <> CInt(Resources.GetStringValue("Var_BorderColor")) _
               Or CInt(oPoints.Item(1).Border.ColorIndex) <> CInt(Resources.GetStringValue("Var_BorderColor")) _
               Or CInt(oPoints.Item(2).Border.ColorIndex) <> CInt(Resources.GetStringValue("Var_BorderColor")) _
               Or CInt(oPoints.Item(3).Border.ColorIndex) <> CInt(Resources.GetStringValue("Var_BorderColor")) _
               Or CInt(oPoints.Item(4).Border.ColorIndex) <> CInt(Resources.GetStringValue("Var_BorderColor")) Then

                ' Reached when the series border, or any of points 1 to 4, has a ColorIndex other
                ' than Var_BorderColor. Because Or (not OrElse) evaluates all five comparisons,
                ' points 1 to 4 must all exist even when the series border already differs. Fewer
                ' points make Item throw, and the failure is wrapped with the Test number. For
                ' example, if only point 3 differs, the result is response A with score 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK) 'Si le test nécéssite d'être arrêté fournir une valeure en paramètre du ReadyState
            End If

            'Tous les point sont Ok on attribut le score 
            result.Score = 100
            ' Reached only when the chart type, the series fill and all five border indices match.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As System.Exception
            Dim expFinale As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            expFinale.ErrorNumber = enuExceptionNumber.AU4x5405_Test_Error
            Trace.TraceError("Error : " & expFinale.ToString())
            FinTrace(Me.GetType.ToString, "Test")
            Throw expFinale

        Finally
            oWorkBook = Nothing

            oWorkSheet = Nothing
            oChartObjects = Nothing
            oChart = Nothing
            oSerie = Nothing
            oPoints = Nothing

        End Try

        ' The success trace ends with "Ok", while early returns end with their response key.
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function

#Region " Variables & Methodes Privées "

#Region " Serie2OK "

    ''' <summary>
    ''' Reads series 2 of the first chart on sheet NumSheet and requires exactly four nonzero
    ''' values. Every failure returns ShowDialogAndStartAgain with the same General_Message_D
    ''' warning, so only the trace suffix (1, 2 or 3) shows which step rejected the series.
    ''' </summary>
    Private Function Serie2OK(ByVal oResources As ResourceManager, ByVal oWorkbook As Microsoft.Office.Interop.Excel.Workbook, ByVal NumSheet As Integer) As AssignedUnit.ReadyState

        Dim oChartObjects As Microsoft.Office.Interop.Excel.ChartObjects = Nothing 'obligatoire pour ajouter des chartobject.
        Dim oChart As Microsoft.Office.Interop.Excel.Chart = Nothing 'nécéssaire pour récupérer l'instance du chart dans le chartobject.
        Dim oMessageBoxContent As New MessageBoxContent
        Dim oSerie As Microsoft.Office.Interop.Excel.Series = Nothing 'nécéssaire pour travailler sur les séries.
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing 'nécéssaire pour travailler sur la worksheet.

        ' Despite their names, these hold the string form of each value; CInt converts them
        ' further down.
        Dim dbl1 As String = ""
        Dim dbl2 As String = ""
        Dim dbl3 As String = ""
        Dim dbl4 As String = ""

        ' ********************
        ' 7. Contrôle des valeurs de la série 2
        ' ********************
        DebutTrace(Me.GetType.ToString, "Serie2OK")
        Try
            oWorkSheet = oWorkbook.Sheets.Item(NumSheet)
            oChartObjects = oWorkSheet.ChartObjects(Missing.Value)
            oChart = CType(oChartObjects.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart
            oSerie = oChart.SeriesCollection(2)
            ' Contrôle à la série G :
            ' Si elle ne comporte aucune valeur, on signale une erreur :
            If UBound(oSerie.Values) <> 4 Then
                ' Reached when the upper bound of the Values array is not 4. Elements 1 to 4 are
                ' read next, so a series with any other bound is rejected before indexing.
                With oMessageBoxContent
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                FinTrace(Me.GetType.ToString, "Serie2OK", "ShowDialogAndStartAgain-1")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If
            ' Any exception from the four reads is turned into the dialog rather than an error.
            ' For example, an element that is Nothing makes ToString throw and lands in this inner
            ' Catch.
            Try
                ' Contrôle à la valeur 1 :
                dbl1 = DirectCast(oSerie.Values, Array).GetValue(1).ToString
                ' Contrôle à la valeur 2 :
                dbl2 = DirectCast(oSerie.Values, Array).GetValue(2).ToString
                ' Contrôle à la valeur 3 :
                dbl3 = DirectCast(oSerie.Values, Array).GetValue(3).ToString
                ' Contrôle à la valeur 4 :
                dbl4 = DirectCast(oSerie.Values, Array).GetValue(4).ToString
            Catch
                ' Si GetValue génére une erreur, la valeur n’est pas un numérique et elle n’est donc pas conforme.
                With oMessageBoxContent
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                FinTrace(Me.GetType.ToString, "Serie2OK", "ShowDialogAndStartAgain-2")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End Try
            ' CInt rounds to the nearest integer with ties to even, so "0.4" and "0.5" both become
            ' 0 and are rejected, while "0.6" becomes 1 and passes. A string CInt cannot convert
            ' throws here, outside the inner Try, so it is wrapped with the Serie2OK number
            ' instead of showing the dialog.
            If CInt(dbl1) = 0 Or CInt(dbl2) = 0 Or CInt(dbl3) = 0 Or CInt(dbl4) = 0 Then
                With oMessageBoxContent
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                FinTrace(Me.GetType.ToString, "Serie2OK", "ShowDialogAndStartAgain-3")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Serie2OK")
            Throw

        Catch ex As System.Exception
            Dim expFinale As New WindowsApplicationException("Une erreur est survenue durant la vérification de la série 2 du graphique dans le point : " & Me.GetType.ToString, ex)
            expFinale.ErrorNumber = enuExceptionNumber.AU4x5405_Serie2OK_Error
            Trace.TraceError("Error : " & expFinale.ToString())
            FinTrace(Me.GetType.ToString, "Serie2OK")
            Throw expFinale

        Finally
            ' Only references are cleared here; oMessageBoxContent is returned inside the
            ' ReadyState, so it is left alone.
            oWorkSheet = Nothing
            oChartObjects = Nothing
            oChart = Nothing
            oSerie = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Serie2OK", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

#End Region

#Region " HasWrongColorPoints "

    ''' <summary>
    ''' Scans points 1 to Count and returns True as soon as one point's fill colour equals
    ''' Var_BackColor; no match, or no points at all, gives False. For example, with three points
    ''' where only the second matches, the loop stops at i = 2 and returns True. Test calls this
    ''' only after the series fill has failed, to choose response B over A.
    ''' </summary>
    Private Function HasRightColorPoints(ByVal Points As Microsoft.Office.Interop.Excel.Points) As Boolean

        'Code Généré
        DebutTrace(Me.GetType.ToString, "HasWrongColorPoints")

        Try
            Dim i As Integer
            For i = 1 To Points.Count
                ' The resource string is converted with CInt on every iteration. A non-numeric
                ' value throws and is wrapped with the HasWrongColorPoints number.
                If Points.Item(i).Format.Fill.BackColor.RGB = CInt(Me.Resources.GetStringValue("Var_BackColor")) Then
                    FinTrace(Me.GetType.ToString, "HasWrongColorPoints", "True")
                    Return True
                End If

            Next i

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "HasWrongColorPoints")
            Throw

        Catch ex As System.Exception
            Dim expFinale As New WindowsApplicationException("Une erreur est survenue durant la fonction HasWrongColorPoints dans le point : " & Me.GetType.ToString, ex)
            expFinale.ErrorNumber = enuExceptionNumber.AU4x5405_HasWrongColorPoints_Error
            Trace.TraceError("Error : " & expFinale.ToString())
            FinTrace(Me.GetType.ToString, "HasWrongColorPoints")
            Throw expFinale

        End Try
        FinTrace(Me.GetType.ToString, "HasWrongColorPoints", "False")
        Return False
    End Function

#End Region

#End Region

#End Region


#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Closes working files in a fixed sequence and restores the user parameters saved by PreInit.
    ''' Any state that is not OK ends the sequence early and is returned as is.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim eReadyState As AssignedUnit.ReadyState

        'Code Généré
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            eReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' When CommonTasks returns None, files in the working and template folders are
                ' closed before returning, and a failure of that close is returned in place of
                ' None. Any other state that is not OK returns without closing anything.
                If eReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim eCloseAllFiles As AssignedUnit.ReadyState
                    eCloseAllFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If eCloseAllFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return eCloseAllFiles
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReadyState
            End If

            ' Reuses PreTest's edit-mode check, so nothing is closed while that check reports a
            ' state that is not OK.
            eReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReadyState
            End If
            ' The return value of CloseWorkingFile is not inspected, so only CloseOtherFiles can
            ' stop the sequence at this point.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            eReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReadyState
            End If

            ' Hands back the parameters stored in pioUserParameters, using the same source path
            ' PreInit used. This runs after the working files are closed and before the final
            ' sweep of the folders.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' The final sweep covers the working folder and the template folder. On success,
            ' MyBase.TestComplete supplies the result.
            eReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return eReadyState
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim expFinale As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            expFinale.ErrorNumber = enuExceptionNumber.AU4x5405_TestComplete_Error
            Trace.TraceError("Error : " & expFinale.ToString())
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw expFinale

        End Try

        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region ' Méthodes

End Class
