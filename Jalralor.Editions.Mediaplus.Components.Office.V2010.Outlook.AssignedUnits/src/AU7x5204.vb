Imports System.IO
Imports System.Reflection
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook


Class AU7x5204
    Inherits AssignedUnitModel

#Region "Enum"

    ''' <summary>
    ''' Each phase reports its own number in ErrorNumber, so a logged error shows which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x5204_PreInit_Error = 2224296 '          ' Erreur durant la préinit
        AU7x5204_Init_Error = 2224297 '             ' Erreur durant l'initialisation
        AU7x5204_InitComplete_Error = 2224298 '     ' Erreur durant le complete
        AU7x5204_PreTest_Error = 2224299 '          ' Erreur durant la pré-correction
        AU7x5204_Test_Error = 2224300 '             ' Erreur durant la correction
        AU7x5204_TestComplete_Error = 2224301 '     ' Erreur durant la correction complémetaire
        AU7x5204_getListOfNewFolder_Error = 2224302 'Erreur durant le résupération des dossiers tempo
    End Enum

#End Region
#Region "Properties"

    ' variables
    Private pioUserParameters As New Tools.UserParameters
    Private pioJalralorManager As New Tools.JalralorFolderManager
    Private pioCommon As New Tools.Common
    Private pioDialogBox As New Tools.DialogBox
    Private dDateInit As Date

    'liste des répertoires generés ( créés ou supprimés ) par les tests
    Private oCurrentFolder As MAPIFolder = Nothing ' Le dossier courant
    ''' <summary>
    ''' Search folders present before the learner works, filled once in InitComplete.
    ''' </summary>
    Private oListInitFolder As New Generic.List(Of MAPIFolder)
    ''' <summary>
    ''' Search folders added since the snapshot. This list is rebuilt by Test and again by every
    ''' deletion pass.
    ''' </summary>
    Private oListFinalFolder As New Generic.List(Of MAPIFolder)

    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds an object of another type.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region
#Region "PreInit"

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'test si l'application est démarrée
            PreInit = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            ' Exit Function returns the failing ReadyState already held in PreInit, so the base
            ' PreInit is only reached when every check passes.
            If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Exit Function
            End If

            'Test si la boite de dialogue est gérée
            PreInit = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
            If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Exit Function
            End If

            'quick search dialog
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters, MyBase.Resources)

            'common tasks : close all items and dialog boxs
            PreInit = My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources)
            If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Exit Function
            End If

            ' Settings are saved into pioUserParameters here, and TestComplete restores them from
            ' the same instance. Both phases must run on one object.
            My.Component.PreInit.SaveParamUser(pioUserParameters, MyBase.Resources)

            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized, MyBase.Resources)

            My.Component.PreInit.FinalTasks(MyBase.Resources)

        Catch ExWindowsApplication As WindowsApplicationException
            ' Errors already raised as WindowsApplicationException are rethrown unchanged so their
            ' own error number survives. Only other exceptions are wrapped with this phase's
            ' number. Every phase below follows the same rule.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch Ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU7x5204_PreInit_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw NewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

#End Region
#Region "Init"

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFolder As MAPIFolder = Nothing
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'create jalralor folder
            folderInfos = New Client.Plugin.Base.Component.FolderInfos()
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.FullPersonalPath(MyBase.Resources)
            ' The source and destination file names come from resources, so this copy depends on
            ' both keys being defined.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            'copy file into // Outlook // personnal path
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' The folder must exist before getJalralorFolder looks it up and before sample items
            ' are created in it.
            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderInbox, MyBase.Resources)

            'get the jalralor folder element
            oFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, MyBase.Resources)

            pioJalralorManager.createJalralorItems(oFolder, MyBase.Resources, Paths)

            'select the jalralor folder
            pioCommon.displayFolder(oFolder)

            My.Component.Init.FinalTasks(MyBase.Resources)

        Catch ExWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch Ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU7x5204_Init_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw NewEx
        Finally
            ' Local references are cleared on every exit path, including failures.
            folderInfos = Nothing
            fileInfos = Nothing
            oFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

#End Region
#Region "InitComplete"

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'get all search folders
            Dim fSearchFolder As Folders = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetSearchFolders()

            'get all the folders available
            For i As Integer = 1 To fSearchFolder.Count
                ' This snapshot is the baseline for spotting the learner's folders. It is taken
                ' after Init has prepared the mailbox and before the learner works, and
                ' getListOfNewFolder compares against it by EntryID.
                oListInitFolder.Add(fSearchFolder(i))
            Next
        Catch ExWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch Ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU7x5204_InitComplete_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw NewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region
#Region "PreTest"

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        'Teste si la boite de messagerie Outlook est visible
        Try
            PreTest = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Exit Function
            End If
            PreTest = My.Component.PreTest.hasExplorer(MyBase.Resources)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Exit Function
            End If

            'activation of outlook application
            My.Component.ApplicationManager.Activate(False)

            PreTest = My.Component.PreTest.hasStillAttachments(MyBase.Resources)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Exit Function
            End If

        Catch ExWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch Ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU7x5204_PreTest_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw NewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region
#Region "Test"

    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFolderNamespace As MAPIFolder = Nothing
        Dim oFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'creation du retour au LMS

        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            'get all the search folders available
            oListFinalFolder = getListOfNewFolder()

            'si pas de répertoires de recherche, il s'agit probablement de créations de dossiers ou d'items
            If oListFinalFolder.Count = 0 Then
                ' Without a new search folder the answer scores 0 with message A, and the folder
                ' contents are never examined.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'Test the attachment
            If Not oListFinalFolder.Exists(AddressOf findAttachments) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'sinon BRAVO !
            result.Score = 100
            ' Full marks are reached only after both earlier checks have passed.
            result.Message = Resources.HtmlWellDone

        Catch ExWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch Ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU7x5204_Test_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw NewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region
#Region "TestComplete"

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFolder As MAPIFolder = Nothing
        Dim fSearchFolder As Folders = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'common tasks
            TestComplete = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            ' When the common tasks fail, the function exits before user settings are restored and
            ' before any search folder is deleted.
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Exit Function
            End If

            'on remet les préférences
            My.Component.TestComplete.RestoreParamUser(pioUserParameters, MyBase.Resources)

            'delete all the search folders
            fSearchFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetSearchFolders
            ' Tant que le dossier détecté est un dossier de recherche supprime le !
            'get all the folders available
            For i As Integer = 1 To fSearchFolder.Count
                ' Each call rescans the store and a failure inside ends that pass silently, so
                ' repeating it once per search folder counted here lets later passes remove new
                ' folders an earlier pass left behind. The bound is read once, before the first
                ' deletion.
                deleteFolderSearch()
            Next

            My.Component.TestComplete.FinalTasks(MyBase.Resources)

        Catch ExWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch Ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU7x5204_TestComplete_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw NewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region
#Region "Functions"

    ' récupère les différences entre l'éntat initial et le test
    Private Function getListOfNewFolder() As Generic.List(Of MAPIFolder)

        ' Returns only folders absent from the baseline. For example, with A and B at InitComplete
        ' and A, B and C now, the result is C alone. With no new folder it is empty.
        Dim listResult As New Generic.List(Of MAPIFolder)
        Dim folder As Folders = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewFolder")

        Try

            'stocke les dossier résultante de la recherche et que l'on veut conserver
            Dim oFolderExist As Boolean

            'get all the search folders
            folder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetSearchFolders()

            'get all the folders available
            For i As Integer = 1 To folder.Count

                ' equalItem reads this field, so it must hold the folder under test before Exists
                ' is called.
                oCurrentFolder = folder(i)

                'On sauvegarde les dossier de recherche existant avant la pré correction
                oFolderExist = oListInitFolder.Exists(AddressOf equalItem)
                If oFolderExist = False Then
                    listResult.Add(oCurrentFolder)
                End If
            Next

        Catch ExWindowsApplication As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewFolder")
            Throw

        Catch Ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewFolder de la classe : " & Me.GetType.ToString, Ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU7x5204_getListOfNewFolder_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewFolder")
            Throw NewEx
        Finally
            folder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewFolder")

        Return listResult

    End Function

    ' fonction de recherche pour sélection du dossier match
    Private Function equalItem(ByVal item As MAPIFolder) As Boolean
        ' The folder being looked up comes from the oCurrentFolder field, not a parameter, so
        ' callers must set it before passing this to Exists. Folders are matched by EntryID, not
        ' by name.
        If item.EntryID = oCurrentFolder.EntryID Then
            Return True
        End If
        Return False
    End Function

    ' Fonction de recherche d'attachement
    Private Function findAttachments(ByVal oFolder As MAPIFolder) As Boolean

        Dim enum1 As System.Collections.IEnumerator = Nothing
        Dim i As Integer = 0
        Dim oCurrentItem As Object = Nothing
        Dim oCurrentMail As MailItem
        Dim bResult As Boolean

        ' There is no Catch here, so an Outlook error while reading items reaches Test and is
        ' reported there with the Test error number.
        TraceHelp.DebutTrace(Me.GetType.ToString, "findAttachments")

        'In the search folder if we have no items, then we don't have a condition corresponding to our search.
        If oFolder.Items.Count = 0 Then
            TraceHelp.FinTrace(Me.GetType.ToString, "findAttachments")
            Return False
        End If

        'in the search folder every mail must have an attachment.
        Try
            ' The enumerator is disposed in Finally whether the loop ends normally, returns early,
            ' or throws.
            enum1 = oFolder.Items.GetEnumerator()

            While enum1.MoveNext

                'Do something based on the item type.

                oCurrentItem = enum1.Current
                ' Only mail items are checked. Other item types are skipped, so a non-empty folder
                ' holding no mail at all still passes.
                If TypeOf (oCurrentItem) Is MailItem Then

                    ' Le dossier contient des messages
                    oCurrentMail = oCurrentItem

                    ' Si un message n'a pas d'attachement alors le dossier ne convient pas
                    If oCurrentMail.Attachments.Count = 0 Then
                        ' A mail with no visible attachment still passes if the hasattachment
                        ' property reports one. Only when both checks say no is the folder
                        ' rejected.
                        If CType(oCurrentMail.PropertyAccessor.GetProperty("urn:schemas:httpmail:hasattachment"), Boolean) = False Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "findAttachments")
                            Return False
                        End If
                    End If

                End If
            End While

        Finally
            'Usage conditionnel
            If TypeOf (enum1) Is System.IDisposable Then
                TryCast(enum1, System.IDisposable).Dispose()
            End If
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "findAttachments")
        Return True
    End Function

    'delete the folder
    Private Sub deleteFolderSearch()

        Dim oSearchFolder As Folders = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "deleteFolderSearch")

        ' Any exception here is swallowed, so a failed deletion never stops TestComplete. The
        ' caller relies on repeated calls instead.
        Try

            'get all the temporary folders
            oSearchFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetSearchFolders

            'on récupère les dossiers à supprimer 
            oListFinalFolder = getListOfNewFolder()

            'get all the temporary folders
            For i As Integer = 1 To oSearchFolder.Count

                ' This must be assigned after getListOfNewFolder returns, because that call also
                ' writes oCurrentFolder, and equalItem reads the field when Exists runs.
                oCurrentFolder = oSearchFolder(i)

                'on regarde si le dossier n'est pas un dossier ajouté pendant la pré-pénètration pour ne pas le supprimer.
                'on regarde si le dossier n'est pas un dossier ajouté pendant l'exercice pour ne pas le supprimer.
                'Le dossier à supprimer est soit le dossier de pré pénètration non modifié
                'Ou le dossier de l'exercice
                If oListFinalFolder.Exists(AddressOf equalItem) Then
                    ' Only folders missing from the InitComplete snapshot are deleted, so search
                    ' folders that existed before the exercise are kept.
                    oCurrentFolder.Delete()
                End If
            Next

        Catch ex As Exception
            'erreur ou le depot de vista était affecté
            TraceHelp.FinTrace(Me.GetType.ToString, "deleteFolderSearch")
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "deleteFolderSearch")

    End Sub

    Private Function getAttachments(ByVal oObject As Object) As Object

        TraceHelp.DebutTrace(Me.GetType.ToString, "getAttachments")

        Try
            Return oObject.GetType.InvokeMember("Attachments", BindingFlags.GetProperty, Nothing, oObject, New Object() {})

        Catch ex As Exception
            'Ignore Exceptions.
            TraceHelp.FinTrace(Me.GetType.ToString, "getAttachments")
            Return Nothing

        Finally
            TraceHelp.FinTrace(Me.GetType.ToString, "getAttachments")
        End Try

    End Function

#End Region

End Class
