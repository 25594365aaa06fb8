' Drives an Outlook assigned unit through the host's lifecycle phases (PreInit, Init,
' InitComplete, PreTest, Test, TestComplete), each handing the shared Resources to helper routines
' under My.Component. Every phase logs DEBUT/FIN lines around an indented trace block, returns at
' once any non-Ok ReadyState a helper reports, and otherwise falls through to the base
' implementation. Unexpected exceptions are wrapped in a WindowsApplicationException carrying the
' phase name. A single UserParameters instance carries user settings from PreInit, where they are
' saved, to TestComplete, where they are restored.
Imports Microsoft.Vbe.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Common
Imports Jalralor.Editions.Common.Exceptions


Friend Class _AUModel
    Inherits V1.AssignedUnit.Manager

#Region "Champs privés"

    ''' <summary>
    ''' Shared between phases: PreInit passes it to QuickSearchDialogBox and SaveParamUser, and
    ''' TestComplete hands the same instance to RestoreParamUser, so it must not be replaced between
    ''' those calls.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters

    Private pioJalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Used by Init to display the folder currently open in the active Outlook explorer.
    ''' </summary>
    Private pioCommon As New Tools.Common

#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Shadows the base Paths so this class sees the stored value typed as Component.Paths; base
    ''' code still reads the same pioPaths field.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds another type; Nothing
            ' passes through unchanged.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Order matters: the dialog-closed check comes first, and user parameters are saved only after
    ''' the common and final tasks succeed.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        Try
            Dim result As ReadyState

            result = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' An early Return inside Try still runs Finally, so the trace indent is undone and the
            ' FIN line is written, but MyBase.PreInit is skipped.
            If (result.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return result

            My.Component.PreInit.QuickSearchDialogBox(Me.pioUserParameters)

            result = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            My.Component.PreInit.FinalTasks(Resources)

            My.Component.PreInit.SaveParamUser(Me.pioUserParameters, Resources)


        Catch ex As WindowsApplicationException
            ' Caught before the general handler so an already wrapped exception is rethrown as is
            ' instead of being wrapped a second time.
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & newex.ToString)
            Throw newex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        ' Reached only when every helper reported Ok and nothing threw.
        Return MyBase.PreInit()
    End Function



    Public Overrides Function Init() As ReadyState

        Dim objFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & ".Init")
        Trace.Indent()

        Dim LocFolder As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim SrcFolder As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim DestFolder As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            LocFolder = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            LocFolder.SourceFolder = Me.Paths.SourceFilePath
            ' Passes Resources as an argument to the Paths object to obtain the destination
            ' folder.
            LocFolder.DestinationFolder = Me.Paths(Me.Resources)

            ' Reads the current folder through ActiveExplorer, so an explorer window must exist
            ' when Init runs.
            pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks(Me.Resources)
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & newex.ToString)
            Throw newex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString() & ".Init")
            LocFolder = Nothing
            SrcFolder = Nothing
            DestFolder = Nothing
        End Try

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & ".InitComplete")
        Trace.Indent()

        ' The Try holds no work, so InitComplete only writes trace lines and returns the base
        ' result.
        Try

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & newex.ToString)
            Throw newex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString() & ".InitComplete")
        End Try

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState

        Dim objFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing


        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        Try

            Dim result As ReadyState

            result = My.Component.PreTest.CommonTasks(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            ' Checked before Activate, so activation is attempted only when an explorer is
            ' reported present.
            result = My.Component.PreTest.hasExplorer(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            My.Component.ApplicationManager.Activate()

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & newex.ToString)
            Throw newex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
        End Try
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()

        ' Created before the Try so the ByRef caller holds a Result object even if a later step
        ' throws.
        result = New Interfaces.AssignedUnit.Result

        Try
            ' The score is a fixed 100 with the well-done message; nothing is inspected to compute
            ' it.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & newex.ToString)
            Throw newex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
        End Try

        ' Returns Ok directly instead of deferring to the base Test.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    Public Overrides Function TestComplete() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()


        Try
            Dim result As ReadyState

            result = My.Component.TestComplete.CommonTasks(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            ' Restores the settings saved in PreInit, and only after the common tasks report Ok;
            ' an early return leaves them unrestored.
            My.Component.TestComplete.RestoreParamUser(Me.pioUserParameters)

            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Trace.TraceError("Error : " & newex.ToString)
            Throw newex
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        Return MyBase.TestComplete()
    End Function
#End Region
End Class
