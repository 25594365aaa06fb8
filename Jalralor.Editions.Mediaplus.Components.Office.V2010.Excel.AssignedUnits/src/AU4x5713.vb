' Runs one Excel exercise through six phases, each returning a ready state. PreInit runs the
' application and solver-plugin checks and saves user parameters. Init copies the exercise
' workbook and opens the copy maximised. InitComplete adds a comment at H12, selects A1 and saves.
' PreTest looks for the solver window under five localized titles and checks the workbook, Test
' scores the cells, and TestComplete closes files and restores parameters. Fields carry state
' between phases: pioUserParameters from PreInit to TestComplete, and bWindowOpen and pioDialog
' from PreTest to Test.
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports System.Collections.Generic
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' Test relies on PreTest having run earlier on the same instance, because bWindowOpen and
''' pioDialog.solverParam are only filled there.
''' </summary>
Friend Class AU4x5713
   Inherits AssignedUnitModel

#Region "Declarations"

   ''' <summary>
   ''' Filled by SaveParamUser near the end of PreInit and handed back to RestoreParamUser in
   ''' TestComplete; it stays Nothing if PreInit returned before reaching that call.
   ''' </summary>
   Private pioUserParameters As UserParameters

   ''' <summary>
   ''' Holds the result of the last GetSolverInfo call in PreTest's loop, so it ends False unless
   ''' one of the five titles matched; Test then gives score 0 with Html_Response_A without reading
   ''' any cell.
   ''' </summary>
   Private bWindowOpen As Boolean = False
   Private sTextResult As String

   ''' <summary>
   ''' This initial instance is replaced at the start of PreTest and of TestComplete, and the field
   ''' is set to Nothing at the end of TestComplete.
   ''' </summary>
   Private pioDialog As New AccessibleDialog(Resources)
   ''' <summary>
   ''' Used by PreTest and TestComplete; Test declares a local with the same name that hides this
   ''' field inside that method.
   ''' </summary>
   Private pioCommon As New Tools.Common

   ''' <summary>
   ''' One error number per phase, in phase order from PreInit to TestComplete; only exceptions that
   ''' are not already WindowsApplicationException receive one of these.
   ''' </summary>
   Private Enum enuExceptionNumber
      AU4x5713_PreInit_Error = 2180255
      AU4x5713_Init_Error = 2180256
      AU4x5713_InitComplete_Error = 2180257
      AU4x5713_PreTest_Error = 2180258
      AU4x5713_Test_Error = 2180259
      AU4x5713_TestComplete_Error = 2180260
   End Enum

#End Region

   Public Overrides ReadOnly Property Guid As System.Guid
      Get
         ' Nothing converted to the Guid structure gives its default value, Guid.Empty.
         Return Nothing
      End Get
   End Property


   ''' <summary>
   ''' Shadows hides the base member of the same name; the getter casts the inherited pioPaths, so
   ''' pioPaths must hold a Component.Paths or CType throws InvalidCastException. Paths(Resources)
   ''' elsewhere is the destination folder for the working copy.
   ''' </summary>
   Protected Shadows Property Paths As Component.Paths
      Set(ByVal value As Component.Paths)
         pioPaths = value
      End Set
      Get
         Return CType(pioPaths, Component.Paths)
      End Get
   End Property

#Region "PreInit"

   Public Overrides Function PreInit() As AssignedUnit.ReadyState

      TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")
      Try
         Dim pioReadyState As AssignedUnit.ReadyState

         'Vérification de la validité de l'application pour la classe
         pioReadyState = My.Component.PreInit.IsValidApplication(Resources)
         ' A non-Ok result is returned as is, so CommonTasks and the later steps are skipped.
         If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Return pioReadyState
         End If

         'Taches communes de preinit
         My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

         'Verification de la présence du plugin solver dans jalralor
         pioReadyState = My.Component.PreInit.HasSolverPlugin(Resources)
         ' Same early exit for the solver check; pioUserParameters is then left unset.
         If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
            Return pioReadyState
         End If
         'Sauvegarde parametrage user
         pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

      Catch ex As WindowsApplicationException
         ' Rethrown unchanged so the error number set by the lower layer is kept rather than
         ' replaced with AU4x5713_PreInit_Error.
         Throw
      Catch ex As Exception
         Dim pioComposantEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.[GetType]().ToString(), ex)
         pioComposantEx.ErrorNumber = CType(enuExceptionNumber.AU4x5713_PreInit_Error, Integer)
         Trace.TraceError("Error : " + pioComposantEx.ToString())
         TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
         Throw pioComposantEx
      End Try
      TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
      ' Reached only after both checks returned Ok; the base PreInit supplies the final state.
      Return MyBase.PreInit()

   End Function

