' Runs one Excel exercise step through the phase overrides of AssignedUnitModel. PreInit checks
' that the required application is present and saves the user's settings in pioUserParameters,
' which TestComplete later restores. Init copies a workbook into the working folder and opens it,
' and InitComplete adds cell comments, sets the active cells and saves. PreTest runs a chain of
' checks on that workbook and stops at the first state that is not Ok. Test grades cell A13 of the
' first sheet into a Result, and TestComplete closes the files and restores the settings.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Interfaces = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' The grade is decided in Test through CheckA13Content, while IsCellsOK is the check specific to
''' this workbook and runs last in PreTest.
''' </summary>
Friend Class AU4x5109
    Inherits AssignedUnitModel

#Region "Constantes"

    ''' <summary>
    ''' Each value becomes the ErrorNumber of the WindowsApplicationException that the matching
    ''' method builds when it wraps an unexpected exception, so a logged number points back to one
    ''' method of this class.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        'Numéro de l'erreur de la procedure PreInit
        AU4x5109_PreInit_Error = &H214139

        'Numéro de l'erreur de la procedure Init
        AU4x5109_Init_Error = &H21413A

        'Numéro de l'erreur de la procedure InitComplete
        AU4x5109_InitComplete_Error = &H21413B

        'Numéro de l'erreur de la procedure PreTest
        AU4x5109_PreTest_Error = &H21413C

        'Numéro de l'erreur de la procedure Test
        AU4x5109_Test_Error = &H21413D

        'Numéro de l'erreur de la procedure TestComplete
        AU4x5109_TestComplete_Error = &H21413E

        'Numéro de l'erreur de la procedure CheckA13Content
        AU4x5109_CheckA13Content_Error = &H21413F

        'Numéro de l'erreur de la procedure IsCellsOK
        AU4x5109_IsCellsOK_Error = &H214140

    End Enum
#End Region

