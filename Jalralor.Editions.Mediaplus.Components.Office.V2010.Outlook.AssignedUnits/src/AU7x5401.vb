' Runs one Outlook exercise through the plugin's five-phase lifecycle. PreInit checks the
' environment and saves the user's settings. Init builds a practice folder under the Inbox and
' clears leftovers. InitComplete opens that folder, Test scores where the item tagged "mail-3"
' ended up, and TestComplete removes the practice material and puts the saved settings back. The
' phases share the instance fields, above all pioUserParameters, which PreInit fills and
' TestComplete writes back. Other exceptions are wrapped in a WindowsApplicationException that
' carries the phase's error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook
Imports Microsoft.Office.Interop.Outlook

Friend Class AU7x5401
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled during PreInit and read back in TestComplete, so both phases must run on the same
    ''' instance for the user's settings to be restored.
    ''' </summary>
    Private pioUserParameters As UserParameters = New UserParameters()
    ''' <summary>
    ''' Creates, finds and deletes the practice folder and its items; Init, Test and TestComplete
    ''' all go through it.
    ''' </summary>
    Private pioJalralorManager As JalralorFolderManager = New JalralorFolderManager()
    Private pioCommon As Tools.Common = New Tools.Common()
    Private pioDialogBox As DialogBox = New DialogBox()

    ''' <summary>
    ''' One error number per phase, counting up from the first: PreInit is 2224490, Init 2224491,
    ''' and so on up to TestComplete at 2224495.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5401_PreInit_Error = 2224490
        AU7x5401_Init_Error = enuExceptionNumber.AU7x5401_PreInit_Error + 1
        AU7x5401_InitComplete_Error = enuExceptionNumber.AU7x5401_Init_Error + 1
        AU7x5401_PreTest_Error = enuExceptionNumber.AU7x5401_InitComplete_Error + 1
        AU7x5401_Test_Error = enuExceptionNumber.AU7x5401_PreTest_Error + 1
        AU7x5401_TestComplete_Error = enuExceptionNumber.AU7x5401_Test_Error + 1
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Backed by pioPaths; Init reads the source path and the personal destination path from it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Each check returns its ReadyState straight away when it is not Ok, so later steps, including
    ''' saving the user parameters, are skipped.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim pioReturn As AssignedUnit.ReadyState

            pioReturn = My.Component.PreInit.IsValidApplication(Me.Resources)
            If pioReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            pioReturn = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If pioReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            ' Runs before SaveParamUser, which is handed the same pioUserParameters object.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Me.Resources)

            pioReturn = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If pioReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            ' Saves the user's settings into pioUserParameters so that TestComplete can restore
            ' them.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            ' Leaves an explorer on the Inbox, maximized, for the phases that follow.
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Me.Resources)
            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch cmaE As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as it is, so its error number and stack
            ' are kept.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch cmaEx As System.Exception
            ' Any other failure is wrapped with the PreInit error number, and the original
            ' exception is kept as the inner one.
            Dim cmaE As WindowsApplicationException
            cmaE = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), cmaEx)
            cmaE.ErrorNumber = enuExceptionNumber.AU7x5401_PreInit_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", cmaE.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw cmaE
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when every check passed, so the base class has the final say on the
        ' ReadyState.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Builds the practice folder from the resources and paths, then removes leftovers from earlier
    ''' runs before giving the folder its final name.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim pioFolDest As MAPIFolder = Nothing 'Dossier de destination
        Dim pioMapFol As MAPIFolder = Nothing 'Dossier parcouru
        Dim pioFichier As FileInfos
        Dim pioFolInfos As FolderInfos
        Dim piosFolder As FolderInfos
        Dim pio_fsOutlook As MAPIFolder = Nothing 'Dossier parcouru
        Dim pioMessage As MailItem = Nothing 'message manipulé

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            ' Holds the source and destination paths.
            piosFolder = New FolderInfos()
            piosFolder.SourceFolder = Me.Paths.SourceFilePath
            piosFolder.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)
            ' The folder is created under the Inbox, fetched back, and then filled with the items
            ' named by the resources and Paths.
            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)
            pioFolDest = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Me.Resources)
            pioJalralorManager.createJalralorItems(pioFolDest, Me.Resources, Me.Paths)

            ' Restricts Deleted Items to mail whose sender name matches this fixed value.
            Dim strFilter = "[SenderName] = 'Paul MARTIN'"

            Dim fsOutlook = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            Dim listMail = fsOutlook.Items.Restrict(strFilter)

            ' Walks backwards from Count down to 1 because Outlook collections are 1-based and
            ' deleting shifts the later indices; counting down keeps the unvisited indices valid.
            For pioIdx As Integer = listMail.Count To 1 Step -1
                Dim pioItem As Object = listMail.Item(pioIdx)
                Try
                    ' A late-bound Delete works on any item type in the restricted list. A failure
                    ' on one item is swallowed so the sweep goes on with the rest.
                    pioItem.GetType().InvokeMember("Delete", System.Reflection.BindingFlags.InvokeMethod, Nothing, pioItem, New Object() {})

                Catch ex As System.Exception

                End Try
            Next

            ' Deletes the first item of the new folder, which moves it to Deleted Items; this
            ' throws if the folder is empty.
            pioMessage = pioFolDest.Items(1)
            pioMessage.Delete()

            ' Any Inbox subfolder whose name matches var_foldername, ignoring case, is deleted
            ' before the new folder is renamed to that name below.
            For Each pioMapFol In My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox).Folders
                If pioMapFol.Name.ToLower() = Me.Resources.GetStringValue("var_foldername").ToLower() Then
                    pioJalralorManager.deleteJalralorItem(pioMapFol, Me.Resources)
                End If
            Next

            ' InitComplete, PreTest, Test and TestComplete all find the folder by this name, so it
            ' must match the resource exactly.
            pioFolDest.Name = Me.Resources.GetStringValue("var_foldername")

            ' Clears the move-folder MRU list. The Using block disposes the registry key even if
            ' the delete throws; TestComplete later writes the saved values back from
            ' pioUserParameters.
            Using pioMruKey As Microsoft.Win32.RegistryKey = pioCommon.getMruRegKey()
                pioCommon.deleteMruValues(pioMruKey, Tools.Common.eMruType.moveFolderMRU)
            End Using
            ' The new mail is created in Outlook's default location and then moved into the
            ' practice folder.
            pioMessage = CType(My.Component.ApplicationManager.Application.CreateItem(OlItemType.olMailItem), MailItem)
            ' The JALRALOR user property marks this item so the loop below can find it in Deleted
            ' Items.
            pioMessage.UserProperties.Add("JALRALOR", OlUserPropertyType.olText)
            pioMessage.Move(pioFolDest)

            ' Deletes the first item now in the practice folder, which sends it to Deleted Items
            ' where the sweep below can reach it.
            CType(pioFolDest.Items(1), MailItem).Delete()

            pio_fsOutlook = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)

            ' Deleting from Deleted Items removes an item for good, and only mail items carrying
            ' the JALRALOR property are touched.
            For pioIdx As Integer = pio_fsOutlook.Items.Count To 1 Step -1
                Dim pioItems As Object = pio_fsOutlook.Items.Item(pioIdx)
                If TypeOf pioItems Is MailItem Then
                    pioMessage = CType(pioItems, MailItem)
                    If Not pioMessage.UserProperties.Item("JALRALOR") Is Nothing Then
                        pioMessage.Delete()
                    End If
                End If
            Next

            ' Runs after the practice folder has been emptied of the tagged mail and renamed.
            pioJalralorManager.deleteAllJalralorFolders(Me.Resources)
            ' Shows the explorer's current folder through the shared helper before the common
            ' final tasks run.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks(Me.Resources)


        Catch cmaE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch cmaEx As System.Exception
            Dim cmaE As WindowsApplicationException
            cmaE = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), cmaEx)
            cmaE.ErrorNumber = enuExceptionNumber.AU7x5401_Init_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", cmaE.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw cmaE
        Finally
            piosFolder = Nothing
            pioFichier = Nothing
            pioFolInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Brings the renamed practice folder into view in the active explorer so the user starts
    ''' there.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim pioFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            ' The folder is looked up by its resource name among the Inbox subfolders, as in every
            ' later phase.
            pioFolder = pioCommon.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), Me.Resources.GetStringValue("var_foldername"))

            My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(pioFolder)

        Catch cmaE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch cmaEx As System.Exception
            Dim cmaE As WindowsApplicationException
            cmaE = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), cmaEx)
            cmaE.ErrorNumber = enuExceptionNumber.AU7x5401_InitComplete_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", cmaE.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw cmaE
        Finally
            pioFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Checks run in order, and the first one that is not Ok ends the phase with its ReadyState.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim pioFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim pioReturn As AssignedUnit.ReadyState

            pioReturn = My.Component.PreTest.CommonTasks(Me.Resources)
            If pioReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            pioReturn = My.Component.PreTest.hasExplorer(Me.Resources)
            If pioReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            ' Activates Outlook before the folder check, passing False.
            My.Component.ApplicationManager.Activate(False)

            pioFolder = pioCommon.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), Me.Resources.GetStringValue("var_foldername"))

            ' Hands the lookup result, which may be Nothing, to the shared check, and lets that
            ' check decide whether the practice folder is usable.
            pioReturn = My.Component.PreTest.JalralorFolderExists(pioFolder, Me.Resources)
            If pioReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If


        Catch cmaE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch cmaEx As System.Exception
            Dim cmaE As WindowsApplicationException
            cmaE = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), cmaEx)
            cmaE.ErrorNumber = enuExceptionNumber.AU7x5401_PreTest_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", cmaE.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw cmaE
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores by where the item tagged "mail-3" is found: in Deleted Items, in the practice folder,
    ''' or in both.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim pio_fsOutlook As MAPIFolder = Nothing 'Dossier parcouru
        Dim pioFolderDestination As MAPIFolder = Nothing
        Dim pioMessage As MailItem = Nothing 'message manipulé
        Dim pioMessage2 As MailItem = Nothing 'message manipulé

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' A fresh Result replaces whatever the caller passed in through the ByRef argument.
        result = New AssignedUnit.Result()

        Try

            pio_fsOutlook = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            pioFolderDestination = pioCommon.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), Me.Resources.GetStringValue("var_foldername"))

            ' The same tag is searched in two folders: first Deleted Items, then the practice
            ' folder.
            pioMessage = pioJalralorManager.getObjectTaggedFromFolder("mail-3", pio_fsOutlook)
            pioMessage2 = pioJalralorManager.getObjectTaggedFromFolder("mail-3", pioFolderDestination)

            ' Not binds only to the first Is test. The score is 0 if the tagged mail is still in
            ' Deleted Items or is missing from the practice folder. It is 100 only when it is
            ' absent from Deleted Items and present in the practice folder.
            If Not pioMessage Is Nothing Or pioMessage2 Is Nothing Then
                result.Score = 0

                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                ' Both outcomes return Ok; the pass or fail lives only in result.Score and
                ' result.Message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch cmaE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch cmaEx As System.Exception
            Dim cmaE As WindowsApplicationException
            cmaE = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString()), cmaEx)
            cmaE.ErrorNumber = enuExceptionNumber.AU7x5401_Test_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", cmaE.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw cmaE
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

        Return New AssignedUnit.ReadyState((AssignedUnit.ReadyState.EnuReadyState.Ok))

    End Function

    ''' <summary>
    ''' Cleans up in a fixed order: common tasks, restoring the user's settings, removing the tagged
    ''' mail from both folders, removing the practice folder, then writing back the MRU registry
    ''' values.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim pio_fsOutlook As MAPIFolder = Nothing 'Dossier parcouru
        Dim pioFolderDestination As MAPIFolder = Nothing
        Dim pioMessage As MailItem = Nothing 'message manipulé
        Dim pioMessage2 As MailItem = Nothing 'message manipulé
        Dim pioRegKey As Microsoft.Win32.RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim pioReturn As AssignedUnit.ReadyState

            ' If the common tasks do not report Ok, the phase returns at once, and neither the
            ' user parameters nor the MRU values are restored.
            pioReturn = My.Component.TestComplete.CommonTasks(Me.Resources)
            If pioReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return pioReturn
            End If

            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Me.Resources)

            pio_fsOutlook = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            ' The tagged mail in Deleted Items is deleted from there directly, which removes it
            ' for good.
            pioMessage = pioJalralorManager.getObjectTaggedFromFolder("mail-3", pio_fsOutlook)

            If Not pioMessage Is Nothing Then
                ' Any open inspector on the item is closed with changes discarded before the item
                ' is deleted.
                If pioCommon.isInspectorOpened(pioMessage.GetInspector) Then
                    pioMessage.GetInspector.Close(OlInspectorClose.olDiscard)
                End If
                pioMessage.Delete()
            End If

            ' The practice folder may already be gone, so each step that uses it checks for
            ' Nothing first.
            pioFolderDestination = pioCommon.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), Me.Resources.GetStringValue("var_foldername"))
            If Not pioFolderDestination Is Nothing Then
                pioMessage2 = pioJalralorManager.getObjectTaggedFromFolder("mail-3", pioFolderDestination)
                If Not pioMessage2 Is Nothing Then
                    If pioCommon.isInspectorOpened(pioMessage2.GetInspector) Then
                        pioMessage2.GetInspector.Close(OlInspectorClose.olDiscard)
                    End If
                    pioJalralorManager.deleteJalralorItem(pioMessage2, Me.Resources)
                End If
            End If

            ' The folder is deleted only after its tagged item has been handled through the
            ' manager.
            If Not pioFolderDestination Is Nothing Then
                pioJalralorManager.deleteJalralorItem(pioFolderDestination, Me.Resources)
            End If

            ' Writes the MRU values saved in pioUserParameters back under the key that Init
            ' cleared, and closes the key when one was returned.
            pioRegKey = pioCommon.getMruRegKey()
            pioCommon.restoreMruValues(pioRegKey, pioUserParameters)
            If Not pioRegKey Is Nothing Then
                pioRegKey.Close()
            End If

            My.Component.TestComplete.FinalTasks(Me.Resources)

        Catch cmaE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch cmaEx As System.Exception
            Dim cmaE As WindowsApplicationException
            cmaE = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), cmaEx)
            cmaE.ErrorNumber = enuExceptionNumber.AU7x5401_TestComplete_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", cmaE.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw cmaE
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

End Class
