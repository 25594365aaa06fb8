Imports Microsoft.Office.Interop.Outlook

Partial Friend Class AU7x5408

    ''' <summary>
    ''' The calendar groups of the navigation pane as they are now; the group a shared calendar
    ''' opens in is the one missing from an earlier list.
    ''' </summary>
    Private Function getListGroups() As List(Of NavigationGroup)
        Dim oModule As CalendarModule = CType(My.Component.ApplicationManager.Application.ActiveExplorer().NavigationPane.Modules.GetNavigationModule(OlNavigationModuleType.olModuleCalendar), CalendarModule)
        Return oModule.NavigationGroups.Cast(Of NavigationGroup)().ToList()
    End Function

End Class
