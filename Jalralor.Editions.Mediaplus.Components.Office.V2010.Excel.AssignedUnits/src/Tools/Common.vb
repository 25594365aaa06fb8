' Fills a solver dialog's labels from a resource manager, tests Excel ranges for formula or value
' errors, checks a workbook's last print date, adapts separators to the current culture and joins
' URL or file path segments. The methods share no state. The traced methods call DebutTrace on
' entry and FinTrace before each of their returns, so any new return path needs its own FinTrace
' call.
Namespace Tools

    Public Class Common

        Public Sub SetSolverParameters(ByRef solverParam As AccessibleDialog.SolverParameters, ByVal langue As String, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            Dim currentCultureName As String
            solverParam.language = langue

            ' Takes the two-letter language prefix of the UI culture name and uppercases its first
            ' letter, so "fr-FR" becomes "fr" and then "Fr".
            currentCultureName = Left(Globalization.CultureInfo.CurrentUICulture.Name, 2)
            currentCultureName = Left(currentCultureName, 1).ToUpper() & Right(currentCultureName, 1)

            solverParam.BtnOk = resources.GetStringValue("Var_BtnOk_" & solverParam.language)

            ' Only this key is suffixed with the UI culture name; the other labels use the langue
            ' argument stored in solverParam.language.
            solverParam.CheckAction = resources.GetStringValue("Var_CheckAction_" & currentCultureName)
            solverParam.RadioKeepValues = resources.GetStringValue("Var_RadioKeepValues_" & solverParam.language)
            solverParam.TxtCheckOne = resources.GetStringValue("Var_TxtCheck1_" & solverParam.language)
            solverParam.TxtCheckTwo = resources.GetStringValue("Var_TxtCheck2_" & solverParam.language)

        End Sub

        Function isErrorFormula(ByVal oRange As Microsoft.Office.Interop.Excel.Range, ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Boolean
            Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = oRange.Worksheet
            Dim formula As String = ""
            TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            If oRange.HasFormula Then
                ' Replace with start 1 and count 1 strips only the first "=", so "=A1/B1" becomes
                ' "A1/B1", which is then evaluated as the resource-named function applied to
                ' "(A1/B1)".
                formula = Replace(oRange.Formula.ToString(), "=", "", 1, 1)
                ' Evaluate returns a non-Boolean result, such as an Excel error code, when the
                ' wrapped expression cannot be evaluated, and that case falls through to False;
                ' the expression is evaluated a second time to produce the returned value.
                If TypeOf (oSheet.Evaluate(resources.GetStringValue("IsErrorFormula") & "(" & formula & ")")) Is Boolean Then
                    TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                    Return CBool(oSheet.Evaluate(resources.GetStringValue("IsErrorFormula") & "(" & formula & ")"))
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                    Return False
                End If
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return False
            End If

        End Function


        Function isErrorValue(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean
            Dim oValue As String
            TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Try
                ' An integer error code, or any exception while reading the value or converting
                ' it to String, counts as an error value.
                Dim oRaw As Object = oRange.Value()
                If TypeOf oRaw Is Integer Then
                    TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                    Return True
                End If
                ' Under late binding, an empty cell converts to Nothing and returns False, while a
                ' multi-cell range yields a 2D array whose conversion throws, so the method
                ' returns True.
                oValue = oRaw
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return True
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Return False
        End Function

        Function isPrintViewActive(ByVal oWorkbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Try
                Dim builtinProperties As Object
                Dim propertyObject As String

                ' The property collection is read by late-bound reflection. The method returns
                ' True only if both the lookup and reading the value succeed; the value itself is
                ' never inspected.
                builtinProperties = oWorkbook.BuiltinDocumentProperties.GetType.InvokeMember("item", System.Reflection.BindingFlags.GetProperty, Nothing, oWorkbook.BuiltinDocumentProperties, New Object() {"Last Print Date"})
                ' ToString throws when the value is Nothing, which takes the Catch branch and
                ' returns False.
                propertyObject = builtinProperties.GetType.InvokeMember("value", System.Reflection.BindingFlags.GetProperty, Nothing, builtinProperties, New Object() {}).ToString()

            Catch
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return False
            End Try

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Return True
        End Function

        Function convertDecimalSeparator(ByVal sDecimalNumber As String) As String
            Dim sDecimalSeparator As String = ""
            sDecimalSeparator = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            ' Replaces every dot, so "3.5" becomes "3,5" under a comma-decimal culture.
            Return sDecimalNumber.Replace(".", sDecimalSeparator)
        End Function

        Public Function convertListSeparator(ByVal sFormula As String) As String
            Dim sCSVseparator As String = String.Empty
            Dim sDecimalSeparator As String = String.Empty
            TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            sDecimalSeparator = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            sCSVseparator = Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator

            ' When the culture uses "," for both separators, ";" is used instead so argument
            ' separators are not confused with decimal commas.
            If sDecimalSeparator = sCSVseparator AndAlso sDecimalSeparator = "," Then
                sCSVseparator = ";"
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            ' ";" is replaced first. If the target is ",", the second replace changes nothing, so
            ' "SUM(A1;B1)" becomes "SUM(A1,B1)", while under fr-FR "SUM(A1,B1)" becomes
            ' "SUM(A1;B1)".
            Return sFormula.Replace(";", sCSVseparator).Replace(",", sCSVseparator)

        End Function

        Public Function CombineUrl(ByVal sBaseUrl As String, ByVal ParamArray sPaths() As String) As String
            Dim sDirectorySeparator As Char = "/"c

            Dim sUrlTemp As String = sBaseUrl
            Dim oURI As Uri
            Dim sPath As String

            sUrlTemp = sUrlTemp.TrimEnd("/"c)
            sUrlTemp = sUrlTemp.TrimEnd("\"c)

            ' The scheme is read from the untrimmed base URL, and an unparsable base throws
            ' UriFormatException.
            oURI = New Uri(sBaseUrl)
            If oURI.Scheme = System.Uri.UriSchemeFile Then
                sDirectorySeparator = "\"c
            End If

            For Each sPath In sPaths
                sUrlTemp = String.Format("{0}{2}{1}", sUrlTemp, sPath.TrimStart(sDirectorySeparator), sDirectorySeparator)
            Next
            Return sUrlTemp

        End Function

    End Class
End Namespace
