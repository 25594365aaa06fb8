Imports OutlookInterop = Microsoft.Office.Interop.Outlook

Namespace My.Component
    Partial Friend NotInheritable Class PreInit

        ''' <summary>
        ''' The mode (day, week, month...) of the active explorer's calendar view, or -1 when its
        ''' view is no calendar view (the value restoreDefaultFolder leaves alone).
        ''' </summary>
        Private Shared Function getCalendarViewMode() As Integer
            Dim oView As OutlookInterop.CalendarView = TryCast(ApplicationManager.Application.ActiveExplorer().CurrentView, OutlookInterop.CalendarView)
            If oView Is Nothing Then Return -1
            Return oView.CalendarViewMode
        End Function

    End Class
End Namespace
