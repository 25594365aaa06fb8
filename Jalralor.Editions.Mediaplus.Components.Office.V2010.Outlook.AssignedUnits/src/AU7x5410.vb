' Drives a scored Outlook exercise through six phases, PreInit, Init, InitComplete, PreTest, Test
' and TestComplete, each returning a ReadyState to the caller. PreInit checks the application and
' dialog state, saves the user's parameters and shows the Inbox maximized. Init copies a resource
' file into the personal path and builds a JALRALOR folder under the Inbox with its items, and
' InitComplete gives that folder a table view with conversations not always expanded. PreTest
' requires that folder and view to be current, Test scores whether the AlwaysExpandConversations
' control is pressed, and TestComplete restores the parameters saved in PreInit. Every phase
' rethrows WindowsApplicationException unchanged and wraps any other exception with a
' phase-specific error number.
Imports Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports bBase = Jalralor.Editions.Mediaplus.Client.Plugin.Base

Class AU7x5410
    Inherits AssignedUnitModel

    Private sInitBodyMail As String = ""
    Private sInitViewName As String = ""
    Private sXmlView As String = ""
    ''' <summary>
    ''' One instance lives across all phases: PreInit fills and saves it, and TestComplete hands the
    ''' same object to RestoreParamUser, so replacing it between phases would lose the saved
    ''' settings.
    ''' </summary>
    Private pioUserParameters As UserParameters = New UserParameters
    ''' <summary>
    ''' Creates the JALRALOR folder in Init; InitComplete and PreTest look the folder up again
    ''' through it instead of keeping a reference.
    ''' </summary>
    Private pioJalralorManager As JalralorFolderManager = New JalralorFolderManager
    Private pioCommon As Tools.Common = New Tools.Common
    Private pioDialogBox As DialogBox = New DialogBox

    ''' <summary>
    ''' Each phase has its own consecutive code so a logged error names the phase that failed, for
    ''' example 2224565 comes only from Test and 2224566 only from TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5410_PreInit_Error = 2224561
        AU7x5410_Init_Error = 2224562
        AU7x5410_InitComplete_Error = 2224563
        AU7x5410_PreTest_Error = 2224564
        AU7x5410_Test_Error = 2224565
        AU7x5410_TestComplete_Error = 2224566
    End Enum

#Region " Identifiant "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region " Paths "
    ''' <summary>
    ''' Backed by the pioPaths field; Init reads the source and personal paths from it and passes it
    ''' on to item creation, and InitComplete passes it to emptyTheFolder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region " Méthodes "

#Region " PreInit "
    ''' <summary>
    ''' Le ReadyState obtenu, quel qu'il soit, est retourné
    ''' </summary>
    ''' <returns bBase.AssignedUnit.ReadyState></returns>
    Public Overrides Function PreInit() As bBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim ReadyState As bBase.AssignedUnit.ReadyState
        Try
            ' The checks run in order and the first ReadyState that is not Ok goes back to the
            ' caller as is, so later checks and the Inbox display are skipped.
            ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If ReadyState.ReadyState <> enuReadyState.Ok Then
                Return ReadyState
            End If

            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ReadyState.ReadyState <> enuReadyState.Ok Then
                Return ReadyState
            End If

            'Action du PreInit
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            'Mode activate avec la application déjà lancé
            ReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If ReadyState.ReadyState <> enuReadyState.Ok Then
                Return ReadyState
            End If

            ' Saved only once CommonTasks returned Ok, which makes this the state TestComplete
            ' later restores.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)
            ' Opens the Inbox maximized before FinalTasks, so the learner starts from that folder.
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Resources)
            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5410_PreInit_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check was Ok; the final ReadyState then comes from the base
        ' class.
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' On obtient un ReadyState Ready lorsque tous les traitements s'effectuent sans exception, ou en cas d'une 
    '''   WindowsApplicationException <see cref="bBase.AssignedUnit.ReadyState"/>
    ''' </summary>
    ''' <returns >bBase.AssignedUnit.ReadyState</returns>
    Public Overrides Function Init() As bBase.AssignedUnit.ReadyState

        Dim oDefaultFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim InitInfos As FolderInfos
        Dim InitFiles As FileInfos
        Dim DossierInfos As FolderInfos

        Try
            ' Builds one copy job: a single source/destination name pair read from resources,
            ' copied from Paths.SourceFilePath into the personal path resolved with Resources.
            InitInfos = New FolderInfos
            InitInfos.SourceFolder = Paths.SourceFilePath
            InitInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            InitFiles = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            InitInfos.FileInfosList.Add(InitFiles)
            bBase.Component.FileSystem.FileCopy(InitInfos)

            '  1. créer le dossier JALRALOR dans MailBoîte de réception
            '  2. ajoute dans le  dossier Mailbox\boite de reception
            '   2  Mail
            '   2 taches

            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)

            ' The folder is fetched right after it is created, so items are added only to a folder
            ' that the lookup can find.
            oDefaultFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)

            ' Receives the folder, resources and paths; it runs after the file copy above, so the
            ' copied file is already in place by then.
            pioJalralorManager.createJalralorItems410(oDefaultFolder, Resources, Paths)

            'have to display folder
            pioCommon.displayFolder(oDefaultFolder)

            ' Runs only after the folder has been created, filled and displayed.
            My.Component.Init.FinalTasks(Resources)

        Catch WinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5410_Init_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorEx
        Finally
            ' Runs on success and on every exception path.
            InitInfos = Nothing
            InitFiles = Nothing
            DossierInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' The Init ReadyState returned comes from the base class once all steps ran without
        ' exception.
        Return MyBase.Init()

    End Function
