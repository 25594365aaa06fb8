' Runs one Word exercise through the assigned-unit lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each overriding the AssignedUnitModel step and returning a
' ReadyState. PreInit saves the application settings into pioUserParameters. Init copies the
' exercise file into the personal folder and opens it, and InitComplete records the seven
' formatting-mark view flags of the active window before clearing them all. Test scores 100 when
' the marks are shown again and 0 otherwise, and TestComplete restores the document and
' application settings, calls RestoreUser104 to put the recorded flags back, and closes the files.
' Fields written in PreInit and InitComplete are read in TestComplete, so one instance must carry
' the whole run. Every method pairs DebutTrace with FinTrace before each return and in each catch,
' lets WindowsApplicationException pass unchanged, and wraps any other exception with its own
' number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.ErrorHelp
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.ExceptionHelp
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.DocumentHelp
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.DocumentTestHelp
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.OfficeHelp
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.WorkSpaceHelp
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.TraceHelp

Friend Class AU3x5104
    Inherits AssignedUnitModel


''' <summary>
''' Snapshot of the active window's view flags, taken in InitComplete before they are cleared and
''' written back in RestoreUser104; they stay False if InitComplete never ran, so a restore would
''' then turn every mark off.
''' </summary>
Private bShowTabs As Boolean
Private bShowSpaces As Boolean
Private bShowParagraphs As Boolean
Private bShowHyphens As Boolean
Private bShowHiddenText As Boolean
Private bShowObjectAnchors As Boolean
''' <summary>
''' Kept apart from the six specific flags because ShowAll is cleared first in InitComplete and
''' restored last in RestoreUser104.
''' </summary>
Private bShowAllMarks As Boolean

''' <summary>
''' Filled by SaveParamApplication in PreInit, then handed to SaveParamDocument in Init and to
''' RestoreParamDocument and RestoreParamApplication in TestComplete, so it is Nothing until PreInit
''' gets that far.
''' </summary>
Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools.UserParameters

'Code d'erreur

Private Enum enuExceptionNumber

    ''' <summary>
    ''' One error number per method, consecutive from PreInit to RestoreUser104, set on the
    ''' WindowsApplicationException that wraps any other exception raised in that method.
    ''' </summary>
    AU3x5104_PreInit_Error = 2203352

    AU3x5104_Init_Error = 2203353

    AU3x5104_InitComplete_Error = 2203354

    AU3x5104_PreTest_Error = 2203355

    AU3x5104_Test_Error = 2203356

    AU3x5104_TestComplete_Error = 2203357

    AU3x5104_RestoreUser104_Error = 2203358
End Enum


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retourne l'allocation d'un identifiant du composant
    ''' </summary>
    ''' <returns>Un Guid</returns>
    ''' <remarks>L'Id Propriété devra impérativement être unique et l'attribution 
    ''' effectuée par le demandeur du développement</remarks>
    ''' -----------------------------------------------------------------------------
Public Overrides ReadOnly Property Guid() As System.Guid
    Get

    End Get
End Property


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Chemin du composant
    ''' </summary>
    ''' <returns>Une string</returns>
    ''' <remarks>Il se constitue ainsi :
    ''' \Exercices</remarks>
    ''' -----------------------------------------------------------------------------
Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths
    Get
        ' Shadows the base member and exposes the inherited pioPaths field as the Word component
        ' Paths type; CType throws InvalidCastException if the field holds an object of an
        ' unrelated type.
        Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths)
    End Get
    Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.Component.Paths)
        ' Writes the same field the getter casts, so a value set here is what every
        ' FullTemplatePath and FullPersonalPath call in this class reads.
        pioPaths = Value
    End Set
