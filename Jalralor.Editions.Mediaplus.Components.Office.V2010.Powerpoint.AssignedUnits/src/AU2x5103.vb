' Runs one graded PowerPoint exercise through the assigned-unit phases PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, each overriding the AssignedUnitModel phase and
' returning a ReadyState. Setup copies a source presentation into the working folder, opens it
' maximized, shows slide 1 in normal view and saves it. Checking finds that same file by its full
' path, validates it, and awards 100 only if the active window is in slide sorter view. Settings
' captured in PreInit are kept in pioUserParameters and used by Init and TestComplete, so PreInit
' must run before them for a saved value to exist. Each phase stops at the first helper that
' returns a non-Ok state and hands that state back. Unexpected exceptions are wrapped in a
' WindowsApplicationException that carries the phase's number from enuExceptionNumber.
Imports Jalralor.Editions.Common.AssignedUnits
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading


''' <summary>Fonctionnalité 2x5103 - Afficher une présentation dans une nouvelle fenêtre</summary>
Friend Class AU2x5103
    Inherits AssignedUnitModel

#Region " Declarations "

    ' Paramètre usager sauvegardé
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Holds one error number per phase, in call order from PreInit to TestComplete. Each phase's
    ''' catch-all handler stamps its own member on the wrapping exception. A
    ''' WindowsApplicationException raised by a helper is rethrown unchanged, so it keeps the number
    ''' it already carries.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ' Ici, nous avons listé tous les numéros d'erreurs pouvant être lancés dans cette unité fonctionnelle.
        ' Si ce n'est aps le cas, il faut ajouter un nouveau numéro d'erreur. Il ne faut pas mettre n'importe quel numéro. 
        ' Se référer aux instructions utilisateurs pour trouver le numéro de l'erreur qu'il faut inscrire ici.
        AU2x5103_PreInit_Error = 2213966
        AU2x5103_Init_Error = 2213967
        AU2x5103_InitComplete_Error = 2213968
        AU2x5103_PreTest_Error = 2213969
        AU2x5103_Test_Error = 2213970
        AU2x5103_TestComplete_Error = 2213971
    End Enum

#End Region


#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Guid = Nothing
        End Get
    End Property

    ' Set/Get des objets Chemin
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths
        Get
            ' Returns the path object used by every phase. Init copies from Paths.SourceFilePath
            ' into the folder given by Paths(Resources), and PreTest and TestComplete read that
            ' same Paths(Resources) folder again.
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region


#Region " Pseudo-Constructor "

#End Region


#Region " Methods "

#Region " Private "

#End Region


#Region " Public "

