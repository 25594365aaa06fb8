' Runs one Excel exercise through the plug-in lifecycle: it checks the host application, copies
' and opens a working workbook, adds comments and a selection to it, gates the attempt on workbook
' checks, grades the formatting of cell A1 on the first sheet, then closes files and restores user
' settings. PreInit stores the user parameters that TestComplete restores, and Init and
' InitComplete leave the workbook open and active for later phases. A non-Ok ReadyState from a
' helper is returned at once; otherwise every phase except Test ends with the matching base
' method. Unexpected exceptions are wrapped with a phase-specific error number.
#Region " Imports "

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop

#End Region

Friend Class AU4x5116
    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' <summary>
    ''' Holds one error number per method of the class; the generic catch in each method assigns its
    ''' own member to ErrorNumber, so a logged failure identifies the phase that raised it.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU4x5116_PreInit_Error = 2179454
        AU4x5116_Init_Error = 2179455
        AU4x5116_InitComplete_Error = 2179456
        AU4x5116_PreTest_Error = 2179457
        AU4x5116_Test_Error = 2179458
        AU4x5116_TestComplete_Error = 2179459
        AU4x5116_CellA1ColorCorrect_Error = 2179460

    End Enum

#End Region

#Region " Attributes "

    ''' <summary>
    ''' Holds the user parameters captured in PreInit from the source file path and handed back in
    ''' TestComplete. It stays Nothing if PreInit throws or returns early, so TestComplete's restore
    ''' step depends on PreInit having completed.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths directly. Because it is declared Shadows rather than Overrides,
    ''' code holding a base-class reference reaches the base member, not this one; every Me.Paths
    ''' call below goes through this property.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Validates the host application first, then runs the shared pre-initialisation tasks and
    ''' saves the user parameters; only when all of that succeeds does it fall through to the base
    ''' PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim vioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            vioReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' A non-Ok state from the application check is returned as-is, so neither the common
            ' tasks nor the parameter save run and the base PreInit is not called.
            If vioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return vioReadyState
            End If

            '«««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««
            ' Les traitements génériques de pré-initialisation doivent être déportés dans la bibliothèque locale et appelés depuis celle-ci
            '
            ' On met ici les traitements nécessaires spécifiques à cette unité assignée
            '
            ' I) Récupèration des paramètres utilisateur
            '
            '«««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' The saved parameters are kept on the instance because TestComplete needs them to put
            ' the user's settings back after grading.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch voWindowsApplicationException As WindowsApplicationException
            ' A WindowsApplicationException is rethrown untouched so the error number set where it
            ' was raised survives; any other exception is wrapped below with this phase's number
            ' and the original as inner exception.
            Throw
        Catch voExcpt As Exception
            Dim vo As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, voExcpt)
            vo.ErrorNumber = enuExceptionNumber.AU4x5116_PreInit_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw vo
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens the copy in Excel, maximises its
    ''' window and runs the final shared init tasks; InitComplete and PreTest rely on this workbook
    ''' being open.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim vioFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim vioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim vioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            '««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««
            ' Les traitements génériques d'initialisation doivent être déportés dans la bibliothèque locale et appelés depuis celle-ci
            '
            ' On met ici les traitements nécessaires spécifiques à cette unité assignée
            '
            ' I) Copie dans Mes documents \ jalralor exercices \ Etape de la source vers la destination de tous les fichiers
            '
            ' II) Ouverture dans Excel du fichier de travail
            '
            '««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««

            vioFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' The copy list holds a single pair of resource-named files, source name to
            ' destination name; a further file would need its own FileInfos added to FileInfosList
            ' before FileCopy runs.
            vioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            vioFolderInfos.DestinationFolder = Me.Paths.Item(Me.Resources)
            vioFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            vioFolderInfos.FileInfosList.Add(vioFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(vioFolderInfos)

            ' Opens the destination copy, not the source, by joining the destination folder with
            ' File_DestinationName_1; PreTest rebuilds the same path from Paths.Item, so both must
            ' keep using the same resource name.
            vioWorkBook = My.Component.ApplicationManager.Application().Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(vioFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            vioWorkBook.Activate()
            ' Maximising acts on ActiveWindow, which is the window of the workbook activated on
            ' the line above.
            If Not vioWorkBook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            ' The third argument is the full path of the exercise folder under the personal
            ' folder, built with GetFullPath and Combine like the other paths here.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, MyBase.Resources.JalralorExerciseFolder)))

        Catch voException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch voExcpt As Exception
            Dim vo As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, voExcpt)
            vo.ErrorNumber = enuExceptionNumber.AU4x5116_Init_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw vo
        Finally
            ' Clearing these locals only drops this method's references; the workbook stays open
            ' in Excel for the following phases.
            vioWorkBook = Nothing
            vioFileInfos = Nothing
            vioFolderInfos = Nothing
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the opened workbook for the exercise: adds comments, sets the selection, and saves
    ''' so the prepared state is on disk before the user starts.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim vioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            '««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««
            ' Les traitements génériques de surcharge de l'inipost doivent être déportés dans la bibliothèque locale et appelés depuis celle-ci
            '
            ' On met ici les traitements nécessaires spécifiques à cette unité assignée
            '
            ' I) Remplissage des cellules contenant des commentaires (commentaires déjà ajoutés)
            '
            ' II) Sélection d'une ou plusieurs cellules
            '
            '««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««

            vioWorkBook = My.Component.ApplicationManager.Application().ActiveWorkbook

            ' I) Remplissage des cellules contenant des commentaires (commentaires déjà ajoutés)
            Dim vooObjectCellsContainingComment(,) As Object = New Object(,) {{1, "D11"}, {2, "D11"}}
            ' Each row pairs a number with a cell address; the same two pairs, 1 with D11 and 2
            ' with D11, are what PreTest passes to IsCommentOK, so a change here has to be
            ' mirrored there.
            My.Component.InitComplete.CreateComment(Me.Resources, vioWorkBook, vooObjectCellsContainingComment)

            ' II) Sélection d'une ou plusieurs cellules
            Dim vooObjectCellSelected(,) As Object = New Object(,) {{2, "A1"}, {1, "B12"}}
            ' Rows use the same number-and-address layout as the comment table, here 2 with A1 and
            ' 1 with B12.
            My.Component.InitComplete.ActiveCell(Me.Resources, vioWorkBook, vooObjectCellSelected)

            ' Saving through ActiveWorkbook assumes the workbook fetched above is still the active
            ' one.
            My.Component.ApplicationManager.Application().ActiveWorkbook.Save()

        Catch voException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch voExcpt As Exception
            Dim vo As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, voExcpt)
            vo.ErrorNumber = enuExceptionNumber.AU4x5116_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & vo.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw vo
        Finally
            vioWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks on Excel and the working workbook and returns the first non-Ok
    ''' ReadyState it meets; only when every check passes does it call the base PreTest, so the
    ''' order below decides which problem is reported first.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim vioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim vioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            '««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««
            ' Les traitements génériques de pré-test doivent être déportés dans la bibliothèque locale et appelés depuis celle-ci
            '
            ' On met ici les traitements nécessaires spécifiques à cette unité assignée
            '
            ' I) Vérifications des fichiers ouverts
            '    Ajout d'un nouveau fichier excel à partir d'un modèle Förmal
            '
            ' II) Initialisation Wordbook
            '
            ' III) Vérification du mode (Edition/Revision)
            '
            ' IV) Mode édition, onglet révision masqué
            '
            ' V) Vérification du nombre de feuilles
            '
            ' VI) Vérification des nom de feuille de calcul
            '
            ' VII) Sélection dans Excel de la feuille de travail
            '
            ' VIII) Vérification de la présence d’un commentaire dans la cellule D11 des 2 première feuille de calcul.
            '       Aucun commentaire avec la feuille excel.
            '
            ' IX) Vérification du thème
            '«««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««

            ' I) Vérifications des fichiers ouverts
            ' Ajout d'un nouveau fichier excel à partir d'un modèle Förmal
            vioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Same early-return pattern as every check below: the failing state goes back to the
            ' caller unchanged and no later check runs.
            If vioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If


            ' II) Initialisation Wordbook
            My.Component.ApplicationManager.Activate()

            ' III) Vérification du mode (Edition/Revision)
            vioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If vioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

            ' IV) Mode édition, onglet révision masqué
            vioReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, vioWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' vioWorkBook is still Nothing when passed to GetWorkBook, yet every later check reads
            ' it, so those checks depend on this call returning Ok with the workbook supplied
            ' through that argument.
            If vioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

            ' Looks the workbook up by its destination file name rather than through vioWorkBook.
            vioReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If vioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If


            vioReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, vioWorkBook)
            If vioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

            ' V) Vérification du nombre de feuilles
            vioReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, vioWorkBook)
            If vioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

            ' VI) Vérification des noms des feuilles de calcul
            vioReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, vioWorkBook)
            If vioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

            ' VII) Sélection dans Excel de la feuille de travail
            vioReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, vioWorkBook.Sheets.Item(1))
            ' Sheets.Item is 1-based, so the first sheet is the one checked for being active; Test
            ' grades A1 on that same sheet.
            If vioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

            ' VIII) Vérification de la présence d’un commentaire dans la cellule D11 des 2 première feuille de calcul.
            '       Aucun commentaire avec la feuille excel.
            vioReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, vioWorkBook, 1, "D11")
            ' The first check covers D11 on sheet 1; the call below repeats it for sheet 2,
            ' matching the pairs InitComplete created.
            If vioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

            vioReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, vioWorkBook, 2, "D11")
            If vioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

            ' IX) Vérification du thème
            vioReadyState = My.Component.PreTest.isMedianTheme(Me.Resources, vioWorkBook.Theme)
            ' The theme check receives the workbook's Theme object, not the workbook itself.
            If vioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

        Catch voWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch voExcpt As Exception
            Dim vo As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, voExcpt)
            vo.ErrorNumber = enuExceptionNumber.AU4x5116_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & vo.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw vo
        Finally
            vioWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when all checks above returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades cell A1 of the first sheet of the active workbook and reports the outcome through
    ''' result; the returned ReadyState is Ok on every graded path, so callers read pass or fail
    ''' from result.Score and result.Message, not from the return value.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim vooRangeA1 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim vooWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim vooWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' result is replaced on entry, so nothing the caller passed in survives.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' This line runs before the Try, so a failure here reaches the caller without the Test
        ' error number.
        vooWorkBook = My.Component.ApplicationManager.Application().ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Sheets.Item(1) is the first sheet in tab order; the checks below stop at the first
            ' failing rule, in the order text, then bold and italic, then colour.
            vooWorksheet = vooWorkBook.Sheets.Item(1)
            vooRangeA1 = vooWorksheet.Range("A1")

            ' Première vérification « La ou les cellules sont vides »
            If vooRangeA1.Text.ToString = "" Then
                ' Range.Text is the displayed text, so a cell showing nothing scores 0 with
                ' Html_Response_B before any formatting is examined.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Deuxième vérification « le gras et l’italique sont désactivés »
            If IsDBNull(vooRangeA1.Font.Bold) Or IsDBNull(vooRangeA1.Font.Italic) Then
                ' Reached when Bold or Italic comes back as DBNull, which Excel returns when the
                ' characters of the cell do not all share that setting; partly bold or partly
                ' italic text scores 0 with Html_Response_A.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not CBool(vooRangeA1.Font.Bold) Or Not CBool(vooRangeA1.Font.Italic) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérification de la couleur
            If Not CellA1ColorCorrect(vooRangeA1) Then
                ' Reached only once the text is present and fully bold and italic; a single
                ' character in another colour gives Html_Response_C.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score is given only when all three rules pass.
            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone

        Catch voException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch voExcpt As Exception
            Dim vo As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, voExcpt)
            vo.ErrorNumber = enuExceptionNumber.AU4x5116_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & vo.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw vo
        Finally
            vooWorkBook = Nothing
            vooWorksheet = Nothing
            vooRangeA1 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The early returns above build this same Ok value, so the return value never
        ' distinguishes pass from fail.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Runs the shared post-test tasks, checks edit mode, closes the working file and other files,
    ''' restores the user parameters saved in PreInit and closes everything left in the working and
    ''' template folders, returning the first non-Ok state it meets.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim voReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            '««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««
            ' Les traitements génériques de posttest doivent être déportés dans la bibliothèque locale et appelés depuis celle-ci
            '
            ' On met ici les traitements nécessaires spécifiques à cette unité assignée
            '
            ' I) Suppression de la totalité des fichiers et dossiers créés par l'utilisateur
            '
            ' II) Restauration des paramètres utilisateur
            '
            ' III) Remise en état des dossiers initiaux
            '«««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««««

            voReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' When the shared tasks report None, the folder cleanup is still attempted; its own
            ' non-Ok state replaces the None, otherwise the None itself is returned and the rest
            ' of the method is skipped.
            If voReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If voReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim voCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If voCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return voCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return voReadyState
            End If

            ' Vérification du filemode (Edition/Revision)
            voReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' The edit-mode check from PreTest is reused here; a non-Ok result stops the method
            ' before any file is closed or any parameter restored.
            If voReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return voReadyState
            End If


            ' The ReadyState of CloseWorkingFile is not checked, so the method goes on to
            ' CloseOtherFiles whatever it returns.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            voReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If voReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return voReadyState
            End If

            ' Passes back the pioUserParameters stored by PreInit; the folder cleanup after it
            ' runs only once this call returns without throwing.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)
            voReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If voReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return voReadyState
            End If


        Catch voWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch voExcpt As Exception
            Dim vo As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, voExcpt)
            vo.ErrorNumber = enuExceptionNumber.AU4x5116_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & vo.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw vo
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every step above returned Ok.
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Returns True when every visible character of the cell has the font colour given by resource
    ''' Var_NumColor, checking one character at a time so a single off-colour letter fails the whole
    ''' cell; an empty cell loops zero times and returns True.
    ''' </summary>
    Private Function CellA1ColorCorrect(ByVal oCell As Microsoft.Office.Interop.Excel.Range) As Boolean

        Dim vo As Microsoft.Office.Interop.Excel.Characters = Nothing
        Dim ic As Integer
        Dim vioColor As Microsoft.Office.Interop.Excel.XlColorIndex

        TraceHelp.DebutTrace(Me.GetType.ToString, "CellA1ColorCorrect")

        Try

            ' The upper bound is the length of the displayed text; Characters indexes from 1.
            For ic = 1 To oCell.Text.ToString.Length
                ' Characters(ic, 1) isolates a single character so its Font.Color is one value
                ' rather than the mixed result a whole-cell read can give.
                vo = oCell.Characters(ic, 1)
                ' Characters with an empty Caption are skipped and cannot fail the check.
                If vo.Caption <> "" Then
                    ' Font.Color is a number Excel packs from red, green and blue; CInt turns it
                    ' into an integer stored in an XlColorIndex variable.
                    vioColor = CInt(vo.Font.Color)
                    ' Enum ToString gives a member name only for defined values; a colour such as
                    ' pure red, 255, is not an XlColorIndex member, so ToString yields "255", and
                    ' Var_NumColor must hold the colour as that decimal string.
                    If vioColor.ToString <> Me.Resources.GetStringValue("Var_NumColor") Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "CellA1ColorCorrect", "False")
                        Return False
                    End If
                End If
            Next

        Catch voException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CellA1ColorCorrect")
            Throw
        Catch voExcpt As Exception
            Dim vo1 As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction CellA1ColorCorrect de la classe : " & Me.GetType.ToString, voExcpt)
            vo1.ErrorNumber = enuExceptionNumber.AU4x5116_CellA1ColorCorrect_Error
            System.Diagnostics.Trace.TraceError("Error : " & vo1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CellA1ColorCorrect")
            Throw vo1
        Finally
            vo = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "CellA1ColorCorrect", "True")
        ' Reached when no character failed, including when the loop never ran.
        Return True

    End Function

#End Region


End Class
