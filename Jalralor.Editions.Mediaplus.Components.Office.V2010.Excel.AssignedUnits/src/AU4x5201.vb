' Runs one Excel exercise through the assigned-unit hooks PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, which share the saved user parameters, two registry snapshots and the
' saved spelling language held in this class's fields. Init copies the exercise workbook into
' place, saves every value under the Office Custom Dictionaries key, empties it and rewrites it
' with JALRALOR.DIC as entry "1", then opens the workbook and switches Excel's spelling language.
' PreTest checks the workbook's state, and Test grades three cells of the first sheet.
' TestComplete puts back the spelling language, the user parameters and the saved registry values.
' Each hook rethrows a WindowsApplicationException as it is, wraps any other exception with its
' own number from enuExceptionNumber, and ends its trace on every exit.
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.My.Component
Imports Microsoft.Office.Interop
Imports System.ComponentModel
Imports System.Security
Imports Microsoft.Win32

''' <summary>
''' Hooks that run checks return the first non-Ok ReadyState they meet. When a hook gets through all
''' its steps it returns the base class's result for the same hook, except Test, which returns Ok.
''' </summary>
Friend Class AU4x5201 : Inherits AssignedUnitModel

#Region "Declarations"

   ''' <summary>
   ''' Numbers assigned to ErrorNumber on the wrapped exceptions, so a logged error can be traced
   ''' back to the hook or helper whose catch block raised it.
   ''' </summary>
   Private Enum enuExceptionNumber
      AU4x5201_PreInit_Error = 2179440
      AU4x5201_Init_Error = 2179441
      AU4x5201_InitComplete_Error = 2179442
      AU4x5201_PreTest_Error = 2179443
      AU4x5201_Test_Error = 2179444
      AU4x5201_TestComplete_Error = 2179445

      AU4x5201_GetDicRegistryValues_Error = 2179449
      AU4x5201_ClearDicRegistryValues_Error = 2179450
      AU4x5201_SetNewDicRegistryValues_Error = 2179451
      AU4x5201_RestoreDicRegistryValues_Error = 2179452

      AU4x5201_KeyProofingExist_Error = 2179453
   End Enum

   ''' <summary>
   ''' Filled by PreInit from SaveParamUser and handed to RestoreParamUser in TestComplete. It is
   ''' Nothing if PreInit stopped at the validity check or was not run.
   ''' </summary>
   Private pioUserParameters As Tools.UserParameters
   ''' <summary>
   ''' Both lists are built in Init only when the Custom Dictionaries key exists, and they stay
   ''' Nothing otherwise. They hold separate but identical RegistryValue objects: the New list is
   ''' renamed in place by SetNewDicRegistryValues, while the Old list keeps the original names for
   ''' RestoreDicRegistryValues.
   ''' </summary>
   Private pioRegistryOldDictionnaries, pioRegistryNewDictionnaries As List(Of RegistryValue)
   ''' <summary>
   ''' Excel's SpellingOptions.DictLang as read in Init before it is switched. TestComplete writes
   ''' this value back, and it stays 0 if Init never reached the read.
   ''' </summary>
   Private userDictLang As Integer = 0

#End Region

#Region "Classe interne : RegistryValue"

   ''' <summary>
   ''' Snapshot of one registry value with its name, kind and data, so that SetValue can later write
   ''' it back with the same RegistryValueKind instead of one inferred from the data.
   ''' </summary>
   Private Class RegistryValue
      Public Sub New(ByVal name As String, ByVal type As RegistryValueKind, ByVal value As Object)
         Me.Name = name
         Me.Type = type
         Me.Value = value
      End Sub

      Public Property Type() As RegistryValueKind
      Public Property Name() As String
      Public Property Value() As Object
   End Class

#End Region

