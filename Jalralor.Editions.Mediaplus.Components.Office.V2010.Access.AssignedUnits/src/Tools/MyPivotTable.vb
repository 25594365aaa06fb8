' Reads the pivot table of the Access datasheet that is active when an instance is built, and
' exposes its row, column, data and filter axes: field names, field counts, date grouping, and the
' function and caption of each data total. Every public property starts a chain of private helpers
' that reaches into the late-bound object one step at a time: active data, then the named axis,
' then the fields, fieldsets or totals collection, then one item by index, then one property of
' that item. Each helper reflects on the object passed to it and returns Nothing, -1 or "" when
' the step before gave Nothing or its own call threw. A failure anywhere in the chain therefore
' reaches the caller as one of these sentinels and never as an exception. Each helper also calls
' TraceHelp.DebutTrace when it starts and TraceHelp.FinTrace before it returns.
Namespace Tools
    Public Class MyPivotTable
        ''' <summary>
        ''' The late-bound pivot table object, set only in the constructor and never reassigned.
        ''' Every property reads through it, so a new instance is needed to inspect another
        ''' datasheet.
        ''' </summary>
        Private pioPivotTable As Object

        ''' <summary>
        ''' dataTotalFunction converts the helper's integer into this enum. A failed lookup comes
        ''' back as -1, which is function_Error, and a number with no named member still converts
        ''' and keeps its raw value.
        ''' </summary>
        Public Enum eFunction
            function_Sum = 1
            function_Nb = 2
            function_Min = 3
            function_Max = 4
            function_Average = 5
            function_StandDeviation = 6
            function_Variance = 7
            function_StandDeviationPop = 10
            function_VariancePop = 11

            function_None = 0
            function_Error = -1
        End Enum

        ''' <summary>
        ''' groupByColumnAxis converts the field's "groupon" value into this enum. A failed lookup
        ''' gives -1, which is groupBy_Error.
        ''' </summary>
        Public Enum eGroupBy
            groupBy_Years = 2
            groupBy_Trims = 3
            groupBy_Months = 4
            groupBy_Weeks = 5
            groupBy_Days = 6
            groupBy_Hours = 7
            groupBy_Minutes = 8
            groupBy_Seconds = 9

            groupBy_None = 0
            groupBy_Error = -1
        End Enum
