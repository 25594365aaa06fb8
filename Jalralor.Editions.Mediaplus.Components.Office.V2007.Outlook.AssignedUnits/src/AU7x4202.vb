' Runs one graded calendar exercise through the base manager's lifecycle, phase by phase. PreInit
' checks the environment, saves user parameters and opens the calendar explorer. InitComplete
' records the start time, marks appointments already open and sets a day view. PreTest rechecks
' the window and view, Test scores the new appointments, and TestComplete restores parameters and
' deletes what the user created. State crosses phases only through fields: dDateInit and
' dDateToFind are set in InitComplete, and oCurrentAppointment is the hidden second operand of
' equalItem, so it must be assigned before each Exists(AddressOf equalItem). Any exception other
' than WindowsApplicationException is wrapped in one, stamped with a phase-specific
' enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools

Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports System.Linq
''' <summary>
''' Cette classe gère les rendez-vous créés dans le calendrier
''' </summary>
Friend Class AU7x4202
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration"

    ''' <summary>
    ''' The same instance goes to QuickSearchDialogBox and SaveParamUser in PreInit and to
    ''' RestoreParamUser in TestComplete.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used only in TestComplete, to delete each appointment that getListOfNewAppointment reported
    ''' as new.
    ''' </summary>
    Private pioJalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Helper that displays the explorer or a folder and tells whether an inspector is open;
    ''' getListOfNewAppointment and InitComplete rely on the latter to skip closed inspectors.
    ''' </summary>
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox

    ''' <summary>
    ''' Target start set in InitComplete; findAppointment compares it with item.Start by date and
    ''' time strings only, never as a DateTime.
    ''' </summary>
    Private dDateToFind As DateTime
    ''' <summary>
    ''' Instant InitComplete began; an item counts as new only when its CreationTime is strictly
    ''' later.
    ''' </summary>
    Private dDateInit As Date
    ''' <summary>
    ''' Shared operand of equalItem, overwritten by the loops of getListOfNewAppointment and
    ''' TestComplete; after them it holds the last item visited.
    ''' </summary>
    Private oCurrentAppointment As OutlookInterop.AppointmentItem = Nothing
    ''' <summary>
    ''' Filled once in TestComplete before any deletion; getListOfNewAppointment declares a local of
    ''' the same name that hides this field, so calling it never changes the field.
    ''' </summary>
    Private oListAppointment As New List(Of OutlookInterop.AppointmentItem)

#End Region

#Region "Custom code"

