' Drives one Outlook calendar exercise through the AssignedUnitModel phases, in the order PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. PreInit checks that the application and the
' unit's dialog box are ready, saves the user's settings and opens the calendar maximized, and
' InitComplete places a tagged appointment in it. PreTest requires that tagged item before Test
' scores it 0 or 100 on its recurrence, and TestComplete restores the settings and deletes the
' item. The "JALRALOR" tag and the pioUserParameters instance are the state that links the phases.
' Any failure that is not already a WindowsApplicationException is wrapped with this class's own
' error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Imports Jalralor.Editions.Common.Exceptions

''' -----------------------------------------------------------------------------
''' Project	 : Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits
''' Class	 : AU7x5302
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Cette classe gère les échanges avec l'AssignedUnit « AU7x5302 »
''' </summary>
''' -----------------------------------------------------------------------------
Friend Class AU7x5302
    Inherits AssignedUnitModel


#Region "Déclaration des propriétés"

    ''' <summary>
    ''' Filled by QuickSearchDialogBox and SaveParamUser in PreInit and read back by
    ''' RestoreParamUser in TestComplete, so the same instance must live for the whole run of the
    ''' unit.
    ''' </summary>
    Private pioUserParameters As New UserParameters

    ''' <summary>
    ''' Finds the "JALRALOR" item in the calendar for Test and TestComplete, and deletes it at the
    ''' end.
    ''' </summary>
    Private pioJalralorManager As New JalralorFolderManager

    ''' <summary>
    ''' Helper for the Outlook windows: it opens the calendar explorer in PreInit, shows the current
    ''' folder in Init and checks for an open inspector in TestComplete.
    ''' </summary>
    Private pioCommon As New Tools.Common

    Private pioDialogBox As New DialogBox

#End Region

