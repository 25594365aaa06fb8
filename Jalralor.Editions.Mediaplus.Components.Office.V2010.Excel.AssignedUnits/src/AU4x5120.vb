Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Grades one exercise. The learner must give A1:C1 on the first sheet an outside border of the
''' expected colour, with no vertical line inside that row and nothing on D1 except the edge it
''' shares with C1. Each phase override follows one pattern. It returns the first ReadyState that is
''' not Yes. It rethrows a WindowsApplicationException unchanged and wraps any other exception with
''' the phase's number from enuExceptionNumber. Every exit path calls FinTrace once, to match its
''' DebutTrace.
''' </summary>
Friend Class AU4x5120
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Enumération des erreurs gérées par cette class
    ''' </summary>
    ''' <remarks>
    ''' le nommage des constantes dans cette énumération doit respecter comme format :
    ''' EXXX_YYYY_ZZZZZ
    ''' Avec
    ''' EXXX        : Représente le numéro de la fonctionnalité
    ''' YYYY        : Représente la fonction
    ''' ZZZZZ       : Représente la partie de la fonction
    '''             par exemple : E539_PreInit_UserParam
    ''' </remarks>
    Private Enum enuExceptionNumber
        'Version du 12/05/2011
        AU4x5120_PreInit_Error = 2179482
        ''' <summary>
        ''' Each value is set as ErrorNumber by exactly one wrapping handler. Keep them distinct, so
        ''' that a logged number names the one method that failed.
        ''' </summary>
        AU4x5120_Init_Error = 2179484
        AU4x5120_InitComplete_Error = 2179486
        AU4x5120_PreTest_Error = 2179489
        AU4x5120_Test_Error = 2179491
        AU4x5120_TestComplete_Error = 2179492
        AU4x5120_hasColorBordersCorrect_Error = 2179493
        AU4x5120_hasStyleBordersCorrect_Error = 2179494
    End Enum