#End Region

#Region " InitComplete "
    Public Overrides Function InitComplete() As bBase.AssignedUnit.ReadyState
        '  On obtient un ReadyState Ready lorsque tous les traitements 
        '  s'effectuent sans exception, ou en cas d'une 
        '  <see>jalralor.Common.WindowsApplicationException</see>

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim oDefaultFolder As MAPIFolder
        Dim oTableView As TableView
        Try
            'Get the Defaut Folder
            oDefaultFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)
            ' The view name "JALRALOR" must match the name PreTest checks with
            ' isCurrentViewActive, or PreTest never reaches Ready.
            oTableView = CType(oDefaultFolder.Views.Add("JALRALOR", OlViewType.olTableView, OlViewSaveOption.olViewSaveOptionThisFolderEveryone), TableView)

            ' Sets the starting state the learner has to change: conversations not always
            ' expanded. Apply makes the view take effect, which PreTest's view check depends on.
            oTableView.AlwaysExpandConversation = False
            oTableView.Apply()

            ' Runs after the view is applied, with the same resources and paths used elsewhere in
            ' the unit.
            pioCommon.emptyTheFolder(Resources, Paths)

            For Each oItemMail As MailItem In oDefaultFolder.Items
            Next

        Catch WinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5410_InitComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorEx
        Finally
            ' Releases the references whether or not the view setup succeeded.
            oTableView = Nothing
            oDefaultFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    Public Overrides Function PreTest() As bBase.AssignedUnit.ReadyState

        Dim ReadyState As bBase.AssignedUnit.ReadyState
        Dim JalralorFolder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check returns early with its non-Ok ReadyState; the Activate call below runs
            ' only after CommonTasks and hasExplorer both returned Ok.
            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> enuReadyState.Ok Then
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.hasExplorer(Resources)
            If ReadyState.ReadyState <> enuReadyState.Ok Then
                Return ReadyState
            End If
            'vecteur pour le reste de l'unité : apres le IsOutlookActiveWindows
            My.Component.ApplicationManager.Activate(False)

            '  1. verifier que le le dossier JALRALOR existe
            '  2. verifier que nous sommes dans la vue JALRALOR

            JalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)

            ' Stops before the view check if the folder lookup gave nothing usable, since the view
            ' check reads views from that same folder.
            ReadyState = My.Component.PreTest.JalralorFolderExists(JalralorFolder, Resources)
            If ReadyState.ReadyState <> enuReadyState.Ok Then
                Return ReadyState
            End If
            ' The name checked here must stay equal to the view name added in InitComplete.
            ReadyState = My.Component.PreTest.isCurrentViewActive("JALRALOR", JalralorFolder, Resources)
            If ReadyState.ReadyState <> enuReadyState.Ok Then
                Return ReadyState
            End If


        Catch WinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5410_PreTest_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' With the folder and view confirmed, the base class supplies the ready state.
        Return MyBase.PreTest()

    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' The result argument is ByRef and is replaced with a new Result before any check, so the
    ''' caller receives a fresh object on every path, including the early return.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As bBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Interfaces.AssignedUnit.Result
        Try
            ' on verifier que la vue qui ait ete selectionnee au lancement du
            'test de l'UP 7x5410

            If Not My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.GetPressedMso("AlwaysExpandConversations") Then
                ' A wrong answer is still a normal completion: control not pressed gives Score 0,
                ' message Html_Response_A and ReadyState Ok.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New bBase.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If
            ' Control pressed gives Score 100 with the standard well-done message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch WinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5410_Test_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Test builds its Ok state directly instead of asking the base class.
        Return New bBase.AssignedUnit.ReadyState(enuReadyState.Ok)

    End Function
#End Region

#Region " TestComplete "
    Public Overrides Function TestComplete() As bBase.AssignedUnit.ReadyState

        Dim ReadyState As bBase.AssignedUnit.ReadyState
        Dim JalralorFolder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' If CommonTasks is not Ok, TestComplete returns before RestoreParamUser, so the
            ' parameters saved in PreInit are not put back on that path.
            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> enuReadyState.Ok Then
                Return ReadyState
            End If
            ' Restores from the same pioUserParameters instance that PreInit saved into, then runs
            ' the final tasks.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)
            My.Component.TestComplete.FinalTasks(Resources)

        Catch WinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5410_TestComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' After restoring, the ReadyState comes from the base class.
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
