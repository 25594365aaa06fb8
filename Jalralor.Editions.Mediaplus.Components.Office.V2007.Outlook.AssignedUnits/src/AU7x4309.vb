' Drives one Outlook assignment through the plugin lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, grading whether an out-of-office option is checked in a dialog
' box. PreInit closes leftover dialogs, saves the user's settings and classifies the default store
' into the nested ResourceManager. Test reads that classification and the live dialog window to
' set a score of 0 or 100 with a resource message. TestComplete restores the saved settings and
' closes the dialogs again. Every phase wraps unexpected errors in a WindowsApplicationException
' that carries a phase-specific number, and rethrows WindowsApplicationException unchanged.
Option Strict On
Option Explicit On

Imports System.Diagnostics
Imports System.ComponentModel
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.AssignedUnits.Tools

Friend Class AU7x4309
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' PreInit fills these user parameters through SaveParamUser, and TestComplete gives them back
    ''' through RestoreParamUser, so both phases must run on the same instance.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    ''' <summary>
    ''' Looks up, shows, closes and inspects native dialog windows by title, using handles that are
    ''' zero when no window is found.
    ''' </summary>
    Private pioDialogBox As New Tools.DialogBox

    Private pieStateStore As enuStoreType


#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    Protected Shadows Property Paths() As V2007.Outlook.Component.Paths
        Get
            Return CType(pioPaths, V2007.Outlook.Component.Paths)
        End Get
        Set(ByVal value As V2007.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property


#End Region

#Region "Procedures & functions"
    ''' <summary>
    ''' Returns early with a non-Ok ReadyState when a common check fails, and only reaches
    ''' MyBase.PreInit when every step has passed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()

        Try
            Dim strDialogBox As String()
            Dim hWnd As IntPtr
            Dim i As Integer

            ' The resource holds dialog titles separated by semicolons, and each open one is
            ' closed so the learner starts from a clean window state.
            strDialogBox = pioResources.GetStringValue("var_dialogboxnames").Split(";"c)
            For i = 0 To strDialogBox.Length - 1
                hWnd = pioDialogBox.getHwndWindow(strDialogBox(i))
                If hWnd.ToInt32 <> 0 Then
                    pioDialogBox.closeWindow(hWnd)
                End If
            Next

            ' Checks after the close loop that no dialog is still open, and stops there if one is.
            Dim prd As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsDialogBoxClosed(pioResources)
            If prd.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return prd
            End If

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            prd = My.Component.PreInit.CommonTasks(pioResources.ApplicationProcessName, pioResources)
            If prd.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return prd
            End If


            ' Outlook not on Exchange with no accounts gives None. If the store is Exchange,
            ' neither branch runs and the type keeps its initial Exchange value.
            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = Microsoft.Office.Interop.Outlook.OlExchangeStoreType.olNotExchange And _
               My.Component.ApplicationManager.Application.Session.Accounts.Count = 0 Then

                CType(pioResources, AU7x4309.ResourceManager).DefaultStoreType = enuStoreType.None
            End If

            ' For example, a non-Exchange default store with 2 accounts gives OtherAccount. The
            ' cast only succeeds because SetResource created the nested ResourceManager type.
            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = Microsoft.Office.Interop.Outlook.OlExchangeStoreType.olNotExchange And _
               My.Component.ApplicationManager.Application.Session.Accounts.Count > 0 Then

                CType(pioResources, AU7x4309.ResourceManager).DefaultStoreType = enuStoreType.OtherAccount
            End If

            ' Runs after the store classification and before the inbox is shown, so the settings
            ' are saved before anything else changes on screen.
            My.Component.PreInit.SaveParamUser(pioUserParameters, pioResources)

            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)
            My.Component.PreInit.FinalTasks(pioResources)

        Catch oEx As WindowsApplicationException
            ' Rethrown as is so that its error number from deeper calls is kept and not replaced
            ' by this phase's number.
            Throw

        Catch oEx As Exception
            ' Any other exception is wrapped with this phase's number, traced, and thrown, so
            ' callers see only WindowsApplicationException.
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
            'Spécifie le numéro d'erreur
            oWinEx.ErrorNumber = enuExceptionNumber.AU7x4309_PreInit_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            Throw oWinEx

        Finally
            ' Runs on early returns and on exceptions too, which keeps the trace indentation
            ' balanced.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTargetFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()

        Dim moFileInfos As FileInfos
        Dim moFolderInfos As FolderInfos
        Dim moDestinationFolderInfos As FolderInfos

        Try
            ' Gestion du fichier source
            moFolderInfos = New FolderInfos

            moFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Indexes Paths with the resource manager to get the destination folder. Neither
            ' folder value is read again in this method.
            moFolderInfos.DestinationFolder = Paths(pioResources)

            ' Brings the explorer's current folder back into view before the Init final tasks run.
            pioCommon.displayFolder(oFolder:=My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks(pioResources)

        Catch oEx As WindowsApplicationException
            Throw

        Catch oEx As Exception
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            'Spécifie le numéro d'erreur
            oWinEx.ErrorNumber = enuExceptionNumber.AU7x4309_Init_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            Throw oWinEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")

            moFolderInfos = Nothing
            moFileInfos = Nothing
            moDestinationFolderInfos = Nothing
        End Try

        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Has no checks of its own and only keeps the shared error wrapping before deferring to the
    ''' base class.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim popAction As Microsoft.Office.Core.CommandBarPopup = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()

        Try

        Catch oEx As WindowsApplicationException
            Throw

        Catch oEx As Exception
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            'Spécifie le numéro d'erreur
            oWinEx.ErrorNumber = enuExceptionNumber.AU7x4309_InitComplete_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            Throw oWinEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")

        End Try

        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Runs the shared pre-test checks and then requires an open explorer, so Activate is only
    ''' reached when both return Ok.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTargetFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oTarget As Microsoft.Office.Interop.Outlook.AppointmentItem = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        Try
            Dim rd As Client.Plugin.Base.AssignedUnit.ReadyState
            rd = My.Component.PreTest.CommonTasks(pioResources)
            If rd.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rd
            End If

            rd = My.Component.PreTest.hasExplorer(pioResources)
            If rd.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rd
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

        Catch oEx As WindowsApplicationException
            Throw

        Catch oEx As Exception
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            'Spécifie le numéro d'erreur
            oWinEx.ErrorNumber = enuExceptionNumber.AU7x4309_PreTest_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            Throw oWinEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try

        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' The score is decided by the first failing check: a non-Exchange store, then a missing
    ''' dialog, then no checked option. Each failure sets a score of 0 and returns Ok, so failing
    ''' the assignment is not an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()

        ' Created before the Try, so the result is never Nothing once the first check runs.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try


            ' PreInit's classification drives this. None and OtherAccount both end here with the
            ' not-Exchange message.
            If CType(pioResources, AU7x4309.ResourceManager).DefaultStoreType <> enuStoreType.Exchange Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NotExchange")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only the first title in the list is looked for; the others are only closed in
            ' PreInit and TestComplete.
            Dim strDialogBox As String() = pioResources.GetStringValue("var_dialogboxnames").Split(";"c)
            Dim hWnd As IntPtr = pioDialogBox.getHwndWindow(strDialogBox(0))

            ' A zero handle means the dialog is not open, which counts as not having set the
            ' option.
            If hWnd.ToInt32 = 0 Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' VB And does not short-circuit, so all three option names are checked. The score is 0
            ' only when none of them is checked, and one checked option is enough to pass.
            If Not pioDialogBox.isCheckedButtonOutOfOffice(hWnd, _
                                                           pioResources.GetStringValue("var_optionname")) And _
               Not pioDialogBox.isCheckedButtonOutOfOffice(hWnd, _
                                                           pioResources.GetStringValue("var_optionname1")) And _
                Not pioDialogBox.isCheckedButtonOutOfOffice(hWnd, _
                                                           pioResources.GetStringValue("var_optionname2")) Then

                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_B")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Reached only when the store is Exchange, the dialog is open and at least one option
            ' is checked.
            result.Score = 100
            result.Message = pioResources.HtmlWellDone


        Catch oEx As WindowsApplicationException
            Throw

        Catch oEx As Exception
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            'Spécifie le numéro d'erreur
            oWinEx.ErrorNumber = enuExceptionNumber.AU7x4309_Test_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            Throw oWinEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        ' Test returns its own Ok state instead of the base class result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Restores the user's settings before closing the dialogs, so the restore runs while they are
    ''' still open.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim hWnd As IntPtr

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()

        Try

            Dim prd As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(pioResources)
            If prd.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return prd
            End If

            'Remise en place des paramètres Utilisateur
            My.Component.TestComplete.RestoreParamUser(pioUserParameters)

            ' Split always returns at least one element, so the loop body, and with it the i = 0
            ' branch, runs at least once.
            Dim strDialogBox As String() = pioResources.GetStringValue("var_dialogboxnames").Split(";"c)
            For i As Integer = 0 To strDialogBox.Length - 1

                ' Finds the explorer by its current caption and maximizes it once, before any
                ' dialog is closed.
                If i = 0 Then
                    hWnd = pioDialogBox.getHwndWindow(My.Component.ApplicationManager.Application.ActiveExplorer.Caption)
                    pioDialogBox.showHwndWindow(hWnd, Tools.DialogBox.enuWindowShowStyle.ShowMaximized)
                End If

                ' Closes each listed dialog that is still open, so the listed dialogs are not left
                ' open after the assignment.
                hWnd = pioDialogBox.getHwndWindow(strDialogBox(i))
                If hWnd.ToInt32 <> 0 Then
                    pioDialogBox.closeWindow(hWnd)
                End If

            Next

            My.Component.TestComplete.FinalTasks(pioResources)

        Catch oEx As WindowsApplicationException
            Throw

        Catch oEx As Exception
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
            'Spécifie le numéro d'erreur
            oWinEx.ErrorNumber = enuExceptionNumber.AU7x4309_TestComplete_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            Throw oWinEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        Return MyBase.TestComplete()
    End Function


#End Region

    ''' <summary>
    ''' None is a non-Exchange default store with no accounts, and OtherAccount is a non-Exchange
    ''' default store with at least one account.
    ''' </summary>
    Friend Enum enuStoreType
        None
        Exchange
        OtherAccount
    End Enum


    ''' <summary>
    ''' Replaces the base resource manager with the nested subtype, keyed by this class's name.
    ''' Every DefaultStoreType cast in this class depends on this.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As Reflection.Assembly)
        MyBase.pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

    ''' <summary>
    ''' Adds the store classification to the base resources and uses it to pick the question text.
    ''' </summary>
    Public Class ResourceManager
        Inherits Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        ''' <summary>
        ''' Starts as Exchange, so until PreInit reclassifies it, Test and HtmlQuery act as if the
        ''' store were Exchange.
        ''' </summary>
        Private pieStateStore As enuStoreType = enuStoreType.Exchange

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' Picks the question variant that matches the stored classification, so non-Exchange users
        ''' see the Html_Query_NotExchange text.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                If Me.DefaultStoreType <> AU7x4309.enuStoreType.Exchange Then
                    Return GetStringValue("Html_Query_NotExchange")
                Else
                    Return GetStringValue("Html_Query")
                End If
            End Get
        End Property

        Public Property DefaultStoreType() As AU7x4309.enuStoreType
            Get
                Return pieStateStore
            End Get
            Set(ByVal value As AU7x4309.enuStoreType)
                pieStateStore = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Gives each lifecycle phase its own consecutive number, so a wrapped exception shows which
    ''' phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4309_PreInit_Error = 2044022
        AU7x4309_Init_Error = 2044023
        AU7x4309_InitComplete_Error = 2044024
        AU7x4309_PreTest_Error = 2044025
        AU7x4309_Test_Error = 2044026
        AU7x4309_TestComplete_Error = 2044027
    End Enum
End Class