#Region "Propriétés"

   Public Overrides ReadOnly Property Guid() As Guid
      Get
         Return New Guid
      End Get
   End Property

   ''' <summary>
   ''' Declared Shadows, so it hides rather than overrides the base member. Access through this
   ''' class goes to the pioPaths field, which the hooks here use to find the source, destination
   ''' and template folders.
   ''' </summary>
   Protected Shadows Property Paths() As Component.Paths
      Get
         Return pioPaths
      End Get
      Set(ByVal value As Component.Paths)
         pioPaths = value
      End Set
   End Property

#End Region

#Region "Points de montage"

   ''' <summary>
   ''' Stops at the application-validity check when it is not Ok and returns that state through the
   ''' function's own name, so the common tasks and the saving of user parameters are skipped.
   ''' Otherwise it falls through to the base PreInit.
   ''' </summary>
   Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
      Try

         ' Vérification de la validité de l'application
         PreInit = My.Component.PreInit.IsValidApplication(Resources)
         If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Exit Function
         End If

         ' Tâches communes à tous les points
         My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

         ' Sauvegarde des paramètres utilisateurs
         pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         ' Rethrown unchanged, so an error already numbered by a called component keeps its number
         ' instead of getting the PreInit one.
         Throw
      Catch ex As Exception
         Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
         exception.ErrorNumber = enuExceptionNumber.AU4x5201_PreInit_Error
         Trace.TraceError("Error : " & exception.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw exception
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      ' Reached only when the validity check returned Ok and the common tasks and parameter save
      ' did not throw.
      Return MyBase.PreInit()
   End Function

   ''' <summary>
   ''' The steps run in a fixed order. The files are copied first, because the workbook opened
   ''' further down is the copy named File_DestinationName_1. The dictionary file and registry key
   ''' are then handled before Excel opens that workbook.
   ''' </summary>
   Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
      Dim myFilesInfo As Client.Plugin.Base.Component.FileInfos
      Dim myFoldersInfo As Client.Plugin.Base.Component.FolderInfos
      Dim oneworkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
      Dim regkey As Microsoft.Win32.RegistryKey = Nothing

      TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
      Try

         '----------------------------------------------------------------------------------
         ' Copie du fichier intermédiaire dans DestinationPath ET du fichier réponse
         '----------------------------------------------------------------------------------
         myFoldersInfo = New Client.Plugin.Base.Component.FolderInfos

         ' Initialisation du dossier
         myFoldersInfo.SourceFolder = Paths.SourceFilePath
         ' The destination folder comes from Paths.Item(Resources). The workbook opened below and
         ' the one PreTest looks up are both built from this same folder and
         ' File_DestinationName_1.
         myFoldersInfo.DestinationFolder = Paths.Item(Resources)

         ' Ajout du premier fichier Jalralor.xls
         myFilesInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
         myFoldersInfo.FileInfosList.Add(myFilesInfo)

         ' Ajout des fichiers réponses classés par l'ordre d'apparition
         myFilesInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
         myFoldersInfo.FileInfosList.Add(myFilesInfo)

         ' Copie du dossier
         FileCopy(myFoldersInfo)
         '----------------------------------------------------------------------------------

         ' On supprime le dictionnaire personnalisé "jalralor.dic" s'il existe dans l'ordinateur de l'utilisateur
         Dim dictPath As String = ""
         ' TestComplete builds the same ApplicationData\Microsoft\UProof path again and deletes
         ' the same file after the exercise.
         dictPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\UProof")
         ' Removes any JALRALOR.DIC left by an earlier run, so the exercise does not start with
         ' words added in a previous attempt.
         If My.Computer.FileSystem.FileExists(dictPath & "\JALRALOR.DIC") Then
            My.Computer.FileSystem.DeleteFile(dictPath & "\JALRALOR.DIC")
         End If

         ' Si la clé "HKEY_CURRENT_USER\Software\Microsoft\Shared Tools\Proofing Tools" existe, on la vide et on insère une nouvelle clé
         ' pour le dictionnaire personnalisé "JALRALOR.DIC"
         regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", True)
         ' When the key does not exist, nothing is saved or changed, the two lists stay Nothing,
         ' and the later restore writes nothing back.
         If Not regkey Is Nothing Then

            ' Sauvegarde des valeurs des dictionnaires dans le registre
            pioRegistryOldDictionnaries = New List(Of RegistryValue)
            ' Fresh lists are created on each Init, so a repeated run does not append to an
            ' earlier snapshot.
            pioRegistryNewDictionnaries = New List(Of RegistryValue)
            ' The order matters. Reading must come before ClearDicRegistryValues deletes every
            ' value, or the snapshot would be empty and the originals could not be restored.
            GetDicRegistryValues(regkey)
            ClearDicRegistryValues(regkey)
            SetNewDicRegistryValues(regkey)

            ' Fermeture de la clé de registre
            regkey.Close()

         End If

         ' On ouvre le workbook intermédiaire après avoir saisi le mot de passe dans Excel
         oneworkbook = ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath( _
            System.IO.Path.Combine(myFoldersInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
         ' Activating the workbook makes it ActiveWorkbook, which InitComplete and Test read
         ' instead of looking the file up again by path.
         oneworkbook.Activate()

         ' Mémorisation de la langue du dictionnaire de l'utilisateur
         userDictLang = ApplicationManager.Application.SpellingOptions.DictLang

         ' Changement du dictionnaire de l'utilisateur (risque que l'application ne soit pas supportée)
         Try
            ' The language is set to the LCID of ApplicationManager.CultureInfo. Any exception is
            ' swallowed, so Init carries on with the user's language, and userDictLang still holds
            ' the value read just before.
            ApplicationManager.Application.SpellingOptions.DictLang = ApplicationManager.CultureInfo.LCID
         Catch ex As Exception
         End Try

         ' On maximise la fenêtre
         If Not oneworkbook Is Nothing Then
            ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
         End If

         ' Tâches finales
         My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "Init")
         Throw
      Catch ex As Exception
         Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
         exception.ErrorNumber = enuExceptionNumber.AU4x5201_Init_Error
         Trace.TraceError("Error : " & exception.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "Init")
         Throw exception
      Finally
         ' Runs on every exit, including an exception thrown between OpenSubKey and the Close
         ' inside the If, so the key handle is not left open.
         If Not regkey Is Nothing Then regkey.Close()
         oneworkbook = Nothing
         myFilesInfo = Nothing
         myFoldersInfo = Nothing
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Return MyBase.Init()
   End Function

   ''' <summary>
   ''' Adds comments and sets the active cell on the active workbook's sheets, then saves the file.
   ''' The nested Try does the error wrapping, while the outer Try only drops the workbook reference
   ''' in its Finally.
   ''' </summary>
   Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
      Dim oneWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

      TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
      Try

         ' Commande "Commentaire"
         Try

            ' Ajout d'une commande commentaire à une plage de celulle
            oneWorkBook = ApplicationManager.Application.ActiveWorkbook
            ' Each row pairs a number with a cell address, in the same form as
            ' IsCommentOK(Resources, workbook, 1, "E13") in PreTest. PreTest checks these five
            ' pairs one call each: (1, L11), (1, E13), (2, D11), (3, D11) and (4, D11).
            Dim TabAdd(,) As Object = New Object(,) _
               {{1, "L11"}, _
                {1, "E13"}, _
                {2, "D11"}, _
                {3, "D11"}, _
                {4, "D11"}}
            My.Component.InitComplete.CreateComment(Resources, oneWorkBook, TabAdd)

            ' ActiveCell: Définit et renvoi la cellule active. Lecture/Ecriture
            ' Desactive les cellules déjà saisies et pour lesquelles le focus a ete mis
            Dim TabActive(,) As Object = New Object(,) _
               {{4, "A1"}, _
                {3, "A1"}, _
                {2, "A1"}, _
                {1, "A1"}}
            ' The rows are listed from 4 down to 1, each with A1. The save that follows stores
            ' these changes and the comments in the copied workbook file.
            My.Component.InitComplete.ActiveCell(Resources, oneWorkBook, TabActive)

            ' Sauvegarde du fichier
            ApplicationManager.Application.ActiveWorkbook.Save()

         Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
         Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x5201_InitComplete_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exception
         End Try

      Finally
         oneWorkBook = Nothing
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Return MyBase.InitComplete()
   End Function


   ''' <summary>
   ''' Runs its checks in a fixed sequence and returns the first state that is not Ok, so each later
   ''' check runs only after the earlier ones passed. For example, IsSheetActive reads
   ''' myWorkbook.Sheets.Item(1) only after the sheet count and sheet names were accepted.
   ''' </summary>
   Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
      Dim myWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
      Dim myCellArray(,) As Object
      Dim sortie As Client.Plugin.Base.AssignedUnit.ReadyState

      TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
      Try

         ' Tâches communes à tous les points
         sortie = My.Component.PreTest.CommonTasks(Resources)
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If
         ' ApplicationManager.Activate is called only once CommonTasks has returned Ok, and before
         ' the edit-mode check.
         ApplicationManager.Activate()
         ' Vérification du mode Edition et Page Précédente
         sortie = My.Component.PreTest.IsInEditMode(Resources)
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

         ' Récuperation du handle de l'application sur le livre intermédiaire 
         sortie = My.Component.PreTest.GetWorkBook(Resources, myWorkbook, Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

         ' Vérification que le livre intermédiaire est masqué
         sortie = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

         ' Vérification que le livre intermédiaire est actif
         sortie = My.Component.PreTest.IsWorkBookActive(Resources, myWorkbook)
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

         ' Vérification du nombre de feuilles
         sortie = My.Component.PreTest.IsSheetNumberOK(Resources, myWorkbook)
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

         ' Vérification du nom des feuilles
         sortie = My.Component.PreTest.IsSheetsNameOK(Resources, myWorkbook)
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

         'Vérification que la bonne feuille est active
         sortie = My.Component.PreTest.IsSheetActive(Resources, myWorkbook.Sheets.Item(1))
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

         ' Vérification du format des cellules à vérifier
         myCellArray = New Object(,) {{1, "G6"}, {1, "G9"}, {1, "H12"}}
         sortie = My.Component.PreTest.IsValidCell(Resources, myWorkbook, myCellArray)
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

         ' Vérification des commentaires
         sortie = My.Component.PreTest.IsCommentOK(Resources, myWorkbook, 1, "E13")
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

         sortie = My.Component.PreTest.IsCommentOK(Resources, myWorkbook, 1, "L11")
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

         sortie = My.Component.PreTest.IsCommentOK(Resources, myWorkbook, 2, "D11")
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

         sortie = My.Component.PreTest.IsCommentOK(Resources, myWorkbook, 3, "D11")
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

         sortie = My.Component.PreTest.IsCommentOK(Resources, myWorkbook, 4, "D11")
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return sortie
         End If

      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw
      Catch ex As Exception
         Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
         exception.ErrorNumber = enuExceptionNumber.AU4x5201_PreTest_Error
         Trace.TraceError("Error : " & exception.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw exception
      Finally
         myWorkbook = Nothing
      End Try
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      ' Reached only when every check above returned Ok.
      Return MyBase.PreTest()
   End Function

   ''' <summary>
   ''' Each of G6, G9 and H12 passes only if its text contains the matching Var_CorrectionN string
   ''' and does not contain the Var_ErrorN string. With correction "abc" and error "xyz", the text
   ''' "abc" passes, while "abc xyz" or "ab" fails. The first failing cell sets score 0 with
   ''' Html_Response_A and returns, so later cells are not read. The score is 100 only when all
   ''' three pass.
   ''' </summary>
   Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
      Dim myworkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
      Dim mySheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
      Dim myRange As Microsoft.Office.Interop.Excel.Range = Nothing
      ' The Result is created before anything else, so the ByRef argument is replaced even when a
      ' later step throws.
      result = New Global.Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
      'Référence au Workbook active dans Excel.
      myworkbook = ApplicationManager.Application.ActiveWorkbook

      TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
      Try
         ' Item(1) is the first sheet, the one PreTest required to be active.
         mySheet = myworkbook.Sheets.Item(1)

         'Vérifier des valeurs a tester est une erreur 
         myRange = mySheet.Range("G6")
         ' Or evaluates both IndexOf calls. An empty cell has Value2 set to Nothing, so ToString
         ' throws and the error is wrapped with the Test number.
         If myRange.Value2.ToString.IndexOf(Resources.GetStringValue("Var_Correction1")) = -1 Or Not myRange.Value2.ToString.IndexOf(Resources.GetStringValue("Var_Error1")) = -1 Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
            ' A wrong answer is a normal outcome, so the state stays Ok. Only
            ' exceptions signal an error.
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
         End If

         myRange = mySheet.Range("G9")
         If myRange.Value2.ToString.IndexOf(Resources.GetStringValue("Var_Correction2")) = -1 Or Not myRange.Value2.ToString.IndexOf(Resources.GetStringValue("Var_Error2")) = -1 Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
         End If

         myRange = mySheet.Range("H12")
         If myRange.Value2.ToString.IndexOf(Resources.GetStringValue("Var_Correction3")) = -1 Or Not myRange.Value2.ToString.IndexOf(Resources.GetStringValue("Var_Error3")) = -1 Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_A")
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
         End If

         ' Toutes les réponses sont bonnes
         result.Score = 100
         result.Message = Resources.HtmlWellDone

      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "Test")
         Throw
      Catch ex As Exception
         Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex)
         exception.ErrorNumber = enuExceptionNumber.AU4x5201_Test_Error
         Trace.TraceError("Error : " & exception.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "Test")
         Throw exception
      Finally
         myworkbook = Nothing
         mySheet = Nothing
         myRange = Nothing
      End Try
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
   End Function

   ''' <summary>
   ''' Restores the spelling language saved in Init before anything else, so even the early returns
   ''' below leave Excel on that language. The normal path then closes the working and other files,
   ''' restores user parameters, closes the files in the exercise folders, deletes JALRALOR.DIC and
   ''' resets the registry, in that order.
   ''' </summary>
   Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
      Dim myAppState As ApplicationManager.EnuApplicationSate
      Dim sortie, sortieIntermediary As Client.Plugin.Base.AssignedUnit.ReadyState
      Dim regKey As Microsoft.Win32.RegistryKey = Nothing
      TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
      Try

         ApplicationManager.Application.SpellingOptions.DictLang = userDictLang

         sortie = My.Component.TestComplete.CommonTasks(Resources)
         ' When CommonTasks is not Ok and its state is None, the files in the folders from
         ' Paths.Item and Paths.TemplateFolder are also closed, and that call's state is returned
         ' if it is not Ok. In every non-Ok case, the registry is then reset only if Excel is no
         ' longer visible or has exited, and the CommonTasks state is returned.
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            If sortie.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
               sortieIntermediary = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
               If sortieIntermediary.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                  Return sortieIntermediary
               End If
            End If
            myAppState = ApplicationManager.IsApplicationAlive
            If myAppState = ApplicationManager.EnuApplicationSate.NotVisible _
               Or myAppState = ApplicationManager.EnuApplicationSate.HasExited Then
               Me.ResetRegistry()
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return sortie
         End If
         ' Vérification du mode Edition et Page Précédente
         sortie = My.Component.PreTest.IsInEditMode(Resources)
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return sortie
         End If

         ' Ferme les fichiers de travail et intermédiaire
         My.Component.TestComplete.CloseWorkingFile(Resources, 1)

         ' A non-Ok result here returns before the user parameters are restored, the dictionary
         ' file is deleted or the registry is reset.
         sortie = My.Component.TestComplete.CloseOtherFiles(Resources)
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return sortie
         End If

         ' Restaure les paramètres utilisateurs
         My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

         ' Ferme les fichiers des dossiers utilisés
         sortie = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
         If sortie.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return sortie
         End If
         Dim dictPath As String = ""

         ' On supprime le dictionnaire personnalisé "jalralor.dic" s'il existe dans l'ordinateur de l'utilisateur
         dictPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\UProof")
         ' Deleted again once the files in the exercise folders have been closed, matching the
         ' cleanup at the start of Init.
         If My.Computer.FileSystem.FileExists(dictPath & "\JALRALOR.DIC") Then
            My.Computer.FileSystem.DeleteFile(dictPath & "\JALRALOR.DIC")
         End If

         'On Restaure la clé proofing avec les anciennes valeurs
         Me.ResetRegistry()

      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw
      Catch ex As Exception
         Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
         exception.ErrorNumber = enuExceptionNumber.AU4x5201_TestComplete_Error
         Trace.TraceError("Error : " & exception.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw exception
      End Try
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Return MyBase.TestComplete()
   End Function

#End Region

#Region "Fonctions"

   ''' <summary>
   ''' Nettoyage des clés dans le registre pour l'AU4x5201
   ''' </summary>
   Private Sub ResetRegistry()
      ' Opens the Custom Dictionaries key writable and deletes every value, including JALRALOR.DIC
      ' at "1" and the shifted entries, then writes back the Old snapshot. If the key is absent,
      ' nothing is changed.
      Dim regkey As Microsoft.Win32.RegistryKey = Nothing
      TraceHelp.DebutTrace(Me.GetType.ToString, "ResetRegistry")
      Try
         ' Si la clé "HKEY_CURRENT_USER\Software\Microsoft\Shared Tools\Proofing Tools" existe, on la vide et on insère une nouvelle clé
         ' pour le dictionnaire personnalisé "JALRALOR.DIC"
         regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", True)
         If Not regkey Is Nothing Then

            ' Réinitialisation des valeurs du registre
            ClearDicRegistryValues(regkey)
            RestoreDicRegistryValues(regkey)

            ' Fermeture de la clé de registre
            regkey.Close()

         End If
         TraceHelp.FinTrace(Me.GetType.ToString, "ResetRegistry")
      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "ResetRegistry")
         Throw
      Catch ex As Exception
         Dim exception As New WindowsApplicationException("Une erreur est survenue dans la fonction ResetRegistry du point : " & Me.GetType.ToString, ex)
         exception.ErrorNumber = enuExceptionNumber.AU4x5201_GetDicRegistryValues_Error
         Trace.TraceError("Error : " & exception.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "ResetRegistry")
         Throw exception
      Finally
         ' Closes the key again after the Close inside the If, which covers the case where
         ' clearing or restoring throws before that Close.
         If Not regkey Is Nothing Then regkey.Close()
      End Try
   End Sub

   ''' <summary>
   ''' For each value name, builds two RegistryValue objects from the same name, kind and data and
   ''' adds one to each list, so renaming the New copies later leaves the Old ones untouched. Both
   ''' lists must already exist; Init creates them just before the call. An empty key leaves both
   ''' lists empty.
   ''' </summary>
   Private Sub GetDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
      Dim value As String
      TraceHelp.DebutTrace(Me.GetType.ToString, "GetDicRegistryValues")
      Try

         For Each value In regKey.GetValueNames
            pioRegistryOldDictionnaries.Add(New RegistryValue(value, regKey.GetValueKind(value), regKey.GetValue(value)))
            pioRegistryNewDictionnaries.Add(New RegistryValue(value, regKey.GetValueKind(value), regKey.GetValue(value)))
         Next
         TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
         Throw
      Catch ex As Exception
         Dim exception As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " & Me.GetType.ToString, ex)
         exception.ErrorNumber = enuExceptionNumber.AU4x5201_GetDicRegistryValues_Error
         Trace.TraceError("Error : " & exception.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
         Throw exception
      End Try
   End Sub

   ''' <summary>
   ''' Deletes every value of the key but not its subkeys. GetValueNames returns an array taken
   ''' before the loop, so deleting inside the loop does not disturb the iteration. Unlike the other
   ''' helpers it has no separate catch for WindowsApplicationException, so every failure is wrapped
   ''' with the Clear number.
   ''' </summary>
   Private Sub ClearDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
      Dim value As String
      TraceHelp.DebutTrace(Me.GetType.ToString, "ClearDicRegistryValues")
      Try
         For Each value In regKey.GetValueNames
            regKey.DeleteValue(value)
         Next
         TraceHelp.FinTrace(Me.GetType.ToString, "ClearDicRegistryValues")
      Catch ex As Exception
         Dim exception As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ClearDicRegistryValues du point : " & Me.GetType.ToString, ex)
         exception.ErrorNumber = enuExceptionNumber.AU4x5201_ClearDicRegistryValues_Error
         Trace.TraceError("Error : " & exception.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "ClearDicRegistryValues")
         Throw exception
      End Try
   End Sub

   ''' <summary>
   ''' Writes JALRALOR.DIC as entry "1" and moves every saved numeric entry up by one, so Office
   ''' sees the exercise dictionary first. For example, old "1" and "2" become "2" and "3", and a
   ''' binary "1_State" becomes "2_State". The key was cleared just before, so the shifted names
   ''' cannot clash with the originals.
   ''' </summary>
   Private Sub SetNewDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
      Dim splitName() As String
      TraceHelp.DebutTrace(Me.GetType.ToString, "SetNewDicRegistryValues")
      Try

         ' Nom du dictionnaire personnalisé
         regKey.SetValue("1", "JALRALOR.DIC", RegistryValueKind.String)

         ' Iterates the New list and renames its objects in place. Entries of other kinds, such as
         ' DWord, match no Case and are written back under their original names.
         For Each value As RegistryValue In pioRegistryNewDictionnaries
            Select Case value.Type
               Case RegistryValueKind.String

                  ' A String entry is shifted only when its whole name is numeric, or when the
                  ' part before the first underscore is. For example, "4" becomes "5" and "3_x"
                  ' becomes "4_x", while "x_3" stays as it is.
                  If IsNumeric(value.Name) Then
                     value.Name = (CInt(value.Name) + 1).ToString

                  ElseIf value.Name.IndexOf("_") <> -1 Then
                     splitName = Split(value.Name, "_")
                     If IsNumeric(splitName(0)) Then
                        splitName(0) = (CInt(splitName(0)) + 1).ToString
                        value.Name = splitName(0) & "_" & splitName(1)
                     End If

                  End If

               Case RegistryValueKind.Binary
                  splitName = Split(value.Name, "_")
                  If IsNumeric(splitName(0)) Then
                     splitName(0) = (CInt(splitName(0)) + 1).ToString
                     value.Name = splitName(0) & "_" & splitName(1)
                  End If

            End Select

            ' Every entry is written with its saved kind and data, whether or not its name
            ' changed.
            regKey.SetValue(value.Name, value.Value, value.Type)
         Next
         TraceHelp.FinTrace(Me.GetType.ToString, "SetNewDicRegistryValues")
      Catch ex As Exception
         Dim exception As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction SetNewDicRegistryValues du point : " & Me.GetType.ToString, ex)
         exception.ErrorNumber = enuExceptionNumber.AU4x5201_SetNewDicRegistryValues_Error
         Trace.TraceError("Error : " & exception.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "SetNewDicRegistryValues")
         Throw exception
      End Try
   End Sub

   ''' <summary>
   ''' Writes each saved original back under its original name and kind. Because ResetRegistry calls
   ''' it right after ClearDicRegistryValues, a key with a snapshot ends up holding the same values
   ''' Init read.
   ''' </summary>
   Private Sub RestoreDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
      TraceHelp.DebutTrace(Me.GetType.ToString, "RestoreDicRegistryValues")
      Try

         ' The list is Nothing when Init found no key or never ran, and then no value is written.
         If Not pioRegistryOldDictionnaries Is Nothing Then
            For Each value As RegistryValue In pioRegistryOldDictionnaries
               regKey.SetValue(value.Name, value.Value, value.Type)
            Next
         End If
         TraceHelp.FinTrace(Me.GetType.ToString, "RestoreDicRegistryValues")
      Catch ex As Exception
         Dim exception As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction RestoreDicRegistryValues du point : " & Me.GetType.ToString, ex)
         exception.ErrorNumber = enuExceptionNumber.AU4x5201_RestoreDicRegistryValues_Error
         Trace.TraceError("Error : " & exception.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "RestoreDicRegistryValues")
         Throw exception
      End Try
   End Sub

#End Region

End Class
