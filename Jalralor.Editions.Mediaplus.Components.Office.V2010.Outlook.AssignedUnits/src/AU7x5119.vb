' Prepares Outlook for one exercise, scores it by whether a particular window is open, and then
' tidies up, through staged overrides of AssignedUnitModel. PreInit checks the application and
' dialog state, saves user parameters into pioUserParameters and shows the Contacts explorer
' maximized. Init shows the Inbox when Paths is set. Test scores 100 when a window titled by the
' Var_HelpWindow_Title resource with class CLViewServer12 exists, and 0 otherwise; InitComplete
' and TestComplete close that window when they find it. TestComplete restores the parameters
' PreInit saved, so both stages must run on the same instance.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Friend Class AU7x5119
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Error numbers placed on wrapped exceptions. Only the first two values are explicit and later
    ''' members count up by one, so AU7x5119_InitComplete_Error is 2224270 and
    ''' AU7x5119_TestComplete_Error is 2224273.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5119_PreInit_Error = 2224268
        AU7x5119_Init_Error = 2224269
        AU7x5119_InitComplete_Error
        AU7x5119_PreTest_Error
        AU7x5119_Test_Error
        AU7x5119_TestComplete_Error
        AU7x5119_noOtherChangesCategory_Error
        AU7x5119_hasCategory_Error
    End Enum
#Region " Propriétés Spécifiques "
    ''' <summary>
    ''' Shared state across stages: SaveParamUser fills it in PreInit and RestoreParamUser reads it
    ''' back in TestComplete.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Opens the Outlook explorer in PreInit and displays the Inbox in Init.
    ''' </summary>
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' Finds the target window by title and class, and closes it, for InitComplete, Test and
    ''' TestComplete.
    ''' </summary>
    Private pioDialogBox As New DialogBox
#End Region

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#Region " Surcharge de propriétés de la classe de base "
    ''' <summary>
    ''' Shadows rather than Overrides, so code holding a base-typed reference reaches the base
    ''' member, while Me.Paths inside this class reaches this one.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs a chain of gates in a fixed order. The first gate that is not Ok is returned as is, and
    ''' the later steps, including saving user parameters, are skipped.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim lstRs As ReadyState

            lstRs = My.Component.PreInit.IsValidApplication(Resources)
            If lstRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lstRs
            End If

            lstRs = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If lstRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lstRs
            End If

            ' Its result is not checked, so PreInit continues whatever this step does.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            lstRs = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If lstRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lstRs
            End If

            ' Saving happens only after every gate has passed, so TestComplete's restore has data
            ' only when PreInit reached this point.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim appEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x5119_PreInit_Error
            Trace.TraceError("Error : " + appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when every gate was Ok and no exception occurred.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As ReadyState
        Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' When Paths is Nothing, the Inbox is not shown and only FinalTasks runs.
            If Not Paths Is Nothing Then
                Dim lstrFolders As New FolderInfos

                lstrFolders.SourceFolder = Me.Paths.SourceFilePath
                lstrFolders.DestinationFolder = Me.Paths.FullPersonalPath(Resources)
                ' The Inbox is reached through the MAPI namespace of the managed Outlook
                ' application.
                pioCommon.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))
            End If

            My.Component.Init.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception

            Dim AppExp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            AppExp.ErrorNumber = enuExceptionNumber.AU7x5119_Init_Error

            Trace.TraceError("Error : " + AppExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw AppExp

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' A handle of zero means no window matched both the resource title and the
            ' CLViewServer12 class, so there is nothing to close.
            Dim Window As IntPtr = pioDialogBox.getHwndWindow(Resources.GetStringValue("Var_HelpWindow_Title"), "CLViewServer12", 0)
            If Window.ToInt32() <> 0 Then
                pioDialogBox.closeWindow(Window)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim AppExp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            AppExp.ErrorNumber = enuExceptionNumber.AU7x5119_InitComplete_Error

            Trace.TraceError("Error : " + AppExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw AppExp

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As ReadyState
        Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim lstRs As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If lstRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lstRs
            End If
            lstRs = My.Component.PreTest.hasExplorer(Resources)
            If lstRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lstRs
            End If

            ' Runs only after both gates returned Ok.
            My.Component.ApplicationManager.Activate(False)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim AppExp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            AppExp.ErrorNumber = enuExceptionNumber.AU7x5119_PreTest_Error

            Trace.TraceError("Error : " + AppExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw AppExp

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The ByRef result is replaced before the Try, so the caller gets a fresh Result on every
        ' path.
        result = New Result
        Try

            Dim Window As IntPtr = pioDialogBox.getHwndWindow(Resources.GetStringValue("Var_HelpWindow_Title"), "CLViewServer12", 0)
            ' No matching window gives score 0 with the Html_Response_A message. The ReadyState is
            ' still Ok, so the outcome is carried by the score, not the state.
            If Window.ToInt32() = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' A window was found, for example a non-zero handle, which gives full marks and
                ' the standard success message.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim AppExp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            AppExp.ErrorNumber = enuExceptionNumber.AU7x5119_Test_Error
            Trace.TraceError("Error : " + AppExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw AppExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Reached only on the success branch; the failure branch has already returned.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim Window As IntPtr
            ' If the common tasks are not Ok, the window is left open and user parameters are not
            ' restored.
            Dim lstrResult As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If lstrResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lstrResult
            End If

            ' The window is looked up again, because it may have been opened after InitComplete
            ' closed it.
            Window = pioDialogBox.getHwndWindow(Resources.GetStringValue("Var_HelpWindow_Title"), "CLViewServer12", 0)
            If Window.ToInt32() <> 0 Then
                pioDialogBox.closeWindow(Window)
            End If

            ' Restores what PreInit saved, before the final tasks run.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)
            My.Component.TestComplete.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim AppExp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            AppExp.ErrorNumber = enuExceptionNumber.AU7x5119_TestComplete_Error

            Trace.TraceError("Error : " + AppExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw AppExp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
