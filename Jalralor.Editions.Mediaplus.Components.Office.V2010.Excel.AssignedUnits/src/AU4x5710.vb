' Runs one Excel exercise through the plugin lifecycle. PreInit checks the host application and
' saves the user's Excel settings. Init copies a workbook into a working folder and opens it, and
' InitComplete asks for a comment at L20 and the active cell H4. PreTest checks the workbook's
' state, and Test grades the formula typed in H4 of sheet 1. TestComplete closes files and
' restores the saved settings, which reach it through pioUserParameters, so PreInit must have
' succeeded first. Each phase lets WindowsApplicationException pass unchanged and wraps any other
' exception with the phase's own error number.
Imports System.IO

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component

Imports ExcelInterop = Microsoft.Office.Interop.Excel


''' <summary>
''' Gestion de l'UAE 4x5710.
''' </summary>
Friend Class AU4x5710
	Inherits AssignedUnitModel

#Region "Variables internes"

       ''' <summary>
       ''' Excel settings captured by PreInit and handed back to RestoreParamUser in TestComplete.
       ''' It stays Nothing if PreInit returned early or never ran.
       ''' </summary>
       Private pioUserParameters As UserParameters

#End Region

#Region "Enumerations"

       ''' <summary>
       ''' Six consecutive codes, one per lifecycle phase. Each catch block assigns its code to
       ''' ErrorNumber when it wraps an exception that is not already a WindowsApplicationException.
       ''' </summary>
       Private Enum enuExceptionNumber As Integer
           AU4x5710_PreInit_Error = 2180224
           AU4x5710_Init_Error = 2180225
           AU4x5710_InitComplete_Error = 2180226
           AU4x5710_PreTest_Error = 2180227
           AU4x5710_Test_Error = 2180228
           AU4x5710_TestComplete_Error = 2180229
       End Enum

#End Region

#Region "Propriétés"

       ''' <summary>
	''' Guid de la classe.
       ''' </summary>
	''' <returns>Guid de la classe</returns>
       Public Overrides ReadOnly Property Guid() As System.Guid
           Get

           End Get
       End Property

       ''' <summary>
       ''' Classe Paths.
       ''' </summary>
       Protected Shadows Property Paths() As Paths
           Get
               ' Narrows the inherited pioPaths to this assembly's Paths type. CType throws
               ' InvalidCastException if the field holds an incompatible object.
               Return CType(Me.pioPaths, Paths)
           End Get
           Set(ByVal Value As Paths)
               ' Writes through to the inherited field, so the base class sees the same Paths
               ' instance.
               Me.pioPaths = Value
           End Set
       End Property

