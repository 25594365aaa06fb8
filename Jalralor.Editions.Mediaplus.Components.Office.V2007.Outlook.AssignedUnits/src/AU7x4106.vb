Option Strict On

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports System.Runtime.InteropServices
Imports office = Microsoft.Office.Interop.Office
Imports msoutl = Microsoft.Office.Interop.Outlook
Imports Interfaces = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component

''' <summary>
''' Exercise step where the learner must turn on a read receipt and leave the delivery report
''' off. The phases run PreInit, Init, InitComplete, PreTest, Test, then TestComplete.
''' </summary>
Friend Class AU7x4106
	Inherits V1.AssignedUnit.Manager


#Region "Variables"
	''' <summary>
	''' Liste des variables privées en lecture seule
	''' </summary>
	''' <remarks></remarks>
	Friend Enum enuExceptionNumber As Integer
		''' <summary>
		''' One error number per phase. Each phase wraps any other exception into a
		''' WindowsApplicationException carrying its own number.
		''' </summary>
		AU7x4106_PreInit_Error = 2043766
		AU7x4106_Init_Error = 2043767
		AU7x4106_InitComplete_Error = 2043768
		AU7x4106_PreTest_Error = 2043769
		AU7x4106_Test_Error = 2043770
		AU7x4106_TestComplete_Error = 2043771
	End Enum
#End Region

#Region "Variables"

	''' <summary>
	''' Variables privées contenant les paramètres utilisateurs
	''' </summary>
	''' <remarks></remarks>
	Dim pioUserParameters As New Tools.UserParameters
	''' <summary>
	''' Variables privées contenant les répertoires JALRALOR
	''' </summary>
	''' <remarks></remarks>
	Dim pioJalralorManager As New Tools.JalralorFolderManager
	Dim pioCommon As New Tools.Common
	Dim sEntryId As String = ""
	''' <summary>
	''' Variables privées contenant le handle de l'application
	''' </summary>
	''' <remarks></remarks>
	Dim hwndTopMost As IntPtr
	Dim pioDialogBox As New Tools.DialogBox