End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Activités a executer juste avant que l'application ne cree l'object invisible
    ''' et que le document ne soit ouvert.
    ''' </summary>
    ''' <returns>Une structure de type ReadyState indiquant si l'on peut procéder au
    ''' chargement du document.</returns>
    ''' -----------------------------------------------------------------------------
Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

    ' Each exit below calls FinTrace with the same method name so the trace entries stay paired.
    DebutTrace(Me.GetType.ToString(), "PreInit")

    Try

        'Vérification de la prèsence de l'application
        Dim eReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
        ' A missing application stops the run here: the non-Ok ReadyState goes back to the caller,
        ' and no folder is emptied and no setting saved.
        If eReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString(), "PreInit")
            Return eReadyState
        End If

        'Vidage du contenu du dossier de Template
        Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))

        ' Vidage du fichier des erreurs s'il existe
        My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

        ' Sauvegarde des parametre de l'application
        pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

    Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
        ' Exceptions already wrapped as WindowsApplicationException are rethrown unchanged and
        ' keep their own error number; only other exceptions get AU3x5104_PreInit_Error.
        FinTrace(Me.GetType.ToString(), "PreInit")
        Throw
    Catch ex As Exception

        Dim WinAppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)

        WinAppEx.ErrorNumber = enuExceptionNumber.AU3x5104_PreInit_Error

        ' The wrapped exception, inner exception included, goes to the trace listeners before it
        ' is thrown.
        Trace.TraceError("Error : " & WinAppEx.ToString())

        FinTrace(Me.GetType.ToString(), "PreInit")

        Throw WinAppEx
    Finally

    End Try

    FinTrace(Me.GetType.ToString(), "PreInit")

    ' Reached only when every step succeeded; the final ReadyState comes from the base class, not
    ' from the checks above.
    Return MyBase.PreInit()

End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Doit permettre de lancer le chargement du document.
    ''' </summary>
    ''' <returns>Une structure de type ReadyState indiquant si l'on peut procéder au
    ''' chargement du document.</returns>
    ''' -----------------------------------------------------------------------------
Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

    ' Only a local reference; the outer Finally clears it but never closes the document, which
    ' stays open in Word for the user to work on.
    Dim docCurrent As Microsoft.Office.Interop.Word.Document = Nothing
    DebutTrace(Me.GetType.ToString(), "Init")

    Try

        Dim FolderInfosLocal As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim FileInfosInfosLocal As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            ' Builds one copy job: the source folder, the personal destination folder and a single
            ' file pair whose names come from the resources.
            FolderInfosLocal = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()

            FolderInfosLocal.SourceFolder = Paths.SourceFilePath
            FolderInfosLocal.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' The key File_DestinationName_1 names the copied file; PreTest rebuilds the same path
            ' from it to find the document, so both places must use the same key.
            FileInfosInfosLocal = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfosLocal.FileInfosList.Add(FileInfosInfosLocal)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfosLocal)

            'Ouverture du Document
            With My.Component.ApplicationManager.Application
                ' The path is the destination folder combined with the destination name and
                ' normalized by GetFullPath, which is the file FileCopy just wrote.
                docCurrent = .Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FolderInfosLocal.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
                docCurrent.Activate()
                ' Maximizes the application's active window, which after Activate is the window of
                ' the document just opened.
                If Not docCurrent Is Nothing Then .ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End With

            ' Passes the pioUserParameters object filled in PreInit, the same one TestComplete
            ' later restores from.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception

            Dim WinAppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)

            WinAppEx.ErrorNumber = enuExceptionNumber.AU3x5104_Init_Error

            Trace.TraceError("Error : " & WinAppEx.ToString())

            FinTrace(Me.GetType.ToString(), "Init")

            Throw WinAppEx
        Finally
            ' Drops the copy-job objects whether the copy and the open succeeded or not.
            FolderInfosLocal = Nothing
            FileInfosInfosLocal = Nothing
        End Try

    Finally

        ' Only the reference is cleared; the opened document is left as it is.
        docCurrent = Nothing

    End Try

    FinTrace(Me.GetType.ToString(), "Init")

    Return MyBase.Init()

End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Doit permettre de faire les initialisations de contexte à effectuées après
    ''' le chargement du document.
    ''' </summary>
    ''' <returns>Une structure de type ReadyState indiquant si l'on peut procéder au
    ''' test du document.</returns>
    ''' <remarks>Sauvegarde des options d'affichage modifiées par ce module</remarks>
    ''' -----------------------------------------------------------------------------
Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

    Dim docCurrent As Microsoft.Office.Interop.Word.Document = Nothing
    DebutTrace(Me.GetType.ToString(), "InitComplete")

    Try

        ' All seven flags are read before any is changed; reading them after the assignments below
        ' would store False, and RestoreUser104 could not give back the user's original view.
        bShowTabs = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowTabs
        bShowSpaces = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowSpaces
        bShowParagraphs = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowParagraphs
        bShowHyphens = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowHyphens
        bShowHiddenText = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowHiddenText
        bShowObjectAnchors = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowObjectAnchors
        bShowAllMarks = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll

        ' ShowAll is cleared before the six specific flags, so after this block every mark flag of
        ' the window is False and the Test condition holds, giving a score of 0 until the view is
        ' changed.
        My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll = False

        My.Component.ApplicationManager.Application.ActiveWindow.View.ShowTabs = False
        My.Component.ApplicationManager.Application.ActiveWindow.View.ShowSpaces = False
        My.Component.ApplicationManager.Application.ActiveWindow.View.ShowParagraphs = False
        My.Component.ApplicationManager.Application.ActiveWindow.View.ShowHyphens = False
        My.Component.ApplicationManager.Application.ActiveWindow.View.ShowHiddenText = False
        My.Component.ApplicationManager.Application.ActiveWindow.View.ShowObjectAnchors = False

    Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "InitComplete")
        Throw
    Catch ex As Exception

        Dim WinAppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)

        WinAppEx.ErrorNumber = enuExceptionNumber.AU3x5104_InitComplete_Error

        Trace.TraceError("Error : " & WinAppEx.ToString())

        FinTrace(Me.GetType.ToString(), "InitComplete")

        Throw WinAppEx
    Finally
        docCurrent = Nothing
    End Try

    ' Reached only if reading and clearing all flags succeeded.
    FinTrace(Me.GetType.ToString(), "InitComplete")

    Return MyBase.InitComplete()

End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Doit permettre de faire les initialisations de contexte à effectuées avant
    ''' l'execution de la méthode de test.
    ''' </summary>
    ''' <returns>Une structure de type ReadyState indiquant si l'on peut procéder au
    ''' test du document.</returns>
    ''' -----------------------------------------------------------------------------
Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

    Dim docCurrent As Microsoft.Office.Interop.Word.Document = Nothing
    DebutTrace(Me.GetType.ToString(), "PreTest")

    Try

        'on vérifie l'existence de la Bookmark

        With Me.Resources
            Dim eReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Checks run in a fixed order, and the first non-Ok ReadyState is returned as is, so
            ' later checks are skipped; for example, a missing bookmark returns before
            ' ModePrintPreview is called.
            eReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If eReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return eReadyState
            End If

            ' The application is brought forward before the document is located and checked for
            ' being active.
            My.Component.ApplicationManager.Activate()

            ' GetDocument fills docCurrent by reference with the document at the same path Init
            ' opened; the next two checks use that reference.
            eReadyState = My.Component.PreTest.GetDocument(Me.Resources, docCurrent, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullPersonalPath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If eReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return eReadyState
            End If

            eReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, docCurrent)
            If eReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return eReadyState
            End If

            ' A one-element list holding the single bookmark name the exercise document must
            ' contain.
            Dim strSignetList(0) As String
            strSignetList(0) = "e01"

            eReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, docCurrent, strSignetList)
            If eReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return eReadyState
            End If

            ' ModePrintPreview receives only the resources, not docCurrent.
            eReadyState = My.Component.PreTest.ModePrintPreview(Me.Resources)
            If eReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return eReadyState
            End If

        End With

    Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "PreTest")
        Throw
    Catch ex As Exception

        Dim WinAppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)

        WinAppEx.ErrorNumber = enuExceptionNumber.AU3x5104_PreTest_Error

        Trace.TraceError("Error : " & WinAppEx.ToString())

        FinTrace(Me.GetType.ToString(), "PreTest")

        Throw WinAppEx

    Finally
        docCurrent = Nothing
    End Try

    FinTrace(Me.GetType.ToString(), "PreTest")

    Return MyBase.PreTest()

