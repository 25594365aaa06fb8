' Stand-in for Microsoft Office (Outlook object model): not the real product; only the members this project calls.
' Folder views: a table view (columns, grouping, sorting) or a calendar view (mode, displayed dates); Apply makes one current.
Namespace Microsoft.Office.Interop.Outlook

    Public MustInherit Class View
        Friend Folder As MAPIFolder

        Public Property Name As String
        Public Property SaveOption As OlViewSaveOption = OlViewSaveOption.olViewSaveOptionThisFolderEveryone
        Public Property Standard As Boolean
        Public Property Language As String = ""
        ''' <summary>
        ''' XML starts empty here and is kept apart from the fields, grouping and sorting; in
        ''' Outlook it holds the view's definition and changes along with them.
        ''' </summary>
        Public Property XML As String = ""
        Public Property Filter As String = ""

        Public MustOverride ReadOnly Property ViewType As OlViewType

        Public ReadOnly Property Parent As Object
            Get
                Return Folder.Views
            End Get
        End Property

        Public Sub Apply()
            Folder.SetCurrentView(Me)
        End Sub

        ''' <summary>
        ''' Save does nothing in this stub; in Outlook it stores the changes made to the view.
        ''' </summary>
        Public Sub Save()
        End Sub

        ''' <summary>
        ''' Reset does nothing here for views other than table views; in Outlook it brings a
        ''' built-in view back to its original settings.
        ''' </summary>
        Public Overridable Sub Reset()
        End Sub

        Public Sub Delete()
            If Standard Then Throw New System.Runtime.InteropServices.COMException("A standard view cannot be deleted.")
            If Folder.CurrentView Is Me Then Folder.SetCurrentView(Nothing)
            Folder.Views.List.Remove(Me)
        End Sub

        Public Function Copy(ByVal Name As String, Optional ByVal SaveOption As OlViewSaveOption = OlViewSaveOption.olViewSaveOptionThisFolderEveryone) As View
            Dim v As View = CopyTo(Folder, Name)
            v.SaveOption = SaveOption
            Return v
        End Function

        ''' <summary>A new view of the folder with this view's settings (columns, grouping, sorting, mode).</summary>
        Friend Function CopyTo(ByVal target As MAPIFolder, ByVal name As String) As View
            Dim v As View = target.Views.Add(name, ViewType, SaveOption)
            v.XML = XML
            v.Filter = Filter
            Dim source As TableView = TryCast(Me, TableView), table As TableView = TryCast(v, TableView)
            If source IsNot Nothing AndAlso table IsNot Nothing Then
                For Each f As ViewField In source.ViewFields.List
                    table.ViewFields.Add(f.ViewXMLSchemaName).ColumnFormat.Label = f.ColumnFormat.Label
                Next
                For Each f As OrderField In source.GroupByFields.List
                    table.GroupByFields.Add(f.ViewXMLSchemaName, f.IsDescending)
                Next
                For Each f As OrderField In source.SortFields.List
                    table.SortFields.Add(f.ViewXMLSchemaName, f.IsDescending)
                Next
                table.AutomaticGrouping = source.AutomaticGrouping
                table.ShowItemsInGroups = source.ShowItemsInGroups
            End If
            If TypeOf Me Is CalendarView AndAlso TypeOf v Is CalendarView Then CType(v, CalendarView).CalendarViewMode = CType(Me, CalendarView).CalendarViewMode
            Return v
        End Function
    End Class

    Public Class ColumnFormat
        Public Property Label As String
        Public Property Width As Integer = 20
        Public Property Align As Integer
    End Class

    Public Class ViewField
        Public Property ViewXMLSchemaName As String
        Public ReadOnly Property ColumnFormat As New ColumnFormat
    End Class

    Public Class ViewFields
        Inherits StandInCollection(Of ViewField)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function KeyOf(ByVal member As ViewField) As String
            Return member.ViewXMLSchemaName
        End Function

        Public Function Add(ByVal PropertyName As String) As ViewField
            Dim f As New ViewField With {.ViewXMLSchemaName = PropertyName}
            f.ColumnFormat.Label = PropertyName
            List.Add(f)
            Return f
        End Function

        Public Function Insert(ByVal PropertyName As String, ByVal Index As Object) As ViewField
            Dim f As New ViewField With {.ViewXMLSchemaName = PropertyName}
            f.ColumnFormat.Label = PropertyName
            List.Insert(Math.Min(Math.Max(CInt(Index) - 1, 0), List.Count), f)
            Return f
        End Function
    End Class

    Public Class OrderField
        Public Property ViewXMLSchemaName As String
        Public Property IsDescending As Boolean
    End Class

    Public Class OrderFields
        Inherits StandInCollection(Of OrderField)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function KeyOf(ByVal member As OrderField) As String
            Return member.ViewXMLSchemaName
        End Function

        Public Function Add(ByVal PropertyName As String, Optional ByVal IsDescending As Boolean = False) As OrderField
            Dim f As New OrderField With {.ViewXMLSchemaName = PropertyName, .IsDescending = IsDescending}
            List.Add(f)
            Return f
        End Function

        Public Sub RemoveAll()
            List.Clear()
        End Sub
    End Class

    Public Class TableView
        Inherits View

        Public Overrides ReadOnly Property ViewType As OlViewType
            Get
                Return OlViewType.olTableView
            End Get
        End Property

        Public ReadOnly Property ViewFields As New ViewFields(Me)
        Public ReadOnly Property GroupByFields As New OrderFields(Me)
        Public ReadOnly Property SortFields As New OrderFields(Me)
        Public Property AutomaticGrouping As Boolean = True
        Public Property ShowItemsInGroups As Boolean = True
        Public Property AlwaysExpandConversation As Boolean
        Public Property ShowReadingPane As Boolean = True

        Public Overrides Sub Reset()
            GroupByFields.RemoveAll()
            SortFields.RemoveAll()
            AutomaticGrouping = True
        End Sub
    End Class

    Public Class CalendarView
        Inherits View

        Private pdDate As Date = Date.Today

        Public Overrides ReadOnly Property ViewType As OlViewType
            Get
                Return OlViewType.olCalendarView
            End Get
        End Property

        Public Property CalendarViewMode As OlCalendarViewMode = OlCalendarViewMode.olCalendarViewWeek
        Public Property DaysInMultiDayMode As Integer = 1

        ''' <summary>The dates the view shows around the date it was last moved to.</summary>
        Public ReadOnly Property DisplayedDates As Array
            Get
                Dim first As Date = pdDate
                Dim count As Integer = 1
                ' The week here always starts on Sunday and the five-day week on Monday, whatever
                ' first day of the week Outlook is set to. A Sunday in five-day mode therefore
                ' gives the following Monday to Friday.
                Select Case CalendarViewMode
                    Case OlCalendarViewMode.olCalendarViewWeek : first = pdDate.AddDays(-CInt(pdDate.DayOfWeek)) : count = 7
                    Case OlCalendarViewMode.olCalendarView5DayWeek : first = pdDate.AddDays(1 - CInt(pdDate.DayOfWeek)) : count = 5
                    Case OlCalendarViewMode.olCalendarViewMonth : first = New Date(pdDate.Year, pdDate.Month, 1) : count = Date.DaysInMonth(pdDate.Year, pdDate.Month)
                    Case OlCalendarViewMode.olCalendarViewMultiDay : count = DaysInMultiDayMode
                End Select
                Return Enumerable.Range(0, count).Select(Function(i) first.AddDays(i)).ToArray()
            End Get
        End Property

        Public Sub GoToDate(ByVal [Date] As Date)
            pdDate = [Date].Date
        End Sub

        Friend ReadOnly Property ShownDate As Date
            Get
                Return pdDate
            End Get
        End Property
    End Class

    Public Class CardView
        Inherits View

        Public Overrides ReadOnly Property ViewType As OlViewType
            Get
                Return OlViewType.olCardView
            End Get
        End Property
    End Class

    Public Class Views
        Inherits StandInCollection(Of View)

        Private ReadOnly pioFolder As MAPIFolder

        Friend Sub New(ByVal folder As MAPIFolder)
            MyBase.New(folder)
            pioFolder = folder
        End Sub

        Friend Overrides Function KeyOf(ByVal member As View) As String
            Return member.Name
        End Function

        Public Function Add(ByVal Name As String, ByVal ViewType As OlViewType, Optional ByVal SaveOption As OlViewSaveOption = OlViewSaveOption.olViewSaveOptionThisFolderEveryone) As View
            If Lookup(Name) IsNot Nothing Then Throw New System.Runtime.InteropServices.COMException("A view of this name already exists.")
            Dim v As View
            Select Case ViewType
                Case OlViewType.olCalendarView : v = New CalendarView()
                Case OlViewType.olCardView, OlViewType.olBusinessCardView : v = New CardView()
                Case Else : v = New TableView()
            End Select
            v.Name = Name
            v.SaveOption = SaveOption
            v.Folder = pioFolder
            List.Add(v)
            Return v
        End Function

        ''' <summary>The standard views of the folder's kind; the first is the one shown.</summary>
        Friend Sub AddStandard()
            Select Case pioFolder.Kind
                Case OlDefaultFolders.olFolderCalendar
                    Add("Calendar", OlViewType.olCalendarView).Standard = True
                    Add("List", OlViewType.olTableView).Standard = True
                Case OlDefaultFolders.olFolderContacts
                    Add("Business Card", OlViewType.olBusinessCardView).Standard = True
                    Add("Card", OlViewType.olCardView).Standard = True
                    StandardList("List")
                    StandardList("By Category").GroupByFields.Add("urn:schemas-microsoft-com:office:office#Keywords")
                Case OlDefaultFolders.olFolderNotes
                    Add("Icon", OlViewType.olTableView).Standard = True
                    Add("Notes List", OlViewType.olTableView).Standard = True
                Case Else
                    Dim t As TableView = CType(Add(If(pioFolder.Kind = OlDefaultFolders.olFolderTasks, "Simple List", "Compact"), OlViewType.olTableView), TableView)
                    t.Standard = True
                    For Each f As String In New String() {"urn:schemas:httpmail:importance", "urn:schemas:httpmail:fromname", "urn:schemas:httpmail:subject", "urn:schemas:httpmail:datereceived", "urn:schemas-microsoft-com:office:office#Keywords"}
                        t.ViewFields.Add(f)
                    Next
                    t.ViewFields.Item(5).ColumnFormat.Label = "Categories"
                    Add("Single", OlViewType.olTableView).Standard = True
                    StandardList("By Category").GroupByFields.Add("urn:schemas-microsoft-com:office:office#Keywords")
            End Select
        End Sub

        ''' <summary>A standard list view: name and categories columns.</summary>
        Private Function StandardList(ByVal name As String) As TableView
            Dim t As TableView = CType(Add(name, OlViewType.olTableView), TableView)
            t.Standard = True
            t.ViewFields.Add("urn:schemas:contacts:cn").ColumnFormat.Label = "Name"
            t.ViewFields.Add("urn:schemas-microsoft-com:office:office#Keywords").ColumnFormat.Label = "Categories"
            Return t
        End Function
    End Class

End Namespace
