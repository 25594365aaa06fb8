' Stand-in for Microsoft Office (Outlook object model): not the real product; only the members this project calls.
' The navigation pane's calendar module: groups of calendars (My Calendars, Other Calendars, groups made by
' the user), kept for the session like the rest of Outlook's state.
Namespace Microsoft.Office.Interop.Outlook

    Public Class NavigationFolder
        Public Property DisplayName As String
        Public Property Folder As MAPIFolder
    End Class

    Public Class NavigationFolders
        Inherits StandInCollection(Of NavigationFolder)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function KeyOf(ByVal member As NavigationFolder) As String
            Return member.DisplayName
        End Function

        ''' <summary>Adds a folder to the group; a folder is in one group only, so it leaves the one it was in.</summary>
        Public Function Add(ByVal Folder As MAPIFolder) As NavigationFolder
            Dim groups As NavigationGroups = CType(CType(Parent, NavigationGroup).Parent, NavigationGroups)
            For Each g As NavigationGroup In groups.List
                g.NavigationFolders.List.RemoveAll(Function(n) n.Folder Is Folder)
            Next
            Dim f As New NavigationFolder With {.DisplayName = Folder.Name, .Folder = Folder}
            List.Add(f)
            Return f
        End Function

        Public Shadows Sub Remove(ByVal RemovableFolder As NavigationFolder)
            List.Remove(RemovableFolder)
        End Sub
    End Class

    Public Class NavigationGroup
        Friend Sub New(ByVal parent As NavigationGroups, ByVal name As String)
            Me.Parent = parent
            Me.Name = name
            NavigationFolders = New NavigationFolders(Me)
        End Sub

        Public Property Name As String
        Public ReadOnly Property Parent As Object
        Public ReadOnly Property NavigationFolders As NavigationFolders
    End Class

    Public Class NavigationGroups
        Inherits StandInCollection(Of NavigationGroup)

        Friend Sub New(ByVal parent As Object)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function KeyOf(ByVal member As NavigationGroup) As String
            Return member.Name
        End Function

        Public Function Create(ByVal GroupDisplayName As String) As NavigationGroup
            If Lookup(GroupDisplayName) IsNot Nothing Then Throw New System.Runtime.InteropServices.COMException("A group of this name already exists.")
            Dim g As New NavigationGroup(Me, GroupDisplayName)
            List.Add(g)
            Return g
        End Function

        Public Sub Delete(ByVal Group As NavigationGroup)
            If Group.NavigationFolders.Count > 0 Then Throw New System.Runtime.InteropServices.COMException("Only an empty group can be deleted.")
            List.Remove(Group)
        End Sub

        ''' <summary>The group a calendar opened from elsewhere goes to, made when first needed.</summary>
        Friend Function OtherCalendars() As NavigationGroup
            Return If(Lookup("Other Calendars"), Create("Other Calendars"))
        End Function
    End Class

    Public Class NavigationModule
        Friend Sub New(ByVal type As OlNavigationModuleType)
            NavigationModuleType = type
        End Sub

        Public ReadOnly Property NavigationModuleType As OlNavigationModuleType

        Public ReadOnly Property Name As String
            Get
                ' Strips the enum prefix, so olModuleFolderList gives "FolderList", where Outlook
                ' gives the module's displayed, language-dependent name.
                Return NavigationModuleType.ToString().Substring("olModule".Length)
            End Get
        End Property
    End Class

    Public Class CalendarModule
        Inherits NavigationModule

        Friend Sub New()
            MyBase.New(OlNavigationModuleType.olModuleCalendar)
            NavigationGroups.Create("My Calendars").NavigationFolders.Add(OutlookSession.CurrentNameSpace.GetDefaultFolder(OlDefaultFolders.olFolderCalendar))
        End Sub

        Public ReadOnly Property NavigationGroups As New NavigationGroups(Me)
    End Class

    Public Class NavigationModules
        Inherits StandInCollection(Of NavigationModule)

        Friend Sub New()
            MyBase.New(Nothing)
            For Each t As OlNavigationModuleType In [Enum].GetValues(GetType(OlNavigationModuleType))
                List.Add(If(t = OlNavigationModuleType.olModuleCalendar, New CalendarModule(), New NavigationModule(t)))
            Next
        End Sub

        Public Function GetNavigationModule(ByVal ModuleType As OlNavigationModuleType) As NavigationModule
            Return List.First(Function(m) m.NavigationModuleType = ModuleType)
        End Function
    End Class

    Public Class NavigationPane
        Public ReadOnly Property Modules As NavigationModules
            Get
                Return OutlookSession.Modules
            End Get
        End Property
    End Class

End Namespace