#End Region
	Overrides ReadOnly Property Guid() As Guid
		Get
		End Get
	End Property
	''' <summary>
	''' Shadows the base property and casts the shared pioPaths to this component's Paths type.
	''' </summary>
	Protected Shadows Property Paths() As Paths
		Set(ByVal value As Paths)
			pioPaths = value
		End Set
		Get
			Return CType(pioPaths, Paths)
		End Get
	End Property

	''' <summary>
	''' Accesseur de la pre méthode Init de la classe.  
	''' </summary>
	''' <returns>Retourne un entier
	''' </returns>
	''' <remarks>Cette méthode est systematiquement appellée avant la méthode Init.  
	''' </remarks>
	Public Overrides Function PreInit() As ReadyState

		Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
		Trace.Indent()
		' Each check returns early on a non-Ok state. The user's settings are then neither
		' saved nor changed, and MyBase.PreInit is not reached.
		Try

			Dim oReadyState As ReadyState
			'test si l'application Outlook est valide (exemple si la version est correcte)
			oReadyState = My.Component.PreInit.IsValidApplication(Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return oReadyState
			End If

			oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return oReadyState
			End If

			My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

			oReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return oReadyState
			End If

			' Settings are saved before the inbox is shown, so TestComplete can restore the
			' state the user had.
			My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

			pioCommon.displayExplorer(msoutl.OlDefaultFolders.olFolderInbox, msoutl.OlWindowState.olMaximized)

			My.Component.PreInit.FinalTasks(Resources)

		Catch ex As WindowsApplicationException
			' A WindowsApplicationException is rethrown unchanged so the error number it
			' already carries is kept.
			Throw
		Catch ex As Exception
			Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			excep.ErrorNumber = CInt(enuExceptionNumber.AU7x4106_PreInit_Error)
			Trace.TraceError("Error : " & excep.ToString)
			Throw excep
		Finally
			Trace.Unindent()
			Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")

		End Try

		' Only reached when every check above returned Ok.
		Return MyBase.PreInit()

	End Function

	''' <summary>
	''' Accesseur de la méthode Init de la classe.  
	''' </summary>
	''' <returns>Retourne un entier
	''' </returns>
	''' <remarks>NA  
	''' </remarks>
	Public Overrides Function Init() As ReadyState

		Dim folder As msoutl.MAPIFolder = Nothing
		Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
		Trace.Indent()

		Dim oFileInfos As FileInfos
		Dim oFolderInfos, oOtherFolderInfos As FolderInfos
		Try

			oFolderInfos = New FolderInfos()
			oFolderInfos.SourceFolder = Paths.SourceFilePath
			oFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)
			pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

			My.Component.Init.FinalTasks(Resources)
		Catch ex As WindowsApplicationException
			Throw
		Catch ex As Exception
			Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			excep.ErrorNumber = CInt(enuExceptionNumber.AU7x4106_Init_Error)
			Trace.TraceError("Error : " & excep.ToString)
			Throw excep
		Finally
			Trace.Unindent()
			Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
			oFolderInfos = Nothing
			oFileInfos = Nothing
			oOtherFolderInfos = Nothing
		End Try
		Return MyBase.Init()
	End Function

	''' <summary>
	''' Accesseur de la Post méthode Init de la classe.  
	''' </summary>
	''' <returns>Retourne un entier
	''' </returns>
	''' <remarks>Cette méthode est systematiquement appellée après la méthode Init.  
	''' </remarks>
	Public Overrides Function InitComplete() As ReadyState

		Dim Mail As msoutl.MailItem = Nothing
		Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
		Trace.Indent()

		Try
			' The mail starts with both receipts off. A score of 100 needs the learner to turn
			' on the read receipt and leave the delivery report off.
			Mail = CType(My.Component.ApplicationManager.Application.CreateItem(msoutl.OlItemType.olMailItem), msoutl.MailItem)

			Mail.Body = Resources.GetStringValue("mail-A_body")
			Mail.To = Resources.GetStringValue("mail-A_to")
			Mail.Subject = Resources.GetStringValue("mail-A_subject")

			Mail.ReadReceiptRequested = False
			Mail.OriginatorDeliveryReportRequested = False

			' The "JALRALOR" user property tags this mail. PreTest and Test find it by this
			' name among the open inspectors, so the name must match in all three places.
			Mail.UserProperties.Add("JALRALOR", msoutl.OlUserPropertyType.olText)
			Mail.Display()

			Mail.GetInspector.Activate()
			Mail.GetInspector.WindowState = msoutl.OlWindowState.olMaximized

			' The main window handle is recorded after the mail is shown. PreTest checks that
			' this window is still the active one.
			hwndTopMost = My.Component.ApplicationManager.getProcess.MainWindowHandle

		Catch ex As WindowsApplicationException
			Throw
		Catch ex As Exception
			Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			excep.ErrorNumber = CInt(enuExceptionNumber.AU7x4106_InitComplete_Error)
			Trace.TraceError("Error : " & excep.ToString)
			Throw excep

		Finally

			' Clearing the variable only drops the reference here. The mail stays open in its
			' inspector for the learner.
			Mail = Nothing
			Trace.Unindent()
			Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")

		End Try
		Return MyBase.InitComplete()
	End Function

	''' <summary>
	''' Accesseur de la méthode PreTest de la classe.  
	''' </summary>
	''' <returns>Retourne un entier
	''' </returns>
	''' <remarks>Cette méthode est systematiquement appellée avant la méthode Test.  
	''' </remarks>
	Public Overrides Function PreTest() As ReadyState

		Dim folder As msoutl.MAPIFolder = Nothing
		Dim Mail As msoutl.MailItem = Nothing
		Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
		Trace.Indent()

		Try

			Dim oReadyState As ReadyState

			oReadyState = My.Component.PreTest.CommonTasks(Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return oReadyState
			End If

			oReadyState = My.Component.PreTest.hasExplorer(Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return oReadyState
			End If

			My.Component.ApplicationManager.Activate()

			' Mail is not used before isObjectOpened has checked it, so a closed mail ends the
			' phase with that check's state.
			Mail = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", msoutl.OlItemType.olMailItem), msoutl.MailItem)
			oReadyState = My.Component.PreTest.isObjectOpened(Mail, Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return oReadyState
			End If

			oReadyState = My.Component.PreTest.isActiveWindow(hwndTopMost, Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Return oReadyState
			End If

			Mail.GetInspector.WindowState = msoutl.OlWindowState.olMaximized 'arrive sur ecran avec focus

		Catch ex As WindowsApplicationException
			Throw
		Catch ex As Exception
			Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			excep.ErrorNumber = CInt(enuExceptionNumber.AU7x4106_PreTest_Error)
			Trace.TraceError("Error : " & excep.ToString)
			Throw excep
		Finally

			Mail = Nothing
			Trace.Unindent()
			Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")

		End Try

		Return MyBase.PreTest()

	End Function


	''' <summary>
	''' Accesseur de la méthode Test de la classe.  
	''' </summary>
	''' <returns>Retourne un entier
	''' </returns>
	''' <remarks>NA  
	''' </remarks>
	Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState


		Dim Mail As msoutl.MailItem = Nothing
		Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
		Trace.Indent()

		' The result is replaced before the Try, so the caller holds a new Result even when
		' the test throws.
		result = New Interfaces.AssignedUnit.Result

		Try
			Mail = CType(pioCommon.getObjectTaggedFromInspector("JALRALOR", msoutl.OlItemType.olMailItem), msoutl.MailItem)
			' The read receipt is checked first, so a mail with neither option gets response
			' A. A read receipt with a delivery report gets response B and 0. A read receipt
			' alone gets 100.
			If Not Mail.ReadReceiptRequested Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				' Returning inside the Try still runs the Finally, so the trace indentation
				' stays balanced.
				Return New ReadyState(ReadyState.EnuReadyState.Ok)

			End If
			If Mail.OriginatorDeliveryReportRequested = True Then

				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)

			End If


			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			Throw
		Catch ex As Exception
			Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			excep.ErrorNumber = CInt(enuExceptionNumber.AU7x4106_Test_Error)
			Trace.TraceError("Error : " & excep.ToString)
			Throw excep
		Finally

			Mail = Nothing
			Trace.Unindent()
			Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
		End Try
		' Test returns Ok itself and does not call the base Test.
		Return New ReadyState(ReadyState.EnuReadyState.Ok)

	End Function

	''' <summary>
	''' Accesseur de la post méthode Test de la classe.  
	''' </summary>
	''' <returns>Retourne un entier
	''' </returns>
	''' <remarks>Cette méthode est systematiquement appellée après la méthode Test.  
	''' </remarks>
	Public Overrides Function TestComplete() As ReadyState
		Dim folder As msoutl.MAPIFolder = Nothing
		Dim Mail As msoutl.MailItem = Nothing
		Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
		Trace.Indent()

		Try
			' Settings are restored only when the "Outlook.Application.12" ProgID is
			' registered. Otherwise only MyBase.TestComplete runs.
			If Not (Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing) Then

				Dim oReadyState As ReadyState
				oReadyState = My.Component.TestComplete.CommonTasks(Resources)
				' A non-Ok state returns before RestoreParamUser, so the saved settings are
				' not restored on that path.
				If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oReadyState

				My.Component.TestComplete.RestoreParamUser(pioUserParameters)

				My.Component.TestComplete.FinalTasks(Resources)
			End If

		Catch ex As WindowsApplicationException
			Throw
		Catch ex As Exception
			Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			excep.ErrorNumber = CInt(enuExceptionNumber.AU7x4106_TestComplete_Error)
			Trace.TraceError("Error : " & excep.ToString)
			Throw excep
		Finally
			Mail = Nothing
			Trace.Unindent()
			Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
		End Try
		Return MyBase.TestComplete()

	End Function

End Class
