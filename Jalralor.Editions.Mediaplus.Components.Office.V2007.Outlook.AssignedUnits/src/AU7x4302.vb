' Checks whether the user has created, in Outlook, a new search folder in the default store whose
' items carry attachments, and scores the result 0 or 100. The manager base runs the stages in
' order. PreInit checks the application and saves user parameters. Init copies the exercise file
' and builds a folder with items under the Inbox. InitComplete snapshots the existing search
' folders, Test compares the current search folders against that snapshot, and TestComplete
' restores the parameters and deletes the folders the user added. Folder matching goes through
' List.Exists with a predicate that reads the shared field oCurrentFolder, which each caller sets
' just before the call.
Option Explicit On
Option Strict On
Option Infer Off

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Outlook.Component
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook


''' <summary>
''' Each stage override follows the same pattern: indented trace lines, WindowsApplicationException
''' passed through unchanged, and any other exception wrapped with a stage-specific number from
''' enuExceptionNumber and traced before it is rethrown.
''' </summary>
Friend Class AU7x4302
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Private members"

    'objets pour la boite de dialogue et les paramètres
    Private pioUserParameters As New AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Creates the Jalralor folder under the Inbox and fills it with items during Init.
    ''' </summary>
    Private pioJalralorManager As New AssignedUnits.Tools.JalralorFolderManager
    ''' <summary>
    ''' Opens the explorer on the Inbox in PreInit and shows the built folder in Init.
    ''' </summary>
    Private pioCommon As New AssignedUnits.Tools.Common
    Private pioDialogBox As New AssignedUnits.Tools.DialogBox
    'private variables
    Private dDateInit As Date
    ''' <summary>
    ''' Cursor read by equalItem. getListOfNewFolder and deleteFolderSearch assign it right before
    ''' each Exists call, so the predicate always compares against the folder being scanned.
    ''' </summary>
    Private oCurrentFolder As MAPIFolder = Nothing
    ''' <summary>
    ''' Search folders present after Init, filled by InitComplete. Any search folder whose EntryID
    ''' is not in this list counts as created by the user.
    ''' </summary>
    Private oListInitFolder As New List(Of MAPIFolder)
    ''' <summary>
    ''' Search folders absent from the snapshot. Test sets it for scoring, and deleteFolderSearch
    ''' recomputes it before deleting.
    ''' </summary>
    Private oListFinalFolder As New List(Of MAPIFolder)

#End Region

#Region "Overriding methods"

    ''' <summary>
    ''' Indique le guid
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Indique le chemin d'accès du composant; serve à la copie des fichiers
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            ' pioPaths is held by the base class. The property shadows the base one so code here
            ' gets it typed as Component.Paths.
            pioPaths = value
        End Set
        Get
            ' CType throws at run time if the base field holds a paths object of another type.
            Return CType(pioPaths, Component.Paths)
        End Get
    End Property
    ''' <summary>
    ''' Test si l'outil est utilisable
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".PreInit")
        Trace.Indent()
        'gestion des erreurs
        Try
            Dim oReady As ReadyState
            oReady = My.Component.PreInit.IsValidApplication(Resources)
            ' Each check returns its non-Ok state at once, and the Finally block still unindents
            ' and logs the end of the stage.
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then Return oReady
            oReady = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then Return oReady
            'enregistrer les paramètres utilisateurs
            My.Component.PreInit.QuickSearchDialogBox(pioUserParameters)
            ' test les parametres de l'utilisateurs
            oReady = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then Return oReady
            ' Parameters are saved only after the common tasks report Ok. TestComplete restores
            ' them from this same pioUserParameters object.
            My.Component.PreInit.SaveParamUser(pioUserParameters, Resources)
            ' Maximizes an explorer on the Inbox so the exercise starts from a known window.
            pioCommon.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)
            ' indique la possibilite d'initialiser la classe
            My.Component.PreInit.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4302_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreInit")
        End Try
        ' Reached only when every check above reported Ok.
        Return MyBase.PreInit
    End Function
    ''' <summary>
    ''' Initialise l'outil
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        'obtient un nouveau dossier
        Dim oFolder As MAPIFolder = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".Init")
        Trace.Indent()
        Dim FoldersInfos As FolderInfos
        Dim FilesInfos As FileInfos
        'gestion des erreurs
        Try
            FoldersInfos = New FolderInfos

            FoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The source is the component's own file path, and the destination is obtained from
            ' Paths using Resources. The one file pair named by the File_SourceName_1 and
            ' File_DestinationName_1 resources is copied between them.
            FoldersInfos.DestinationFolder = Me.Paths(Resources)

            'copy les documents necessaire au fichier
            FilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FoldersInfos.FileInfosList.Add(FilesInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FoldersInfos)
            ' creee les dossiers
            pioJalralorManager.createJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)
            ' The folder is created first and then looked up, so the items and the display below
            ' act on the folder as it now exists in the Inbox.
            oFolder = pioJalralorManager.getJalralorFolder(OlDefaultFolders.olFolderInbox, Resources)
            ' creee les éléments dans les dossiers
            pioJalralorManager.createJalralorItems(oFolder, Resources, Paths)
            ' affiche le dossier
            pioCommon.displayFolder(oFolder)
            My.Component.Init.FinalTasks(Resources)
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4302_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".Init")
            'libère les ressources
            FoldersInfos = Nothing
            FilesInfos = Nothing
        End Try
        Return MyBase.Init
    End Function
    Public Overrides Function InitComplete() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".InitComplete")
        Trace.Indent()
        Try
            Dim olNewFolder As Folders
            ' Reads the search folders of the default store through the MAPI namespace. The
            ' Folders collection is 1-based, hence the loop from 1 to Count.
            olNewFolder = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook.NameSpace).DefaultStore.GetSearchFolders

            For intI As Integer = 1 To olNewFolder.Count
                ' The snapshot is taken after Init has built its own folders, so only search
                ' folders the user adds later look new to getListOfNewFolder. Repeated calls would
                ' append duplicates, which Exists tolerates.
                oListInitFolder.Add(olNewFolder.Item(intI))
            Next
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4302_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".InitComplete")
        End Try
        Return MyBase.InitComplete
    End Function
    ''' <summary>
    ''' Pré-test
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".PreTest")
        Trace.Indent()
        'gestion des erreurs
        Try
            Dim oReady As ReadyState
            oReady = My.Component.PreTest.CommonTasks(Resources)
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then Return oReady
            oReady = My.Component.PreTest.hasExplorer(Resources)
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then Return oReady
            ' activer la fenètre
            My.Component.ApplicationManager.Activate()
            oReady = My.Component.PreTest.hasStillAttachments(Resources)
            If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then Return oReady
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4302_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreTest")
        End Try
        Return MyBase.PreTest
    End Function
    ''' <summary>
    ''' Test l'outil
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".Test")
        Trace.Indent()
        ' A fresh Result is assigned before the Try, so the caller's reference is replaced even
        ' when the test throws.
        result = New Result
        'gestion des erreurs
        Try
            ' Example: if the snapshot held search folders X and Y and the store now holds X, Y
            ' and Z, the list is just Z. Z then scores 100 only if findAttachments accepts it.
            oListFinalFolder = getListOfNewFolder()
            ' No new search folder gives response A. New folders that all fail the attachment
            ' check give response B. Both score 0 and still return Ok.
            If oListFinalFolder.Count = 0 Then
                result.Score = 0                    ' si oui => c'est qu'il a rencontrer un pb
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf Not oListFinalFolder.Exists(AddressOf findAttachments) Then
                result.Score = 0                    ' si oui => c'est qu'il a rencontrer un pb
                result.Message = Resources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4302_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".Test")
        End Try
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Test complete
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim olSearchFolder As Folders = Nothing
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".TestComplete")
        Trace.Indent()
        'gestion des erreurs
        Try
            ' Cleanup runs only when the ProgId Outlook.Application.12 resolves. Otherwise nothing
            ' is restored or deleted, and the base result is returned.
            If Tools.ProgIdType.Get("Outlook.Application.12") IsNot Nothing Then
                Dim oReady As ReadyState
                oReady = My.Component.TestComplete.CommonTasks(Resources)
                If Not oReady.ReadyState = ReadyState.EnuReadyState.Ok Then Return oReady
                My.Component.TestComplete.RestoreParamUser(pioUserParameters)
                olSearchFolder = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook.NameSpace).DefaultStore.GetSearchFolders
                ' deleteFolderSearch is called once per search folder present. Each call
                ' recomputes the new folders and swallows its errors, so a new folder left by one
                ' pass is tried again by the next.
                For intI As Integer = 1 To olSearchFolder.Count
                    deleteFolderSearch()
                Next
                My.Component.TestComplete.FinalTasks(Resources)
            End If
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4302_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".TestComplete")
        End Try
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Returns every search folder now in the default store whose EntryID matches none in
    ''' oListInitFolder. It leaves oCurrentFolder on the last folder scanned, or unchanged when the
    ''' store has none.
    ''' </summary>
    Private Function getListOfNewFolder() As List(Of MAPIFolder)
        Dim olNewFolder As Folders = Nothing
        Dim oList As New List(Of MAPIFolder)
        Trace.WriteLine("DEBUT function " & Me.GetType().ToString & ".getListOfNewFolder")
        Trace.Indent()
        Try
            olNewFolder = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook.NameSpace).DefaultStore.GetSearchFolders
            For intI As Integer = 1 To olNewFolder.Count
                oCurrentFolder = olNewFolder.Item(intI)
                ' equalItem reads oCurrentFolder, so that field is set on the line above before
                ' each lookup.
                If Not oListInitFolder.Exists(AddressOf equalItem) Then
                    oList.Add(oCurrentFolder)
                End If
            Next
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewFolder de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x4302_getListOfNewFolder_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Throw newEx
        Finally
            olNewFolder = Nothing
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".getListOfNewFolder")
        End Try
        Return oList
    End Function
    ''' <summary>
    ''' Predicate for List.Exists. Two MAPIFolder wrappers for the same folder may be different
    ''' objects, so identity is decided by EntryID against the shared oCurrentFolder.
    ''' </summary>
    Private Function equalItem(ByVal item As MAPIFolder) As Boolean
        If item.EntryID = oCurrentFolder.EntryID Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' A folder passes only if it has at least one item and every item passes, and the loop returns
    ''' False at the first failing item. An item passes when its late-bound Attachments collection
    ''' has one or more entries, or when the zero-attachment case below holds.
    ''' </summary>
    Private Function findAttachments(ByVal oFolder As MAPIFolder) As Boolean
        Dim oAttachments As Object = Nothing
        Dim [property] As Object = Nothing
        If oFolder.Items.Count = 0 Then
            Return False
        End If
        For Each item As Object In oFolder.Items
            oAttachments = getAttachments(item)
            ' Nothing means the item has no readable Attachments property, which fails the folder.
            If oAttachments IsNot Nothing Then
                If CType(oAttachments, Attachments).Count = 0 Then
                    ' A mail item with zero attachments still passes when this named property,
                    ' read as a string, is not empty. A non-mail item, or an empty or unreadable
                    ' value, fails the folder.
                    Dim oMail As MailItem = TryCast(item, MailItem)
                    If oMail Is Nothing Then
                        Return False
                    End If
                    Try
                        ' Any failure to read the property, including a missing value, fails the
                        ' folder through the Catch below.
                        [property] = oMail.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/id/{00062008-0000-0000-C000-000000000046}/8596001F").ToString
                    Catch ex As System.Exception
                        Return False
                    End Try
                    If [property].ToString = "" Then
                        Return False
                    End If
                End If
            Else
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Deletes from the default store each search folder that is not in the snapshot. The
    ''' new-folder list is taken before the loop, so the later reassignments of oCurrentFolder do
    ''' not disturb it. Any exception, including one from getListOfNewFolder, is swallowed and ends
    ''' the pass.
    ''' </summary>
    Private Sub deleteFolderSearch()
        Dim olSearchFolder As Folders = Nothing
        Try
            olSearchFolder = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook.NameSpace).DefaultStore.GetSearchFolders
            oListFinalFolder = getListOfNewFolder()
            For intI As Integer = 1 To olSearchFolder.Count
                oCurrentFolder = olSearchFolder.Item(intI)
                If oListFinalFolder.Exists(AddressOf equalItem) Then
                    ' Deleting while indexing up to a Count read earlier can shift later folders
                    ' or leave indices past the end. The resulting error ends the pass, and the
                    ' caller runs another.
                    oCurrentFolder.Delete()
                End If
            Next
        Catch ex As System.Exception

        End Try

    End Sub
#Region "Reflexion"
    ''' <summary>
    ''' Reads the Attachments property by reflection so any item type can be probed without knowing
    ''' its interface. Any failure, such as an item type without that property, yields Nothing.
    ''' </summary>
    Private Function getAttachments(ByVal oObject As Object) As Object
        Try
            Return oObject.GetType.InvokeMember("Attachments", Reflection.BindingFlags.GetProperty, Nothing, oObject, Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#End Region

#Region "Gestion des erreurs"

    ''' <summary>
    ''' Numbers run consecutively from the first value, so Init_Error is 2043973 and
    ''' getListOfNewFolder_Error is 2043978.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x4302_PreInit_Error = 2043972
        AU7x4302_Init_Error
        AU7x4302_InitComplete_Error
        AU7x4302_PreTest_Error
        AU7x4302_Test_Error
        AU7x4302_TestComplete_Error
        AU7x4302_getListOfNewFolder_Error
    End Enum

#End Region

End Class
