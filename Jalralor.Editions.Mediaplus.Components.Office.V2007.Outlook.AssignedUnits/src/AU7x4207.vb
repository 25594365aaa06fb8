' Runs an Outlook calendar exercise through the base manager's phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit validates the application and open
' dialogs, passes pioUserParameters to the quick-search and save helpers, and shows the calendar
' folder maximized. InitComplete applies a resource-named calendar view in month mode on today's
' date, empties the folder and then stamps dDateInit. Test scores 100 only if a resource-named
' file in the destination path was written after dDateInit and references the current year and
' month HTML. Each phase wraps unexpected exceptions in a WindowsApplicationException carrying
' that phase's error number, and rethrows existing ones unchanged.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports System.IO

Friend Class AU7x4207
    Inherits Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration of variables"
    ''' <summary>
    ''' One instance is shared by PreInit, which hands it to QuickSearchDialogBox and SaveParamUser,
    ''' and TestComplete, which hands it to RestoreParamUser, so it must live for the whole cycle.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Set at the end of InitComplete and compared in Test with the file's LastWriteTime; before
    ''' InitComplete it holds DateTime's default (MinValue), so any existing file would pass the age
    ''' check.
    ''' </summary>
    Private dDateInit As DateTime
#End Region

#Region "Properties"
    ''' <summary>
    ''' Nothing converts to Guid.Empty for this structure type.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Overloads Property Paths As Component.Paths
        Get
            ' Backed by the pioPaths field, which this class does not declare.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ' Gestion des exceptions
    Friend Shadows Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One code per phase, consecutive, each assigned in the matching phase's generic Catch.
        ''' </summary>
        AU7x4207_PreInit_Error = 2043933
        AU7x4207_Init_Error = 2043934
        AU7x4207_InitComplete_Error = 2043935
        AU7x4207_PreTest_Error = 2043936
        AU7x4207_Test_Error = 2043937
        AU7x4207_TestComplete_Error = 2043938
    End Enum
#End Region

#Region "Overridden UCS's methods"
#Region "PreInit"
    'Méthode de préinitialisation de l'application
    Public Overrides Function PreInit() As ReadyState
        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".PreInit")
        Trace.Indent()
        ' Each check returns its non-Ok ReadyState at once, which skips the remaining steps and
        ' MyBase.PreInit; Finally still runs, keeping Trace indentation balanced.
        Try
            Dim pioReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return pioReadyState

            pioReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return pioReadyState

            ' The parameters go through QuickSearchDialogBox before SaveParamUser stores them, so
            ' the saved state includes whatever that call sets.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            ' CommonTasks gets the process name from Resources in addition to Resources itself.
            pioReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return pioReadyState

            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            ' Already-numbered errors pass through as is, so a helper's error number is not
            ' replaced by this phase's number.
            Throw
        Catch ex As Exception
            Dim BaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            BaseEx.ErrorNumber = enuExceptionNumber.AU7x4207_PreInit_Error
            Trace.TraceError("Error : " + BaseEx.ToString)
            Throw BaseEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".PreInit")
        End Try

        ' Reached only when every check returned Ok; the base class result is what the caller
        ' finally receives.
        Return MyBase.PreInit
    End Function
#End Region

#Region "Init"
    'Méthode d'initialisation de l'application
    Public Overrides Function Init() As ReadyState
        Dim pioMailItem As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing
        Dim pioSrcFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim pioDstFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim pioFileInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim pioFolderInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim sTmp As String = ""
        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".Init")
        Trace.Indent()

        Try
            pioFolderInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            pioFolderInfo.SourceFolder = Paths.SourceFilePath
            pioFolderInfo.DestinationFolder = Paths(Resources)

            'Affichage du dossier source
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            ' Init has no early Return, so a non-Ok result can only come from MyBase.Init.
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim BaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            BaseEx.ErrorNumber = enuExceptionNumber.AU7x4207_Init_Error
            Trace.TraceError("Error : " + BaseEx.ToString)
            Throw BaseEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".Init")
            pioMailItem = Nothing
            pioSrcFolder = Nothing
            pioDstFolder = Nothing
            pioFileInfo = Nothing
            pioFolderInfo = Nothing
        End Try

        ' The Finally has cleared all locals before this line runs.
        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete"
    'Méthode appelée lorsque l'application est démarrée. 
    Public Overrides Function InitComplete() As ReadyState
        Dim oView As Microsoft.Office.Interop.Outlook.CalendarView = Nothing
        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".InitComplete")
        Trace.Indent()

        Try

            'Selection de la vue
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item(Resources.GetStringValue("calendarviewname")).Apply()

            'Récupère la vue courante
            oView = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView

            'Positionne la vue courante sur la date du jour et avec l'affichage par mois
            oView.GoToDate(Today())
            ' Month mode is set after GoToDate and only takes effect once Apply is called on the
            ' view.
            oView.CalendarViewMode = Microsoft.Office.Interop.Outlook.OlCalendarViewMode.olCalendarViewMonth
            oView.Apply()

            'Suppression de tous les items du rendez-vous
            pioCommon.emptyTheFolder(Resources, Paths)

            ' Stamped last, after the folder has been emptied, so only files saved after setup
            ' count as the learner's work; if an earlier step throws, dDateInit keeps its previous
            ' value.
            dDateInit = Now

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim BaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            BaseEx.ErrorNumber = enuExceptionNumber.AU7x4207_InitComplete_Error
            Trace.TraceError("Error : " + BaseEx.ToString)
            Throw BaseEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".InitComplete")
        End Try

        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    Public Overrides Function PreTest() As ReadyState
        Dim pioFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim pioOutlookMailItem As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing
        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".PreTest")
        Trace.Indent()

        Try
            Dim pioReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return pioReadyState

            ' hasExplorer runs only after CommonTasks returned Ok; Activate is reached only when
            ' both checks pass.
            pioReadyState = My.Component.PreTest.hasExplorer(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return pioReadyState
            My.Component.ApplicationManager.Activate()

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim BaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            BaseEx.ErrorNumber = enuExceptionNumber.AU7x4207_PreTest_Error
            Trace.TraceError("Error : " + BaseEx.ToString)
            Throw BaseEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".PreTest")
        End Try

        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim oFileInfo As FileInfo
        Dim fileStream As StreamReader = Nothing
        Dim filePath As String = ""
        Dim htmlRender1 As String = ""
        Dim htmlRender2 As String = ""
        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".Test")
        Trace.Indent()

        ' Created before the Try so the caller's ByRef variable always holds a fresh Result, even
        ' if an exception is thrown later.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' The destination path is combined with the resource-named file, so the file must be
            ' saved directly in that folder.
            filePath = Path.Combine(Paths(Resources), Resources.GetStringValue("var_filename"))

            ' Sauvegarde du fichier WXX_joe.htm
            If Not File.Exists(filePath) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                oFileInfo = New FileInfo(filePath)
                ' A file left from an earlier run fails here. For example, if InitComplete ran at
                ' 10:00 and the file was last written at 09:55, it scores 0 with message A, the
                ' same as a missing file.
                If oFileInfo.LastWriteTime < dDateInit Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            fileStream = New StreamReader(filePath)
            Dim text As String = fileStream.ReadToEnd().ToString()

            ' The month is not zero-padded, so month 3 yields "m3" and "d3", never "m03". The
            ' attribute must use single quotes; a double-quoted src would not match.
            htmlRender1 = "src='" + Today.Year.ToString() + "m" + Today.Month.ToString() + ".htm'"
            htmlRender2 = "src='" + Today.Year.ToString() + "d" + Today.Month.ToString() + ".htm'"

            ' Test des deux html
            If Not (text.Contains(htmlRender1) Or text.Contains(htmlRender2)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Full score is given only after the existence, age and content checks all pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim BaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            BaseEx.ErrorNumber = enuExceptionNumber.AU7x4207_Test_Error
            Trace.TraceError("Error : " + BaseEx.ToString)
            Throw BaseEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".Test")
            ' Closing here covers both the early returns and exceptions; on the returns before the
            ' reader is opened, fileStream is still Nothing.
            If fileStream IsNot Nothing Then fileStream.Close()
        End Try

        ' Every path that reaches this line has already set Score and Message inside the Try.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    Public Overrides Function TestComplete() As ReadyState
        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".TestComplete")
        Trace.Indent()

        Try
            ' Cleanup runs only when the Outlook.Application.12 ProgId resolves; otherwise nothing
            ' is restored and the base result is returned.
            If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then
                Dim pioReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
                If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return pioReadyState

                ' Restores the parameters that PreInit saved into the same pioUserParameters
                ' instance.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                My.Component.TestComplete.FinalTasks(Resources)
            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim BaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            BaseEx.ErrorNumber = enuExceptionNumber.AU7x4207_TestComplete_Error
            Trace.TraceError("Error : " + BaseEx.ToString)
            Throw BaseEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".TestComplete")
        End Try

        ' Also reached when the ProgId check skips the cleanup block.
        Return MyBase.TestComplete
    End Function
#End Region
#End Region

End Class
