''' <summary>
''' Sets up and scores one Outlook task through the plugin base lifecycle. PreInit checks the
''' environment, saves the user's settings and shows the Inbox. Init copies the resource files and
''' builds a folder with items under the Inbox, and InitComplete opens the item tagged mail-1 and
''' runs a command bar control on it. PreTest checks that this setup is still in place, and Test
''' scores 100 if an open inspector's caption starts with the var_forwardCaption text plus that
''' mail's subject and it holds a mail item, otherwise 0. TestComplete restores the saved settings
''' and closes those inspectors. The phases must run in that order, because later phases rely on the
''' settings saved in PreInit and the folder built in Init.
''' </summary>
Friend Class AU7x4112
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumération des erreurs propres à cette classe"

    ''' <summary>
    ''' Numbers start at 2043800 and each member is one higher than the one before, so Init_Error is
    ''' 2043801 and getForwardMailFromInspector_Error is 2043807. Each number is set on the wrapped
    ''' exception thrown by the method of the same name.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4112_PreInit_Error = 2043800
        AU7x4112_Init_Error
        AU7x4112_InitComplete_Error
        AU7x4112_PreTest_Error
        AU7x4112_Test_Error
        AU7x4112_TestComplete_Error
        AU7x4112_closeAllForwardWindow_Error
        AU7x4112_getForwardMailFromInspector_Error
    End Enum

#End Region

