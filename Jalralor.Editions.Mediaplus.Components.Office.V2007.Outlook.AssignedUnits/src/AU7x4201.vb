' Prepares Outlook's calendar for an exercise, scores whether the user switched it to month view
' on the expected date, and then restores the user's settings. PreInit saves the user's settings
' into pioUserParameters and shows the calendar explorer. InitComplete applies the view named by
' the calendarviewname resource in day mode on today's date and stores that date in dDateToFind.
' Test scores the result through three private checks, and TestComplete restores the settings from
' the same pioUserParameters. Each phase wraps any unexpected exception in a
' WindowsApplicationException carrying its own enuExceptionNumber and rethrows a
' WindowsApplicationException unchanged.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Tools

''' -----------------------------------------------------------------------------
''' Class	   : AU7x4201
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Fichier de classe en charge de modifier la vue par défaut du module calendrier et s'y rendre
''' </summary>
''' -----------------------------------------------------------------------------
Friend Class AU7x4201
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


#Region " Variables members "
    ''' <summary>
    ''' Filled in PreInit by SaveParamUser and handed back in TestComplete to RestoreParamUser, so
    ''' this same instance has to live from one phase to the other.
    ''' </summary>
    Private pioUserParameters As New UserParameters
    Private pioJalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Shared helper that shows the calendar explorer in PreInit, shows the current folder in Init
    ''' and tells isCorrectDate which inspectors count as opened.
    ''' </summary>
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New DialogBox
    ''' <summary>
    ''' Set to Today by InitComplete and compared by isCorrectDate with the new appointment's start
    ''' and end. Until InitComplete runs it holds the default Date value, so check C cannot pass
    ''' before then.
    ''' </summary>
    Private dDateToFind As Date
#End Region

#Region " Constructeurs "
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region " Accesseurs "
#End Region

#Region " Méthodes "

#Region " Méthode publiques "

#End Region

#End Region

#Region " Propriétés "
#End Region

#Region " Accesseurs "
#End Region

#Region " Méthodes "

    ''' <summary>
    ''' The getter casts the pioPaths field to Component.Paths, and the setter stores the value as
    ''' given, so a value of another type only fails when it is read back.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region " Implémentation des interfaces "

    ''' <summary>
    ''' Each common check returns a ReadyState, and the first one that is not Ok is returned at
    ''' once. That skips every later step and the base PreInit, so nothing is saved for TestComplete
    ''' to restore.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".PreInit")
        Trace.Indent()

        Try

            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            'Appel de la tâche commmune au PréInit permettant de savoir si l'applicatif est valide
            'si le ReadyState est différent de Initialized, traiter l'erreur
            ioReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ioReadyState

            'Appel de la tâche commmune au PréInit permettant de savoir si une boite de dialogue est affichée
            'si le ReadyState est différent de Initialized, traiter l'erreur
            ioReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ioReadyState

            ' Gets the same pioUserParameters object that SaveParamUser fills next and that
            ' TestComplete later restores.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            'Appel de la tâche commmune au PréInit permettant de rétablir l'environnement applicatif
            'si le ReadyState est différent de Initialized, traiter l'erreur
            ioReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ioReadyState

            'stockage des paramètres systèmes de l'utilisateur
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            'affiche le module calendrier dans l'explorateur
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            'Réalise les tâches de regroupement en fin de méthode
            My.Component.PreInit.FinalTasks(Resources)

        Catch exWindowsApp As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as it is, so the error number set where it
            ' was raised is kept. Any other exception is wrapped with this phase's number and
            ' traced before it is thrown.
            Throw
        Catch exp As Exception
            Dim nee As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, exp)
            nee.ErrorNumber = enuExceptionNumber.AU7x4201_PreInit_Error
            Trace.TraceError("Error : " & nee.ToString)
            Throw nee
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreInit")
        End Try

        ' Reached only when all three checks returned Ok and no exception was raised.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Builds a FolderInfos from the source path and the resource-indexed destination path, then
    ''' shows the folder the active explorer currently displays. The Finally block clears the locals
    ''' whether or not an error occurred.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".Init")
        Trace.Indent()

        Dim FoldInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim OutlookFoldInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim ObjJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try
            OutlookFoldInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            'fonction permettant d'ouvrir le répertoire de l'utilisateur courant, dans l'explorateur Outlook
            OutlookFoldInfos.SourceFolder = Paths.SourceFilePath
            OutlookFoldInfos.DestinationFolder = Paths(Resources)

            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            'Réalise les tâches de regroupement en fin de méthode
            My.Component.Init.FinalTasks(Resources)

        Catch exWindowsApp As WindowsApplicationException
            Throw
        Catch exp As Exception
            Dim nee As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exp)
            nee.ErrorNumber = enuExceptionNumber.AU7x4201_Init_Error
            Trace.TraceError("Error : " & nee.ToString)
            Throw nee
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".Init")
            FoldInfos = Nothing
            ObjJalralorFolder = Nothing
            OutlookFoldInfos = Nothing
        End Try

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Leaves the calendar in the named view but in day mode on today's date, so check B in Test
    ''' cannot pass until the user switches the view to month mode.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".InitComplete")
        Trace.Indent()
        Dim calendrierViewDef As Microsoft.Office.Interop.Outlook.CalendarView = Nothing

        Try
            ' Views is looked up by the resource name. If no view has that name, this line fails
            ' and the error is reported with InitComplete_Error.
            My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.Views(Resources.GetStringValue("calendarviewname")).Apply()
            ' CurrentView is assigned to a CalendarView, so a named view that is not a calendar
            ' view makes this conversion fail.
            calendrierViewDef = My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView
            calendrierViewDef.CalendarViewMode = Microsoft.Office.Interop.Outlook.OlCalendarViewMode.olCalendarViewDay
            calendrierViewDef.Apply()

            'revient à la date d'aujourd'hui
            calendrierViewDef.GoToDate(Today)
            ' Holds the same day the view was moved to, and isCorrectDate later checks the new
            ' appointment against it.
            dDateToFind = Today

        Catch exWindowsApp As WindowsApplicationException
            Throw
        Catch exp As Exception
            Dim nee As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exp)
            nee.ErrorNumber = enuExceptionNumber.AU7x4201_InitComplete_Error
            Trace.TraceError("Error : " & nee.ToString)
            Throw nee
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".InitComplete")
        End Try

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Two common checks run first, and the first that is not Ok is returned. Only after both pass
    ''' is the Outlook session activated and the base PreTest reached.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".PreTest")
        Trace.Indent()

        Dim ObjJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ioReadyState

            ioReadyState = My.Component.PreTest.hasExplorer(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ioReadyState

            'Activer l'application session, si elle n'est pas active
            My.Component.ApplicationManager.Activate()

        Catch exWindowsApp As WindowsApplicationException
            Throw
        Catch exp As Exception
            Dim nee As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, exp)
            nee.ErrorNumber = enuExceptionNumber.AU7x4201_PreTest_Error
            Trace.TraceError("Error : " & nee.ToString)
            Throw nee
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreTest")
        End Try

        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' The checks run in this order, the first that fails giving its message: the calendar in its named
    ''' view (A), that view in month mode (B), and a new appointment falling on dDateToFind (C).
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".Test")
        Trace.Indent()
        ' Because result is ByRef, the caller's earlier value is replaced. The score stays 0
        ' unless all three checks pass.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            result.Score = 0
            ' The order matters. isMonthViewMode casts CurrentView to CalendarView, which
            ' isCorrectCalendarView has already confirmed, and ElseIf makes sure isCorrectDate,
            ' which opens and closes an appointment window, only runs when both view checks have
            ' passed.
            If Not isCorrectCalendarView() Then
                result.Message = Resources.GetStringValue("Html_Response_A")
            ElseIf Not isMonthViewMode() Then
                result.Message = Resources.GetStringValue("Html_Response_B")
            ElseIf Not isCorrectDate() Then
                result.Message = Resources.GetStringValue("Html_Response_C")
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch exWindowsApp As WindowsApplicationException
            Throw
        Catch exp As Exception
            Dim nee As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, exp)
            nee.ErrorNumber = enuExceptionNumber.AU7x4201_Test_Error
            Trace.TraceError("Error : " & nee.ToString)
            Throw nee
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".Test")
        End Try

        ' Returns Ok whether or not the checks passed, since the outcome is carried in
        ' result.Score and result.Message.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' When the lookup of that ProgID returns Nothing, Exit Try skips the error check and the
    ''' restore, and control falls through to the base TestComplete. Otherwise, an Outlook error
    ''' state returns early, and then the settings saved by PreInit are restored.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".TestComplete")
        Trace.Indent()

        Try
            If Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then Exit Try

            'Vérification d'erreur dans Outlook, retour en cas d'erreur
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ioReadyState

            'rétablissement des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(pioUserParameters)

            'Réalise les tâches de regroupement en fin de méthode
            My.Component.TestComplete.FinalTasks(Resources)

        Catch exWindowsApp As WindowsApplicationException
            Throw
        Catch exp As Exception
            Dim nee As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, exp)
            nee.ErrorNumber = enuExceptionNumber.AU7x4201_TestComplete_Error
            Trace.TraceError("Error : " & nee.ToString)
            Throw nee
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".TestComplete")
        End Try

        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Méthode privées "

    ''' <summary>
    ''' Returns False at the first condition that fails: no current folder, a folder outside the
    ''' default calendar, a view that is not a CalendarView, or a view name that differs from
    ''' calendarviewname.
    ''' </summary>
    Private Function isCorrectCalendarView() As Boolean

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".isCorrectCalendarView")
        Trace.Indent()

        Dim ObjJalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try
            ' The default calendar's FolderPath is the reference. The Contains test below compares
            ' lower-cased paths, so a subfolder also passes, for example a current path of
            ' \\Box\Calendar\Team against \\Box\Calendar.
            ObjJalralorFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar)

            'gestion du CurrentFolder afin de ne pas avoir de plantage
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder Is Nothing OrElse _
               Not My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower.Contains(ObjJalralorFolder.FolderPath.ToLower) Then
                ' Checking for Nothing first, with OrElse, keeps FolderPath from being read on a
                ' missing folder.
                Return False
            End If
            'il s'agit d'une vue calendrier car la vue liste n'a pas de propriétés week ou month...
            If Not TypeOf My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView Is Microsoft.Office.Interop.Outlook.CalendarView Then
                ' This type test is what lets isMonthViewMode cast CurrentView to CalendarView
                ' without failing.
                Return False
            End If

            'Vérifier si le nom de la vue est celui de la vue par défaut Jalralor
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Name <> Resources.GetStringValue("calendarviewname") Then
                Return False
            End If

        Catch exWindowsApp As WindowsApplicationException
            Throw
        Catch exp As Exception
            Dim nee As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectCalendarView de la classe : " & Me.GetType().ToString, exp)
            nee.ErrorNumber = enuExceptionNumber.AU7x4201_isCorrectCalendarView_Error
            Trace.TraceError("Error : " & nee.ToString)
            Throw nee
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".isCorrectCalendarView")
        End Try

        ' Only reached when none of the three tests returned False. The early returns still run
        ' the Finally block, so the trace indentation stays balanced.
        Return True
    End Function

    ''' <summary>
    ''' True when the calendar view shown is in month mode (InitComplete leaves it in day mode).
    ''' </summary>
    Private Function isMonthViewMode() As Boolean
        Try
            ' Unlike the other checks, this one writes no trace lines, and every exception, even a
            ' WindowsApplicationException, is wrapped with isMonthViewMode_Error.
            Return CType(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView, Microsoft.Office.Interop.Outlook.CalendarView).CalendarViewMode = Microsoft.Office.Interop.Outlook.OlCalendarViewMode.olCalendarViewMonth
        Catch exp As Exception
            Dim nee As New WindowsApplicationException("Une erreur est survenue durant la phase du isMonthViewMode de la classe : " & Me.GetType().ToString, exp)
            nee.ErrorNumber = enuExceptionNumber.AU7x4201_isMonthViewMode_Error
            Trace.TraceError("Error : " & nee.ToString)
            Throw nee
        End Try
    End Function

    ''' <summary>
    ''' Tags every open appointment window, opens a new appointment through a command bar menu,
    ''' picks out the one untagged appointment window, reads its start and end and discards it.
    ''' Returns True only when both fall on dDateToFind.
    ''' </summary>
    Private Function isCorrectDate() As Boolean

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".isCorrectDate")
        Trace.Indent()

        Dim Insp As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim ListInspect As New List(Of Microsoft.Office.Interop.Outlook.Inspector)
        Dim Appoint As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing
        Dim ctrlItem As Microsoft.Office.Core.CommandBarControl = Nothing
        Dim EndAppoint As Date
        Dim DebAppoint As Date

        Try
            'liste tous les inspecteurs de type rendezvous ouverts 
            For Each Insp In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf Insp.CurrentItem Is Microsoft.Office.Interop.Outlook.AppointmentItem AndAlso _
                   pioCommon.isInspectorOpened(Insp) Then
                    ' Each appointment window already open is tagged with this property before
                    ' the new appointment is created, so the new one can be found below as the
                    ' only open appointment with no user properties. The tags are removed
                    ' again in the Finally block.
                    CType(Insp.CurrentItem, Microsoft.Office.Interop.Outlook.AppointmentItem).UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
                    ' Keeps every tagged inspector so that the Finally block can remove the tag
                    ' again, whichever way this method ends.
                    ListInspect.Add(Insp)
                End If
            Next

            'ouvre un nouveau rendez vous
            For Each ctrlItem In CType(My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.FindControl(, 1874), Microsoft.Office.Core.CommandBarPopup).Controls
                ' Captions are compared with "&" removed and in lower case, so a caption of
                ' "&Appointment" matches a resource value of "appointment". Only the first match
                ' is executed. If nothing matches, no appointment opens and the method returns
                ' False.
                If ctrlItem.Caption.Replace("&", "").ToLower = Resources.GetStringValue("var_toolcaption").ToLower Then
                    ctrlItem.Execute()
                    Exit For
                End If
            Next

            'trouve le rendez vous
            For Each Insp In My.Component.ApplicationManager.Application.Inspectors
                ' The first open appointment window with no user properties is taken as the new
                ' appointment, because every window that was already open was tagged above.
                If TypeOf Insp.CurrentItem Is Microsoft.Office.Interop.Outlook.AppointmentItem AndAlso pioCommon.isInspectorOpened(Insp) AndAlso CType(Insp.CurrentItem, Microsoft.Office.Interop.Outlook.AppointmentItem).UserProperties.Count = 0 Then
                    Appoint = Insp.CurrentItem
                    Exit For
                End If
            Next

            ' Returning here still runs the Finally block, so the tags are removed from the
            ' appointments that were already open.
            If Appoint Is Nothing Then Return False

            'vérifie qu'il n'y a aucunes modifs saisis dans le rendez vous, dans le but de pourvoir le fermer
            DebAppoint = Appoint.Start
            EndAppoint = Appoint.End
            ' Start and End are read before the close, and olDiscard closes the new appointment
            ' without saving it, so the check leaves no item behind.
            Appoint.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)

            ' Only the date parts are compared, as short date strings, so times do not matter.
            ' Both ends have to be on dDateToFind, which means an appointment that ends on the
            ' next day fails.
            If DebAppoint.ToShortDateString <> dDateToFind.ToShortDateString Or EndAppoint.ToShortDateString <> dDateToFind.ToShortDateString Then Return False

        Catch exWindowsApp As WindowsApplicationException
            Throw
        Catch exp As Exception
            Dim nee As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectDate de la classe : " & Me.GetType().ToString, exp)
            nee.ErrorNumber = enuExceptionNumber.AU7x4201_isCorrectDate_Error
            Trace.TraceError("Error : " & nee.ToString)
            Throw nee
        Finally
            ' Deletes the JALRALOR property from every appointment tagged earlier, even after an
            ' exception, so the user's open items get their properties back as they were.
            For i As Integer = 0 To ListInspect.Count - 1
                CType(ListInspect(i).CurrentItem, Microsoft.Office.Interop.Outlook.AppointmentItem).UserProperties("JALRALOR").Delete()
            Next
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".isCorrectDate")
        End Try

        ' Reached only when a new appointment was found and both its start and end dates matched.
        Return True
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Only the first member has an explicit value, and each later one is one more than the
    ''' previous. Inserting a member in the middle therefore shifts the number of every member after
    ''' it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4201_PreInit_Error = &H1F2FF3
        AU7x4201_Init_Error
        AU7x4201_InitComplete_Error
        AU7x4201_PreTest_Error
        AU7x4201_Test_Error
        AU7x4201_TestComplete_Error
        AU7x4201_isCorrectCalendarView_Error
        AU7x4201_isMonthViewMode_Error
        AU7x4201_isCorrectDate_Error
    End Enum

End Class
