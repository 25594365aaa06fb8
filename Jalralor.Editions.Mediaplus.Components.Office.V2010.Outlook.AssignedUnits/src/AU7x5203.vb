' Scores an Outlook exercise in which the user must create, under the Inbox, a mail folder whose
' name comes from the resource "var_folder_name". InitComplete takes a snapshot of the Inbox's
' subfolders into oListInitFolder and deletes any existing folder that already matches. Test later
' asks getListOfNewFolder for the subfolders whose EntryID is not in that snapshot, and gives full
' score only if one of them matches findFolder. TestComplete restores the saved user parameters
' and deletes the new folders. The predicates equalItem and findFolder are passed to List methods,
' and equalItem reads its comparison target from the oCurrentFolder field, which callers set
' before each check.
#Region "Imports"

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports System


#End Region

''' <summary>
''' Each lifecycle override runs its steps inside a Try. A WindowsApplicationException passes
''' through unchanged; any other exception is wrapped in one that carries this class's
''' enuExceptionNumber code. The trace is closed on both paths, and the base implementation is
''' called only when the steps succeed.
''' </summary>
Friend Class AU7x5203
    Inherits AssignedUnitModel

#Region "Fields"

    ''' <summary>
    ''' Filled by QuickSearchDialogBox and saved in PreInit, then handed back to RestoreParamUser in
    ''' TestComplete.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    ''' <summary>
    ''' Deletes folders: a pre-existing target folder in InitComplete and the new folders in
    ''' TestComplete.
    ''' </summary>
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox

    Private dDateInit As DateTime
    ''' <summary>
    ''' Comparison target read by equalItem. It is set before each Exists call because a List
    ''' predicate receives only the item. Loops here declare a local of the same name, so the Me
    ''' prefix is what reaches this field.
    ''' </summary>
    Private oCurrentFolder As MAPIFolder = Nothing
    ''' <summary>
    ''' Snapshot of the Inbox's direct subfolders, taken in InitComplete. getListOfNewFolder treats
    ''' any folder whose EntryID is not here as new, so if the snapshot was never filled, every
    ''' subfolder counts as new.
    ''' </summary>
    Private oListInitFolder As New List(Of MAPIFolder)
    ''' <summary>
    ''' Replaced by getListOfNewFolder's result in Test and again in TestComplete.
    ''' </summary>
    Private oListFinalFolder As New List(Of MAPIFolder)

#End Region

#Region "Properties"
#Region "Overriding"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Public"

#End Region

#Region "Protected"

    ''' <summary>
    ''' Init reads SourceFilePath and FullPersonalPath from the object held in pioPaths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#End Region

