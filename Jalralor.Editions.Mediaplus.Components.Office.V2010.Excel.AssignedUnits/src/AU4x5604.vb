' Drives one graded Excel exercise through the lifecycle phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each overriding a member of AssignedUnitModel. PreInit checks
' the host application and stores Excel user settings in pioUserParameters, and TestComplete later
' restores them. Init copies a template workbook into the destination folder and opens it;
' InitComplete adds a comment at D91 and saves the selection. PreTest runs guard checks that Test
' depends on, and Test then scores the active workbook 0 or 100. Every phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own phase error
' number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

''' <summary>
''' Each phase returns a ReadyState, and any non-Ok state from a check is returned at once so the
''' caller can stop there. When a phase succeeds, every phase except Test ends by returning the
''' matching base member's result.
''' </summary>
Friend Class AU4x5604
    Inherits AssignedUnitModel

#Region " Declarations "
    ''' <summary>
    ''' PreInit fills this from SaveParamUser, and TestComplete hands it to RestoreParamUser, so
    ''' both phases must run on the same instance. If PreInit returned early or failed, the field is
    ''' still Nothing when TestComplete passes it on.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
#End Region
#Region " Enumerations "
    ''' <summary>
    ''' There is one number per phase, and it is set on the wrapping WindowsApplicationException in
    ''' that phase's generic catch. The values run consecutively from PreInit to TestComplete.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        'Définition de Numéros d'erreur propres à la Classe 
        AU4x5604_PreInit_Error = 2179951
        AU4x5604_Init_Error = 2179952
        AU4x5604_InitComplete_Error = 2179953
        AU4x5604_PreTest_Error = 2179954
        AU4x5604_Test_Error = 2179955
        AU4x5604_TestComplete_Error = 2179956
    End Enum
