' Runs one Outlook exercise through the phases PreInit, Init, PreTest, Test and TestComplete, each
' overriding the base model and returning a ReadyState from shared helper checks. PreInit
' validates the application and dialog state, saves user parameters and shows the calendar
' maximized. Init creates and fills a contacts folder and exposes it as an address book. PreTest
' and Test find the appointment tagged "JALRALOR" in an open inspector and score it, and
' TestComplete restores the parameters and deletes that appointment. The pioUserParameters object
' is saved in PreInit and restored in TestComplete, so both phases must run on the same instance.
#Region "Imports directives"
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Imports Base = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Interfaces = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports OutlookInterop = Microsoft.Office.Interop.Outlook
#End Region

Friend Class AU7x5303
    Inherits AssignedUnitModel

#Region "User defined types"

    ''' <summary>
    ''' User defined type (for localization)
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Error numbers set on the WindowsApplicationException raised by each phase's catch block;
        ''' the last three are used by PreTest, Test and TestComplete.
        ''' </summary>
        AU7x5303_PreInit_Error = 2224397
        AU7x5303_Init_Error = 2224398
        AU7x5303_InitComplete_Error = 2224399
        AU7x4204_PreTest_Error = 2043917
        AU7x4204_Test_Error = 2043918
        AU7x4204_TestComplete_Error = 2043919
    End Enum
#End Region

#Region "Methods"
    ''' <summary>
    ''' Passed to the quick search dialog and saved in PreInit, then restored in TestComplete, so it
    ''' carries the user's settings across the whole lifecycle.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates, looks up and deletes the contacts folder and tagged items, and resolves contact
    ''' names for PreTest and Test.
    ''' </summary>
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox

#End Region
#Region "Paths and Variables"
    ''' <summary>
    ''' pisContactName3 is the name resolved in PreTest and Test to find the recipient whose type is
    ''' graded.
    ''' </summary>
    Private pisContactName1 As String = ""
    Private pisContactName2 As String = ""
    Private pisContactName3 As String = ""
    Private pisContactNameOrganizer As String = ""
    ''' <summary>
    ''' Handed to isActiveWindow during PreTest.
    ''' </summary>
    Private hwndTopMost As IntPtr
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#Region "Protected property"
    ''' <summary>
    ''' Shadows the base property and stores into the inherited pioPaths field, casting back to
    ''' Component.Paths on read so Init can reach SourceFilePath, FullPersonalPath and pass the
    ''' paths to createJalralorItems.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
    End Property
#End Region