#Region " Attributes & Getter"

    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreParamUser in TestComplete. If PreInit returns
    ''' early at the application check, this field is never assigned.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get

    End Property

    ''' <summary>
    ''' Paths(Resources) on this object is the folder that holds the practice copy. Init copies into
    ''' it, PreTest looks for the workbook there and TestComplete clears it, so all three must
    ''' resolve it the same way.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Pre-Initialisation "

    '********************************************************************************************************
    ' Role              : Appelle de fonctions communes entre plusieurs Applicatifs
    ' Entree            : 
    ' Sortie            : Fin Ok ou Anormale de la phase
    '********************************************************************************************************
    ''' <summary>
    ''' The PreInit method is called before the display of the AsssignedUnit
    ''' The PreInit can be used for initialization of all variables, test, etc ...
    ''' - Mathod ByVal : To Initialise variable of a method
    ''' - Method ByRef : To change a variables when you exit form the method
    ''' <strong>Usage restraints :</strong> Don't use a Form
    ''' </summary>
    ''' <returns>A ReadyState value like this : </returns>
    ''' <remarks></remarks>
    ''' <example>
    ''' Public Overrides Function PreInit() As AssignedUnit.ReadyState
    '''			Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    ''' End Function
    ''' </example>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            Dim oResultTmp As AssignedUnit.ReadyState

            ' The application check comes first. If it fails, no common tasks run and no user
            ' settings are saved.
            oResultTmp = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oResultTmp
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' These settings are put back by TestComplete only on its normal path; any early
            ' return there leaves them unrestored.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch oExcept As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw 'Propagate Exception
        Catch oExcept As Exception
            Dim oNewExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, oExcept)
            oNewExcept.ErrorNumber = enuExceptionNumber.AU4x5120_PreInit_Error
            Trace.TraceError("Error : " & oNewExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oNewExcept
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Initialisation "

    '********************************************************************************************************
    ' Role              : Appelle de fonctions communes entre plusieurs Applicatifs
    ' Entree            : 
    ' Sortie            : Fin Ok ou Anormale de la phase
    '********************************************************************************************************
    ''' <summary>
    ''' The Init method is called after the display of the AsssignedUnit
    ''' The Init can be used for initialization of all variables, Open a file, etc ...
    ''' <strong>Usage restraints :</strong> Don't use a Form
    ''' </summary>
    ''' <returns>A ReadyState value like this : </returns>
    ''' <remarks></remarks>
    ''' <example>
    ''' Public Overrides Function Init() As AssignedUnit.ReadyState
    '''			Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    ''' End Function
    ''' </example>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try

            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Resources)
            ' The destination name is also the name PreTest requires for the workbook and passes
            ' to IsWorkBookHide. The learner therefore works on the copy, and the source file is
            ' never opened.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' The workbook is opened by a full path built from the destination folder, so a
            ' relative folder setting still resolves to the copied file.
            oWorkBook = CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Excel.Application).Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oWorkBook.Activate()

            If Not oWorkBook Is Nothing Then
                CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Excel.Application).ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch oExcept As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw 'Propagate Exception
        Catch oExcept As Exception
            Dim oNewExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, oExcept)
            oNewExcept.ErrorNumber = enuExceptionNumber.AU4x5120_Init_Error
            Trace.TraceError("Error : " & oNewExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oNewExcept
        Finally
            ' Setting these to Nothing only drops this method's references. The workbook stays
            ' open in Excel for the learner.
            oWorkBook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " InitComplete "

    '********************************************************************************************************
    ' Role              : Appelle de fonctions communes entre plusieurs Applicatifs
    ' Entree            : 
    ' Sortie            : Fin Ok ou Anormale de la phase
    '********************************************************************************************************
    ''' <summary>
    ''' The InitComplete method is called after the display of the AsssignedUnit,
    ''' after the initialisation of the AsssignedUnit AND AFTER the execution of
    ''' all the methods Init().
    ''' The InitComplete can be used for initialization of all variables, Open a file, etc ...
    ''' <strong>Usage restraints :</strong> Don't use a Form
    ''' </summary>
    ''' <returns>A ReadyState value like : </returns>
    ''' <remarks></remarks>
    ''' <example>
    ''' Public Overrides Function InitComplete() As AssignedUnit.ReadyState
    '''			Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    ''' End Function
    ''' </example>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim avContent(,) As Object
        Dim avCell(,) As Object
        Try
            oWorkBook = CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook

            ' Each row is a (number, cell) pair. PreTest checks the same two pairs with
            ' IsCommentOK, so a change here needs the same change there.
            avContent = New Object(,) _
            { _
                    {1, "D11"}, _
                    {2, "D11"} _
            }

            My.Component.InitComplete.CreateComment(Me.Resources, oWorkBook, avContent)

            ' Same (number, cell) layout as avContent; the rows are passed in this order.
            avCell = New Object(,) _
            { _
                    {2, "A1"}, _
                    {1, "A1:C1"} _
            }
            My.Component.InitComplete.ActiveCell(Me.Resources, oWorkBook, avCell)

            ' Saves the prepared copy, so the instruction comments are written to the file on disk
            ' and not only held in the open session.
            CType(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).Save()

        Catch oExcept As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw 'Propagate Exception
        Catch oExcept As Exception
            Dim oNewExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, oExcept)
            oNewExcept.ErrorNumber = enuExceptionNumber.AU4x5120_InitComplete_Error
            Trace.TraceError("Error : " & oNewExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oNewExcept
        Finally
            oWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " PreTest "

    '********************************************************************************************************
    ' Role              : Appelle de fonctions communes entre plusieurs Applicatifs
    ' Entree            : 
    ' Sortie            : Fin Ok ou Anormale de la phase
    '********************************************************************************************************
    ''' <summary>
    ''' The PreTest method is called before the using of the test method.
    ''' The PreTest can be used for initialization of all variables, test, close or open a file,
    ''' check the active document, check the position of a file, etc ...
    ''' <strong>Usage restraints :</strong> Don't use a Form
    ''' </summary>
    ''' <returns>A ReadyState value like : </returns>
    ''' <remarks></remarks>
    ''' <example>
    ''' Public Overrides Function PreTest() As AssignedUnit.ReadyState
    '''			Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    ''' End Function
    ''' </example>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oResultTmp As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            oResultTmp = My.Component.PreTest.CommonTasks(Me.Resources)
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultTmp
            End If

            My.Component.ApplicationManager.Activate()

            ' From here each check stops at the first failure, so the learner hears about one
            ' problem at a time. GetWorkBook is the only step that supplies oWorkBook, and every
            ' later check except IsWorkBookHide reads it, so it must stay ahead of them.
            oResultTmp = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultTmp   'Mode mise en forme non activé => Annulation du test avec erreur
            End If

            'Vérification de la présence du classeur
            oResultTmp = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultTmp
            End If

            'Vérification de la non présence d'un autre fichier classeur
            oResultTmp = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultTmp
            End If

            'Vérification de la présence du classeur
            oResultTmp = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultTmp
            End If

            oResultTmp = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultTmp
            End If

            oResultTmp = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook)
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultTmp
            End If

            ' Sheets(1) is the first sheet by position, since Excel collections start at 1. Test
            ' grades this same sheet, so it must be the one showing.
            oResultTmp = My.Component.PreTest.IsSheetActive(Me.Resources, CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultTmp
            End If

            ' These two pairs mirror avContent in InitComplete.
            oResultTmp = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "D11")
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultTmp
            End If

            oResultTmp = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 2, "D11")
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultTmp
            End If

            oResultTmp = My.Component.PreTest.isMedianTheme(Me.Resources, oWorkBook.Theme)
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oResultTmp
            End If


        Catch oExcept As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw 'Propagate Exception
        Catch oExcept As Exception
            Dim oNewExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, oExcept)
            oNewExcept.ErrorNumber = enuExceptionNumber.AU4x5120_PreTest_Error
            Trace.TraceError("Error : " & oNewExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oNewExcept
        Finally
            oWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "

    '********************************************************************************************************
    ' Role              : Test du formatage d'un document
    ' Entree            : 
    ' Sortie            : Fin Ok ou Anormale de la phase
    '********************************************************************************************************    
    ''' <summary>
    ''' The Test method is called when the user click on the Evaluate button
    ''' The test method shouldn't be used for initialisation.
    ''' <strong>Usage restraints :</strong> Don't use a Form
    ''' </summary>
    ''' <returns>A ReadyState value like this : </returns>
    ''' <remarks></remarks>
    ''' <example>
    ''' Public Overrides Function Test(ByRef Result As AssignedUnit.Result) As AssignedUnit.ReadyState
    '''			Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    ''' End Function
    ''' </example>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing

        ' result is assigned before anything can throw, so the caller always gets a Result object,
        ' even when an exception escapes.
        result = New Interfaces.AssignedUnit.Result
        oWorkBook = CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            ' If no workbook is active, oWorkBook is Nothing and this line throws. The error then
            ' leaves wrapped with the Test error number.
            oSheet = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            oRange = oSheet.Range("A1:D1")
            ' The style check runs first. A learner whose borders and colour are both wrong gets
            ' only Html_Response_A.
            If hasStyleBordersCorrect(oRange) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' A failed exercise is still a completed run, so the state is Yes. Pass or fail is
                ' carried only by result.Score: 0 here, 100 on success, nothing in between.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Colour is checked on A1:C1 only, the range that carries the outline; D1 is not part
            ' of it.
            oRange = oSheet.Range("A1:C1")
            If hasColorBordersCorrect(oRange) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oExcept As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw 'Propagate Exception
        Catch oExcept As Exception
            Dim oNewExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, oExcept)
            oNewExcept.ErrorNumber = enuExceptionNumber.AU4x5120_Test_Error
            Trace.TraceError("Error : " & oNewExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oNewExcept
        Finally
            oWorkBook = Nothing
            oSheet = Nothing
            oRange = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    '********************************************************************************************************
    ' Role              : Test si les bordures sont visibles
    ' Entree            : Un objet Range
    ' Sortie            : True : Si toutes les bordures sont correctes
    '                   : False : Sinon
    '********************************************************************************************************
    Private Function hasStyleBordersCorrect(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean
        ' Expects a range that starts at A1 and reads its first four cells one by one. These reads
        ' sit before the Try, so a failure there reaches Test's handler and is numbered as a Test
        ' error.
        Dim oRangeA1 As Microsoft.Office.Interop.Excel.Range
        Dim oRangeB1 As Microsoft.Office.Interop.Excel.Range
        Dim oRangeC1 As Microsoft.Office.Interop.Excel.Range
        Dim oRangeD1 As Microsoft.Office.Interop.Excel.Range
        ' X1 and Y1 are the left and right edges; X2 and Y2 are the top and bottom edges.
        ' hasColorBordersCorrect reuses the same names.
        Dim X1 As Microsoft.Office.Interop.Excel.XlBordersIndex = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft
        Dim Y1 As Microsoft.Office.Interop.Excel.XlBordersIndex = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight
        Dim X2 As Microsoft.Office.Interop.Excel.XlBordersIndex = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop
        Dim Y2 As Microsoft.Office.Interop.Excel.XlBordersIndex = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom

        'Récupération des cellules
        'Rangea1
        oRangeA1 = CType(oRange.Cells(1, 1), Microsoft.Office.Interop.Excel.Range)

        'Rangeb1
        oRangeB1 = CType(oRange.Cells(1, 2), Microsoft.Office.Interop.Excel.Range)

        'Rangec1
        oRangeC1 = CType(oRange.Cells(1, 3), Microsoft.Office.Interop.Excel.Range)

        'Ranged1
        oRangeD1 = CType(oRange.Cells(1, 4), Microsoft.Office.Interop.Excel.Range)

        'Test valeur des lignes des cellules
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "hasStyleBordersCorrect")
        ' The required pattern, where "set" means any style other than xlLineStyleNone. A1 has
        ' left, top and bottom set and right empty. B1 has top and bottom set, with left and right
        ' empty. C1 has right, top and bottom set and left empty. D1 has left set, with right, top
        ' and bottom empty. Together this is an outline around A1:C1 with no inner vertical lines.
        ' D1's left edge is the line it shares with C1's right edge, which is why it must be set
        ' while D1's other edges stay empty. Each read is on a single cell, so LineStyle yields
        ' one value and the cast to XlLineStyle never meets a mixed case. Or evaluates all four
        ' operands, unlike OrElse; the outcome is the same, only with more reads.
        Try

            'Vérifie que la ligne A1 à les lignes des bordures A1 à C1 visibles
            If (CType(oRangeA1.Borders(X1).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
             (Not CType(oRangeA1.Borders(Y1).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
             (CType(oRangeA1.Borders(X2).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
             (CType(oRangeA1.Borders(Y2).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasStyleBordersCorrect", "False")
                Return False
            End If

            'Vérifie que la ligne B1 à les lignes des bordures B1 à C1 visibles
            If (Not CType(oRangeB1.Borders(X1).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
             (Not CType(oRangeB1.Borders(Y1).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
             (CType(oRangeB1.Borders(X2).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
             (CType(oRangeB1.Borders(Y2).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasStyleBordersCorrect", "False")
                Return False
            End If

            'Vérifie que la ligne C1 à les lignes des bordures C1 à C1 visibles
            If (Not CType(oRangeC1.Borders(X1).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
             (CType(oRangeC1.Borders(Y1).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
             (CType(oRangeC1.Borders(X2).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
             (CType(oRangeC1.Borders(Y2).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasStyleBordersCorrect", "False")
                Return False
            End If

            'Vérifie que la ligne C1 à les lignes des bordures C1 à D1 invisibles
            If (CType(oRangeD1.Borders(X1).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
             (Not CType(oRangeD1.Borders(Y1).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
             (Not CType(oRangeD1.Borders(X2).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
             (Not CType(oRangeD1.Borders(Y2).LineStyle, Microsoft.Office.Interop.Excel.XlLineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasStyleBordersCorrect", "False")
                Return False
            End If

        Catch oExcept As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasStyleBordersCorrect")
            Throw 'Propagate Exception
        Catch oExcept As Exception
            Dim oNewExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction hasStyleBordersCorrect de la classe : " & Me.GetType().ToString, oExcept)
            oNewExcept.ErrorNumber = enuExceptionNumber.AU4x5120_hasStyleBordersCorrect_Error
            Trace.TraceError("Error : " & oNewExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasStyleBordersCorrect")
            Throw oNewExcept
        Finally
            oRangeA1 = Nothing
            oRangeB1 = Nothing
            oRangeC1 = Nothing
            oRangeD1 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasStyleBordersCorrect", "True")
        Return True
    End Function

    '********************************************************************************************************
    ' Role              : Test si les couleur des bordures sont celle qui conviens
    ' Entree            : Un objet Range
    ' Sortie            : True : Si toutes les couleurs des bordures sont correctes
    '                   : False : Sinon
    '********************************************************************************************************
    Private Function hasColorBordersCorrect(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean
        'Lecture de la variable de couleur pour comparaison
        Dim sNumColor As String
        ' The four reads below take the outer edges of the whole range: left of the first column,
        ' right of the last, and top and bottom across all cells. They are not the edges of each
        ' cell. As in hasStyleBordersCorrect, the reads happen before the Try, so a failure here
        ' is numbered as a Test error.
        Dim oColorX1 As Microsoft.Office.Interop.Excel.XlColorIndex
        Dim oColorY1 As Microsoft.Office.Interop.Excel.XlColorIndex
        Dim oColorX2 As Microsoft.Office.Interop.Excel.XlColorIndex
        Dim oColorY2 As Microsoft.Office.Interop.Excel.XlColorIndex
        'Déclaration des bordures verticales et horizontales : utilisation de l'énumération MS XlBorderIndex
        Dim X1 As Microsoft.Office.Interop.Excel.XlBordersIndex = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft
        Dim Y1 As Microsoft.Office.Interop.Excel.XlBordersIndex = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight
        Dim X2 As Microsoft.Office.Interop.Excel.XlBordersIndex = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop
        Dim Y2 As Microsoft.Office.Interop.Excel.XlBordersIndex = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom

        'Récupération des couleurs des bordures de la plage
        oColorX1 = CType(oRange.Borders(X1).Color, Microsoft.Office.Interop.Excel.XlColorIndex)
        oColorY1 = CType(oRange.Borders(Y1).Color, Microsoft.Office.Interop.Excel.XlColorIndex)
        oColorX2 = CType(oRange.Borders(X2).Color, Microsoft.Office.Interop.Excel.XlColorIndex)
        oColorY2 = CType(oRange.Borders(Y2).Color, Microsoft.Office.Interop.Excel.XlColorIndex)

        ' Var_NumColor must hold exactly the text that the enum conversion below produces for the
        ' expected colour.
        sNumColor = Resources.GetStringValue("Var_NumColor")

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "hasColorBordersCorrect")
        Try

            ' Color is an RGB number cast to XlColorIndex. ToString gives the member name when the
            ' number matches a defined member, and the plain decimal otherwise. For example, a
            ' colour of 255 has no member and compares as "255". The resource must therefore be
            ' that integer text, with no decimals or hex form. The comparison is an exact string
            ' match, and all four edges must match.
            If oColorX1.ToString <> sNumColor Or oColorY1.ToString <> sNumColor Or oColorX2.ToString <> sNumColor Or oColorY2.ToString <> sNumColor Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasColorBordersCorrect", "False")
                Return False
            End If

        Catch oExcept As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasColorBordersCorrect")
            Throw 'Propagate Exception
        Catch oExcept As Exception
            Dim oNewExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction hasColorBordersCorrect de la classe : " & Me.GetType().ToString, oExcept)
            oNewExcept.ErrorNumber = enuExceptionNumber.AU4x5120_hasColorBordersCorrect_Error
            Trace.TraceError("Error : " & oNewExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasColorBordersCorrect")
            Throw oNewExcept
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "hasColorBordersCorrect", "True")
        Return True
    End Function

#End Region

#Region " TestComplete "

    '********************************************************************************************************
    ' Role              : Appelle de fonctions communes entre plusieurs Applicatifs
    ' Entree            : 
    ' Sortie            : Fin Ok ou Anormale de la phase
    '********************************************************************************************************
    ''' <summary>
    ''' The testComplete is called when is test is over.
    ''' The testComplete can be used for deleting of all variables, Close and open a file etc ...
    ''' The function is always called, even by error.
    ''' <strong>Usage restraints :</strong> Don't use a Form
    ''' </summary>
    ''' <returns>A ReadyState value like this : </returns>
    ''' <remarks></remarks>
    ''' <example>
    ''' Public Overrides Function TestComplete() As AssignedUnit.ReadyState
    '''			Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    ''' End Function
    ''' </example>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Dim oResultTmp As AssignedUnit.ReadyState
        Try
            ' Cleanup on a failed common step depends on the state. No still clears the Jalralor
            ' folders before returning. Any other non-Yes state returns with nothing closed.
            oResultTmp = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oResultTmp.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Suppression des répertoires et des fichiers créer avec l'applicatif
                    Dim oReadyState As ReadyState

                    oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oReadyState 'Trap general Error
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oResultTmp
            End If

            ' Returning here leaves the working file open and the user settings unrestored.
            oResultTmp = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oResultTmp   'Mode mise en forme non activé => Annulation du test avec erreur
            End If

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermeture de tous les autres fichiers
            oResultTmp = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oResultTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oResultTmp
            End If

            ' Runs only after the files are closed. Every early return above skips it, so the
            ' settings saved in PreInit come back only on this path.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)         '--> Rendre indépendant des documents par défaut

            'Suppression des répertoires et des fichiers créer avec l'applicatif
            Dim oReadyState2 As ReadyState

            ' Folder cleanup comes last, after the files inside it have been closed.
            oReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oReadyState2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState2 'Trap general Error
            End If

        Catch oExcept As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw 'Propagate Exception
        Catch oExcept As Exception
            Dim oNewExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, oExcept)
            oNewExcept.ErrorNumber = enuExceptionNumber.AU4x5120_TestComplete_Error
            Trace.TraceError("Error : " & oNewExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oNewExcept
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
