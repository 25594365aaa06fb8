' Runs one Outlook calendar exercise through the phases PreInit, Init, PreTest, Test and
' TestComplete. PreInit saves the user's settings and closes any open mail that carries an .ics
' attachment. Init copies the source files and creates five tagged appointments. PreTest checks
' that those appointments are still in place. Test takes the .ics attachment of a mail the user
' has opened and opens it as a shared calendar. It scores the result on which appointments that
' calendar contains, then removes the calendar and the navigation group Outlook added for it.
' TestComplete deletes the tagged appointments and restores the saved settings.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Common

Imports Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Partial Friend Class AU7x5408
    Inherits AssignedUnitModel
#Region "Constantes"
#Region "Enumerations"
    ''' <summary>
    ''' One error number per phase. It is set on the WindowsApplicationException that wraps an
    ''' unexpected error, so a caller can tell which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5408_PreInit_Error = 2224567
        AU7x5408_Init_Error = 2224568
        AU7x5408_InitComplete_Error = 2224569
        AU7x5408_PreTest_Error = 2224570
        AU7x5408_Test_Error = 2224571
        AU7x5408_TestComplete_Error = 2224572
    End Enum
#End Region

#Region "Variables"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Kept for the whole life of the object. PreInit fills it through QuickSearchDialogBox and
    ''' SaveParamUser, and TestComplete hands the same instance to RestoreParamUser. Replacing it
    ''' between phases would lose the saved settings.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    ''' <summary>
    ''' Shared by Test and TestComplete to find and delete the tagged appointments.
    ''' </summary>
    Private pioJalralorManager As New JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New DialogBox
    ''' <summary>
    ''' Five start/end pairs, where pair n belongs to the appointment tagged JALRALORn. PreTest
    ''' passes each pair to hasStillAppointment, and hasCorrectAppointments compares only their
    ''' minute parts.
    ''' </summary>
    Private dDateStart1, dDateStart2, dDateStart3, dDateStart4, dDateStart5 As Date
    Private dDateEnd1, dDateEnd2, dDateEnd3, dDateEnd4, dDateEnd5 As Date
    ''' <summary>
    ''' Scratch state shared by getNewGroup and equalitem. getNewGroup stores the candidate group
    ''' here because the List.Find predicate equalitem takes only the list element.
    ''' </summary>
    Private oModule As NavigationGroup
    ''' <summary>
    ''' Snapshot of the navigation groups, taken in Test just before the .ics file is opened.
    ''' getNewGroup reports as new any group whose name is not in this snapshot.
    ''' </summary>
    Private oListGroups As List(Of NavigationGroup)

#End Region
#End Region

#Region "Properties"

    ''' <summary>
    ''' Gives access to pioPaths. Init reads the source and personal paths from it, Test writes
    ''' calendar.ics into the personal path, and TestComplete passes it to emptyTheFolder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"

