' Runs one Outlook exercise through the lifecycle the base model defines. PreInit checks the
' environment, records the kind of default store and shows the Contacts view. Init builds a
' dedicated folder of contacts, and InitComplete stamps the start time. PreTest confirms that
' folder is still in place, and Test scores mail windows opened after the start time by the names
' of their attachments. TestComplete restores user settings and discards those new mails. The
' store type travels from PreInit to Test and to the query text through the nested
' ResourceManager, while the start time, the searched attachment name and the current mail are
' fields the list predicates read.
Imports MSOUTL = Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Friend Class AU7x5406
    Inherits AssignedUnitModel
    ''' <summary>
    ''' User settings are saved in PreInit and restored in TestComplete through this same instance,
    ''' so it must live for the whole run.
    ''' </summary>
    Private pioUserParameters As New Tools.UserParameters()
    Private pioJalralorManager As New Tools.JalralorFolderManager()
    Private pioCommon As New Tools.Common()
    Private pioDialogBox As New Tools.DialogBox()
    ''' <summary>
    ''' InitComplete stamps this start time, and getListOfNewMails keeps only mails created after
    ''' it. Before InitComplete runs it holds Date's default value, so every open mail would count
    ''' as new.
    ''' </summary>
    Private dDateInit As Date
    ''' <summary>
    ''' Filled from open inspectors by Test and refilled by TestComplete before closing windows.
    ''' </summary>
    Private oListMail As New List(Of MSOUTL.MailItem)
    ''' <summary>
    ''' Holds the name the attachmentFileName predicate looks for. Test reassigns it before each
    ''' Find because List.Find passes only the item to the predicate.
    ''' </summary>
    Private sFileAttachmentName As String = ""
    ''' <summary>
    ''' Holds the mail whose inspector TestComplete is visiting, so that the equalItem predicate can
    ''' compare against it.
    ''' </summary>
    Private oCurrentMail As MSOUTL.MailItem = Nothing
    ''' <summary>
    ''' PreInit sets None when the default store is not Exchange and there are no accounts. It sets
    ''' OtherAccount when the store is not Exchange but accounts exist. Otherwise the
    ''' ResourceManager default of Exchange stays.
    ''' </summary>
    Friend Enum enuStoreType  'variable de stockage des différents état
        None = 0
        Exchange = 1
        OtherAccount = 2
    End Enum

    Private pieStateStore As enuStoreType

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base pioPaths field as the Outlook-specific Paths type; the cast fails if a
    ''' different Paths type was assigned.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the environment checks in order and returns the first non-Ok state without preparing
    ''' anything further. Only when every check passes does it record the store type, save user
    ''' settings, show the Contacts explorer and defer to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oReady As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return oReady

            End If

            oReady = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return oReady

            End If

            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, Resources)

            oReady = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return oReady

            End If

            'exchange sent to account of other type***************************************************
            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = MSOUTL.OlExchangeStoreType.olNotExchange And My.Component.ApplicationManager.Application.Session.Accounts.Count = 0 Then
                ' With no Exchange store and no account, Test gives 0 with the not-Exchange
                ' message, and HtmlQuery switches to its not-Exchange text.
                CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.None
            End If

            If My.Component.ApplicationManager.Application.Session.DefaultStore.ExchangeStoreType = MSOUTL.OlExchangeStoreType.olNotExchange And My.Component.ApplicationManager.Application.Session.Accounts.Count > 0 Then
                ' A non-Exchange store with accounts is marked OtherAccount, which Test scores
                ' like Exchange. When the default store is Exchange, neither branch runs and the
                ' constructor's Exchange value stays.
                CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.OtherAccount
            End If
            '******************************************************************************************

            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)

            ' Shows the Contacts default folder maximized; Init then creates the exercise folder
            ' under that same default folder.
            pioCommon.displayExplorer(MSOUTL.OlDefaultFolders.olFolderContacts, MSOUTL.OlWindowState.olMaximized, Resources)

            My.Component.PreInit.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            ' Exceptions already of the plugin's own type pass through unchanged once the trace is
            ' closed. Any other exception is wrapped below with this phase's numbered error.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As System.Exception

            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x5406_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Creates the exercise folder under Contacts, fills it with the items described by Paths and
    ''' shows it. PreTest later finds this same folder through getJalralorFolder.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFolder As MSOUTL.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            Dim oFolders As New Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            oFolders.SourceFolder = Me.Paths.SourceFilePath
            oFolders.DestinationFolder = Me.Paths.FullPersonalPath(Resources)

            'create jalralor folder
            pioJalralorManager.createJalralorFolder(MSOUTL.OlDefaultFolders.olFolderContacts, Resources)
            ' The folder is looked up after creation because the creating call hands nothing back
            ' that is used here.
            oFolder = pioJalralorManager.getJalralorFolder(MSOUTL.OlDefaultFolders.olFolderContacts, Resources)
            pioJalralorManager.createJalralorItems(oFolder, Resources, Paths)
            pioCommon.displayFolder(oFolder)
            My.Component.Init.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As System.Exception

            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x5406_Init_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw ex2

        Finally

            Dim oFolders As Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
            Dim oFiles As Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
            Dim oDestFolder As Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing

            oFolders = Nothing
            oFiles = Nothing
            oDestFolder = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Stamps dDateInit once setup is finished, so only mails created afterwards are judged as the
    ''' user's work.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            dDateInit = Now


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As System.Exception

            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x5406_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw ex2

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks, in order, the common state, an open explorer, then that the exercise folder exists,
    ''' is active, has the expected item count and still holds the item keyed contact-9. The first
    ''' failing state is returned and later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim oFolder As MSOUTL.MAPIFolder = Nothing


        Try
            Dim oReady As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return oReady

            End If

            oReady = My.Component.PreTest.hasExplorer(Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return oReady

            End If

            My.Component.ApplicationManager.Activate(False)
            oFolder = pioJalralorManager.getJalralorFolder(MSOUTL.OlDefaultFolders.olFolderContacts, Resources)

            oReady = My.Component.PreTest.JalralorFolderExists(oFolder, Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return oReady

            End If

            oReady = My.Component.PreTest.isJalralorFolderActive(oFolder, Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return oReady

            End If

            oReady = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(oFolder, Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return oReady

            End If

            oReady = My.Component.PreTest.hasCorrectItemInFolder("contact-9", oFolder, Resources, True)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return oReady

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception

            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x5406_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Always reports Ok as its state; the verdict lives in result. result is replaced by a fresh
    ''' object before any check, so a caller never sees a score from an earlier call.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oMailCurrent As MSOUTL.MailItem = Nothing
        Dim oPjImpossible As MSOUTL.MailItem = Nothing
        Dim oMailVcf As MSOUTL.MailItem = Nothing
        Dim oMailBon As MSOUTL.MailItem = Nothing

        Dim sUserName As String = ""
        Dim svalue As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            ' Without a usable store the exercise cannot be done, so the user gets 0 with the
            ' dedicated message instead of being checked.
            If CType(pioResources, ResourceManager).DefaultStoreType = enuStoreType.None Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NotExchange")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only mail windows that are open now and were created after InitComplete are judged.
            oListMail = getListOfNewMails()

            If oListMail.Count() = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Find returns the first open mail in list order, or Nothing. Activating it brings
            ' that window forward, though a later branch may activate another.
            oMailCurrent = (oListMail.Find(AddressOf Me.inspectorOpenened))
            If Not oMailCurrent Is Nothing Then
                oMailCurrent.GetInspector.Activate()
            End If

            svalue = Resources.GetStringValue("item-1")
            ' Example: first name Foo, last name Bar and title "Mr." give user name "foo Bar". The
            ' names searched are then "Mr  foo Bar.vcf" (the dot becomes a space), "foo Bar.vcf"
            ' and "foo Bar.msg". Matching lowercases both sides, so case never matters.
            sUserName = Resources.GetStringValue(svalue & "_property_firstname").ToLower() & " " & Resources.GetStringValue(svalue & "_property_lastname")
            sFileAttachmentName = Resources.GetStringValue(svalue & "_property_title").Replace(".", " ") & " " & sUserName & ".vcf"

            ' Each Find reads sFileAttachmentName, so each assignment must come before its Find.
            oPjImpossible = (oListMail.Find(AddressOf Me.attachmentFileName))
            sFileAttachmentName = sUserName & ".vcf"

            oMailVcf = (oListMail.Find(AddressOf Me.attachmentFileName))
            sFileAttachmentName = sUserName & ".msg"

            oMailBon = (oListMail.Find(AddressOf Me.attachmentFileName))


            'pas de mail "vCard" en PJ
            If oMailVcf Is Nothing And oMailBon Is Nothing And oPjImpossible Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'mail "vCard" en PJ sans bonne identité
            If (Not oMailVcf Is Nothing) And oMailBon Is Nothing Then
                ' A vCard named after the contact, with no .msg mail anywhere, scores 0. That mail
                ' is brought forward so the user sees what was judged.
                oMailVcf.GetInspector.Activate()
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If (Not oPjImpossible Is Nothing) And oMailBon Is Nothing Then
                ' A vCard whose name includes the title gets the same verdict as the plain vCard.
                oPjImpossible.GetInspector.Activate()
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Every earlier branch has returned unless oMailBon is set, so it is non-null here. A
            ' .msg mail scores 100 even if vCard mails also exist.
            oMailBon.GetInspector.Activate()
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As System.Exception

            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x5406_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the settings PreInit saved, then discards every open new mail so those windows do
    ''' not stay behind after the exercise.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReady As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return oReady

            End If

            'restore old user parameters
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, Resources)

            'close opened new mail items
            oListMail = getListOfNewMails()
            ' Walks Inspectors from Count down to 1 because closing one removes it from the
            ' collection. Counting upward would shift the later indexes and skip windows.
            For iInspector As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                Dim oInspector As MSOUTL.Inspector = My.Component.ApplicationManager.Application.Inspectors.Item(iInspector)
                If TypeOf (oInspector.CurrentItem) Is MSOUTL.MailItem AndAlso pioCommon.isInspectorOpened(oInspector) = True Then

                    ' Stored in a field because List.Exists passes only the list item to
                    ' equalItem.
                    oCurrentMail = oInspector.CurrentItem

                    If oListMail.Exists(AddressOf Me.equalItem) AndAlso pioCommon.isInspectorOpened(oCurrentMail.GetInspector) Then

                        ' olDiscard closes the window without saving, so the user's draft is
                        ' dropped rather than stored.
                        oCurrentMail.GetInspector.Close(MSOUTL.OlInspectorClose.olDiscard)

                    End If

                End If

            Next

            My.Component.TestComplete.FinalTasks(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As System.Exception

            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x5406_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Values rise by one from the first: Init_Error is 2224505 and getListOfNewMails_Error is
    ''' 2224510.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x5406_PreInit_Error = 2224504
        AU7x5406_Init_Error
        AU7x5406_InitComplete_Error
        AU7x5406_PreTest_Error
        AU7x5406_Test_Error
        AU7x5406_TestComplete_Error
        AU7x5406_getListOfNewMails_Error
    End Enum

    ''' <summary>
    ''' Collects mails shown in open inspectors whose CreationTime is strictly after dDateInit.
    ''' Mails sitting in folders without an open window are not seen, and an empty list means
    ''' nothing qualifies.
    ''' </summary>
    Private Function getListOfNewMails() As List(Of MSOUTL.MailItem)

        Dim oListMailItem As New List(Of MSOUTL.MailItem)
        Dim oInspector As MSOUTL.Inspector = Nothing
        Dim oMailItem As MSOUTL.MailItem = Nothing
        Dim oFolder As MSOUTL.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewMails")

        Try

            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf (oInspector.CurrentItem) Is MSOUTL.MailItem Then

                    oMailItem = oInspector.CurrentItem

                    If oMailItem.CreationTime > dDateInit Then
                        oListMailItem.Add(oInspector.CurrentItem)
                    End If

                End If
            Next

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewMails")
            Throw

        Catch ex As System.Exception

            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewContact de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x5406_getListOfNewMails_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewMails")
            Throw ex2

        Finally
            oFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewMails")
        Return oListMailItem

    End Function

    ''' <summary>
    ''' Predicate for List.Find; it is true when pioCommon reports the mail's inspector as open.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As MSOUTL.MailItem) As Boolean
        If pioCommon.isInspectorOpened(item.GetInspector) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares each attachment's file name with sFileAttachmentName, ignoring case. Outlook
    ''' collections start at 1, and a mail with no attachments gives False.
    ''' </summary>
    Private Function attachmentFileName(ByVal item As MSOUTL.MailItem) As Boolean
        For i As Integer = 1 To item.Attachments.Count
            If item.Attachments.Item(i).FileName.ToLower() = sFileAttachmentName.ToLower() Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Two mails count as the same when their CreationTime values are equal. oCurrentMail must be
    ''' set before Exists calls this.
    ''' </summary>
    Private Function equalItem(ByVal item As MSOUTL.MailItem) As Boolean

        If item.CreationTime = oCurrentMail.CreationTime Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Creates the nested ResourceManager keyed by this class's name. PreInit, Test and HtmlQuery
    ''' cast pioResources to that type, so this must run before them.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New AU7x5406.ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

    ''' <summary>
    ''' Resource access that also carries the store type decided in PreInit, so Test and the query
    ''' text agree on it.
    ''' </summary>
    Public Class ResourceManager
        Inherits Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        Private pieStateStore As enuStoreType

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)

            MyBase.New(typeName, resourceAssembly)
            ' Exchange is the value kept whenever PreInit finds an Exchange default store and
            ' leaves the type unchanged.
            Me.pieStateStore = AU7x5406.enuStoreType.Exchange

        End Sub
        ''' <summary>
        ''' Only the None type switches to the not-Exchange query; OtherAccount still shows the
        ''' normal one.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                If DefaultStoreType = enuStoreType.None Then
                    Return Me.GetStringValue("Html_Query_NotExchange")
                Else
                    Return Me.GetStringValue("Html_Query")
                End If
            End Get
        End Property
        Public Property DefaultStoreType() As enuStoreType
            Get
                Return pieStateStore
            End Get
            Set(value As enuStoreType)
                pieStateStore = value
            End Set
        End Property
    End Class

End Class
