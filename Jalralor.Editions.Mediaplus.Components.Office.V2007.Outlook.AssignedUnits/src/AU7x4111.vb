' Drives one Outlook exercise through a fixed lifecycle that the base manager calls in turn:
' PreInit checks Outlook, saves user settings and shows the Inbox. Init copies a source file into
' the working path and builds a dedicated folder under the Inbox with its items. InitComplete
' opens the first mail and empties the folder, and PreTest checks that the folder and its "mail-2"
' item are in place. Test scores the learner by whether the destination file exists, and
' TestComplete restores the saved settings and closes the attachment. The three private helper
' objects hold the state shared between these phases.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools

Friend Class AU7x4111
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Error numbers, one per phase, stored in ErrorNumber when an unexpected exception is wrapped,
    ''' so a log entry identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4111_PreInit_Error = 2043793
        AU7x4111_Init_Error = 2043794
        AU7x4111_InitComplete_Error = 2043795
        AU7x4111_PreTest_Error = 2043796
        AU7x4111_Test_Error = 2043797
        AU7x4111_TestComplete_Error = 2043798

    End Enum
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths field as the component's own Paths type; the cast fails at
    ''' run time if that field holds another Paths type, and inside a phase that failure is wrapped
    ''' like any other error.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled in PreInit and read back in TestComplete, so this same instance must survive from the
    ''' first phase to the last for the user's settings to be restored.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private dDateInit As Date

    ''' <summary>
    ''' Each check returns its ReadyState at once when it is not Ok, so later steps (saving
    ''' settings, showing the Inbox) run only when Outlook is valid and no dialog box is open. The
    ''' Finally block still runs on these early returns, which keeps the trace indentation balanced.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim checkup As AssignedUnit.ReadyState

        Dim psFunctionName As String = Me.GetType.ToString + ".PreInit"

        Trace.WriteLine("DEBUT function " + psFunctionName)
        Trace.Indent()

        Try
            checkup = My.Component.PreInit.IsValidApplication(Resources)
            If checkup.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return checkup
            checkup = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If checkup.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return checkup
            ' Runs after the two checks, so the dialog box is known to be closed before it is
            ' handled and before the user parameters are saved.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)
            checkup = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If checkup.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return checkup


            ' Settings are saved only after every check has passed, so TestComplete restores what
            ' was captured here.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            'Affichage du dossier de réception des messages
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)
            My.Component.PreInit.FinalTasks(Resources)

        Catch exp As WindowsApplicationException

            Throw
        Catch exp As System.Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, exp)
            exception.ErrorNumber = enuExceptionNumber.AU7x4111_PreInit_Error

            Trace.TraceError("Error : " & exception.ToString)
            Throw exception

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + psFunctionName)

        End Try

        ' Reached only when every check returned Ok and nothing threw; the base class supplies the
        ' final ready state.
        Return MyBase.PreInit

    End Function
    ''' <summary>
    ''' Copies one file, then builds the Outlook folder. The folder is read back after it is
    ''' created, so its items and the displayed view refer to the folder Outlook actually holds.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim psFunctionName As String = Me.GetType.ToString + ".Init"
        Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim plpsFolderInfos As FolderInfos
        Dim plpsFileInfos As FileInfos
        Dim plpsFolderMailInfos As FolderInfos

        Trace.WriteLine("DEBUT function " & psFunctionName)
        Trace.Indent()

        Try
            'Création des messages dans le dossier Outlook
            plpsFolderInfos = New FolderInfos
            ' The copy reads from Paths.SourceFilePath and writes to the path that Paths gives for
            ' these Resources. Test later looks for the destination file name in that same path.
            plpsFolderInfos.SourceFolder = Paths.SourceFilePath
            plpsFolderInfos.DestinationFolder = Paths(Resources)
            plpsFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            plpsFolderInfos.FileInfosList.Add(plpsFileInfos)
            ' Runs before the folder and items are created, since createJalralorItems receives the
            ' same Paths and may rely on the copied file.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(plpsFolderInfos)

            pioJalralorManager.createJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Resources)
            oFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Resources)
            pioJalralorManager.createJalralorItems(oFolder, Resources, Paths)
            pioCommon.displayFolder(oFolder)
            My.Component.Init.FinalTasks(Resources)

        Catch exp As WindowsApplicationException

            Throw
        Catch exp As System.Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, exp)
            exception.ErrorNumber = enuExceptionNumber.AU7x4111_Init_Error

            Trace.TraceError("Error : " & exception.ToString)
            Throw exception

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & psFunctionName)
            plpsFolderInfos = Nothing
            plpsFileInfos = Nothing
            plpsFolderMailInfos = Nothing

        End Try

        Return MyBase.Init

    End Function
    ''' <summary>
    ''' Opens the first mail by running the first entry of a command-bar popup found by control id,
    ''' then empties the folder through the common tools. The popup must exist in the active
    ''' explorer, or the cast or item lookup throws and the error is wrapped with the InitComplete
    ''' number.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim psFunctionName As String = Me.GetType.ToString + ".InitComplete"
        Dim ocommand As Microsoft.Office.Core.CommandBarControl = Nothing
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & psFunctionName)
        Trace.Indent()

        Try


            ' Records when initialisation finished.
            dDateInit = Now


            'Premier courriel dans la liste
            ocommand = CType(My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(Id:=31289), Microsoft.Office.Core.CommandBarPopup).Controls.Item(1)
            ocommand.Execute()
            pioCommon.emptyTheFolder(Resources, Paths)


        Catch exp As WindowsApplicationException

            Throw
        Catch exp As System.Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, exp)
            exception.ErrorNumber = enuExceptionNumber.AU7x4111_InitComplete_Error

            Trace.TraceError("Error : " & exception.ToString)
            Throw exception

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & psFunctionName)

        End Try

        Return MyBase.InitComplete
    End Function
    ''' <summary>
    ''' Checks run in a fixed order and the first one that is not Ok is returned. Outlook is
    ''' activated before the folder is fetched, and the item check runs last, looking for "mail-2"
    ''' with the extra flag set to True.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim checkup As AssignedUnit.ReadyState
        Dim psFunctionName As String = Me.GetType.ToString + ".PreTest"
        Dim poJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing


        Trace.WriteLine("DEBUT function " & psFunctionName)
        Trace.Indent()

        Try
            checkup = My.Component.PreTest.CommonTasks(Resources)
            If checkup.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return checkup
            checkup = My.Component.PreTest.hasExplorer(Resources)
            If checkup.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return checkup

            My.Component.ApplicationManager.Activate()

            ' The folder may not be found, so the existence check comes before any check that
            ' reads the folder's state or items.
            poJalralorFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Resources)

            checkup = My.Component.PreTest.JalralorFolderExists(poJalralorFolder, Resources)
            If checkup.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return checkup
            checkup = My.Component.PreTest.isJalralorFolderActive(poJalralorFolder, Resources)
            If checkup.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return checkup
            checkup = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(poJalralorFolder, Resources)
            If checkup.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return checkup

            checkup = My.Component.PreTest.hasCorrectItemInFolder("mail-2", poJalralorFolder, Resources, True)
            If checkup.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return checkup

        Catch exp As WindowsApplicationException

            Throw
        Catch exp As System.Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, exp)
            exception.ErrorNumber = enuExceptionNumber.AU7x4111_PreTest_Error

            Trace.TraceError("Error : " & exception.ToString)
            Throw exception

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & psFunctionName)

        End Try

        Return MyBase.PreTest
    End Function
    ''' <summary>
    ''' The caller's result is replaced before the Try block, so a fresh Result reaches the caller
    ''' even when the test throws.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState

        Dim psFunctionName As String = Me.GetType.ToString + ".Test"
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim pioJalralorFolder As Object = Nothing

        Trace.WriteLine("DEBUT function " & psFunctionName)
        Trace.Indent()

        result = New Result
        Try
            ' The outcome is carried by the score, not the ready state: a missing file gives score
            ' 0 with the "Html_Response_A" message, yet the method still returns Ok.
            If Not isDocumentSaved() Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' There are only two scores: 100 when the file exists, 0 otherwise, with no partial
            ' credit.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exp As WindowsApplicationException

            Throw
        Catch exp As System.Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, exp)
            exception.ErrorNumber = enuExceptionNumber.AU7x4111_Test_Error

            Trace.TraceError("Error : " & exception.ToString)
            Throw exception

        Finally
            pioJalralorFolder = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & psFunctionName)

        End Try

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' All cleanup runs only when the ProgId resolves to a type; otherwise nothing is restored or
    ''' closed, and the base TestComplete result is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim checkup As AssignedUnit.ReadyState
        Dim psFunctionName As String = Me.GetType.ToString + ".TestComplete"
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & psFunctionName)
        Trace.Indent()

        Try
            Dim oType As Type

            oType = Tools.ProgIdType.Get("Outlook.Application.12")
            If oType IsNot Nothing Then


                checkup = My.Component.TestComplete.CommonTasks(Resources)
                If checkup.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return checkup
                ' Settings are restored before the file is closed, and only after CommonTasks
                ' returned Ok.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)
                ' The lookup is done twice: the "mail-2_property_fileattachment" entry yields
                ' another resource key, and that key's value is the attachment name. ".docx" is
                ' then removed, so a value such as "Report.docx" is passed as "Report".
                checkup = My.Component.TestComplete.CloseFile(Resources.GetStringValue(Resources.GetStringValue("mail-2_property_fileattachment")).Replace(".docx", ""), Resources)
                If checkup.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return checkup
                My.Component.TestComplete.FinalTasks(Resources)
            End If

        Catch exp As WindowsApplicationException

            Throw
        Catch exp As System.Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, exp)
            exception.ErrorNumber = enuExceptionNumber.AU7x4111_TestComplete_Error

            Trace.TraceError("Error : " & exception.ToString)
            Throw exception

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & psFunctionName)

        End Try

        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Returns True only when the destination file named by "File_DestinationName_1" is present in
    ''' the path that Paths gives for Resources; the file's content is not examined.
    ''' </summary>
    Public Function isDocumentSaved() As Boolean
        Dim psFunctionName As String = Me.GetType.ToString + ".isDocumentSaved"
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Trace.WriteLine("DEBUT function " & psFunctionName)
        Trace.Indent()

        Try
            ' Path.Combine joins the folder and file name, adding a separator when needed. For
            ' example, "C:\Work" with "Result.docx" becomes "C:\Work\Result.docx".
            If Not File.Exists(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))) Then Return False


        Catch exp As WindowsApplicationException

            Throw
        Catch exp As System.Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase isDocumentSaved de la classe : " + Me.GetType.ToString, exp)
            ' Uses the Test phase's error number, so a failure in this check is logged as a Test
            ' failure.
            exception.ErrorNumber = enuExceptionNumber.AU7x4111_Test_Error

            Trace.TraceError("Error : " & exception.ToString)
            Throw exception

        Finally
            mail = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & psFunctionName)

        End Try

        ' Reached only when the file check did not return False and nothing threw.
        Return True

    End Function

End Class
