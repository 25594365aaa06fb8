' Shared text helpers: one turns non-ASCII and HTML-special characters into decimal numeric
' entities, and the other joins a star-separated list with commas and places the result into a
' format message.
Namespace My.Component

Friend NotInheritable Class Test

  Private Sub New()
    'private
  End Sub

  Friend Shared Function HtmlEncode(ByVal text As String) As String
    Dim result As New System.Text.StringBuilder()

    For Each Ch As Char In text
      If AscW(Ch) > 127 OrElse Ch = "<"c OrElse Ch = ">"c OrElse Ch = "&"c OrElse Ch = """"c OrElse Ch = "'"c Then
        ' Writes the UTF-16 code unit as a decimal entity, so é becomes &#233;.
        result.Append(String.Format("&#{0};", Convert.ToInt32(Ch)))
      Else
        result.Append(Ch)
      End If
    Next

    Return result.ToString()
  End Function

  Friend Shared Function CreateMESItems(ByVal Message As String, ByVal List As String) As String
    Dim Item As String = ""
    Dim pOverlappingColors As String()
    Dim iColor As Integer

    ' For example, the list "red*blue" with the message "Overlap: {0}" gives "Overlap: red, blue".
    ' An empty list splits into one empty element, so the message gets an empty insert.
    pOverlappingColors = List.Split("*"c)
    For iColor = 0 To pOverlappingColors.Length - 1
      If iColor = 0 Then
        Item = Item & pOverlappingColors(iColor)
      Else
        Item = Item & ", " & pOverlappingColors(iColor)
      End If
    Next
    CreateMESItems = String.Format(Message, Item)
  End Function

End Class

End Namespace