#Region "Variables privées"
    ''' <summary>
    ''' Shared state across phases: QuickSearchDialogBox and SaveParamUser use it in PreInit, and
    ''' RestoreParamUser reads it back in TestComplete.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters = New Tools.UserParameters()
    ''' <summary>
    ''' Creates, finds and reads the folder under the Inbox. Init, InitComplete and PreTest all find
    ''' the folder through it with the same arguments.
    ''' </summary>
    Private pioJalralorManager As Tools.JalralorFolderManager = New Tools.JalralorFolderManager()
    Private pioCommon As Tools.Common = New Tools.Common()
    Private pioDialogBox As Tools.DialogBox = New Tools.DialogBox()
#End Region

#Region "Propriétés"

#Region "Accessible en lecture / écriture"

    ''' <summary>
    ''' Init reads the source and personal paths from it and passes it on to createJalralorItems,
    ''' and InitComplete passes it to emptyTheFolder, so it must be assigned before those phases
    ''' run.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)

            pioPaths = Value

        End Set
    End Property


#End Region

#Region "En lecture seule"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#End Region

#Region "Méthodes"


#Region "Protected"


    ''' <summary>
    ''' Each check returns its non-OK ready state straight from inside the Try, and the Finally
    ''' still unindents the trace. The base PreInit is reached only when every check is OK.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        System.Diagnostics.Trace.Indent()

        Try

            Dim prsReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' The application must be valid before anything else runs. Otherwise the caller gets
            ' that state and no user settings are saved.
            prsReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If (prsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then Return prsReadyState

            prsReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If (prsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then Return prsReadyState

            ' Runs before SaveParamUser, so the parameters it receives in pioUserParameters are
            ' part of what gets saved.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            prsReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            If (prsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then Return prsReadyState

            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with this phase's number and logged before it is
            ' thrown.
            Dim lioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lioException.ErrorNumber = enuExceptionNumber.AU7x4112_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioException.ToString)
            Throw lioException

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")

        End Try

        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Builds the task's data: one source/destination file pair is copied, then the folder is
    ''' created under the Inbox, looked up again, filled with items and shown. Locals are cleared in
    ''' Finally whether or not a step fails.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        System.Diagnostics.Trace.Indent()

        Dim loFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim loFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim loMyFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try
            loFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            loFolderInfos.SourceFolder = Paths.SourceFilePath
            loFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' Only the pair named by File_SourceName_1 and File_DestinationName_1 is added, so
            ' FileCopy gets a list of exactly one file.
            loFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            loFolderInfos.FileInfosList.Add(loFileInfos)

            ' The files are copied before the folder and its items are built.
            ' createJalralorItems receives Paths, so keep this order.
            Client.Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos)

            pioJalralorManager.createJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)

            ' The folder object is fetched again after creation rather than returned by
            ' createJalralorFolder, and the same lookup is repeated in InitComplete and PreTest.
            loMyFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)
            pioJalralorManager.createJalralorItems(loMyFolder, Me.Resources, Paths)
            pioCommon.displayFolder(loMyFolder)

            My.Component.Init.FinalTasks(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim lioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lioException.ErrorNumber = enuExceptionNumber.AU7x4112_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioException.ToString)
            Throw lioException

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")

            loFolderInfos = Nothing
            loFileInfos = Nothing
            loMyFolder = Nothing

        End Try

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Starts by closing any inspector that Test's caption match could find, so leftover windows
    ''' cannot be scored. It then opens mail-1 and runs the first child of the command bar control
    ''' found by that ID on the active explorer.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        System.Diagnostics.Trace.Indent()
        Dim loMyFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim loMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim lfoForwardButton As Microsoft.Office.Core.CommandBarControl = Nothing
        Try

            closeAllForwardWindow()
            loMyFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)
            loMail = pioJalralorManager.getObjectTaggedFromFolder("mail-1", loMyFolder)
            ' Displays mail-1 first, then runs the control and brings the mail's inspector to the
            ' front, maximized.
            loMail.Display()


            Dim lfoReadButton As Microsoft.Office.Core.CommandBarPopup = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(Type.Missing, 31289)
            ' Command bar collections are 1-based, so Controls(1) is the popup's first entry.
            lfoForwardButton = lfoReadButton.Controls(1)

            lfoForwardButton.Execute()
            loMail.GetInspector.Activate()
            loMail.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

            ' Runs last, after the mail has been displayed and the control executed, and takes the
            ' same Resources and Paths used in Init.
            pioCommon.emptyTheFolder(Resources, Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim lioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lioException.ErrorNumber = enuExceptionNumber.AU7x4112_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioException.ToString)
            Throw lioException

        Finally
            loMyFolder = Nothing
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Rechecks the environment in a fixed order. The mail-1 lookup in inspectors happens only
    ''' after the folder exists, has the expected item count and holds mail-1.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        System.Diagnostics.Trace.Indent()

        Dim loMyFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim loMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Try

            Dim prsReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            prsReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (prsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then Return prsReadyState

            prsReadyState = My.Component.PreTest.hasExplorer(Resources)
            If (prsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then Return prsReadyState

            My.Component.ApplicationManager.Activate()


            loMyFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Me.Resources)
            prsReadyState = My.Component.PreTest.JalralorFolderExists(loMyFolder, Me.Resources)
            If (prsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then Return prsReadyState

            prsReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(loMyFolder, Me.Resources)
            If (prsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then Return prsReadyState

            prsReadyState = My.Component.PreTest.hasCorrectItemInFolder("mail-1", loMyFolder, Me.Resources, True)
            If (prsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then Return prsReadyState

            ' Reads mail-1 from an open inspector rather than from the folder. isObjectOpened then
            ' decides whether the window is still open before it is maximized.
            loMail = pioCommon.getObjectTaggedFromInspector("mail-1", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)

            prsReadyState = My.Component.PreTest.isObjectOpened(loMail, Resources)
            If (prsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then Return prsReadyState

            loMail.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

        Catch ex As Common.Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim lioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lioException.ErrorNumber = enuExceptionNumber.AU7x4112_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioException.ToString)
            Throw lioException

        Finally
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")

        End Try

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' The caller's result is replaced with a new object before the Try, so it is fresh even if a
    ''' later step throws. A missing match is a scored outcome, not an error, so both branches
    ''' return OK.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        System.Diagnostics.Trace.Indent()

        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        Dim loMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim loForwardMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Try

            loMail = pioCommon.getObjectTaggedFromInspector("mail-1", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            ' Matches on the subject of the mail actually opened, unlike closeAllForwardWindow,
            ' which uses the subject from the mail-1_property_subject resource.
            loForwardMail = getForwardMailFromInspector(loMail.Subject)

            ' With no matching inspector the score is 0 and the Html_Response_A message is
            ' returned.
            If (loForwardMail Is Nothing) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' On a match the matching inspector is brought to the front and the score is 100.
            loForwardMail.GetInspector.Activate()
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim lioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lioException.ErrorNumber = enuExceptionNumber.AU7x4112_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioException.ToString)
            Throw lioException

        Finally
            loMail = Nothing
            loForwardMail = Nothing
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function

    ''' <summary>
    ''' All cleanup is skipped when the ProgID does not resolve to a type, and the base TestComplete
    ''' is then returned directly.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        System.Diagnostics.Trace.Indent()

        Try
            Dim loType As Type = Tools.ProgIdType.Get("Outlook.Application.12")

            If Not loType Is Nothing Then

                Dim prsReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                prsReadyState = My.Component.TestComplete.CommonTasks(Resources)
                If (prsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then Return prsReadyState

                ' Restores the settings captured in PreInit before closing the matching windows.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                closeAllForwardWindow()

                My.Component.TestComplete.FinalTasks(Resources)

            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim lioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lioException.ErrorNumber = enuExceptionNumber.AU7x4112_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioException.ToString)
            Throw lioException

        Finally

            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Private"

    ''' <summary>
    ''' Walks the Inspectors collection from the last index down to 1, because closing an inspector
    ''' removes it and shifts later items. With 3 inspectors, closing item 3 leaves items 1 and 2 at
    ''' the same indices still to be visited.
    ''' </summary>
    Public Sub closeAllForwardWindow()

        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".closeAllForwardWindow")
        System.Diagnostics.Trace.Indent()

        Dim loInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Try

            For iInsp As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                loInspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInsp)

                ' Comparison ignores case: both the caption and the text built from
                ' var_forwardCaption, a space and the mail-1 subject resource are lowercased
                ' before StartsWith.
                If loInspector.Caption.ToLower.StartsWith(Resources.GetStringValue("var_forwardCaption").ToLower() & " " & Resources.GetStringValue("mail-1_property_subject").ToLower()) Then
                    ' olDiscard closes the window without saving its contents.
                    loInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                End If

            Next

        Catch ex As Common.Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim lioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du closeAllForwardWindow de la classe : " & Me.GetType.ToString, ex)
            lioException.ErrorNumber = enuExceptionNumber.AU7x4112_closeAllForwardWindow_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioException.ToString)
            Throw lioException

        Finally
            loInspector = Nothing
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".closeAllForwardWindow")
        End Try


    End Sub

    ''' <summary>
    ''' Returns the current item of the first inspector whose lowercased caption starts with the
    ''' var_forwardCaption text, a space and the given subject, and whose item is a mail item. The
    ''' Finally still runs on that early return, and Nothing is returned when no inspector matches.
    ''' </summary>
    Private Function getForwardMailFromInspector(ByVal sSubject As String) As Object

        System.Diagnostics.Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".getForwardMailFromInspector")
        System.Diagnostics.Trace.Indent()

        Dim loInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Try

            For Each loInspector In My.Component.ApplicationManager.Application.Inspectors

                ' AndAlso skips the type check when the caption does not match, and an inspector
                ' with a matching caption but a non-mail item is passed over.
                If loInspector.Caption.ToLower.StartsWith(Resources.GetStringValue("var_forwardCaption").ToLower() & " " & sSubject.ToLower()) AndAlso TypeOf (loInspector.CurrentItem) Is Microsoft.Office.Interop.Outlook.MailItem Then
                    Return loInspector.CurrentItem
                End If

            Next

        Catch ex As Common.Exceptions.WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim lioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getForwardMailFromInspector de la classe : " & Me.GetType.ToString, ex)
            lioException.ErrorNumber = enuExceptionNumber.AU7x4112_getForwardMailFromInspector_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioException.ToString)
            Throw lioException

        Finally
            loInspector = Nothing
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString & ".getForwardMailFromInspector")
        End Try

        Return Nothing

    End Function

#End Region

#End Region


End Class