#End Region
#Region " Guid "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region
#Region " Propriétés de GestComp vers AU "
    'Paths = Gestcomp = chemin logique des répertoires / fichiers 
    'pioPaths = au = chemin physique des répertoires / fichiers 
    'objets passés par référence 
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base Paths only when the call goes through this type. Code that
            ' calls Paths through an AssignedUnitModel reference reaches the base property, not
            ' this pioPaths accessor.
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region
#Region " PreInit "
    ''' <summary>
    ''' The checks run in a fixed order: host application validity first, then process cleanup, then
    ''' saving user parameters. Only a full pass reaches the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")


        Try
            '== Vérification de l'application hôte 
            Dim objreadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An invalid host application returns its own state before any process is ended or any
            ' parameter is saved, which leaves pioUserParameters unset.
            If objreadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return (objreadyState)
            End If

            '== Termine les process parasites 
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            '== Save de paramètres utilisateur d' Excel 
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)


        Catch ExceptionWindows As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown with a bare
            ' Throw, which keeps their stack trace and error number. Only other exception types
            ' are wrapped by the next handler.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As Exception
            ' The wrapper keeps the original exception as its inner exception, gets the PreInit
            ' error number, and is logged through Trace.TraceError before the trace is closed and
            ' it is thrown.
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, e)
            objException.ErrorNumber = enuExceptionNumber.AU4x5604_PreInit_Error
            Trace.TraceError("Error : " & objException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the result comes from the base PreInit instead of a fixed Ok state.
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' The workbook is copied from the source folder to the destination folder, then opened,
    ''' activated and maximized, and then the shared final tasks run against the personal exercise
    ''' folder.
    ''' </summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        Dim objFile As Plugin.Base.Component.FileInfos = Nothing
        Dim objFiles As Plugin.Base.Component.FolderInfos = Nothing
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            objFiles = New Plugin.Base.Component.FolderInfos()
            objFiles.SourceFolder = Me.Paths.SourceFilePath
            ' The default indexed Paths property, keyed by Resources, gives the destination
            ' folder. PreTest builds the workbook path from this same expression, so both phases
            ' must resolve to the same folder.
            objFiles.DestinationFolder = Me.Paths(Me.Resources)

            '== Copie des fichiers templates contenus dans le projet dans les dossiers personnels 
            objFile = New Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Only one source and destination pair is registered, with names read from the
            ' resource keys File_SourceName_1 and File_DestinationName_1, so FileCopy handles this
            ' single template.
            objFiles.FileInfosList.Add(objFile)
            Plugin.Base.Component.FileSystem.FileCopy(objFiles)

            '== Ouverture du fichier reclasseur.xls 
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFiles.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the opened workbook makes it Excel's ActiveWorkbook, and both
            ' InitComplete and Test read ActiveWorkbook rather than holding their own reference to
            ' this file.
            objWorkbook.Activate()

            'taskbar
            If Not (objWorkbook Is Nothing) Then
                ' This maximizes the active window, which after Activate is the window of the
                ' copied workbook.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            '== Tasks 
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ExceptionWindows As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            objException.ErrorNumber = enuExceptionNumber.AU4x5604_Init_Error
            Trace.TraceError("Error : " & objException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objException
        Finally
            ' The Finally block clears the locals on both the success and the failure path. This
            ' only drops the references held here; it does not close the workbook.
            objWorkbook = Nothing
            objFile = Nothing
            objFiles = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function
#End Region
#Region " InitComplete "
    ''' <summary>
    ''' This phase relies on Init having left the copied workbook active, because it works only
    ''' through ActiveWorkbook.
    ''' </summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            '== Ajout du commentaire dans le fichier templates 
            Dim commentaire As Object(,) = New Object(0, 1) {{1, "D91"}}
            ' New Object(0, 1) is a 1 by 2 array whose single row holds 1 and "D91". PreTest
            ' checks the same 1 and "D91" pair with IsCommentOK.
            My.Component.InitComplete.CreateComment(Me.Resources, objWorkbook, commentaire)

            '== Sélectionner la plage d'intervention dans le document de référence 
            Dim objPosition As Object(,) = New Object(0, 1) {{1, "A1"}}
            ' A1 is selected and the workbook is then saved, so the selection is stored in the
            ' file and is there again when the file is reopened.
            My.Component.InitComplete.ActiveCell(Me.Resources, objWorkbook, objPosition)

            '== sauvegarde du classeur afin de garder la sélection 
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ExceptionWindows As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            objException.ErrorNumber = enuExceptionNumber.AU4x5604_InitComplete_Error
            Trace.TraceError("Error : " & objException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objException
        Finally
            objWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' Each guard returns its non-Ok state straight away, so later checks run only when every
    ''' earlier one passed. The order matters: the edit-mode check and the workbook lookup both come
    ''' before the checks that use objWorkbook.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim objReadyState As AssignedUnit.ReadyState
        Dim objreadyState1 As AssignedUnit.ReadyState
        Dim objreadyState2 As AssignedUnit.ReadyState
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' The application is activated after the common tasks and before the edit-mode check.
            My.Component.ApplicationManager.Activate()

            'IsInEditMode 
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' The path is built exactly as in Init, from the destination folder and
            ' File_DestinationName_1, so the lookup targets the copied workbook.
            objReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, objWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If objReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Vérif qu'il n'y a pas d'autres classeurs ouvert que le classeur active 
            objReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'IsWorkBookActive 
            'Pas activer l'application car si le fichier est en lecture seul on ne peu pas afficher de boite de message 
            objReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, objWorkbook)
            ' This check is run without activating the application first, as the note above
            ' explains.
            If objReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Vérif du nombre de feuilles 
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objWorkbook)
            If objReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Vérif des noms des feuilles 
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objWorkbook)
            If objReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Vérif présence du commentaire 
            objreadyState1 = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkbook, 1, "D91")
            objreadyState2 = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkbook, 1, "D92")
            ' With And, both IsCommentOK calls always run, and the guard fails only when neither
            ' one is Ok. For example, if the D91 check fails but the D92 check is Ok, the method
            ' carries on. When both fail, the D91 state is the one returned.
            If objreadyState1.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok And objreadyState2.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objreadyState1
            End If

            'On vérifie qu'il y a 1 listobject sur la feuille 1 
            objReadyState = My.Component.PreTest.IsListObjectsNumberOk(Me.Resources, objWorkbook.Sheets(1))
            ' Test reads ListObjects(1) on this same first sheet, so this count check is what has
            ' to pass before Test relies on that list.
            If objReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch ExceptionWindows As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, e)
            objException.ErrorNumber = enuExceptionNumber.AU4x5604_PreTest_Error
            Trace.TraceError("Error : " & objException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objException
        Finally
            objWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest runs only after every guard above has passed.
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' A new Result is assigned to result on every call. The returned ReadyState is Ok whether the
    ''' score is 0 or 100, so the caller must read the verdict from result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objListObject As Microsoft.Office.Interop.Excel.ListObject = Nothing
        Dim objRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim objCommon As New Tools.Common

        result = New Plugin.Interfaces.AssignedUnit.Result
        objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        objWorksheet = objWorkbook.Sheets(1)
        objListObject = objWorksheet.ListObjects(1)
        objRange = objWorksheet.Range("D91")

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            '== On vérifie que la case à cocher n'est pas coché 
            If objListObject.ShowTotals = False Then
                ' A list whose ShowTotals is False fails at once with score 0 and the
                ' Html_Response_A message, and the formula is never looked at.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            '== On vérifie qu'on a une formule 
            If objRange.Formula.ToString <> objCommon.convertListSeparator(Me.Resources.GetStringValue("Var_FormulD91")) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is reached only when the totals row is shown and D91 holds exactly the expected
            ' formula text.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ExceptionWindows As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, e)
            objException.ErrorNumber = enuExceptionNumber.AU4x5604_Test_Error
            Trace.TraceError("Error : " & objException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objException
        Finally
            objWorkbook = Nothing
            objWorksheet = Nothing
            objListObject = Nothing
            objRange = Nothing
            objCommon = Nothing
        End Try
        ' The trace is closed with the tag "Ok", which separates a full pass from the two
        ' Html_Response_A exits that close it with that key.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' The common tasks are checked first, then edit mode. After that the working file is closed,
    ''' other files are closed, user settings are restored, and finally every file in the Jalralor
    ''' folders is closed.
    ''' </summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyState As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state gets extra handling: the Jalralor folder files are closed first.
                ' The original None state is still returned unless that closing step itself fails,
                ' in which case its state is returned instead. Other non-Ok states are returned
                ' directly.
                If objReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objReadyState2 As Plugin.Base.AssignedUnit.ReadyState
                    objReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If objReadyState2.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objReadyState2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'Test Failed testcomplete --> Application can not be rendering 
                Return objReadyState
            End If

            'IsInEditMode 
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' The edit-mode guard runs again here before any file is closed.
            If objReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Test 2 cas possibles 
            'cas 1 = aucun action de clic droit <masquer les totaux> n'as été faite --> Ne pas faire de modif sur le classeur --> Fermer sans sauvegarder et sans fenêtre de dialogue classeur modifié 

            'cas 2 = Masquage des totaux --> Autre cas relatifs à des modifications de fichiers -> Fermer et rendre automatiquement le classeur en écrase toutes modifications --> (Ce cas sous test se doit de faire une sauvegarde en écrasant le fichier vert) 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermer les autres fichiers non sauvegardés 
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The result of CloseWorkingFile above is not checked, but the result of
            ' CloseOtherFiles is. A failure here also means RestoreParamUser and the final folder
            ' sweep are never reached.
            If objReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'restore user setting 
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            '== Fermeture de tous les fichiers Jalralor 
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            ' The folder sweep runs last, after user settings are restored. It uses the
            ' destination folder and the template folder, both resolved with Resources.
            If objReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch ExceptionWindows As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
            objException.ErrorNumber = enuExceptionNumber.AU4x5604_TestComplete_Error
            Trace.TraceError("Error : " & objException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only when every step above returned Ok.
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
