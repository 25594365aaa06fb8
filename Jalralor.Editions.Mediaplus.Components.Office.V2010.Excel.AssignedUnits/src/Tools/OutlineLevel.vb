' Classifies the row outline of an Excel worksheet by reading the outline level of rows 3 through
' 22 once, in the constructor, and matching the levels against five fixed level patterns. The
' constructor drives testLevel, which passes each row's level as text to one of six TestCase
' routines chosen by row position. Each routine raises the counters of the patterns that the row
' agrees with. The five counters are the only state: they are filled during construction and never
' reset, so the four public Boolean queries can be called in any order and simply compare them
' with 20, the number of rows read. Failures surface as WindowsApplicationException carrying a
' per-method error number.
Imports Jalralor.Editions.Common.Exceptions

Namespace Tools
    Public Class OutlineLevel


#Region "Déclaration des variables et constantes"

        ''' <summary>
        ''' Error numbers attached to wrapped exceptions; members after the first take consecutive
        ''' values, so each method below gets its own number.
        ''' </summary>
        Private Enum enuExceptionNumber
            OutlineLevel_testLevel_Error = 2180418
            OutlineLevel_TestCase1_Error
            OutlineLevel_TestCase2_Error
            OutlineLevel_TestCase3_Error
            OutlineLevel_TestCase4_Error
            OutlineLevel_TestCase5_Error
            OutlineLevel_TestCase6_Error
            OutlineLevel_hasSubtotals_Error
            OutlineLevel_isOutlineDeleted_Error
            OutlineLevel_isInvalideOutline_Error
            OutlineLevel_isModifiedOutline_Error
            OutlineLevel_New_Error

        End Enum

        ''' <summary>
        ''' Five match counters, one per expected level pattern. A row's level text can equal only
        ''' one of "1", "2" or "3", so each row adds at most 1 to a counter, and a counter reaches
        ''' 20 exactly when every row from 3 to 22 fits its pattern. Traced through the TestCase
        ''' routines, this one expects level 1 on row 3, level 2 on rows 9, 15 and 21, level 1 on
        ''' row 22 and level 3 on every other row.
        ''' </summary>
        Private pilListA_NoChange As Integer = 0
        ''' <summary>
        ''' Expects level 1 on rows 3 and 4, level 2 on rows 5, 11 and 17, and level 3 on every
        ''' other row including 22.
        ''' </summary>
        Private pilListB_NoChange As Integer = 0
        ''' <summary>
        ''' Expects level 1 on rows 3, 9, 15, 21 and 22 and level 2 on every other row.
        ''' </summary>
        Private pilListA_Correct As Integer = 0
        ''' <summary>
        ''' Expects level 1 on rows 3, 4, 5, 11 and 17 and level 2 on every other row including 22.
        ''' </summary>
        Private pilListB_Correct As Integer = 0
        ''' <summary>
        ''' Expects level 1 on all 20 rows, since every TestCase routine raises it on level "1".
        ''' </summary>
        Private pilNoList As Integer = 0
#End Region

