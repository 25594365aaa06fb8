' Scores whether the user has created, during the session, a distribution list with the expected
' title that contains at least one of the prepared contacts, then removes the lists that were
' created. The six phase overrides run as a pipeline. PreInit checks the environment and saves
' user settings, and Init builds and shows the Jalralor folder under Contacts. InitComplete
' computes the expected member addresses and stamps a start time, and PreTest checks that the
' folder exists and is active. Test grades the new lists, and TestComplete restores settings and
' deletes those lists. Test and TestComplete both rely on getListOfNewListDist, and the List
' predicates they use read their second operand from the fields oCurrentDistList and
' sMemberAddress, which must be set just before each search.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.Outlook

''' <summary>
''' Each phase traces its entry with DebutTrace and its exit with FinTrace. Any unexpected exception
''' is wrapped in a WindowsApplicationException that carries the phase's number from
''' enuExceptionNumber. A WindowsApplicationException raised inside a phase is rethrown unchanged.
''' </summary>
Friend Class AU7x5308
    Inherits AssignedUnitModel
#Region " Contructors - Destructors "

#End Region

#Region " Properties "

    ''' <summary>
    ''' Guid de l'unité appelante
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gives Init its SourceFilePath and FullPersonalPath and is passed whole to
    ''' createJalralorItems, so it must be set before Init runs; Init reads it with no Nothing
    ''' check.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Variables "
    ''' <summary>
    ''' One number per phase plus one for the list search, each set on the exception built in the
    ''' matching catch block.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x5308_PreInit_Error = 2224427
        AU7x5308_Init_Error = 2224428
        AU7x5308_InitComplete_Error = 2224429
        AU7x5308_PreTest_Error = 2224430
        AU7x5308_Test_Error = 2224431
        AU7x5308_TestComplete_Error = 2224432
        AU7x5308_getListOfNewListDist_Error = 2224433
    End Enum

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and read back by RestoreParamUser in TestComplete, so
    ''' this one instance must live across both phases.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox

    ''' <summary>
    ''' Holds the lists found by the most recent getListOfNewListDist call; Test and TestComplete
    ''' each refill it before use.
    ''' </summary>
    Private oListDistlist As New List(Of DistListItem)
    ''' <summary>
    ''' Only lists whose CreationTime is strictly later than this instant count as new. Until
    ''' InitComplete sets it, it holds DateTime.MinValue.
    ''' </summary>
    Private dDateInit As DateTime
    ''' <summary>
    ''' Implicit second operand of equalItem: it must point at the list being compared before Exists
    ''' is called with equalItem. getListOfNewListDist and TestComplete both overwrite it.
    ''' </summary>
    Private oCurrentDistList As DistListItem = Nothing
    ''' <summary>
    ''' Expected member addresses, built once in InitComplete and searched by findContactName.
    ''' </summary>
    Private oListcontact As New List(Of String)
    ''' <summary>
    ''' Implicit operand of findContactName; findContact sets it to each member's address in turn.
    ''' </summary>
    Private sMemberAddress As String = ""

#End Region


#Region " Jalralor.Editions.Mediaplus.Components.Assignedunit.AssignedunitModel "

#Region " Phase1 "
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try


            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Each check returns its non-Ok state at once, so the later steps (saving settings,
            ' showing Contacts) run only when every earlier check passed.
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            oReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If Not oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' User settings are captured only after CommonTasks succeeds, and before the Contacts
            ' explorer is opened maximized.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)
            pioCommon.displayExplorer(OlDefaultFolders.olFolderContacts, OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU7x5308_PreInit_Error
            Trace.TraceError("Error : " & we.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw we
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every readiness check returned Ok; the base result is then passed on.
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Phase2 "

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oJalralorFolder As MAPIFolder = Nothing
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oUnzipFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oZipFolderInfos As Client.Plugin.Base.Component.FolderInfos

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            oUnzipFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            oUnzipFolderInfos.SourceFolder = Paths.SourceFilePath
            oUnzipFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' The folder is created first so that getJalralorFolder can find it. ShowAsOutlookAB
            ' then exposes it as an Outlook address book, so its contacts can be picked as list
            ' members.
            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)

            oJalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)
            oJalralorFolder.ShowAsOutlookAB = True

            ' These seeded items are created before InitComplete stamps dDateInit, so when the
            ' phases run in order they never count as new lists.
            pioJalralorManager.createJalralorItems(oJalralorFolder, Resources, Paths)

            pioCommon.displayFolder(oJalralorFolder)

            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            we.ErrorNumber = enuExceptionNumber.AU7x5308_Init_Error
            Trace.TraceError(String.Concat("Error : ", we.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw we
        Finally
            oUnzipFolderInfos = Nothing
            oFileInfos = Nothing
            oZipFolderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function
#End Region

#Region " Phase3 "
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            For i As Integer = 9 To 16

                oListcontact.Add(Resources.GetStringValue("contact-" & i.ToString & "_property_firstname").Substring(0, 1).ToLower & Resources.GetStringValue("contact-" & i.ToString & "_property_lastname").ToLower & "@jalralor.com")

            Next

            ' Stamped after the address list is built. Any list created before this instant,
            ' including anything Init seeded, is left out of grading and cleanup.
            dDateInit = Now

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU7x5308_InitComplete_Error
            Trace.TraceError("Error : " & we.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw we
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region


#Region " Phase4 "

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oJalralorFolder As MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.hasExplorer(Resources)
            If Not oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' The folder is fetched, then checked for existence and then for being active; the
            ' second check assumes the first one passed.
            oJalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)
            oReadyState = My.Component.PreTest.JalralorFolderExists(oJalralorFolder, Resources)
            If Not oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isJalralorFolderActive(oJalralorFolder, Resources)
            If Not oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU7x5308_PreTest_Error
            Trace.TraceError("Error : " & we.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw we
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Phase5 "
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oCurrentTask As DistListItem = Nothing
        Dim oItem As DistListItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced with a fresh Result before the Try, so the caller gets a new object
        ' even when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Scoring: no new list gives 0 with Html_Response_A, no new list with the expected
            ' title also gives Html_Response_A, and no new list holding an expected member gives
            ' Html_Response_B; otherwise the score is 100.
            oListDistlist = getListOfNewListDist()
            If oListDistlist.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Every new list is saved before its subject and members are inspected, so edits still
            ' pending in open windows are stored.
            oListDistlist.ForEach(AddressOf saveDistList)

            ' Lists found in open inspectors come first in the result, so index 0 is an on-screen
            ' list when one exists. Its window is brought back to the front after each step.
            If pioCommon.isInspectorOpened(oListDistlist(0).GetInspector) Then
                oListDistlist(0).GetInspector.Activate()
            End If

            oItem = oListDistlist.Find(AddressOf findName)
            If oItem Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            If pioCommon.isInspectorOpened(oListDistlist(0).GetInspector) Then
                oListDistlist(0).GetInspector.Activate()
            End If

            ' This search is independent of the title search, so the titled list and the list
            ' holding an expected member may be different lists.
            oItem = oListDistlist.Find(AddressOf findContact)
            If oItem Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            If pioCommon.isInspectorOpened(oListDistlist(0).GetInspector) Then
                oListDistlist(0).GetInspector.Activate()
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU7x5308_Test_Error
            Trace.TraceError("Error : " & we.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw we

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " Phase6 "


    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oInspector As Inspector = Nothing
        Dim oJalralorFolder As MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' Settings are restored before any cleanup, so a failure while deleting lists does not
            ' leave them changed.
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            ' The search is re-run so that cleanup covers every list created up to now, not only
            ' those seen in Test.
            oListDistlist = getListOfNewListDist()

            ' Counts down because closing an inspector removes it from Inspectors and would shift
            ' later indices. Windows showing a new list are closed with olDiscard, dropping
            ' unsaved edits before the items are deleted.
            For iInspector As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                oInspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInspector)

                If TypeOf oInspector.CurrentItem Is DistListItem AndAlso pioCommon.isInspectorOpened(oInspector) Then

                    oCurrentDistList = oInspector.CurrentItem

                    If oListDistlist.Exists(AddressOf equalItem) Then

                        If pioCommon.isInspectorOpened(oCurrentDistList.GetInspector) Then
                            oCurrentDistList.GetInspector.Close(OlInspectorClose.olDiscard)
                        End If

                    End If

                End If

            Next

            ' New lists are deleted from the default Contacts folder first and then from the
            ' Jalralor folder. Both loops run backwards so a deletion does not shift the items
            ' still to be visited.
            oJalralorFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts)

            For i As Integer = oJalralorFolder.Items.Count To 1 Step -1
                Dim oItem As Object = oJalralorFolder.Items(i)


                If TypeOf oItem Is DistListItem Then

                    oCurrentDistList = oItem

                    If oListDistlist.Exists(AddressOf equalItem) Then

                        pioJalralorManager.deleteJalralorItem(oCurrentDistList, Resources)

                    End If


                End If

            Next

            oJalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)

            For i As Integer = oJalralorFolder.Items.Count To 1 Step -1
                Dim oItem As Object = oJalralorFolder.Items(i)

                If TypeOf oItem Is DistListItem Then

                    oCurrentDistList = oItem

                    ' Matching uses CreationTime alone through equalItem, so any list sharing a
                    ' creation time with a new list is deleted as well.
                    If oListDistlist.Exists(AddressOf equalItem) Then

                        pioJalralorManager.deleteJalralorItem(oCurrentDistList, Resources)

                    End If

                End If

            Next

            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU7x5308_TestComplete_Error
            Trace.TraceError("Error : " & we.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw we
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " TOOLS "

    ''' <summary>
    ''' Gathers lists from three sources in order: open inspectors, the default Contacts folder,
    ''' then the Jalralor folder when it is not Nothing. Only lists created strictly after dDateInit
    ''' are kept. A folder item is skipped when a list with the same CreationTime is already
    ''' collected, so a list both open and stored appears once. Inspector entries are added without
    ''' that check.
    ''' </summary>
    Private Function getListOfNewListDist() As List(Of DistListItem)

        Dim oListResult As New List(Of DistListItem)
        Dim oInspector As Inspector = Nothing
        Dim oItem As DistListItem = Nothing
        Dim oJalralorFolder As MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewListDist")
        Try

            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors

                If TypeOf oInspector.CurrentItem Is DistListItem Then

                    oItem = oInspector.CurrentItem
                    If oItem.CreationTime > dDateInit Then

                        oListResult.Add(oInspector.CurrentItem)

                    End If

                End If

            Next

            oJalralorFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts)
            For Each oObject As Object In oJalralorFolder.Items

                If TypeOf oObject Is DistListItem Then

                    ' Sets the shared operand that the following Exists call hands to equalItem.
                    oCurrentDistList = oObject

                    If Not oListResult.Exists(AddressOf equalItem) Then

                        If oCurrentDistList.CreationTime > dDateInit Then

                            oListResult.Add(oCurrentDistList)

                        End If

                    End If

                End If

            Next

            oJalralorFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderContacts, Resources)
            If Not oJalralorFolder Is Nothing Then

                For Each oObject As Object In oJalralorFolder.Items

                    If TypeOf oObject Is DistListItem Then

                        oCurrentDistList = oObject

                        If Not oListResult.Exists(AddressOf equalItem) Then

                            If oCurrentDistList.CreationTime > dDateInit Then

                                oListResult.Add(oCurrentDistList)

                            End If

                        End If

                    End If

                Next

            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewListDist")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewContact de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU7x5308_getListOfNewListDist_Error
            Trace.TraceError("Error : " & we.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewListDist")
            Throw we
        Finally
            oItem = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewListDist")
        Return oListResult

    End Function

    ''' <summary>
    ''' Two lists count as the same when their CreationTime values are equal; no other property is
    ''' compared, and oCurrentDistList must already be set.
    ''' </summary>
    Private Function equalItem(ByVal item As DistListItem) As Boolean

        If item.CreationTime = oCurrentDistList.CreationTime Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Passed to ForEach in Test so that each found list is saved in one pass.
    ''' </summary>
    Private Sub saveDistList(ByVal item As DistListItem)

        item.Save()


    End Sub

    ''' <summary>
    ''' Returns True at the first member whose address is in oListcontact. Members are read by index
    ''' from 1 to MemberCount, and a list with no members returns False without looping.
    ''' </summary>
    Private Function findContact(ByVal item As DistListItem) As Boolean

        If item.MemberCount = 0 Then

            Return False

        End If

        For i As Integer = 1 To item.MemberCount

            sMemberAddress = item.GetMember(i).Address

            If oListcontact.Exists(AddressOf findContactName) Then

                Return True

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' The expected address is lowercased; the member address in sMemberAddress is compared as
    ''' given.
    ''' </summary>
    Private Function findContactName(ByVal sContactAddress As String) As Boolean

        If sContactAddress.ToLower = sMemberAddress Then

            Return True

        End If


        Return False

    End Function

    ''' <summary>
    ''' A list with no subject never matches. Otherwise the subject must equal the var_titlelist
    ''' resource ignoring case, so "Team" matches a resource value of "TEAM".
    ''' </summary>
    Private Function findName(ByVal item As DistListItem) As Boolean

        If item.Subject = Nothing Then
            Return False
        End If

        If item.Subject.ToLower = Resources.GetStringValue("var_titlelist").ToLower Then

            Return True

        End If


        Return False

    End Function
#End Region

#End Region

End Class
