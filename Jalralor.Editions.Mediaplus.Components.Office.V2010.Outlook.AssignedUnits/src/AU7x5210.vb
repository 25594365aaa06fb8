' Runs one Outlook exercise through the base model's phase sequence. PreInit checks the
' application and saves user parameters. Init copies a file and builds a dedicated folder of test
' items under the Inbox. PreTest checks that folder and its item tagged "mail-4", Test grades that
' item, and TestComplete restores the saved parameters. The phases share instance fields, so the
' parameters saved in PreInit are the ones TestComplete restores, and Init, PreTest and Test all
' work on the same Inbox subfolder.
Imports OfficeInterop = Microsoft.Office.Interop

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Imports System.Diagnostics

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces


''' <summary>
''' Each phase override returns a state other than Ok to halt at that phase, and calls its base
''' implementation only after all of its own steps succeed.
''' </summary>
Class AU7x5210
    Inherits AssignedUnitModel

    #Region " Declarations "

    ''' <summary>
    ''' Six consecutive error numbers, one per phase, set on the wrapped exception so a log entry
    ''' points to the phase that failed. Exceptions that are already WindowsApplicationException
    ''' keep the number they carry.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5210_PreInit_Error = 2224333
        AU7x5210_Init_Error = 2224334
        AU7x5210_InitComplete_Error = 2224335
        AU7x5210_PreTest_Error = 2224336
        AU7x5210_Test_Error = 2224337
        AU7x5210_TestComplete_Error = 2224338
    End Enum

    'Fields
    Dim pioUserParameters As New UserParameters

    ''' <summary>
    ''' Init, PreTest and Test each ask this manager for the Inbox subfolder, so all three phases
    ''' agree on which folder holds the test items.
    ''' </summary>
    Dim pioJalralorManager As New JalralorFolderManager
    Dim pioCommon As New Tools.Common

    Dim sEntryId As String = ""
    Dim hwndTopMost As IntPtr

    Dim pioDialogBox As New DialogBox
    #End Region

    #Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base field pioPaths; the CType cast throws InvalidCastException if that
    ''' field holds an object of another type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    #End Region

    #Region " Functions "

    ''' <summary>
    ''' Three gating checks run before Outlook's display is changed. Once they pass, the user
    ''' parameters are saved, the Inbox explorer is shown maximised and the interface is restored.
    ''' QuickSearchDialogBox is called only for its effect, so it cannot stop the phase.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            ' --------------------------------------
            ' Vérifie que l'application gérée soit opérationnelle
            Dim state As AssignedUnit.ReadyState

            state = My.Component.PreInit.IsValidApplication(Resources)
            ' Each check stops PreInit at the first state other than Ok and hands that
            ' state back unchanged, so later steps only run on a ready application.
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return state
            End If

            ' --------------------------------------
            ' Vérifie qu'aucune boîte de dialogue ne soit ouverte
            state = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return state
            End If

            ' --------------------------------------
            ' Décrémente la valeur du paramétre utilisateur 'viewdesktopalert'
            ' et recherche la fenêtre de boîte de dialogue.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            ' --------------------------------------
            ' Execute les tâches courantes
            state = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return state
            End If

            ' Fills pioUserParameters, the same instance TestComplete hands to RestoreParamUser.
            ' This runs only after all three checks succeed, so an early return skips the save.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            'Affiche l'explorer
            Me.pioCommon.displayExplorer(OfficeInterop.Outlook.OlDefaultFolders.olFolderInbox, OfficeInterop.Outlook.OlWindowState.olMaximized, Resources)

            'Réaffiche l'interface
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            ' A WindowsApplicationException from a helper is rethrown with a bare Throw, which
            ' keeps its stack trace and error number. This clause comes before the general one, so
            ' such exceptions are never wrapped a second time.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' reaffecte à la variable WindowsApplicationException l'expression constituée des
            ' paramètres WindowsApplicationException 
            Dim WAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' carrying the PreInit number. It is logged through Trace.TraceError before being
            ' thrown.
            WAppException.ErrorNumber = CInt(enuExceptionNumber.AU7x5210_PreInit_Error)

            Trace.TraceError("Error : " & WAppException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw WAppException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Reached only when no check returned early; the phase result is then whatever the base
        ' PreInit returns.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Prepares the test material in order: copy a file, create the dedicated Inbox subfolder, fill
    ''' it with items, then show it. Errors are handled the same way as in PreInit, with the Init
    ''' error number.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim pioFolder As OfficeInterop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            'Copie l'image pour le test de présence d'icône dans la barre d'état (code 74x1)
            Dim pioFolderInfo As New Client.Plugin.Base.Component.FolderInfos
            ' Copies one file, named by the resource keys File_SourceName_1 and
            ' File_DestinationName_1, from the component's source folder to the personal path
            ' built from Resources.
            pioFolderInfo.SourceFolder = Paths.SourceFilePath
            pioFolderInfo.DestinationFolder = Paths.FullPersonalPath(Resources)

            Dim pioFileInfo As New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfo.FileInfosList.Add(pioFileInfo)

            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfo)

            'Création des eléments de test dans le dossier dédié
            pioJalralorManager.createJalralorFolder(OfficeInterop.Outlook.OlDefaultFolders.olFolderInbox, Resources)
            ' The folder is created before it is fetched, so this lookup can find it, and
            ' createJalralorItems fills the folder returned here. PreTest later checks this
            ' folder's item count and looks in it for the single item tagged "mail-4".
            pioFolder = pioJalralorManager.getJalralorFolder(OfficeInterop.Outlook.OlDefaultFolders.olFolderInbox, Resources)
            pioJalralorManager.createJalralorItems(pioFolder, Resources, Paths)

            pioCommon.displayFolder(pioFolder)

            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception

            ' reaffecte à la variable WindowsApplicationException l'expression constituée des
            ' paramètres WindowsApplicationException 
            Dim WAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            WAppException.ErrorNumber = CInt(enuExceptionNumber.AU7x5210_Init_Error)

            Trace.TraceError("Error : " & WAppException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw WAppException

        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Has a single step, emptyTheFolder driven by Resources and Paths. A failure there is wrapped
    ''' with the InitComplete number.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim pioCurrentMail As OfficeInterop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            pioCommon.emptyTheFolder(Resources, Paths)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception

            ' reaffecte à la variable WindowsApplicationException l'expression constituée des
            ' paramètres WindowsApplicationException 
            Dim WAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            WAppException.ErrorNumber = CInt(enuExceptionNumber.AU7x5210_InitComplete_Error)

            Trace.TraceError("Error : " & WAppException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw WAppException

        Finally
            pioCurrentMail = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Seven checks run in a fixed order. The folder checks come after the explorer check and the
    ''' Activate call, and the item check comes last, once the folder is known to exist, be active
    ''' and hold the expected count.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim pioFolder As OfficeInterop.Outlook.MAPIFolder = Nothing
        Dim pioCurrentMail As OfficeInterop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            Dim state As AssignedUnit.ReadyState

            ' --------------------------------------
            ' Execute les tâches courantes
            state = My.Component.PreTest.CommonTasks(Resources)
            ' Same early-return rule as PreInit: the first state other than Ok is
            ' returned and the later checks are skipped.
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return state
            End If

            ' --------------------------------------
            'Vérifie la paremétrage pour disposer de l'explorateur en mode 'affichage détaillé'
            state = My.Component.PreTest.hasExplorer(Resources)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return state
            End If

            ' Runs only once both application-level checks have passed, and before the folder is
            ' fetched for the folder-level checks.
            My.Component.ApplicationManager.Activate(False)

            ' --------------------------------------
            'Obtient le dossier contenant les éléments de test
            pioFolder = pioJalralorManager.getJalralorFolder(OfficeInterop.Outlook.OlDefaultFolders.olFolderInbox, Resources)

            'Vérifie la présence du dossier
            state = My.Component.PreTest.JalralorFolderExists(pioFolder, Resources)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return state
            End If

            'Vérifie si le dossier est actif
            state = My.Component.PreTest.isJalralorFolderActive(pioFolder, Resources)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return state
            End If

            'Vérifie le nombre de mails dans le dossier
            state = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(pioFolder, Resources)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return state
            End If

            'Vérifie l'existence et l'unicité de l'eléments a tester dans le dossier 'JALRALOR'
            state = My.Component.PreTest.hasCorrectItemInFolder("mail-4", pioFolder, Resources, True)
            ' This is the last gate. When it passes, the method falls through to the base PreTest,
            ' whose result becomes the phase result.
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return state
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception

            ' reaffecte à la variable WindowsApplicationException l'expression constituée des
            ' paramètres WindowsApplicationException 
            Dim WAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            WAppException.ErrorNumber = CInt(enuExceptionNumber.AU7x5210_PreTest_Error)

            Trace.TraceError("Error : " & WAppException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw WAppException

        Finally
            pioCurrentMail = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the mail tagged "mail-4" in the dedicated folder. The flag is checked first, then the
    ''' start and due dates. The first failing check sets score 0 with its own message and returns
    ''' Ok, because a wrong answer is still a finished test. Only the case where both checks pass
    ''' sets score 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' The expected start and due value is midnight of the following day: if Today is day D at
        ' 00:00, the expected value is D+1 at 00:00. The comparison below is exact DateTime
        ' equality, so a value with any time of day other than midnight does not match.
        Dim ResultatTodayPlus1 As DateTime = Today.AddDays(1)
        Dim pioFolder As OfficeInterop.Outlook.MAPIFolder
        Dim pioCurrentMail As OfficeInterop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        ' The ByRef result is replaced before the Try, so the caller always receives a fresh
        ' Result object, even when the phase then throws.
        result = New Interfaces.AssignedUnit.Result

        Try

            pioFolder = pioJalralorManager.getJalralorFolder(OfficeInterop.Outlook.OlDefaultFolders.olFolderInbox, Resources)
            ' If the tag lookup yields Nothing, reading FlagStatus throws NullReferenceException.
            ' If it yields an item that is not a MailItem, CType throws InvalidCastException. Both
            ' are wrapped with the Test error number, not graded as a score.
            pioCurrentMail = CType(pioJalralorManager.getObjectTaggedFromFolder("mail-4", pioFolder), OfficeInterop.Outlook.MailItem)

            'Flag
            If pioCurrentMail.FlagStatus <> OfficeInterop.Outlook.OlFlagStatus.olFlagMarked Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                ' A failed answer is still a completed test, so it returns Ok rather than
                ' an error state.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Début et échéance
            If pioCurrentMail.TaskStartDate <> ResultatTodayPlus1 _
                Or pioCurrentMail.TaskDueDate <> ResultatTodayPlus1 Then

                ' Or evaluates both sides, so either date differing from tomorrow lands here. For
                ' example, a flagged mail that starts tomorrow but is due in two days gets score 0
                ' with message B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            'Si tout est OK
            result.Score = 100
            ' There is no partial credit: the score is either 0 or 100, and 100 requires a marked
            ' flag with both dates equal to tomorrow.
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception

            ' reaffecte à la variable WindowsApplicationException l'expression constituée des
            ' paramètres WindowsApplicationException 
            Dim WAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            WAppException.ErrorNumber = CInt(enuExceptionNumber.AU7x5210_Test_Error)

            Trace.TraceError("Error : " & WAppException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw WAppException

        Finally
            pioCurrentMail = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test")

        ' Test builds its own Ok state here and does not call the base Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up after the test by running the common tasks, restoring the user parameters saved in
    ''' PreInit, then running the final tasks. Errors are wrapped with the TestComplete number.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim pioFolder As OfficeInterop.Outlook.MAPIFolder = Nothing
        Dim pioCurrentMail As OfficeInterop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            ' --------------------------------------
            ' Execute les tâches courantes
            Dim state As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' If the common tasks do not return Ok, the method returns before RestoreParamUser, so
            ' the parameters saved in PreInit are not restored in that case.
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return state
            End If

            ' --------------------------------------
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception

            ' reaffecte à la variable WindowsApplicationException l'expression constituée des
            ' paramètres WindowsApplicationException 
            Dim WAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            WAppException.ErrorNumber = CInt(enuExceptionNumber.AU7x5210_TestComplete_Error)

            Trace.TraceError("Error : " & WAppException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw WAppException

        Finally
            pioCurrentMail = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' Reached only after the restore and final tasks complete without error; the base
        ' TestComplete supplies the phase result.
        Return MyBase.TestComplete()

    End Function

    #End Region

End Class
