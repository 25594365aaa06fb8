' Prepares a Word instance for an assigned unit and checks what the unit needs before it starts.
' isApplicationInstalled and IsHtmlFileExist each return a ReadyState that is either Ok or
' ShowDialogAndImmediateExit, together with the warning to show. CommonTasks makes sure
' ApplicationManager holds a live Word application, closes its open documents and brings its
' window to the front. SaveParamApplication reads ApplicationManager.Application directly, so it
' depends on the live application that CommonTasks sets up. Each method except urlExist rethrows
' WindowsApplicationException unchanged and wraps any other exception in one that carries a number
' from enuExceptionNumber.
Option Explicit On 

Imports Jalralor
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Imports office = Microsoft.Office.Core
Imports word = Microsoft.Office.Interop.Word

Imports System.Net
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

Imports System.Windows.Forms

#Region "Imports Assigned Unit"
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Resources
#End Region


Namespace My.Component

#Region "PreInit"
	Friend NotInheritable Class PreInit

		''' <summary>
		''' Win32 ShowWindow; ReduceAndMaximize ignores its Boolean result.
		''' </summary>
		Private Declare Auto Function ShowWindow Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nCmdShow As enuWindowShowStyle) As Boolean

#Region "Enum"
		''' <summary>
		''' nCmdShow values for ShowWindow; ReduceAndMaximize uses only ShowMinimized and
		''' ShowMaximized.
		''' </summary>
		Private Enum enuWindowShowStyle As Integer
			''' <summary>Hides the window and activates another window.</summary>
			''' <remarks>See SW_HIDE</remarks>
			Hide = 0
			''' <summary>Activates and displays a window. If the window is minimized 
			''' or maximized, the system restores it to its original size and 
			''' position. An application should specify this flag when displaying 
			''' the window for the first time.</summary>
			''' <remarks>See SW_SHOWNORMAL</remarks>
			ShowNormal = 1
			''' <summary>Activates the window and displays it as a minimized window.</summary>
			''' <remarks>See SW_SHOWMINIMIZED</remarks>
			ShowMinimized = 2
			''' <summary>Activates the window and displays it as a maximized window.</summary>       
			''' <remarks>See SW_SHOWMAXIMIZED</remarks>
			ShowMaximized = 3
		End Enum
#End Region

#Region "Trace Exception"
		''' <summary>
		''' Each value is set as ErrorNumber on the wrapping exception in the general catch of the
		''' method it names; urlExist has no entry because it turns every failure into False.
		''' </summary>
		Private Enum enuExceptionNumber As Integer
			PreInit_CommonTasks_Error = 2204390
			PreInit_SaveParamApplication_Error = 2204391
			PreInit_ReduceAndMaximize_Error = 2204392
			PreInit_isApplicationInstalled_Error = 2204393
			PreInit_IsHtmlFileExist_Error = 2204628
		End Enum
#End Region

#Region "CommonTasks"
		''' <summary>
		''' This Tasks are work for all application
		''' </summary>
		''' <remarks></remarks>
		Friend Shared Sub CommonTasks(ByVal processName As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager)

			' Every exit path, normal or by exception, calls the matching TraceHelp.FinTrace
			' before leaving.
			TraceHelp.DebutTrace("PreInit", "CommonTasks")
			Dim enumAppsState As ApplicationManager.EnuApplicationSate
			Dim Document As Microsoft.Office.Interop.Word.Document = Nothing
			Dim messageParams As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing
			Try
				' The resource manager is stored on DialogBox first, so it is already set even if
				' a later step throws.
				DialogBox.getResources = resources
				' the application has to been created
				enumAppsState = ApplicationManager.IsApplicationAlive()
				' Any state other than Ok, whatever its cause, leads to a new application for
				' processName; Ok reuses the existing one.
				If enumAppsState <> ApplicationManager.EnuApplicationSate.Ok Then

					ApplicationManager.CreateNewApplication(processName)

				End If

				' Closes each document already open in that Word instance, so the unit starts with
				' no documents.
				For Each Document In ApplicationManager.Application.Documents
					Document.Close()
					Document = Nothing
				Next

				' Runs only once the application is known to exist, because it reads
				' ApplicationManager.Application and its process.
				ReduceAndMaximize()
			Catch ex As Editions.Common.Exceptions.WindowsApplicationException
				' A WindowsApplicationException from a called method already has its own number,
				' so it is rethrown with Throw, which keeps its stack trace.
				TraceHelp.FinTrace("PreInit", "CommonTasks")
				Throw
			Catch ex As Exception
				' Any other exception is wrapped so callers receive a single exception type
				' carrying PreInit_CommonTasks_Error.
				Dim excep As New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de préinitialisation d'une AU", ex)
				Trace.TraceError("Error : " & excep.ToString)
				excep.ErrorNumber = enuExceptionNumber.PreInit_CommonTasks_Error
				TraceHelp.FinTrace("PreInit", "CommonTasks")
				Throw excep
			End Try

			TraceHelp.FinTrace("PreInit", "CommonTasks")

		End Sub
