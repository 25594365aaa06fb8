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

    ''' <summary>
    ''' The five appointments of the calendar the learner publishes, tagged JALRALOR1 to JALRALOR5,
    ''' one a day from tomorrow; PreTest checks they are still there at these times.
    ''' </summary>
    Private Sub createJalralorAppointments()
        Dim dDates(4) As Date
        For i As Integer = 1 To 5
            Dim oAppointment As AppointmentItem = CType(My.Component.ApplicationManager.Application.CreateItem(OlItemType.olAppointmentItem), AppointmentItem)
            oAppointment.Subject = Resources.GetStringValue("subject_appointment") & " " & i.ToString
            oAppointment.Start = Today.AddDays(i).AddHours(8 + i)
            oAppointment.End = oAppointment.Start.AddMinutes(30 * i)
            oAppointment.UserProperties.Add("JALRALOR" & i.ToString, OlUserPropertyType.olText)
            oAppointment.Save()
            dDates(i - 1) = oAppointment.Start
        Next
        dDateStart1 = dDates(0) : dDateEnd1 = dDates(0).AddMinutes(30)
        dDateStart2 = dDates(1) : dDateEnd2 = dDates(1).AddMinutes(60)
        dDateStart3 = dDates(2) : dDateEnd3 = dDates(2).AddMinutes(90)
        dDateStart4 = dDates(3) : dDateEnd4 = dDates(3).AddMinutes(120)
        dDateStart5 = dDates(4) : dDateEnd5 = dDates(4).AddMinutes(150)
    End Sub

End Class
