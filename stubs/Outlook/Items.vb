' Stand-in for Microsoft Office (Outlook object model): not the real product; only the members this project calls.
' Outlook items (mail, post, contact, distribution list, appointment, task, note, journal, document, sharing):
' kept in memory in their folder; Save, Move, Copy, Delete, Display and Close act on that state.
Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>What every item kind has. Saved items live in their folder until deleted.</summary>
    Public MustInherit Class OutlookItem

        Friend Folder As MAPIFolder
        Private pioUserProperties As New UserProperties(Me)
        Private pioAttachments As New Attachments(Me)
        Private pioRecipients As New Recipients(Me)
        Private pioPropertyAccessor As New PropertyAccessor(Me)

        ''' <summary>
        ''' A new item gets its EntryID as soon as it is created here, while Outlook leaves EntryID
        ''' empty until the item is first saved.
        ''' </summary>
        Public Property EntryID As String = Guid.NewGuid().ToString("N").ToUpper()
        Public Property MessageClass As String
        Public Property Subject As String = ""
        Public Overridable Property Body As String = ""
        Public Property Categories As String
        Public Property CreationTime As Date = Now
        Public Property LastModificationTime As Date = Now
        Public Property Importance As OlImportance = OlImportance.olImportanceNormal
        Public Property UnRead As Boolean
        Public Property Saved As Boolean
        Public Property ConversationTopic As String
        Public Property ConversationIndex As String = Guid.NewGuid().ToString("N").ToUpper()

        Public MustOverride ReadOnly Property [Class] As OlObjectClass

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

        ''' <summary>The folder the item is in (or will be saved into).</summary>
        Public ReadOnly Property Parent As Object
            Get
                Return Folder
            End Get
        End Property

        ''' <summary>Spelled as Tools/Common reads it by reflection; VB callers reach it as UserProperties.</summary>
        Public ReadOnly Property userProperties As UserProperties
            Get
                Return pioUserProperties
            End Get
        End Property

        ''' <summary>The item's properties by name; here its user properties.</summary>
        Public ReadOnly Property ItemProperties As UserProperties
            Get
                Return pioUserProperties
            End Get
        End Property

        Public ReadOnly Property Attachments As Attachments
            Get
                Return pioAttachments
            End Get
        End Property

        Public ReadOnly Property Recipients As Recipients
            Get
                Return pioRecipients
            End Get
        End Property

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Return pioPropertyAccessor
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                ' Size is the body's character count plus each attachment's Size, not the stored
                ' message size Outlook reports: a 12-character body with one attachment whose Size
                ' is 100 gives 112.
                Return If(Body, "").Length + pioAttachments.List.Sum(Function(a) a.Size)
            End Get
        End Property

        Friend Overridable ReadOnly Property DefaultFolder As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderDrafts
            End Get
        End Property

        Public Sub Save()
            If Folder Is Nothing Then Folder = OutlookSession.CurrentNameSpace.GetDefaultFolder(DefaultFolder)
            If Not Folder.Contents.Contains(Me) Then Folder.Contents.Add(Me)
            Saved = True
            LastModificationTime = Now
        End Sub

        ''' <summary>
        ''' The same object is moved and returned with its EntryID unchanged, where Outlook returns
        ''' the moved item as a separate object.
        ''' </summary>
        Public Function Move(ByVal DestFldr As MAPIFolder) As Object
            If Folder IsNot Nothing Then Folder.Contents.Remove(Me)
            Folder = DestFldr
            DestFldr.Contents.Add(Me)
            Saved = True
            Return Me
        End Function

        Public Function Copy() As Object
            Dim c As OutlookItem = CType(MemberwiseClone(), OutlookItem)
            c.EntryID = Guid.NewGuid().ToString("N").ToUpper()
            c.pioUserProperties = New UserProperties(c)
            For Each p As UserProperty In pioUserProperties.List
                c.pioUserProperties.List.Add(New UserProperty With {.Owner = c.pioUserProperties, .Name = p.Name, .Type = p.Type, .Value = p.Value})
            Next
            c.pioAttachments = New Attachments(c)
            For Each a As Attachment In pioAttachments.List
                c.pioAttachments.List.Add(New Attachment With {.Parent = c, .Data = a.Data, .FileName = a.FileName, .DisplayName = a.DisplayName, .PathName = a.PathName, .Type = a.Type})
            Next
            c.pioRecipients = New Recipients(c)
            For Each r As Recipient In pioRecipients.List
                c.pioRecipients.List.Add(New Recipient With {.Parent = c, .Name = r.Name, .Address = r.Address, .Type = r.Type, .Resolved = r.Resolved})
            Next
            c.pioPropertyAccessor = New PropertyAccessor(c)
            For Each kv In pioPropertyAccessor.Values
                c.pioPropertyAccessor.Values(kv.Key) = kv.Value
            Next
            If Folder IsNot Nothing AndAlso Folder.Contents.Contains(Me) Then Folder.Contents.Add(c)
            Return c
        End Function

        ''' <summary>Moves the item to Deleted Items, or removes it for good when it is already there.</summary>
        Public Sub Delete()
            CloseInspector()
            Dim deleted As MAPIFolder = OutlookSession.CurrentNameSpace.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            If Folder Is Nothing Then Return
            If Folder.IsWithin(deleted) Then
                Folder.Contents.Remove(Me)
                Folder = Nothing
            Else
                Move(deleted)
            End If
        End Sub

        ''' <summary>Spelled as Tools/Common invokes it by reflection.</summary>
        Public Sub close(ByVal SaveMode As OlInspectorClose)
            ' Only olSave acts here: olDiscard keeps every in-memory change and olPromptForSave
            ' neither asks nor saves, unlike Outlook, which reverts or prompts.
            If SaveMode = OlInspectorClose.olSave Then Save()
            CloseInspector()
        End Sub

        ''' <summary>
        ''' Modal is ignored, so this call never blocks the way Outlook's Display(True) does.
        ''' </summary>
        Public Sub Display(Optional ByVal Modal As Object = Nothing)
            Dim i As Inspector = GetInspector
            If Not OutlookSession.OpenInspectors.List.Contains(i) Then OutlookSession.OpenInspectors.List.Add(i)
            i.Activate()
        End Sub

        Public ReadOnly Property GetInspector As Inspector
            Get
                For Each i As Inspector In OutlookSession.OpenInspectors.List
                    If i.CurrentItem Is Me Then Return i
                Next
                Return New Inspector(Me)
            End Get
        End Property

        Friend Sub CloseInspector()
            OutlookSession.OpenInspectors.List.RemoveAll(Function(i) i.CurrentItem Is Me)
        End Sub

        Friend Shared Function Create(ByVal kind As OlItemType) As OutlookItem
            Select Case kind
                Case OlItemType.olAppointmentItem : Return New AppointmentItem()
                Case OlItemType.olContactItem : Return New ContactItem()
                Case OlItemType.olTaskItem : Return New TaskItem()
                Case OlItemType.olJournalItem : Return New JournalItem()
                Case OlItemType.olNoteItem : Return New NoteItem()
                Case OlItemType.olPostItem : Return New PostItem()
                Case OlItemType.olDistributionListItem : Return New DistListItem()
                Case Else : Return New MailItem()
            End Select
        End Function

        Friend Shared Function Create(ByVal kind As OlObjectClass) As OutlookItem
            Select Case kind
                Case OlObjectClass.olAppointment : Return New AppointmentItem()
                Case OlObjectClass.olContact : Return New ContactItem()
                Case OlObjectClass.olTask : Return New TaskItem()
                Case OlObjectClass.olJournal : Return New JournalItem()
                Case OlObjectClass.olNote : Return New NoteItem()
                Case OlObjectClass.olPost : Return New PostItem()
                Case OlObjectClass.olDistributionList : Return New DistListItem()
                Case OlObjectClass.olDocument : Return New DocumentItem()
                Case OlObjectClass.olSharing : Return New SharingItem()
                Case Else : Return New MailItem()
            End Select
        End Function
    End Class

    ''' <summary>Named MAPI properties of an item; the few the object model also shows as members are kept in step.</summary>
    Public Class PropertyAccessor
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly pioItem As OutlookItem
        Private ReadOnly pioFolder As MAPIFolder

        Friend Sub New(ByVal item As OutlookItem)
            pioItem = item
        End Sub

        Friend Sub New(ByVal folder As MAPIFolder)
            pioFolder = folder
        End Sub

        ''' <summary>
        ''' Only names stored earlier through SetProperty, plus the three computed below, are known;
        ''' any other property throws COMException, even one Outlook would read from the item.
        ''' </summary>
        Public Function GetProperty(ByVal SchemaName As String) As Object
            Dim name As String = SchemaName.ToLowerInvariant()
            If pioFolder IsNot Nothing AndAlso name = ContainerClass Then Return pioFolder.DefaultMessageClass.Replace("IPM", "IPF")
            If pioItem IsNot Nothing AndAlso name = "urn:schemas:httpmail:hasattachment" Then Return pioItem.Attachments.Count > 0
            If pioItem IsNot Nothing AndAlso name = "urn:schemas:httpmail:subject" Then Return pioItem.Subject
            Dim v As Object = Nothing
            If Values.TryGetValue(SchemaName, v) Then Return v
            Throw New System.Runtime.InteropServices.COMException("The property """ & SchemaName & """ is unknown or cannot be found.")
        End Function

        ''' <summary>PR_CONTAINER_CLASS: the kind of items a folder holds (IPF.Note, IPF.StickyNote...).</summary>
        Private Const ContainerClass As String = "http://schemas.microsoft.com/mapi/proptag/0x3613001e"

        Public Sub SetProperty(ByVal SchemaName As String, ByVal Value As Object)
            If pioFolder IsNot Nothing AndAlso SchemaName.ToLowerInvariant() = ContainerClass Then
                pioFolder.SetContainerClass(CStr(Value))
                Return
            End If
            Values(SchemaName) = Value
            Dim mail As MailItem = TryCast(pioItem, MailItem)
            If mail IsNot Nothing AndAlso SchemaName.ToLowerInvariant() = "urn:schemas:httpmail:fromname" Then mail.SenderName = CStr(Value)
        End Sub
    End Class

    Public Class MailItem
        Inherits OutlookItem

        Private pisHtmlBody As String = ""

        Public Sub New()
            MessageClass = "IPM.Note"
        End Sub

        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olMail
            End Get
        End Property

        Public Property [To] As String = ""
        Public Property CC As String = ""
        Public Property BCC As String = ""
        Public Property SenderName As String = ""
        Public Property SentOn As Date = New Date(4501, 1, 1)
        Public Property Sent As Boolean
        Public Property ReadReceiptRequested As Boolean
        Public Property OriginatorDeliveryReportRequested As Boolean
        Public Property FlagStatus As OlFlagStatus = OlFlagStatus.olNoFlag
        Public Property TaskStartDate As Date = New Date(4501, 1, 1)
        Public Property TaskDueDate As Date = New Date(4501, 1, 1)

        ''' <summary>The HTML body; setting it also sets the plain body to its text.</summary>
        Public Property HTMLBody As String
            Get
                If pisHtmlBody = "" AndAlso MyBase.Body <> "" Then Return "<html><body>" & System.Net.WebUtility.HtmlEncode(MyBase.Body) & "</body></html>"
                Return pisHtmlBody
            End Get
            Set(ByVal value As String)
                pisHtmlBody = If(value, "")
                MyBase.Body = System.Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(pisHtmlBody, "<[^>]*>", ""))
            End Set
        End Property

        Public Overrides Property Body As String
            Get
                Return MyBase.Body
            End Get
            Set(ByVal value As String)
                MyBase.Body = If(value, "")
                pisHtmlBody = ""
            End Set
        End Property

        ''' <summary>Sending files the item in Sent Items with its send time.</summary>
        Public Sub Send()
            ' The item goes straight to Sent Items and stays usable, where Outlook queues it in
            ' the Outbox and the sent object can no longer be used.
            Recipients.ResolveAll()
            Sent = True
            SentOn = Now
            CloseInspector()
            Move(OutlookSession.CurrentNameSpace.GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
        End Sub

        Public Function Reply() As MailItem
            Return Answer("RE: ", SenderName)
        End Function

        Public Function Forward() As MailItem
            Dim m As MailItem = Answer("TR: ", "")
            For Each a As Attachment In Attachments.List
                m.Attachments.List.Add(New Attachment With {.Parent = m, .Data = a.Data, .FileName = a.FileName, .DisplayName = a.DisplayName, .PathName = a.PathName, .Type = a.Type})
            Next
            Return m
        End Function

        Private Function Answer(ByVal prefix As String, ByVal toName As String) As MailItem
            Dim m As New MailItem With {.Subject = prefix & Subject, .To = toName, .ConversationTopic = If(ConversationTopic, Subject), .ConversationIndex = ConversationIndex & Guid.NewGuid().ToString("N").Substring(0, 10).ToUpper()}
            m.HTMLBody = "<html><body><br><hr>" & HTMLBody & "</body></html>"
            Return m
        End Function

        Public Sub SaveAs(ByVal Path As String, Optional ByVal Type As Object = Nothing)
            ' Type is ignored: the file is written through MsgFile whatever format is asked for,
            ' unlike Outlook, which writes text, HTML or MSG as requested.
            MsgFile.Write(Me, Path)
        End Sub
    End Class

    Public Class PostItem
        Inherits MailItem

        Public Sub New()
            MessageClass = "IPM.Post"
        End Sub

        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olPost
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolder As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderInbox
            End Get
        End Property

        Public Sub Post()
            Save()
        End Sub
    End Class

    ''' <summary>A sharing invitation (a mail carrying a shared folder).</summary>
    Public Class SharingItem
        Inherits MailItem

        Public Sub New()
            MessageClass = "IPM.Sharing"
        End Sub

        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olSharing
            End Get
        End Property
    End Class

    Public Class DocumentItem
        Inherits OutlookItem

        Public Sub New()
            MessageClass = "IPM.Document"
        End Sub

        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olDocument
            End Get
        End Property
    End Class

    Public Class ContactItem
        Inherits OutlookItem

        Public Sub New()
            MessageClass = "IPM.Contact"
        End Sub

        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olContact
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolder As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderContacts
            End Get
        End Property

        Public Property FirstName As String = ""
        Public Property LastName As String = ""
        Public Property Title As String = ""
        Public Property CompanyName As String = ""
        Public Property Department As String = ""
        Public Property BusinessTelephoneNumber As String = ""
        Public Property BusinessAddressStreet As String = ""
        Public Property BusinessAddressCity As String = ""
        Public Property BusinessAddressPostalCode As String = ""
        Public Property BusinessAddressCountry As String = ""
        Public Property Email1Address As String = ""
        Public Property HasPicture As Boolean
        Public Property BusinessCardLayoutXml As String = ""

        Public Property FullName As String
            Get
                Return (FirstName & " " & LastName).Trim()
            End Get
            Set(ByVal value As String)
                ' Splits at the first space only, so "John Paul Smith" gives FirstName "John" and
                ' LastName "Paul Smith", with none of Outlook's middle-name, title or suffix
                ' parsing.
                Dim parts As String() = If(value, "").Trim().Split(New Char() {" "c}, 2)
                FirstName = parts(0)
                LastName = If(parts.Length > 1, parts(1), "")
            End Set
        End Property

        Public ReadOnly Property BusinessAddress As String
            Get
                Return String.Join(vbCrLf, New String() {BusinessAddressStreet, (BusinessAddressPostalCode & " " & BusinessAddressCity).Trim(), BusinessAddressCountry}.Where(Function(s) s <> ""))
            End Get
        End Property

        Public Sub AddPicture(ByVal Path As String)
            If Not System.IO.File.Exists(Path) Then Throw New System.IO.FileNotFoundException(Path)
            ' Only the flag is set, while Outlook also stores the image on the contact as an
            ' attachment.
            HasPicture = True
        End Sub
    End Class

    Public Class DistListItem
        Inherits OutlookItem

        Public Sub New()
            MessageClass = "IPM.DistList"
        End Sub

        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olDistributionList
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolder As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderContacts
            End Get
        End Property

        Public ReadOnly Property MemberCount As Integer
            Get
                Return Recipients.Count
            End Get
        End Property

        Public Function GetMember(ByVal Index As Integer) As Recipient
            Return Recipients.Item(Index)
        End Function
    End Class

    Public Class AppointmentItem
        Inherits OutlookItem

        Private pdStart As Date = Date.Today.AddHours(Date.Now.Hour + 1)
        Private piDuration As Integer = 30

        Public Sub New()
            MessageClass = "IPM.Appointment"
        End Sub

        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olAppointment
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolder As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderCalendar
            End Get
        End Property

        Public Property Location As String = ""
        Public Property BusyStatus As OlBusyStatus = OlBusyStatus.olBusy
        Public Property MeetingStatus As OlMeetingStatus = OlMeetingStatus.olNonMeeting
        Public Property ReminderSet As Boolean = True
        Public Property RecurrenceState As OlRecurrenceState = OlRecurrenceState.olApptNotRecurring

        Public Property Start As Date
            Get
                Return pdStart
            End Get
            Set(ByVal value As Date)
                pdStart = value
            End Set
        End Property

        Public Property [End] As Date
            Get
                Return pdStart.AddMinutes(piDuration)
            End Get
            Set(ByVal value As Date)
                piDuration = CInt((value - pdStart).TotalMinutes)
            End Set
        End Property

        Public Property Duration As Integer
            Get
                Return piDuration
            End Get
            Set(ByVal value As Integer)
                piDuration = value
            End Set
        End Property

        Public Sub Send()
            Recipients.ResolveAll()
            MeetingStatus = OlMeetingStatus.olMeeting
            CloseInspector()
            Save()
        End Sub
    End Class

    Public Class TaskItem
        Inherits OutlookItem

        Public Sub New()
            MessageClass = "IPM.Task"
        End Sub

        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olTask
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolder As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderTasks
            End Get
        End Property

        Public Property StartDate As Date = New Date(4501, 1, 1)
        Public Property DueDate As Date = New Date(4501, 1, 1)
        Public Property ReminderSet As Boolean
        Public Property Owner As String = ""
    End Class

    ''' <summary>A note's subject is the first line of its body.</summary>
    Public Class NoteItem
        Inherits OutlookItem

        Public Sub New()
            MessageClass = "IPM.StickyNote"
        End Sub

        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olNote
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolder As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderNotes
            End Get
        End Property

        Public Overrides Property Body As String
            Get
                Return MyBase.Body
            End Get
            Set(ByVal value As String)
                MyBase.Body = If(value, "")
                ' Subject stays writable in this stub and can drift from the body, while Outlook's
                ' NoteItem.Subject is read-only.
                Subject = MyBase.Body.Split(New Char() {ChrW(13), ChrW(10)})(0)
            End Set
        End Property

        Public Property Color As OlNoteColor = OlNoteColor.olYellow
        Public Property Height As Integer = 200
        Public Property Width As Integer = 200
    End Class

    Public Class JournalItem
        Inherits OutlookItem

        Private pdStart As Date = Now

        Public Sub New()
            MessageClass = "IPM.Activity"
        End Sub

        Public Overrides ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olJournal
            End Get
        End Property

        Friend Overrides ReadOnly Property DefaultFolder As OlDefaultFolders
            Get
                Return OlDefaultFolders.olFolderJournal
            End Get
        End Property

        Public Property Type As String = "Phone call"
        Public Property Duration As Integer

        Public Property Start As Date
            Get
                Return pdStart
            End Get
            Set(ByVal value As Date)
                pdStart = value
            End Set
        End Property

        Public Property [End] As Date
            Get
                Return pdStart.AddMinutes(Duration)
            End Get
            Set(ByVal value As Date)
                Duration = CInt((value - pdStart).TotalMinutes)
            End Set
        End Property
    End Class

End Namespace