#End Region

#Region "SaveParamApplication"
		''' <summary>
		''' This Tasks are work for all application
		''' </summary>
		''' <remarks></remarks>
		Friend Shared Function SaveParamApplication(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As UserParameters
			' Reused for both registry keys below and closed after each use.
			Dim key As Microsoft.Win32.RegistryKey = Nothing
			TraceHelp.DebutTrace("PreInit", "SaveParamApplication")
			Try
				Dim userParameters As New UserParameters
				' Takes a snapshot of Word's current document folder and user identity in a new
				' UserParameters.
				userParameters.OldDocumentPath = ApplicationManager.Application.Options.DefaultFilePath(Microsoft.Office.Interop.Word.WdDefaultFilePath.wdDocumentsPath)
				userParameters.UserAddress = ApplicationManager.Application.UserAddress
				userParameters.UserName = ApplicationManager.Application.UserName
				userParameters.UserInitials = ApplicationManager.Application.UserInitials
				' DisplayToolTips is assigned only when ScreenTipScheme exists, so the "0"
				' fallback is never used; if the value or the key is missing, the field keeps the
				' default of UserParameters.
				key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Common\Toolbars")
				If key IsNot Nothing Then
					If key.GetValue("ScreenTipScheme") IsNot Nothing Then
						userParameters.DisplayToolTips = CStr(key.GetValue("ScreenTipScheme", "0"))
					End If
					key.Close()
				End If

				' Opened writable because SQLSecurityCheck is overwritten below.
				key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Word\Options", True)
				If key IsNot Nothing Then
					If key.GetValue("SQLSecurityCheck") IsNot Nothing Then
						userParameters.SqlSecurity = CStr(key.GetValue("SQLSecurityCheck", "0"))
					Else
						' "-1" records that the value was absent, which keeps it distinct from a
						' stored value: a stored DWORD of 1 is read back as "1".
						userParameters.SqlSecurity = "-1"
					End If
					' Writes 0 as a DWORD whether or not a value was there, after its previous
					' state has been recorded; if the Options key itself is missing, nothing is
					' written and SqlSecurity keeps its default.
					key.SetValue("SQLSecurityCheck", "0", Microsoft.Win32.RegistryValueKind.DWord)
					key.Close()
				End If
				userParameters.MailingLabelDefaultLabelName = ApplicationManager.Application.MailingLabel.DefaultLabelName

				' The third argument is the label of the returned result in the trace.
				TraceHelp.FinTrace("PreInit", "SaveParamApplication", "userParameters")
				Return userParameters
			Catch ex As Editions.Common.Exceptions.WindowsApplicationException
				TraceHelp.FinTrace("PreInit", "SaveParamApplication")
				Throw
			Catch ex As Exception
				Dim excep As New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la sauvegarde des paramètres utilisateur liés à l'application", ex)
				Trace.TraceError("Error : " & excep.ToString)
				excep.ErrorNumber = enuExceptionNumber.PreInit_SaveParamApplication_Error
				TraceHelp.FinTrace("PreInit", "SaveParamApplication")
				Throw excep
			End Try

		End Function

#End Region

#Region "Reduce And Maximize"

		''' <summary>
		''' Makes Word visible, waits 100 ms, reads the main window handle of its process, then
		''' minimizes and maximizes that window in that order.
		''' </summary>
		Private Shared Sub ReduceAndMaximize()
			TraceHelp.DebutTrace("PreInit", "ReduceAndMaximize")
			Try
				If ApplicationManager.Application.Visible = False Then
					ApplicationManager.Application.Visible = True
				End If
				' Process caches properties such as MainWindowHandle; Refresh discards that cache
				' so the handle read below reflects the window after Visible was set.
				ApplicationManager.getProcess.Refresh()
				System.Threading.Thread.Sleep(100)
				Dim hwnd As IntPtr = ApplicationManager.getProcess.MainWindowHandle
				' A zero handle makes both calls fail and return False without raising, so the
				' method still completes normally.
				ShowWindow(hwnd, enuWindowShowStyle.ShowMinimized)
				ShowWindow(hwnd, enuWindowShowStyle.ShowMaximized)
			Catch ex As Editions.Common.Exceptions.WindowsApplicationException
				TraceHelp.FinTrace("PreInit", "ReduceAndMaximize")
				Throw
			Catch ex As Exception
				Dim excep As New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la réduction puis agrandissement de l'application", ex)
				excep.ErrorNumber = enuExceptionNumber.PreInit_ReduceAndMaximize_Error
				Trace.TraceError("Error : " & excep.ToString)
				TraceHelp.FinTrace("PreInit", "ReduceAndMaximize")
				Throw excep
			End Try
			TraceHelp.FinTrace("PreInit", "ReduceAndMaximize")

		End Sub

#End Region

#Region "isApplicationInstalled"
		''' <summary>
		''' IsAppliInstalled permet de vérifier l'installation de l'application sur le poste
		''' </summary>
		''' <returns>ReadyState</returns>
		''' <remarks></remarks>
		Friend Shared Function isApplicationInstalled(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
			' params is filled only on a failing branch; the Ok result carries no message.
			Dim params As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing
			Dim regKey As Microsoft.Win32.RegistryKey = Nothing
			Dim regSubKey As Microsoft.Win32.RegistryKey = Nothing
			TraceHelp.DebutTrace("PreInit", "isApplicationInstalled")
			Try
				' The checks run in this order: Word's application class found, then the Office 14.0 key, then
				' the user info key with UserName. The first one that fails returns
				' ShowDialogAndImmediateExit with its message.
				If Type.GetType("Microsoft.Office.Interop.Word.ApplicationClass, Microsoft.Office.Interop.Word", False) Is Nothing Then
					params = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent()
					With params
						.Message = resources.GetStringValue("General_Message_G")
						.Title = resources.GetStringValue("MessageBox_Title_Warning")
						.Buttons = MessageBoxButtons.OK
						.Icon = MessageBoxIcon.Exclamation
					End With
					TraceHelp.FinTrace("PreInit", "isApplicationInstalled", "ShowDialogAndImmediateExit")
					Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, params)
				End If
				' Only the existence of the key matters; it is closed at once when found.
				regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0")
				If regKey Is Nothing Then
					params = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent()
					With params
						' The same General_Message_H text is used for a missing Office key and for
						' missing user info below.
						.Message = resources.GetStringValue("General_Message_H")
						.Title = resources.GetStringValue("MessageBox_Title_Warning")
						.Buttons = MessageBoxButtons.OK
						.Icon = MessageBoxIcon.Exclamation
					End With
					TraceHelp.FinTrace("PreInit", "isApplicationInstalled", "ShowDialogAndImmediateExit")
					Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, params)
				Else
					regKey.Close()
				End If
				' The path comes from the resources; a key that exists but has no UserName value
				' fails the check in the same way as a missing key.
				regSubKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(resources.GetStringValue("var_registryPath_UserInfo"))
				If regSubKey Is Nothing OrElse regSubKey.GetValue("UserName") Is Nothing Then
					params = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent()
					With params
						.Message = resources.GetStringValue("General_Message_H")
						.Title = resources.GetStringValue("MessageBox_Title_Warning")
						.Buttons = MessageBoxButtons.OK
						.Icon = MessageBoxIcon.Exclamation
					End With
					TraceHelp.FinTrace("PreInit", "IsValidApplication", "ShowDialogAndImmediateExit")
					' The key is closed only if it was opened, because in the missing-key case it
					' is Nothing.
					If regSubKey IsNot Nothing Then regSubKey.Close()
					Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, params)
				Else
					regSubKey.Close()
				End If
				TraceHelp.FinTrace("PreInit", "isApplicationInstalled", "Ok")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			Catch ex As Editions.Common.Exceptions.WindowsApplicationException
				TraceHelp.FinTrace("PreInit", "isApplicationInstalled")
				Throw
			Catch ex As Exception
				Dim excep As New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isApplicationInstalled de préinitialisation d'une AU", ex)
				Trace.TraceError("Error : " & excep.ToString)
				excep.ErrorNumber = enuExceptionNumber.PreInit_isApplicationInstalled_Error
				TraceHelp.FinTrace("PreInit", "isApplicationInstalled")
				Throw excep
			End Try
		End Function

#End Region

#Region "Url Exist"
		''' <summary>
		''' Returns True when a response arrives within the timeout; any exception from GetResponse,
		''' such as an HTTP error status or a timeout, gives False. The Uri constructor and the
		''' DirectCast run before the Try, so a malformed address or a scheme that does not produce
		''' an HttpWebRequest throws to the caller.
		''' </summary>
		Private Shared Function urlExist(ByVal sUrlPath As String) As Boolean

			Dim uriOfHtmlFile As New Uri(sUrlPath)
			Dim request As System.Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(uriOfHtmlFile), HttpWebRequest)
			Dim response As WebResponse
			TraceHelp.DebutTrace("PreInit", "urlExist")
			Try
				'permet de W2008 (contrainte de l'authetification pour le fichier Htm)
				request.UseDefaultCredentials = True
				' Timeout is in milliseconds, so 10000 allows 10 seconds.
				request.Timeout = 10000
				response = request.GetResponse()

			Catch ex As Exception
				TraceHelp.FinTrace("PreInit", "urlExist")
				Return False
			Finally
				uriOfHtmlFile = Nothing
				request = Nothing
				response = Nothing
			End Try

			TraceHelp.FinTrace("PreInit", "urlExist")
			Return True

		End Function
#End Region

#Region "IsHtmlFileExist if the url is on http protocole"
		''' <summary>
		''' IsHtmlFileExist permet de vérifier si les fichiers d'apparence sont installés sur le postep
		''' </summary>
		''' <returns>ReadyState</returns>
		''' <remarks></remarks>
		Friend Shared Function IsHtmlFileExist(ByVal sPathResource As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
			' Created up front but filled only when the file is missing.
			Dim params As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
			TraceHelp.DebutTrace("PreInit", "IsHtmlFileExist")
			Try
				' sPathResource must be an absolute URI; a relative path such as "a.htm" makes the
				' constructor throw, and that exception is wrapped with
				' PreInit_IsHtmlFileExist_Error.
				Dim uriOfHtmlFile As New Uri(sPathResource)
				If uriOfHtmlFile.Scheme = Uri.UriSchemeFile Then
					Dim filesHtml As New FileInfo(uriOfHtmlFile.LocalPath)
					If Not filesHtml.Exists Then
						With params
							.Message = resources.GetStringValue("General_Message_AZ")
							.Title = resources.GetStringValue("MessageBox_Title_Warning")
							.Buttons = System.Windows.Forms.MessageBoxButtons.OK
							.Icon = MessageBoxIcon.Exclamation
						End With
						TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "ShowDialogAndImmediateExit")
						Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit, params)
					End If
				End If

				TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Ok")
				Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			Catch ex As Editions.Common.Exceptions.WindowsApplicationException
				TraceHelp.FinTrace("PreInit", "IsHtmlFileExist")
				Throw
			Catch ex As Exception
				Dim excep As New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'existence de l'application sur le poste", ex)
				excep.ErrorNumber = enuExceptionNumber.PreInit_IsHtmlFileExist_Error
				' Unlike the other methods, this one writes the error text through FinTrace rather
				' than Trace.TraceError.
				TraceHelp.FinTrace("PreInit", "IsHtmlFileExist", "Error : " & excep.ToString)
				Throw excep
			End Try

		End Function
#End Region

	End Class
#End Region

End Namespace