#Region "<-- Assesseurs -->"
        ''' <summary>
        ''' As the Default property, instance(i) returns the name of column-axis field i. The index
        ''' goes unchanged to the collection's "item" call, and the result is "" whenever any step
        ''' in the chain fails.
        ''' </summary>
        Default Public ReadOnly Property columnAxisName(ByVal lIndexField As Integer) As String
            Get
                Return getNameFieldAxisPivotTable(pioPivotTable, "columnaxis", lIndexField)
            End Get
        End Property
        Public ReadOnly Property rowAxisName(ByVal lIndexField As Integer) As String
            Get
                Return getNameFieldAxisPivotTable(pioPivotTable, "rowaxis", lIndexField)
            End Get
        End Property
        Public ReadOnly Property dataAxisName(ByVal lIndexField As Integer) As String
            Get
                Return getNameFieldAxisPivotTable(pioPivotTable, "dataaxis", lIndexField)
            End Get
        End Property
        ''' <summary>
        ''' A result of function_Error can mean either that the total at this index could not be
        ''' reached or that reading its function failed.
        ''' </summary>
        Public ReadOnly Property dataTotalFunction(ByVal lIndexField As Integer) As eFunction
            Get
                Return getFunctionTotalAxisPivotTable(pioPivotTable, "dataaxis", lIndexField)
            End Get
        End Property
        Public ReadOnly Property dataTotalCaption(ByVal lIndexField As Integer) As String
            Get
                Return getCaptionTotalAxisPivotTable(pioPivotTable, "dataaxis", lIndexField)
            End Get
        End Property
        ''' <summary>
        ''' Passes True, so names are read from the filter axis's "fieldsets" collection rather than
        ''' from "fields".
        ''' </summary>
        Public ReadOnly Property filterAxisName(ByVal lIndexField As Integer) As String
            Get
                Return getNameFieldAxisPivotTable(pioPivotTable, "filteraxis", lIndexField, True)
            End Get
        End Property


        ''' <summary>
        ''' The count properties return -1 when the axis or its collection cannot be reached, which
        ''' keeps that case apart from an axis that holds 0 fields.
        ''' </summary>
        Public ReadOnly Property countColumnAxisFields() As Integer
            Get
                Return countFieldsAxisPivotTable(pioPivotTable, "columnaxis")
            End Get
        End Property
        Public ReadOnly Property countRowAxisFields() As Integer
            Get
                Return countFieldsAxisPivotTable(pioPivotTable, "rowaxis")
            End Get
        End Property
        Public ReadOnly Property countDataAxisFields() As Integer
            Get
                Return countFieldsAxisPivotTable(pioPivotTable, "dataaxis")
            End Get
        End Property
        Public ReadOnly Property countFilterAxisFields() As Integer
            Get
                ' Counts fieldsets to match filterAxisName, so valid indexes for that property
                ' follow this count.
                Return countFieldsAxisPivotTable(pioPivotTable, "filteraxis", True)
            End Get
        End Property
        ''' <summary>
        ''' Counts the data axis's "totals" collection, not its "fields". The result can differ from
        ''' countDataAxisFields and is the one that goes with dataTotalFunction and
        ''' dataTotalCaption.
        ''' </summary>
        Public ReadOnly Property countDataTotalsFields() As Integer
            Get
                Return countTotalsFieldsPivotTable(pioPivotTable, "dataaxis")
            End Get
        End Property


        ''' <summary>
        ''' Grouping is exposed only for the column axis, and only through the "fields" collection.
        ''' </summary>
        Public ReadOnly Property groupByColumnAxis(ByVal lIndexField As Integer) As eGroupBy
            Get
                Return getGroupFieldAxisPivotTable(pioPivotTable, "columnaxis", lIndexField)
            End Get
        End Property
#End Region

        '<-- Elements de base
        Private Function getPivotData(ByVal oPivotTable As Object) As Object
            ' Reads "activedata" by name through InvokeMember with GetProperty. Any exception,
            ' including a member that is missing on a null target, is turned into Nothing.
            TraceHelp.DebutTrace(Me.GetType.ToString, "getPivotData")
            Try
                TraceHelp.FinTrace(Me.GetType.ToString, "getPivotData")
                ' This reads oPivotTable, the pivot table captured in the constructor, so each
                ' result reflects that table whatever datasheet is active at that moment.
                Return oPivotTable.GetType().InvokeMember("activedata", System.Reflection.BindingFlags.GetProperty, Nothing, oPivotTable, New Object() {})
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "getPivotData")
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' sNameAxis is used directly as the property name on the active data object, such as
        ''' "rowaxis" or "dataaxis". An unknown name makes InvokeMember throw, and the Catch returns
        ''' Nothing.
        ''' </summary>
        Private Function getAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String) As Object
            ' The lookup down the chain runs first, outside this helper's trace bracket and try
            ' block. Exceptions from it are already caught inside getPivotData.
            Dim objActiveData As Object = getPivotData(oPivotTable)

            TraceHelp.DebutTrace(Me.GetType.ToString, "getAxisPivotTable")
            Try
                ' A Nothing active data object is passed along as Nothing instead of being
                ' dereferenced, so callers further up only need to test for Nothing.
                If Not objActiveData Is Nothing Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "getAxisPivotTable")
                    Return objActiveData.GetType().InvokeMember(sNameAxis, System.Reflection.BindingFlags.GetProperty, Nothing, objActiveData, New Object() {})
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "getAxisPivotTable")
                    Return Nothing
                End If
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "getAxisPivotTable")
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' bFieldSet chooses between the axis's "fields" collection (False, the default) and its
        ''' "fieldsets" collection (True). Only the filter-axis properties pass True.
        ''' </summary>
        Private Function getFieldsAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, Optional ByVal bFieldSet As Boolean = False) As Object
            Dim objAxis As Object = getAxisPivotTable(oPivotTable, sNameAxis)

            TraceHelp.DebutTrace(Me.GetType.ToString, "getFieldsAxisPivotTable")
            Try
                If Not objAxis Is Nothing Then
                    If bFieldSet = False Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "getFieldsAxisPivotTable")
                        Return objAxis.GetType().InvokeMember("fields", System.Reflection.BindingFlags.GetProperty, Nothing, objAxis, New Object() {})
                    Else
                        TraceHelp.FinTrace(Me.GetType.ToString, "getFieldsAxisPivotTable")
                        Return objAxis.GetType().InvokeMember("fieldsets", System.Reflection.BindingFlags.GetProperty, Nothing, objAxis, New Object() {})
                    End If
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "getFieldsAxisPivotTable")
                    Return Nothing
                End If
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "getFieldsAxisPivotTable")
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Same pattern as getFieldsAxisPivotTable, but it reads the axis's "totals" collection.
        ''' </summary>
        Private Function getTotalsAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String) As Object
            Dim objAxis As Object = getAxisPivotTable(oPivotTable, sNameAxis)

            TraceHelp.DebutTrace(Me.GetType.ToString, "getTotalsAxisPivotTable")
            Try
                If Not objAxis Is Nothing Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "getTotalsAxisPivotTable")
                    Return objAxis.GetType().InvokeMember("totals", System.Reflection.BindingFlags.GetProperty, Nothing, objAxis, New Object() {})
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "getTotalsAxisPivotTable")
                    Return Nothing
                End If
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "getTotalsAxisPivotTable")
                Return Nothing
            End Try
        End Function


        'X-> Fonctions intermédiaires
        Private Function countFieldsAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, Optional ByVal bFieldSet As Boolean = False) As Integer
            ' Gets the collection first. Its "count" property is then read by reflection.
            Dim objFields As Object = getFieldsAxisPivotTable(oPivotTable, sNameAxis, bFieldSet)

            TraceHelp.DebutTrace(Me.GetType.ToString, "countFieldsAxisPivotTable")
            Try
                If Not objFields Is Nothing Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "countFieldsAxisPivotTable")
                    ' The count is passed through ToString before CInt, so any numeric type that
                    ' is returned converts. For example, a count of 3 becomes "3" and then 3.
                    Return CInt(objFields.GetType().InvokeMember("count", System.Reflection.BindingFlags.GetProperty, Nothing, objFields, New Object() {}).ToString())
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "countFieldsAxisPivotTable")
                    Return -1
                End If
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "countFieldsAxisPivotTable")
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Counts the totals collection the same way and uses the same -1 sentinel for Nothing or
        ''' failure.
        ''' </summary>
        Private Function countTotalsFieldsPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String) As Integer
            Dim objFields As Object = getTotalsAxisPivotTable(oPivotTable, sNameAxis)

            TraceHelp.DebutTrace(Me.GetType.ToString, "countTotalsFieldsPivotTable")
            Try
                If Not objFields Is Nothing Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "countTotalsFieldsPivotTable")
                    Return CInt(objFields.GetType().InvokeMember("count", System.Reflection.BindingFlags.GetProperty, Nothing, objFields, New Object() {}).ToString())
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "countTotalsFieldsPivotTable")
                    Return -1
                End If
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "countTotalsFieldsPivotTable")
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' The index is passed as the single argument of the collection's "item" property. An index
        ''' the collection rejects makes the call throw, and the result is Nothing.
        ''' </summary>
        Private Function getFieldAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, ByVal lIndexfield As Integer, Optional ByVal bFieldSet As Boolean = False) As Object
            Dim objFields = getFieldsAxisPivotTable(oPivotTable, sNameAxis, bFieldSet)

            TraceHelp.DebutTrace(Me.GetType.ToString, "getFieldAxisPivotTable")
            Try
                If Not objFields Is Nothing Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "getFieldAxisPivotTable")
                    ' No range check is done here. Callers can compare the index with the matching
                    ' count property first, which accepts whatever indexing base the collection
                    ' uses.
                    Return objFields.GetType().InvokeMember("item", System.Reflection.BindingFlags.GetProperty, Nothing, objFields, New Object() {lIndexfield})
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "getFieldAxisPivotTable")
                    Return Nothing
                End If
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "getFieldAxisPivotTable")
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Same lookup as getFieldAxisPivotTable, but over the totals collection. The index is
        ''' therefore checked against countDataTotalsFields, not against the field count.
        ''' </summary>
        Private Function getTotalAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, ByVal lIndexfield As Integer) As Object
            Dim objFields = getTotalsAxisPivotTable(oPivotTable, sNameAxis)

            TraceHelp.DebutTrace(Me.GetType.ToString, "getTotalAxisPivotTable")
            Try
                If Not objFields Is Nothing Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "getTotalAxisPivotTable")
                    Return objFields.GetType().InvokeMember("item", System.Reflection.BindingFlags.GetProperty, Nothing, objFields, New Object() {lIndexfield})
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "getTotalAxisPivotTable")
                    Return Nothing
                End If
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "getTotalAxisPivotTable")
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns the item's "name" as text, or "" if the field could not be fetched or the read
        ''' threw. An empty name can therefore also mean failure.
        ''' </summary>
        Private Function getNameFieldAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, ByVal lIndexfield As Integer, Optional ByVal bFieldSet As Boolean = False) As String
            Dim objField As Object = getFieldAxisPivotTable(oPivotTable, sNameAxis, lIndexfield, bFieldSet)

            TraceHelp.DebutTrace(Me.GetType.ToString, "getNameFieldAxisPivotTable")
            Try
                If Not objField Is Nothing Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "getNameFieldAxisPivotTable")
                    Return objField.GetType().InvokeMember("name", System.Reflection.BindingFlags.GetProperty, Nothing, objField, New Object() {}).ToString()
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "getNameFieldAxisPivotTable")
                    Return ""
                End If
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "getNameFieldAxisPivotTable")
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Returns a plain Integer that groupByColumnAxis turns into eGroupBy. For example, a
        ''' "groupon" value of 4 gives groupBy_Months, and a failure gives -1, which is
        ''' groupBy_Error.
        ''' </summary>
        Private Function getGroupFieldAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, ByVal lIndexfield As Integer, Optional ByVal bFieldSet As Boolean = False) As Integer
            Dim objField As Object = getFieldAxisPivotTable(oPivotTable, sNameAxis, lIndexfield, bFieldSet)

            TraceHelp.DebutTrace(Me.GetType.ToString, "getGroupFieldAxisPivotTable")
            Try
                If Not objField Is Nothing Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "getGroupFieldAxisPivotTable")
                    ' The value passes through ToString before CInt. A non-numeric value would
                    ' throw and end in the -1 of the Catch.
                    Return CInt(objField.GetType().InvokeMember("groupon", System.Reflection.BindingFlags.GetProperty, Nothing, objField, New Object() {}).ToString())
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "getGroupFieldAxisPivotTable")
                    Return -1
                End If
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "getGroupFieldAxisPivotTable")
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Takes the item from the totals collection, not from the fields, and returns its
        ''' "function" value as an Integer, or -1 on failure.
        ''' </summary>
        Private Function getFunctionTotalAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, ByVal lIndexfield As Integer) As Integer
            Dim objField As Object = getTotalAxisPivotTable(oPivotTable, sNameAxis, lIndexfield)

            TraceHelp.DebutTrace(Me.GetType.ToString, "getFunctionTotalAxisPivotTable")
            Try
                If Not objField Is Nothing Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "getFunctionTotalAxisPivotTable")
                    ' CInt is applied directly here, not through ToString. A value of 1 becomes
                    ' function_Sum, and a value of 5 becomes function_Average.
                    Return CInt(objField.GetType().InvokeMember("function", System.Reflection.BindingFlags.GetProperty, Nothing, objField, New Object() {}))
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "getFunctionTotalAxisPivotTable")
                    Return -1
                End If
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "getFunctionTotalAxisPivotTable")
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Reads the total's "caption" as text. Like the name helper, it returns "" both for a
        ''' missing total and for a failed read.
        ''' </summary>
        Private Function getCaptionTotalAxisPivotTable(ByVal oPivotTable As Object, ByVal sNameAxis As String, ByVal lIndexfield As Integer) As String
            Dim objField As Object = getTotalAxisPivotTable(oPivotTable, sNameAxis, lIndexfield)

            TraceHelp.DebutTrace(Me.GetType.ToString, "getCaptionTotalAxisPivotTable")
            Try
                If Not objField Is Nothing Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "getCaptionTotalAxisPivotTable")
                    Return objField.GetType().InvokeMember("caption", System.Reflection.BindingFlags.GetProperty, Nothing, objField, New Object() {}).ToString()
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "getCaptionTotalAxisPivotTable")
                    Return ""
                End If
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "getCaptionTotalAxisPivotTable")
                Return ""
            End Try
        End Function
#Region "Constructeurs"

        ''' <summary>
        ''' Casts the component's application to the Access _Application interface and reads
        ''' Screen.ActiveDatasheet.PivotTable early-bound. This code has no Try block, so unlike in
        ''' the helpers, a failure here reaches the caller of New.
        ''' </summary>
        Public Sub New()
            Me.pioPivotTable = CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Access._Application).Screen.ActiveDatasheet.PivotTable
        End Sub

#End Region

    End Class
End Namespace