#Region "Membres"
    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and read only by TestComplete through RestoreParamUser,
    ''' so PreInit must have run first or Nothing is handed back for restoring.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Membres qui ne sont pas à  modifier !!! "

    'Ne pas modifier le Guid
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim id As System.Guid
            Return id
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so callers get the Component.Paths type directly, cast from the
    ''' shared base field pioPaths. The setter writes that same field, so the base class sees the
    ''' change too.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal val As Component.Paths)
            pioPaths = val
        End Set
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' Ajoutez ici toutes pré-initialisations avant  le chargement réel de l'AU
    ''' </summary>
    ''' <remarks>
    ''' A supprimer ou commenter si inutile
    ''' Cette procedure est la première procedure interne de la machine d'état
    ''' Les objets ne sont pas encore créés
    ''' Les éléments dont vous auriez besoin pour init ou preinit doivent être 
    ''' sauvegardé (fichier .ini, de base de registre ou autre)
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every way out of each method calls FinTrace with the same name, including early returns
        ' and both catch blocks, so any new exit path has to keep that pairing.
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreInit")
        Try
            'Vérifie si l'application requise est installée
            Dim lReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            ' A missing or invalid application is reported as a non-Ok state rather than an
            ' exception, and the base PreInit is then skipped.
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return lReadyState
            End If

            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName)

            ' The path to the source files goes along so the settings can be stored there;
            ' TestComplete passes the same path back to RestoreParamUser.
            pioUserParameters = My.Component.PreInit.SaveParamUser(MyBase.Resources, Paths.SourceFilePath)

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' A WindowsApplicationException is rethrown above unchanged, which keeps an error
            ' numbered deeper down from being wrapped twice. Any other exception is wrapped here
            ' with this method's number, logged through Trace.TraceError and then thrown.
            Dim exApl As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString, _
                ex)

            exApl.ErrorNumber = enuExceptionNumber.AU4x5109_PreInit_Error
            Trace.TraceError("Error : " & exApl.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw exApl

        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")

        ' Reached only when the application check returned Ok and no exception occurred.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Ajoutez ici toutes les initialisations concernant cette donnée
    ''' </summary>
    ''' <remarks>
    ''' Vous devez de toutes façons implémentée au moins la methode initComplet, executée 
    ''' une fois que tous les objets ont été correctement initialisés. C'est dans la methode 
    ''' initComplet que s'effectue toute opération sur les objets
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")

        Dim oDestinationFile As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oInfosList As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oWorkbook As ExcelInterop.Workbook = Nothing
        Try
            'Création des chemins de travail
            oInfosList = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The workbook is copied from the source folder into the folder given by
            ' Paths(Resources). PreTest and TestComplete use that same folder to find and close
            ' the working copy.
            oInfosList.SourceFolder = Paths.SourceFilePath
            oInfosList.DestinationFolder = Paths(Resources)
            ' A single FileInfos pairs the resource-named source file with its destination name,
            ' so the file is renamed while FileCopy copies it.
            oDestinationFile = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            oInfosList.FileInfosList.Add(oDestinationFile)

            ' Copie du fichier Excel de Résolution au bon emplacement  
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oInfosList)

            ' Ouverture du fichier Excel
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                IO.Path.GetFullPath(IO.Path.Combine(oInfosList.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            CType(oWorkbook, ExcelInterop._Workbook).Activate()
            If Not (oWorkbook Is Nothing) Then
                ' Taille de la feuille de calculs
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If


            ' The last argument is the full path of the exercise folder inside the personal
            ' folder.
            My.Component.Init.FinalTasks(MyBase.Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exApl As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, _
            ex)

            exApl.ErrorNumber = enuExceptionNumber.AU4x5109_Init_Error
            Trace.TraceError("Error : " & exApl.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw exApl

        Finally
            ' Only the local references are cleared here. The workbook stays open in Excel for
            ' InitComplete, which finds it again through ActiveWorkbook.
            oWorkbook = Nothing
            oDestinationFile = Nothing
            oInfosList = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Ajoutez ici toutes les commandes permettant de mettre en état le diapo
    ''' </summary>
    ''' <remarks>
    ''' N'oubliez pas d'appeler à la fin MyBase.InitComplete()
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")

        Dim oWorkbook As ExcelInterop.Workbook = Nothing

        Try
            ' Depends on Init having opened and activated the copied workbook. If another workbook
            ' is active at this point, the comments are added to that one instead.
            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Each row pairs a number with a cell address. PreTest checks the same pairs through
            ' IsCommentOK, (1, "D11") and (2, "D11"), so changing one of them here means changing
            ' it there too.
            Dim Column_A As Object(,) = {{1, "D11"}, {2, "D11"}}
            'on inllumine la cellule par un commentaire donnant une indication

            My.Component.InitComplete.CreateComment(Resources, oWorkbook, Column_A)
            ' The array is reused with new pairs for ActiveCell, passed in the order (2, "A1")
            ' then (1, "A2").
            Column_A = {{2, "A1"}, {1, "A2"}}
            My.Component.InitComplete.ActiveCell(Resources, oWorkbook, Column_A)

            ' Saving writes the comments and the active cells into the working copy before the
            ' learner starts on it.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim exApl As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, _
                ex)

            exApl.ErrorNumber = enuExceptionNumber.AU4x5109_InitComplete_Error
            Trace.TraceError("Error : " & exApl.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw exApl

        Finally
            oWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function
#End Region

#Region "PreTest"

    ''' <summary>
    ''' Toutes les tâches à effectuer avant le passage 
    ''' de la machine d'état à la phase Test
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim lReadyState As AssignedUnit.ReadyState
        Dim oWorkbook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")

        Try
            ' Each check below returns its own state as soon as it is not Ok. That makes the order
            ' matter: the first failing check decides which message or action the caller gets, and
            ' IsCellsOK runs only once all the others have passed.
            lReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' Brings the application forward before the edit-mode check, so the remaining checks
            ' run against the running Excel instance.
            My.Component.ApplicationManager.Activate()

            lReadyState = My.Component.PreTest.IsInEditMode(MyBase.Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            ' recupération workbook
            lReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Paths(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            ' Le fichier ne doit pas être en cache
            lReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            lReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkbook)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            ' vérification sur le nombre de feuilles de calcul
            lReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkbook)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            ' vérification sur le nom des feuilles de calcul
            lReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkbook)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            ' Vérification si la première feuille de calcul est active
            lReadyState = My.Component.PreTest.IsSheetActive(MyBase.Resources, CType(oWorkbook.Sheets(1), ExcelInterop.Worksheet))
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            ' Vérification si la cellule A13 existe et contient du texte
            Dim Column_A As Object(,) = New Object(0, 1) {{1, "A13"}}
            lReadyState = My.Component.PreTest.IsValidCell(Me.Resources, oWorkbook, Column_A)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            ' vérification des commentaires que l'on a inserré
            lReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkbook, 1, "D11")
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            lReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkbook, 2, "D11")
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' fonction propre au fichier
            lReadyState = IsCellsOK(Me.Resources, oWorkbook)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return lReadyState
            End If

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exApl As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString(), _
                ex)

            exApl.ErrorNumber = enuExceptionNumber.AU4x5109_PreTest_Error
            Trace.TraceError("Error : " & exApl.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw exApl

        Finally
            oWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")

        ' The base PreTest is reached only when every check returned Ok.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Vérification du bon exécution technique dans la procédure actuelle
    ''' Pour spécifier quelle erreur apparait en cas d'échec, renseigner alors result.Message
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oWorkbook As ExcelInterop.Workbook = Nothing
        Dim oSheet As ExcelInterop.Worksheet = Nothing

        ' A fresh Result is assigned on every call, so nothing from an earlier run carries over to
        ' the caller.
        result = New Interfaces.AssignedUnit.Result()
        ' This line runs before the Try, so an exception while reading ActiveWorkbook reaches the
        ' caller without the Test error number.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Test")

        Try

            oSheet = CType(oWorkbook.Sheets(1), ExcelInterop.Worksheet)
            ' When A13 is wrong, CheckA13Content has already set Score to 0 and set the message.
            ' The state is still Ok, because pass or fail is carried in result and not in the
            ' ReadyState.
            If Not CheckA13Content(result, oSheet) Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_A ou B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only a passing A13 reaches this point, and it gets the full score with the
            ' congratulation text.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim exApl As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString, _
            ex)

            exApl.ErrorNumber = enuExceptionNumber.AU4x5109_Test_Error
            Trace.TraceError("Error : " & exApl.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw exApl

        Finally
            oWorkbook = Nothing
            oSheet = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Ajouter ici toutes les commandes de nettoyage ou de fermetures des applications externes
    ''' </summary>
    ''' <remarks>
    ''' N'oubliez pas d'appeler à la fin MyBase.TestComplete()
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")

        Try
            ' A state of None gets special handling. Files in the folders from Paths(Resources)
            ' and Paths.TemplateFolder(Resources) are closed first. If that closing fails, its own
            ' state is returned; otherwise the original None is returned.
            Dim lReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If lReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim res As AssignedUnit.ReadyState
                    ' Fermeture de tous les fichiers dans les dossiers Jalralor
                    res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return res
                    End If
                End If
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return lReadyState
            End If

            ' Reuses the PreTest edit-mode check, so nothing is closed while it does not return
            ' Ok.
            lReadyState = My.Component.PreTest.IsInEditMode(MyBase.Resources)

            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return lReadyState
            End If

            ' Closes the working file, passing 1 as its second argument, before the other files
            ' are dealt with.
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            ' Ferme tous les fichiers ouverts sauf le fichier de résolution
            lReadyState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            ' gestion des erreurs : c'est toutes les erreurs qui vont être control2es 
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return lReadyState
            End If
            ' Restauration des paramètres utilisateur pour Word et Excel
            My.Component.TestComplete.RestoreParamUser(MyBase.Resources, Paths.SourceFilePath, pioUserParameters)

            ' Vérifie qu'il n'y a pas d'autres fichiers ouverts
            ' Fermeture de tous les fichiers dans les dossiers Jalralor
            lReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return lReadyState
            End If


        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exApl As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, _
                ex)

            exApl.ErrorNumber = enuExceptionNumber.AU4x5109_TestComplete_Error
            Trace.TraceError("Error : " & exApl.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw exApl

        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")

        ' Reached only when every step above returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Functions"

    ''' <summary>
    ''' Verification le/les page(s).
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks>
    ''' AssignedUnit 4x5109
    ''' </remarks>
    Private Function CheckA13Content(ByRef result As Interfaces.AssignedUnit.Result, ByVal oSheet As ExcelInterop.Worksheet) As Boolean
        Dim oRange As ExcelInterop.Range = Nothing

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "CheckA13Content")

        Try

            ' Only the first worksheet, which Test passes in, is read.
            oRange = oSheet.Range("A13")

            ' An empty A13 gets its own message (Html_Response_A), which keeps the ToString calls
            ' below from running on Nothing.
            If oRange.Value Is Nothing Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "CheckA13Content", "Html_Response_A-False")
                Return False
            End If

            ' Only the cell text is lowercased, not the resource value, so a resource with upper
            ' case letters can never match. One trailing space is allowed. For example, if
            ' Var_ValueA13 were "abc", then "ABC" and "Abc " pass, while " abc" and "abc  " fail.
            If oRange.Value.ToString.ToLower <> MyBase.Resources.GetStringValue("Var_ValueA13") _
               And oRange.Value.ToString.ToLower <> MyBase.Resources.GetStringValue("Var_ValueA13") & " " Then
                result.Score = 0
                ' Html_Response_B shows the learner's own entry by putting the raw cell text,
                ' without lowercasing, in place of "#1".
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B").Replace("#1", oRange.Value.ToString)
                TraceHelp.FinTrace(MyBase.GetType.ToString, "CheckA13Content", "Html_Response_B-False")
                Return False
            End If

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "CheckA13Content")
            Throw

        Catch ex As Exception
            Dim exApl As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de vérification de la fonction CheckA13Content du point : " & MyBase.GetType.ToString(), _
                ex)

            exApl.ErrorNumber = enuExceptionNumber.AU4x5109_CheckA13Content_Error
            Trace.TraceError("Error : " & exApl.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "CheckA13Content")
            Throw exApl

        Finally
            oRange = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "CheckA13Content", "True")
        Return True

    End Function

    ''' <summary>
    ''' Vérifie s'il y a pas de formule d'erreur dans A13
    ''' </summary>
    ''' <remarks>
    ''' AssignedUnit 4x5109
    ''' </remarks>
    Private Function IsCellsOK(ByVal oResources As V1.ResourceManager, ByVal oWorkbook As ExcelInterop.Workbook) As AssignedUnit.ReadyState

        Dim oMessage As New MessageBoxContent
        Dim oSheet As ExcelInterop.Worksheet = Nothing
        Dim oExcel1 As ExcelInterop.Range = Nothing
        Dim oTools As New Tools.Common

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "IsCellsOK")

        Try

            ' Reads A13 on the first sheet, the same cell that Test later grades.
            oSheet = CType(oWorkbook.Sheets(1), ExcelInterop.Worksheet)
            oExcel1 = oSheet.Range("A13")

            'Check if cell A13 has an error formula
            If oTools.isErrorFormula(oExcel1, oResources) Then
                With oMessage
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace(MyBase.GetType.ToString, "IsCellsOK", "ShowDialogAndStartAgain")
                ' This state, with its warning message, asks the caller to show the dialog and run
                ' the checks again, so grading does not go ahead.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessage)
            End If

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "IsCellsOK")
            Throw

        Catch ex As Exception
            Dim exApl As New WindowsApplicationException( _
                "Une erreur est survenue la vérification de la fonction IsCellsOK du point : " & MyBase.GetType.ToString(), _
                ex)

            exApl.ErrorNumber = enuExceptionNumber.AU4x5109_IsCellsOK_Error
            Trace.TraceError("Error : " & exApl.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "IsCellsOK")
            Throw exApl

        Finally
            oSheet = Nothing
            oExcel1 = Nothing
            oTools = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "IsCellsOK", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

End Class
