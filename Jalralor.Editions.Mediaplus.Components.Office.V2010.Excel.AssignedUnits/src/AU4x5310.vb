' Builds and grades an Excel exercise in which the learner must set columns A and B to repeat at
' the top of each printed page. The overridden lifecycle methods run in a fixed order. PreInit
' checks the host, a printer and common tasks, then saves the user's settings. Init copies the
' template workbook and opens it, and InitComplete prepares it and saves it. PreTest gates grading
' on a chain of checks, Test scores the page setup of the first sheet, and TestComplete closes
' files and restores the settings saved in PreInit. Any unexpected exception in a phase is wrapped
' in a WindowsApplicationException that carries that phase's error code.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Excel.Component
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports PluginComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Classe de mise à jour pour l'Au AU4x5310 : Exercice - Imprimer les colonnes... en haut d'une page
''' </summary>
''' <remarks></remarks>
Friend Class AU4x5310
        Inherits AssignedUnitModel
    ''' <summary>
    ''' Enumération des codes erreurs spéccifiques aux traitements métiers de la classe
    ''' </summary>
    ''' <remarks></remarks>
        Private Enum enuExceptionNumber
#Region "Codes erreurs des étapes PreInit->TestComplete"
            ''' <summary>
            ''' Each lifecycle phase has its own code, which is set on the
            ''' WindowsApplicationException when a non-application exception is wrapped in that
            ''' phase.
            ''' </summary>
            AU4x5310_PreInit_Error = 2179681
            AU4x5310_Init_Error = 2179682
            AU4x5310_InitComplete_Error = 2179683
            AU4x5310_PreTest_Error = 2179685
            AU4x5310_Test_Error = 2179686
            AU4x5310_TestComplete_Error = 2179687
#End Region

#Region "Code erreurs spécifiques à la classe AU4x5310"
#End Region
        End Enum

        ''' <summary>
        ''' Holds the user settings returned by SaveParamUser in PreInit, which are handed back to
        ''' RestoreParamUser in TestComplete; it stays Nothing if PreInit returns before reaching
        ''' the save.
        ''' </summary>
        Private pioUserParameters As Tools.UserParameters

        Public Sub New()
        End Sub