#Region "PreInit"
    ''' <summary>
    ''' Prepares Outlook for the exercise. The first check that does not return Ok is returned at
    ''' once, and later steps do not run. Only after every step succeeds is the base PreInit result
    ''' returned.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'ouverture du folder de debug
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            'teste si outlook est lancé
            readyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Same pattern as the other checks: a non-Ok state is sent straight back to the caller
            ' as the phase result.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'teste si la boîte de dialogue du test est déjà ouverte
            readyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'Affichage de la boîte de dialogue du quicksearch
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Me.Resources)

            'close the object wich can interfer
            readyState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'Save the parameter of outlook
            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            'close all windows which could disturb the test
            Dim listOfMailOpened As List(Of Attachment) = getListOfMailCalendarOpened()
            ' SaveParamUser has already run, so closing these inspectors with olDiscard happens
            ' after the user's settings are recorded. The exercise then starts with no mail that
            ' has an .ics attachment open.
            listOfMailOpened.ForEach(AddressOf closeWindow)

            'display the main folder
            pioCommon.displayExplorer(OlDefaultFolders.olFolderCalendar, OlWindowState.olMaximized, Resources)

            ' Runs only after the calendar explorer has been shown maximized.
            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            'fermeture du folder de debug
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged, so an error number set further
            ' down is kept. Every other exception is wrapped below with the PreInit number.
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, and the full text is written to
            ' the trace before the rethrow.
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x5408_PreInit_Error
            Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wex
        End Try

        'fermeture du folder de debug
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the source files into the user's personal folder, then creates the tagged
    ''' appointments. The file copy comes first, so any file the creation step reads from the
    ''' personal folder is already there.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        'folders which can be deleted
        Dim ofolder As MAPIFolder = Nothing
        Dim ofolderDestinationInfos As Client.Plugin.Base.Component.FolderInfos
        Dim ofileInfos As Client.Plugin.Base.Component.FileInfos
        Dim ofolderInfos As Client.Plugin.Base.Component.FolderInfos
        'ouverture du folder de debug
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'copier les fichiers sources ( *.vcf, *.msg ) dans le réped. personel
            ofolderDestinationInfos = New Client.Plugin.Base.Component.FolderInfos
            ' SourceFolder and DestinationFolder are both taken from Paths. FullPersonalPath
            ' depends on Resources.
            ofolderDestinationInfos.SourceFolder = Paths.SourceFilePath
            ofolderDestinationInfos.DestinationFolder = Paths.FullPersonalPath(Me.Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(ofolderDestinationInfos)
            ' Creates the appointments that PreTest and TestComplete later look up by the tags
            ' JALRALOR1 to JALRALOR5.
            createJalralorAppointments()

            'display the current Sub folder
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)
            My.Component.Init.FinalTasks(Me.Resources)
        Catch ex As Common.Exceptions.WindowsApplicationException
            'fermeture du folder de debug
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x5408_Init_Error
            Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wex
        Finally
            ' Runs on success and on failure alike, dropping the references to the helper objects.
            ofolderDestinationInfos = Nothing
            ofileInfos = Nothing
            ofolderInfos = Nothing
        End Try
        'fermeture du folder de debug
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function


#End Region

