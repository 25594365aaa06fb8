' Grades an Outlook exercise in which the user must create a distribution list with a given name
' that contains at least one of a set of expected contacts. The phases run as overrides of the
' base manager: PreInit checks and prepares Outlook, Init creates and fills the Jalralor contacts
' folder, and InitComplete builds the expected addresses and stamps the start time. Test and
' TestComplete both collect the distribution lists created after that stamp, from open inspectors,
' the default contacts folder and the Jalralor folder. Test scores those lists 0 or 100, while
' TestComplete closes their windows and deletes them from the default folder. Several helper
' predicates share the fields oCurrentDistList and sMemberAddress, which must be set before each
' List.Exists call that uses them.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU7x4123
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Class members"

    ''' <summary>
    ''' Passed to the PreInit steps that store the user's Outlook settings, and to RestoreParamUser
    ''' in TestComplete to restore them.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Lists found by getListOfNewListDist. Test and TestComplete each rebuild this from Outlook's
    ''' current state rather than reusing an earlier result.
    ''' </summary>
    Private oListDistlist As New List(Of Microsoft.Office.Interop.Outlook.DistListItem)
    ''' <summary>
    ''' Set at the end of InitComplete. A list counts as new only if its CreationTime is strictly
    ''' later than this value.
    ''' </summary>
    Private dDateInit As Date
    ''' <summary>
    ''' Shared operand for equalItem: callers assign the list to compare before passing equalItem to
    ''' Exists.
    ''' </summary>
    Private oCurrentDistList As Microsoft.Office.Interop.Outlook.DistListItem = Nothing
    ''' <summary>
    ''' Lower-case expected member addresses, built in InitComplete and searched by findContactName.
    ''' </summary>
    Private oListcontact As New List(Of String)
    ''' <summary>
    ''' Shared operand for findContactName. findContact sets it to one member's lower-cased address
    ''' before each search.
    ''' </summary>
    Private sMemberAddress As String = ""