#Region "Other functions"


    ''' <summary>
    ''' Defaults the constructor - Not used for the moment
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Tasks performed immediatly after the object creation - expectations of completion
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            Dim bln As Base.AssignedUnit.ReadyState

            ' Each check that returns a non-Ok state is returned as-is, which also skips
            ' FinalTasks, the closing trace and MyBase.PreInit.
            bln = My.Component.PreInit.IsValidApplication(Resources)
            If Not bln.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return bln

            '3-Check the Modeless Dialog Box
            bln = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not bln.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return bln

            '4-Calling the Quick Search Dialog Box
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            '5-Common tasks
            bln = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If Not bln.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return bln

            '6-Save Parameters
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Shows the default calendar in a maximized explorer after the parameters are saved
            ' and before the final tasks.
            pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderCalendar, OutlookInterop.OlWindowState.olMaximized, Resources)


            '8-Final tasks
            My.Component.PreInit.FinalTasks(Resources)


        Catch be As WindowsApplicationException
            ' A WindowsApplicationException already carries its own number, so it is rethrown
            ' unchanged after the trace is closed.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number, logged through
            ' Trace.TraceError and thrown in its place.
            Dim be As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            be.ErrorNumber = enuExceptionNumber.AU7x5303_PreInit_Error
            Trace.TraceError("Error : " & be.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw be
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base result becomes the phase result only when every check above returned Ok.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Tasks performed immediatly after the pre-init function  - expectations of completion
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim pioDefaultFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim pioFileInfos As Base.Component.FileInfos
        Dim pioFoldersInfo As Base.Component.FolderInfos

        Try

            pioFoldersInfo = New Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.FullPersonalPath(Resources)}

            ' The contacts folder is created before it is fetched and filled; getJalralorFolder
            ' returns the folder that createJalralorItems then fills with the sample contacts.
            pioJalralorManager.createJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Resources)

            pioDefaultFolder = pioJalralorManager.getJalralorFolder(OutlookInterop.OlDefaultFolders.olFolderContacts, Resources)

            pioJalralorManager.createJalralorItems(pioDefaultFolder, Resources, Paths)

            ' Marks the contacts folder to show in the Outlook address book, so recipient names in
            ' the appointment can resolve against the sample contacts.
            pioDefaultFolder.ShowAsOutlookAB = True

            ' Redisplays whatever folder the active explorer is showing once the contacts exist.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            '6-Final tasks
            My.Component.Init.FinalTasks(Resources)

        Catch be As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim be As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            be.ErrorNumber = enuExceptionNumber.AU7x5303_Init_Error
            Trace.TraceError("Error : " & be.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw be
        Finally
            ' Runs on every exit path, including the rethrow branches.
            pioFoldersInfo = Nothing
            pioFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Tasks performed immediatly after the object creation - expectations of completion
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim bln As Base.AssignedUnit.ReadyState
        Dim piomappifolder As OutlookInterop.MAPIFolder = Nothing
        Dim pioCalendarItem As OutlookInterop.AppointmentItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            bln = My.Component.PreTest.CommonTasks(Resources)
            If Not bln.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return bln

            bln = My.Component.PreTest.hasExplorer(Resources)
            If Not bln.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return bln


            My.Component.ApplicationManager.Activate(False)

            ' The appointment is looked up by its tag among open inspectors and may be Nothing;
            ' isObjectOpened checks it before any member of it is used.
            pioCalendarItem = pioCommon.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olAppointmentItem)


            bln = My.Component.PreTest.isObjectOpened(pioCalendarItem, Resources)
            If Not bln.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return bln


            bln = My.Component.PreTest.isActiveWindow(hwndTopMost, Resources)
            If Not bln.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return bln

            ' The item is saved, its recipients resolved against the address books, including the
            ' contacts folder exposed in Init, and saved again, so the check below reads resolved
            ' names.
            pioCalendarItem.Save()

            pioCalendarItem.Recipients.ResolveAll()

            pioCalendarItem.Save()

            ' The resolved name of contact 3 is compared against the saved appointment; a non-Ok
            ' state ends PreTest early.
            bln = My.Component.PreTest.hasStillContactInAppointment(pioCalendarItem, pioJalralorManager.getUserContactResolveName(pisContactName3, Resources), Resources)
            If Not bln.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return bln


        Catch be As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim be As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)

            be.ErrorNumber = enuExceptionNumber.AU7x4204_PreTest_Error
            Trace.TraceError("Error : " & be.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw be

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Tasks performed immediatly after the pre-test function - expectations of completion
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim pioAppointmentItem As OutlookInterop.AppointmentItem = Nothing
        Dim piocolPaths As New List(Of String)

        Dim j As Integer


        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' The ByRef result is replaced on entry, so anything the caller passed in is discarded.
        result = New Interfaces.AssignedUnit.Result

        Try


            ' No null check is made here; Test depends on PreTest having confirmed through
            ' isObjectOpened that the tagged item is open.
            pioAppointmentItem = pioCommon.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olAppointmentItem)

            pioAppointmentItem.Recipients.ResolveAll()
            pioAppointmentItem.Save()

            ' A grading failure still returns an Ok ReadyState; the score and message carry the
            ' outcome, and the early return skips the closing trace.
            If Not pioAppointmentItem.MeetingStatus = OutlookInterop.OlMeetingStatus.olMeeting Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Outlook recipient collections are 1-based, hence 1 To Count. For example, with
            ' contact 3 listed as Required the loop stops at that recipient with score 0 and
            ' Html_Response_A; if contact 3 is absent or there are no recipients, the loop finds
            ' nothing and the score is 100.
            For j = 1 To pioAppointmentItem.Recipients.Count
                ' The contact name is resolved again on every iteration rather than once before
                ' the loop.
                If pioAppointmentItem.Recipients(j).Name = pioJalralorManager.getUserContactResolveName(pisContactName3, Resources) Then
                    If Not pioAppointmentItem.Recipients(j).Type = OutlookInterop.OlMeetingRecipientType.olOptional Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_A")
                        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            Next

            ' Reached only for a meeting in which no recipient matching contact 3 has a type other
            ' than Optional.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch be As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim be As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)

            be.ErrorNumber = enuExceptionNumber.AU7x4204_Test_Error
            Trace.TraceError("Error : " & be.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw be

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test")
        ' Test returns Ok directly instead of delegating to the base Test.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Tasks performed immediatly after the test function - expectations of completion
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim bln As Base.AssignedUnit.ReadyState
        Dim pioAppointmentItem As OutlookInterop.AppointmentItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            bln = My.Component.TestComplete.CommonTasks(Resources)
            If Not bln.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return bln


            ' Puts back the user settings that PreInit saved before the tagged item is removed.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)


            'Delete the calendar item
            pioAppointmentItem = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar))

            ' When no tagged item exists, the deletion is skipped and cleanup continues with the
            ' final tasks.
            If Not pioAppointmentItem Is Nothing Then

                ' An open window is closed with olDiscard so unsaved edits are dropped before the
                ' item is deleted.
                If pioCommon.isInspectorOpened(pioAppointmentItem.GetInspector) Then pioAppointmentItem.GetInspector.Close(OutlookInterop.OlInspectorClose.olDiscard)

                pioJalralorManager.deleteJalralorItem(pioAppointmentItem, Resources)

            End If


            My.Component.TestComplete.FinalTasks(Resources)

        Catch be As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim be As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)

            ' Unexpected errors during cleanup are wrapped with the TestComplete number and thrown
            ' after logging and closing the trace.
            be.ErrorNumber = enuExceptionNumber.AU7x4204_TestComplete_Error
            Trace.TraceError("Error : " & be.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw be

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' The base TestComplete supplies the result once the common tasks were Ok and cleanup
        ' finished.
        Return MyBase.TestComplete()
    End Function


#End Region

End Class
