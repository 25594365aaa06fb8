' Runs one Outlook exercise for the plugin host in six phases, in order: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Each phase traces its start and end. When a shared
' check returns a state other than Ok, the phase returns that state at once. Any unexpected
' exception is wrapped in a WindowsApplicationException that carries the phase's code from
' enuExceptionNumber. User parameters saved in PreInit are restored in TestComplete through the
' same field. The message opened in InitComplete is found again in PreTest by its tag, and Test
' scores the answer by looking for the dialog windows named in a resource.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports System.Runtime.InteropServices
Imports O = Microsoft.Office.Interop.Outlook

Friend Class AU7x5106
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds one error code per phase, running from 2224170 for PreInit to 2224175 for
    ''' TestComplete. A phase sets its code only on exceptions it wraps itself, so a
    ''' WindowsApplicationException raised deeper keeps its own number.
    ''' </summary>
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' L'UA n'a pu effectuer le PreInit
        ''' </summary>
        ''' <remarks></remarks>
        AU7x5106_PreInit_Error = 2224170

        ''' <summary>
        ''' L'UA n'a pu effectuer son INIT
        ''' </summary>
        ''' <remarks></remarks>
        AU7x5106_Init_Error = 2224171


        ''' <summary>
        '''  L'UA n'a pu effectuer son InitComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU7x5106_InitComplete_Error = 2224172


        ''' <summary>
        ''' L'UA n'a pu effectuer son PreTest
        ''' </summary>
        ''' <remarks></remarks>
        AU7x5106_PreTest_Error = 2224173

        ''' <summary>
        ''' L'UA n'a pu effectuer son Test
        ''' </summary>
        ''' <remarks></remarks>
        AU7x5106_Test_Error = 2224174

        ''' <summary>
        ''' L'UA n'a pu effectuer son TestComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU7x5106_TestComplete_Error = 2224175

    End Enum

    ''' <summary>
    ''' PreInit passes this instance to QuickSearchDialogBox and SaveParamUser, and TestComplete
    ''' passes it to RestoreParamUser. It lives as long as the object, so the restore works on the
    ''' same instance the save used.
    ''' </summary>
    Private pioUserParameters As New UserParameters()
    Private pioJalralorManager As New JalralorFolderManager()
    ''' <summary>
    ''' Shared Outlook helper: PreInit uses it to show the inbox explorer, Init to show a folder,
    ''' and PreTest to find the tagged message among the open inspectors.
    ''' </summary>
    Private pioCommon As New Tools.Common()
    ''' <summary>
    ''' Test uses this to look up window handles by name and to bring the found window to the
    ''' foreground.
    ''' </summary>
    Private pioDialogBox As New DialogBox()

    Public Overrides ReadOnly Property Guid As Global.System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Init reads SourceFilePath and FullPersonalPath from this value. If it is Nothing when Init
    ''' runs, the access fails and is reported with the Init error code.
    ''' </summary>
    Protected Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs in this order: application check, closed-dialog check, quick search setup, common
    ''' tasks, parameter save, inbox display, then final tasks. A failed check returns before any
    ''' later step runs, so the user parameters are saved only after all three checks pass. Success
    ''' returns the base class result.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim ioReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not (ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return ioReadyState

            ioReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If Not (ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return ioReadyState

            My.Component.PreInit.QuickSearchDialogBox(Me.pioUserParameters, Me.Resources)

            ioReadyState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If Not (ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return ioReadyState

            My.Component.PreInit.SaveParamUser(Me.pioUserParameters, Me.Resources)
            ' Opens the inbox in a maximized explorer before the final tasks run.
            Me.pioCommon.displayExplorer(O.OlDefaultFolders.olFolderInbox, O.OlWindowState.olMaximized, Me.Resources)

            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch WException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so its error number survives.
            ' Only other exception types are wrapped in the next handler. Every phase below
            ' follows the same pattern.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Keeps the original exception as the inner exception, sets the PreInit code, logs the
            ' whole text through Trace, and closes the trace before throwing.
            Dim WException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WException.ErrorNumber = AU7x5106.enuExceptionNumber.AU7x5106_PreInit_Error
            Trace.TraceError("Error : " & WException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Builds source and destination folder infos from Paths, shows the default inbox, and runs the
    ''' Init final tasks. Unlike PreInit, it has no ReadyState check that can return early.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim pioFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim vioDefaultFolder As O.MAPIFolder = Nothing
        Dim vioFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim vioFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            vioFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            vioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            vioFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)

            ' Gets the inbox of the current profile through the MAPI namespace of the running
            ' Outlook application, then hands it to the helper for display.
            Me.pioCommon.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(O.OlDefaultFolders.olFolderInbox))

            My.Component.Init.FinalTasks(Me.Resources)
        Catch WException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim WException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WException.ErrorNumber = AU7x5106.enuExceptionNumber.AU7x5106_Init_Error
            Trace.TraceError("Error : " & WException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WException
        Finally
            ' Runs on success and on failure, so the local references are cleared whichever way
            ' the method exits.
            vioFolderInfos = Nothing
            vioFileInfos = Nothing
            pioFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Creates a new mail message, adds a text user property to it as a tag, displays it, and
    ''' maximizes its inspector. PreTest depends on this message still being open.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim vioMailItem As O.MailItem = Nothing
        Try
            vioMailItem = My.Component.ApplicationManager.Application.CreateItem(O.OlItemType.olMailItem)
            ' PreTest finds this message by the "JALRALOR" user property, so both places must
            ' use the same name.
            vioMailItem.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
            vioMailItem.Display()
            ' The inspector is activated, maximized, and then activated again, so the new message
            ' is the active, maximized window when this phase ends.
            vioMailItem.GetInspector.Activate()
            vioMailItem.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized
            vioMailItem.GetInspector.Activate()
        Catch WException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim WException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WException.ErrorNumber = AU7x5106.enuExceptionNumber.AU7x5106_InitComplete_Error
            Trace.TraceError("Error : " & WException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WException
        Finally
            vioMailItem = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs the common checks, then requires an explorer, then brings Outlook forward and looks for
    ''' the tagged message. Any check that is not Ok is returned as is. If all pass, the message
    ''' window is maximized again before the base result is returned.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim vioMAPIFolder As O.MAPIFolder = Nothing
        Dim vioMailItem As O.MailItem = Nothing

        Try
            Dim ioReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not (ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return ioReadyState
            ioReadyState = My.Component.PreTest.hasExplorer(Me.Resources)
            If Not (ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return ioReadyState

            ' Outlook is activated before the inspectors are searched, so the message that is
            ' found belongs to the foreground application.
            My.Component.ApplicationManager.Activate(False)
            vioMailItem = pioCommon.getObjectTaggedFromInspector("JALRALOR", O.OlItemType.olMailItem)
            ' vioMailItem may be Nothing if no tagged message is open. It is dereferenced only
            ' after this check returns Ok.
            ioReadyState = My.Component.PreTest.isObjectOpened(vioMailItem, Me.Resources)

            If Not (ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return ioReadyState
            ' Maximizes the message again, since the user may have resized it after InitComplete.
            vioMailItem.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

        Catch WException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception
            Dim WException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WException.ErrorNumber = AU7x5106.enuExceptionNumber.AU7x5106_PreTest_Error
            Trace.TraceError("Error : " & WException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function 'PreTest

    ''' <summary>
    ''' Scores the user's answer only by which of two named windows is open, and reports the outcome
    ''' through result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Result is replaced before the Try block starts, so the caller holds a new object even
        ' when an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try
            ' The resource must contain at least two names separated by semicolons. With fewer,
            ' the index of the second name is out of range, and that error is wrapped with the
            ' Test code.
            Dim vsNames() As String = Resources.GetStringValue("var_dialogboxnames").Split(";"c)
            ' The handle for the first name goes into vioHwnd2 and the handle for the second into
            ' vioHwnd1. The branches below treat a zero handle as a window that is not open.
            Dim vioHwnd2 As IntPtr = pioDialogBox.getHwndWindow(vsNames(0))
            Dim vioHwnd1 As IntPtr = pioDialogBox.getHwndWindow(vsNames(1))

            ' Worked example with names "A;B". Neither A nor B open gives score 0 and response A.
            ' A not open but B open brings B to the front and gives score 0 with response B.
            ' Whenever A is open, whatever B's state, A is brought to the front and the score is
            ' 100.
            If vioHwnd2.ToInt32 = 0 And vioHwnd1.ToInt32 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf vioHwnd2.ToInt32 = 0 And vioHwnd1.ToInt32 <> 0 Then
                pioDialogBox.setForeGroundHwnd(vioHwnd1)
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Reached whenever the first window was found, so this branch alone awards the
                ' full score.
                pioDialogBox.setForeGroundHwnd(vioHwnd2)
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone()
            End If
        Catch WException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim WException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            WException.ErrorNumber = AU7x5106.enuExceptionNumber.AU7x5106_Test_Error
            Trace.TraceError("Error : " & WException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Every scored outcome reports Ok. Only an exception signals that the answer could
        ' not be checked.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function 'Test

    ''' <summary>
    ''' Runs the common checks, then restores the user parameters saved in PreInit, then runs the
    ''' final tasks. If the common check is not Ok, it returns before the restore, and the saved
    ''' parameters stay unrestored.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim vioMAPIFolder As O.MAPIFolder = Nothing
        Dim vioObject As Object = Nothing
        Try
            Dim ioReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not (ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return ioReadyState
            ' Uses the same pioUserParameters instance that PreInit passed to SaveParamUser.
            My.Component.TestComplete.RestoreParamUser(Me.pioUserParameters, Me.Resources)
            My.Component.TestComplete.FinalTasks(Me.Resources)
        Catch WException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim WException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WException.ErrorNumber = AU7x5106.enuExceptionNumber.AU7x5106_TestComplete_Error
            Trace.TraceError("Error : " & WException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
End Class
