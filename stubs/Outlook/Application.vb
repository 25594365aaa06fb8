' Stand-in for Microsoft Office (Outlook object model): not the real product; only the members this project calls.
' The application, its MAPI session and its windows (explorers on folders, inspectors on items). Outlook runs
' once per user: every Application object is the same running Outlook, whose mail store lives for the
' process; while it runs, a process named OUTLOOK runs too, and Quit ends it.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>The one running Outlook: its session, windows and process.</summary>
    Friend Module OutlookSession
        Friend ReadOnly CurrentNameSpace As New [NameSpace]()
        Friend ReadOnly OpenExplorers As New Explorers(Nothing)
        Friend ReadOnly OpenInspectors As New Inspectors(Nothing)
        Friend RunningApplication As Application
        Friend RunningProcess As StandInProcess
        ''' <summary>Where the reading pane shows: 1 right, 2 bottom, 3 off (the order of the View menu's Reading Pane items).</summary>
        Friend ReadingPane As Integer = 1
        Private pioModules As NavigationModules

        ''' <summary>The navigation pane's modules, made on first use (the calendar module needs the store).</summary>
        Friend ReadOnly Property Modules As NavigationModules
            Get
                If pioModules Is Nothing Then pioModules = New NavigationModules()
                Return pioModules
            End Get
        End Property

        Friend Sub EnsureRunning(ByVal app As Application)
            If RunningApplication Is Nothing Then RunningApplication = app
            If RunningProcess Is Nothing OrElse RunningProcess.Process.HasExited Then RunningProcess = StandInProcess.Start("OUTLOOK")
        End Sub

        Friend Sub QuitRunning()
            OpenExplorers.List.Clear()
            OpenInspectors.List.Clear()
            RunningApplication = Nothing
            If RunningProcess IsNot Nothing Then RunningProcess.Stop()
            RunningProcess = Nothing
        End Sub
    End Module

    Public Delegate Sub ApplicationEvents_11_MAPILogonCompleteEventHandler()

    Public Class _Application

        ''' <summary>Raised by Session.Logon.</summary>
        Public Event MAPILogonComplete As ApplicationEvents_11_MAPILogonCompleteEventHandler

        Public Sub New()
            OutlookSession.EnsureRunning(CType(Me, Application))
        End Sub

        Friend Sub OnLogon()
            RaiseEvent MAPILogonComplete()
        End Sub

        Public ReadOnly Property Name As String = "Outlook"
        ''' <summary>
        ''' Version is a fixed string in this stub, whereas Outlook reports the version of the
        ''' installed product.
        ''' </summary>
        Public ReadOnly Property Version As String = "14.0.0.0"

        Public ReadOnly Property Application As Application
            Get
                Return CType(Me, Application)
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return OutlookSession.CurrentNameSpace
            End Get
        End Property

        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            If Not String.Equals(Type, "MAPI", StringComparison.OrdinalIgnoreCase) Then Throw New System.Runtime.InteropServices.COMException("Unknown namespace type.")
            Return OutlookSession.CurrentNameSpace
        End Function

        Public ReadOnly Property Explorers As Explorers
            Get
                Return OutlookSession.OpenExplorers
            End Get
        End Property

        Public ReadOnly Property Inspectors As Inspectors
            Get
                Return OutlookSession.OpenInspectors
            End Get
        End Property

        ''' <summary>The explorer last activated, or Nothing when none is open.</summary>
        Public Function ActiveExplorer() As Explorer
            Return OutlookSession.OpenExplorers.List.OrderBy(Function(e) e.ActivatedAt).LastOrDefault()
        End Function

        Public Function ActiveInspector() As Inspector
            Return OutlookSession.OpenInspectors.List.OrderBy(Function(i) i.ActivatedAt).LastOrDefault()
        End Function

        Public Function ActiveWindow() As Object
            Dim e As Explorer = ActiveExplorer()
            Dim i As Inspector = ActiveInspector()
            If i IsNot Nothing AndAlso (e Is Nothing OrElse i.ActivatedAt > e.ActivatedAt) Then Return i
            Return e
        End Function

        Public Function CreateItem(ByVal ItemType As OlItemType) As Object
            Return OutlookItem.Create(ItemType)
        End Function

        ''' <summary>A new item from a template file (see MsgFile for the form read), to be saved in InFolder.</summary>
        Public Function CreateItemFromTemplate(ByVal TemplatePath As String, Optional ByVal InFolder As Object = Nothing) As Object
            Dim item As OutlookItem = MsgFile.Read(TemplatePath)
            item.Folder = TryCast(InFolder, MAPIFolder)
            Return item
        End Function

        ''' <summary>Puts a file in a folder as a document item carrying the file.</summary>
        Public Function CopyFile(ByVal FilePath As String, ByVal DestFolderPath As String) As Object
            Dim target As MAPIFolder = OutlookSession.CurrentNameSpace.FindFolderByPath(DestFolderPath)
            If target Is Nothing Then Throw New System.Runtime.InteropServices.COMException("The folder " & DestFolderPath & " cannot be found.")
            Dim d As New DocumentItem With {.Subject = System.IO.Path.GetFileName(FilePath)}
            d.Attachments.Add(FilePath)
            d.Move(target)
            Return d
        End Function

        Public Sub Quit()
            OutlookSession.QuitRunning()
        End Sub
    End Class

    Public Class Application
        Inherits _Application
    End Class

    <System.Runtime.InteropServices.ProgId("Outlook.Application")>
    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class _NameSpace
        Private ReadOnly pioStores As New Stores(Me)
        Private ReadOnly pioCategories As New Categories(Me)
        Private ReadOnly pioAccounts As New Accounts(Me)
        Private ReadOnly pioFolders As New Folders(Me)

        Friend Sub New()
            Dim s As New Store("Personal Folders")
            pioStores.List.Add(s)
            pioFolders.List.Add(s.GetRootFolder())
            CurrentUser = New Recipient With {.Name = Environment.UserName, .Address = Environment.UserName & "@localhost", .Resolved = True}
            ' The profile's mail account (not Exchange: the store is a personal folders file).
            pioAccounts.List.Add(New Account With {.DisplayName = CurrentUser.Address, .SmtpAddress = CurrentUser.Address, .UserName = Environment.UserName})
        End Sub

        Public ReadOnly Property Type As String = "MAPI"
        Public ReadOnly Property CurrentUser As Recipient
        ''' <summary>
        ''' This is always olNoExchange in this stub, whatever accounts the profile holds. In
        ''' Outlook the value follows the profile's connection to an Exchange server.
        ''' </summary>
        Public ReadOnly Property ExchangeConnectionMode As OlExchangeConnectionMode = OlExchangeConnectionMode.olNoExchange

        Public ReadOnly Property Application As Application
            Get
                Return OutlookSession.RunningApplication
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return CType(Me, [NameSpace])
            End Get
        End Property

        Public ReadOnly Property Stores As Stores
            Get
                Return pioStores
            End Get
        End Property

        Public ReadOnly Property DefaultStore As Store
            Get
                Return pioStores.Item(1)
            End Get
        End Property

        Public ReadOnly Property Folders As Folders
            Get
                Return pioFolders
            End Get
        End Property

        Public ReadOnly Property Categories As Categories
            Get
                Return pioCategories
            End Get
        End Property

        Public ReadOnly Property Accounts As Accounts
            Get
                Return pioAccounts
            End Get
        End Property

        Public Sub Logon(Optional ByVal Profile As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal ShowDialog As Object = Nothing, Optional ByVal NewSession As Object = Nothing)
            If OutlookSession.RunningApplication IsNot Nothing Then OutlookSession.RunningApplication.OnLogon()
        End Sub

        ''' <summary>
        ''' Logoff has an empty body in this stub, unlike Outlook, where it logs off the current
        ''' MAPI session.
        ''' </summary>
        Public Sub Logoff()
        End Sub

        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
            Return DefaultStore.GetDefaultFolder(FolderType)
        End Function

        ''' <summary>
        ''' EntryIDStore is ignored here, and every store is searched for the folder's entry ID.
        ''' Outlook uses the store ID, when one is given, to open the folder in that store.
        ''' </summary>
        Public Function GetFolderFromID(ByVal EntryIDFolder As String, Optional ByVal EntryIDStore As Object = Nothing) As MAPIFolder
            For Each s As Store In pioStores.List
                Dim f As MAPIFolder = s.AllFolders().FirstOrDefault(Function(x) x.EntryID = EntryIDFolder)
                If f IsNot Nothing Then Return f
            Next
            Throw New System.Runtime.InteropServices.COMException("The operation failed. An object could not be found.")
        End Function

        ''' <summary>
        ''' EntryIDStore is ignored here too: every folder of every store is searched for the item's
        ''' entry ID, whereas Outlook uses a given store ID to pick the store.
        ''' </summary>
        Public Function GetItemFromID(ByVal EntryIDItem As String, Optional ByVal EntryIDStore As Object = Nothing) As Object
            For Each s As Store In pioStores.List
                For Each f As MAPIFolder In s.AllFolders()
                    Dim o As Object = f.Contents.FirstOrDefault(Function(x) CType(x, OutlookItem).EntryID = EntryIDItem)
                    If o IsNot Nothing Then Return o
                Next
            Next
            Throw New System.Runtime.InteropServices.COMException("The operation failed. An object could not be found.")
        End Function

        Friend Function FindFolderByPath(ByVal path As String) As MAPIFolder
            For Each s As Store In pioStores.List
                Dim f As MAPIFolder = s.AllFolders().FirstOrDefault(Function(x) String.Equals(x.FolderPath, path, StringComparison.OrdinalIgnoreCase))
                If f IsNot Nothing Then Return f
            Next
            Return Nothing
        End Function

        ''' <summary>Opens an iCalendar (.ics) file as a calendar folder of its events, beside the default calendar.</summary>
        Public Function OpenSharedFolder(ByVal Path As String, Optional ByVal Name As Object = Nothing, Optional ByVal DownloadAttachments As Object = Nothing, Optional ByVal UseTTL As Object = Nothing) As MAPIFolder
            ' Only a local iCalendar file is read here, and DownloadAttachments and UseTTL are
            ' ignored. Outlook's OpenSharedFolder also opens webcal, RSS and SharePoint addresses
            ' as well as .vcf and .msg files.
            Dim folderName As String = If(TypeOf Name Is String, CStr(Name), System.IO.Path.GetFileNameWithoutExtension(Path))
            Dim parent As MAPIFolder = DefaultStore.GetRootFolder()
            Dim f As MAPIFolder = parent.Folders.Item(folderName)
            If f Is Nothing Then f = parent.Folders.Add(folderName, OlDefaultFolders.olFolderCalendar)
            Dim current As AppointmentItem = Nothing
            For Each line As String In System.IO.File.ReadAllLines(Path)
                Dim kv As String() = line.Split(New Char() {":"c}, 2)
                If kv.Length < 2 Then Continue For
                Dim key As String = kv(0).Split(";"c)(0).ToUpperInvariant()
                If key = "BEGIN" AndAlso kv(1).Trim().ToUpperInvariant() = "VEVENT" Then current = New AppointmentItem()
                If current Is Nothing Then Continue For
                Select Case key
                    Case "SUMMARY" : current.Subject = kv(1)
                    Case "LOCATION" : current.Location = kv(1)
                    Case "DTSTART" : current.Start = ParseIcsDate(kv(1))
                    Case "DTEND" : current.End = ParseIcsDate(kv(1))
                    Case "END" : If kv(1).Trim().ToUpperInvariant() = "VEVENT" Then current.Move(f) : current = Nothing
                End Select
            Next
            CType(OutlookSession.Modules.GetNavigationModule(OlNavigationModuleType.olModuleCalendar), CalendarModule).NavigationGroups.OtherCalendars().NavigationFolders.Add(f)
            Return f
        End Function

        Private Shared Function ParseIcsDate(ByVal s As String) As Date
            s = s.Trim().TrimEnd("Z"c)
            Return Date.ParseExact(s, If(s.Length = 8, "yyyyMMdd", "yyyyMMdd'T'HHmmss"), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class [NameSpace]
        Inherits _NameSpace

        Friend Sub New()
        End Sub
    End Class

    Public Class _Explorer
        Private pioFolder As MAPIFolder
        Private ReadOnly pioCommandBars As New CommandBars()
        Friend ActivatedAt As Long

        Private ReadOnly pioReadingPane As CommandBarPopup

        Friend Sub New(ByVal folder As MAPIFolder)
            pioFolder = folder
            AddHandler pioCommandBars.MsoExecuted, AddressOf OnMso
            ' The menu bar's View > Reading Pane popup (Right, Bottom, Off), the checked item showing where the pane is.
            pioReadingPane = CType(pioCommandBars.Add("Menu Bar").Controls.Add(Type:=10, Id:=ReadingPaneId), CommandBarPopup)
            pioReadingPane.Caption = "Reading Pane"
            For Each caption As String In {"Right", "Bottom", "Off"}
                pioReadingPane.Controls.Add(Type:=1).Caption = caption
            Next
            ShowReadingPane()
            AddHandler pioCommandBars.ControlExecuted, AddressOf OnControl
        End Sub

        Private Const ReadingPaneId As Integer = 31134
        Private Const StateChecked As Integer = &H100010, StateUnchecked As Integer = &H100000

        Private Sub OnControl(ByVal control As CommandBarControl)
            For i As Integer = 1 To pioReadingPane.Controls.Count
                If pioReadingPane.Controls(i) Is control Then OutlookSession.ReadingPane = i
            Next
            ShowReadingPane()
            For Each e As Explorer In OutlookSession.OpenExplorers.List
                e.ShowReadingPane()
            Next
        End Sub

        Friend Sub ShowReadingPane()
            For i As Integer = 1 To pioReadingPane.Controls.Count
                pioReadingPane.Controls(i).accState = If(i = OutlookSession.ReadingPane, StateChecked, StateUnchecked)
            Next
        End Sub

        ''' <summary>A "New..." ribbon command opens a new item of that kind in an inspector.</summary>
        Private Sub OnMso(ByVal idMso As String)
            Dim kinds As New Dictionary(Of String, OlItemType)(StringComparer.OrdinalIgnoreCase) From {
                {"NewAppointment", OlItemType.olAppointmentItem}, {"NewMailMessage", OlItemType.olMailItem}, {"NewContact", OlItemType.olContactItem},
                {"NewTask", OlItemType.olTaskItem}, {"NewNote", OlItemType.olNoteItem}, {"NewJournalEntry", OlItemType.olJournalItem}}
            Dim kind As OlItemType
            If kinds.TryGetValue(idMso, kind) Then DisplayNewItem(kind)
        End Sub

        ''' <summary>A new item opened from the explorer; on a calendar, an appointment falls on the day the view shows.</summary>
        Friend Sub DisplayNewItem(ByVal kind As OlItemType)
            Dim item As OutlookItem = OutlookItem.Create(kind)
            Dim view As CalendarView = TryCast(CurrentView, CalendarView)
            If view IsNot Nothing AndAlso TypeOf item Is AppointmentItem Then CType(item, AppointmentItem).Start = view.ShownDate + CType(item, AppointmentItem).Start.TimeOfDay
            item.Display()
        End Sub

        Public Property Caption As String = ""
        ''' <summary>
        ''' WindowState and the position and size properties only hold values in this stub. In
        ''' Outlook, setting them minimizes, maximizes, moves or resizes the explorer window.
        ''' </summary>
        Public Property WindowState As OlWindowState = OlWindowState.olNormalWindow
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer = 1024
        Public Property Height As Integer = 768

        Public ReadOnly Property Application As Application
            Get
                Return OutlookSession.RunningApplication
            End Get
        End Property

        Public ReadOnly Property CommandBars As CommandBars
            Get
                Return pioCommandBars
            End Get
        End Property

        Public ReadOnly Property NavigationPane As New NavigationPane

        Public Property CurrentFolder As MAPIFolder
            Get
                Return pioFolder
            End Get
            Set(ByVal value As MAPIFolder)
                SelectFolder(value)
            End Set
        End Property

        ''' <summary>The folder's current view; set by a view or by a view's name.</summary>
        Public Property CurrentView As Object
            Get
                Return If(pioFolder Is Nothing, Nothing, pioFolder.CurrentView)
            End Get
            Set(ByVal value As Object)
                ' A view is applied to the shown folder under its name: a view of another folder is copied here first.
                Dim name As String = If(TypeOf value Is View, CType(value, View).Name, CStr(value))
                Dim v As View = pioFolder.Views.Item(name)
                If v Is Nothing AndAlso TypeOf value Is View Then v = CType(value, View).CopyTo(pioFolder, name)
                If v Is Nothing Then Throw New System.Runtime.InteropServices.COMException("The view cannot be found.")
                v.Apply()
            End Set
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return New Selection(Me)
            End Get
        End Property

        Public Sub SelectFolder(ByVal Folder As MAPIFolder)
            pioFolder = Folder
            Caption = Folder.Name & " - Microsoft Outlook"
        End Sub

        Public Function IsFolderSelected(ByVal Folder As MAPIFolder) As Boolean
            Return Folder Is pioFolder
        End Function

        ''' <summary>
        ''' ClearSearch has an empty body in this stub, whereas in Outlook it clears the search
        ''' shown in the explorer.
        ''' </summary>
        Public Sub ClearSearch()
        End Sub

        Public Sub Display()
            If Not OutlookSession.OpenExplorers.List.Contains(CType(Me, Explorer)) Then OutlookSession.OpenExplorers.List.Add(CType(Me, Explorer))
            Activate()
        End Sub

        Public Sub Activate()
            ActivatedAt = Date.Now.Ticks + OutlookSession.OpenExplorers.List.Count
            Threading.Thread.Sleep(1)
        End Sub

        Public Sub Close()
            OutlookSession.OpenExplorers.List.Remove(CType(Me, Explorer))
        End Sub
    End Class

    Public Class Explorer
        Inherits _Explorer

        Friend Sub New(ByVal folder As MAPIFolder)
            MyBase.New(folder)
        End Sub
    End Class

    Public Class Explorers
        Inherits StandInCollection(Of Explorer)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        ''' <summary>
        ''' DisplayMode is ignored in this stub. In Outlook it decides whether the new explorer
        ''' shows its navigation pane and folder list.
        ''' </summary>
        Public Function Add(ByVal Folder As Object, Optional ByVal DisplayMode As OlFolderDisplayMode = OlFolderDisplayMode.olFolderDisplayNormal) As Explorer
            Dim e As New Explorer(CType(Folder, MAPIFolder))
            e.SelectFolder(CType(Folder, MAPIFolder))
            List.Add(e)
            Return e
        End Function
    End Class

    ''' <summary>Named by a declaration of the Outlook 2007 component only.</summary>
    Public Class Pages
    End Class

    Public Class _Inspector
        Private ReadOnly pioItem As OutlookItem
        Private ReadOnly pioCommandBars As New CommandBars()
        Friend ActivatedAt As Long

        Friend Sub New(ByVal item As OutlookItem)
            pioItem = item
        End Sub

        Public Property WindowState As OlWindowState = OlWindowState.olNormalWindow
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer = 800
        Public Property Height As Integer = 600

        Public ReadOnly Property Application As Application
            Get
                Return OutlookSession.RunningApplication
            End Get
        End Property

        Public ReadOnly Property CurrentItem As Object
            Get
                Return pioItem
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Dim kind As String = pioItem.Class.ToString().Substring(2)
                Return If(pioItem.Subject = "", "Untitled", pioItem.Subject) & " - " & kind
            End Get
        End Property

        Public ReadOnly Property CommandBars As CommandBars
            Get
                Return pioCommandBars
            End Get
        End Property

        ''' <summary>
        ''' Modal is ignored in this stub, whereas Outlook shows the inspector modally when it is
        ''' True.
        ''' </summary>
        Public Sub Display(Optional ByVal Modal As Object = Nothing)
            pioItem.Display()
        End Sub

        Public Sub Activate()
            ActivatedAt = Date.Now.Ticks + OutlookSession.OpenInspectors.List.Count
            Threading.Thread.Sleep(1)
        End Sub

        Public Sub Close(ByVal SaveMode As OlInspectorClose)
            pioItem.close(SaveMode)
        End Sub
    End Class

    Public Class Inspector
        Inherits _Inspector

        Friend Sub New(ByVal item As OutlookItem)
            MyBase.New(item)
        End Sub
    End Class

    Public Class Inspectors
        Inherits StandInCollection(Of Inspector)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Public Function Add(ByVal Item As Object) As Inspector
            Dim i As Inspector = CType(Item, OutlookItem).GetInspector
            If Not List.Contains(i) Then List.Add(i)
            Return i
        End Function
    End Class

    ''' <summary>
    ''' The stand-in's message file (.msg, .oft): plain text, header lines "Name: value" (Subject, To, CC, BCC,
    ''' From, MessageClass, Importance, UnRead, Categories, Attachment = a file name beside the message), a blank
    ''' line, then the body (HTML when it starts with "&lt;").
    ''' </summary>
    Friend Module MsgFile
        ''' <summary>
        ''' Real .msg and .oft files are binary compound documents. This stub reads and writes only
        ''' the plain-text form described above, so a file saved by Outlook does not parse here.
        ''' </summary>
        Friend Function Read(ByVal path As String) As OutlookItem
            Dim lines As String() = System.IO.File.ReadAllLines(path)
            Dim headers As New List(Of KeyValuePair(Of String, String))
            Dim i As Integer = 0
            While i < lines.Length AndAlso lines(i).Trim() <> ""
                Dim kv As String() = lines(i).Split(New Char() {":"c}, 2)
                If kv.Length = 2 Then headers.Add(New KeyValuePair(Of String, String)(kv(0).Trim(), kv(1).Trim()))
                i += 1
            End While
            Dim messageClass As String = headers.Where(Function(h) h.Key.Equals("MessageClass", StringComparison.OrdinalIgnoreCase)).Select(Function(h) h.Value).FirstOrDefault()
            Dim item As OutlookItem
            Select Case If(messageClass, "IPM.Note").ToUpperInvariant()
                Case "IPM.POST" : item = New PostItem()
                Case "IPM.SHARING" : item = New SharingItem()
                Case "IPM.APPOINTMENT" : item = New AppointmentItem()
                Case "IPM.CONTACT" : item = New ContactItem()
                Case "IPM.TASK" : item = New TaskItem()
                Case "IPM.STICKYNOTE" : item = New NoteItem()
                Case "IPM.ACTIVITY" : item = New JournalItem()
                Case Else : item = New MailItem()
            End Select
            If messageClass IsNot Nothing Then item.MessageClass = messageClass
            Dim body As String = String.Join(vbCrLf, lines.Skip(i + 1))
            Dim mail As MailItem = TryCast(item, MailItem)
            If mail IsNot Nothing AndAlso body.TrimStart().StartsWith("<") Then mail.HTMLBody = body Else item.Body = body
            For Each h In headers
                Select Case h.Key.ToLowerInvariant()
                    Case "subject" : item.Subject = h.Value
                    Case "categories" : item.Categories = h.Value
                    Case "importance" : item.Importance = CType([Enum].Parse(GetType(OlImportance), h.Value, True), OlImportance)
                    Case "unread" : item.UnRead = Boolean.Parse(h.Value)
                    Case "attachment" : item.Attachments.Add(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(path), h.Value))
                    Case "to" : If mail IsNot Nothing Then mail.To = h.Value : AddRecipients(item, h.Value, OlMeetingRecipientType.olRequired)
                    Case "cc" : If mail IsNot Nothing Then mail.CC = h.Value : AddRecipients(item, h.Value, OlMeetingRecipientType.olOptional)
                    Case "bcc" : If mail IsNot Nothing Then mail.BCC = h.Value
                    Case "from" : If mail IsNot Nothing Then mail.SenderName = h.Value
                End Select
            Next
            Return item
        End Function

        Private Sub AddRecipients(ByVal item As OutlookItem, ByVal names As String, ByVal type As OlMeetingRecipientType)
            For Each n As String In names.Split(";"c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
                item.Recipients.Add(n).Type = type
            Next
        End Sub

        Friend Sub Write(ByVal mail As MailItem, ByVal path As String)
            Dim text As New System.Text.StringBuilder()
            text.AppendLine("MessageClass: " & mail.MessageClass)
            text.AppendLine("Subject: " & mail.Subject)
            If mail.To <> "" Then text.AppendLine("To: " & mail.To)
            If mail.CC <> "" Then text.AppendLine("CC: " & mail.CC)
            If mail.SenderName <> "" Then text.AppendLine("From: " & mail.SenderName)
            text.AppendLine()
            text.Append(If(mail.HTMLBody <> "", mail.HTMLBody, mail.Body))
            System.IO.File.WriteAllText(path, text.ToString())
        End Sub
    End Module

End Namespace