#Region "PreTest"
    ''' <summary>
    ''' Checks the state right before the user acts. There are the common checks, an open explorer,
    ''' each of the five tagged appointments with its own start/end pair, and then the calendar
    ''' mails already open. The first non-Ok state is returned, and later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        'The folders
        Dim ofolder As MAPIFolder = Nothing

        'ouverture du folder de debug
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            readyState = My.Component.PreTest.CommonTasks(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreTest.hasExplorer(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            ' The tag and date pair share an index: JALRALOR1 goes with dDateStart1/dDateEnd1, and
            ' so on up to 5.
            readyState = My.Component.PreTest.hasStillAppointment("JALRALOR1", New Date() {dDateStart1, dDateEnd1}, Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            readyState = My.Component.PreTest.hasStillAppointment("JALRALOR2", New Date() {dDateStart2, dDateEnd2}, Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            readyState = My.Component.PreTest.hasStillAppointment("JALRALOR3", New Date() {dDateStart3, dDateEnd3}, Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            readyState = My.Component.PreTest.hasStillAppointment("JALRALOR4", New Date() {dDateStart4, dDateEnd4}, Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            readyState = My.Component.PreTest.hasStillAppointment("JALRALOR5", New Date() {dDateStart5, dDateEnd5}, Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            ' Passes a fresh list from getListOfMailCalendarOpened, so it reflects the inspectors
            ' open at this moment rather than those seen in PreInit.
            readyState = My.Component.PreTest.hasMultipleCalendarMailsOpened(getListOfMailCalendarOpened(), Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            ' Reached only when every check above returned Ok.
            My.Component.ApplicationManager.Activate(False)

        Catch ex As Common.Exceptions.WindowsApplicationException
            'fermeture du folder de debug
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x5408_PreTest_Error
            Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wex
        End Try

        'fermeture du folder de debug
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Scores the user's work. There is 0 with Html_Response_A when no open mail has an .ics
    ''' attachment, 0 with Html_Response_B when the opened calendar fails hasCorrectAppointments,
    ''' and 100 with HtmlWellDone otherwise.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState


        Dim item As Attachment = Nothing
        Dim bToReturn As Boolean = False

        'ouverture du folder de debug
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Assigned before the Try, so every return path below fills a fresh Result.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            'get the list of open mail
            Dim listOfMailOpened As List(Of Attachment) = getListOfMailCalendarOpened()

            ' An empty list means no inspector shows a mail with an attachment whose name ends in
            ' .ics.
            If listOfMailOpened.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Only the first attachment found is graded, even when several mails or
                ' attachments qualify.
                item = listOfMailOpened(0)

                'save it as file into the personal folder
                Dim filepath = IO.Path.Combine(Paths.FullPersonalPath(Me.Resources), "calendar.ics")
                ' The attachment is written as calendar.ics in the personal folder. The group
                ' snapshot is then taken before OpenSharedFolder, so the group that appears when
                ' the file opens can later be found by getNewGroup. A 500 ms pause follows before
                ' the items are read.
                item.SaveAsFile(filepath)

                'add the list group in a global variable to browse it
                oListGroups = getListGroups()

                'waiting until the open of the CALENDAR
                Dim ofolder As MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").OpenSharedFolder(filepath)

                'waiting until open the file ics
                Thread.Sleep(500)
                'check if every items are well displayed
                bToReturn = hasCorrectAppointments(ofolder)

                'remove the jalralor items
                For Each appointment As AppointmentItem In ofolder.Items
                    ' The cleanup of items, folder and new group runs before the score is set, so
                    ' it happens whether the check passed or failed.
                    pioJalralorManager.deleteJalralorItem(appointment, Me.Resources)
                Next

                'remove the folder
                deleteFolder(ofolder)

                'remove the new group if he is the same
                deleteNewGroup()

                ' bToReturn was computed before the cleanup, so deleting the items does not change
                ' the score.
                If Not bToReturn Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    ' The success path does not return here. It falls through to the end trace and
                    ' the final Ok state.
                    result.Score = 100
                    result.Message = Me.Resources.HtmlWellDone
                End If
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            'fermeture du folder de debug
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x5408_Test_Error
            Trace.TraceError("Error : " & wex.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw wex

        End Try

        'fermeture du folder de debug
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        ' The state is Ok on every normal path. Failure is carried in result.Score and
        ' result.Message, not in the ready state.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Undoes the exercise. It deletes any tagged appointment still in the default calendar,
    ''' removes the new navigation group, closes mails with .ics attachments, restores the settings
    ''' saved in PreInit and finally empties the folder given by Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oItem As Object

        'ouverture du folder de debug
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'On teste si Outlook est présent.
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Only this check can end the phase early. After it, each cleanup step runs in turn
            ' unless an exception is thrown.
            readyState = My.Component.TestComplete.CommonTasks(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'get the objectOutlook
            Dim oFolder As MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderCalendar)

            ' A tag that is no longer found gives Nothing and is simply skipped. A missing
            ' appointment is therefore not an error here.
            oItem = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR1", oFolder)
            If Not oItem Is Nothing Then
                pioJalralorManager.deleteJalralorItem(oItem, Me.Resources)
            End If

            oItem = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR2", oFolder)
            If Not oItem Is Nothing Then
                pioJalralorManager.deleteJalralorItem(oItem, Me.Resources)
            End If

            oItem = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR3", oFolder)
            If Not oItem Is Nothing Then
                pioJalralorManager.deleteJalralorItem(oItem, Me.Resources)
            End If

            oItem = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR4", oFolder)
            If Not oItem Is Nothing Then
                pioJalralorManager.deleteJalralorItem(oItem, Me.Resources)
            End If

            oItem = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR5", oFolder)
            If Not oItem Is Nothing Then
                pioJalralorManager.deleteJalralorItem(oItem, Me.Resources)
            End If

            'remove the new group if he is the same
            deleteNewGroup()

            ' Close all windows mail
            Dim listOfMailOpened As List(Of Attachment) = getListOfMailCalendarOpened()
            ' Closed with olDiscard through closeWindow, so unsaved changes in those mails are
            ' dropped.
            listOfMailOpened.ForEach(AddressOf closeWindow)

            'Replace the parameters of the user
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Me.Resources)

            'final task
            My.Component.TestComplete.FinalTasks(Me.Resources)

            ' Runs last, after every Outlook-side cleanup and the settings restore.
            pioCommon.emptyTheFolder(Me.Resources, Me.Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            'fermeture du folder de debug
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU7x5408_TestComplete_Error
            Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wex
        End Try

        'fermeture du folder de debug
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

#Region "Useful methods"
    ''' <summary>
    ''' get the list of mail opened
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getListOfMailCalendarOpened() As List(Of Attachment)
        ' Collects, from every inspector whose current item is a MailItem and which
        ' isInspectorOpened accepts, the attachments whose display name ends in .ics. A mail with
        ' two such attachments adds two entries.
        Dim listToReturn As New List(Of Attachment)
        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfMailCalendarOpened")

        ' Reads the live Inspectors collection, so the result reflects the moment of the call.
        For Each oInspector As Inspector In My.Component.ApplicationManager.Application.Inspectors
            If (TypeOf (oInspector.CurrentItem) Is MailItem AndAlso pioCommon.isInspectorOpened(oInspector)) Then
                For Each attachement As Attachment In DirectCast(oInspector.CurrentItem, MailItem).Attachments
                    ' String.EndsWith with no comparison argument is case-sensitive, so a name
                    ' ending in .ICS is not collected.
                    If attachement.DisplayName.EndsWith(".ics") Then
                        listToReturn.Add(attachement)
                    End If
                Next
            End If
        Next
        'close the folder debug
        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfMailCalendarOpened")
        Return listToReturn
    End Function

    ''' <summary>
    ''' check if the correct appointment echeck are open
    ''' </summary>
    ''' <param name="ofolder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function hasCorrectAppointments(ByVal ofolder As MAPIFolder) As Boolean

        ' One flag per stored date pair. A flag becomes True when at least one item in the folder
        ' matches that pair.
        Dim bItem1, bItem2, bItem3, bItem4, bItem5 As Boolean

        bItem1 = False
        bItem2 = False
        bItem3 = False
        bItem4 = False
        bItem5 = False

        'open debug trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "hasCorrectAppointments")
        ' Each item is tested against all five pairs, so one item can set several flags when their
        ' minutes coincide.
        For Each oItem As AppointmentItem In ofolder.Items

            ' Only the minute components are compared. An item from 10:15 to 11:45 matches a pair
            ' stored as 09:15 to 12:45, since 15 = 15 and 45 = 45.
            If oItem.Start.Minute = Me.dDateStart1.Minute And oItem.End.Minute = Me.dDateEnd1.Minute Then

                bItem1 = True
            End If

            If oItem.Start.Minute = Me.dDateStart2.Minute And oItem.End.Minute = Me.dDateEnd2.Minute Then

                bItem2 = True
            End If

            If oItem.Start.Minute = Me.dDateStart3.Minute And oItem.End.Minute = Me.dDateEnd3.Minute Then

                bItem3 = True
            End If

            If oItem.Start.Minute = Me.dDateStart4.Minute And oItem.End.Minute = Me.dDateEnd4.Minute Then

                bItem4 = True
            End If

            If oItem.Start.Minute = Me.dDateStart5.Minute And oItem.End.Minute = Me.dDateEnd5.Minute Then

                bItem5 = True
            End If
        Next

        'items 1 2 and 3 without 4, or items 2 3 and 4 without 1 and 5
        If bItem1 And bItem2 And bItem3 And Not bItem4 Or Not bItem1 And bItem2 And bItem3 And bItem4 And Not bItem5 Then

            ' Not binds tighter than And, and And binds tighter than Or, so the test reads (1 and
            ' 2 and 3 and not 4) or (not 1 and 2 and 3 and 4 and not 5). Flags 1,2,3,5 satisfy the
            ' first part and give True. Flags 2,3,4,5 fail both parts, because 1 is off and 5 is
            ' on, and give False.
            TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectAppointments")
            Return True
        End If

        TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectAppointments")
        Return False
    End Function

    ''' <summary>
    ''' close window de message
    ''' </summary>
    ''' <param name="item"></param>
    ''' <remarks></remarks>
    Private Sub closeWindow(ByVal item As Attachment)
        ' Only an attachment whose Parent is a MailItem has its inspector closed. The close
        ' discards unsaved changes.
        If TypeOf (item.Parent) Is MailItem Then
            DirectCast(item.Parent, MailItem).GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
        End If
    End Sub
    ''' <summary>
    ''' get the uniq group created by Microsoft after the creation of the Collection
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Private Function getNewGroup() As NavigationGroup
        ' Compares the current groups with the snapshot in oListGroups and returns the first one
        ' whose name is absent from it, or Nothing when every name is already there.
        TraceHelp.DebutTrace(Me.GetType.ToString, "getNewGroup")

        ' The current list is read fresh on each call, while oListGroups keeps the state from
        ' before the .ics file was opened.
        Dim listOfGroups As List(Of NavigationGroup) = getListGroups()
        Dim compt As Integer

        For compt = 0 To listOfGroups.Count - 1
            ' Stored in the field rather than a local, because equalitem reads the candidate from
            ' oModule.
            oModule = listOfGroups.Item(compt)
            ' Find returns Nothing when no snapshot group has the same name, which marks the
            ' candidate as new. Matching is by Name alone.
            If oListGroups.Find(AddressOf equalitem) Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getNewGroup")
                Return oModule
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "getNewGroup")
        Return Nothing
    End Function

    ''' <summary>
    ''' Predicate for List.Find. It tests the element against the candidate that getNewGroup stored
    ''' in the oModule field just before the call.
    ''' </summary>
    Private Function equalitem(ByVal item As NavigationGroup) As Boolean
        If oModule.Name = item.Name Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' delete the new modules if he is the same with all their children
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub deleteNewGroup()
        ' Removes the group found by getNewGroup, after first removing its navigation folders. Any
        ' exception is swallowed, so the callers Test and TestComplete carry on. This includes the
        ' case where oListGroups has not been filled by Test.
        TraceHelp.DebutTrace(Me.GetType.ToString, "deleteNewGroup")

        Try

            ' A 500 ms pause before the groups are compared.
            System.Threading.Thread.Sleep(500)

            ' This local shadows the oModule field. The field is still set inside getNewGroup and
            ' read by equalitem.
            Dim oModule As NavigationGroup = getNewGroup()

            'pas de module avec cette nom
            If Not oModule Is Nothing Then
                For Each oFolder As NavigationFolder In oModule.NavigationFolders
                    oModule.NavigationFolders.Remove(oFolder)
                Next

                ' The group is deleted through its parent NavigationGroups collection.
                DirectCast(oModule.Parent, NavigationGroups).Delete(oModule)
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "deleteNewGroup")

        Catch ex As Exception
            ' Only closes the trace. The exception is not logged or rethrown.
            TraceHelp.FinTrace(Me.GetType.ToString, "deleteNewGroup")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Deletes the shared calendar folder opened in Test. A failure is caught and not rethrown, so
    ''' Test goes on to deleteNewGroup and the scoring.
    ''' </summary>
    Public Sub deleteFolder(ByVal ofolder As MAPIFolder)
        TraceHelp.DebutTrace(Me.GetType.ToString, "deleteFolder")
        Try
            ' Called after the folder's appointments have been deleted one by one in Test.
            ofolder.Delete()

        Catch ex As Exception

            TraceHelp.FinTrace(Me.GetType.ToString, "deleteFolder")

        Finally
            TraceHelp.FinTrace(Me.GetType.ToString, "deleteFolder")
        End Try
    End Sub
#End Region

End Class