#Region " Methodes du Processus "

    ' INTERFACE 2P : PreInit
    '----------------------------------------------------------------------------------------
    ' FUNCTION : PreInit
    ' REF: AXX
    '----------------------------------------------------------------------------------------
    ' Actions :
    ' 1 - Récupère une instance de l'objet Ressource
    ' 2 - Créer ou rafraichit le fichier de ressource XML via un script
    '----------------------------------------------------------------------------------------
    ' Inputs: none
    ' Returns: CUADataObject of pre-init
    ' Errors: none
    '----------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Opens this phase's trace, which is paired with FinTrace calls below that use the same
        ' type name and label.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim iionOutState As AssignedUnit.ReadyState

            'Initialisation
            iionOutState = My.Component.PreInit.initAU(Resources)
            ' The three checks run in order, and the first non-Ok state is returned as is. A later
            ' check never runs when an earlier one fails, and the base PreInit is not reached.
            If iionOutState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return iionOutState
            End If

            'Vérifie l'installation de l'application
            iionOutState = My.Component.PreInit.isApplicationInstalled(Resources)
            If iionOutState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return iionOutState
            End If

            ' Vérifie si la boîte téléchargement est fermée avant d'initialiser la classe 
            iionOutState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If iionOutState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return iionOutState
            End If

            ' Lance tasks communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            ' Sauvegarde les paramètres modifiés
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch eieException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' An exception already of the project's WindowsApplicationException type is rethrown
            ' untouched so its own error number survives; only the trace is closed here.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch eisException As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged AU2x5103_PreInit_Error, which is logged through Trace.TraceError and then
            ' thrown.
            Dim eieNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, eisException)
            eieNewException.ErrorNumber = enuExceptionNumber.AU2x5103_PreInit_Error

            Trace.TraceError("Error : " & eieNewException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw eieNewException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when all three checks returned Ok and neither the common tasks nor the
        ' parameter save threw; the base PreInit then supplies the returned state.
        Return MyBase.PreInit

    End Function

    ' INTERFACE 2P : Init
    '--------------------------------------------------------------------------------------------
    ' FUNCTION : Init
    ' REF: AXX
    '--------------------------------------------------------------------------------------------
    ' Action
    ' 1 - Copie le fichier source de l'unité fonctionnelle vers le répertoire de destination
    ' 2 - Ouvre le fichier
    '--------------------------------------------------------------------------------------------
    ' Inputs:    NONE
    ' Returns    CUADataObject of Init
    ' Errors:    None, cancel Init
    '--------------------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim iieFolders As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim iieFiles As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim iipOpenFile As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Copie les fichiers
            iieFolders = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' One FolderInfos pairs the source folder with the working folder. Its single
            ' FileInfos maps File_SourceName_1 to File_DestinationName_1, so the copy lands under
            ' the destination name that the later phases look for.
            iieFolders.SourceFolder = Paths.SourceFilePath
            iieFolders.DestinationFolder = Paths(Resources)
            iieFiles = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            iieFolders.FileInfosList.Add(iieFiles)
            FileCopy(iieFolders, False)

            ' Ouvre le fichier 
            My.Component.ApplicationManager.Application.Activate()
            ' Builds the full path from the destination folder and File_DestinationName_1, the
            ' same combination PreTest rebuilds from Paths(Resources). The arguments False, False,
            ' True ask PowerPoint to open the file writable, under its own name and with a window.
            iipOpenFile = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(iieFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, False, True)
            ' Maximise la présentation
            If Not iipOpenFile Is Nothing Then
                ' Maximizes the application's ActiveWindow rather than a window taken from the
                ' opened presentation, and only when Open returned an object.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde les paramètres modifiés
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Lance tasks communes
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch eieException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch eisException As Exception
            Dim eieNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, eisException)
            eieNewException.ErrorNumber = enuExceptionNumber.AU2x5103_Init_Error
            Trace.TraceError("Error : " & eieNewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw eieNewException
        Finally
            ' Only the local references are dropped here. No COM release call is made, and the
            ' opened presentation stays open for the later phases.
            iieFolders = Nothing
            iieFiles = Nothing
            iipOpenFile = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' The base Init result is returned only after the copy, the opening and both parameter
        ' steps have completed without throwing.
        Return MyBase.Init

    End Function


    ' INTERFACE 2P : InitComplete
    '----------------------------------------------------------------------------------------
    ' FUNCTION : InitComplete
    ' REF: AXX
    '----------------------------------------------------------------------------------------
    ' Action
    ' 1 - Rend la fenêtre active
    ' 2 - Active la première diapositive en mode normal
    ' 3 - Sauvegarde le fichier
    ' 4 - Lance la méthode virtuelle InitTasks de la classe Init
    '----------------------------------------------------------------------------------------
    ' Inputs:    NONE
    ' Returns    CUADataObject of Init
    ' Errors:    None
    '----------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim iieReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Rend la taitlebar invisible
            Dim iipPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
            ' Works on the presentation that Init left active. ActiveSlide then puts slide 1 in
            ' normal view, and because normal view is not slide sorter, the Test phase scores 0
            ' until the user changes the view.
            My.Component.InitComplete.CommonTasks(iipPresentation)
            ' Rend la première diapo active et la place en mode normal
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, False)

            ' Sauvegarde le fichier 
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Lance tasks communes
            iieReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-Ok state from the final tasks ends the phase early and is returned instead of
            ' the base InitComplete result.
            If iieReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return iieReadyState
            End If
        Catch eieException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch eisException As Exception
            ' The message text matches Init's, but the error number is the InitComplete member, so
            ' only the number tells these two phases apart.
            Dim eieNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, eisException)
            eieNewException.ErrorNumber = enuExceptionNumber.AU2x5103_InitComplete_Error
            Trace.TraceError("Error : " & eieNewException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw eieNewException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function


    ' INTERFACE 2P : PreTest
    '----------------------------------------------------------------------------------------:
    ' FUNCTION : PreTest
    ' REF: AXX
    '----------------------------------------------------------------------------------------
    ' Inputs:    NONE
    ' Returns    CUADataObject of PreTest
    ' Errors:    None
    '----------------------------------------------------------------------------------------

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Starts as Nothing and is handed to GetPresentation. That same variable is then what
        ' IsPresentationActive, TagOk and SlidesOk receive.
        Dim ipoPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Vérifie les propriétés de la fenêtre de l'application 
            Dim iieReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' The checks form a chain: the application window state first, then locating the
            ' presentation, whether it is active, its tag and its slides. The first non-Ok state
            ' is returned and the remaining checks are skipped.
            If iieReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iieReadyState
            End If

            ' Rend l'application active 
            My.Component.ApplicationManager.Activate(False)

            ' Récupère une instance de la présentation
            iieReadyState = My.Component.PreTest.GetPresentation(Resources, ipoPresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' Looks the presentation up by the same full path Init opened. Changing
            ' File_DestinationName_1 or the working folder therefore moves the file for both
            ' phases together.
            If iieReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iieReadyState
            End If

            ' Active présentation
            iieReadyState = My.Component.PreTest.IsPresentationActive(Resources, ipoPresentation)
            If iieReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iieReadyState
            End If

            ' Récupère la chaine of de patch file
            iieReadyState = My.Component.PreTest.TagOk(Resources, ipoPresentation)
            If iieReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iieReadyState
            End If

            ' Teste si le fichier est corrrect 
            iieReadyState = My.Component.PreTest.SlidesOk(Resources, ipoPresentation, 3)
            If iieReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iieReadyState
            End If
        Catch eieException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch eisException As Exception
            Dim eieNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, eisException)
            eieNewException.ErrorNumber = enuExceptionNumber.AU2x5103_PreTest_Error
            Trace.TraceError("Error : " & eieNewException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw eieNewException
        Finally
            ' Clears only the local reference; the presentation itself stays open for Test.
            ipoPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function


    ' INTERFACE 2P : Test
    '-----------------------------------------------------------------------
    ' FUNCTION : Test
    ' REF: AXX
    '-----------------------------------------------------------------------
    ' Inputs:    NONE
    ' Returns    CUADataObject of Test
    ' Errors:    None
    '----------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim iipoPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim iipoSWindow As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The caller's Result is replaced with a fresh one before any check, so nothing passed in
        ' by reference survives this phase.
        result = New Result()
        iipoPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            Try
                ' When there is no active window, PowerPoint raises a COMException here. That case
                ' returns the Html_Response_A message with an Ok state and assigns no Score, so
                ' Score keeps whatever the new Result holds.
                iipoSWindow = My.Component.ApplicationManager.Application.ActiveWindow
            Catch COMex As COMException
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try


            ' Record the response
            If iipoSWindow.ViewType <> Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlideSorter Then
                ' Only slide sorter view passes. A window still in the normal view set by
                ' InitComplete gives Score 0 and Html_Response_A, while a switch to slide sorter
                ' gives Score 100 and HtmlWellDone.
                result.Score = 0
                ' Set the text answer
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer still returns Ok, because the ReadyState reports that the phase
                ' ran while the grade travels in result.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch eieException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Helper exceptions of the project's type pass through unwrapped, as in the other
            ' phases. Other failures below are tagged AU2x5103_Test_Error.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch eisException As Exception
            Dim eieNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, eisException)
            eieNewException.ErrorNumber = enuExceptionNumber.AU2x5103_Test_Error
            Trace.TraceError("Error : " & eieNewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw eieNewException
        Finally
            iipoPresentation = Nothing
            iipoSWindow = Nothing
        End Try

        ' Reached only on the passing branch, since both failing branches return earlier; the Ok
        ' label in the trace marks that outcome.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Unlike the other phases, Test builds its own Ok state instead of returning the base
        ' class result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ' INTERFACE 2P : TestComplete
    '-----------------------------------------------------------------------
    ' FUNCTION : testcomplete
    ' REF: AXX
    '-----------------------------------------------------------------------
    ' Inputs:    NONE
    ' Returns    CUADataObject of testcomplete
    ' Errors:    None
    '----------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Vérifie les paramètres minimum requis pour cette étape. Les fonctions utilisées sont dans le CommonTasks
            Dim iieReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Vérifie si l'étape doit se faire 
            If iieReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, the rest of the phase is skipped, but files still
                ' open in the working and template folders are closed. A failure in that closing
                ' is returned in place of None. Any other non-Ok state is returned without closing
                ' anything.
                If iieReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim iieCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If iieCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return iieCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Hands back the state from CommonTasks, None or otherwise, so the caller sees why
                ' the phase did not run.
                Return iieReadyState
            End If

            ' Restores settings in the reverse order of saving. The presentation settings saved in
            ' Init go back first, before the working file is closed, and the application settings
            ' saved in PreInit come after the other presentations are closed.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Récupère le fichier et lui rend sa propriété de saveparamfiles 
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Ferme les présentations restantes 
            iieReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok state from closing the remaining presentations stops the phase before the
            ' application settings are restored or the final sweep runs.
            If iieReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iieReadyState
            End If

            ' Rend à l'application ces propriétés 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Ferme l'application
            iieReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The final sweep closes files under the working folder and the template path. It runs
            ' only after the application settings have been restored.
            If iieReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iieReadyState
            End If

            ' Lance tasks communes
            iieReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' The shared final tasks run last; their non-Ok state replaces the base TestComplete
            ' result.
            If iieReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iieReadyState
            End If

        Catch eieException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch eisException As Exception
            Dim eieNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, eisException)
            ' Exceptions not already of the project's type are tagged AU2x5103_TestComplete_Error,
            ' the last member of the enumeration.
            eieNewException.ErrorNumber = enuExceptionNumber.AU2x5103_TestComplete_Error
            Trace.TraceError("Error : " & eieNewException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw eieNewException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Phase du processus Model
        Return MyBase.TestComplete

    End Function

#End Region


#End Region


#End Region

End Class
