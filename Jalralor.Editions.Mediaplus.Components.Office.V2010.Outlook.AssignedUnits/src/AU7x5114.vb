' Runs one Outlook exercise unit through the PreInit, Init, InitComplete, PreTest, Test and
' TestComplete phases, overriding the AssignedUnitModel base and handing shared steps to the
' My.Component helpers. PreInit saves the user's settings and the current ApptReminders registry
' value into pioUserParameters, then shows the Inbox maximized. InitComplete then turns
' ApptReminders off and closes any reminder dialog already open. Test scores 100 when a reminder
' dialog is on screen and 0 otherwise. TestComplete writes the saved settings and registry value
' back, so it depends on PreInit having run on the same instance. Every phase wraps unexpected
' exceptions in a WindowsApplicationException with a phase-specific error number.
Option Strict On
Option Explicit On
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component
Imports Microsoft.Win32

Friend Class AU7x5114
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Holds the user's settings between phases. PreInit fills it, including apptReminder, and
    ''' TestComplete reads it back to restore them, so it must outlive the whole lifecycle of one
    ''' instance.
    ''' </summary>
    Private pioUserParameters As New UserParameters()

    Private pioJalralorManager As New JalralorFolderManager()
    Private pioCommon As New Tools.Common()
    ''' <summary>
    ''' Used to find top-level reminder dialogs, check their child windows and close them, in
    ''' InitComplete, Test and TestComplete.
    ''' </summary>
    Private pioDialogBox As New DialogBox()
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Exposes the base pioPaths as Component.Paths. The getter's CType throws InvalidCastException
    ''' if pioPaths holds another Paths type.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


    Public Overrides Function PreInit() As AssignedUnit.ReadyState ' Initialisation des ressources avant l'ouverture de la classe
        Dim rsState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            rsState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Each readiness check hands back its own non-Ok state straight away. In that
            ' case the user's settings are not saved and the inbox is not shown.
            If rsState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rsState
            rsState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If rsState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rsState

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Me.Resources)

            '' Initialisation des ressources avant l'ouverture de la classe
            rsState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If rsState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rsState

            ' Sauvegarde du paramétrage user

            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)
            ' Read after SaveParamUser and before InitComplete forces the value to False, so it
            ' captures the user's own setting for TestComplete to put back.
            pioUserParameters.apptReminder = Me.getRegistryApptReminder()
            '' Affichage de la boîte de réception
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Me.Resources)

            ' Initialisations spécifiques à l'exercice
            My.Component.PreInit.FinalTasks(Me.Resources)


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged, keeping its own ErrorNumber.
            ' Only the trace is closed first, because the Throw skips the FinTrace at the end of
            ' the method.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any other exception is wrapped with the PreInit error number and logged through
            ' Trace.TraceError before it is thrown. The same pattern repeats in every phase with
            ' that phase's number.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU7x5114_PreInit_Error)
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every readiness check above returned Ok, so the base class decides the
        ' final state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim args As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim destination As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            args = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            args.SourceFolder = Me.Paths.SourceFilePath
            args.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            ' If Outlook has no active explorer, ActiveExplorer returns Nothing and reading
            ' CurrentFolder throws. That exception is wrapped with the Init error number.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            My.Component.Init.FinalTasks(Me.Resources)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU7x5114_Init_Error)
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw e
        Finally
            'Libère la ressource
            args = Nothing
            result = Nothing
            destination = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Reminders are switched off and any open reminder dialog is closed here, so a dialog
            ' that was already on screen at the start is not what Test later finds.
            Me.setRegistryApptReminder(False)
            Dim hwnd As IntPtr
            hwnd = Me.hwndReminderWindowOpened
            ' hwndReminderWindowOpened returns a zero handle when nothing matches, so closeWindow
            ' is called only for a real window.
            If hwnd.ToInt32 <> 0 Then Me.pioDialogBox.closeWindow(hwnd)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU7x5114_InitComplete_Error)
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim rdstate As AssignedUnit.ReadyState
            '' Initialisation des ressources avant l'ouverture de la classe
            rdstate = My.Component.PreTest.CommonTasks(Me.Resources)
            If rdstate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rdstate
            ' hasExplorer is checked only after CommonTasks succeeds. Either non-Ok state ends
            ' PreTest before Outlook is activated.
            rdstate = My.Component.PreTest.hasExplorer(Me.Resources)
            If rdstate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rdstate
            My.Component.ApplicationManager.Activate(False)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU7x5114_PreTest_Error)
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function


    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim cbcItem As Microsoft.Office.Core.CommandBarControl = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' The ByRef result is replaced before the Try, so the caller gets a new Result object even
        ' when an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()


        Try

            'Test1 - La fenêtre de rappel doit être affichée
            Dim hwnd As IntPtr
            hwnd = Me.hwndReminderWindowOpened

            ' A missing window is a wrong answer, not an error. The score is 0 and the phase still
            ' returns Ok.
            If hwnd.ToInt32 = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' There is a single check with no partial credit: a matching dialog gives 100, and no
            ' dialog gives 0.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU7x5114_Test_Error)
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        ' Test returns Ok directly instead of calling the base Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim rdstate As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' The user's settings and reminder value are restored only when CommonTasks reports
            ' Ok.
            If rdstate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rdstate

            ' Restauration de la configuration utilisateur
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Me.Resources)
            ' Writes back the value captured in PreInit. setRegistryApptReminder stores it as a
            ' DWORD, so True becomes 1 and False becomes 0.
            Me.setRegistryApptReminder(pioUserParameters.apptReminder)

            Dim hwnd As IntPtr
            hwnd = Me.hwndReminderWindowOpened
            ' Closes any reminder dialog still open after the exercise, in the same way as
            ' InitComplete.
            If hwnd.ToInt32 <> 0 Then Me.pioDialogBox.closeWindow(hwnd)


            My.Component.TestComplete.FinalTasks(Me.Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU7x5114_TestComplete_Error)
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function


    ''' <summary>
    ''' Opens the key named by the Var_RegistryPath resource under HKEY_CURRENT_USER read-only and
    ''' converts the ApptReminders value with CBool on its string form. For example, DWORD 1 gives
    ''' "1", which is True, and 0 gives "0", which is False. A missing key or a missing value gives
    ''' False.
    ''' </summary>
    Private Function getRegistryApptReminder() As Boolean
        Dim sRegistryPath As String = Me.Resources.GetStringValue("Var_RegistryPath")
        Dim oRegistryKey As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "getRegistryApptReminder")
        Try
            oRegistryKey = Registry.CurrentUser.OpenSubKey(sRegistryPath, False)
            If oRegistryKey IsNot Nothing Then

                If oRegistryKey.GetValue("ApptReminders") IsNot Nothing AndAlso CBool(oRegistryKey.GetValue("ApptReminders").ToString()) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "getRegistryApptReminder")
                    Return True
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "getRegistryApptReminder")
                    Return False
                End If
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "getRegistryApptReminder")
                Return False
            End If

        Catch ex As Exception
            ' A non-numeric, non-Boolean string makes CBool throw InvalidCastException. The
            ' exception is swallowed here and the function falls out of the Try, returning
            ' Boolean's default value, False.
            TraceHelp.FinTrace(Me.GetType.ToString, "getRegistryApptReminder")
        Finally
            ' Runs on every path, including the early Returns inside the Try, so the key handle is
            ' always released.
            If oRegistryKey IsNot Nothing Then oRegistryKey.Close()
            oRegistryKey = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes ApptReminders under the same HKEY_CURRENT_USER path that getRegistryApptReminder
    ''' reads.
    ''' </summary>
    Private Sub setRegistryApptReminder(ByVal bValue As Boolean)
        Dim sRegistryPath As String = Me.Resources.GetStringValue("Var_RegistryPath")
        Dim oRegistryKey As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "setRegistryApptReminder")
        Try
            ' The key is opened for writing but never created. If the path does not exist,
            ' OpenSubKey returns Nothing and nothing is written.
            oRegistryKey = Registry.CurrentUser.OpenSubKey(sRegistryPath, True)
            If oRegistryKey IsNot Nothing Then
                ' With RegistryValueKind.DWord the Boolean is converted to an integer, so the
                ' stored value is 1 or 0.
                oRegistryKey.SetValue("ApptReminders", bValue, RegistryValueKind.DWord)
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "setRegistryApptReminder")
        Catch ex As Exception
            ' Failures such as a denied write are swallowed after the trace, and the caller is not
            ' told that the value was left unchanged.
            TraceHelp.FinTrace(Me.GetType.ToString, "setRegistryApptReminder")
        Finally
            If oRegistryKey IsNot Nothing Then oRegistryKey.Close()
            oRegistryKey = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Finds a reminder dialog by looking for top-level windows of the standard Win32 dialog class
    ''' #32770 whose title matches a resource string. It returns the first one that has a child
    ''' window titled with Var_Reminder_Button, or a zero handle if none has.
    ''' </summary>
    Private Function hwndReminderWindowOpened() As IntPtr
        TraceHelp.DebutTrace(Me.GetType.ToString, "hwndReminderWindowOpened")
        Try
            Dim hWndList As List(Of IntPtr)
            hWndList = Me.pioDialogBox.getHwndWindowList(Me.Resources.GetStringValue("Var_Reminder_Title"), "#32770")
            If hWndList.Count = 0 Then
                ' The second title resource is tried only when the first title matches no window
                ' at all. Matches for both titles are never merged.
                hWndList = Me.pioDialogBox.getHwndWindowList(Me.Resources.GetStringValue("Var_Reminder_Title1"), "#32770")
            End If
            If hWndList.Count > 0 Then
                For Each hWnd As IntPtr In hWndList

                    ' The child-title check tells the reminder dialog apart from other dialogs
                    ' that share the same title.
                    If Me.pioDialogBox.hasChildWindowTitle(hWnd, Me.Resources.GetStringValue("Var_Reminder_Button")) Then
                        Return hWnd

                    End If
                Next
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "hwndReminderWindowOpened")
            Return New IntPtr(0)
        Catch ex As Exception
            ' On an exception the function leaves the Try without a Return and yields IntPtr's
            ' default, a zero handle, which callers treat as no window found.
            TraceHelp.FinTrace(Me.GetType.ToString, "hwndReminderWindowOpened")
        End Try
    End Function

    ''' <summary>
    ''' Error numbers that the catch blocks copy into WindowsApplicationException.ErrorNumber, with
    ''' one member per phase used above.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5114_PreInit_Error = 2224230
        AU7x5114_Init_Error = 2224231
        AU7x5114_InitComplete_Error = 2224232
        AU7x5114_PreTest_Error = 2224233
        AU7x5114_Test_Error = 2224234
        AU7x5114_TestComplete_Error = 2224235
        AU7x5114_isCorrectCalendarView_Error = 2224236
        AU7x5114_isMonthViewMode_Error = 2224237
        AU7x5114_isCorrectDate_Error = 2224238
    End Enum
End Class
