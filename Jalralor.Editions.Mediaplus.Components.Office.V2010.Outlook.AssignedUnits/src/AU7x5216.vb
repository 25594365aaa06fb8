' Drives one Outlook exercise through the phase methods PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. Each phase is bracketed by DebutTrace/FinTrace calls and returns the first
' non-Ok ReadyState from its checks unchanged. PreInit saves the user's settings into
' pioUserParameters, and TestComplete hands the same instance to RestoreParamUser, so both must
' run in that order on one object. Test scores by window lookup: it finds a window named by the
' first entry of a resource list and then a RichEdit20WPT window under that window's handle. In
' every phase a WindowsApplicationException passes through untouched, while any other exception is
' wrapped with that phase's number from enuExceptionNumber, logged and rethrown.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Utility
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component

Friend Class AU7x5216
    Inherits AssignedUnitModel

    ''' <summary>
    ''' PreInit passes this instance to QuickSearchDialogBox and SaveParamUser, and TestComplete
    ''' passes it to RestoreParamUser. Keeping one instance per object is what carries the saved
    ''' configuration from the first phase to the last.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' Used only in Test, to resolve window handles from names taken from the resources.
    ''' </summary>
    Private pioDialogBox As New Tools.DialogBox

    ''' <summary>
    ''' Enumeration des codes exception liée à cette unité assignée.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase, consecutive from 2224376 to 2224381. Each catch-all block stores
        ''' its own phase's number in ErrorNumber, so logs can tell the phases apart even where two
        ''' messages share the same text.
        ''' </summary>
        AU7x5216_PreInit_Error = 2224376 ' Une erreur est survenue durant la phase de pré-initialisation.
        AU7x5216_Init_Error = 2224377 ' Une erreur est survenue durant la phase d'initialisation.
        AU7x5216_InitComplete_Error = 2224378 ' Une erreur est survenue durant la phase d'init complette.
        AU7x5216_PreTest_Error = 2224379 ' Une erreur est survenue durant la phase deu pret test.
        AU7x5216_Test_Error = 2224380 ' Une erreur est survenue durant la phase du test.
        AU7x5216_TestComplete_Error = 2224381 ' Une erreur est survenue durant la phase du testcomplete.
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so only code that sees the object as
    ''' AU7x5216 reaches pioPaths through this property. Init reads SourceFilePath and
    ''' FullPersonalPath from it, so it must hold an instance before Init runs; otherwise the
    ''' NullReferenceException is wrapped as AU7x5216_Init_Error.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' verification que l'application n'est pas en cours
            Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' The checks run in a fixed order and the first non-Ok result is returned as is. A
            ' failed IsValidApplication is therefore reported ahead of IsDialogBoxClosed and
            ' CommonTasks, and none of the later steps, saving settings or showing the explorer,
            ' take place.
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loReadyState

            '' verification que la boite de dialogue n'est pas ouverte
            loReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loReadyState

            '' verification si il y a des boites de lancement rapide
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            '' Ce qui est commun pour toutes les UA a placer ici .. exemple : Verification si l'application n'est pas lancee ..
            loReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' QuickSearchDialogBox returns nothing that is tested, so it cannot stop PreInit. Once
            ' CommonTasks is Ok, SaveParamUser fills pioUserParameters before the explorer is
            ' opened on the Inbox, maximized.
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loReadyState

            '' Enregistrer de la configuration utilisateur
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' afficher l'explorer
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)

            ' taches finales
            My.Component.PreInit.FinalTasks(Resources)
        Catch loWindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' A bare Throw keeps the original stack trace and the ErrorNumber set further down, so
            ' only exceptions of other types receive this phase's number.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch toExcept As Exception
            ' Any other exception becomes the InnerException of a new WindowsApplicationException
            ' tagged AU7x5216_PreInit_Error. It is written to the trace listeners with TraceError
            ' before being thrown.
            Dim loEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), toExcept)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5216_PreInit_Error

            System.Diagnostics.Trace.TraceError("Error : " & loEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw loEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check was Ok and nothing escaped; the base class then decides
        ' the ReadyState returned.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim dialogBoxFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Dim infosFolders As New Client.Plugin.Base.Component.FolderInfos
            infosFolders.SourceFolder = Paths.SourceFilePath
            infosFolders.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' ActiveExplorer returns Nothing when Outlook has no explorer window, and reading
            ' CurrentFolder then throws, which surfaces as AU7x5216_Init_Error. PreInit's
            ' displayExplorer call comes earlier in the phase order.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            ' taches finales
            My.Component.Init.FinalTasks(Resources)
        Catch loWindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch toExcept As Exception
            Dim loEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), toExcept)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5216_Init_Error

            System.Diagnostics.Trace.TraceError("Error : " & loEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw loEx
        Finally
            dialogBoxFolder = Nothing
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Adds no checks of its own; it traces and returns whatever the base InitComplete returns.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch loWindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch toExcept As Exception
            ' The message text is the same as Init's, so AU7x5216_InitComplete_Error is what
            ' identifies this phase in logs.
            Dim loEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), toExcept)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5216_InitComplete_Error

            System.Diagnostics.Trace.TraceError("Error : " & loEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw loEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim dialogBoxFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim loMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Ce qui est commun pour toutes les UA a placer ici .. exemple : Verification si l'application n'est pas lancee ..
            Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loReadyState

            ' verifier l'existence de l'explorateur 
            loReadyState = My.Component.PreTest.hasExplorer(Resources)
            ' CommonTasks is checked first, then hasExplorer. Activate(False) runs only when both
            ' are Ok.
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loReadyState

            ' Activation de l'application
            My.Component.ApplicationManager.Activate(False)

        Catch loWindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch toExcept As Exception
            Dim loEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), toExcept)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5216_PreTest_Error

            System.Diagnostics.Trace.TraceError("Error : " & loEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw loEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is ByRef and is replaced at entry, so any object the caller passed is discarded.
        ' If an exception follows, the caller is left holding this fresh Result with nothing set.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Dim richEdit As IntPtr
        Dim mailEdit As IntPtr
        Dim tabName As String()


        'Lancement du test
        Try
            ' Only element 0 of the semicolon-separated list is used as the window name. Both
            ' handles are fetched before either is tested, and mailEdit's handle is passed as the
            ' parent for the RichEdit20WPT lookup.
            tabName = Me.Resources.GetStringValue("var_dialogboxnames").Split(";"c)
            mailEdit = pioDialogBox.getHwndWindow(tabName(0))
            richEdit = pioDialogBox.getHwndWindow(Me.Resources.GetStringValue("var_tab_name"), "RichEdit20WPT", mailEdit.ToInt32)

            ' Worked cases: a mailEdit of 0 gives score 0 and Html_Response_A, even if richEdit is
            ' also 0. A nonzero mailEdit with richEdit 0 gives score 0 and Html_Response_B. Both
            ' nonzero give score 100 with HtmlWellDone. All three cases end with an Ok ReadyState,
            ' so a wrong answer is reported through result and not through readiness.
            If (mailEdit.ToInt32 = 0) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf (richEdit.ToInt32 = 0) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                ' ToInt32 throws OverflowException for a handle that does not fit in 32 bits; that
                ' case lands in the catch-all and surfaces as AU7x5216_Test_Error.
                result.Message = Me.Resources.HtmlWellDone
            End If
        Catch loWindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch toExcept As Exception
            Dim loEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), toExcept)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5216_Test_Error

            System.Diagnostics.Trace.TraceError("Error : " & loEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw loEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Unlike the other phases, Test does not call its base method; the scoring path ends with
        ' a plain Ok built here.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Ce qui est commun pour toutes les UA a placer ici ..
            Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok CommonTasks returns before RestoreParamUser, so on that path the settings
            ' saved in PreInit are not restored.
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return loReadyState

            ' Restauration de la configuration utilisateur
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            ' taches finales
            My.Component.TestComplete.FinalTasks(Resources)
        Catch loWindowsApplicationException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch toExcept As Exception
            Dim loEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), toExcept)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5216_TestComplete_Error

            System.Diagnostics.Trace.TraceError("Error : " & loEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw loEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached after RestoreParamUser and FinalTasks have both completed; the base TestComplete
        ' supplies the final ReadyState.
        Return MyBase.TestComplete()
    End Function

End Class
