Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools

Namespace My.Component

    Partial Friend NotInheritable Class TestComplete

        ''' <summary>
        ''' Fermeture sans enregistrement des nouveaux documents (jamais enregistrés) ouverts pendant l'AU
        ''' </summary>
        ''' <remarks>Les documents enregistrés sur le disque restent ouverts pour CloseOtherFiles.</remarks>
        Friend Shared Sub CloseNewFiles()
            Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
            TraceHelp.DebutTrace("TestComplete", "CloseNewFiles")

            Try
                ' Each open document is checked, and one with an empty Path has never been saved,
                ' so it is closed with its changes discarded; documents saved on disk stay open.
                For Each oDocument In ApplicationManager.Application.Documents
                    If oDocument.Path = "" Then
                        oDocument.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                    End If
                Next
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
                ' An exception that is already a WindowsApplicationException goes up unchanged,
                ' keeping its own number.
                Throw
            Catch ex As Exception
                ' Any other error is wrapped and given TestComplete_CloseNewFiles_Error, which is
                ' 2203520, the sixth member after 2203515.
                Dim windowsCommonException As New WindowsApplicationException("Une erreur est survenue durant la fermeture des nouveaux fichiers", ex)
                Trace.TraceError("Error : " & windowsCommonException.ToString)
                windowsCommonException.ErrorNumber = enuExceptionNumber.TestComplete_CloseNewFiles_Error
                TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
                Throw windowsCommonException
            Finally
                oDocument = Nothing
            End Try
            ' Only the normal exit reaches this point, because each catch closes the trace before
            ' throwing, so the trace is closed once per call.
            TraceHelp.FinTrace("TestComplete", "CloseNewFiles")
        End Sub

    End Class

End Namespace
