' Runs one Outlook exercise through the plugin lifecycle overrides, from PreInit to TestComplete,
' and grades it by whether a popup menu captioned with the var_menuname resource exists and holds
' items. PreInit checks the application and dialogs, then saves user parameters into
' pioUserParameters. InitComplete deletes any existing matching menu, Test finds it again through
' getMenuBar and scores it, and TestComplete restores the saved parameters and deletes the menu.
' Each phase wraps exceptions other than WindowsApplicationException in one carrying its own
' enuExceptionNumber. Every phase but Test ends by returning the base class result when nothing
' stops it early.
Imports System.Runtime.InteropServices
Imports jalralor.Editions.Common.FileManagement
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component
Imports Microsoft.Vbe.Interop
Imports Jalralor.Editions.Common.Win32
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Common
Imports Forms = System.Windows.Forms

Friend Class AU7x4307
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Numbers run on from 2044007, so Init_Error is 2044008 and TestComplete_Error is 2044012;
    ''' inserting a member shifts every later value.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4307_PreInit_Error = 2044007
        AU7x4307_Init_Error
        AU7x4307_InitComplete_Error
        AU7x4307_PreTest_Error
        AU7x4307_Test_Error
        AU7x4307_TestComplete_Error
    End Enum


    ''' <summary>
    ''' QuickSearchDialogBox and SaveParamUser work on this object during PreInit, and TestComplete
    ''' hands it to RestoreParamUser, so the same instance must live from PreInit to TestComplete.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters 'objet contenant les paramètres utilisateur modifiés par la surcharge
    Private pioJalralorManager As New Tools.JalralorFolderManager  'objet gerant les dossiers JALRALOR dans Outlook
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#Region "Pre Initialization"
    ''' <summary>
    ''' Requires implementation for toolbox initializations
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every phase brackets its body with DEBUT/FIN trace lines and an indent that its Finally
        ' block undoes, so the trace stays balanced even when a check returns early or an
        ' exception escapes.
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        Try
            Dim rBuffer As ReadyState

            ' Each check returns a ReadyState, and the first one that is not Ok is returned at
            ' once; that skips the remaining steps and MyBase.PreInit, while Finally still runs.
            rBuffer = My.Component.PreInit.IsValidApplication(Resources)
            If rBuffer.ReadyState <> ReadyState.EnuReadyState.Ok Then Return rBuffer

            rBuffer = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If rBuffer.ReadyState <> ReadyState.EnuReadyState.Ok Then Return rBuffer

            ' Runs on pioUserParameters before SaveParamUser stores them, so whatever it sets is
            ' part of what gets saved.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            rBuffer = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If rBuffer.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rBuffer

            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            'affichage de l'explorateur outlook
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            My.Component.PreInit.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException passes through unwrapped, which keeps an error number
            ' set deeper down; any other exception is wrapped below with this phase's number.
            Throw ' leave unchanged
        Catch ex As Exception
            Dim oBaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            oBaseEx.ErrorNumber = enuExceptionNumber.AU7x4307_PreInit_Error
            'Manage exceptions raised in this method
            Trace.TraceError("Error : " & oBaseEx.ToString)
            Throw oBaseEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreInit")
        End Try
        ' Reached only when no check returned early and no exception was thrown.
        Return MyBase.PreInit() 'force Superclass treatment before conclude. Reserved for future use (update)
    End Function

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' Requires implementation for code initializations
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()
        Dim roFileInfos As FileInfos
        Dim roPaths, roDestinationPaths As FolderInfos
        Try
            roPaths = New FolderInfos

            roPaths.SourceFolder = Paths.SourceFilePath
            roPaths.DestinationFolder = Paths(Resources)

            ' Casts the host application to Outlook's Application to reach the active explorer.
            ' When no explorer is open, ActiveExplorer returns Nothing, the member access throws,
            ' and the Catch wraps the error as AU7x4307_Init_Error.
            pioCommon.displayFolder(CType(CType(My.Component.ApplicationManager.Application, Application).ActiveExplorer, Explorer).CurrentFolder)

            My.Component.Init.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            Throw ' leave unchanged
        Catch ex As Exception
            Dim oBaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oBaseEx.ErrorNumber = enuExceptionNumber.AU7x4307_Init_Error
            'Manage exceptions raised in this method
            Trace.TraceError("Error : " & oBaseEx.ToString)
            Throw oBaseEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".Init")
            roPaths = Nothing
            roFileInfos = Nothing
            roDestinationPaths = Nothing
        End Try
        Return MyBase.Init() 'force Superclass treatment before conclude. Reserved for future use (update)
    End Function

    ''' <summary>
    ''' Requires implementation if your class manages user interface 
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim roMenuItem As CommandBarPopup = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()
        Try
            ' Removes any matching menu that already exists, so a menu that Test later finds was
            ' created after this phase.
            roMenuItem = getMenuBar()
            If roMenuItem IsNot Nothing Then roMenuItem.Delete()
        Catch ex As WindowsApplicationException
            Throw ' leave unchanged
        Catch ex As Exception
            Dim oBaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oBaseEx.ErrorNumber = enuExceptionNumber.AU7x4307_InitComplete_Error
            'Manage exceptions raised in this method
            Trace.TraceError("Error : " & oBaseEx.ToString)
            Throw oBaseEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".InitComplete")
        End Try
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Pre Test"

    ''' <summary>
    ''' Requires implementation if your class provides a correction
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()
        Try
            Dim rBuffer As ReadyState

            rBuffer = My.Component.PreTest.CommonTasks(Resources)
            If rBuffer.ReadyState <> ReadyState.EnuReadyState.Ok Then Return rBuffer

            ' PreTest activates the application only after both checks return Ok.
            rBuffer = My.Component.PreTest.hasExplorer(Resources)
            If rBuffer.ReadyState <> ReadyState.EnuReadyState.Ok Then Return rBuffer

            My.Component.ApplicationManager.Activate()
        Catch ex As WindowsApplicationException
            Throw ' leave unchanged
        Catch ex As Exception
            Dim oBaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            oBaseEx.ErrorNumber = enuExceptionNumber.AU7x4307_PreTest_Error
            'Manage exceptions raised in this method
            Trace.TraceError("Error : " & oBaseEx.ToString)
            Throw oBaseEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreTest")
        End Try
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Requires implementation to provide the answer evaluation.
    ''' </summary>
    ''' <param name="result">
    ''' Output : Returns the score and the message to display
    ''' </param>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim roMenuItem As CommandBarPopup = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()
        ' The Result is replaced before the Try, so the caller gets a fresh object even when an
        ' exception escapes.
        result = New Interfaces.AssignedUnit.Result
        Try
            roMenuItem = getMenuBar()
            ' No matching popup gives a score of 0 with Html_Response_A, and a popup with no
            ' controls gives 0 with Html_Response_B. A popup holding at least one control gives
            ' 100 with the well-done message; for example, two items give Count 2 and a score of
            ' 100.
            If roMenuItem Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                If roMenuItem.Controls.Count = 0 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = 100
                    result.Message = Resources.HtmlWellDone
                End If
            End If
        Catch ex As WindowsApplicationException
            Throw ' leave unchanged
        Catch ex As Exception
            Dim oBaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            oBaseEx.ErrorNumber = enuExceptionNumber.AU7x4307_Test_Error
            'Manage exceptions raised in this method
            Trace.TraceError("Error : " & oBaseEx.ToString)
            Throw oBaseEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".Test")
        End Try
        ' Test never calls MyBase.Test; the 100-point path ends here after Finally has run.
        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "Test Complete"

    ''' <summary>
    ''' Requires implementation if your class manages user interface
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim roMenuItem As CommandBarPopup = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()
        Try
            ' Cleanup runs only when this ProgID lookup returns something. Otherwise the phase
            ' goes straight to MyBase.TestComplete without restoring parameters or deleting the
            ' menu.
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then
                Dim rBuffer As ReadyState

                rBuffer = My.Component.TestComplete.CommonTasks(Resources)
                If rBuffer.ReadyState <> ReadyState.EnuReadyState.Ok Then Return rBuffer

                ' Hands back what PreInit saved in pioUserParameters; this happens before the menu
                ' is deleted.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                'suppression du bouton JALRALOR
                roMenuItem = getMenuBar()
                If roMenuItem IsNot Nothing Then roMenuItem.Delete()

                My.Component.TestComplete.FinalTasks(Resources)
            End If
        Catch ex As WindowsApplicationException
            Throw ' Leave unchanged
        Catch ex As Exception
            Dim oBaseEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            oBaseEx.ErrorNumber = enuExceptionNumber.AU7x4307_TestComplete_Error
            'Manage exceptions raised in this method
            Trace.TraceError("Error : " & oBaseEx.ToString)
            Throw oBaseEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".TestComplete")
        End Try
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Walks the active explorer's command bars and returns the first control whose caption
    ''' matches, or Nothing when no control matches.
    ''' </summary>
    Private Function getMenuBar() As CommandBarPopup
        Dim roCommandBar As CommandBar
        Dim roControl As CommandBarControl

        roCommandBar = Nothing
        roControl = Nothing

        For Each roCommandBar In CType(CType(My.Component.ApplicationManager.Application, Application).ActiveExplorer.CommandBars, CommandBars)
            ' Only the bar whose Id is 37 is searched, so a control with the right caption on any
            ' other bar never matches.
            If roCommandBar.Id = 37 Then
                For Each roControl In roCommandBar.Controls
                    ' The "&" markers are stripped from the caption only, and both sides are
                    ' lowercased; for example, the caption "&Outils" becomes "outils" and matches
                    ' a resource value of "Outils".
                    If roControl.Caption.Replace("&", "").ToLower = Resources.GetStringValue("var_menuname").ToLower Then
                        ' If the matching control is not a popup, this cast throws, and the
                        ' calling phase wraps the error with its own number.
                        Return CType(roControl, CommandBarPopup)
                    End If
                Next
            End If
        Next

        Return Nothing
    End Function

End Class