#End Region
#Region "Méthodes publiques"

       ''' <summary>
       ''' PréInitialisation de la classe
       ''' </summary>
       Public Overrides Function [PreInit]() As Client.Plugin.Base.AssignedUnit.ReadyState

           Dim ready As Client.Plugin.Base.AssignedUnit.ReadyState

           ' Every exit below calls TraceHelp.FinTrace with the same method name, so each trace
           ' start is closed whether the method returns early, succeeds or throws.
           TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
           Try

               ' A non-Ok state stops the phase before CommonTasks and SaveParamUser run, which
               ' leaves pioUserParameters unset for TestComplete.
               ready = My.Component.PreInit.IsValidApplication(Resources)
               If (ready.ReadyState) <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return ready
               End If

               ' Effectue les tâches de pré-initialisation propres à chaque UAE
               My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

               ' Sauvegarder des paramètres Excel
               Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

           Catch ex As WindowsApplicationException
               ' An exception that is already a WindowsApplicationException is rethrown as is,
               ' keeping its own ErrorNumber rather than being wrapped a second time.
               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw

           Catch ex As Exception
               ' Any other failure is wrapped with the class name and the original exception as
               ' inner exception, logged through Trace.TraceError, then thrown.
               Dim lobjEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

               lobjEx.ErrorNumber = enuExceptionNumber.AU4x5710_PreInit_Error

               System.Diagnostics.Trace.TraceError("Error : " & lobjEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw lobjEx
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

           ' The base result is returned only after this class's own work has succeeded.
           Return MyBase.PreInit()
       End Function

       ''' <summary>
       ''' Initialisation de la classe
       ''' </summary>
       Public Overrides Function [Init]() As Client.Plugin.Base.AssignedUnit.ReadyState

           Dim objWkb As ExcelInterop.Workbook = Nothing
           Dim ioFolderInfos As Client.Plugin.Base.Component.FolderInfos
           Dim ioFileInfos As Client.Plugin.Base.Component.FileInfos
           Dim sWorkbook As String

           TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

           Try

               ' copie picto dans repertoire perso
               ioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
               ' Copies File_SourceName_1 from the source folder into the folder given by
               ' Paths.Item(Resources), renamed to File_DestinationName_1. PreTest later looks for
               ' the workbook at that same destination path.
               ioFolderInfos.SourceFolder = Paths.SourceFilePath
               ioFolderInfos.DestinationFolder = Paths.Item(Resources)
               ioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
               ioFolderInfos.FileInfosList.Add(ioFileInfos)
               Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

               ' Ouverture du fichier Excel : importe picto
               sWorkbook = Path.GetFullPath(Path.Combine(ioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))

               ' Opens the copy, not the source file, so the learner's edits never touch the
               ' original.
               objWkb = My.Component.ApplicationManager.Application.Workbooks.Open(sWorkbook)

               ' Indispensable pour travailler sur le doc
               objWkb.Activate()

               ' On s'assure que la fenêtre de travail est maximisée
               If objWkb IsNot Nothing Then
                   ' Maximises whichever window Excel reports as active; the Activate call just
                   ' above makes that the opened workbook's window.
                   My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
               End If

               ' Effectue les tâches d'initialisation propres à chaque UAE
               My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

           Catch ex As WindowsApplicationException
               ' The error handling follows the same pattern as PreInit, with the Init error code.
               TraceHelp.FinTrace(Me.GetType.ToString, "Init")
               Throw

           Catch ex As Exception
               Dim lobjEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

               lobjEx.ErrorNumber = enuExceptionNumber.AU4x5710_Init_Error

               System.Diagnostics.Trace.TraceError("Error : " & lobjEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "Init")
               Throw lobjEx

           Finally
               ' The Finally only drops the local references. It does not close the workbook,
               ' which stays open for the later phases.
               objWkb = Nothing
               ioFileInfos = Nothing
               ioFolderInfos = Nothing
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "Init")

           Return MyBase.Init()

       End Function

       ''' <summary>
       ''' InitComplete de la classe
       ''' </summary>
       Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

           Dim objWkb As ExcelInterop.Workbook = Nothing

           TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
           Try
               ' The pair 1 and "L20" matches the arguments PreTest passes to IsCommentOK, so the
               ' comment requested here is the one checked there.
               Dim arrCommentaire(,) As Object = New Object(,) _
                                                                {
                                                                    {1, "L20"}
                                                                }

               ' H4 is the cell that PreTest validates with IsValidCell and that Test reads the
               ' formula from.
               Dim arrCell(,) As Object = New Object(,) _
                                          {
                                              {1, "H4"}
                                          }

               objWkb = My.Component.ApplicationManager.Application.ActiveWorkbook

               My.Component.InitComplete.CreateComment(Resources, objWkb, arrCommentaire)
               My.Component.InitComplete.ActiveCell(Resources, objWkb, arrCell)
               ' Saves the active workbook once the comment and cell selection are applied.
               My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw

           Catch ex As Exception
               Dim lobjEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

               lobjEx.ErrorNumber = enuExceptionNumber.AU4x5710_InitComplete_Error

               System.Diagnostics.Trace.TraceError("Error : " & lobjEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw lobjEx

           Finally
               objWkb = Nothing
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

           Return MyBase.InitComplete()
       End Function

       ''' <summary>
       ''' PréTest de la classe
       ''' </summary>
       Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
           ' objWkb starts as Nothing and is given to GetWorkBook below. The later checks receive
           ' whatever it holds after that call.
           Dim objWkb As ExcelInterop.Workbook = Nothing
           Dim ready As Client.Plugin.Base.AssignedUnit.ReadyState

           TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

           Try
               ' The checks run in a fixed order, and the first state that is not Ok is returned
               ' at once, so the later checks only run when all earlier ones passed.
               ready = My.Component.PreTest.CommonTasks(Resources)

               If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

               ' Brings the Excel application forward before the edit-mode check and the workbook
               ' checks.
               My.Component.ApplicationManager.Activate()

               ready = My.Component.PreTest.IsInEditMode(Resources)
               If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

               ' Récuperation de l'objet Workbook
               ready = My.Component.PreTest.GetWorkBook(Resources, objWkb, Path.GetFullPath(Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
               ' The path is built the same way Init built its destination, Paths.Item(Resources)
               ' combined with File_DestinationName_1, so this targets the copied workbook.
               If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

               ' Vérifie que le fichier modèle est caché
               ready = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
               ' This check receives only the file name, not objWkb.
               If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

               ' Vérifie que le bon workbook est actif
               ready = My.Component.PreTest.IsWorkBookActive(Resources, objWkb)
               If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

               ' Vérifie que le classeur contient le nombre de feuille attendu
               ready = My.Component.PreTest.IsSheetNumberOK(Resources, objWkb)
               If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

               ' Verifie que les feuilles ont le nom attendu
               ready = My.Component.PreTest.IsSheetsNameOK(Resources, objWkb)
               If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

               ' The same sheet 1 and cell H4 that InitComplete selected and that Test grades.
               Dim arrCell(,) As Object = New Object(,) _
                                          {
                                              {1, "H4"}
                                          }

               ' Vérifie que la cellule traitée contient un certain type d'élément
               ready = My.Component.PreTest.IsValidCell(Resources, objWkb, arrCell)
               If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

               ' Verifier qu'il y a un commentaire dans la cellules
               ready = My.Component.PreTest.IsCommentOK(Resources, objWkb, 1, "L20")
               ' Sheet 1 and L20 mirror the comment created in InitComplete.
               If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return ready
               End If

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw

           Catch ex As Exception
               Dim lobjEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

               lobjEx.ErrorNumber = enuExceptionNumber.AU4x5710_PreTest_Error

               System.Diagnostics.Trace.TraceError("Error : " & lobjEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw lobjEx

           Finally
               objWkb = Nothing
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

           ' All checks passed, so the base class decides the final state.
           Return MyBase.PreTest()
       End Function

       ''' <summary>
       ''' Test de la classe
       ''' </summary>
       ''' <param name="result">Résultat du test de la classe</param>
       Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

           ' Test grades the formula in H4 on sheet 1 by comparing fixed-length slices of its text
           ' with strings from Resources. The first failing check sets Score to 0, sets the
           ' matching Html_Response message and returns Ok. Only a formula that passes every check
           ' scores 100.
           Dim objWkb As ExcelInterop.Workbook = Nothing
           Dim objFeuil As ExcelInterop.Worksheet = Nothing
           Dim objRa As ExcelInterop.Range = Nothing

           Dim objTestModule As Tools.Common = Nothing

           Dim sCellule As String = ""
           Dim lngCptFuncName As Integer = 0
           ' Offset applied in front of the function name: 5 when the formula starts with
           ' Var_AbsCondition, otherwise 1.
           Dim lngCptAbsoluteRef As Integer

           ' result is replaced on every call, so the caller always receives a fresh object
           ' through the ByRef parameter.
           objTestModule = New Tools.Common
           ' The workbook and sheet lookups below run before DebutTrace and outside the Try, so a
           ' failure there is not wrapped with the Test error number.
           result = New Client.Plugin.Interfaces.AssignedUnit.Result
           ' Assigne le classeur
           objWkb = My.Component.ApplicationManager.Application.ActiveWorkbook
           ' Assigner la feuille
           objFeuil = CType(objWkb.Sheets(1), ExcelInterop.Worksheet)

           TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

           ' Each graded failure returns the Ok state with a zero score. A wrong answer is a
           ' result, not a processing error.
           Try
               ' cellule ou il faut frapper la formule
               objRa = objFeuil.Range("H4")
               ' test sur la saisie de la formule
               If Not Convert.ToBoolean(objRa.HasFormula) Then
                   ' il n'y a pas de formule
                   result.Score = 0
                   result.Message = Resources.GetStringValue("Html_Response_B")
                   TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                   ' A cell with a plain value rather than a formula gets Html_Response_B.
                   Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
               Else

                   ' suppression des caractères + de la formule
                   sCellule = objRa.Formula.ToString.Replace("+", "")

                   ' Si Alt + entrée est utilisé plutot qu'entrée, $ ne s'affiche pas et TESTFORMULE(...) apparait au lieu de $TESTFORMULE(...)
                   If sCellule.IndexOf(Resources.GetStringValue("Var_FunctionName")) <> -1 Then
                       ' When both function-name variants occur, the second check runs last and
                       ' its length wins. When neither occurs, the count stays 0 and the answer is
                       ' rejected below.
                       lngCptFuncName = Resources.GetStringValue("Var_FunctionName").Length()
                   End If
                   If sCellule.IndexOf(Resources.GetStringValue("Var_FunctionName1")) <> -1 Then
                       lngCptFuncName = Resources.GetStringValue("Var_FunctionName1").Length()
                   End If

                   ' The prefix test decides where the function name starts. Example: a
                   ' 6-character function name without the prefix gives slices at indexes 8 (2
                   ' chars), 10 (4 chars) and 14 (3 chars); with the prefix they move to 12, 14
                   ' and 18.
                   If sCellule.StartsWith(Resources.GetStringValue("Var_AbsCondition")) Then
                       lngCptAbsoluteRef = 5
                   Else
                       lngCptAbsoluteRef = 1
                   End If

                   ' Test de la présence de la fonction
                   If lngCptFuncName = 0 Then
                       ' No recognised function name in the formula gives Html_Response_D.
                       result.Score = 0
                       result.Message = Resources.GetStringValue("Html_Response_D")
                       TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                       Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                   Else

                       ' This is the first slice, 2 characters starting one position after the
                       ' function name. A formula too short for any Substring call throws
                       ' ArgumentOutOfRangeException, which the generic catch wraps with the Test
                       ' error code.
                       If sCellule.Substring(lngCptAbsoluteRef + lngCptFuncName + 1, 2) <> Resources.GetStringValue("Var_FirstCondition1") Then
                           result.Score = 0
                           result.Message = Resources.GetStringValue("Html_Response_E")
                           TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                           Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                       Else
                           ' The next 4 characters must equal Var_FirstCondition2 after it passes
                           ' through convertListSeparator.
                           If sCellule.Substring(lngCptAbsoluteRef + lngCptFuncName + 3, 4) <> objTestModule.convertListSeparator(Resources.GetStringValue("Var_FirstCondition2")) Then
                               result.Score = 0
                               result.Message = Resources.GetStringValue("Html_Response_F")
                               TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                               Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                           Else
                               ' The 3 characters after that are compared with
                               ' Var_SecondCondition, processed the same way.
                               If sCellule.Substring(lngCptAbsoluteRef + lngCptFuncName + 7, 3) <> objTestModule.convertListSeparator(Resources.GetStringValue("Var_SecondCondition")) Then
                                   result.Score = 0
                                   result.Message = Resources.GetStringValue("Html_Response_G")
                                   TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                                   Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                               Else
                                   ' The expected ending depends on the prefix:
                                   ' Var_ThirdCondition1 with it, Var_ThirdCondition2 without.
                                   ' Both failures report Html_Response_H.
                                   If sCellule.StartsWith(Resources.GetStringValue("Var_AbsCondition")) Then
                                       If Not sCellule.EndsWith(objTestModule.convertListSeparator(Resources.GetStringValue("Var_ThirdCondition1"))) Then
                                           result.Score = 0
                                           result.Message = Resources.GetStringValue("Html_Response_H")
                                           TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                                           Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                                       End If
                                   Else
                                       If Not sCellule.EndsWith(objTestModule.convertListSeparator(Resources.GetStringValue("Var_ThirdCondition2"))) Then
                                           result.Score = 0
                                           result.Message = Resources.GetStringValue("Html_Response_H")
                                           TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                                           Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                                       End If
                                   End If
                                   ' Even with a correct structure and ending, a formula without
                                   ' the Var_AbsCondition prefix is rejected with Html_Response_C.
                                   ' Because of the order, a missing prefix combined with a wrong
                                   ' ending reports H rather than C.
                                   If Not sCellule.StartsWith(Resources.GetStringValue("Var_AbsCondition")) Then
                                       result.Score = 0
                                       result.Message = Resources.GetStringValue("Html_Response_C")
                                       TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                                       Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                                   End If
                                   ' Reached only when the prefix, function name, all three slices
                                   ' and the ending all match.
                                   result.Score = 100
                                   result.Message = Me.Resources.HtmlWellDone
                               End If
                           End If
                       End If
                   End If
               End If

           Catch ex As WindowsApplicationException
               TraceHelp.FinTrace(Me.GetType.ToString, "Test")
               Throw

           Catch ex As Exception
               Dim lobjEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

               lobjEx.ErrorNumber = enuExceptionNumber.AU4x5710_Test_Error

               System.Diagnostics.Trace.TraceError("Error : " & lobjEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "Test")
               Throw lobjEx

           Finally
               objWkb = Nothing
               objFeuil = Nothing
               objRa = Nothing
               ' The Finally only clears references. The workbook stays open for TestComplete.
               objTestModule = Nothing
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

           ' Returns Ok whether the score is 0 or 100; the grade travels in result.
           Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
       End Function

       ''' <summary>
       ''' TestComplete de la classe 
       ''' </summary>
       Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

           TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

           Try
               Dim ioREady As Client.Plugin.Base.AssignedUnit.ReadyState

               ' Effectue les tâches TestComplete communes à tous les UAE
               ioREady = My.Component.TestComplete.CommonTasks(Resources)
               If ioREady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   If ioREady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                       Dim ioCloseReady As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                       If ioCloseReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                           Return ioCloseReady
                       End If
                   End If
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return ioREady
               End If

               ' The edit-mode check is reused from PreTest so that no file is closed while Excel
               ' is still editing.
               ioREady = My.Component.PreTest.IsInEditMode(Resources)
               If ioREady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return ioREady
               End If

               ' Ferme le fichier de travail
               My.Component.TestComplete.CloseWorkingFile(Resources, 1)

               ' Agir sur le document modèle du dossier personnel (ON)
               ioREady = My.Component.TestComplete.CloseOtherFiles(Resources)
               If ioREady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return ioREady
               End If

               ' restore les paramètres d'Excel
               My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

               ' This final sweep closes anything still open in the working and template folders.
               ioREady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
               If ioREady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return ioREady
               End If

           Catch ex As WindowsApplicationException
               ' Same error handling as the other phases, with the TestComplete error code. This
               ' method has no Finally because it holds no Excel references.
               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw

           Catch ex As Exception
               Dim lobjEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

               lobjEx.ErrorNumber = enuExceptionNumber.AU4x5710_TestComplete_Error

               System.Diagnostics.Trace.TraceError("Error : " & lobjEx.ToString)
               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw lobjEx
           End Try

           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

           ' All closing steps succeeded, so the base class supplies the final state.
           Return MyBase.TestComplete()
       End Function

#End Region

   End Class
