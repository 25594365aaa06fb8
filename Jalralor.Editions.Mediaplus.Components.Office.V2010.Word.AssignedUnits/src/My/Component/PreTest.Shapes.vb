Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Common.Exceptions

Namespace My.Component

    Partial Friend NotInheritable Class PreTest

        ''' <summary>
        ''' Vérifie que les objets flottants du document (image, zones de texte) sont toujours là :
        ''' un document qui n'en a plus aucun doit être recommencé.
        ''' </summary>
        ''' <returns>Objet de ReadyState avec le résultat du test</returns>
        Friend Shared Function isShapesOk(ByVal resources As ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState
            ' Checks that the Word document still holds floating objects. With none it returns
            ' ShowDialogAndStartAgain and a warning box; otherwise it returns OK. Exceptions that
            ' are already WindowsApplicationException pass up unchanged. Any other failure is
            ' wrapped and given this check's number from the enuExceptionNumber enum, which is
            ' declared in the other part of PreTest.
            Dim oMsgBox As MessageBoxContent = Nothing
            TraceHelp.DebutTrace("PreTest", "isShapesOk")

            Try
                ' Only a count of zero fails, so one remaining shape is enough to pass. Inline
                ' pictures live in InlineShapes rather than Shapes, so they do not count here.
                If oDocument.Shapes.Count = 0 Then

                    ' The message box is built only on the failure path, so the OK result carries
                    ' none.
                    oMsgBox = New MessageBoxContent
                    With oMsgBox
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace("PreTest", "isShapesOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)

                End If
                TraceHelp.FinTrace("PreTest", "isShapesOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isShapesOk")
                ' Exceptions that are already wrapped keep their own error number and stack trace.
                Throw
            Catch ex As Exception
                ' Any other error, such as a COM failure while reading Shapes, is wrapped under
                ' PreTest_isShapesOk_Error.
                Dim ExceptionToThrow As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification des objets du document", ex)
                ExceptionToThrow.ErrorNumber = enuExceptionNumber.PreTest_isShapesOk_Error
                Trace.TraceError("Error : " + ExceptionToThrow.ToString())
                TraceHelp.FinTrace("PreTest", "isShapesOk")
                Throw ExceptionToThrow

            End Try
        End Function

    End Class

End Namespace
