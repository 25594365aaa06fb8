' Checks an Excel exercise in which the user must get rid of a given search text in a copied
' workbook. The host drives the overridden phases in order. PreInit checks the application and
' saves user parameters into pioUserParameters. Init copies and opens the workbook, InitComplete
' places five comments and the cursors and then saves. PreTest checks the workbook's state, Test
' scores 0 or 100 with a range search and a blank-cell check, and TestComplete closes files and
' restores the saved parameters. Each phase returns the first non-Ok helper state it gets,
' rethrows WindowsApplicationException as is, and wraps any other exception with its own number
' from enuExceptionNumber.
#Region " Imports "

Imports Jalralor.Editions.Common

Imports Microsoft.Office.Interop.Word

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools

#End Region

''' ----------------------------------------------------------------------------
''' <summary>
''' Class : AU4x5202
''' </summary>
''' ----------------------------------------------------------------------------
Friend Class AU4x5202
    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette enumeration définit la liste des numéros d'erreur  
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each value goes into ErrorNumber of the WindowsApplicationException that the matching
        ''' method raises when it wraps an unexpected exception, so a logged number tells which
        ''' phase failed. Exceptions that are already WindowsApplicationException keep the number
        ''' they came with.
        ''' </summary>
        AU4x5202_PreInit_Error = 2179480
        AU4x5202_Init_Error = 2179481
        AU4x5202_InitComplete_Error = 2179483
        AU4x5202_PreTest_Error = 2179485
        AU4x5202_Test_Error = 2179487
        AU4x5202_TestComplete_Error = 2179488
        AU4x5202_EmptyReplace_Error = 2179490
    End Enum

#End Region

#Region " Variables "

    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returned early before saving, or if it never ran.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the text found in the Find dialog's text box before Test runs its own search, so that
    ''' text can be written back afterwards. It is overwritten on each Test call.
    ''' </summary>
    Dim sFindText As String = ""

#End Region

#Region " Propriétés "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette propriété représente l'unité affectée à la classe en cours
    ''' </summary>
    ''' <value>
    ''' N.A.
    ''' </value>
    ''' ----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' N.A. 
    ''' </summary>
    ''' <value>
    ''' N.A. 
    ''' </value>
    ''' ----------------------------------------------------------------------------
    Protected Property Paths() As Component.Paths
        Get
            ' The paths held here supply every folder used below: SourceFilePath, Item(Resources)
            ' as the destination, PersonalFolder and TemplateFolder.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' N.A.
    ''' </summary>
    ''' <returns>
    ''' N.A.
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' The trace opened here is closed on each way out: the early return, both catch branches
        ' and the normal end.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Test la validité de l'application
            Dim iostReadState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return iostReadState
            End If

            'Verification de version
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des parametres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As Exceptions.WindowsApplicationException
            ' Rethrown unchanged so that an error number set further down is kept; only other
            ' exception types are wrapped with PreInit_Error.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Ex)
            oEx.ErrorNumber = CType(enuExceptionNumber.AU4x5202_PreInit_Error, Integer)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The checks above only gate the phase. When they pass, the returned state is whatever the
        ' base PreInit gives.
        Return MyBase.PreInit()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' N.A.
    ''' </summary>
    ''' <returns>
    ''' N.A.
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim ofiAUFileInfos As FileInfos
        Dim ofoAUFolderInfos As FolderInfos
        Dim owkAUWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            ' Describes a single copy job: from SourceFilePath to the destination folder, with one
            ' pair of source and destination file names read from resources.
            ofoAUFolderInfos = New FolderInfos
            ofoAUFolderInfos.SourceFolder = Paths.SourceFilePath
            ofoAUFolderInfos.DestinationFolder = Paths.Item(Resources)

            ofiAUFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ofoAUFolderInfos.FileInfosList.Add(ofiAUFileInfos)
            ' The copy is made before anything is opened, and the workbook opened next is the copy
            ' in the destination folder, not the source file.
            FileSystem.FileCopy(ofoAUFolderInfos)

            'Ouverture du ou des fichiers de travail
            'AU1x1301 - Ouvrir Excel (feuille vide)
            owkAUWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(IO.Path.Combine(ofoAUFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activate makes the copy the ActiveWorkbook, which InitComplete reads without any
            ' other lookup. The order Open, then Activate, is what links the two phases.
            owkAUWorkBook.Activate()
            If Not owkAUWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Ouverture des fichiers "Infos Jalralor"
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
            'Ouverture des fichiers "Infos Jalralor"

        Catch ex As Exceptions.WindowsApplicationException
            ' Rethrown unchanged so the helper's error number survives; other exceptions get
            ' Init_Error.
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            oEx.ErrorNumber = CType(enuExceptionNumber.AU4x5202_Init_Error, Integer)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' Only the local references are cleared here; the workbook opened above stays open in
            ' Excel for the user to work in.
            owkAUWorkBook = Nothing
            ofiAUFileInfos = Nothing
            ofoAUFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only when copying, opening and FinalTasks all succeeded; the base Init then sets
        ' the state returned.
        Return MyBase.Init()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' N.A.
    ''' </summary>
    ''' <returns>
    ''' N.A.
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' Declared outside both Try blocks so the outer Finally can clear it whatever the inner
        ' block does.
        Dim oAUActiveWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            ' The inner Try wraps errors with InitComplete_Error, while the outer Finally releases
            ' the workbook reference on every path.
            Try
                ' Relies on Init having activated the copied workbook; if the user switched
                ' workbooks in between, the comments would go elsewhere.
                oAUActiveWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

                'Remplissage de colonnes avec "Consigne" si nécessaire
                Dim oAUCol(,) As Object = New Object(4, 1) {{1, "L11"}, {1, "E13"}, {2, "D11"}, {3, "D11"}, {4, "D11"}}
                ' oAUCol is a 5 by 2 array, with each row holding a sheet number and a cell.
                ' Comments go to L11 and E13 on sheet 1, and to D11 on sheets 2, 3 and 4. These
                ' are the same five cells that PreTest checks with IsCommentOK.
                My.Component.InitComplete.CreateComment(Resources, oAUActiveWorkbook, oAUCol)

                'Mise en place du curseur sur la première cellule
                Dim oAUCurseur(,) As Object = New Object(3, 1) {{4, "A1"}, {3, "A1"}, {2, "A1"}, {1, "A1"}}
                ' oAUCurseur has four rows that list sheets 4 down to 1, each with A1, so sheet 1
                ' is the last row handled. PreTest later requires sheet 1 to be the active sheet.
                My.Component.InitComplete.ActiveCell(Resources, oAUActiveWorkbook, oAUCurseur)

                '_AU7x3401 -Enregistrer le document 
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
                '_AU7x3401

            Catch ex As Exceptions.WindowsApplicationException
                ' Rethrown unchanged; other exceptions are wrapped with InitComplete_Error before
                ' the workbook is saved or not.
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw
            Catch Ex As Exception
                Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
                oEx.ErrorNumber = CType(enuExceptionNumber.AU4x5202_InitComplete_Error, Integer)
                Trace.TraceError("Error : " & oEx.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw oEx
            End Try
        Finally
            ' Drops the local reference only; the workbook stays open.
            oAUActiveWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' The state returned comes from the base InitComplete once comments, cursor and save have
        ' succeeded.
        Return MyBase.InitComplete()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' N.A
    ''' </summary>
    ''' <returns>
    ''' N.A
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim iostReadState As AssignedUnit.ReadyState
        ' Starts as Nothing and is passed to GetWorkBook, then to each workbook check that
        ' follows.
        Dim oAUWokBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' Checks run in a fixed order and stop at the first non-Ok state, so that order decides
        ' which problem the user hears about first. The order is: front page, edit mode, workbook
        ' path, hidden workbook, active workbook, sheet count, sheet names, active sheet, then the
        ' five comments.
        Try
            'Test : bon fichier est actif 

            '_AU7x3001 - Tester la page de garde du dossier
            iostReadState = My.Component.PreTest.CommonTasks(Resources)
            ' The front-page check comes first; its failure skips activating the application.
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If
            '_AU7x3001

            '_AU4x2001: Test si l'application est activé
            My.Component.ApplicationManager.Activate()
            '_AU4x2001

            '_AU4x3301
            iostReadState = My.Component.PreTest.IsInEditMode(Resources)
            ' Edit mode is checked after the application is activated, and before any workbook is
            ' touched.
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If
            '_AU4x3301

            '_AU4x3001 - Tester le dossier de travail   
            iostReadState = My.Component.PreTest.GetWorkBook(Resources, oAUWokBook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path joins the destination folder and File_DestinationName_1, the name Init gave
            ' the copy, so only that copy passes.
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If
            '_AU4x3001
            '_AU4x3101
            iostReadState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If
            '_AU4x3101
            '_AU4x3401
            iostReadState = My.Component.PreTest.IsWorkBookActive(Resources, oAUWokBook)
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If
            '_AU4x3401
            '_AU4x3501
            iostReadState = My.Component.PreTest.IsSheetNumberOK(Resources, oAUWokBook)
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If
            '_AU4x3501
            '_AU4x3601 - Tester la croissance des feuillets
            iostReadState = My.Component.PreTest.IsSheetsNameOK(Resources, oAUWokBook)
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If
            '_AU4x3601


            '_AU4x3701 - Tester si la feuille en cours est la feuille numéro 1
            iostReadState = My.Component.PreTest.IsSheetActive(Resources, CType(oAUWokBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If
            '_AU4x3701

            'AU4x9101 Tester si la consigne est tapée
            iostReadState = My.Component.PreTest.IsCommentOK(Resources, oAUWokBook, 1, "E13")
            ' The five IsCommentOK calls cover the five cells InitComplete filled: E13 and L11 on
            ' sheet 1, then D11 on sheets 2, 3 and 4.
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If
            'AU4x9101 Tester si la consigne est tapée
            iostReadState = My.Component.PreTest.IsCommentOK(Resources, oAUWokBook, 1, "L11")
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If

            iostReadState = My.Component.PreTest.IsCommentOK(Resources, oAUWokBook, 2, "D11")
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If
            iostReadState = My.Component.PreTest.IsCommentOK(Resources, oAUWokBook, 3, "D11")
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If
            iostReadState = My.Component.PreTest.IsCommentOK(Resources, oAUWokBook, 4, "D11")
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostReadState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            ' Rethrown unchanged; any other exception is wrapped with PreTest_Error.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch Ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)
            oEx.ErrorNumber = CType(enuExceptionNumber.AU4x5202_PreTest_Error, Integer)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            ' Clears only the local reference; the workbook stays open for Test.
            oAUWokBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all eleven checks gave Ok; the base PreTest then sets the returned
        ' state.
        Return MyBase.PreTest()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' N.A
    ''' </summary>
    ''' <param name="result">
    ''' Cette propriété représente le résultat du test de l’unité affectée. Celui-ci est transmis en retour à l’application MédiaPlus-Client.
    ''' </param>
    ''' <returns>
    ''' N.A.
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oExcelSheet1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oActiveSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim iHwndListBeforeClick As List(Of IntPtr)
        Dim iHwndListDialogBox As List(Of IntPtr)
        ' Window-handle helper used to list, read, write and close the Find and Replace dialog.
        Dim oDialogBox As New Tools.DialogBox
        ' Records whether a matching dialog was already open before the test, so the test closes
        ' only a window it opened itself.
        Dim bWindowInit As Boolean = False

        ' A fresh result replaces whatever the caller passed in. Score and Message are set only on
        ' the paths below, so an exception leaves them unset.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            oExcelSheet1 = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            oActiveSheet = CType(oWorkBook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)

            ' Window handles matching the Var_BddFindReplace resource are listed before the dialog
            ' is opened. An empty list means the user had none open.
            iHwndListBeforeClick = oDialogBox.getHwndWindowList(pioResources.GetStringValue("Var_BddFindReplace"))

            If iHwndListBeforeClick.Count = 0 Then
                bWindowInit = False
            Else
                bWindowInit = True

            End If

            ' Opens Excel's Find dialog, then lists matching windows again so its handle is known.
            ' An empty list would make index 0 below throw, which ends in Test_Error.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FindDialogExcel")
            iHwndListDialogBox = oDialogBox.getHwndWindowList(Resources.GetStringValue("Var_BddFindReplace"))

            ' The user's text in the dialog is kept so it can be written back after the search
            ' below. Both branches of the inner Try restore it.
            sFindText = oDialogBox.GetTextObject(iHwndListDialogBox(0))
            Try
                ' Sheet 1 is activated so ActiveCell lies on it; Find uses that cell as its After
                ' argument. Find searches A1:Z100 for Var_FindText in formulas, by partial match
                ' and by rows. When nothing matches it returns Nothing, and Activate on Nothing
                ' throws, which sends control to the inner catch.
                oExcelSheet1.Activate()
                'On lance la recherche avec le texte à rechercher
                oExcelSheet1.Range("A1:Z100").Find(Resources.GetStringValue("Var_FindText"), My.Component.ApplicationManager.Application.ActiveCell, Microsoft.Office.Interop.Excel.XlFindLookIn.xlFormulas, Microsoft.Office.Interop.Excel.XlLookAt.xlPart, Microsoft.Office.Interop.Excel.XlSearchOrder.xlByRows, Microsoft.Office.Interop.Excel.XlSearchDirection.xlNext, False, , False).Activate()
                ' Puts back the sheet that was active when Test started.
                oActiveSheet.Activate()
                'On reinitialise le texte de la recherche
                oDialogBox.SetTextObject(iHwndListDialogBox(0), New System.Text.StringBuilder(sFindText))

                ' The dialog is closed only if it was not open before the test, so a dialog the
                ' user opened stays on screen.
                If bWindowInit = False Then
                    oDialogBox.closeWindow(iHwndListDialogBox)
                    'Incrémentation du Score à 0 ' Incrémentation du Score à 0 ' Affichage d'un message d'erreur certaines cellules contiennent des erreurs '
                End If
                ' Score 0 here means the search text is still present somewhere in A1:Z100 of
                ' sheet 1.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As Exception
                ' This is reached whenever the inner block throws, normally because no cell
                ' still holds the search text. A replacement with empty text also leaves no
                ' match, so a blank B9 or G8 turns this path into a failure with score 0.
                'On reinitialise le texte de la recherche
                oDialogBox.SetTextObject(iHwndListDialogBox(0), New System.Text.StringBuilder(sFindText))
                ' With no match left, a blank B9 or G8 still gives score 0. For example, if B9
                ' holds text and G8 holds only spaces, EmptyReplace returns True.
                If EmptyReplace(oExcelSheet1) Then

                    oActiveSheet.Activate()
                    'Incrémentation du Score à 0 ' Incrémentation du Score à 0 ' Affichage d'un message d'erreur certaines cellules contiennent des erreurs '
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    If bWindowInit = False Then
                        oDialogBox.closeWindow(iHwndListDialogBox)

                    End If
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

                ' When both cells hold text, control leaves the catch and falls through to the
                ' success steps below.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test")


            End Try
            ' Reached only when the search found nothing and EmptyReplace returned False. The
            ' active sheet is restored and the dialog is closed under the same rule as above.
            oActiveSheet.Activate()
            If bWindowInit = False Then
                oDialogBox.closeWindow(iHwndListDialogBox)

            End If
            'Incrémentation du Score à 100 ' Incrémentation du Score à 100 
            result.Score = 100
            ' Score 100 comes with the HtmlWellDone message; the state is returned after the
            ' Finally.
            result.Message = Resources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            ' This also catches the wrapped exception that EmptyReplace raises, which passes
            ' through unchanged.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Ex)
            oEx.ErrorNumber = CType(enuExceptionNumber.AU4x5202_Test_Error, Integer)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx

        Finally
            ' Only sheet and workbook references are cleared here; the dialog is not closed on an
            ' exception path.
            oWorkBook = Nothing
            oExcelSheet1 = Nothing
            oActiveSheet = Nothing
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The ready state is Ok on the success path; the grade itself travels back through result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' N.A
    ''' </summary>
    ''' <returns>
    ''' N.A
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'VERIFICATION LORS DU PASSAGE ERROR OK
            'Permet de vérifié que l'utilisateur n'a pas quittter son document

            'AU7x3301 Tester si les fichiers de travail sont  fermés
            Dim iostReadState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' CommonTasks is the first gate: any non-Ok state ends the phase before the working
            ' file is closed or the user parameters are restored.
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' With None, the files in the Jalralor folders are closed before the
                ' state is returned. If that close fails, its own state is returned in place
                ' of the original one.
                If iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oResultWithError As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not oResultWithError.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oResultWithError
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iostReadState
            End If
            'AU7x3301


            'AU4x3301
            iostReadState = My.Component.PreTest.IsInEditMode(Resources)
            ' The same edit-mode check as in PreTest is run again before any file is closed.
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iostReadState
            End If
            'AU4x3301

            'AU4x9501 fermer le document sauf Windows et info Jalralor
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'AU4x9501 fermer le document sauf Windows et info Jalralor

            '_AU7x5202
            iostReadState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The working file is closed first, without its result being checked. If
            ' CloseOtherFiles then fails, RestoreParamUser and the final close below are skipped.
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iostReadState
            End If
            '_AU7x5202


            'restauration des parametres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, Me.pioUserParameters)

            '_AU7x5102
            iostReadState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Runs after the parameters are restored, as the last close of files in the Jalralor
            ' folders; a failure here is returned as it stands.
            If Not iostReadState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iostReadState
            End If
            'AU7x5102


        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch Ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex)
            oEx.ErrorNumber = CType(enuExceptionNumber.AU4x5202_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close step gave Ok; the base TestComplete then sets the returned
        ' state.
        Return MyBase.TestComplete()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' N.A.
    ''' </summary>
    ''' <returns>
    ''' N.A.
    ''' </returns>
    ''' ----------------------------------------------------------------------------
    Private Function EmptyReplace(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        ' Returns True when B9 or G8 of the given sheet shows blank text after trimming. For
        ' example, B9 set to "  " trims to empty and returns True. With B9 "x" and G8 "y", both
        ' tests fail and False is returned.
        TraceHelp.DebutTrace(Me.GetType.ToString, "EmptyReplace")
        Try


            'Test Remplace Tout
            If oSheet.Range("B9").Text.ToString.Trim = "" Then
                TraceHelp.FinTrace(Me.GetType.ToString, "EmptyReplace", "true")
                Return True
            End If


            ' Checked only when B9 has visible text, so either blank cell alone is enough for
            ' True.
            If oSheet.Range("G8").Text.ToString.Trim = "" Then
                TraceHelp.FinTrace(Me.GetType.ToString, "EmptyReplace", "true")
                Return True
            End If
            'Test Remplace Tout
        Catch ex As Exceptions.WindowsApplicationException
            ' Rethrown unchanged; other exceptions are wrapped with EmptyReplace_Error and reach
            ' Test's outer handlers.
            TraceHelp.FinTrace(Me.GetType.ToString, "EmptyReplace")
            Throw
        Catch Ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " & Me.GetType.ToString, Ex)
            oEx.ErrorNumber = CType(enuExceptionNumber.AU4x5202_EmptyReplace_Error, Integer)
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "EmptyReplace")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "EmptyReplace", "False")
        ' False means both B9 and G8 show non-blank text, which lets Test award score 100.
        Return False
    End Function

#End Region

End Class
