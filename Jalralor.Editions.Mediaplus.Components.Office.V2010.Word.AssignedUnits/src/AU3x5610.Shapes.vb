Imports W = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Word.AssignedUnits.Tools

''' <summary>
''' The shape checks of AU3x5610: the picture of the working document, and the page numbers the
''' learner has put in the headers and footers, as a text box (page-margin number) or as a field.
''' </summary>
Partial Class AU3x5610

    ''' <summary>
    ''' Finds the picture of the document and keeps it in oPicture for Test; a document that no
    ''' longer has one must be started again.
    ''' </summary>
    Private Function isPreTest610Ok(ByVal oDocument As W.Document, ByRef oPicture As W.Shape) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "isPreTest610Ok")
        Try
            oPicture = Nothing
            For Each oShape As W.Shape In oDocument.Shapes
                If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoPicture Then
                    oPicture = oShape
                    Exit For
                End If
            Next
            If oPicture Is Nothing Then
                Dim oMsgBox As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMsgBox
                    .Message = Me.Resources.GetStringValue("General_Message_D")
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest610Ok", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBox)
            End If
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest610Ok")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'image du document : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x5610_isPreTest610Ok_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest610Ok")
            Throw oNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest610Ok", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Lists the page numbers of the headers and footers: text boxes (oListShapes) and page fields
    ''' (oListFields). Both lists are returned, empty when there is nothing; a header or footer
    ''' linked to the previous section is the same one and is not counted twice.
    ''' </summary>
    Private Sub AnalyseShapes(ByVal oDocument As W.Document, ByRef oListShapes As List(Of W.Shape), ByRef oListFields As List(Of W.Field))
        TraceHelp.DebutTrace(Me.GetType.ToString, "AnalyseShapes")
        oListShapes = New List(Of W.Shape)
        oListFields = New List(Of W.Field)
        Try
            For Each oSection As W.Section In oDocument.Sections
                For Each eIndex As W.WdHeaderFooterIndex In [Enum].GetValues(GetType(W.WdHeaderFooterIndex))
                    For Each oHeaderFooter As W.HeaderFooter In New W.HeaderFooter() {oSection.Headers(eIndex), oSection.Footers(eIndex)}
                        If oHeaderFooter.LinkToPrevious Then Continue For
                        For Each oShape As W.Shape In oHeaderFooter.Shapes
                            If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then oListShapes.Add(oShape)
                        Next
                        For Each oField As W.Field In oHeaderFooter.Range.Fields
                            If oField.Type = W.WdFieldType.wdFieldPage Then oListFields.Add(oField)
                        Next
                    Next
                Next
            Next
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseShapes")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant l'analyse des objets du document : " & Me.GetType.ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x5610_AnalyseShapes_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseShapes")
            Throw oNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseShapes", "Ok")
    End Sub

End Class
