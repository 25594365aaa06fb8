Imports OutlookInterop = Microsoft.Office.Interop.Outlook

Namespace My.Component
Partial Friend NotInheritable Class PreTest

    ''' <summary>
    ''' True while the mail still holds its check boxes (the learner has not removed them).
    ''' </summary>
    Private Shared Function pageCorrect(ByVal oMail As OutlookInterop.MailItem) As Boolean
        Return oMail IsNot Nothing AndAlso oMail.HTMLBody.IndexOf("checkbox", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

End Class
End Namespace