#Region "Propriétés"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Guid de l'UA
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Overloads redeclares Paths with the Outlook component's Paths type, so Init can read
    ''' SourceFilePath and FullPersonalPath without a cast.
    ''' </summary>
    Protected Overloads Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Pré-initialisation
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        ' Each phase opens with DebutTrace and pairs it with FinTrace on the normal exit and in
        ' both Catch blocks.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' Gestion des erreurs
            Dim lioRes As ReadyState

            ' Conditions initiales
            lioRes = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            ' The first check that is not Ok is handed straight back to the caller, and the later
            ' steps such as saving settings or opening the calendar do not run.
            If lioRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lioRes
            End If

            ' la boîte de dialogue de l'AU est fermée?
            lioRes = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
            If lioRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lioRes
            End If

            ' sauvegarde du QuickSearch
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, MyBase.Resources)

            ' on lance les tâches communes
            lioRes = My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources)
            If lioRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lioRes
            End If

            ' Sauvegarde des paramêtres utilisateurs
            My.Component.PreInit.SaveParamUser(pioUserParameters, MyBase.Resources)

            '************************
            ' spécifique à l'AU 
            '************************

            ' affichage du dossier calendrier
            Me.pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized, MyBase.Resources)

            ' les tâches de fin
            My.Component.PreInit.FinalTasks(MyBase.Resources)

        Catch lioEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' A bare Throw passes on an already numbered WindowsApplicationException unchanged,
            ' keeping its stack trace and its ErrorNumber.
            Throw

        Catch lioEx As Exception

            ' Any other exception becomes the inner exception of a WindowsApplicationException
            ' tagged with the PreInit number, and it is logged before being thrown.
            Dim lioAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, lioEx)
            lioAppEx.ErrorNumber = enuExceptionNumber.AU7x5302_PreInit_Error

            Trace.TraceError("Error : " & lioAppEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw lioAppEx

        End Try


        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' The base PreInit runs only when every check above returned Ok and nothing was thrown.
        Return MyBase.PreInit()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialisation
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        Dim poInbox As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim poFileInfos As FileInfos
        Dim poFolderInfos As FolderInfos
        Dim poDestinationFolderInfos As FolderInfos

        Try

            ' Définition du tableau de Source
            poFolderInfos = New FolderInfos
            poFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            poFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(MyBase.Resources)

            ' affichage du dossier courant
            Me.pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            ' les tâches de fin
            My.Component.Init.FinalTasks(MyBase.Resources)

        Catch poEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch poEx As Exception

            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, poEx)
            loEx.ErrorNumber = enuExceptionNumber.AU7x5302_Init_Error

            Trace.TraceError("Error : " & loEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw loEx

        Finally

            ' libère la mémoire
            poFolderInfos = Nothing
            poFileInfos = Nothing
            poDestinationFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        ' The base Init is reached only after FinalTasks completed inside the Try block.
        Return MyBase.Init

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The appointment the learner makes recurring, as the other calendar units make it: tomorrow from
    ''' 14:00 to 16:00, out of office, no reminder, tagged "JALRALOR" for PreTest, Test and TestComplete.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        ' InitComplete has no Try block, so an error while creating or saving the item reaches the
        ' caller without a number or a trace.
        Dim poAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem = My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem)
        ' Both times count from midnight today: Start is today plus one day plus 14 hours, and End
        ' is the same day plus 16 hours, so the slot lasts two hours.
        poAppointment.Start = Today.AddDays(1).AddHours(14)
        poAppointment.End = Today.AddDays(1).AddHours(16)
        poAppointment.Subject = MyBase.Resources.GetStringValue("subject_appointment")
        poAppointment.ReminderSet = False
        poAppointment.BusyStatus = Microsoft.Office.Interop.Outlook.OlBusyStatus.olOutOfOffice
        poAppointment.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
        ' Save writes the item to Outlook, so the calendar lookups in PreTest, Test and
        ' TestComplete can see it.
        poAppointment.Save()
        Return MyBase.InitComplete()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Pré-test
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        Dim poInbox As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            ' Gestion des erreurs
            Dim lioRes As ReadyState

            ' on lance les tâches communes
            lioRes = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If lioRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lioRes
            End If

            ' Affichage de l'Explorer
            lioRes = My.Component.PreTest.hasExplorer(MyBase.Resources)
            If lioRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lioRes
            End If

            ' Runs after the explorer check and before the calendar is searched for the tagged
            ' item.
            My.Component.ApplicationManager.Activate(False)

            ' Test is only reached once the default calendar holds an item tagged "JALRALOR".
            ' The same tag and folder are looked up again in Test and TestComplete.
            lioRes = My.Component.PreTest.hasCorrectItemInFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar), MyBase.Resources, False)
            If lioRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lioRes
            End If

        Catch lioEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch lioEx As Exception

            Dim lioAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, lioEx)
            lioAppEx.ErrorNumber = enuExceptionNumber.AU7x5302_PreTest_Error

            Trace.TraceError("Error : " & lioAppEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw lioAppEx

        End Try


        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest


    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' Holds the item that the learner was asked to make recurring, and it is read again from
        ' the calendar here rather than taken from InitComplete.
        Dim poNewAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing
        Dim lsResultPropertyRecurrence As String = ""

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        ' permet de renvoyer un résultat si le dossier a été trouvé mais sans rendez-vous avec la condition décrite
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' There is no Nothing check on the result: if no tagged item is found, reading
            ' RecurrenceState throws, and the general Catch wraps that with the Test error number.
            poNewAppointment = Me.pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar))

            'vérification de l'item : rendez-vous périodique

            'si le rendez-vous N'EST PAS périodique'
            If poNewAppointment.RecurrenceState = Microsoft.Office.Interop.Outlook.OlRecurrenceState.olApptNotRecurring Then
                ' A wrong answer still returns an Ok ReadyState, because the phase itself
                ' succeeded and the learner's failure is carried only in result.Score and
                ' result.Message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            'si le rendez-vous est périodique mais n'est pas périodique mensuel
            lsResultPropertyRecurrence = poNewAppointment.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/id/{00062002-0000-0000-C000-000000000046}/8232001E").ToString

            ' The item fails only when both comparisons miss. The first is a case-insensitive
            ' match with the local resource value. The second is a case-insensitive match with the
            ' US value after every "0" is removed from both sides, so "x10y" and "x1y" both reduce
            ' to "x1y" and count as equal.
            If lsResultPropertyRecurrence.ToLower() <> Resources.GetStringValue("var_propertyrecurring_value").ToLower And lsResultPropertyRecurrence.ToLower().Replace("0", "") <> Resources.GetStringValue("var_propertyrecurring_valueUS").ToLower().Replace("0", "") Then  'local(Fr) then Anglais(US)

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when the item is recurring and one of the two recurrence strings
            ' matched.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch lioEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch lioEx As Exception

            Dim lioAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, lioEx)
            lioAppEx.ErrorNumber = enuExceptionNumber.AU7x5302_Test_Error

            Trace.TraceError("Error : " & lioAppEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw lioAppEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test")

        ' The same Ok state is returned on every normal path, and the outcome is read from result.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Fin du test
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        Dim poNewMessage As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            ' Gestion des erreurs
            Dim lioRes As ReadyState

            ' on lance les tâches communes
            lioRes = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            ' When CommonTasks is not Ok, the function returns early, and the user parameters are
            ' not restored and the item is not deleted.
            If lioRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lioRes
            End If

            'Valeur des paramètres utilisateur restaurés
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, MyBase.Resources)

            ' The item is read again from the default calendar by its tag, because the learner may
            ' have changed or replaced it since InitComplete.
            poNewMessage = Me.pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar))

            ' If no tagged item is found, cleanup is skipped, and FinalTasks still runs.
            If Not poNewMessage Is Nothing Then

                'fermeture de l'item s'il est ouvert
                If Me.pioCommon.isInspectorOpened(poNewMessage.GetInspector) Then poNewMessage.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)

                'suppression des items Jalralor
                Me.pioJalralorManager.deleteJalralorItem(poNewMessage, MyBase.Resources)
            End If


            ' les tâches de fin
            My.Component.TestComplete.FinalTasks(MyBase.Resources)

        Catch lioEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch lioEx As Exception

            Dim lioAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, lioEx)
            lioAppEx.ErrorNumber = enuExceptionNumber.AU7x5302_TestComplete_Error

            Trace.TraceError("Error : " & lioAppEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw lioAppEx

        End Try


        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' The base TestComplete runs only after cleanup and FinalTasks have finished without an
        ' error.
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Enumérations"

    ''' <summary>
    ''' The phase methods that have a Try block assign their own member as the ErrorNumber of the
    ''' exception they wrap, so a logged error shows the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x5302_PreInit_Error = 2224390
        AU7x5302_Init_Error = 2224392
        AU7x5302_InitComplete_Error = 2224393
        AU7x5302_PreTest_Error = 2224394
        AU7x5302_Test_Error = 2224395
        AU7x5302_TestComplete_Error = 2224396
    End Enum

#End Region

End Class