#Region "New"
        ''' <summary>
        ''' The sheet is read here, so the queries reflect the outline as it was at construction;
        ''' later edits to the sheet are not seen unless a new instance is built.
        ''' </summary>
        Public Sub New(ByVal osheet As Microsoft.Office.Interop.Excel.Worksheet)
            Try
                testLevel(osheet)
            Catch ex As WindowsApplicationException
                ' Errors already wrapped by testLevel pass through unchanged so their more
                ' specific error number is kept; anything else gets the New number.
                Throw
            Catch ex As Exception
                Throw New WindowsApplicationException("Une erreur est survenue durant l'initialisation de la classe Tools/OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_New_Error}
            End Try
        End Sub
#End Region

#Region "testLevel"
        ''' <summary>
        ''' Walks the 20 rows in order and routes each one to the TestCase routine for its position.
        ''' Rows 5, 11 and 17 share one role and rows 9, 15 and 21 another, so from row 5 to row 21
        ''' the layout repeats in blocks of six rows.
        ''' </summary>
        Private Sub testLevel(ByVal osheet As Microsoft.Office.Interop.Excel.Worksheet)

            Dim iOutline As Integer = 0
            ' DebutTrace indents the trace output, so every exit path below, normal or
            ' exceptional, calls FinTrace to undo it.
            TraceHelp.DebutTrace(Me.GetType.ToString, "testLevel")
            Try
                For iOutline = 3 To 22
                    Select Case iOutline
                        Case 3
                            ' The interop OutlineLevel value is compared as text, so a row at
                            ' level 4 or deeper, or any other value, adds to no counter.
                            TestCase1(CType(osheet.Rows(iOutline), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString)
                        Case 4
                            TestCase2(CType(osheet.Rows(iOutline), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString)
                        Case 5, 11, 17
                            TestCase3(CType(osheet.Rows(iOutline), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString)
                        Case 9, 15, 21
                            TestCase5(CType(osheet.Rows(iOutline), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString)
                        Case 22
                            TestCase6(CType(osheet.Rows(iOutline), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString)
                        ' Rows 6 to 8, 10, 12 to 14, 16 and 18 to 20 fall here.
                        Case Else
                            TestCase4(CType(osheet.Rows(iOutline), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString)
                    End Select
                Next
                TraceHelp.FinTrace(Me.GetType.ToString, "testLevel")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "testLevel")
                ' Rethrown only after the trace is closed, keeping the indentation balanced and
                ' the callee's error number intact.
                Throw
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "testLevel")
                Throw New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure Testlevel de la classe Tools/OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_testLevel_Error}
            End Try
        End Sub
#End Region

#Region "TestCase1"
        ''' <summary>
        ''' Row 3: level 1 fits all five patterns, so every counter is raised. Any other level here
        ''' already keeps all five counters below 20.
        ''' </summary>
        Private Sub TestCase1(ByVal sLevel As String)
            TraceHelp.DebutTrace(Me.GetType.ToString, "TestCase1")
            Try
                If sLevel = "1" Then
                    pilListA_NoChange = pilListA_NoChange + 1
                    pilListB_NoChange = pilListB_NoChange + 1
                    pilListA_Correct = pilListA_Correct + 1
                    pilListB_Correct = pilListB_Correct + 1
                    pilNoList = pilNoList + 1
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase1")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase1")
                Throw
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase1")
                Throw New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure TestCase1 de la classe Tools/OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase1_Error}
            End Try
        End Sub
#End Region

#Region "TestCase2"
        ''' <summary>
        ''' Row 4: level 1 counts for ListB_NoChange, ListB_Correct and NoList, level 2 for
        ''' ListA_Correct, and level 3 for ListA_NoChange.
        ''' </summary>
        Private Sub TestCase2(ByVal sLevel As String)
            TraceHelp.DebutTrace(Me.GetType.ToString, "TestCase2")
            Try
                If sLevel = "1" Then
                    pilListB_NoChange = pilListB_NoChange + 1
                    pilListB_Correct = pilListB_Correct + 1
                    pilNoList = pilNoList + 1
                End If
                If sLevel = "2" Then
                    pilListA_Correct = pilListA_Correct + 1
                End If
                If sLevel = "3" Then
                    pilListA_NoChange = pilListA_NoChange + 1
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase2")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase2")
                Throw
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase2")
                Throw New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure TestCase2 de la classe Tools/OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase2_Error}
            End Try
        End Sub
#End Region

#Region "TestCase3"
        ''' <summary>
        ''' Rows 5, 11 and 17: level 1 counts for ListB_Correct and NoList, level 2 for
        ''' ListB_NoChange and ListA_Correct, and level 3 for ListA_NoChange.
        ''' </summary>
        Private Sub TestCase3(ByVal sLevel As String)
            TraceHelp.DebutTrace(Me.GetType.ToString, "TestCase3")
            Try
                If sLevel = "1" Then
                    pilListB_Correct = pilListB_Correct + 1
                    pilNoList = pilNoList + 1
                End If
                If sLevel = "2" Then
                    pilListB_NoChange = pilListB_NoChange + 1
                    pilListA_Correct = pilListA_Correct + 1
                End If
                If sLevel = "3" Then
                    pilListA_NoChange = pilListA_NoChange + 1
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase3")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase3")
                Throw
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase3")
                Throw New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure TestCase3 de la classe Tools/OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase3_Error}
            End Try

        End Sub
#End Region

#Region "TestCase4"
        ''' <summary>
        ''' The eleven remaining body rows: level 1 counts only for NoList, level 2 for both Correct
        ''' patterns, and level 3 for both NoChange patterns.
        ''' </summary>
        Private Sub TestCase4(ByVal sLevel As String)
            TraceHelp.DebutTrace(Me.GetType.ToString, "TestCase4")
            Try
                If sLevel = "1" Then
                    pilNoList = pilNoList + 1
                End If
                If sLevel = "2" Then
                    pilListA_Correct = pilListA_Correct + 1
                    pilListB_Correct = pilListB_Correct + 1
                End If
                If sLevel = "3" Then
                    pilListA_NoChange = pilListA_NoChange + 1
                    pilListB_NoChange = pilListB_NoChange + 1
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase4")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase4")
                Throw
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase4")
                Throw New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure TestCase4 de la classe Tools/OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase4_Error}
            End Try
        End Sub
#End Region

#Region "TestCase5"
        ''' <summary>
        ''' Rows 9, 15 and 21: for example, level "2" on row 9 raises pilListA_NoChange and
        ''' pilListB_Correct by one each, while level 3 counts only for pilListB_NoChange.
        ''' </summary>
        Private Sub TestCase5(ByVal sLevel As String)
            TraceHelp.DebutTrace(Me.GetType.ToString, "TestCase5")
            Try
                If sLevel = "1" Then
                    pilListA_Correct = pilListA_Correct + 1
                    pilNoList = pilNoList + 1
                End If
                If sLevel = "2" Then
                    pilListA_NoChange = pilListA_NoChange + 1
                    pilListB_Correct = pilListB_Correct + 1
                End If
                If sLevel = "3" Then
                    pilListB_NoChange = pilListB_NoChange + 1
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase5")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase5")
                Throw
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase5")
                Throw New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure TestCase5 de la classe Tools/OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase5_Error}

            End Try
        End Sub
#End Region

#Region "TestCase6"
        ''' <summary>
        ''' Row 22: level 1 counts for ListA_NoChange, ListA_Correct and NoList, level 2 for
        ''' ListB_Correct, and level 3 for ListB_NoChange.
        ''' </summary>
        Private Sub TestCase6(ByVal sLevel As String)
            TraceHelp.DebutTrace(Me.GetType.ToString, "TestCase6")
            Try
                If sLevel = "1" Then
                    pilListA_NoChange = pilListA_NoChange + 1
                    pilListA_Correct = pilListA_Correct + 1
                    pilNoList = pilNoList + 1
                End If
                If sLevel = "2" Then
                    pilListB_Correct = pilListB_Correct + 1
                End If
                If sLevel = "3" Then
                    pilListB_NoChange = pilListB_NoChange + 1
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase6")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase6")
                Throw
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "TestCase6")
                Throw New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure TestCase6 de la classe Tools/OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase6_Error}
            End Try
        End Sub
#End Region

#Region "hasSubtotals"
        ''' <summary>
        ''' True when either NoChange pattern matched every row.
        ''' </summary>
        Public Function hasSubtotals() As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, "hasSubtotals")
            Try
                ' Example: a sheet laid out exactly as the ListB_NoChange pattern drives that
                ' counter to 20, while pilListA_NoChange stops at 12 (row 3 plus the eleven
                ' TestCase4 rows), and the result is True. VB's Or evaluates both comparisons,
                ' which has no side effect here.
                If pilListA_NoChange = 20 Or pilListB_NoChange = 20 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "hasSubtotals")
                    Return True
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "hasSubtotals")
                    Return False
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "hasSubtotals")
                Throw
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "hasSubtotals")

                Throw New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction hasSubtotals de la classe de la classe Tools\OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_hasSubtotals_Error}
            End Try
        End Function
