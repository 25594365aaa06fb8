' Runs one HTML-based assigned unit through its phases. PreInit checks that the unit's page exists
' and opens the HTML container. Init copies and extracts the animation into the working folder and
' points the container at the page. Test reads variables from the container's "flash" element to
' score the answer and build the feedback message, and TestComplete empties the working folder and
' closes the container. Every phase traces entry and exit, passes WindowsApplicationException
' through unchanged and wraps any other exception with that phase's number. Every phase except
' Test ends by deferring to the base class; Test returns Ok itself.
Imports System.Windows.Forms
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools

Friend Class AU3x599016
	Inherits AssignedUnitModel

#Region "Members Declarations"

	''' <summary>
	''' One error number per phase, consecutive in phase order, so the number on a logged exception
	''' tells which phase failed.
	''' </summary>
	Private Enum enuExceptionNumber
		AU3x599016_PreInit_Error = 2204538
		AU3x599016_Init_Error = 2204539
		AU3x599016_InitComplete_Error = 2204540
		AU3x599016_PreTest_Error = 2204541
		AU3x599016_Test_Error = 2204542
		AU3x599016_TestComplete_Error = 2204543
	End Enum

#End Region

#Region "Properties Declarations"

	''' <summary>
	''' Marks the unit as HTML, matching the HtmlContainer that PreInit opens and Test reads from.
	''' </summary>
	Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
		Get
			Return enuAuType.Html
		End Get
	End Property

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property

	''' <summary>
	''' Re-exposes the base field pioPaths typed as Component.Paths; DirectCast throws
	''' InvalidCastException if the field holds another type, and the setter writes the same field,
	''' so the base class sees the same object.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return DirectCast(pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property

#End Region

#Region "Method Declarations"

#Region "Override Methods"

#Region "Composite Methods"

	Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim oCommon As Tools.Common = New Tools.Common
		Dim sURLMES As String

		TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

		Try
			' The page URL is BaseAnimatedAusUri followed by the MES reference folder and the page
			' file name, both read from the resources.
			sURLMES = oCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_MES_Reference"), Resources.GetStringValue("HtmlContainer_FileName_MES")})
			Dim oRs As Client.Plugin.Base.AssignedUnit.ReadyState = _
																My.Component.PreInit.IsHtmlFileExist(sURLMES, Resources)
			' Any state other than Ok is returned at once, so the container is not opened and
			' MyBase.PreInit is not called.
			If oRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return oRs
			End If
			' The container is opened only after the page is confirmed, and Init and Test later
			' work through this same HtmlContainer.
			My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
		Catch oApplicationException As WindowsApplicationException
			' An exception already of this type is rethrown unchanged so its own error number
			' survives; the trace is closed here because the FinTrace after the Try is skipped.
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw
		Catch oException As Exception
			Dim oAuException As WindowsApplicationException

			' Any other failure is wrapped with the class name and the inner exception, given this
			' phase's number, logged through Trace, and then thrown.
			oAuException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), oException)
			'Numéro d'erreur spécifique voir Enumération dans autre partie de code
			oAuException.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU3x599016_PreInit_Error)
			Trace.TraceError("Error : " & oAuException.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw oAuException
		End Try

		TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
		' Reached only when the page exists and the container is open; the base class then
		' supplies the final ready state.
		Return MyBase.PreInit()
	End Function

	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim oCommon As Tools.Common = New Tools.Common

		TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
		' Copie du fichier d'animation dans le répertoire de destination
		Dim oFolders As Client.Plugin.Base.Component.FolderInfos
		Dim oFiles As Client.Plugin.Base.Component.FileInfos
		Try
			oFolders = New Client.Plugin.Base.Component.FolderInfos
			' The source is the Anims subfolder of SourceFilePath, and the destination is the MES
			' reference folder inside the folder that TestComplete later empties.
			oFolders.SourceFolder = System.IO.Path.Combine(Paths.SourceFilePath, "Anims")
			oFolders.DestinationFolder = System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))

			' A single FileInfos pairs the source name with a destination name, so FileCopy copies
			' and renames exactly one file.
			oFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			oFolders.FileInfosList.Add(oFiles)

			Client.Plugin.Base.Component.FileSystem.FileCopy(oFolders)
			' Extraction reads the original file in the source folder, not the copy, and runs only
			' if FileCopy did not throw.
			Client.Plugin.Base.Component.FileSystem.ExtractFile(System.IO.Path.Combine(oFolders.SourceFolder, Resources.GetStringValue("File_SourceName_1")), oFolders.DestinationFolder, True)

			' The container is pointed at the page only after the copy and the extraction succeed;
			' a failure in either goes to the Catch and leaves the content path as it was.
			My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))
		Catch oApplicationException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw
		Catch oException As Exception
			Dim oAuException As WindowsApplicationException

			oAuException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oException)
			'Numéro d'erreur spécifique voir Enumération dans autre partie de code
			oAuException.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU3x599016_Init_Error)
			Trace.TraceError("Error : " & oAuException.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw oAuException
		Finally
			' Runs on both the success path and the failure path, clearing the locals before the
			' method returns or the exception leaves.
			oFolders = Nothing
			oFiles = Nothing
			oCommon = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
		Return MyBase.Init()
	End Function

	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		' Adds only entry and exit tracing before handing over to MyBase.InitComplete.
		TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
		Try
		Catch oApplicationException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw
		Catch oException As Exception
			Dim oAuException As WindowsApplicationException

			oAuException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oException)
			'Numéro d'erreur spécifique voir Enumération dans autre partie de code
			oAuException.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU3x599016_InitComplete_Error)
			Trace.TraceError("Error : " & oAuException.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw oAuException
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function

	Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		' Adds only entry and exit tracing before handing over to MyBase.PreTest.
		TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

		Try
		Catch oApplicationException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw
		Catch oException As Exception
			Dim oAuException As WindowsApplicationException

			oAuException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), oException)
			'Numéro d'erreur spécifique voir Enumération dans autre partie de code
			oAuException.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU3x599016_PreTest_Error)
			Trace.TraceError("Error : " & oAuException.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw oAuException
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
		Return MyBase.PreTest()
	End Function

	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim bNoCheck As Boolean
		TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

		Dim sItemsChecked As String
		Dim sItemsNotChecked As String
		Try
			' result is ByRef and is replaced with a new Result on every call, so any object the
			' caller passed in is dropped.
			result = New Client.Plugin.Interfaces.AssignedUnit.Result
			' The score is all or nothing: the "Bravo" variable converted to Boolean gives 100
			' when True and 0 otherwise, and a Nothing value converts to False and scores 0.
			result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
											   "GetVariable", _
											   New Object() {"Bravo"})) = True, 100, 0)
			' NoCheck is read before the branch but only chooses the message when the score is 0.
			bNoCheck = CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
											   "GetVariable", _
											   New Object() {"NoCheck"}))
			' Example: Bravo True gives 100 and Html_WellDone_MES with the checked items; Bravo
			' False and NoCheck True give 0 and Html_Response_A_MES with the unchecked items;
			' Bravo False and NoCheck False give 0 and Html_Response_B_MES.
			If result.Score = 100 Then
				sItemsChecked = Convert.ToString(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
											   "GetVariable", _
											   New Object() {"ItemsChecked"}))
				' The checked items are HTML-encoded, like the not-checked list below.
				result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), My.Component.Test.HtmlEncode(sItemsChecked))
			Else
				' Only the list that the chosen message needs is read from the element.
				sItemsNotChecked = Convert.ToString(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
											   "GetVariable", _
											   New Object() {"ItemsNotChecked"}))
				If bNoCheck Then
					result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(sItemsNotChecked))
				Else
					result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(sItemsNotChecked))
				End If
			End If

		Catch oApplicationException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw
		Catch oException As Exception
			Dim oAuException As WindowsApplicationException

			oAuException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), oException)
			'Numéro d'erreur spécifique voir Enumération dans autre partie de code
			oAuException.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU3x599016_Test_Error)
			Trace.TraceError("Error : " & oAuException.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw oAuException
		End Try
		' Returns Ok itself instead of calling MyBase.Test, and the closing trace is tagged "Ok";
		' the outcome travels only in result.
		TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
	End Function

	Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		' Filled only when the working folder cannot be emptied; it describes the warning dialog
		' that is handed back to the caller.
		Dim oMsgBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

		TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
		Try
			Try
				' The inner Try catches any failure of the emptying, so that failure never reaches
				' the wrapping handlers below.
				Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))
			Catch oExc As Exception
				With oMsgBoxContent
					.Message = Resources.GetStringValue("General_Message_AO")
					.Title = Resources.GetStringValue("MessageBox_Title_Warning")
					.Buttons = MessageBoxButtons.OK
					.Icon = MessageBoxIcon.Exclamation
				End With

				TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
				' On this path the container stays open and MyBase.TestComplete is not called; the
				' caller receives a state asking it to show the dialog and wait.
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.ShowDialogAndWaitForManualAction, oMsgBoxContent)
			End Try
			' The container is closed only after the folder has been emptied.
			My.Component.ApplicationManager.CloseHtmlContainer()
		Catch oApplicationException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw
		Catch oException As Exception
			Dim oAuException As WindowsApplicationException

			oAuException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), oException)
			'Numéro d'erreur spécifique voir Enumération dans autre partie de code
			oAuException.ErrorNumber = Convert.ToInt32(enuExceptionNumber.AU3x599016_TestComplete_Error)
			Trace.TraceError("Error : " & oAuException.ToString)
			TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw oAuException
		End Try
		TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
		Return MyBase.TestComplete()
	End Function

#End Region

#End Region

#End Region

End Class
