' Runs one Outlook exercise through the base model's phases, each wrapped in begin and end traces.
' PreInit checks the application and saves user settings, and Init copies a source file and builds
' a folder, its items and a calendar message under the Inbox. InitComplete empties a folder and
' PreTest checks for an explorer. Test scores the user by looking for an open dialog window, and
' TestComplete restores settings and closes the matching sharing windows. pioUserParameters is
' saved in PreInit and restored in TestComplete, and pioDialogBox is used by Test and released by
' TestComplete, so Test must come before TestComplete.
Imports System.Diagnostics.Trace

Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Core
Imports Microsoft.Vbe.Interop

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

''' <summary>
''' On success every phase returns the base class result. A non-Ok state reaches the caller only
''' through the early returns of PreInit, PreTest and TestComplete, while Test always reports Ok and
''' puts the outcome in the result score.
''' </summary>
Friend Class AU7x5307
    Inherits AssignedUnitModel

#Region "Declaration"
    ' Gestion des paramètres utilisateurs
    Private pioUserParameters As New UserParameters
    ' Gestion des dossiers JALRALOR
    Private pioJalralorManager As New JalralorFolderManager
    ' Gestion des méthodes communes
    Private pioCommon As New Tools.Common
    ' Gestion de la boîte de dialogue
    Private pioDialogBox As New DialogBox
    ' Variables Outlook
    Private hwndTopMost As IntPtr
    ''' <summary>
    ''' Assigned in Init from the folder manager right after the folder is created, then passed to
    ''' item creation, the calendar message and folder display; it is still referenced after Init
    ''' returns.
    ''' </summary>
    Private oJalralorFolder As MAPIFolder = Nothing
    Private oNonUrgentFolder As MAPIFolder = Nothing
    Private dDateCreation As Date
    Private pisFolderId As String