#End Region

#Region "isOutlineDeleted"
        Public Function isOutlineDeleted() As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, "isOutlineDeleted")
            Try
                ' True only when every row from 3 to 22 is at outline level 1.
                If pilNoList = 20 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "isOutlineDeleted")
                    Return True
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "isOutlineDeleted")
                    Return False
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "isOutlineDeleted")
                Throw
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "isOutlineDeleted")
                Throw New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isOutlineDeleted de la classe Tools\OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_isOutlineDeleted_Error}
            End Try
        End Function
#End Region

#Region "isInvalideOutline"
        Public Function isInvalideOutline() As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, "isInvalideOutline")
            Try
                ' True when the rows fit neither Correct pattern; a full match of either one makes
                ' the result False.
                If pilListA_Correct <> 20 And pilListB_Correct <> 20 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "isInvalideOutline")
                    Return True
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "isInvalideOutline")
                    Return False
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "isInvalideOutline")
                Throw
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "isInvalideOutline")
                Throw New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isInvalideOutline de la classe Tools\OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_isInvalideOutline_Error}
            End Try
        End Function
#End Region

#Region "isModifiedOutline"
        ''' <summary>
        ''' Looks only at the ListA_Correct pattern. A sheet laid out as the ListB_Correct pattern
        ''' leaves pilListA_Correct at 12 (row 3 plus the eleven TestCase4 rows), so this returns
        ''' True while isInvalideOutline returns False.
        ''' </summary>
        Public Function isModifiedOutline() As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, "isModifiedOutline")
            Try
                If pilListA_Correct <> 20 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "isModifiedOutline")
                    Return True
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "isModifiedOutline")
                    Return False
                End If
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "isModifiedOutline")
                Throw
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "isModifiedOutline")
                Throw New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isModifiedOutline de la classe Tools\OutlineLevel", ex) With {.ErrorNumber = enuExceptionNumber.OutlineLevel_isModifiedOutline_Error}
            End Try
        End Function
#End Region

    End Class
End Namespace
