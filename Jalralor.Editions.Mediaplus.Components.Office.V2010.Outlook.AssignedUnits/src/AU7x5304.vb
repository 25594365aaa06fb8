' Runs an assigned unit that drives Outlook through interop and scores whether the calendar
' options dialog is open and showing. The framework calls the phases in turn. PreInit checks the
' target application and open dialogs, saves user settings and shows the calendar explorer
' maximized. Init shows the default Calendar folder, and PreTest checks that an explorer exists
' before activating the application. Test scores 100 or 0 from what it finds on screen, and
' TestComplete restores the settings saved in PreInit through the same pioUserParameters instance.
' Unexpected exceptions in every phase are logged and wrapped with a phase-specific error number.
Imports System
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools


Imports Jalralor.Editions.Common.Exceptions

Friend Class AU7x5304
    Inherits AssignedUnitModel

#Region " Generated proxy code for collaborations "

    ''' <summary>
    ''' The same instance goes to QuickSearchDialogBox and SaveParamUser in PreInit and to
    ''' RestoreParamUser in TestComplete, so the save and the restore work on one shared object for
    ''' the life of this unit.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New DialogBox

    ''' <summary>
    ''' One number per lifecycle phase, running from 2224401 to 2224406. Each phase puts its number
    ''' on the ErrorNumber of the WindowsApplicationException it builds when it wraps an unexpected
    ''' error.
    ''' </summary>
    Friend Enum enuExceptionNumber

        'Ajouter ci-dessous les numéros d'erreurs liés à l'unité assignée
        AU7x5304_PreInit_Error = 2224401
        AU7x5304_Init_Error = 2224402
        AU7x5304_InitComplete_Error = 2224403
        AU7x5304_PreTest_Error = 2224404
        AU7x5304_Test_Error = 2224405
        AU7x5304_TestComplete_Error = 2224406

    End Enum

#End Region


#Region "Declaration des propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Shadows hides any base member named Paths, so code that reaches this object through a
    ''' base-typed reference does not use this property. It reads and writes the inherited pioPaths
    ''' field, which Init reads through Me.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Jalralor Models procedures "

    ''' <summary>
    ''' Each check returns its non-Ok ReadyState at once. Returning from inside the Try skips the
    ''' later steps, the closing FinTrace and the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Obligatoire: vérification qu'il n'y a pas de dialogBox restée ouverte
            'ni d'application en doublon de la même application automatisée

            Dim result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' The application is validated first, so the dialog box check and the user-parameter
            ' steps only run against an accepted process.
            result = My.Component.PreInit.IsValidApplication(MyBase.resources)
            If result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreInit.IsDialogBoxClosed(MyBase.resources)
            If result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'Si DialogBox en cours
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, MyBase.resources)

            'Préinit Jalralor : test sur l'application cible
            result = My.Component.PreInit.CommonTasks(MyBase.resources.ApplicationProcessName, MyBase.resources)
            If result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If


            'Save user params that may change
            My.Component.PreInit.SaveParamUser(pioUserParameters, MyBase.resources)

            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, MyBase.resources)


            '''''''''''''''''''''''''''''''''''''''''''
            ' FIN DE 'AU Preinit
            '''''''''''''''''''''''''''''''''''''''''''
            My.Component.PreInit.FinalTasks(MyBase.resources)

        Catch ebs As WindowsApplicationException
            ' A WindowsApplicationException is already numbered, so it is rethrown unchanged with
            ' Throw, which keeps its stack trace. Only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            'Recuperation des exceptions mais pas de traitement donc pas de trace
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, and the PreInit number is set
            ' before the error is traced and thrown.
            Dim ebs As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ebs.ErrorNumber = enuExceptionNumber.AU7x5304_PreInit_Error
            TRACE.TraceError("Error : " + ebs.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ebs
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The ReadyState on success comes from the base class, not from this override.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim outlookFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim dicFileName As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim dicFolDir, dicFolTemp As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            ' The source folder comes from Paths and the destination from the personal path
            ' resolved through resources.
            dicFolDir = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            dicFolDir.SourceFolder = Me.Paths.SourceFilePath
            dicFolDir.DestinationFolder = Me.Paths.FullPersonalPath(MyBase.resources)

            ' Gets the MAPI namespace from the automated application and casts it to _NameSpace so
            ' GetDefaultFolder is reachable. The default Calendar folder is then handed to
            ' displayFolder.
            pioCommon.displayFolder(CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook._NameSpace).GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar))

            ' FIN DE 'AU Init
            '''''''''''''''''''''''''''''''''''''''''''
            My.Component.Init.FinalTasks(MyBase.resources)

        Catch ebs As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim ebs As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ebs.ErrorNumber = enuExceptionNumber.AU7x5304_Init_Error
            TRACE.TraceError("Error : " + ebs.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw ebs
        Finally
            ' Finally clears these locals on every exit, whether the method succeeds or throws.
            dicFolDir = Nothing
            dicFileName = Nothing
            dicFolTemp = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Adds no work of its own beyond tracing and error wrapping, and defers to the base
        ' InitComplete.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ''''''''''''''''''''''''''''''''''''''''
            ' FIN DE 'AU InitComplete
            ''''''''''''''''''''''''''''''''''''''''

        Catch ebs As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim ebs As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ebs.ErrorNumber = enuExceptionNumber.AU7x5304_InitComplete_Error
            TRACE.TraceError("Error : " + ebs.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ebs
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function


    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim pioMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' The common checks run before hasExplorer. The first non-Ok result is returned and
            ' stops the phase before the application is activated.
            result = My.Component.PreTest.CommonTasks(MyBase.resources)
            If result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreTest.hasExplorer(MyBase.resources)
            If result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            My.Component.ApplicationManager.Activate(False)

            ''''''''''''''''''''''''''''''''''
            ' FIN DE 'AU Pretest
            ''''''''''''''''''''''''''''''''''


        Catch ebs As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ebs As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            ebs.ErrorNumber = enuExceptionNumber.AU7x5304_PreTest_Error
            TRACE.TraceError("Error : " + ebs.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ebs
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The caller's Result is always replaced by a new object. Score and Message are then set on
    ''' one of three paths: 0 with message A, 0 with message B, or 100 with the well-done message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Dim HwndWindow As IntPtr
        Dim infoOutlook As UIManager
        Dim arrayFolders As String()

        Try
            '  ' 1 - verifier la fenetre des options
            Try

                ' The resource is a semicolon-separated list of which only the first entry is
                ' used. For example, "Options;Other" yields {"Options","Other"}, and only
                ' "Options" is searched. A value with no semicolon is taken whole as element 0.
                arrayFolders = CType(resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("var_dialogboxnames").Split(New Char() {";"c})
                ' Looks up a top-level window by that name with the window class "NUIDialog",
                ' passing 0 as the third argument.
                HwndWindow = pioDialogBox.getHwndWindow(arrayFolders(0), "NUIDialog", 0)
                ' A zero handle means no matching window was found. This is scored as a failed
                ' attempt with ReadyState Ok rather than raised as an error. Returning here still
                ' runs the outer Finally but skips the closing FinTrace.
                If HwndWindow.ToInt32() = 0 Then
                    result.Score = 0
                    result.Message = CType(resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' The dialog is brought to the foreground before UIManager inspects it through the
                ' same handle.
                pioDialogBox.setForeGroundHwnd(HwndWindow)

                infoOutlook = New UIManager(MyBase.resources)
                ' The window exists but does not show the calendar options, so the score is 0 with
                ' a different message.
                If Not infoOutlook.isVisibleCalendarOptions(HwndWindow) Then
                    result.Score = 0
                    result.Message = CType(resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Reached only when the window was found and the calendar options check passed.
                result.Score = 100
                result.Message = resources.HtmlWellDone

            Catch ebs As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
                Throw
            Catch ex As Exception
                Dim ebs As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
                ebs.ErrorNumber = enuExceptionNumber.AU7x5304_Test_Error
                TRACE.TraceError("Error : " + ebs.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
                Throw ebs
            End Try

        Finally
            ' Runs on every exit from Test, including the early score-0 returns and rethrown
            ' exceptions.
            infoOutlook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim pioItem As Object = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok result returns before RestoreParamUser, so the settings saved in PreInit
            ' are not restored on that path.
            result = My.Component.TestComplete.CommonTasks(MyBase.resources)
            If result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'Restitution des paramétres modifiés dans Outlook lors du déroulement de l'UA
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, MyBase.resources)

            ''''''''''''''''''''''''''''''''''
            ' FIN DE ' AU TestComplete
            ''''''''''''''''''''''''''''''''''
            My.Component.TestComplete.FinalTasks(MyBase.resources)

        Catch ebs As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim ebs As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            ebs.ErrorNumber = enuExceptionNumber.AU7x5304_TestComplete_Error
            TRACE.TraceError("Error : " + ebs.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ebs
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' As in the other phases, the ReadyState on success is the base class's own.
        Return MyBase.TestComplete()
    End Function


#End Region

End Class