#End Region


    Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths, so the Paths seen in Init and InitComplete are whatever was last
    ''' assigned through this property.
    ''' </summary>
    Protected Overloads Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' The order matters: the application and dialog-box checks come first, the quick-search step
    ''' gets pioUserParameters before the common tasks, and the parameters are saved only after the
    ''' common tasks report Ok.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' Check if application is valid
            PreInit = My.Component.PreInit.IsValidApplication(Resources)
            ' Each check hands back its own state as soon as it is not Ok, so nothing after it
            ' runs, including the save of user parameters and the Inbox display.
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then Return PreInit
            ' Check if the dialog box is closed
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then Return PreInit
            ' Display searchdialogbox and limit the research and save it
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)
            ' Make preinit common tasks
            PreInit = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then Return PreInit
            ' Save parameters users 
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)
            ' Display folder Inbox (useful when time is to long)
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Resources)
            ' Make init final tasks
            My.Component.PreInit.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            ' Exceptions already of the application type pass through unchanged once the trace is
            ' closed; any other exception is wrapped with this phase's number from
            ' enuExceptionNumber, traced as an error and rethrown. The other phases follow the
            ' same pattern.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                        Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU7x5307_PreInit_Error
            TraceError(("Error : " & Err.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw Err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The state returned here comes from the base class, not from the local checks above.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDemoDocItem As DocumentItem = Nothing
        Dim oDemoFolder As MAPIFolder = Nothing
        Dim oMenuBarControls As CommandBarControls = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' Describes a single copy: the file named by resource File_SourceName_1 in the source
            ' path becomes File_DestinationName_1 in the personal path built from Resources.
            Dim fAdvSource As FolderInfos = New FolderInfos()
            fAdvSource.SourceFolder = Paths.SourceFilePath
            fAdvSource.DestinationFolder = Paths.FullPersonalPath(Resources)
            Dim fAdvFile As FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fAdvSource.FileInfosList.Add(fAdvFile)
            ' The copy runs before any Outlook folder work, so a copy failure stops Init before
            ' the Inbox is changed.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fAdvSource)

            ' Create the Jalralor Folder into the inbox
            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)
            ' Reference the Jalralor Folder
            oJalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)
            ' Create Jalralor Items
            pioJalralorManager.createJalralorItems(oJalralorFolder, Resources, Paths)
            ' Create a calendar item to display it
            oDemoDocItem = pioJalralorManager.createCalendarMessage(Resources, Resources.GetStringValue("item-10"), Paths, oJalralorFolder)
            ' Diplay the Jalralor folder and then wait
            pioCommon.displayFolder(oJalralorFolder)
            ' Pauses 500 ms between showing the folder and reading the reading-pane state, so the
            ' state is read after the folder switch.
            System.Threading.Thread.Sleep(500)
            ' Only when the pane is not already Inactive does it look up the popup control with id
            ' 31134 in the active explorer's command bars and run its sub-control whose index
            ' equals the Inactive enum value. An empty control list skips the click.
            If pioCommon.readingPane() <> Tools.Common.enuStateReadingPane.Inactive Then
                ' CType throws if FindControl returns a control that is not a popup, and the
                ' generic catch turns that into an Init error.
                oMenuBarControls = CType(My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.FindControl(, 31134), CommandBarPopup).Controls
                If Not oMenuBarControls Is Nothing Then If oMenuBarControls.Count > 0 Then pioCommon.executeControl(oMenuBarControls.Item(Tools.Common.enuStateReadingPane.Inactive))
            End If
            ' Opens the calendar message last, after the pane change. If the manager returned
            ' Nothing, the call fails and is reported as an Init error.
            oDemoDocItem.Display()
            My.Component.Init.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                        Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU7x5307_Init_Error
            TraceError(("Error : " & Err.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw Err
        Finally
            ' Only drops the local references; no item or window is closed here.
            oDemoDocItem = Nothing
            oDemoFolder = Nothing
            oMenuBarControls = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDemoMessage As MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' The only work of this phase; any failure is reported with the InitComplete error
            ' number.
            pioCommon.emptyTheFolder(Resources, Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                       Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU7x5307_InitComplete_Error
            TraceError(("Error : " & Err.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw Err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oJalralorCalendar As MAPIFolder = Nothing
        Dim oDemoMessage As MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            ' Runs the shared pre-test tasks first, then requires an explorer; either non-Ok state
            ' is returned as is, without activating the application.
            PreTest = My.Component.PreTest.CommonTasks(Resources)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then Return PreTest
            PreTest = My.Component.PreTest.hasExplorer(Resources)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then Return PreTest
            ' Reached only when both checks above report Ok.
            My.Component.ApplicationManager.Activate(False)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                        Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU7x5307_PreTest_Error
            TraceError(("Error : " & Err.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw Err
        Finally
            oDemoMessage = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' The caller's result is replaced before anything else runs, so even when an exception
        ' escapes the caller holds a fresh Result rather than its old one.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Dim handle As IntPtr
        Dim strarr() As String
        Try
            ' The resource holds names separated by semicolons, and only the first name is used to
            ' find the dialog.
            strarr = Resources.GetStringValue("var_dialogboxnames").Split(";"c)
            ' Check if the dialog box is displayed
            handle = pioDialogBox.findHwndWindow(strarr(0), "NUIDialog")
            ' A zero handle is treated as no matching window of class NUIDialog. The user gets
            ' score 0 with response A, and the phase still reports Ok.
            If handle.ToInt32() = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Check if the calendar address is present
            If (Not pioDialogBox.hasChildWindowTitle(handle, Resources.GetStringValue("var_calendarAddress"))) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when both the dialog and the address child window are found.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException(("Une erreur est survenue durant la phase du test de la classe : " & _
                                                        Me.GetType().ToString()), ex)
            Err.ErrorNumber = enuExceptionNumber.AU7x5307_Test_Error
            TraceError(("Error : " & Err.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw Err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        ' Test never returns a non-Ok state; a pass or fail is carried only by result.Score, 100
        ' or 0.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oJalralorCalendar As MAPIFolder = Nothing
        Dim oDemoMessage As MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' Only when the common tasks report Ok are user settings restored from the instance
            ' saved in PreInit, final tasks run and the calendar message windows closed.
            TestComplete = My.Component.TestComplete.CommonTasks(Resources)
            If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then Return TestComplete
            ' Restore parameters users
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)
            '  Make final tasks
            My.Component.TestComplete.FinalTasks(Resources)
            ' Close windows of the calendar message
            closeCalendarMessageWindow()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                        Me.GetType().ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU7x5307_TestComplete_Error
            TraceError(("Error : " & Err.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw Err
        Finally
            ' Runs whether or not the phase fails, so Test must not be called on this instance
            ' after TestComplete.
            pioDialogBox = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Closes, without saving, every open inspector whose item is a sharing item whose conversation
    ''' topic equals resource var_subject. Other inspectors are left alone.
    ''' </summary>
    Public Sub closeCalendarMessageWindow()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "closeCalendarMessageWindow")
        ' Walks the 1-based Inspectors collection from the end, so closing one does not shift the
        ' indices still to be visited. With three inspectors it visits 3, 2, then 1.
        For iInspector As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
            Dim orInspector As Inspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInspector)
            If TypeOf orInspector.CurrentItem Is SharingItem Then
                If pioCommon.isInspectorOpened(orInspector) Then
                    ' The topic must match the resource string exactly; the plain equals operator
                    ' does case-sensitive binary comparison unless Option Compare Text applies.
                    If DirectCast(orInspector.CurrentItem, SharingItem).ConversationTopic() = Resources.GetStringValue("var_subject") Then
                        ' olDiscard closes the window and drops any unsaved changes, so no save
                        ' prompt appears.
                        orInspector.Close(OlInspectorClose.olDiscard)
                    End If
                End If
            End If
        Next
        TraceHelp.FinTrace(Me.GetType().ToString(), "closeCalendarMessageWindow")
    End Sub

#Region "Enum"
    ''' <summary>
    ''' One consecutive error number per phase, from 2224421 for PreInit to 2224426 for
    ''' TestComplete, set on the wrapped exception in each phase's generic catch.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5307_PreInit_Error = 2224421
        AU7x5307_Init_Error = 2224422
        AU7x5307_InitComplete_Error = 2224423
        AU7x5307_PreTest_Error = 2224424
        AU7x5307_Test_Error = 2224425
        AU7x5307_TestComplete_Error = 2224426
    End Enum
#End Region

End Class