#Region "Champs"
    ''' <summary>Obtient l'identifiant unique de cet AssignedUnit.</summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get

    End Property

    ''' <summary>
    ''' Gives a typed view of the pioPaths field; DirectCast passes Nothing through but throws
    ''' InvalidCastException if the stored object is not a Component.Paths.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"
    ''' <summary>
    ''' Préinitialisation de l'AU
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path below, including the early returns and both catch blocks, closes this
        ' trace before leaving, so the trace calls stay paired.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' *******************************************************************************
            ' 1. initialisations non visuelles : OBLIGATOIRES
            ' *******************************************************************************
            'Contrôle de l'application hôte 
            Dim coReadyStateApp As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An invalid host application stops PreInit right away and returns its non-Ok state,
            ' so the common tasks, the printer check and the settings save are skipped.
            If coReadyStateApp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return coReadyStateApp
            End If

            'Contrôles communs (proc stockée au niveau du composant)
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            'Contrôle de la présence d'une imprimante
            coReadyStateApp = My.Component.ApplicationManager.IsPrinterExist(Me.Resources)
            ' The exercise is about print titles, so a missing printer ends PreInit here with that
            ' state and no user settings are saved.
            If coReadyStateApp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return coReadyStateApp
            End If

            ' This runs only after all the checks above have passed; TestComplete later restores
            ' exactly this object.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch genEx As Exception
            ' Application exceptions are rethrown unchanged above; anything else is wrapped here,
            ' keeping the original as the inner exception, and gets the PreInit error code.
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, genEx)
            AppEx.ErrorNumber = enuExceptionNumber.AU4x5310_PreInit_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw AppEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when every check returned Ok.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Initialisation, mise en place de l'AssignedUnit
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim Fichiers As PluginComponent.FileInfos
        Dim folder As PluginComponent.FolderInfos
        Dim classeur As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' The steps run in order: copy the template, open the copy, maximise its window, then run
        ' the component's final init tasks.
        Try
            ' 1 copie du patron
            folder = New PluginComponent.FolderInfos
            ' The template is taken from the source folder and copied to the folder the paths
            ' object gives for these resources; PreTest later builds the same path to find the
            ' workbook again.
            folder.SourceFolder = Paths.SourceFilePath
            folder.DestinationFolder = Paths(Me.Resources)
            ' A single file pair is queued, mapping the source name File_SourceName_1 to the
            ' destination name File_DestinationName_1, so the learner works on a copy and never on
            ' the template itself.
            Fichiers = New PluginComponent.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folder.FileInfosList.Add(Fichiers)
            PluginComponent.FileSystem.FileCopy(folder)

            ' The copy is opened from the destination folder under its destination name and turned
            ' into a full path, so the workbook Excel opens is the one that was just copied.
            classeur = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(folder.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            classeur.Activate()

            ' The window is maximised only when a workbook reference was obtained.
            If classeur IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState =
                    Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' The final tasks receive the source path and the full path of the exercise folder
            ' inside the personal folder.
            My.Component.Init.FinalTasks(Me.Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch genEx As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, genEx)
            AppEx.ErrorNumber = enuExceptionNumber.AU4x5310_Init_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw AppEx
        Finally
            ' The local references are cleared in Finally, so they are dropped whether Init
            ' succeeds or throws.
            classeur = Nothing
            Fichiers = Nothing
            folder = Nothing
        End Try
        
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Finalisation, restitution éventuelle des paramêtres PreInit
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim classeur As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' This works on the active workbook, which is the copy that Init opened and activated
            ' just before.
            classeur = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Each array row pairs a sheet index with a cell address, so this places the comment
            ' on sheet 1 at N22; PreTest step 8 later checks for a comment in that same cell.
            Dim afficherDeb As Object(,) = {{1, "N22"}}
            My.Component.InitComplete.CreateComment(Resources, classeur, afficherDeb)
            ' C1 is made the active cell before the freeze, so the freeze below splits at column
            ' C.
            Dim celAct As Object(,) = {{1, "C1"}}
            My.Component.InitComplete.ActiveCell(Resources, classeur, celAct)
            ' Excel freezes panes at the active cell, so with C1 active, columns A and B stay
            ' fixed while the rest of the sheet scrolls.
            My.Component.ApplicationManager.Application.ActiveWindow.FreezePanes = True
            ' Scrolling eight columns to the right hides part of the unfrozen area, while the
            ' frozen columns A and B stay in view.
            My.Component.ApplicationManager.Application.ActiveWindow.SmallScroll(ToRight:=8)
            ' Saving writes the comment, the active cell, the freeze and the scroll into the copy
            ' on disk before the learner starts work.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch genEx As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, genEx)
            AppEx.ErrorNumber = enuExceptionNumber.AU4x5310_InitComplete_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw AppEx
        Finally
            classeur = Nothing
        End Try
        
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    
    End Function

    ''' <summary>
    ''' Préparer le test
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim classeur As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        
        Try
            ' 1) Tâches communes
            Dim ReturnState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' The checks act as a chain of gates: the first non-Ok state is returned as is, so
            ' later checks run only when every earlier one passed.
            If ReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReturnState
            End If

            ' Excel is activated only after the common tasks have passed and before the edit-mode
            ' check.
            My.Component.ApplicationManager.Activate()

            ' 2) en mode EDITION
            ReturnState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReturnState
            End If

            ' 3) Fichier document
            ReturnState = My.Component.PreTest.GetWorkBook(Me.Resources, classeur, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If ReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReturnState
            End If

            ' 4) Fichier HIDE
            ReturnState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' This rejects the case where the exercise workbook has been hidden.
            If ReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReturnState
            End If

            ' 5) Fichier actif
            ReturnState = My.Component.PreTest.IsWorkBookActive(Resources, classeur)
            If ReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReturnState
            End If

            ' 6) Nombre De Feuilles
            ReturnState = My.Component.PreTest.IsSheetNumberOK(Resources, classeur)
            If ReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReturnState
            End If

            ' 7) Noms et ordre des Feuilles
            ReturnState = My.Component.PreTest.IsSheetsNameOK(Resources, classeur)
            If ReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReturnState
            End If

            ' 8)Présence d'un commentaire avec réponse écrite à l'intérieur
            ReturnState = My.Component.PreTest.IsCommentOK(Resources, classeur, 1, "N22")
            ' This confirms that the comment InitComplete placed at sheet 1, N22, is still
            ' present.
            If ReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReturnState
            End If


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch genEx As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, genEx)
            AppEx.ErrorNumber = enuExceptionNumber.AU4x5310_PreTest_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw AppEx
        Finally
            classeur = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest result is returned only after all eight gates have passed.
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Test de l'exercice
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim feuil1 As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim feuill1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' Result is passed ByRef and always replaced with a new object, even if an exception is
        ' thrown later.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' The workbook is read before the Try block, so a failure on this line is not wrapped with
        ' the Test error code.
        feuil1 = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")


        Try
            'la feuille 1
            feuill1 = feuil1.Sheets(1)
            'les colonnes A et B sont répétées sur chaque page

            If feuill1.PageSetup.PrintTitleColumns = "" Then
                ' The checks run in a fixed order and the first failure sets score 0 and its own
                ' message. An empty PrintTitleColumns is tested first, so "no title columns at
                ' all" gets Html_Response_B instead of the generic Html_Response_A.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                ' A failed answer is still a normal result: the returned state is Ok and the
                ' failure is carried only by Score and Message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' This is an exact string comparison, so only "$A:$B" passes; for example, "$A:$C" or
            ' "$A:$A" ends here with Html_Response_A.
            If feuill1.PageSetup.PrintTitleColumns <> "$A:$B" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Correct title columns combined with any repeated title rows still fails, with
            ' Html_Response_C.
            If feuill1.PageSetup.PrintTitleRows <> "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' aucune zone d'impression n'est définie
            If feuill1.PageSetup.PrintArea <> "" Then
                ' Any defined print area fails the answer with Html_Response_D, even when the
                ' title columns and rows are correct.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score 100 is reached only when the title columns are exactly $A:$B, there are no
            ' title rows and no print area is defined.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch genEx As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, genEx)
            AppEx.ErrorNumber = enuExceptionNumber.AU4x5310_Test_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw AppEx
        Finally
            feuil1 = Nothing
            feuill1 = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Nettoyage de tous les fichiers
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim coReturnState As AssignedUnit.ReadyState

        Try
            ' 1) commune
            coReturnState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok result from the common tasks ends TestComplete, and the working file is not
            ' closed normally or the settings restored.
            If coReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If coReturnState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Only for the None state are all files in the exercise and template folders
                    ' force-closed first; if that sweep fails, its state is returned instead of
                    ' the common one.
                    Dim coReturnCheckCloseFiles As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If coReturnCheckCloseFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return coReturnCheckCloseFiles
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return coReturnState
            End If

            ' 2)  si EDITION Fermeture du fichier document - sauvegarder avant de fermer 
            coReturnState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If coReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return coReturnState
            End If
            ' The working file is closed only once edit mode has been confirmed Ok.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' 3) On ferme tout les documents
            coReturnState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' If closing the other open files fails, TestComplete returns before restoring the
            ' user settings.
            If coReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return coReturnState
            End If
            ' 4) Restitution des paramètres Utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' 5) on vérifie que tout les docuement ont bien été fermés, dans le cas contraire on le ferme de force
            coReturnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' This final sweep force-closes anything still open in the exercise and template
            ' folders, after the user settings have been restored.
            If coReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return coReturnState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch genEx As Exception
            Dim AppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, genEx)
            AppEx.ErrorNumber = enuExceptionNumber.AU4x5310_TestComplete_Error
            Trace.TraceError("Error : " & AppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw AppEx
        End Try
        

        ' Unlike the other phases, TestComplete has no Finally block; each exit path closes the
        ' trace itself.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region


End Class