#End Region

    ''' <summary>
    ''' Return GUID
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Get And Set Paths variable
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Method"

    ''' <summary>
    ''' Implements the PreInit method
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each check below returns its non-Ok state at once. The Finally block still closes the
        ' trace, but MyBase.PreInit is reached only when every step passes.
        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".PreInit")
        Trace.Indent()
        Try
            Dim eResultState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Stops early if the host application is not valid, or if a dialog box is still open
            ' in it.
            eResultState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If eResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return eResultState

            eResultState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If eResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return eResultState

            ' Called before SaveParamUser, so the Quick Search setting is handled while the user's
            ' parameters are still being captured.
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)

            eResultState = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            If eResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return eResultState

            My.Component.PreInit.SaveParamUser(pioUserParameters, Me.Resources)

            ' Opens a maximized Outlook explorer on the default Contacts folder, where the user
            ' will work.
            pioCommon.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            My.Component.PreInit.FinalTasks(Me.Resources)

        Catch MyExc As Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so it keeps the error number set
            ' deeper down. Any other exception is wrapped below with this phase's number and
            ' traced.
            Throw

        Catch Exc As Exception
            Dim MyNewExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, Exc)
            MyNewExc.ErrorNumber = enuExceptionNumber.AU7x4123_PreInit_Error
            Trace.TraceError("Error : " + MyNewExc.ToString)
            Throw MyNewExc

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".PreInit")
        End Try

        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Implements the Init method
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPluginFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oSourceFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oPluginFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oContactFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".Init")
        Trace.Indent()

        Try
            oPluginFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oPluginFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oPluginFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Creates the Jalralor contacts folder and then fetches it again. The fetched
            ' reference is the one configured and filled with items.
            pioJalralorManager.createJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Me.Resources)

            oContactFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Me.Resources)
            ' Makes the folder available in the Outlook Address Book, which is where distribution
            ' list members are chosen from.
            oContactFolder.ShowAsOutlookAB = True

            ' Creates the exercise items from the resources and paths. This runs before
            ' InitComplete sets dDateInit, so these items are never counted as new.
            pioJalralorManager.createJalralorItems(oContactFolder, Me.Resources, Me.Paths)

            pioCommon.displayFolder(oContactFolder)

            My.Component.Init.FinalTasks(Me.Resources)

        Catch MyExc As Exceptions.WindowsApplicationException
            Throw

        Catch Exc As Exception
            Dim MyNewExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, Exc)
            MyNewExc.ErrorNumber = enuExceptionNumber.AU7x4123_Init_Error
            Trace.TraceError("Error : " + MyNewExc.ToString)
            Throw MyNewExc

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".Init")

            oPluginFolderInfos = Nothing
            oPluginFileInfos = Nothing
            oSourceFolderInfos = Nothing
        End Try

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Implements the InitComplete method
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".InitComplete")
        Trace.Indent()

        Try

            For iPos As Integer = 9 To 16
                oListcontact.Add(Me.Resources.GetStringValue("contact-" + iPos.ToString + "_property_firstname").Substring(0, 1).ToLower + Me.Resources.GetStringValue("contact-" + iPos.ToString + "_property_lastname").ToLower + "@company.example")
            Next

            ' Stamped only after the address list is built. Only lists created after this instant
            ' are graded or cleaned up.
            dDateInit = Now()
        Catch MyExc As Exceptions.WindowsApplicationException
            Throw

        Catch Exc As Exception
            Dim MyNewExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, Exc)
            MyNewExc.ErrorNumber = enuExceptionNumber.AU7x4123_InitComplete_Error
            Trace.TraceError("Error : " + MyNewExc.ToString)
            Throw MyNewExc

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".InitComplete")
        End Try

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Implements the Pre Test method
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oContactFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".PreTest")
        Trace.Indent()

        Try
            Dim eResultState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' The checks run in order and each one returns on the first non-Ok state, so later
            ' checks may assume the earlier ones passed.
            eResultState = My.Component.PreTest.CommonTasks(Me.Resources)
            If eResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return eResultState

            eResultState = My.Component.PreTest.hasExplorer(Me.Resources)
            If eResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return eResultState

            ' Brings Outlook forward before the Jalralor folder is looked up and checked.
            My.Component.ApplicationManager.Activate()

            oContactFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Me.Resources)

            ' The existence check must come first, because isJalralorFolderActive is given the
            ' same folder reference.
            eResultState = My.Component.PreTest.JalralorFolderExists(oContactFolder, Me.Resources)
            If eResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return eResultState

            eResultState = My.Component.PreTest.isJalralorFolderActive(oContactFolder, Me.Resources)
            If eResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return eResultState

        Catch MyExc As Exceptions.WindowsApplicationException
            Throw

        Catch Exc As Exception
            Dim MyNewExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, Exc)
            MyNewExc.ErrorNumber = enuExceptionNumber.AU7x4123_PreTest_Error
            Trace.TraceError("Error : " + MyNewExc.ToString)
            Throw MyNewExc

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".PreTest")
        End Try

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Implements the Test method
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDistlist As Microsoft.Office.Interop.Outlook.DistListItem = Nothing
        Dim oDistlist2 As Microsoft.Office.Interop.Outlook.DistListItem = Nothing

        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".Test")
        Trace.Indent()

        ' A new Result is always assigned before any check, so the caller receives one even on the
        ' early exits below, all of which return Ok with a score of 0.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            oListDistlist = getListOfNewListDist()

            ' No new list exists, so the exercise was not done. The user gets the same message as
            ' for a wrong name.
            If oListDistlist.Count = 0 Then
                result.Score = 0 'la liste n'est pas créée
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Each new list is saved first. This stores lists that are still open and unsaved in
            ' an inspector, so the name and member checks read their current state.
            oListDistlist.ForEach(AddressOf saveDistList)

            ' If the first collected list has an open window, it is brought to the front. The same
            ' step is repeated after each check that passes.
            If pioCommon.isInspectorOpened(oListDistlist(0).GetInspector) = True Then
                oListDistlist(0).GetInspector.Activate()
            End If

            ' The name match ignores case. Here a Nothing result means no new list has the
            ' expected title.
            oDistlist = oListDistlist.Find(AddressOf findName)

            If oDistlist Is Nothing Then
                result.Score = 0 'le nom de la liste n'est pas exact
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If pioCommon.isInspectorOpened(oListDistlist(0).GetInspector) = True Then
                oListDistlist(0).GetInspector.Activate()
            End If

            ' The member check searches only new lists that have the expected name. The score
            ' is 100 when such a list has at least one expected address.
            oDistlist = oListDistlist.Find(AddressOf findNameAndContact)

            If oDistlist Is Nothing Then
                ' At least one list has the right name, but none of the lists with that name
                ' contains an expected address. This case gets message B, which tells it apart
                ' from the missing-list and wrong-name case.
                result.Score = 0 'l’adresse du contact n’est pas exacte
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            If pioCommon.isInspectorOpened(oListDistlist(0).GetInspector) = True Then
                oListDistlist(0).GetInspector.Activate()
            End If

            ' Reached only when some new list has both the expected title and at least one
            ' expected member address.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch MyExc As Exceptions.WindowsApplicationException
            Throw

        Catch Exc As Exception
            Dim MyNewExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, Exc)
            MyNewExc.ErrorNumber = enuExceptionNumber.AU7x4123_Test_Error
            Trace.TraceError("Error : " + MyNewExc.ToString)
            Throw MyNewExc

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".Test")
        End Try

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Implements the TestComplete method
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim oContactFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".TestComplete")
        Trace.Indent()

        Try
            'If the application is launch on Outlook 2007
            If Not (Tools.ProgIdType.Get("Outlook.Application.12") Is Nothing) Then
                Dim eResultState As Client.Plugin.Base.AssignedUnit.ReadyState

                eResultState = My.Component.TestComplete.CommonTasks(Me.Resources)
                If eResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return eResultState

                ' Restores the Outlook settings that PreInit saved, before any windows are closed
                ' or lists deleted.
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)

                oListDistlist = getListOfNewListDist()

                'on ferme toutes les Distlist ouverts a l'ajout
                For iInsp As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                    oInspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInsp)
                    If TypeOf (oInspector.CurrentItem) Is Microsoft.Office.Interop.Outlook.DistListItem Then
                        If pioCommon.isInspectorOpened(oInspector) Then
                            ' Sets the shared operand for equalItem, so Exists tests whether this
                            ' open list has the same CreationTime as any new list.
                            oCurrentDistList = CType(oInspector.CurrentItem, Microsoft.Office.Interop.Outlook.DistListItem)
                            If oListDistlist.Exists(AddressOf equalItem) = True Then
                                ' olDiscard closes the window without saving pending edits. Test
                                ' has already saved the lists it graded.
                                oCurrentDistList.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                            End If
                        End If
                    End If
                Next

                oContactFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts)

                ' Only the default contacts folder is scanned here. New lists stored in the
                ' Jalralor contacts folder are not deleted by this loop.
                For iPos As Integer = oContactFolder.Items.Count To 1 Step -1
                    ' Deletion removes items from the collection, so the loop runs from the
                    ' highest index down, as with the inspectors above.
                    Dim oItem As Object = oContactFolder.Items.Item(iPos)
                    If TypeOf (oItem) Is Microsoft.Office.Interop.Outlook.DistListItem Then
                        oCurrentDistList = CType(oItem, Microsoft.Office.Interop.Outlook.DistListItem)
                        If oListDistlist.Exists(AddressOf equalItem) = True Then
                            'on supprime tous les contacts JALRALOR
                            pioJalralorManager.deleteJalralorItem(oCurrentDistList, Me.Resources)
                        End If
                    End If
                Next


                ' Reached only when CommonTasks returned Ok.
                My.Component.TestComplete.FinalTasks(Me.Resources)
            End If

        Catch MyExc As Exceptions.WindowsApplicationException
            Throw

        Catch Exc As Exception
            Dim MyNewExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, Exc)
            MyNewExc.ErrorNumber = enuExceptionNumber.AU7x4123_TestComplete_Error
            Trace.TraceError("Error : " + MyNewExc.ToString)
            Throw MyNewExc

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".TestComplete")

        End Try

        Return MyBase.TestComplete()

    End Function


    ''' <summary>
    ''' Collects new lists from three sources in this order: open inspectors, the default contacts
    ''' folder, then the Jalralor contacts folder. It overwrites oCurrentDistList as it goes, so
    ''' callers must set that field again before their own equalItem calls.
    ''' </summary>
    Private Function getListOfNewListDist() As List(Of Microsoft.Office.Interop.Outlook.DistListItem)
        Dim oListResult As New List(Of Microsoft.Office.Interop.Outlook.DistListItem)
        Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim oDistList As Microsoft.Office.Interop.Outlook.DistListItem = Nothing
        Dim oContactFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".getListOfNewContact")
        Trace.Indent()

        Try
            'on récupère la liste des DistList qui ont été créées depuis le click sur le bouton valider
            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf (oInspector.CurrentItem) Is Microsoft.Office.Interop.Outlook.DistListItem Then
                    oDistList = CType(oInspector.CurrentItem, Microsoft.Office.Interop.Outlook.DistListItem)
                    ' A list stamped at or before dDateInit is skipped. If InitComplete never ran,
                    ' dDateInit keeps the default Date value, and every list counts as new.
                    If oDistList.CreationTime > dDateInit = True Then
                        oListResult.Add(oInspector.CurrentItem)
                    End If
                End If
            Next

            'We get the list of distribution lists from the default contact folder
            oContactFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts)

            For Each oItem In oContactFolder.Items
                If TypeOf (oItem) Is Microsoft.Office.Interop.Outlook.DistListItem Then

                    oCurrentDistList = CType(oItem, Microsoft.Office.Interop.Outlook.DistListItem)

                    ' Skips a folder item whose CreationTime equals that of a list already
                    ' collected. For example, a list that is open in an inspector and also stored
                    ' in the default folder is added only once.
                    If oListResult.Exists(AddressOf equalItem) = False Then
                        If oCurrentDistList.CreationTime > dDateInit = True Then
                            oListResult.Add(oCurrentDistList)
                        End If
                    End If

                End If
            Next

            'We get the list of distribution lists from the "Contacts JALRALOR" folder
            oContactFolder = pioJalralorManager.getJalralorFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Me.Resources)

            For Each oItem In oContactFolder.Items
                If TypeOf (oItem) Is Microsoft.Office.Interop.Outlook.DistListItem Then

                    oCurrentDistList = CType(oItem, Microsoft.Office.Interop.Outlook.DistListItem)

                    If oListResult.Exists(AddressOf equalItem) = False Then
                        If oCurrentDistList.CreationTime > dDateInit = True Then
                            oListResult.Add(oCurrentDistList)
                        End If
                    End If

                End If
            Next

        Catch MyExc As Exceptions.WindowsApplicationException
            Throw

        Catch Exc As Exception
            Dim MyNewExc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewContact de la classe : " + Me.GetType.ToString, Exc)
            MyNewExc.ErrorNumber = enuExceptionNumber.AU7x4123_getListOfNewListDist_Error
            Trace.TraceError("Error : " + MyNewExc.ToString)
            Throw MyNewExc

        Finally
            oDistList = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " + Me.GetType.ToString + ".getListOfNewContact")
        End Try

        ' The result is empty when no list is newer than dDateInit. Test treats an empty result as
        ' a score of 0.
        Return oListResult
    End Function

    ''' <summary>
    ''' Compares only CreationTime, so two different lists created at the same instant count as
    ''' equal. The other operand is oCurrentDistList, which the caller must assign beforehand.
    ''' </summary>
    Private Function equalItem(ByVal item As Microsoft.Office.Interop.Outlook.DistListItem) As Boolean
        If item.CreationTime = oCurrentDistList.CreationTime = True Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Used with List.ForEach in Test to save every collected list.
    ''' </summary>
    Private Sub saveDistList(ByVal item As Microsoft.Office.Interop.Outlook.DistListItem)
        item.Save()
    End Sub

    ''' <summary>
    ''' True as soon as any member's address matches an expected address. Members are read through
    ''' GetMember from index 1 up to MemberCount.
    ''' </summary>
    Private Function findContact(ByVal item As Microsoft.Office.Interop.Outlook.DistListItem) As Boolean
        ' A list with no members cannot match.
        If item.MemberCount = 0 Then Return False

        For i As Integer = 1 To item.MemberCount
            ' findContactName compares against this shared field, so it has to be set before
            ' each Exists call. The member address is lower-cased before the comparison.
            sMemberAddress = LCase(item.GetMember(i).Address)
            If oListcontact.Exists(AddressOf findContactName) = True Then
                Return True
            End If

        Next
        Return False
    End Function

    ''' <summary>
    ''' The expected address is lower-cased again, so the comparison ignores case on both sides.
    ''' </summary>
    Private Function findContactName(ByVal sContactAddress As String) As Boolean
        If sContactAddress.ToLower = sMemberAddress Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' AndAlso skips the member scan for lists whose name does not match. Find therefore returns
    ''' the first list that passes both tests.
    ''' </summary>
    Private Function findNameAndContact(ByVal item As Microsoft.Office.Interop.Outlook.DistListItem) As Boolean
        Return findName(item) AndAlso findContact(item)
    End Function

    Private Function findName(ByVal item As Microsoft.Office.Interop.Outlook.DistListItem) As Boolean
        ' In Visual Basic, comparing a String to Nothing with = is also True for an empty string,
        ' so an empty or missing subject never matches.
        If item.Subject = Nothing Then
            Return False
        End If
        ' Matches the subject against the "var_titlelist" resource with case ignored. For example,
        ' "Team" matches a resource value of "TEAM".
        If item.Subject.ToLower = Me.Resources.GetStringValue("var_titlelist").ToLower Then
            Return True
        End If

        Return False
    End Function


#End Region

    ''' <summary>
    ''' Error numbers given to wrapped exceptions, one per phase plus one for getListOfNewListDist,
    ''' so a traced error shows where it was raised.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x4123_PreInit_Error = 2043884
        AU7x4123_Init_Error = 2043885
        AU7x4123_InitComplete_Error = 2043886
        AU7x4123_PreTest_Error = 2043887
        AU7x4123_Test_Error = 2043888
        AU7x4123_TestComplete_Error = 2043889
        AU7x4123_getListOfNewListDist_Error = 2043890
    End Enum

End Class