#Region "Public methods"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ' Chemins des dossiers
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths
        Get
            ' Shadows hides the base member, so code that reaches this object through the base
            ' type gets the base Paths, not this one; Init reads SourceFilePath and
            ' FullPersonalPath through it.
            Return pioPaths
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Assigned unit's change state"

    ''' <summary>
    ''' Entrée dans le processus de changement d'état.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Finally always unindents and writes the FIN line, even on an early Return or an
        ' exception, so DEBUT and FIN lines stay paired in the trace.
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".PreInit")
        Trace.Indent()
        Try

            Dim oPreInitReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Vérification de la version d'OutLook installée
            oPreInitReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' The first non-Ok state is returned at once, so the later steps, including
            ' SaveParamUser, do not run and MyBase.PreInit is skipped.
            If oPreInitReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oPreInitReadyState
            End If

            ' Vérification que la boite de dialogue est fermée
            oPreInitReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oPreInitReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oPreInitReadyState
            End If

            ' Lancement de la recherche rapide
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            ' Lancement des tâches communes 
            oPreInitReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Unlike the two earlier checks, CommonTasks also receives the process name from
            ' Resources.
            If oPreInitReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oPreInitReadyState
            End If

            ' Sauvegarde les paramètres utilisateurs
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Affiche l'explorer
            pioCommon.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderCalendar, OutlookInterop.OlWindowState.olMaximized)

            ' Tâches finales
            My.Component.PreInit.FinalTasks(Resources)
        Catch oEx As WindowsApplicationException
            ' A WindowsApplicationException already carries its own number, so it is rethrown as
            ' is rather than wrapped again.
            Throw
        Catch oEx As Exception
            Dim oNewException As WindowsApplicationException
            oNewException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, oEx)
            ' Only exceptions of other types get the PreInit number.
            oNewException.ErrorNumber = enuExceptionNumber.AU7x4202_PreInit_Error
            Trace.TraceError("Error : " & oNewException.ToString)
            Throw oNewException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreInit")
        End Try
        ' Reached only when every check returned Ok; the base result is what the caller sees.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".Init")
        Trace.Indent()
        Dim oFolders As OutlookInterop.MAPIFolder = Nothing
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        ' Displays the active explorer's current folder, the explorer PreInit asked
        ' displayExplorer to show on the calendar folder, then runs the shared Init final tasks;
        ' there is no early return here.
        Try
            ' Définition des dossiers utilisés
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' Affiche le dossier du calendrier
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            ' Tâches finales
            My.Component.Init.FinalTasks(Resources)
        Catch oEx As WindowsApplicationException
            Throw
        Catch oEx As Exception
            Dim oNewException As WindowsApplicationException
            oNewException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, oEx)
            oNewException.ErrorNumber = enuExceptionNumber.AU7x4202_Init_Error
            Trace.TraceError("Error : " & oNewException.ToString)
            Throw oNewException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".Init")
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolders = Nothing

        End Try
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".InitComplete")
        Trace.Indent()
        Dim oCalendarView As OutlookInterop.CalendarView = Nothing
        Try

            ' Baseline for getListOfNewAppointment: with dDateInit at 09:30:00, an appointment
            ' created at 09:31 is new and one created at 09:29 is not.
            dDateInit = Now()
            ' The appointment asked for: tomorrow at 14:00, as the other calendar units make it.
            dDateToFind = Today.AddDays(1).AddHours(14)

            Dim oInspector As OutlookInterop.Inspector = Nothing
            ' Each appointment already open in an inspector gets a JALRALOR text property, so its
            ' UserProperties.Count is at least 1 and the inspector pass of getListOfNewAppointment
            ' skips it. No Save follows; TestComplete removes the property and saves only items
            ' that were saved beforehand.
            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf oInspector.CurrentItem Is OutlookInterop.AppointmentItem Then
                    If pioCommon.isInspectorOpened(oInspector) Then
                        DirectCast(oInspector.CurrentItem, OutlookInterop.AppointmentItem).UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText)
                    End If
                End If
            Next

            ' The view named by resource calendarviewname is the one PreTest later demands through
            ' isCurrentViewActive; it is then switched to day mode and moved to today.
            My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views(Resources.GetStringValue("calendarviewname")).Apply()

            oCalendarView = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView
            oCalendarView.CalendarViewMode = OutlookInterop.OlCalendarViewMode.olCalendarViewDay
            oCalendarView.Apply()
            oCalendarView.GoToDate(Today)
        Catch oEx As WindowsApplicationException
            Throw
        Catch oEx As Exception
            Dim oNewException As WindowsApplicationException
            oNewException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, oEx)
            oNewException.ErrorNumber = enuExceptionNumber.AU7x4202_InitComplete_Error
            Trace.TraceError("Error : " & oNewException.ToString)
            Throw oNewException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".InitComplete")
        End Try
        Return MyBase.InitComplete()
    End Function


    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioFolders As OutlookInterop.MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".PreTest")
        Trace.Indent()
        ' Checks run in this order and the first non-Ok state is returned, skipping
        ' MyBase.PreTest; the application is brought to the foreground only once an explorer is
        ' known to exist, and the folder and view checks both read the active explorer.
        Try
            Dim oPreTestReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Lancement des tâches communes
            oPreTestReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oPreTestReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oPreTestReadyState
            End If

            ' Vérification qu'au moins un explorer est ouvert 
            oPreTestReadyState = My.Component.PreTest.hasExplorer(Resources)
            If oPreTestReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oPreTestReadyState
            End If

            ' Met l'exécutif en foreground
            My.Component.ApplicationManager.Activate()

            ' Vérifie que le dossier courant est le bon dossier
            oPreTestReadyState = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, OutlookInterop.OlDefaultFolders.olFolderCalendar, Resources)
            If oPreTestReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oPreTestReadyState
            End If

            ' Vérifie que la vue courante soit la bonne
            oPreTestReadyState = My.Component.PreTest.isCurrentViewActive(Resources.GetStringValue("calendarviewname"), My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, Resources)
            If oPreTestReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oPreTestReadyState
            End If
        Catch oEx As WindowsApplicationException
            Throw
        Catch oEx As Exception
            Dim oNewException As WindowsApplicationException
            oNewException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, oEx)
            oNewException.ErrorNumber = enuExceptionNumber.AU7x4202_PreTest_Error
            Trace.TraceError("Error : " & oNewException.ToString)
            Throw oNewException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreTest")
        End Try
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' 100 when one of the appointments created since InitComplete is the one asked for (findAppointment).
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".Test")
        Trace.Indent()
        ' result is replaced before the Try, so the caller holds a fresh Result even when an
        ' exception escapes.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' The list is rebuilt at each call, so any appointment created after dDateInit, in the
            ' calendar folder or open in an inspector without user properties, can satisfy
            ' findAppointment; an empty list scores 0.
            If Not getListOfNewAppointment().Exists(AddressOf findAppointment) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If
        Catch oEx As WindowsApplicationException
            Throw
        Catch oEx As Exception
            Dim oNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, oEx)
            oNewException.ErrorNumber = enuExceptionNumber.AU7x4202_Test_Error
            Trace.TraceError("Error : " & oNewException.ToString)
            Throw oNewException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".Test")
        End Try
        ' Ok is returned directly whatever the score; the score alone carries the outcome and
        ' MyBase.Test is not called.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCurrentItem As OutlookInterop.AppointmentItem
        Dim pioFolders As OutlookInterop.MAPIFolder = Nothing
        oCurrentItem = Nothing
        Dim oInspector As OutlookInterop.Inspector = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".TestComplete")
        Trace.Indent()
        Try
            ' The whole cleanup runs only when Tools.ProgIdType.Get returns an object for this
            ' ProgID; otherwise nothing is restored or deleted and only MyBase.TestComplete runs.
            If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then
                Dim oInitCompleteReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

                ' Lancement des tâches communes 
                oInitCompleteReadyState = My.Component.TestComplete.CommonTasks(Resources)
                If oInitCompleteReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return oInitCompleteReadyState
                End If

                ' Restaure les paramètres utilisateurs
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                ' The same default calendar folder that getListOfNewAppointment scans.
                pioFolders = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar)

                ' Computed once, before any deletion, so removing items below cannot change which
                ' items count as new.
                oListAppointment = getListOfNewAppointment()

                ' Suppression du champs personnalisé JALRALOR dans les éléments Rendez-vous
                For Each oCurrentItem In pioFolders.Items.Cast(Of OutlookInterop.AppointmentItem)().ToList()

                    ' ToList snapshots the folder's items, so deleting some inside the loop does
                    ' not disturb the enumeration; each item goes into oCurrentAppointment because
                    ' equalItem reads it there.
                    oCurrentAppointment = oCurrentItem

                    ' Nothing is taken as "no mark". bSaved records whether the item had no
                    ' pending changes; saving only in that case removes the mark without also
                    ' committing edits the user left unsaved.
                    If Not oCurrentAppointment.UserProperties.Item("JALRALOR") Is Nothing Then
                        Dim bSaved As Boolean = oCurrentAppointment.Saved
                        oCurrentAppointment.UserProperties.Item("JALRALOR").Delete()
                        If bSaved Then oCurrentAppointment.Save()
                    End If

                    ' Membership is by CreationTime against the snapshot; an open inspector is
                    ' closed with olDiscard before deleteJalralorItem, so pending edits are
                    ' dropped, not saved.
                    If oListAppointment.Exists(AddressOf equalItem) = True Then


                        If oCurrentAppointment.GetInspector Is Nothing = False Then
                            oCurrentAppointment.GetInspector.Close(OutlookInterop.OlInspectorClose.olDiscard)
                        End If

                        pioJalralorManager.deleteJalralorItem(oCurrentAppointment, Resources)

                    End If

                Next

                ' Second pass over a snapshot of the inspectors closes, without saving, any open
                ' appointment whose CreationTime matches a new item, which also covers new items
                ' collected from inspectors that the folder loop never reached.
                For Each oInspector In My.Component.ApplicationManager.Application.Inspectors.Cast(Of OutlookInterop.Inspector)().ToList()
                    If TypeOf oInspector.CurrentItem Is OutlookInterop.AppointmentItem Then
                        oCurrentAppointment = DirectCast(oInspector.CurrentItem, OutlookInterop.AppointmentItem)
                        If oListAppointment.Exists(AddressOf equalItem) = True Then
                            oInspector.Close(OutlookInterop.OlInspectorClose.olDiscard)
                        End If
                    End If
                Next


                ' Tâches finales
                My.Component.TestComplete.FinalTasks(Resources)
            End If
        Catch oEx As WindowsApplicationException
            Throw
        Catch oEx As Exception
            Dim oNewException As WindowsApplicationException
            oNewException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, oEx)
            oNewException.ErrorNumber = enuExceptionNumber.AU7x4202_TestComplete_Error
            Trace.TraceError("Error : " & oNewException.ToString)
            Throw oNewException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".TestComplete")
        End Try
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Collects appointments created after dDateInit, open inspectors first and then the default
    ''' calendar folder, without duplicates. Identity is CreationTime alone, so two items with equal
    ''' CreationTime count as one.
    ''' </summary>
    Private Function getListOfNewAppointment() As List(Of OutlookInterop.AppointmentItem)

        ' Local list that hides the field of the same name; the caller decides whether to store
        ' the result.
        Dim oListAppointment As New List(Of OutlookInterop.AppointmentItem)

        Dim oInspector As OutlookInterop.Inspector = Nothing
        Dim oItem As OutlookInterop.AppointmentItem = Nothing
        Dim pioFolders As OutlookInterop.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".getListOfNewContact")
        Trace.Indent()
        Try

            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf oInspector.CurrentItem Is OutlookInterop.AppointmentItem Then
                    ' Only inspectors pioCommon reports as open are taken, so a closed inspector's
                    ' item is left to the folder pass.
                    If pioCommon.isInspectorOpened(oInspector) Then

                        oItem = oInspector.CurrentItem
                        ' An open appointment counts as new only if it was created after
                        ' dDateInit and carries no user property. Items marked with JALRALOR
                        ' in InitComplete have one, so they are never collected or deleted.
                        ' "And" evaluates both sides, so CreationTime is read even when the
                        ' property test fails.
                        If oItem.CreationTime > dDateInit And oItem.UserProperties.Count = 0 Then
                            oListAppointment.Add(oInspector.CurrentItem)
                        End If
                    End If
                End If
            Next

            ' The folder pass tests CreationTime only, not user properties.
            pioFolders = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderCalendar)

            For Each oItem In pioFolders.Items
                ' Set before Exists because equalItem compares against it. Example: an item open
                ' in an inspector and also saved in the folder, both with CreationTime 10:05:12,
                ' is found by equalItem and not added a second time.
                oCurrentAppointment = oItem


                If oListAppointment.Exists(AddressOf equalItem) = False Then

                    If oItem.CreationTime > dDateInit Then
                        oListAppointment.Add(oItem)
                    End If
                End If

            Next
        Catch oEx As WindowsApplicationException
            Throw
        Catch oEx As Exception
            Dim oNewException As WindowsApplicationException
            oNewException = New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewContact de la classe : " & Me.GetType().ToString, oEx)
            oNewException.ErrorNumber = enuExceptionNumber.AU7x4202_getListOfNewAppointment_Error
            Trace.TraceError("Error : " & oNewException.ToString)
            Throw oNewException
        Finally
            ' The references are released whether the method succeeds or throws.
            pioFolders = Nothing
            oItem = Nothing
            oInspector = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".getListOfNewContact")
        End Try
        Return oListAppointment

    End Function


    ''' <summary>
    ''' Predicate for List.Exists: compares the argument's CreationTime with oCurrentAppointment's
    ''' by exact DateTime equality, so every caller assigns oCurrentAppointment first.
    ''' </summary>
    Private Function equalItem(ByVal item As OutlookInterop.AppointmentItem) As Boolean

        If item.CreationTime = oCurrentAppointment.CreationTime Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Function inspectorOpenened(ByVal item As OutlookInterop.AppointmentItem) As Boolean

        If pioCommon.isInspectorOpened(item.GetInspector) = True Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Cette methode permet de rechercher si le rendez vous cherchée existe
    ''' </summary>
    Private Function findAppointment(ByVal item As OutlookInterop.AppointmentItem) As Boolean

        ' VB's And does not short-circuit, so without this return item.Subject.ToLower below would
        ' be called on Nothing.
        If item.Subject Is Nothing Then
            Return False
        End If

        ' The item must be marked out of office, have no reminder, and have a subject equal to
        ' resource subject_appointment ignoring case; all three parts are evaluated even when the
        ' first is false.
        Dim bRightSubjectAppointment As Boolean = item.BusyStatus = OutlookInterop.OlBusyStatus.olOutOfOffice And Not item.ReminderSet And item.Subject.ToLower = Resources.GetStringValue("subject_appointment").ToLower
        ' Each flag includes the previous one, so bRightTime alone decides. Date and time are
        ' compared as strings in the current culture's short patterns, so only what those patterns
        ' show counts. Example: dDateToFind is tomorrow at 14:00; a start tomorrow at 14:00
        ' matches, while tomorrow at 14:30 or today at 14:00 does not.
        Dim bRightDateAppointment As Boolean = bRightSubjectAppointment And item.Start.ToShortDateString = dDateToFind.ToShortDateString
        Dim bRightTime As Boolean = bRightDateAppointment And item.Start.ToShortTimeString = dDateToFind.ToShortTimeString

        If bRightTime = True Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region
    ''' <summary>
    ''' One number per lifecycle phase plus one for getListOfNewAppointment, consecutive from
    ''' 2043900 to 2043906; each method's generic Catch stamps its own value into ErrorNumber.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        ''' <summary>
        ''' AU7x4202_PreInit_Error = 2043900
        ''' </summary>
        AU7x4202_PreInit_Error = 2043900

        ''' <summary>
        ''' AU7x4202_Init_Error = 2043901
        ''' </summary>
        AU7x4202_Init_Error = 2043901

        ''' <summary>
        ''' AU7x4202_InitComplete_Error = 2043902
        ''' </summary>
        AU7x4202_InitComplete_Error = 2043902

        ''' <summary>
        ''' AU7x4202_PreTest_Error = 2043903
        ''' </summary>
        AU7x4202_PreTest_Error = 2043903

        ''' <summary>
        ''' AU7x4202_Test_Error = 2043904
        ''' </summary>
        AU7x4202_Test_Error = 2043904

        ''' <summary>
        ''' AU7x4202_TestComplete_Error = 2043905
        ''' </summary>
        AU7x4202_TestComplete_Error = 2043905

        ''' <summary>
        ''' AU7x4202_getListOfNewAppointment_Error = 2043906
        ''' </summary>
        AU7x4202_getListOfNewAppointment_Error = 2043906
    End Enum
#End Region
#End Region


End Class
