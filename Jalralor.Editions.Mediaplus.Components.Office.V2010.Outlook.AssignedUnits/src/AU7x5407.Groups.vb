Imports OutlookApi = Microsoft.Office.Interop.Outlook
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools

Partial Friend Class AU7x5407

    ''' <summary>
    ''' The calendar groups of the navigation pane.
    ''' </summary>
    Private Function getCalendarGroups() As OutlookApi.NavigationGroups
        Return CType([My].Component.ApplicationManager.Application.ActiveExplorer().NavigationPane.Modules.GetNavigationModule(OutlookApi.OlNavigationModuleType.olModuleCalendar), OutlookApi.CalendarModule).NavigationGroups
    End Function

    ''' <summary>
    ''' Every calendar shown in a group, as {group name, calendar name}, taken at the start so
    ''' that a calendar the learner moves can be given back to its group.
    ''' </summary>
    Private Function getListCalendars() As List(Of Object())
        Dim tList As New List(Of Object())
        For Each oGroup As OutlookApi.NavigationGroup In getCalendarGroups()
            For Each oFolder As OutlookApi.NavigationFolder In oGroup.NavigationFolders
                tList.Add(New Object() {oGroup.Name, oFolder.DisplayName})
            Next
        Next
        Return tList
    End Function

    ''' <summary>
    ''' The calendar group the exercise asks for (named by var_calendargroup_name), or Nothing.
    ''' </summary>
    Private Function getJalralorCalendarGroup() As OutlookApi.NavigationGroup
        TraceHelp.DebutTrace(Me.GetType.ToString, "getJalralorCalendarGroup")
        Try
            For Each oGroup As OutlookApi.NavigationGroup In getCalendarGroups()
                If oGroup.Name.ToLower = Me.Resources.GetStringValue("var_calendargroup_name").ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "getJalralorCalendarGroup")
                    Return oGroup
                End If
            Next
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la recherche du groupe de calendriers de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x5407_getJalralorCalendarGroup_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getJalralorCalendarGroup")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "getJalralorCalendarGroup")
        Return Nothing
    End Function

    ''' <summary>
    ''' The group, other than the exercise's, that showed this calendar at the start; Nothing
    ''' when it was in none.
    ''' </summary>
    Private Function getInitGroup(ByVal oFolder As OutlookApi.NavigationFolder) As OutlookApi.NavigationGroup
        sNameFolder = oFolder.DisplayName
        sNameGroup = Me.Resources.GetStringValue("var_calendargroup_name")
        If tListCalendars Is Nothing Then Return Nothing
        Dim item As Object() = tListCalendars.FindAll(AddressOf findFolderCalendar).Find(AddressOf isNotInGroupCalendar)
        If item Is Nothing Then Return Nothing
        Return getCalendarGroups().Item(item(0).ToString)
    End Function

End Class
