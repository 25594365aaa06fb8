' Grades an Outlook calendar exercise by checking whether an appointment created after
' initialization has the expected subject, an out-of-office status, no reminder, and a start of
' 14:00 on the day after initialization, then removes the appointments created during the
' exercise. The lifecycle overrides run their checks in order, return the first ReadyState that is
' not Ok, and defer to the base class on success. InitComplete records the cutoff time and the
' target start that getListOfNewAppointment and findAppointment read, so it must run before Test
' and TestComplete. getListOfNewAppointment collects the new appointments from open inspectors and
' from the default calendar. equalItem matches items by creation time through the shared field
' oCurrentAppointment.
#Region "Imports"

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports System
Imports Microsoft.Office.Interop.Outlook

#End Region

Friend Class AU7x5301 : Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers given to wrapped exceptions. Unnumbered members continue by one from Init, so
    ''' InitComplete is 2224384, PreTest 2224385, Test 2224386 and TestComplete 2224387, while
    ''' getListOfNewAppointment is set explicitly to 2224389.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5301_PreInit_Error = 2224382
        AU7x5301_Init_Error = 2224383
        AU7x5301_InitComplete_Error
        AU7x5301_PreTest_Error
        AU7x5301_Test_Error
        AU7x5301_TestComplete_Error
        AU7x5301_getListOfNewAppointment_Error = 2224389
    End Enum

#End Region