#End Region

#Region "Init"

   Public Overrides Function Init() As AssignedUnit.ReadyState

      Dim pioBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
      Dim pioFolderInfosCopy As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
      Dim pioSourceDestFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

      TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Init")
      Try

         pioFolderInfosCopy = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
         ' Source is the user's source path and destination is Paths(Resources); PreTest later
         ' rebuilds the same destination path to find the workbook.
         pioFolderInfosCopy.SourceFolder = Paths.SourceFilePath
         pioFolderInfosCopy.DestinationFolder = Paths(Resources)
         pioSourceDestFileInfos = _
              New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
                 Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

         ' One source/destination name pair, both read from resources; File_DestinationName_1 is
         ' reused to open the copy here and to locate it in PreTest.
         pioFolderInfosCopy.FileInfosList.Add(pioSourceDestFileInfos)
         'Copie du fichier originale du source à la destination
         Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfosCopy)

         ' Opens the copied file, not the source, so the exercise never touches the original;
         ' GetFullPath normalises the combined folder and name.
         pioBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfosCopy.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
         pioBook.Activate()
         If pioBook IsNot Nothing Then
             My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
         End If

         'On applique les paramètres spécifiques utilisateur 
         My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
         Throw
      Catch ex As Exception
         Dim pioComposantEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.[GetType]().ToString(), ex)
         pioComposantEx.ErrorNumber = CType(enuExceptionNumber.AU4x5713_Init_Error, Integer)
         Trace.TraceError("Error : " + pioComposantEx.ToString())
         TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
         Throw pioComposantEx
      Finally
         ' Finally runs on success and on failure, dropping the local references to the workbook
         ' and copy descriptors.
         pioBook = Nothing
         pioSourceDestFileInfos = Nothing
         pioFolderInfosCopy = Nothing
      End Try
      TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
      ' Only reached when copy, open and FinalTasks completed without exception.
      Return MyBase.Init()

   End Function

#End Region

#Region "InitComplete"

   Public Overrides Function InitComplete() As AssignedUnit.ReadyState

      Dim pioWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

      TraceHelp.DebutTrace(Me.[GetType].ToString, "InitComplete")

      Try

         Dim pioArrayCommentAdd As Object(,)
         Dim pioArrayCellActive As Object(,)

         pioWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

         ' Each row is one target: column 0 is the sheet number (1) and column 1 the address; New
         ' Object(0, 1) gives exactly one row. H12 must match the cell PreTest passes to
         ' IsCommentOK.
         pioArrayCommentAdd = New Object(0, 1) {}
         pioArrayCommentAdd(0, 0) = 1
         pioArrayCommentAdd(0, 1) = "H12"
         My.Component.InitComplete.CreateComment(Resources, pioWorkbook, pioArrayCommentAdd)

         ' Same one-row layout, here naming A1 on sheet 1 as the cell to activate.
         pioArrayCellActive = New Object(0, 1) {}
         pioArrayCellActive(0, 0) = 1
         pioArrayCellActive(0, 1) = "A1"
         My.Component.InitComplete.ActiveCell(Resources, pioWorkbook, pioArrayCellActive)

         ' ActiveWorkbook is Nothing when no workbook is open, so the count check keeps Save from
         ' being called on Nothing; saving writes the comment and selection to the workbook Init
         ' opened.
         If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
             My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
         End If

     Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
         Throw
     Catch ex As Exception
         Dim pioComposantEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.[GetType]().ToString(), ex)
         pioComposantEx.ErrorNumber = CType(enuExceptionNumber.AU4x5713_InitComplete_Error, Integer)
         Trace.TraceError("Error : " + pioComposantEx.ToString())
         TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
         Throw pioComposantEx
     Finally
         pioWorkbook = Nothing
     End Try
     TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
     Return MyBase.InitComplete()

   End Function

#End Region

