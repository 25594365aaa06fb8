' Stand-in for Microsoft Office (Outlook object model): not the real product; only the members this project calls.
' Folders and the one local store (a personal folders file) that holds them, in memory for the process.
Namespace Microsoft.Office.Interop.Outlook

    Public Class MAPIFolder
        Friend ReadOnly Contents As New List(Of Object)
        Friend Kind As OlDefaultFolders
        Friend ParentFolder As MAPIFolder
        Private ReadOnly pioStore As Store
        Private ReadOnly pioFolders As Folders
        Private ReadOnly pioViews As Views
        Private pioCurrentView As View

        Friend Sub New(ByVal name As String, ByVal kind As OlDefaultFolders, ByVal parentFolder As MAPIFolder, Optional ByVal store As Store = Nothing)
            Me.Name = name
            Me.Kind = kind
            Me.ParentFolder = parentFolder
            pioStore = If(store, parentFolder.Store)
            pioFolders = New Folders(Me)
            pioViews = New Views(Me)
            pioViews.AddStandard()
        End Sub

        Public Property Name As String
        Public Property Description As String = ""
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor(Me)

        ''' <summary>Sets the kind of items the folder holds from a container class (IPF.Note, IPF.Contact...).</summary>
        Friend Sub SetContainerClass(ByVal containerClass As String)
            Select Case containerClass.ToUpperInvariant()
                Case "IPF.APPOINTMENT" : Kind = OlDefaultFolders.olFolderCalendar
                Case "IPF.CONTACT" : Kind = OlDefaultFolders.olFolderContacts
                Case "IPF.TASK" : Kind = OlDefaultFolders.olFolderTasks
                Case "IPF.STICKYNOTE" : Kind = OlDefaultFolders.olFolderNotes
                Case "IPF.JOURNAL" : Kind = OlDefaultFolders.olFolderJournal
                Case Else : Kind = OlDefaultFolders.olFolderInbox
            End Select
        End Sub
        Public Property EntryID As String = "0000000038A1BB1005E5101AA1BB08002B2A56C2" & Guid.NewGuid().ToString("N").ToUpper()
        Public Property ShowAsOutlookAB As Boolean = True

        Public ReadOnly Property Store As Store
            Get
                Return pioStore
            End Get
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return pioStore.StoreID
            End Get
        End Property

        Public ReadOnly Property FolderPath As String
            Get
                Return If(ParentFolder Is Nothing, "\\" & Name, ParentFolder.FolderPath & "\" & Name)
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return If(ParentFolder, CObj(OutlookSession.CurrentNameSpace))
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return OutlookSession.RunningApplication
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return OutlookSession.CurrentNameSpace
            End Get
        End Property

        Public ReadOnly Property Folders As Folders
            Get
                Return pioFolders
            End Get
        End Property

        ''' <summary>The items saved in the folder, as they are now.</summary>
        Public ReadOnly Property Items As Items
            Get
                ' Each call copies the folder's contents as they are at that moment. An Items
                ' object obtained earlier does not see items saved or removed later, unlike
                ' Outlook's Items, which follow the folder.
                Return New Items(Me, Contents)
            End Get
        End Property

        Public ReadOnly Property DefaultItemType As OlItemType
            Get
                Select Case Kind
                    Case OlDefaultFolders.olFolderCalendar : Return OlItemType.olAppointmentItem
                    Case OlDefaultFolders.olFolderContacts : Return OlItemType.olContactItem
                    Case OlDefaultFolders.olFolderTasks : Return OlItemType.olTaskItem
                    Case OlDefaultFolders.olFolderNotes : Return OlItemType.olNoteItem
                    Case OlDefaultFolders.olFolderJournal : Return OlItemType.olJournalItem
                    Case Else : Return OlItemType.olMailItem
                End Select
            End Get
        End Property

        Public ReadOnly Property DefaultMessageClass As String
            Get
                Select Case Kind
                    Case OlDefaultFolders.olFolderCalendar : Return "IPM.Appointment"
                    Case OlDefaultFolders.olFolderContacts : Return "IPM.Contact"
                    Case OlDefaultFolders.olFolderTasks : Return "IPM.Task"
                    Case OlDefaultFolders.olFolderNotes : Return "IPM.StickyNote"
                    Case OlDefaultFolders.olFolderJournal : Return "IPM.Activity"
                    Case Else : Return "IPM.Note"
                End Select
            End Get
        End Property

        Public ReadOnly Property Views As Views
            Get
                Return pioViews
            End Get
        End Property

        ''' <summary>The view of that name or number, also when asked for by reflection with it.</summary>
        Public ReadOnly Property Views(ByVal Index As Object) As View
            Get
                Return pioViews.Item(Index)
            End Get
        End Property

        Public ReadOnly Property CurrentView As View
            Get
                Return If(pioCurrentView, pioViews.Item(1))
            End Get
        End Property

        Friend Sub SetCurrentView(ByVal view As View)
            pioCurrentView = view
        End Sub

        Friend Function IsWithin(ByVal ancestor As MAPIFolder) As Boolean
            Dim f As MAPIFolder = Me
            While f IsNot Nothing
                If f Is ancestor Then Return True
                f = f.ParentFolder
            End While
            Return False
        End Function

        ''' <summary>A default folder cannot go; another goes to Deleted Items, or for good when it is there already.</summary>
        Public Sub Delete()
            If ParentFolder Is Nothing OrElse Store.IsDefault(Me) Then Throw New System.Runtime.InteropServices.COMException("Cannot delete this folder.")
            Dim deleted As MAPIFolder = Store.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            If IsWithin(deleted) Then
                ParentFolder.Folders.List.Remove(Me)
                ParentFolder = Nothing
            Else
                MoveTo(deleted)
            End If
        End Sub

        Public Sub MoveTo(ByVal DestinationFolder As MAPIFolder)
            ParentFolder.Folders.List.Remove(Me)
            ParentFolder = DestinationFolder
            DestinationFolder.Folders.List.Add(Me)
        End Sub

        ''' <summary>
        ''' Only the items are copied here, not the subfolders, which Outlook's CopyTo takes along
        ''' with the folder.
        ''' </summary>
        Public Function CopyTo(ByVal DestinationFolder As MAPIFolder) As MAPIFolder
            Dim f As MAPIFolder = DestinationFolder.Folders.Add(Name, Kind)
            For Each o As Object In Contents
                CType(CType(o, OutlookItem).Copy(), OutlookItem).Move(f)
            Next
            Return f
        End Function

        Public Sub Display()
            Dim e As Explorer = OutlookSession.OpenExplorers.Add(Me, OlFolderDisplayMode.olFolderDisplayNormal)
            e.Display()
        End Sub
    End Class

    Public Class Folder
        Inherits MAPIFolder

        Friend Sub New(ByVal name As String, ByVal kind As OlDefaultFolders, ByVal parentFolder As MAPIFolder, Optional ByVal store As Store = Nothing)
            MyBase.New(name, kind, parentFolder, store)
        End Sub
    End Class

    ''' <summary>The personal folders file: a root folder with the default folders under it, rules and search folders.</summary>
    Public Class Store
        Private ReadOnly pioRoot As Folder
        Private ReadOnly pioDefaults As New Dictionary(Of OlDefaultFolders, MAPIFolder)
        Private ReadOnly pioRules As Rules
        Private ReadOnly pioSearchFolders As Folders

        Friend Sub New(ByVal displayName As String)
            Me.DisplayName = displayName
            pioRoot = New Folder(displayName, OlDefaultFolders.olFolderInbox, Nothing, Me)
            For Each kv In New Dictionary(Of OlDefaultFolders, String) From {
                    {OlDefaultFolders.olFolderDeletedItems, "Deleted Items"}, {OlDefaultFolders.olFolderInbox, "Inbox"},
                    {OlDefaultFolders.olFolderOutbox, "Outbox"}, {OlDefaultFolders.olFolderSentMail, "Sent Items"},
                    {OlDefaultFolders.olFolderCalendar, "Calendar"}, {OlDefaultFolders.olFolderContacts, "Contacts"},
                    {OlDefaultFolders.olFolderJournal, "Journal"}, {OlDefaultFolders.olFolderNotes, "Notes"},
                    {OlDefaultFolders.olFolderTasks, "Tasks"}, {OlDefaultFolders.olFolderDrafts, "Drafts"}}
                pioDefaults(kv.Key) = pioRoot.Folders.Add(kv.Value, kv.Key)
            Next
            pioRules = New Rules(Me)
            pioSearchFolders = New Folders(Me)
        End Sub

        Public Property DisplayName As String
        Public ReadOnly Property StoreID As String = "0000000038A1BB1005E5101AA1BB08002B2A56C2" & Guid.NewGuid().ToString("N").ToUpper()
        Public ReadOnly Property ExchangeStoreType As OlExchangeStoreType = OlExchangeStoreType.olNotExchange

        ''' <summary>
        ''' The path is built from the display name alone. No file is ever written there because the
        ''' store lives in memory, whereas Outlook gives the file that actually backs the store.
        ''' </summary>
        Public ReadOnly Property FilePath As String
            Get
                Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "Outlook", DisplayName & ".pst")
            End Get
        End Property

        Public Function GetRootFolder() As MAPIFolder
            Return pioRoot
        End Function

        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
            Return pioDefaults(FolderType)
        End Function

        Friend Function IsDefault(ByVal folder As MAPIFolder) As Boolean
            Return pioDefaults.ContainsValue(folder)
        End Function

        Public Function GetRules() As Rules
            Return pioRules
        End Function

        Public Function GetSearchFolders() As Folders
            Return pioSearchFolders
        End Function

        Friend Iterator Function AllFolders(Optional ByVal start As MAPIFolder = Nothing) As IEnumerable(Of MAPIFolder)
            Dim f As MAPIFolder = If(start, pioRoot)
            Yield f
            For Each child As MAPIFolder In f.Folders.List
                For Each d As MAPIFolder In AllFolders(child)
                    Yield d
                Next
            Next
        End Function
    End Class

    Public Class Stores
        Inherits StandInCollection(Of Store)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function KeyOf(ByVal member As Store) As String
            Return member.DisplayName
        End Function
    End Class

End Namespace
