Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions


Namespace My.Component

    ''' <summary>
    ''' Classe Helper
    ''' Ne devrait contenir que des fonctions sans état (Shared)
    ''' 
    ''' Cette classe n'est pas censée varier d'un produit à l'autre
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Friend NotInheritable Class Test

        ''' <summary>
        ''' The private constructor stops instances from being created, so callers use only the
        ''' Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each char above 127 becomes a decimal numeric entity of its UTF-16 code, for example é
        ''' (233) gives "&amp;#233;". Chars up to 127, including &lt;, &gt; and &amp;, are copied
        ''' unchanged. A Nothing text throws on the loop.
        ''' </summary>
        Friend Shared Function HtmlEncode(ByVal text As String) As String

            ' Create the resulting buffer
            Dim resultText As New System.Text.StringBuilder

            ' Start trace
            TraceHelp.DebutTrace("Test", "HtmlEncode")

            ' Run the string
            For Each c As Char In text

                ' Get the entity part if the char is over 127
                If AscW(c) > 127 Then
                    ' Create the entity string
                    resultText.Append(String.Format("&#{0};", Convert.ToInt32(c)))
                Else
                    ' This char is lesser than 128, so our result is the same
                    resultText.Append(c)
                End If

            Next

            TraceHelp.FinTrace("Test", "HtmlEncode")

            ' Return the result.
            Return resultText.ToString()
        End Function

        'bug EDW-1824
        Friend Shared Function CreateMESItems(ByVal Message As String, ByVal List As String) As String
            Dim ListTemp As String = ""

            TraceHelp.DebutTrace("Test", "CreateMESItems")

            ' A "*"-separated list becomes a comma-separated one, so "a*b*c" gives "a, b, c". An
            ' empty list gives one empty item.
            Dim LeTableau() As String = List.Split("*"c)
            For i = 0 To LeTableau.Length - 1
                If i = 0 Then
                    ListTemp = ListTemp & LeTableau(i)
                Else
                    ListTemp = ListTemp & ", " & LeTableau(i)
                End If
            Next

            TraceHelp.FinTrace("Test", "CreateMESItems")

            ' The joined list fills the {0} placeholder of Message. A Message without {0} comes
            ' back unchanged.
            Return String.Format(Message, ListTemp)
        End Function

    End Class

End Namespace