#Region "Attributes"

    ''' <summary>
    ''' Filled by PreInit through QuickSearchDialogBox and SaveParamUser, and handed back to
    ''' RestoreParamUser in TestComplete, so the same instance must live across the whole lifecycle.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters = New Tools.UserParameters
    Dim pioJalralorManager As Tools.JalralorFolderManager = New Tools.JalralorFolderManager
    Dim pioCommon As Tools.Common = New Tools.Common
    Dim pioDialogBox As Tools.DialogBox = New Tools.DialogBox
    ''' <summary>
    ''' Set in InitComplete and compared by findAppointment only at short date and short time
    ''' precision.
    ''' </summary>
    Dim dDateToFind As Date
    ''' <summary>
    ''' Cutoff for "new" appointments. Until InitComplete runs it keeps the Date default minimum
    ''' value, so every appointment would count as created after it.
    ''' </summary>
    Dim dDateInit As Date
    ''' <summary>
    ''' Shared cursor read by equalItem, because the Exists predicate cannot take a second argument.
    ''' Assign it just before each Exists(AddressOf equalItem) call.
    ''' </summary>
    Dim oCurrentAppointment As AppointmentItem = Nothing
    ''' <summary>
    ''' Replaced in TestComplete by a fresh getListOfNewAppointment result and then used as the set
    ''' of appointments to remove.
    ''' </summary>
    Dim oListAppointment As List(Of AppointmentItem) = New List(Of AppointmentItem)
#End Region

#Region "Classic component services"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Exposes the base pioPaths field as Component.Paths by casting on read. Overloads hides the
    ''' base member of the same signature, so reads through this class get the cast type.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Services"

    ''' <summary>
    ''' Runs the application, dialog-box and common checks in sequence and stops at the first state
    ''' that is not Ok. Only after all of them pass does it save user parameters, open a maximized
    ''' calendar explorer and return the base PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReady
            End If

            oReady = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReady
            End If

            ' Runs between the dialog check and CommonTasks and receives pioUserParameters before
            ' SaveParamUser stores it.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            oReady = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReady
            End If

            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            pioCommon.displayExplorer(OlDefaultFolders.olFolderCalendar, OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)

        Catch oErr As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch oEx As Exception
            Dim oErr As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
            oErr.ErrorNumber = enuExceptionNumber.AU7x5301_PreInit_Error
            Trace.TraceError("Error : " & oErr.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oErr
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCalendarFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath

            ' FullPersonalPath is resolved through the Paths property, so it depends on pioPaths
            ' already holding a Component.Paths.
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Resources)

            ' Displays whatever folder the active explorer shows. PreInit is what switched that
            ' explorer to the calendar.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            My.Component.Init.FinalTasks(Resources)
        Catch oErr As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch oEx As Exception
            Dim oErr As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oErr.ErrorNumber = enuExceptionNumber.AU7x5301_Init_Error
            Trace.TraceError("Error : " & oErr.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oErr
        Finally
            Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
            Dim oFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
            Dim oFolderSubFolderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' The learner's appointments are those created from now on; the one asked for is tomorrow at 14:00
    ''' (the appointment the other calendar units start from).
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Appointments whose CreationTime is strictly later than this instant count as the
        ' learner's. Anything that existed before InitComplete is ignored by both Test and
        ' TestComplete.
        dDateInit = Now
        ' Today is midnight, so adding one day and then 14 hours gives 14:00 of the next day
        ' whatever the current time of day is.
        dDateToFind = Today.AddDays(1).AddHours(14)
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check must pass before the next one runs. hasExplorer comes before any ActiveExplorer()
    ''' call, and the explorer must show the calendar before its current view is compared with the
    ''' "calendarviewname" resource.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCalendarFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")


        Try

            Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReady
            End If

            oReady = My.Component.PreTest.hasExplorer(Resources)

            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReady
            End If

            My.Component.ApplicationManager.Activate(False)

            oReady = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer(), OlDefaultFolders.olFolderCalendar, Resources)

            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReady
            End If

            oReady = My.Component.PreTest.isCurrentViewActive(Resources.GetStringValue("calendarviewname"), My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder(), Resources)

            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReady
            End If

        Catch oErr As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oEx As Exception
            Dim oErr As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            oErr.ErrorNumber = enuExceptionNumber.AU7x5301_PreTest_Error
            Trace.TraceError("Error : " & oErr.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oErr
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' 100 when one of the appointments created since InitComplete is the one asked for (findAppointment).
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' Test scores all or nothing. A single matching appointment among the new ones gives
            ' 100, while none, or a new list that is empty, gives 0 with the Html_Response_A
            ' message.
            If Not getListOfNewAppointment().Exists(AddressOf findAppointment) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If
        Catch oErr As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch oEx As Exception
            Dim oErr As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            oErr.ErrorNumber = enuExceptionNumber.AU7x5301_Test_Error
            Trace.TraceError("Error : " & oErr.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oErr
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading. It restores the saved user parameters, deletes every calendar item
    ''' whose creation time matches a new appointment, and then closes any remaining inspectors
    ''' showing such appointments, discarding their changes.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCalendarFolder As MAPIFolder = Nothing
        Dim oAppointment As AppointmentItem = Nothing
        Dim oInspector As Inspector = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReady
            End If

            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            oCalendarFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderCalendar)
            ' The list is rebuilt here instead of reusing Test's, so it reflects inspectors opened
            ' or items saved after grading.
            oListAppointment = getListOfNewAppointment()

            Dim oItems As Microsoft.Office.Interop.Outlook.Items = oCalendarFolder.Items
            ' Walks the 1-based Outlook Items collection from the end, so deleting the item at
            ' iIndex does not shift the indexes still to be visited.
            For iIndex As Integer = oItems.Count To 1 Step -1
                oAppointment = CType(oItems.Item(iIndex), AppointmentItem)
                ' Sets the shared cursor that equalItem compares against in the Exists call below.
                oCurrentAppointment = oAppointment

                If oListAppointment.Exists(AddressOf equalItem) Then
                    ' Reads as "is not Nothing". It removes the JALRALOR user property before the
                    ' item is deleted.
                    If oCurrentAppointment.UserProperties.Item("JALRALOR") Is Nothing = False Then
                        oCurrentAppointment.UserProperties.Item("JALRALOR").Delete()
                    End If
                    If pioCommon.isInspectorOpened(oCurrentAppointment.GetInspector) = True Then
                        ' The inspector is closed with olDiscard so that no save prompt interrupts
                        ' the deletion.
                        oCurrentAppointment.GetInspector.Close(OlInspectorClose.olDiscard)
                    End If
                    pioJalralorManager.deleteJalralorItem(oCurrentAppointment, Resources)
                End If
            Next

            ' Walked backwards because closing an inspector removes it from the Inspectors
            ' collection. This also catches unsaved appointments that were never in the calendar
            ' folder.
            For iInspector As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                oInspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInspector)
                If TypeOf (oInspector.CurrentItem) Is AppointmentItem Then
                    oCurrentAppointment = CType(oInspector.CurrentItem, AppointmentItem)
                    If oListAppointment.Exists(AddressOf equalItem) Then
                        oInspector.Close(OlInspectorClose.olDiscard)
                    End If
                End If
            Next

            My.Component.TestComplete.FinalTasks(Resources)

        Catch oErr As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oErr As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
            oErr.ErrorNumber = enuExceptionNumber.AU7x5301_TestComplete_Error
            Trace.TraceError("Error : " & oErr.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oErr
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' The first pass keeps appointments open in inspectors that were created after dDateInit and
    ''' have no user properties. The second pass adds calendar items created after dDateInit,
    ''' skipping any whose creation time already matches an entry. Folder items are not filtered on
    ''' user properties.
    ''' </summary>
    Private Function getListOfNewAppointment() As List(Of AppointmentItem)
        Dim oListOfNewAppointments As New List(Of AppointmentItem)
        Dim oInspector As Inspector = Nothing
        Dim oAppoitnement As AppointmentItem = Nothing
        Dim oCalendarFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "getListOfNewAppointment")

        Try

            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf (oInspector.CurrentItem) Is AppointmentItem AndAlso pioCommon.isInspectorOpened(oInspector) Then
                    oAppoitnement = CType(oInspector.CurrentItem, AppointmentItem)
                    ' And is used instead of AndAlso, so UserProperties.Count is read even when
                    ' the time test fails.
                    If (oAppoitnement.CreationTime > dDateInit And oAppoitnement.UserProperties.Count = 0) Then
                        oListOfNewAppointments.Add(CType(oInspector.CurrentItem, AppointmentItem))
                    End If
                End If
            Next


            oCalendarFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderCalendar)

            For Each oAppoitnement In oCalendarFolder.Items
                oCurrentAppointment = oAppoitnement
                ' Deduplicates against the inspector pass by creation time. For example, an
                ' appointment opened in an inspector and also saved to the calendar appears once.
                If oListOfNewAppointments.Exists(AddressOf equalItem) = False Then
                    If oAppoitnement.CreationTime > dDateInit Then
                        oListOfNewAppointments.Add(oAppoitnement)
                    End If
                End If
            Next

        Catch oErr As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "getListOfNewAppointment")
            Throw
        Catch oEx As Exception
            Dim oErr As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewContact de la classe : " & Me.GetType.ToString, oEx)
            oErr.ErrorNumber = enuExceptionNumber.AU7x5301_getListOfNewAppointment_Error
            Trace.TraceError("Error : " & oErr.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "getListOfNewAppointment")
            Throw oErr
        Finally
            oCalendarFolder = Nothing
            oAppoitnement = Nothing
            oInspector = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "getListOfNewAppointment")
        Return oListOfNewAppointments
    End Function

    ''' <summary>
    ''' Two appointments count as the same item when their CreationTime values are equal, which also
    ''' merges distinct items created at the same instant. It throws if oCurrentAppointment is
    ''' Nothing.
    ''' </summary>
    Private Function equalItem(ByVal item As AppointmentItem) As Boolean
        If item.CreationTime = oCurrentAppointment.CreationTime() Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reports whether the item's inspector counts as opened according to
    ''' pioCommon.isInspectorOpened. Calling GetInspector can create an inspector for the item.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As AppointmentItem) As Boolean
        If pioCommon.isInspectorOpened(item.GetInspector()) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Every condition must hold. Start is compared with dDateToFind through the short date and
    ''' short time strings of the current culture, so for a target of 14:00 the next day, a start of
    ''' 14:00:30 on that day still matches and 14:01 does not.
    ''' </summary>
    Private Function findAppointment(ByVal item As AppointmentItem) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString(), "findAppointment")

        ' Checked first because the Subject comparison below calls ToLower on it.
        If item.Subject Is Nothing Then
            Return False
        End If

        If (item.BusyStatus = OlBusyStatus.olOutOfOffice And item.ReminderSet = False And _
            item.Subject.ToLower = Resources.GetStringValue("subject_appointment").ToLower And _
            item.Start.ToShortDateString = dDateToFind.ToShortDateString And _
            item.Start.ToShortTimeString = dDateToFind.ToShortTimeString) Then
            TraceHelp.FinTrace(Me.GetType().ToString(), "findAppointment")
            Return True
        End If
        TraceHelp.FinTrace(Me.GetType().ToString(), "findAppointment")
        Return False
    End Function
#End Region


End Class