#Region "PreTest"
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")
        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            Dim sList As List(Of String)
            sList = New List(Of String)
            sList.Add("Var_BddTitle_De")
            sList.Add("Var_BddTitle_En")
            sList.Add("Var_BddTitle_Es")
            sList.Add("Var_BddTitle_Fr")
            sList.Add("Var_BddTitle_Nl")

            ' A fresh dialog and parameter set on each call, so values from an earlier run do not
            ' carry over.
            pioDialog = New AccessibleDialog(Resources)
            pioDialog.solverParam = New AccessibleDialog.SolverParameters

            ' Titles are tried in list order De, En, Es, Fr, Nl and the loop stops at the first
            ' one whose window GetSolverInfo finds.
            For compteur = 0 To (sList.Count - 1)
                pioDialog.solverParam.BddTitle = Resources.GetStringValue(sList(compteur))
                bWindowOpen = pioDialog.GetSolverInfo
                If bWindowOpen Then
                    ' Right(..., 2) takes the language suffix of the key, e.g. "Var_BddTitle_Fr"
                    ' gives "Fr"; Test reads solverParam.language to build its Var_CorrectValue_
                    ' key.
                    pioCommon.SetSolverParameters(pioDialog.solverParam, Right(sList(compteur), 2), Resources)
                    pioDialog.CloseSolverBdd()
                    Exit For
                End If
            Next compteur


            Dim pioReadyState As AssignedUnit.ReadyState

            ' From here the checks run in sequence and the first non-Ok state is returned, so
            ' later checks are skipped.
            pioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return pioReadyState
            End If
            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            pioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return pioReadyState
            End If
            ' The workbook path is rebuilt exactly as in Init, from Paths(Resources) and
            ' File_DestinationName_1, so both phases point at the same copy.
            pioReadyState = My.Component.PreTest.GetWorkBook(Resources, pioWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return pioReadyState
            End If
            'Renvoi une erreur si la fenêtre n'est pas détectée
            pioReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
               TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
               Return pioReadyState
            End If
            pioReadyState = My.Component.PreTest.IsWorkBookActive(Resources, pioWorkBook)
            If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
               TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
               Return pioReadyState
            End If
            pioReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, pioWorkBook)
            If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return pioReadyState
            End If
            pioReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, pioWorkBook)
            If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return pioReadyState
            End If
            ' Sheet 1, cell H12: the comment created by InitComplete.
            pioReadyState = My.Component.PreTest.IsCommentOK(Resources, pioWorkBook, 1, "H12")
            If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return pioReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim pioComposantEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.[GetType]().ToString(), ex)
            pioComposantEx.ErrorNumber = CType(enuExceptionNumber.AU4x5713_PreTest_Error, Integer)
            Trace.TraceError("Error : " + pioComposantEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw pioComposantEx
        Finally
            pioWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
        ' All checks passed; the base PreTest gives the returned state.
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
   Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

   Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
   Dim pioCurrentSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
   Dim pioCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools.Common

   ' A new Result on every call, so each early return leaves only Score and Message set on it.
   result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
   pioWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

     TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Test")
     Try
         Dim pioArrayCellD6 As Object(,)
         Dim pioReadyState As AssignedUnit.ReadyState

         ' Worksheets(1) is the first sheet, the same sheet number used in InitComplete and in the
         ' cell list below.
         pioCurrentSheet = pioWorkBook.Worksheets(1)

         ' The phase still returns Ok; the failed outcome is carried only by Score 0 and the
         ' message.
         If Not bWindowOpen Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_A")
             Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If

         ' Three rows of sheet number and address, checked by IsValidCell before their values are
         ' read.
         pioArrayCellD6 = New Object(2, 1) {}
         pioArrayCellD6(0, 0) = 1
         pioArrayCellD6(0, 1) = "D8"
         pioArrayCellD6(1, 0) = 1
         pioArrayCellD6(1, 1) = "D9"
         pioArrayCellD6(2, 0) = 1
         pioArrayCellD6(2, 1) = "D6"

         pioReadyState = My.Component.PreTest.IsValidCell(Resources, pioWorkBook, pioArrayCellD6)
         If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_B")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
         End If
         Dim sCorrect As String
         ' Builds the key from the language of the matched solver title, e.g.
         ' "Var_CorrectValue_Es" when language is "Es".
         sCorrect = Resources.GetStringValue("Var_CorrectValue_" + pioDialog.solverParam.language)
         If Not pioDialog.solverParam.CorrectValue.ToLower.Equals(sCorrect.ToLower()) Or _
      Not Math.Round(Convert.ToDouble(pioCurrentSheet.Range("D8").Value), 2) = Convert.ToDouble(pioCommon.convertDecimalSeparator(Resources.GetStringValue("Var_D8Value"))) Or _
      Not Math.Round(Convert.ToDouble(pioCurrentSheet.Range("D9").Value), 2) = Convert.ToDouble(pioCommon.convertDecimalSeparator(Resources.GetStringValue("Var_D9Value"))) Or _
      Not Math.Round(Convert.ToDouble(pioCurrentSheet.Range("D6").Value), 2) = Convert.ToDouble(pioCommon.convertDecimalSeparator(Resources.GetStringValue("Var_D6Value"))) Then
       result.Score = 0
       result.Message = Resources.GetStringValue("Html_Response_B")
       Return New ReadyState(ReadyState.EnuReadyState.Ok)
     End If
     ' Reached only when the solver value and all three cells match.
     result.Score = 100
     result.Message = Resources.HtmlWellDone

   Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
         Throw
     Catch ex As Exception
         Dim pioComposantEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.[GetType]().ToString(), ex)
         pioComposantEx.ErrorNumber = CType(enuExceptionNumber.AU4x5713_Test_Error, Integer)
         Trace.TraceError("Error : " + pioComposantEx.ToString())
         TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
         Throw pioComposantEx
      Finally
         pioWorkBook = Nothing
      pioCurrentSheet = Nothing
      ' Clears the local Common, not the field of the same name.
      pioCommon = Nothing
     End Try
     ' This exit also passes "Ok" to FinTrace, unlike the other exits.
     TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Ok")
     Return New ReadyState(ReadyState.EnuReadyState.Ok)

     End Function
