' Defines one Outlook exercise step that the host drives through six overridden phases in a fixed
' order: PreInit, Init, InitComplete, PreTest, Test and TestComplete. State passes between phases
' through fields: user parameters saved in PreInit are restored in TestComplete, the draft's
' EntryID stored in InitComplete is used for cleanup in TestComplete, and the window handle
' captured in InitComplete is checked in PreTest. Each phase either returns a non-Ok ReadyState
' early or ends by calling the base phase or returning Ok. Failures leave as
' WindowsApplicationException, which carries the phase's error number when it wraps an unexpected
' exception.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop.Outlook

''' <summary>
''' One step of the exercise, run through the phases PreInit, Init, InitComplete, PreTest, Test
''' and TestComplete. The draft it creates is found again through its "JALRALOR" tag while its
''' window is open, and through sEntryId after that window is closed.
''' </summary>
Friend Class AU7x5104
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete, so
    ''' the same instance must live across all phases.
    ''' </summary>
    Private pioUserParameters As New UserParameters()
    Private pioJalralorManager As New JalralorFolderManager()
    Private pioCommon As New Tools.Common()
    ''' <summary>
    ''' Starts empty and receives the saved draft's EntryID in InitComplete; TestComplete uses it to
    ''' find the draft once its window has been closed.
    ''' </summary>
    Private sEntryId As String = ""
    Private pioDialogBox As New DialogBox()
    ''' <summary>
    ''' Set in InitComplete after the draft window is shown, then compared in PreTest by
    ''' isActiveWindow; it holds the process's main window handle, not the inspector's.
    ''' </summary>
    Private hwndTopMost As IntPtr

    ''' <summary>
    ''' One number per phase, in phase order. Each is set only on exceptions that the matching phase
    ''' wraps, so a logged number identifies the failing phase.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        AU7x5104_PreInit_Error = 2224158
        AU7x5104_Init_Error = 2224159
        AU7x5104_InitComplete_Error = 2224160
        AU7x5104_PreTest_Error = 2224161
        AU7x5104_Test_Error = 2224162
        AU7x5104_TestComplete_Error = 2224163


    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Exposes the pioPaths field under a typed name; Init reads SourceFilePath and
    ''' FullPersonalPath through it.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Checks run in sequence, and the first non-Ok state is returned unchanged, so later steps
    ''' such as SaveParamUser do not run when the Outlook version is wrong or a dialog is still
    ''' open.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            Dim prioReadyState As AssignedUnit.ReadyState

            'OOM Outlook, version du composant Office
            '-----------------------------------------
            prioReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If prioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return (prioReadyState)

            End If


            prioReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If prioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return (prioReadyState)

            End If

            'Recherche rapide
            '-----------------
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            'Taches communes a l'unité assignée
            '-----------------------------------
            prioReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            If prioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return (prioReadyState)

            End If

            ' Captures the user's settings after the common tasks pass and before the explorer is
            ' changed; TestComplete relies on this snapshot to restore them.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Opens the Inbox in a maximized explorer so that Init finds an ActiveExplorer to read
            ' its current folder from.
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)

        Catch Ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch Ex As Exception

            ' Any other exception is wrapped with the PreInit error number, logged, and then
            ' thrown, so callers only ever see WindowsApplicationException.
            Dim pioEx As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType().ToString()), Ex)
            pioEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5104_PreInit_Error)
            Trace.TraceError(String.Format("Error : {0}", pioEx.ToString()))

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw pioEx

        End Try


        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()

    End Function


    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            Dim pioCopyFolder As New Client.Plugin.Base.Component.FolderInfos
            pioCopyFolder.SourceFolder = Me.Paths.SourceFilePath
            pioCopyFolder.DestinationFolder = Me.Paths.FullPersonalPath(Resources)

            ' Depends on the explorer opened in PreInit; ActiveExplorer must not be Nothing at
            ' this point.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)


            My.Component.Init.FinalTasks(Resources)


        Catch Ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch Ex As Exception
            Dim pioEx As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType().ToString()), Ex)
            pioEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5104_Init_Error)
            Trace.TraceError(String.Format("Error : {0}", pioEx.ToString()))

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw pioEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Creates the draft the user will work on and leaves it open and maximized; it is the only
    ''' phase that sets sEntryId and hwndTopMost.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Dim prioMailStub As MailItem = Nothing

        Try
            prioMailStub = My.Component.ApplicationManager.Application.CreateItem(OlItemType.olMailItem)
            prioMailStub.Body = Resources.GetStringValue("mail-A_body")
            ' This user property is the tag that getObjectTaggedFromInspector searches for;
            ' the name must match the "JALRALOR" used in PreTest, Test and TestComplete.
            prioMailStub.UserProperties.Add("JALRALOR", OlUserPropertyType.olText)
            ' An Outlook item gets its EntryID only after it has been saved, so Save must come
            ' before EntryID is read.
            prioMailStub.Save()
            sEntryId = prioMailStub.EntryID

            'Affichage de l'email avec sauvegarde de son entryID
            'Permet pendant la vérification de retrouver l'email parmi tous les mails des dossier outlook
            '--------------------------------------------------------------------------------------------
            prioMailStub.Display()
            ' The inspector is activated before it is maximized so that the main window handle
            ' captured next reflects the draft window brought forward.
            prioMailStub.GetInspector.Activate()
            prioMailStub.GetInspector.WindowState = OlWindowState.olMaximized

            hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch Ex As Exception
            Dim pioEx As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType().ToString()), Ex)
            pioEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5104_InitComplete_Error)
            Trace.TraceError(String.Format("Error : {0}", pioEx.ToString()))

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw pioEx

        End Try


        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks that the environment is still usable before grading: common tasks, an open explorer,
    ''' the tagged draft still open, and the window from InitComplete still in front. The first
    ''' failing check's state is returned to the caller.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioFolder As MAPIFolder = Nothing
        Dim pioJalralorMailStub As MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

            'Taches communes a l'unité assignée
            '-----------------------------------
            Dim prioReadyState As AssignedUnit.ReadyState

            prioReadyState = My.Component.PreTest.CommonTasks(Resources)

            If prioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return prioReadyState

            End If

            prioReadyState = My.Component.PreTest.hasExplorer(Resources)

            If prioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return prioReadyState

            End If

            'Ramene l'application au premier plan
            '------------------------------------
            My.Component.ApplicationManager.Activate(False)

            pioJalralorMailStub = pioCommon.getObjectTaggedFromInspector("JALRALOR", OlItemType.olMailItem)

            prioReadyState = My.Component.PreTest.isObjectOpened(pioJalralorMailStub, Resources)

            If prioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return prioReadyState

            End If


            prioReadyState = My.Component.PreTest.isActiveWindow(Me.hwndTopMost, Resources)

            If prioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return prioReadyState

            End If

            'Ramener au premier plan
            '-----------------------
            pioJalralorMailStub.GetInspector.WindowState = OlWindowState.olMaximized

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch Ex As Exception
            Dim pioEx As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré-test de la classe : {0}", Me.GetType().ToString()), Ex)
            pioEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5104_PreTest_Error)
            Trace.TraceError(String.Format("Error : {0}", pioEx.ToString()))

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw pioEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the draft. The score goes into result, while the returned ReadyState stays Ok even
    ''' for a score of 0; only exceptions mark the phase itself as failed.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioJalralorMailStub As MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            pioJalralorMailStub = pioCommon.getObjectTaggedFromInspector("JALRALOR", OlItemType.olMailItem)
            ' Saves what the user typed into the open draft before its fields are read, so the
            ' stored item that TestComplete deletes matches what was graded.
            pioJalralorMailStub.Save()

            ' Or evaluates both sides: an empty Subject or an empty To gives score 0 with response
            ' A, and the recipient is not compared.
            If pioJalralorMailStub.Subject = "" Or pioJalralorMailStub.To = "" Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            If pioJalralorMailStub.To.ToLower() <> Resources.GetStringValue("mail-A_to").ToLower() Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch Ex As Exception

            Dim pioEx As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du test de la classe : {0}", Me.GetType().ToString()), Ex)
            pioEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5104_Test_Error)
            Trace.TraceError(String.Format("Error : {0}", pioEx.ToString()))

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw pioEx


        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up after grading. It restores the user's parameters, closes the tagged draft window,
    ''' and then deletes the saved draft found by its EntryID. Each Nothing check lets cleanup go on
    ''' when the window or item is no longer present.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioFolder As MAPIFolder = Nothing
        Dim pioJalralorMailStub As MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            'Taches communes a l'unité assignée
            '-----------------------------------
            Dim prioReadyState As AssignedUnit.ReadyState

            prioReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If prioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return prioReadyState

            End If

            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            pioJalralorMailStub = pioCommon.getObjectTaggedFromInspector("JALRALOR", OlItemType.olMailItem)

            If pioJalralorMailStub IsNot Nothing Then
                ' olDiscard closes the inspector without saving further changes and without
                ' prompting, so the item in Drafts stays as Test last saved it.
                pioJalralorMailStub.Close(OlInspectorClose.olDiscard)
            End If

            ' The window is closed by now, so the tag lookup through an inspector no longer
            ' applies. The draft is fetched from the default Drafts folder's store by the EntryID
            ' kept since InitComplete.
            pioJalralorMailStub = pioCommon.getItemFromId(sEntryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDrafts).StoreID)

            If pioJalralorMailStub IsNot Nothing Then
                pioJalralorManager.deleteJalralorItem(pioJalralorMailStub, Resources)
            End If

            ' Runs only if the common tasks returned Ok, after the draft cleanup is done.
            My.Component.TestComplete.FinalTasks(Resources)

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch Ex As Exception

            Dim pioEx As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du testcomplete de la classe : {0}", Me.GetType().ToString()), Ex)
            pioEx.ErrorNumber = CInt(enuExceptionNumber.AU7x5104_TestComplete_Error)
            Trace.TraceError(String.Format("Error : {0}", pioEx.ToString()))

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw pioEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function


End Class
