' Stand-in for Microsoft Office (Outlook object model): not the real product; only the members this project calls.
' The object model's collections: 1-based Item(index) or Item(name), Count, For Each.
Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>Shared body of the stand-in collections; a name given to Item finds the first member of that name (ignoring case), or Nothing.</summary>
    Public MustInherit Class StandInCollection(Of T As Class)
        Implements IEnumerable

        Friend ReadOnly List As New List(Of T)
        Private ReadOnly pioParent As Object

        Friend Sub New(ByVal parent As Object)
            pioParent = parent
        End Sub

        ''' <summary>The name a member is found by in Item(name).</summary>
        Friend Overridable Function KeyOf(ByVal member As T) As String
            Return Nothing
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public ReadOnly Property Parent() As Object
            Get
                Return pioParent
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As T
            Get
                Return Lookup(Index)
            End Get
        End Property

        Friend Function Lookup(ByVal index As Object) As T
            ' A name that matches no member gives Nothing here, whereas Outlook's Folders.Item
            ' raises an error for a folder name it cannot find.
            If TypeOf index Is String Then
                For Each m As T In List
                    If String.Equals(KeyOf(m), CStr(index), StringComparison.OrdinalIgnoreCase) Then Return m
                Next
                Return Nothing
            End If
            Dim i As Integer = CInt(index)
            If i < 1 OrElse i > List.Count Then Throw New System.Runtime.InteropServices.COMException("Array index out of bounds.")
            Return List(i - 1)
        End Function

        ''' <summary>
        ''' On an Items object this takes the member only out of that object's own list and leaves
        ''' the folder's saved contents as they were, whereas Outlook's Items.Remove deletes the
        ''' item from the folder.
        ''' </summary>
        Public Sub Remove(ByVal Index As Object)
            List.Remove(Lookup(Index))
        End Sub

        ''' <summary>
        ''' Outlook's collections change as members are deleted, so deleting inside For Each there
        ''' skips members. The copy here visits every member that was present when the walk began.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' A copy, so that the callers may delete members while they walk the collection.
            Return New List(Of T)(List).GetEnumerator()
        End Function
    End Class

    Public Class Folders
        Inherits StandInCollection(Of MAPIFolder)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function KeyOf(ByVal member As MAPIFolder) As String
            Return member.Name
        End Function

        Public Function Add(ByVal Name As String, Optional ByVal Type As Object = Nothing) As MAPIFolder
            If Lookup(Name) IsNot Nothing Then Throw New System.Runtime.InteropServices.COMException("Cannot create the folder.")
            Dim owner As MAPIFolder = TryCast(Parent, MAPIFolder)
            Dim kind As OlDefaultFolders = If(Type Is Nothing OrElse TypeOf Type Is System.Reflection.Missing, If(owner Is Nothing, OlDefaultFolders.olFolderInbox, owner.Kind), CType(Type, OlDefaultFolders))
            Dim f As New Folder(Name, kind, owner)
            List.Add(f)
            Return f
        End Function

        Public Function GetFirst() As MAPIFolder
            Return If(List.Count = 0, Nothing, List(0))
        End Function
    End Class

    Public Class Items
        Inherits StandInCollection(Of Object)

        Private ReadOnly pioFolder As MAPIFolder

        Friend Sub New(ByVal folder As MAPIFolder, ByVal members As IEnumerable(Of Object))
            MyBase.New(folder)
            pioFolder = folder
            List.AddRange(members)
        End Sub

        ''' <summary>
        ''' Nothing here reads this. Recurring appointments are never expanded into occurrences, as
        ''' Outlook does when this is set and the items are sorted by Start.
        ''' </summary>
        Public Property IncludeRecurrences As Boolean

        Public Function Add(Optional ByVal Type As Object = Nothing) As Object
            Dim item As OutlookItem = OutlookItem.Create(If(Type Is Nothing, pioFolder.DefaultItemType, CType(Type, OlItemType)))
            item.Folder = pioFolder
            Return item
        End Function

        ''' <summary>Filters of the form [Property] = 'value' (also &lt;&gt;, &gt;, &lt;, &gt;=, &lt;=), joined by And.</summary>
        Public Function Restrict(ByVal Filter As String) As Items
            ' Or, Not and @SQL= (DASL) filters are not understood here: any part that is not a
            ' single bracketed comparison throws COMException, though Outlook accepts them. A
            ' property the item lacks makes the item fail to match.
            Return New Items(pioFolder, List.Where(Function(o) Matches(o, Filter)))
        End Function

        Public Function Find(ByVal Filter As String) As Object
            Return List.FirstOrDefault(Function(o) Matches(o, Filter))
        End Function

        Public Sub Sort(ByVal [Property] As String, Optional ByVal Descending As Object = False)
            Dim name As String = [Property].Trim("["c, "]"c)
            Dim sorted = List.OrderBy(Function(o) CallByName(o, name, CallType.Get)).ToList()
            If CBool(Descending) Then sorted.Reverse()
            List.Clear()
            List.AddRange(sorted)
        End Sub

        Public Function GetFirst() As Object
            Return If(List.Count = 0, Nothing, List(0))
        End Function

        Private Shared Function Matches(ByVal item As Object, ByVal filter As String) As Boolean
            For Each part As String In System.Text.RegularExpressions.Regex.Split(filter, "\s+and\s+", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Dim m = System.Text.RegularExpressions.Regex.Match(part.Trim(), "^\[(?<p>[^\]]+)\]\s*(?<op><>|>=|<=|=|>|<)\s*'?(?<v>[^']*)'?$")
                If Not m.Success Then Throw New System.Runtime.InteropServices.COMException("Cannot parse condition. Error at """ & part & """.")
                Dim actual As Object
                Try
                    actual = CallByName(item, m.Groups("p").Value, CallType.Get)
                Catch ex As MissingMemberException
                    Return False
                End Try
                Dim expected As String = m.Groups("v").Value
                Dim c As Integer
                If TypeOf actual Is Date Then
                    c = Date.Compare(CDate(actual), CDate(expected))
                Else
                    c = String.Compare(CStr(actual), expected, StringComparison.OrdinalIgnoreCase)
                End If
                Dim ok As Boolean
                Select Case m.Groups("op").Value
                    Case "=" : ok = (c = 0)
                    Case "<>" : ok = (c <> 0)
                    Case ">" : ok = (c > 0)
                    Case "<" : ok = (c < 0)
                    Case ">=" : ok = (c >= 0)
                    Case Else : ok = (c <= 0)
                End Select
                If Not ok Then Return False
            Next
            Return True
        End Function
    End Class

    Public Class Selection
        Inherits StandInCollection(Of Object)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub
    End Class

    Public Class UserProperty
        Friend Owner As UserProperties
        Public Property Name As String
        Public Property Type As OlUserPropertyType
        Public Property Value As Object

        Public Sub Delete()
            If Owner IsNot Nothing Then Owner.List.Remove(Me)
        End Sub
    End Class

    Public Class UserProperties
        Inherits StandInCollection(Of UserProperty)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function KeyOf(ByVal member As UserProperty) As String
            Return member.Name
        End Function

        Public Function Add(ByVal Name As String, ByVal Type As OlUserPropertyType, Optional ByVal AddToFolderFields As Object = Nothing, Optional ByVal DisplayFormat As Object = Nothing) As UserProperty
            Dim p As UserProperty = Lookup(Name)
            If p Is Nothing Then
                p = New UserProperty With {.Owner = Me, .Name = Name, .Type = Type, .Value = If(Type = OlUserPropertyType.olText, CObj(""), Nothing)}
                List.Add(p)
            End If
            Return p
        End Function

        Public Function Find(ByVal Name As Object, Optional ByVal Custom As Object = Nothing) As UserProperty
            Return Lookup(Name)
        End Function
    End Class

    Public Class Attachment
        Friend Data As Byte()
        Public Property FileName As String
        Public Property DisplayName As String
        Public Property PathName As String
        Public Property Type As OlAttachmentType = OlAttachmentType.olByValue
        Public Property Parent As Object

        Public ReadOnly Property Size As Integer
            Get
                Return If(Data Is Nothing, 0, Data.Length)
            End Get
        End Property

        Public Sub SaveAsFile(ByVal Path As String)
            System.IO.File.WriteAllBytes(Path, If(Data, New Byte() {}))
        End Sub

        Public Sub Delete()
            CType(Parent, OutlookItem).Attachments.List.Remove(Me)
        End Sub
    End Class

    Public Class Attachments
        Inherits StandInCollection(Of Attachment)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function KeyOf(ByVal member As Attachment) As String
            Return member.FileName
        End Function

        ''' <summary>A path is read from disk now; an item is attached as an embedded item.</summary>
        Public Function Add(ByVal Source As Object, Optional ByVal Type As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal DisplayName As Object = Nothing) As Attachment
            Dim a As New Attachment With {.Parent = Parent}
            If TypeOf Source Is String Then
                a.Data = System.IO.File.ReadAllBytes(CStr(Source))
                a.FileName = System.IO.Path.GetFileName(CStr(Source))
                a.PathName = CStr(Source)
            Else
                a.FileName = CType(Source, OutlookItem).Subject & ".msg"
                a.Type = OlAttachmentType.olEmbeddeditem
            End If
            a.DisplayName = If(DisplayName Is Nothing OrElse TypeOf DisplayName Is System.Reflection.Missing, a.FileName, CStr(DisplayName))
            If Type IsNot Nothing AndAlso Not TypeOf Type Is System.Reflection.Missing Then a.Type = CType(Type, OlAttachmentType)
            List.Add(a)
            Return a
        End Function
    End Class

    Public Class Recipient
        Public Property Name As String
        Public Property Address As String
        Public Property Type As Integer = OlMeetingRecipientType.olRequired
        Public Property Resolved As Boolean
        Public Property Parent As Object

        ''' <summary>
        ''' A name that is a contact's full name, address or display name (in the Contacts folder or a subfolder
        ''' shown as an address book) resolves to that contact: "FullName (Email1Address)"; another name stays as typed.
        ''' </summary>
        Public Function Resolve() As Boolean
            Dim contact As ContactItem = AddressBook(OutlookSession.CurrentNameSpace.GetDefaultFolder(OlDefaultFolders.olFolderContacts)).FirstOrDefault(
                Function(c) c.Email1Address <> "" AndAlso {c.FullName, c.Email1Address, c.FullName & " (" & c.Email1Address & ")"}.Contains(Name, StringComparer.OrdinalIgnoreCase))
            If contact IsNot Nothing Then Name = contact.FullName & " (" & contact.Email1Address & ")" : Address = contact.Email1Address
            Resolved = Name IsNot Nothing AndAlso Name.Trim() <> ""
            If Resolved AndAlso String.IsNullOrEmpty(Address) Then Address = Name
            Return Resolved
        End Function

        Public Sub Delete()
            Dim owner As OutlookItem = TryCast(Parent, OutlookItem)
            If owner IsNot Nothing Then owner.Recipients.List.Remove(Me)
        End Sub

        Private Shared Function AddressBook(ByVal folder As MAPIFolder) As IEnumerable(Of ContactItem)
            Return folder.Contents.OfType(Of ContactItem)().Concat(folder.Folders.List.Where(Function(f) f.ShowAsOutlookAB).SelectMany(AddressOf AddressBook))
        End Function
    End Class

    Public Class Recipients
        Inherits StandInCollection(Of Recipient)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function KeyOf(ByVal member As Recipient) As String
            Return member.Name
        End Function

        Public Function Add(ByVal Name As String) As Recipient
            Dim r As New Recipient With {.Name = Name, .Parent = Parent}
            List.Add(r)
            Return r
        End Function

        Public Function ResolveAll() As Boolean
            Dim ok As Boolean = True
            For Each r As Recipient In List
                ok = r.Resolve() AndAlso ok
            Next
            Return ok
        End Function
    End Class

    Public Class Category
        Public Property Name As String
        Public Property Color As OlCategoryColor = OlCategoryColor.olCategoryColorNone
    End Class

    Public Class Categories
        Inherits StandInCollection(Of Category)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function KeyOf(ByVal member As Category) As String
            Return member.Name
        End Function

        Public Function Add(ByVal Name As String, Optional ByVal Color As Object = Nothing, Optional ByVal ShortcutKey As Object = Nothing) As Category
            Dim c As New Category With {.Name = Name}
            If Color IsNot Nothing AndAlso Not TypeOf Color Is System.Reflection.Missing Then c.Color = CType(Color, OlCategoryColor)
            List.Add(c)
            Return c
        End Function
    End Class

    Public Class Account
        Public Property DisplayName As String
        Public Property SmtpAddress As String
        Public Property UserName As String
    End Class

    Public Class Accounts
        Inherits StandInCollection(Of Account)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function KeyOf(ByVal member As Account) As String
            Return member.DisplayName
        End Function
    End Class

End Namespace