#End Region

#Region "TestComplete"

   Public Overrides Function TestComplete() As AssignedUnit.ReadyState
      TraceHelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")
      Dim pioReadyState As AssignedUnit.ReadyState
      Try
         Dim sList As List(Of String)
         sList = New List(Of String)
         sList.Add("Var_BddTitle_De")
         sList.Add("Var_BddTitle_En")
         sList.Add("Var_BddTitle_Es")
         sList.Add("Var_BddTitle_Fr")
         sList.Add("Var_BddTitle_Nl")

         pioDialog = New AccessibleDialog(Resources)
         pioDialog.solverParam = New AccessibleDialog.SolverParameters

         ' Unlike PreTest, every title is processed with no GetSolverInfo check and no early exit.
         For compteur = 0 To (sList.Count - 1)
            pioDialog.solverParam.BddTitle = Resources.GetStringValue(sList(compteur))
            pioCommon.SetSolverParameters(pioDialog.solverParam, Right(sList(compteur), 2), Resources)
            pioDialog.CloseSolverBdd()
         Next compteur

         pioReadyState = My.Component.TestComplete.CommonTasks(Resources)
         If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
            ' For a None state the folder cleanup is tried first; if it fails its own state is
            ' returned, otherwise the CommonTasks state is returned.
            If pioReadyState.ReadyState = (AssignedUnit.ReadyState.EnuReadyState.None) Then
               Dim pioReadState As ReadyState
               pioReadState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
               If pioReadState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                  TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                  Return pioReadState
               End If
            End If
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Return pioReadyState
         End If

         ' The later closing and restore steps are skipped when this check is not Ok.
         pioReadyState = My.Component.PreTest.IsInEditMode(Resources)
         If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Return pioReadyState
         End If
         'Fermeture du fichier
         My.Component.TestComplete.CloseWorkingFile(Resources, 1)

         'Fermeture des fichiers non enregistrées 
         pioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
         ' A non-Ok result stops before RestoreParamUser, so the saved user parameters are then
         ' not restored.
         If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Return pioReadyState
         End If
         'Remise en etat des parametres
         My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

         'fermeture des fichiers restés ouverts
         pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
         ' Final cleanup of files still open in the working and template folders.
         If pioReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Return pioReadyState
         End If

      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
         Throw

      Catch ex As Exception
         Dim pioComposantEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.[GetType]().ToString(), ex)
         pioComposantEx.ErrorNumber = CType(enuExceptionNumber.AU4x5713_TestComplete_Error, Integer)
         Trace.TraceError("Error : " + pioComposantEx.ToString())
         TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
         Throw pioComposantEx

      Finally
         ' Runs even after an exception, resetting the parameters and releasing the dialog, so a
         ' later PreTest starts from a new instance.
         pioDialog.solverParam = New AccessibleDialog.SolverParameters
         pioDialog = Nothing
      End Try

      TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
      ' All cleanup steps returned Ok; the base TestComplete gives the final state.
      Return MyBase.TestComplete()

   End Function

#End Region

End Class
