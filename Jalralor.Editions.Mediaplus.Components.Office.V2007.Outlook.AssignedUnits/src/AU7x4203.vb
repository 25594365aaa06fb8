' Drives one Outlook calendar exercise through the plugin's phases. PreInit checks the application
' and dialog box, saves the user's settings and shows the calendar maximized. InitComplete creates
' a two-hour appointment for tomorrow, tags it with the "JALRALOR" user property and opens it.
' PreTest and Test look that appointment up again and score whether it was made recurring with the
' expected pattern, and TestComplete restores the saved settings and deletes it. The phases share
' the user-parameter and folder-manager fields, so they must run on one instance, in this order.
' Every phase rethrows WindowsApplicationException unchanged and wraps any other exception with
' its own error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports MsOutlook = Microsoft.Office.Interop.Outlook


''' <summary>
''' Each override runs its own steps and, when none returns early or throws, ends with the base
''' class result for that phase, except Test, which builds an Ok ready state itself.
''' </summary>
Friend Class AU7x4203
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

	''' <summary>
	''' Filled in PreInit by QuickSearchDialogBox and SaveParamUser and handed back to
	''' RestoreParamUser in TestComplete, so the same instance must live across the whole run for
	''' the user's settings to be put back.
	''' </summary>
	Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools.UserParameters = New Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools.UserParameters
	''' <summary>
	''' Used by Test and TestComplete to fetch the appointment carrying the "JALRALOR" tag from the
	''' default calendar, and by TestComplete to delete it.
	''' </summary>
	Private pioJalralorManager As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools.JalralorFolderManager = New Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools.JalralorFolderManager
       Public Overrides ReadOnly Property Guid As System.Guid
           Get
               Return New System.Guid()
           End Get
       End Property
       ''' <summary>
       ''' Shows Outlook folders: the maximized calendar explorer in PreInit and the current folder
       ''' in Init.
       ''' </summary>
       Private pioCommon As Tools.Common = New Tools.Common
	Private pioDialogBox As Tools.DialogBox = New Tools.DialogBox

	''' <summary>
	''' Typed view over the pioPaths field; DirectCast throws InvalidCastException if the stored
	''' object is of another type, so whatever assigns pioPaths must use this Paths class.
	''' </summary>
	Protected Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths
		Get
			Return DirectCast(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
		End Get
		Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
			pioPaths = value
		End Set
	End Property

	''' <summary>
	''' Checks the environment before changing anything: application, then dialog box, then the
	''' quick search text is typed, then the common tasks. Only after that are the user parameters
	''' and window state saved, before the calendar explorer is maximized, so TestComplete can
	''' restore them as they were before this phase altered them.
	''' </summary>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
		Trace.Indent()
		Try
			'Controler que l'application traitée est pour laquelle ce programme à été conçu
			Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
			objReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
			' A non-Ok state is returned at once and the rest of PreInit is skipped; the Finally
			' block still runs on this return, so the trace indentation stays balanced.
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

			'Vérif que la boite de dialogue est bien ouverte et sélectionnée 
			objReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

			'Taches Spécifiques à l'UE
			'Saisi automatique du texte dans la boite de dialogue
			My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

			'Taches Communes à toutes les applications
			objReadyState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

			'Sauvegarde des paramétres utilisateurs ainsi que l'état de la fenétre active
			My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

               ' InitComplete applies a calendar view to whatever folder the active explorer
               ' shows, so the calendar has to be the current folder by then.
               pioCommon.displayExplorer(MsOutlook.OlDefaultFolders.olFolderCalendar, MsOutlook.OlWindowState.olMaximized)

               'Taches finales
               My.Component.PreInit.FinalTasks(Me.Resources)

           Catch objException As WindowsApplicationException
			' Already-wrapped errors pass through unchanged so their error number survives; only
			' other exceptions are wrapped below.
			Throw
		Catch objException As Exception
			Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objException)
               ' Each phase tags its wrapper with its own member of enuExceptionNumber, so the
               ' number identifies the phase that failed.
               objWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU7x4203_PreInit_Error)
			Trace.TraceError("Error : " + objWindowsApplicationException.ToString)
			Throw objWindowsApplicationException
		Finally
			Trace.Unindent()
			Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
		End Try
		' Reached only when no check returned early and nothing threw.
		Return MyBase.PreInit()
	End Function

	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim objOutlookFolder As MsOutlook.MAPIFolder = Nothing

		Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".Init")
		Trace.Indent()
		Try
			'Lancement de l'initialisation du programme Utilisateur avec pour paramétres le F et le P défini par l'éditeur
			Dim objFolderInfos As New Client.Plugin.Base.Component.FolderInfos
			objFolderInfos.SourceFolder = Paths.SourceFilePath
			objFolderInfos.DestinationFolder = Paths(Resources)

			'Affichage du dossier outlook où se trouve le mail
			pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

               My.Component.Init.FinalTasks(Resources)

		Catch objException As WindowsApplicationException
			Throw
		Catch objException As Exception
			Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
               objWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU7x4203_Init_Error)
			Trace.TraceError("Error : " + objWindowsApplicationException.ToString)
			Throw objWindowsApplicationException
		Finally
			Trace.Unindent()
			Trace.WriteLine("FIN function " + Me.GetType.ToString + ".Init")
			objOutlookFolder = Nothing
		End Try
		Return MyBase.Init()
	End Function

	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim objOutlookCalendarView As MsOutlook.CalendarView = Nothing
		Dim objAppointmentItem As MsOutlook.AppointmentItem = Nothing
		Dim objOutlookFolder As MsOutlook.MAPIFolder = Nothing
		Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".InitComplete")
		Trace.Indent()
		Try
			'Création d'un rendez-vous par défaut
               My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views(Resources.GetStringValue("calendarviewname")).Apply()
               ' CurrentView is held in a CalendarView variable, which works only when the current
               ' folder shows a calendar-type view; the same object is reused later for GoToDate.
               objOutlookCalendarView = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView
			'Positionnement dans la vue jour
               objOutlookCalendarView.CalendarViewMode = MsOutlook.OlCalendarViewMode.olCalendarViewDay
               ' Day mode set on the view object takes effect in the explorer only once Apply is
               ' called.
               objOutlookCalendarView.Apply()
               objAppointmentItem = My.Component.ApplicationManager.Application.CreateItem(MsOutlook.OlItemType.olAppointmentItem)
			' The item is saved once empty and again after its fields are filled, so the stored
			' version is the one with times, subject and the tag.
			objAppointmentItem.Save()

			' Ajout de la propriété utilisateur qui servira au testunit
			objAppointmentItem.Start = New DateTime(Today.AddDays(1).Year, Today.AddDays(1).Month, Today.AddDays(1).Day, 14, 0, 0)
               objAppointmentItem.End = New DateTime(Today.AddDays(1).Year, Today.AddDays(1).Month, Today.AddDays(1).Day, 16, 0, 0)
               objAppointmentItem.Subject = Me.Resources.GetStringValue("subject_appointment")
			objAppointmentItem.ReminderSet = False
			' With ReminderSet off, Outlook raises no reminder for this item; its busy status
			' shows as out of office.
			objAppointmentItem.BusyStatus = MsOutlook.OlBusyStatus.olOutOfOffice
			' The "JALRALOR" user property is the tag by which PreTest, Test and TestComplete
			' find this appointment in the default calendar, so the name must stay identical
			' in all four places.
			objAppointmentItem.UserProperties.Add("JALRALOR", MsOutlook.OlUserPropertyType.olText)
			objAppointmentItem.Save()

			'Positionnement dans le folder Rendez-vous 
               objOutlookFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderInbox)
               My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(objOutlookFolder)
               objOutlookFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderCalendar)
               My.Component.ApplicationManager.Application.ActiveExplorer.SelectFolder(objOutlookFolder)

               ' Moves the day view to tomorrow, the day the appointment was placed on.
               objOutlookCalendarView.GoToDate(Today.AddDays(1))
			objAppointmentItem.Display()
               ' Display opened an inspector for the item; its window is set to the normal state
               ' rather than maximized or minimized.
               objAppointmentItem.GetInspector.WindowState = MsOutlook.OlWindowState.olNormalWindow

           Catch objException As WindowsApplicationException
               Throw
           Catch objException As Exception
               ' The message text is the same as Init's; only the ErrorNumber tells the two phases
               ' apart.
               Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
               objWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU7x4203_InitComplete_Error)
               Trace.TraceError("Error : " + objWindowsApplicationException.ToString)
               Throw objWindowsApplicationException
           Finally
               Trace.Unindent()
               Trace.WriteLine("FIN function " + Me.GetType.ToString + ".InitComplete")
           End Try
           Return MyBase.InitComplete()
       End Function

       ''' <summary>
       ''' Confirms the exercise can be scored: common tasks, an open explorer, then the tagged
       ''' appointment must still be in the default Calendar; any non-Ok state ends the phase and is
       ''' returned as it is.
       ''' </summary>
       Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
           Dim objAppointmentItem As MsOutlook.AppointmentItem = Nothing
           Dim objOutlookFolder As MsOutlook.MAPIFolder = Nothing

           Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".PreTest")
           Trace.Indent()
           Try
               Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

               'Taches spécifiques à l'UE

               'Taches communes à toutes les applications
               objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
               If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

               objReadyState = My.Component.PreTest.hasExplorer(Me.Resources)
               If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

               'L'application est mise au premier plan (utile dans chaque application sauf pour outlook)
               My.Component.ApplicationManager.Activate()

               'Recherche si le bon rendez-vous cible existe
               objReadyState = My.Component.PreTest.hasCorrectItemInFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderCalendar), Me.Resources, False)
               ' The tag searched for must be the same "JALRALOR" name InitComplete added; if the
               ' lookup does not report Ok, PreTest ends with that state.
               If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

           Catch objException As WindowsApplicationException
               Throw
           Catch objException As Exception
               Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objException)
               objWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU7x4203_PreTest_Error)
               Trace.TraceError("Error : " + objWindowsApplicationException.ToString)
               Throw objWindowsApplicationException
           Finally
               Trace.Unindent()
               Trace.WriteLine("FIN function " + Me.GetType.ToString + ".PreTest")
           End Try
           Return MyBase.PreTest()
       End Function

       ''' <summary>
       ''' Scoring is all-or-nothing: 0 with the message of the first failed check, otherwise 100
       ''' with the well-done message. A failed check still returns an Ok ready state, since it is a
       ''' valid outcome and not an error.
       ''' </summary>
       Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
           Dim objAppointmentItem As MsOutlook.AppointmentItem = Nothing
           Dim strResponse As String = ""
           Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".Test")
           Trace.Indent()
           ' Created before the Try, so the ByRef argument holds a fresh Result even when an
           ' exception is thrown.
           result = New Client.Plugin.Interfaces.AssignedUnit.Result
           Try
               'Récupération du rendez-vous taggé
               objAppointmentItem = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderCalendar))

               'Test 1 : le mail appointmentItem = RecurrenceState
               If objAppointmentItem.RecurrenceState = MsOutlook.OlRecurrenceState.olApptNotRecurring Then
                   ' A non-recurring appointment fails at once and the pattern property is never
                   ' read; for example, the appointment left unchanged from InitComplete scores 0
                   ' with Html_Response_A.
                   result.Score = 0
                   result.Message = Me.Resources.GetStringValue("Html_Response_A")
                   Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               'Test 2 : Vérification du modèle de périodicité
               strResponse = objAppointmentItem.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/id/{00062002-0000-0000-C000-000000000046}/8232001E").ToString
               ' The property value is turned into text and compared with the
               ' "var_propertyrecurring_value" resource string; any difference, such as a
               ' recurring appointment with another pattern, gives 0 and Html_Response_B.
               If strResponse <> Me.Resources.GetStringValue("var_propertyrecurring_value") Then
                   result.Score = 0
                   result.Message = Me.Resources.GetStringValue("Html_Response_B")
                   Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               'Tous les tests sont réussis
               result.Score = 100
               ' Reached only when both checks pass.
               result.Message = Resources.HtmlWellDone

           Catch objException As WindowsApplicationException
               Throw
           Catch objException As Exception
               Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objException)
               objWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU7x4203_Test_Error)
               Trace.TraceError("Error : " + objWindowsApplicationException.ToString)
               Throw objWindowsApplicationException
           Finally
               Trace.Unindent()
               Trace.WriteLine("FIN function " + Me.GetType.ToString + ".Test")
           End Try
           Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
       End Function

       Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
           Dim objAppointmentItem As MsOutlook.AppointmentItem = Nothing
           Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".TestComplete")
           Trace.Indent()
           Try
               ' Cleanup runs only when Tools.ProgIdType.Get returns an object for the
               ' "Outlook.Application.12" ProgID; otherwise the phase just returns the base
               ' result.
               If Not Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing Then
                   'Taches Communes à toutes les applications
                   Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                   'Taches Communes à toutes les applications
                   objReadyState = My.Component.TestComplete.CommonTasks(Resources)
                   ' A non-Ok common-task state returns before the settings are restored and the
                   ' appointment deleted.
                   If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return objReadyState

                   'Remise à jour des paramétres utilisateurs et de la fenétre active de windows   
                   My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                   'Suppression du rendez-vous créé pour la compo
                   objAppointmentItem = pioJalralorManager.getObjectTaggedFromFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderCalendar))

                   ' When no tagged item is found, closing and deletion are both skipped.
                   If objAppointmentItem Is Nothing = False Then
                       'Fermeture de la fenetre d'inspection
                       If objAppointmentItem.GetInspector Is Nothing = False Then
                           ' The inspector opened by InitComplete's Display is closed with
                           ' olDiscard, dropping unsaved edits without a save prompt, before the
                           ' item is deleted.
                           objAppointmentItem.GetInspector.Close(MsOutlook.OlInspectorClose.olDiscard)
                       End If

                       pioJalralorManager.deleteJalralorItem(objAppointmentItem, Me.Resources)
                   End If

                   'Taches finales
                   My.Component.TestComplete.FinalTasks(Resources)
               End If

           Catch objException As WindowsApplicationException
               Throw
           Catch objException As Exception
               Dim objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objException)
               objWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU7x4203_TestComplete_Error)
               Trace.TraceError("Error : " + objWindowsApplicationException.ToString)
               Throw objWindowsApplicationException
           Finally
               Trace.Unindent()
               Trace.WriteLine("FIN function " + Me.GetType.ToString + ".TestComplete")
           End Try
           Return MyBase.TestComplete()
       End Function


       ''' <summary>
       ''' One error number per phase, consecutive in phase order, assigned to ErrorNumber in that
       ''' phase's catch block when a non-WindowsApplicationException error is wrapped.
       ''' </summary>
       Friend Enum enuExceptionNumber
           AU7x4203_PreInit_Error = 2043907
           AU7x4203_Init_Error = 2043908
           AU7x4203_InitComplete_Error = 2043909
           AU7x4203_PreTest_Error = 2043910
           AU7x4203_Test_Error = 2043911
           AU7x4203_TestComplete_Error = 2043912
       End Enum

   End Class
