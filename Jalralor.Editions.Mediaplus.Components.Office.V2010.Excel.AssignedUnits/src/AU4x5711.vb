Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

''' <summary>
''' The phases share state. PreInit stores pioUserParameters, which TestComplete reads back.
''' Init leaves the copied workbook active, and InitComplete and Test then work on whichever
''' workbook is active. All phases must therefore run on the same instance and with that
''' workbook in front.
''' </summary>
Friend Class AU4x5711
    Inherits AssignedUnitModel

#Region "Enum"
    ''' <summary>
    ''' numéro des messages d'erreur
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own error number. It is set on the wrapper exception so the
        ''' failing phase can be told apart, and the same number is never used by two phases.
        ''' </summary>
        AU4x5711_PreInit_Error = 2180231
        AU4x5711_Init_Error = 2180232
        AU4x5711_InitComplete_Error = 2180233
        AU4x5711_PreTest_Error = 2180234
        AU4x5711_Test_Error = 2180235
        AU4x5711_TestComplete_Error = 2180236
        AU4x5711_isCorrect_Error = 2180237
    End Enum
#End Region

#Region "Var"
    ''' <summary>
    ''' This is set in PreInit and read in TestComplete. It is Nothing until SaveParamUser has
    ''' run.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.UserParameters
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Obtient ou définit l'instance du Path.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            ' This property shadows the base one so that callers get the Excel Paths type.
            ' CType throws InvalidCastException if pioPaths holds another type.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Fonctions"
    ''' <summary>
    ''' Pre Initialisation de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Cette fonction prépare l'environnement</remarks>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim olReadyState As ReadyState
            ' The application check comes first. An early non-ready return skips the process
            ' cleanup, the saving of user settings and the base PreInit.
            olReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If olReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return olReadyState
            End If

            'Vérifie que le processus word n'est pas lancé
            ' et on enleve les readonly
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' sauvegarder les parametres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception that is already a WindowsApplicationException is rethrown
            ' unchanged. It keeps its own error number and is not wrapped a second time.
            Throw

        Catch exp As Exception
            ' Instanciation de l'exception en paramêtre la classe ainsi que
            ' l'erreur initiale
            Dim newExp As WindowsApplicationException
            newExp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), exp)

            ' Ajout du numéro de l'erreur
            newExp.ErrorNumber = enuExceptionNumber.AU4x5711_PreInit_Error

            ' Alimentation du Output avec l'erreur initiale
            Trace.TraceError("Error : " & newExp.ToString)

            'Tracer l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw (newExp)
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only when no check returned early and nothing was thrown.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Préparation du fichier à traiter</remarks>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFolder As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFile As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oExcelWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'Initialisation des variables

            'préparation des dossiers 
            oFolder = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oFolder.SourceFolder = Me.Paths.SourceFilePath
            ' This destination must be the same folder PreTest combines with
            ' File_DestinationName_1 to find the workbook.
            oFolder.DestinationFolder = Me.Paths.item(Me.Resources)

            ' File_DestinationName_1 is also the name used to open the copy below and to find
            ' it in PreTest. All three places must use the same resource key.
            oFile = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Copie les fichiers nécessaires à l' exercice
            'Paramètre obligatoire
            oFolder.FileInfosList.Add(oFile)

            ' The copy must finish before the open below, which reads the file from
            ' DestinationFolder under File_DestinationName_1.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolder)

            'ouverture des Fichiers
            oExcelWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                FileName:=IO.Path.GetFullPath(IO.Path.Combine(oFolder.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            oExcelWorkBook.Activate()
            'on met la feuille en plein ecran
            If Not oExcelWorkBook Is Nothing Then
                ' ActiveWindow is this workbook's window only because the workbook was
                ' activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Restaure les paramêtres utilisateur
            'Place le fichier dans le dossier de l'élève
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch exp As Exception
            ' Instanciation de l'exception en paramêtre la classe ainsi que
            ' l'erreur initiale
            Dim newExp As WindowsApplicationException
            newExp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exp)

            ' Ajout du numéro de l'erreur
            newExp.ErrorNumber = enuExceptionNumber.AU4x5711_Init_Error

            ' Alimentation du Output avec l'erreur initiale
            Trace.TraceError("Error : " & newExp.ToString)

            'Tracer l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw (newExp)
        Finally
            'libère la mémoire 
            oExcelWorkBook = Nothing
            oFile = Nothing
            oFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Personnalisation de la classe initiale
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oExcelWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim oDataSheet1 As Object(,)
            Dim oDataFocus As Object(,)

            ' This relies on Init having left the exercise workbook active.
            oExcelWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'on ajoute le commentaire
            oDataSheet1 = New Object(0, 1) {}

            ' Each row of the array is a sheet number in column 0 and a cell address in column
            ' 1. This places one comment, on sheet 1.
            oDataSheet1(0, 0) = 1
            ' PreTest checks for the comment at this same address on sheet 1, so both must
            ' change together.
            oDataSheet1(0, 1) = "L20"

            My.Component.InitComplete.CreateComment(Me.Resources, oExcelWorkBook, oDataSheet1)

            'rend actif la cellule le champ suivant 
            oDataFocus = New Object(0, 1) {}
            oDataFocus(0, 0) = 1
            ' This is the cell selected for the learner when the exercise opens.
            oDataFocus(0, 1) = "H4"
            My.Component.InitComplete.ActiveCell(Me.Resources, oExcelWorkBook, oDataFocus)

            'enregistre le document
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exp As Exception
            ' Instanciation de l'exception en paramêtre la classe ainsi que
            ' l'erreur initiale
            Dim newExp As WindowsApplicationException
            newExp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exp)

            ' Ajout du numéro de l'erreur
            newExp.ErrorNumber = enuExceptionNumber.AU4x5711_InitComplete_Error

            ' Alimentation du Output avec l'erreur initiale
            Trace.TraceError("Error : " & newExp.ToString)

            'Tracer l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw (newExp)
        Finally
            'libère la mémoire 
            oExcelWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Retourne un état si l'élève a le droit de passer à la question suivante
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim olReadyState As ReadyState
        Dim oExcelWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oCellsRanges As Object(,)

            'Vérifications communes à tous les points
            olReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Checks run in a fixed order, and the first non-ready state is returned as is, so
            ' later checks never run on a workbook that failed an earlier one.
            If olReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return olReadyState
            End If

            'On met l'application au 1er plan
            My.Component.ApplicationManager.Activate()

            'Vérifie que l'élève est bien passsé en mode Edition
            olReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If olReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return olReadyState
            End If

            'Contrôle la présence du classeur
            olReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oExcelWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If olReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return olReadyState
            End If

            'Vérifie que le classeur est pas caché
            olReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If olReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return olReadyState
            End If

            'Verifie si le classeur actif est bien le classeur à manipuler
            olReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oExcelWorkBook)

            If olReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return olReadyState
            End If

            'Verifie si le feuille est bien la feuille à manipuler
            olReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oExcelWorkBook)

            If olReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return olReadyState
            End If

            olReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oExcelWorkBook)

            If olReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return olReadyState
            End If


            'Verifie si les cellules A7 et C9 existent
            oCellsRanges = New Object(1, 1) {}
            ' Each row holds a sheet number and an address. A7 and C9 are the two cells that
            ' Test then reads, so they must match.
            oCellsRanges(0, 0) = 1
            oCellsRanges(0, 1) = "A7"
            oCellsRanges(1, 0) = 1
            oCellsRanges(1, 1) = "C9"

            olReadyState = My.Component.PreTest.IsValidCell(Me.Resources, oExcelWorkBook, oCellsRanges)
            If olReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return olReadyState
            End If

            'Controle la présence du commentaire sur la cellule
            olReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oExcelWorkBook, 1, "L20")
            ' This pairs with the comment created on L20 of sheet 1 in InitComplete.
            If olReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return olReadyState
            End If


        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exp As Exception
            ' Instanciation de l'exception en paramêtre la classe ainsi que
            ' l'erreur initiale
            Dim newExp As WindowsApplicationException
            newExp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)

            ' Ajout du numéro de l'erreur
            newExp.ErrorNumber = CInt(enuExceptionNumber.AU4x5711_PreTest_Error)

            ' Alimentation du Output avec l'erreur initiale
            Trace.TraceError("Error : " & newExp.ToString)

            'Tracer l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw (newExp)

        Finally

            'libère la mémoire
            oExcelWorkBook = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Test la reponse de l'élève
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'déclaration des variables
        Dim oExcelWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oExcelWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRangeH4 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeC9 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.Common
        Dim strFormulaAbs As String = String.Empty
        Dim strFormulaNoAbs As String = String.Empty

        'initialisation de l'objet resultat 
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        'Référence le workbook et le worksheet à contrôler
        oExcelWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' The workbook and sheet are fetched before the Try and before the start trace. A
        ' failure here, such as there being no active workbook, reaches the caller unwrapped
        ' and without an AU4x5711_Test_Error number. Sheets is indexed from 1.
        oExcelWorkSheet = oExcelWorkBook.Sheets(1)

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'vérifie que la cellule A7 contient une formule valide
            oRangeH4 = oExcelWorkSheet.Range("A7")
            ' Any rejection by isCorrect gives feedback B and stops before the formula-text
            ' and C9 checks are run.
            If Not isCorrect(oRangeH4) Then
                ' A wrong answer still returns Ready. The ReadyState only reports that the
                ' test ran, while Score and Message carry the verdict.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                ' This early return still passes through the Finally block, which clears the
                ' local COM references.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'verifie si la valeur presente est correcte
            'recupere les formules acceptées par l'utilisateur
            'controle si présence ou non des $ et des ; - controle si ;
            'si pas de ; --> on regarde éventuellement le , présent
            If oRangeH4.Formula.ToString().Replace("$", "") <> Me.Resources.GetStringValue("Var_H4Value") Then
                ' IndexOf, StartsWith and EndsWith with a single string argument compare using
                ' the current culture, not ordinally.
                If oRangeH4.Formula.ToString().IndexOf(Me.Resources.GetStringValue("Var_FunctionWithAbs")) <> -1 Then
                    strFormulaAbs = Me.Resources.GetStringValue("Var_FunctionWithAbs")

                End If

                ' This is checked after Var_FunctionWithAbs, so when both strings occur in the
                ' formula this later variant is the one kept.
                If oRangeH4.Formula.ToString().IndexOf(Me.Resources.GetStringValue("Var_FunctionWithAbs1")) <> -1 Then
                    strFormulaAbs = Me.Resources.GetStringValue("Var_FunctionWithAbs1")
                End If


                If oRangeH4.Formula.ToString().IndexOf(Me.Resources.GetStringValue("Var_FunctionWithNoAbs")) <> -1 Then
                    strFormulaNoAbs = Me.Resources.GetStringValue("Var_FunctionWithNoAbs")

                End If

                ' This is checked after Var_FunctionWithNoAbs, so when both occur this later
                ' variant is the one kept.
                If oRangeH4.Formula.ToString().IndexOf(Me.Resources.GetStringValue("Var_FunctionWithNoAbs1")) <> -1 Then
                    strFormulaNoAbs = Me.Resources.GetStringValue("Var_FunctionWithNoAbs1")
                End If

                ' A formula starting with Var_AbsCondition must equal the chosen absolute
                ' variant, and any other formula must equal the chosen non-absolute one. Both
                ' comparisons are exact and keep the $ signs, unlike the comparison with
                ' Var_H4Value above. If no variant was found, the comparison is made against
                ' the converted default value of the variable.
                If oRangeH4.Formula.ToString().StartsWith(Me.Resources.GetStringValue("Var_AbsCondition")) Then
                    If oRangeH4.Formula.ToString() <> oCommon.convertListSeparator(strFormulaAbs) Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")

                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    If oRangeH4.Formula.ToString() <> oCommon.convertListSeparator(strFormulaNoAbs) Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")

                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If

                ' Only the branch without Var_AbsCondition can reach this point, and only
                ' after its formula matched the non-absolute variant exactly. Such an answer
                ' therefore always gets feedback C rather than D. An answer starting with
                ' Var_AbsCondition that matched the absolute variant goes on to the C9 checks.
                If Not oRangeH4.Formula.ToString().StartsWith(Me.Resources.GetStringValue("Var_AbsCondition")) Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            'controle que la cellule C9 contient bien la formule de type tableau
            oRangeC9 = oExcelWorkSheet.Range("C9")

            ' HasArray is tested before HasFormula, so a cell holding an ordinary formula gets
            ' feedback E, not F. Both properties return Object, which is why Convert.ToBoolean
            ' is used.
            If Not Convert.ToBoolean(oRangeC9.HasArray) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not Convert.ToBoolean(oRangeC9.HasFormula) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Compares a slice of the C9 formula with Var_FirstCondition. The slice starts one
            ' character before the end of the length of Var_ArrayFunction and is as long as
            ' Var_FirstCondition. For example, with a 6-character Var_ArrayFunction and a
            ' 3-character Var_FirstCondition, the characters at indexes 5 to 7 are compared. A
            ' formula too short for that slice makes Substring throw
            ' ArgumentOutOfRangeException, so the catch below rethrows it as
            ' AU4x5711_Test_Error and no feedback F is given.
            If oRangeC9.Formula.ToString().Substring(Me.Resources.GetStringValue("Var_ArrayFunction").Length - 1, Me.Resources.GetStringValue("Var_FirstCondition").Length) <> Me.Resources.GetStringValue("Var_FirstCondition") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not oRangeC9.Formula.ToString().EndsWith(Me.Resources.GetStringValue("Var_SecondCondition")) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score 100 is reached only when none of the checks above has returned.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exp As Exception
            ' Instanciation de l'exception en paramêtre la classe ainsi que
            ' l'erreur initiale
            Dim newExp As WindowsApplicationException
            newExp = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), exp)

            ' Ajout du numéro de l'erreur
            newExp.ErrorNumber = enuExceptionNumber.AU4x5711_Test_Error

            ' Alimentation du Output avec l'erreur initiale
            Trace.TraceError("Error : " & newExp.ToString)

            'Tracer l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw (newExp)

        Finally
            'libère la mémoire
            oExcelWorkBook = Nothing
            oExcelWorkSheet = Nothing
            oRangeH4 = Nothing
            oRangeC9 = Nothing
            oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' This is reached only after the full score was set, because every rejection returns
        ' earlier.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Traitements liés à la fin d'un point
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Version avec l'assistant
            Dim olReadyState As ReadyState
            'on regarde si l'élève a passer le point avec l'assistant
            olReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If olReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a blocking state causes every file in the exercise and template folders
                ' to be closed first. If that closing is itself not Ready, its state is
                ' returned in place of the original one. Any other non-ready state returns
                ' without closing anything.
                If olReadyState.ReadyState = ReadyState.EnuReadyState.None Then 'si c'est une erreur bloquante
                    Dim olCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                    olCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Resources)

                    If olCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return olCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return olReadyState
            End If

            'on verifie que l'élève est bien passé en mode Edition avant de le forcer à quitter ce mode
            olReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' A non-ready state here returns before any workbook is closed or any user setting
            ' is restored.
            If olReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return olReadyState
            End If

            'fermeture du fichier
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des autres classeurs
            olReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            'si aucun fichier ouvert une erreur ce produit
            If olReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return olReadyState
            End If

            'Restore les paramêtres utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' This runs after RestoreParamUser has handed back the pioUserParameters saved in
            ' PreInit. If PreInit returned before saving them, that field was still Nothing
            ' when it was passed.
            olReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Resources)

            If olReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return olReadyState
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exp As Exception
            ' Instanciation de l'exception en paramêtre la classe ainsi que
            ' l'erreur initiale
            Dim newExp As WindowsApplicationException
            newExp = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), exp)

            ' Ajout du numéro de l'erreur
            newExp.ErrorNumber = enuExceptionNumber.AU4x5711_TestComplete_Error

            ' Alimentation du Output avec l'erreur initiale
            Trace.TraceError("Error : " & newExp.ToString)

            'Tracer l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw (newExp)
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' verifie si la cellule ciblée contient bien la formule attendue
    ''' </summary>
    ''' <param name="oCell">la celulle à analyser </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function isCorrect(ByVal oCell As Microsoft.Office.Interop.Excel.Range) As Boolean
        Dim oCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrect")

        ' The checks go from the most basic to the most specific: no formula, empty formula
        ' text, no value, then an error result. The first one that fails returns False. True
        ' is returned only when none of them fires.
        Try

            'vérifie que la cellule cible contient une formule valide
            'pas de formule --> False
            If Not Convert.ToBoolean(oCell.HasFormula) Then
                'journalisation de la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect", "False")
                Return False
            End If

            ' formule vide --> False
            If oCell.Formula.ToString() = "" Then
                TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect", "False")
                Return False
            End If

            'formule non correcte  --> False
            If oCell.Value Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect", "False")
                Return False
            End If

            'vérifie le retour si la formule ne renvoie pas un retour à éviter --> False
            If oCommon.isErrorFormula(oCell, Resources) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect", "False")
                Return False
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect")
            Throw

        Catch exp As Exception
            ' Instanciation de l'exception en paramêtre la classe ainsi que
            ' l'erreur initiale
            Dim newExp As WindowsApplicationException
            newExp = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isCorrect du point : " & Me.GetType().ToString(), exp)

            ' Ajout du numéro de l'erreur
            newExp.ErrorNumber = enuExceptionNumber.AU4x5711_isCorrect_Error

            ' Alimentation du Output avec l'erreur initiale
            Trace.TraceError("Error : " & newExp.ToString)

            'Tracer l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect")
            Throw (newExp)
        Finally
            'libère la mémoire
            oCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect", "True")
        ' Reaching this point means that each of the four checks passed for the given cell.
        Return True

    End Function
#End Region

End Class