End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de réaliser les tests nècéssaires à la vérification de la procédure.
    ''' </summary>
    ''' <param name="result">Passé par reférence, cette structure doit retourner le résultat
    ''' du test dans sa prppriété Score. Elle peut également retourner, via les propriétés
    ''' ResultName, ResultValueInt et ResultValueStr des indicateurs pouvant servir au 
    ''' traitements base line ou autres.</param>
    ''' <returns>Une structure de type ReadyState indiquant si l'on peut poursuivre 
    ''' avec les taches relatives au pret test de la procédure</returns>
    ''' <remarks>Test de la présence des caractères non imprimables</remarks>
    ''' -----------------------------------------------------------------------------
Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

    Dim docCurrent As Microsoft.Office.Interop.Word.Document = Nothing
    DebutTrace(Me.GetType.ToString(), "Test")

    ' result is replaced with a new object before anything else, so any value the caller passed in
    ' is discarded.
    result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

    ' The test reads the view of whichever document is active, which is not necessarily the copied
    ' exercise file.
    docCurrent = My.Component.ApplicationManager.Application.ActiveDocument

    Try

        ' Fails when ShowAll is off and at least one of the six flags is off; VB And and Or
        ' evaluate every operand, so all flags are read. Example: ShowAll False, ShowTabs True,
        ' ShowSpaces False gives 0; ShowAll True gives 100 whatever the six flags are; ShowAll
        ' False with all six True also gives 100.
        If docCurrent.ActiveWindow.View.ShowAll = False And (docCurrent.ActiveWindow.View.ShowTabs = False Or docCurrent.ActiveWindow.View.ShowSpaces = False Or docCurrent.ActiveWindow.View.ShowParagraphs = False Or docCurrent.ActiveWindow.View.ShowHyphens = False Or docCurrent.ActiveWindow.View.ShowHiddenText = False Or docCurrent.ActiveWindow.View.ShowObjectAnchors = False) Then

            ' A failed test still returns Ok: the ReadyState only reports that the step ran, and
            ' the outcome is carried in Score and Message.
            result.Score = 0
            result.Message = Me.Resources.GetStringValue("Html_Response_A")

            FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Else

            ' Success falls through to the common exit below, which traces Ok and returns a fresh
            ' Ok ReadyState; unlike the other phases, Test never calls MyBase.
            Result.Score = 100
            Result.Message = Me.Resources.HtmlWellDone

        End If

    Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "Test")
        Throw
    Catch ex As Exception

        Dim WinAppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)

        WinAppEx.ErrorNumber = enuExceptionNumber.AU3x5104_Test_Error

        Trace.TraceError("Error : " & WinAppEx.ToString())

        FinTrace(Me.GetType.ToString(), "Test")

        Throw WinAppEx

    Finally
        docCurrent = Nothing
    End Try

    FinTrace(Me.GetType.ToString(), "Test", "Ok")

    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Executée à la suite du test de la procédure, elle permet de réaliser les 
    ''' derniers traitements comme par exemple de vider des répertoires, contrôler 
    ''' les traces...
    ''' </summary>
    ''' <returns>Une structure de type ReadyState indiquant que le module a correctement
    ''' exécuté ses taches de test complète.</returns>
    ''' -----------------------------------------------------------------------------
Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

    DebutTrace(Me.GetType.ToString(), "TestComplete")

    Try

        ' Test de présence de l'application
        Dim eReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

        ' When CommonTasks is not Ok, only a None state triggers a close of the files in the
        ' personal and template folders; any other non-Ok state is returned at once without that
        ' cleanup.
        If (eReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
            If (eReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then 'A tous hasards si on n'avait pas une erreur fatale.
                ' This overwrites eReadyState, so the method returns the cleanup's result.
                ' Example: CommonTasks gives None and the cleanup gives Ok, so TestComplete
                ' returns Ok without restoring any settings.
                eReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                If eReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return eReadyState
                End If
            End If
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Return eReadyState
        End If

        ' Restore order: document settings first, then the view flags while the working file is
        ' still open, then the working file and the other files are closed, and the application
        ' settings are restored only after that.
        My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

        ' Runs before CloseWorkingFile so the flags are applied while a document window still
        ' exists; RestoreUser104 adds a temporary document when none is open.
        RestoreUser104()

        ' Working file number 1, the only one Init copied and opened.
        My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

        ' A non-Ok state here returns before the application settings are restored and before the
        ' folder cleanup.
        eReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
        If eReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Return eReadyState
        End If

        My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

        ' Final close of files in the personal and template folders; only when this is Ok does the
        ' base TestComplete supply the result.
        eReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullPersonalPath(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
        If eReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Return eReadyState
        End If

    Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "TestComplete")
        Throw
    Catch ex As Exception

        Dim WinAppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)

        WinAppEx.ErrorNumber = enuExceptionNumber.AU3x5104_TestComplete_Error

        Trace.TraceError("Error : " & WinAppEx.ToString())

        FinTrace(Me.GetType.ToString(), "TestComplete")

        Throw WinAppEx
    End Try

    FinTrace(Me.GetType.ToString(), "TestComplete")

    ' Reached only when every close and restore above succeeded.
    Return MyBase.TestComplete()

End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Restauration des paramètres utilisateurs modifiés par cette ressource
    ''' </summary>
    ''' -----------------------------------------------------------------------------
Private Sub RestoreUser104()

    Dim docCurrent As Microsoft.Office.Interop.Word.Document = Nothing
    ' True only when this method created a temporary document, which must then be closed at the
    ' end.
    Dim bDocumentExists As Boolean = False

    DebutTrace(Me.GetType.ToString(), "RestoreUser104")

    Try
        With My.Component.ApplicationManager.Application
            ' ----- Cas d'erreur - Si aucun document n'est ouvert
            If .Documents.Count = 0 Then
                ' With no document open there is no ActiveWindow to set flags on, so an empty
                ' document is added with its Visible argument False and activated just for the
                ' restore.
                docCurrent = .Documents.Add(, , , False)
                docCurrent.Activate()
                bDocumentExists = True
            End If
            ' -----
            If .ActiveWindow.View.Magnifier = True Then
                ' When the window's Magnifier is on, the PrintPreviewClose ribbon command is run
                ' through ExecuteMso before the flags are written back.
                .ActiveDocument.CommandBars.ExecuteMso("PrintPreviewClose")
            End If
            ' The six specific flags are restored first and ShowAll last, the reverse of
            ' InitComplete, so the user's ShowAll value is the last one applied.
            .ActiveWindow.View.ShowTabs = bShowTabs
            .ActiveWindow.View.ShowSpaces = bShowSpaces
            .ActiveWindow.View.ShowParagraphs = bShowParagraphs
            .ActiveWindow.View.ShowHyphens = bShowHyphens
            .ActiveWindow.View.ShowHiddenText = bShowHiddenText
            .ActiveWindow.View.ShowObjectAnchors = bShowObjectAnchors
            'Affichage du reste
            .ActiveWindow.View.ShowAll = bShowAllMarks
            ' The temporary document is closed without saving, so Word again has no documents, as
            ' before the call.
            If bDocumentExists Then docCurrent.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
        End With
    Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
        FinTrace(Me.GetType.ToString(), "RestoreUser104")
        Throw

    Catch ex As Exception
        ' Unlike the other phases, this message does not carry the class name; the error number
        ' still identifies the method.
        Dim WinAppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du restauration des paramètres", ex)

        WinAppEx.ErrorNumber = enuExceptionNumber.AU3x5104_RestoreUser104_Error

        Trace.TraceError("Error : " & WinAppEx.ToString())

        FinTrace(Me.GetType.ToString(), "RestoreUser104")

        Throw WinAppEx
    Finally
        docCurrent = Nothing
    End Try
    ' Not reached on a throw, since each catch has already called FinTrace.
    FinTrace(Me.GetType.ToString(), "RestoreUser104")
End Sub

End Class