#Region "Methods"

    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim oReadyState As Base.AssignedUnit.ReadyState

        ' Initialisation des traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Checks stop at the first ReadyState that is not Ok and return it unchanged, so later
            ' steps such as saving user parameters do not run.
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' Fills pioUserParameters before they are saved below; no ReadyState is checked for
            ' this step.
            My.Component.PreInit.QuickSearchDialogBox(Me.pioUserParameters, Me.Resources)

            oReadyState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' Enregistrement les paramètres utilisateur
            My.Component.PreInit.SaveParamUser(Me.pioUserParameters, Me.Resources)

            ' Opens an explorer on the Inbox, maximized, so the exercise starts from that folder.
            Me.pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, Me.Resources)

            My.Component.PreInit.FinalTasks(Me.Resources)
        Catch ex As WindowsApplicationException
            ' Exceptions already of the application type are rethrown as they are, keeping their
            ' own error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oExcept As Exception
            ' Any other failure is wrapped with the original as inner exception and tagged with
            ' this method's code.
            Dim oExptToThrow As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                + Me.GetType.ToString, oExcept)

            oExptToThrow.ErrorNumber = enuExceptionNumber.AU7x5203_PreInit_Error

            Trace.TraceError("Error : " + oExptToThrow.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExptToThrow
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when no check returned early and nothing threw.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")


        Try
            Dim oFolderInfos As New FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.FullPersonalPath(Me.Resources)


            ' Shows whatever folder the active explorer currently displays.
            Me.pioCommon.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)


            My.Component.Init.FinalTasks(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oExcpt As Exception
            Dim oExptToThrow As New WindowsApplicationException _
               ("Une erreur est survenue durant la phase d'initialisation de la classe : " _
               + Me.GetType.ToString(), oExcpt)

            oExptToThrow.ErrorNumber = enuExceptionNumber.AU7x5203_Init_Error

            Trace.TraceError("Error : " + oExptToThrow.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExptToThrow

        Finally
            Dim oFolderInfos As FolderInfos = Nothing
            Dim oFileInfos As FileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim oLastFolder As MAPIFolder = Nothing
        Dim oInboxFolder As MAPIFolder = Nothing
        Dim oCurrentFolder As MAPIFolder = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The snapshot covers only the Inbox's direct subfolders, not deeper levels.
            oInboxFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI") _
                .GetDefaultFolder(OlDefaultFolders.olFolderInbox)

            For Each oCurrentFolder In oInboxFolder.Folders
                oListInitFolder.Add(oCurrentFolder)
            Next

            ' Find returns the first subfolder matching findFolder, or Nothing when none does.
            oLastFolder = oListInitFolder.Find(AddressOf findFolder)

            If oLastFolder IsNot Nothing Then
                ' Removing a leftover folder with the expected name lets the user create it again.
                ' The deleted folder stays in oListInitFolder, but a folder created later has its
                ' own EntryID and so still counts as new.
                pioJalralorManager.deleteJalralorItem(oLastFolder, Me.Resources)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oExcpt As Exception
            Dim oExpToThrow As New WindowsApplicationException _
               ("Une erreur est survenue durant la phase d'initialisation de la classe : " _
               + Me.GetType.ToString(), oExcpt)

            oExpToThrow.ErrorNumber = enuExceptionNumber.AU7x5203_InitComplete_Error

            Trace.TraceError("Error : " + oExpToThrow.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExpToThrow

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim oLastFolder As MAPIFolder = Nothing
        Dim oReadyState As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' Both checks must be Ok before the application is activated.
            oReadyState = My.Component.PreTest.hasExplorer(Me.Resources)

            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oExcpt As Exception

            Dim oExpToThrow As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré-test de la classe : " _
                + Me.GetType.ToString(), oExcpt)

            oExpToThrow.ErrorNumber = enuExceptionNumber.AU7x5203_PreTest_Error

            Trace.TraceError("Error : " + oExpToThrow.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExpToThrow

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim oLastFolder, oCurrentFolder As MAPIFolder
        Dim oInboxFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The ByRef result is replaced first, so the caller gets a fresh object even when the
        ' method returns early.
        result = New Interfaces.AssignedUnit.Result

        Try

            ' Example: the snapshot holds folders A and B, and the user adds C with the name from
            ' var_folder_name and mail items. The list is then [C], findFolder matches C, and the
            ' score is full. Had the user added D under another name, the list would be [D] and
            ' there would be no score.
            oListFinalFolder = getListOfNewFolder()

            ' No new folder at all and new folders with the wrong name or type both give NoScore
            ' with the same message and an Ok state. The score, not the state, carries the
            ' outcome.
            If oListFinalFolder.Count = 0 Then
                result.Score = enuScore.NoScore
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                If oListFinalFolder.Exists(AddressOf findFolder) = False Then
                    result.Score = enuScore.NoScore
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = enuScore.FullScore
                    result.Message = Me.Resources.HtmlWellDone
                End If
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oExcpt As Exception
            Dim oExpToThrow As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase du test de la classe : " _
                + Me.GetType.ToString(), oExcpt)

            oExpToThrow.ErrorNumber = enuExceptionNumber.AU7x5203_Test_Error

            Trace.TraceError("Error : " + oExpToThrow.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oExpToThrow
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim oLastFolder, oCurrentFolder As MAPIFolder
        Dim oInboxFolder As MAPIFolder = Nothing

        Dim oReadyState As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' User parameters are restored before the folders are cleaned up.
            My.Component.TestComplete.RestoreParamUser(Me.pioUserParameters, Me.Resources)

            oInboxFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI") _
                .GetDefaultFolder(OlDefaultFolders.olFolderInbox)

            ' Recomputed here instead of reusing the list from Test, so folders created or removed
            ' since then are taken into account.
            oListFinalFolder = getListOfNewFolder()

            ' Loops over an array copy of the list. The Exists check compares each folder against
            ' the list that contains it, so its own EntryID matches and each new folder, whatever
            ' its name, is passed to deleteJalralorItem.
            For Each oCurrentFolder In oListFinalFolder.ToArray()
                Me.oCurrentFolder = oCurrentFolder
                If oListFinalFolder.Exists(AddressOf equalItem) Then
                    pioJalralorManager.deleteJalralorItem(oCurrentFolder, Me.Resources)
                End If
            Next

            My.Component.TestComplete.FinalTasks(Me.Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oExcpt As Exception
            Dim oExpToThrow As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                + Me.GetType.ToString(), oExcpt)

            oExpToThrow.ErrorNumber = enuExceptionNumber.AU7x5203_TestComplete_Error

            Trace.TraceError("Error : " + oExpToThrow.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExpToThrow

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Builds a fresh list on each call; the field of the same name is only assigned by the
    ''' callers.
    ''' </summary>
    Private Function getListOfNewFolder() As List(Of MAPIFolder)
        Dim oLastFolder, oCurrentFolder As MAPIFolder
        Dim oInboxFolder As MAPIFolder = Nothing
        Dim oListFinalFolder As New List(Of MAPIFolder)

        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewFolder")

        Try
            oInboxFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI") _
                                .GetDefaultFolder(OlDefaultFolders.olFolderInbox)

            ' For each Inbox subfolder, sets the shared oCurrentFolder field and keeps the folder
            ' only when no snapshot entry has the same EntryID.
            For Each oCurrentFolder In oInboxFolder.Folders
                Me.oCurrentFolder = oCurrentFolder
                If oListInitFolder.Exists(AddressOf equalItem) = False Then
                    oListFinalFolder.Add(oCurrentFolder)
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewFolder")
            Throw
        Catch oExcpt As Exception
            Dim oExpToThrow As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase du getListOfNewFolder de la classe : " _
                + Me.GetType.ToString(), oExcpt)

            oExpToThrow.ErrorNumber = enuExceptionNumber.AU7x5203_getListOfNewFolder_Error

            Trace.TraceError("Error : " + oExpToThrow.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewFolder")
            Throw oExpToThrow

        Finally
            ' Only the local references are cleared; the returned list still holds the folders.
            oInboxFolder = Nothing
            oCurrentFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewFolder")

        Return oListFinalFolder
    End Function

    ''' <summary>
    ''' Matches by EntryID rather than by name, so renaming a folder does not make it look new,
    ''' while a deleted and recreated folder does.
    ''' </summary>
    Private Function equalItem(ByVal item As MAPIFolder) As Boolean
        If item.EntryID = Me.oCurrentFolder.EntryID Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The name check ignores case, so a folder named in all capitals still matches; the folder
    ''' must also hold mail items. And evaluates both sides, so the resource string is read on every
    ''' call.
    ''' </summary>
    Private Function findFolder(ByVal oFolder As MAPIFolder) As Boolean
        If oFolder.Name.ToLower() = Me.Resources.GetStringValue("var_folder_name").ToLower() And _
                   oFolder.DefaultItemType = OlItemType.olMailItem Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' One code per method, assigned to wrapped exceptions; the values run consecutively from
    ''' PreInit to getListOfNewFolder.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5203_PreInit_Error = 2224289
        AU7x5203_Init_Error = 2224290
        AU7x5203_InitComplete_Error = 2224291
        AU7x5203_PreTest_Error = 2224292
        AU7x5203_Test_Error = 2224293
        AU7x5203_TestComplete_Error = 2224294
        AU7x5203_getListOfNewFolder_Error = 2224295
    End Enum


#End Region


End Class
