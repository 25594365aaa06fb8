' Runs one Outlook 2010 exercise through six phases that the host calls in order: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the application and open dialog
' boxes, captures and saves the user's Outlook settings in pioUserParameters, and then shows the
' Inbox. TestComplete hands that same object back to restore those settings, so it must live
' across the whole sequence. Test scores the exercise by looking for two windows by title. Each
' phase starts a trace, does its work in a Try, rethrows managed exceptions unchanged, wraps any
' other exception with its own error number, ends the trace and then defers to the base class.
Option Explicit On

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools


Friend Class AU7x5214
    Inherits AssignedUnitModel

#Region "Declaration"

    ''' <summary>
    ''' One error number per phase, running from 2224364 for PreInit to 2224369 for TestComplete.
    ''' Each phase's catch block puts its own number on the wrapper it builds, so the number shows
    ''' which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x5214_PreInit_Error = 2224364
        AU7x5214_Init_Error = 2224365
        AU7x5214_InitComplete_Error = 2224366
        AU7x5214_PreTest_Error = 2224367
        AU7x5214_Test_Error = 2224368
        AU7x5214_TestComplete_Error = 2224369
    End Enum

    ''' <summary>
    ''' Shared between phases: PreInit passes it to QuickSearchDialogBox and SaveParamUser, and
    ''' TestComplete passes the same instance to RestoreParamUser. Replacing it between those phases
    ''' would break the link between what was saved and what is restored.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' PreInit uses this to open the Inbox explorer, and Init uses it to display the active
    ''' explorer's current folder.
    ''' </summary>
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' Test uses this to look up window handles by title; a zero handle means no such window was
    ''' found.
    ''' </summary>
    Private pioDialogBox As New Tools.DialogBox
#End Region


#Region " Properties "


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Wraps the base class's pioPaths field. Init reads SourceFilePath and FullPersonalPath from
    ''' it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Events"

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim reason As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try



            'etape 1 : checker conditions activation de l'unité
            reason = My.Component.PreInit.IsValidApplication(Resources)
            ' Each check returns a ReadyState, and the first one that is not Ok goes straight back
            ' to the host. The later steps, including saving the user parameters, then do not run,
            ' and the base PreInit is not called.
            If reason.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return reason
            End If
            '' Etape 2 : interdire tout autre unite : DialogBoxClosed
            reason = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (reason.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return reason
            End If
            '' Etape 3 :Sauvegarde  Params office User

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            ' This runs after QuickSearchDialogBox has received pioUserParameters and before
            ' SaveParamUser writes that object, so the settings are captured before they are
            ' stored.
            reason = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            If (reason.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return reason
            End If


            'Etape 4 : sauvegarde Paramétre dans le Fichier INI
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Opens the default Inbox folder in a maximized explorer. It is reached only when
            ' every check above returned Ok.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, Resources)


            'Etape 5 : UnLoading Component
            My.Component.PreInit.FinalTasks(Resources)



        Catch myEx As WindowsApplicationException
            'récupération des erreurs de type erreur gérée
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original exception and its stack trace, so an error already
            ' numbered by a lower layer reaches the host unchanged.
            Throw
        Catch ex As Exception
            'récupération des erreurs systèmes
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Any unexpected exception is wrapped as the inner exception of a
            ' WindowsApplicationException that carries this phase's number. The host therefore
            ' sees only one exception type.
            myEx.ErrorNumber = enuExceptionNumber.AU7x5214_PreInit_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded; the base class then supplies the final ready
        ' state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim reason As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Dim srcFiles As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
            Dim directories As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            'etape 1 : créer l'arborescence de fichiers coté client selon le repertoire utilisateur
            directories.SourceFolder = Paths.SourceFilePath
            ' The destination depends on Resources, so it follows the current user's personal
            ' path, while the source comes from the fixed source path.
            directories.DestinationFolder = Paths.FullPersonalPath(Resources)

            'ouvrir la boite de réception
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            'Etape 2
            My.Component.Init.FinalTasks(Resources)

        Catch myEx As WindowsApplicationException
            'récupération des erreurs de type erreur gérée
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            'récupération des erreurs systèmes
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x5214_Init_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myEx
        Finally
            'libération des ressources
            folder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' The Try block is empty, so this phase only traces and then returns the base InitComplete
        ' result.
        Try

        Catch myEx As WindowsApplicationException
            'récupération des erreurs de type erreur gérée
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            'récupération des erreurs systèmes
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x5214_InitComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim reason As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim srcMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'CheckPreTest : IF Nothing, RAZ
            reason = My.Component.PreTest.CommonTasks(Resources)

            ' A state that is not Ok from either check is returned at once.
            ' ApplicationManager.Activate is then skipped, and so is the base PreTest.
            If Not reason.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return reason
            End If
            reason = My.Component.PreTest.hasExplorer(Resources)
            If Not reason.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return reason
            End If

            ' Runs only after both CommonTasks and hasExplorer returned Ok.
            My.Component.ApplicationManager.Activate(False)

        Catch myEx As WindowsApplicationException
            'récupération des erreurs de type erreur gérée
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            'récupération des erreurs systèmes
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x5214_PreTest_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim hwnd As IntPtr
        Dim hwnde As IntPtr
        Dim words() As String
        Dim Reason As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced with a new Result before anything else, so whatever the caller passed
        ' in is discarded, even if a later step throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' The resource holds several dialog names separated by semicolons, and only the first
            ' entry is looked up.
            words = Resources.GetStringValue("var_dialogboxnames").Split(CChar(";"))

            'ou validation de l'affichage de la fautre du dl_word dans le container
            hwnd = pioDialogBox.getHwndWindow(words(0))

            'validation de l'affichage de la fautre du dl_word dans le container
            hwnde = pioDialogBox.getHwndWindow(Resources.GetStringValue("var_dlgSentItems_Name"))

            ' A zero handle means no window with the first sent-items title was found, so the
            ' second title is tried. For example, if only the var_dlgSentItems_Name1 window is
            ' open, hwnde takes its handle and the test can still pass.
            If hwnde.ToInt32 = 0 Then

                hwnde = pioDialogBox.getHwndWindow(Resources.GetStringValue("var_dlgSentItems_Name1"))

            End If


            ' Both windows must be found to pass. With hwnd non-zero but hwnde still zero after
            ' both lookups, Score is 0 and the Html_Response_A message is set. The state is still
            ' Ok because a fail is reported through result, not through the ready state.
            If hwnd.ToInt32 = 0 Or hwnde.ToInt32 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score when both handles are non-zero.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch myEx As WindowsApplicationException
            'récupération des erreurs de type erreur gérée
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            'récupération des erreurs systèmes
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x5214_Test_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Returns the same Ok state as the failing branch, so only result tells a pass from a
        ' fail.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim reason As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'CheckTestComplete : IF Nothing, RAZ
            reason = My.Component.TestComplete.CommonTasks(Resources)

            ' When CommonTasks is not Ok, the state is returned before RestoreParamUser runs. In
            ' that case the user's settings saved in PreInit are not restored.
            If Not reason.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return reason
            End If

            ' Hands the pioUserParameters filled during PreInit back for restoring, before
            ' FinalTasks does its final work.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)


            'CleanTestComplete: suppression des fichiers de traces
            My.Component.TestComplete.FinalTasks(Resources)

        Catch myEx As WindowsApplicationException
            'récupération des erreurs de type erreur gérée
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            'récupération des erreurs systèmes
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x5214_TestComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

End Class
