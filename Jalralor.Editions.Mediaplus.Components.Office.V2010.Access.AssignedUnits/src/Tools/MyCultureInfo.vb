Imports System.Globalization

Namespace Tools
    ''' <summary>
    ''' A culture given by its locale identifier (LCID), which also gives the Access input mask of
    ''' its short date: each digit of the short-date pattern becomes a 0 ("dd/MM/yyyy" gives
    ''' "00/00/0000").
    ''' </summary>
    Public Class MyCultureInfo
        Inherits CultureInfo

        Public Sub New(ByVal culture As Integer)
            MyBase.New(culture)
        End Sub

        ''' <summary>The short-date input mask of this culture, two digits for day and month.</summary>
        Public Function GetLocaleMask() As String
            Dim mask As New Text.StringBuilder()
            For Each part As String In Text.RegularExpressions.Regex.Split(DateTimeFormat.ShortDatePattern, "([dMy]+)")
                If part = "" Then Continue For
                Select Case part(0)
                    Case "d"c, "M"c
                        mask.Append("00")
                    Case "y"c
                        mask.Append(If(part.Length <= 2, "00", "0000"))
                    Case Else
                        mask.Append(part)
                End Select
            Next
            Return mask.ToString()
        End Function

    End Class
End Namespace
