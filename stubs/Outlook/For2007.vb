' Stand-in for Microsoft Office (Outlook object model): not the real product; only the members this project calls.
' What the Outlook 2007 component reaches through the explorer's classic menus: View > Arrange By (31289),
' whose commands sort and group the shown folder's table view, and File > New (1874), whose commands
' open a new item in an inspector.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Outlook

    Partial Public Class Explorer

        ' Runs once the base explorer has made its command bars (a field of the derived class).
        Private ReadOnly pioMenus2007 As CommandBar = AddMenus2007()

        Private Const ArrangeById As Integer = 31289, NewItemId As Integer = 1874

        ' Arrange By: caption and the field the view is sorted and grouped by.
        Private Shared ReadOnly ArrangeFields As String(,) = {
            {"Date", "urn:schemas:httpmail:datereceived"}, {"Conversation", "http://schemas.microsoft.com/mapi/proptag/0x0070001f"},
            {"From", "urn:schemas:httpmail:fromname"}, {"To", "urn:schemas:httpmail:displayto"},
            {"Size", "http://schemas.microsoft.com/mapi/proptag/0x0e080003"}, {"Subject", "urn:schemas:httpmail:subject"},
            {"Type", "http://schemas.microsoft.com/mapi/proptag/0x001a001f"}, {"Importance", "urn:schemas:httpmail:importance"}}

        ' New: caption and the kind of item it opens.
        Private Shared ReadOnly NewKinds As New Dictionary(Of String, OlItemType) From {
            {"Mail Message", OlItemType.olMailItem}, {"Appointment", OlItemType.olAppointmentItem}, {"Contact", OlItemType.olContactItem},
            {"Task", OlItemType.olTaskItem}, {"Note", OlItemType.olNoteItem}, {"Journal Entry", OlItemType.olJournalItem}}

        Private Function AddMenus2007() As CommandBar
            Dim bar As CommandBar = CommandBars.Add("Menus")
            Dim arrange As CommandBarPopup = CType(bar.Controls.Add(Type:=10, Id:=ArrangeById), CommandBarPopup)
            arrange.Caption = "Arrange By"
            For i As Integer = 0 To ArrangeFields.GetLength(0) - 1
                arrange.Controls.Add(Type:=1).Caption = ArrangeFields(i, 0)
            Next
            Dim newItem As CommandBarPopup = CType(bar.Controls.Add(Type:=10, Id:=NewItemId), CommandBarPopup)
            newItem.Caption = "&New"
            For Each caption As String In NewKinds.Keys
                newItem.Controls.Add(Type:=1).Caption = "&" & caption
            Next
            AddHandler CommandBars.ControlExecuted, Sub(control) OnMenu2007(arrange, newItem, control)
            Return bar
        End Function

        Private Sub OnMenu2007(ByVal arrange As CommandBarPopup, ByVal newItem As CommandBarPopup, ByVal control As CommandBarControl)
            For i As Integer = 1 To arrange.Controls.Count
                If arrange.Controls(i) Is control Then
                    Dim view As TableView = TryCast(CurrentView, TableView)
                    If view Is Nothing Then Return
                    view.GroupByFields.RemoveAll()
                    view.SortFields.RemoveAll()
                    view.SortFields.Add(ArrangeFields(i - 1, 1), True)
                    view.ShowItemsInGroups = True
                    view.Save()
                End If
            Next
            For i As Integer = 1 To newItem.Controls.Count
                If newItem.Controls(i) Is control Then DisplayNewItem(NewKinds(control.Caption.Replace("&", "")))
            Next
        End Sub

    End Class

End Namespace
