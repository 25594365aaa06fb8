Imports System.Runtime.InteropServices.Marshal
Imports Jalralor.Editions.Common.Exceptions

Namespace Tools

    ''' <summary>
    ''' Classe permettant de manipuler les requetes access
    ''' </summary>
    ''' <remarks></remarks>
    Public Class MyQuery

        'Index ordanacement des ClauseName
        Private Enum eSQLClauseName
            ''' <summary>
            ''' The names become SQL keywords once "_" is dropped or replaced ("Group_By" is
            ''' searched as "group by", "Select_" as "select"). getIndexSQLClauseList scans them in
            ''' declaration order, so this order must follow the order of clauses in a query.
            ''' Renaming or reordering a member changes what is parsed.
            ''' </summary>
            [Select_] = 0
            From
            [Where]
            [Group_By]
            Having
            Order_By
            Pivot
        End Enum
        'Index ordannancement des Critéria
        Private Enum eSQLCriteria
            [e_AND] = 0
            [e_OR]
        End Enum
        'INDEX ordonnancement des Operator
        Private Enum eSQLOperator
            [e_NOT] = 0
            [e_LIKE]
            [e_IN]
            [e_BETWEEN]
        End Enum

        ''' <summary>
        ''' Retourne les champs entreprenant une requete access
        ''' </summary>
        ''' <param name="oQuery">Contient la requete access utilise</param>
        ''' <remarks></remarks>
        Public Function getFields(oQuery As Microsoft.Office.Interop.Access.Dao.QueryDef) As List(Of String)
            Dim tListFields As New List(Of String)
            Dim tListFieldsSql As New List(Of String)
            Dim sSelectSQL As String
            Dim sSelect, sfield As String

            TraceHelp.DebutTrace(Me.GetType.ToString, "getFields")

            'Dans le cas ou la requete ne contient pas de select (exemple: les requete qui ont pour sql: 'SELECT *....)
            'Il nous faut recupère ce champs à l'intériume de la séléction en créant une requeter à ce niveau.
            If oQuery.Fields.Count = 0 Then
                'Pour la cloture select du sql
                sSelectSQL = getSQLClauseString(formatSQLString(oQuery.SQL, False, False), MyQuery.eSQLClauseName.Select_)
                ' The SELECT clause ends where FROM begins. Example: "SELECT a, b AS x FROM t"
                ' gives "a, b as x" and then {"a", "x"}. Names from this branch are lower-case
                ' while DAO field names keep their case; findField copes by comparing in lower
                ' case.
                sSelect = sSelectSQL.ToLower.Replace("select ", "").Replace("distinctrow ", "").Trim()
                tListFieldsSql.AddRange(sSelect.Split(","c))

                For Each sfield In tListFieldsSql
                    If sfield.ToLower.Contains(" as ") Then
                        tListFields.Add(sfield.Substring(sfield.IndexOf(" as ") + 4))
                    Else
                        tListFields.Add(sfield.Trim)
                    End If
                Next

                Return tListFields
            End If

            For Each oField As Microsoft.Office.Interop.Access.Dao.Field In oQuery.Fields
                tListFields.Add(oField.Name)
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "getFields")

            Return tListFields

        End Function

        ''' <summary>
        ''' Retourne si le nom du champs existe dans la liste des champs soumis
        ''' </summary>
        ''' <param name="tListSQLFields">Contient la liste des champs soumis</param>
        ''' <param name="sFieldName">Contient le nom du champs a rechercher</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function findField(ByVal tListSQLFields As System.Collections.Generic.List(Of String), ByVal sFieldName As String) As Boolean

            ' Both sides are lower-cased, so the match ignores case but not surrounding spaces.
            Dim tListFields As List(Of String) = tListSQLFields.ConvertAll(Of String)(New Converter(Of String, String)(AddressOf toLower))

            'MediaplusV9
            If tListFields.Contains(sFieldName.ToLower) Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Retourne si le nom du champs existe dans la liste des champs de la query
        ''' </summary>
        ''' <param name="oquery">Contient la requete access a analyser</param>
        ''' <param name="sFieldName">Contient le nom du champs à rechercher</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function findField(oquery As Microsoft.Office.Interop.Access.Dao.QueryDef, sFieldName As String) As Boolean
            Return findField(getFields(oquery), sFieldName)
        End Function

        ''' <summary>
        ''' Compare une liste de champs par rapport à une liste de champs de reference
        ''' </summary>
        ''' <param name="tListFields">Contient les champs à rechercher</param>
        ''' <param name="tListCompare">Contient les champs de comparaison</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function compareFieldsList(tListFields As List(Of String), tListCompare As List(Of String)) As String
            For Each sField In tListCompare
                ' Returns the first reference field absent from tListFields, or "" when all are
                ' present or tListCompare is empty.
                If Not (findField(tListFields, sField)) Then
                    Return sField
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Retourne la liste des tables d'un sql de requete
        ''' Formate la requete avec inner join
        ''' </summary>
        ''' <param name="oQuery">Contient la requete access a analyser</param>
        ''' <returns>Liste des tables</returns>
        ''' <remarks></remarks>
        Public Function getTables(oQuery As Microsoft.Office.Interop.Access.Dao.QueryDef) As List(Of String)
            Dim tListTable As New List(Of String)
            Dim sFromOnSQL As String = getSQLClauseString(formatSQLString(oQuery.SQL, False, False), MyQuery.eSQLClauseName.From)
            Dim sTemp As String
            Dim tListSqlTable As List(Of String)

            TraceHelp.DebutTrace(Me.GetType.ToString, "getTables")

            If sFromOnSQL = "" Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getTables")
                Return tListTable
            End If

            ' Example: "FROM t1 INNER JOIN t2 ON t1.id = t2.id" becomes "t1,t2,t1.id t2.id". The
            ' loop below drops pieces containing a dot, leaving t1 and t2, so the join condition
            ' disappears because its names are qualified.
            sTemp = sFromOnSQL.ToLower.Replace("from ", "").Replace(" inner join ", ",").Replace("left join ", ",").Replace(" right join ", ",").Replace(" on ", ",").Replace("= ", "")

            tListSqlTable = New List(Of String)
            tListSqlTable.AddRange(sTemp.Split(","c))

            For Each sTable As String In tListSqlTable
                If Not sTable.Contains(".") And sTable <> "" Then
                    If Not tListTable.Contains(sTable) Then
                        tListTable.Add(sTable.Trim)
                    End If
                End If
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "getTables")

            Return tListTable

        End Function

        ''' <summary>
        ''' Retourne la liste des tris de la requete avec son sens d'ordonnacement
        ''' </summary>
        ''' <param name="oQuery">Contient la requete access a analyser</param>
        ''' <returns>Liste des tris: retourne un tableaux [index 0: Nom du champ; 1: sens du tri]</returns>
        ''' <remarks></remarks>
        Public Function getSorts(oQuery As Microsoft.Office.Interop.Access.Dao.QueryDef) As List(Of String())
            Dim tListSorts As New List(Of String())
            Dim sSortSQL As String = getSQLClauseString(formatSQLString(oQuery.SQL, False, False), MyQuery.eSQLClauseName.Order_By)
            ' With no ORDER BY the clause is "", and Split returns one empty item, so the result
            ' holds {"", "asc"}; check hasSort first. Example: "ORDER BY a, b DESC" gives {"a",
            ' "asc"} and {" b", "desc"}.
            Dim sTemp As String = sSortSQL.ToLower.Replace("order by ", "").Trim
            Dim tListSqlSorts As New List(Of String)
            TraceHelp.DebutTrace(Me.GetType.ToString, "getSorts")

            tListSqlSorts.AddRange(sTemp.Split(","c))

            For Each sTemp In tListSqlSorts
                If sTemp.Contains(" desc") Then
                    tListSorts.Add(New String() {sTemp.Replace(" desc", ""), "desc"})
                Else
                    tListSorts.Add(New String() {sTemp, "asc"})
                End If
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "getSorts")
            Return tListSorts

        End Function

        ''' <summary>
        ''' Retourne la liste des groups d'une requete 
        ''' </summary>
        ''' <param name="oquery">Contient la requete access a analyser</param>
        ''' <returns>Liste des group des sql</returns>
        ''' <remarks></remarks>
        Public Function getGroups(oquery As Microsoft.Office.Interop.Access.Dao.QueryDef) As List(Of String)
            Dim tListGroups As New List(Of String)
            Dim tListSQLGroup As List(Of String)
            Dim sGroupSQL As String = getSQLClauseString(formatSQLString(oquery.SQL, False, False), MyQuery.eSQLClauseName.Group_By)
            ' With no GROUP BY the result holds a single empty string; check hasGroup first.
            Dim sTemp As String = sGroupSQL.ToLower.Replace("group by ", "").Trim
            Dim tListSQLGroups As New List(Of String)

            TraceHelp.DebutTrace(Me.GetType.ToString, "getGroups")

            tListSQLGroups.AddRange(sTemp.Split(","c))

            tListSQLGroup = New List(Of String)

            For Each sTemp In tListSQLGroups
                tListSQLGroup.Add(sTemp.Trim)
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "getGroups")

            Return tListSQLGroup

        End Function

        ''' <summary>
        ''' Retourne la condition having d'une requete
        ''' </summary>
        ''' <param name="oquery">Contient la requete access a analyser</param>
        ''' <param name="bWithBracket">Contient si la condition sera formatté avec crocher des champs: par exemple: '[colone]'</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getHavings(oquery As Microsoft.Office.Interop.Access.Dao.QueryDef, Optional bWithBracket As Boolean = False) As String
            TraceHelp.DebutTrace(Me.GetType.ToString, "getHavings")

            If hasHaving(oquery) = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getHavings")
                Return ""
            End If

            Dim sHavingSQL As String = getSQLClauseString(formatSQLString(oquery.SQL, False, bWithBracket), MyQuery.eSQLClauseName.Having)

            TraceHelp.FinTrace(Me.GetType.ToString, "getHavings")
            ' The result is lower-cased with the HAVING keyword removed. With bWithBracket the [ ]
            ' around names are kept.
            Return sHavingSQL.ToLower.Replace("having ", "").Trim

        End Function

        ''' <summary>
        ''' Retourne la condition where d'une requete
        ''' </summary>
        ''' <param name="oquery">Contient la requete access à analyser</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getSQLCondition(oquery As Microsoft.Office.Interop.Access.Dao.QueryDef) As String
            TraceHelp.DebutTrace(Me.GetType.ToString, "getSQLCondition")

            If hasCondition(oquery) = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getSQLCondition")
                Return ""
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "getSQLCondition")
            ' Parentheses are kept (True) so getSQLConditionString can skip clauses inside
            ' sub-queries. The result starts with the WHERE keyword, which getCriteriasInCondition
            ' expects.
            Return getSQLConditionString(formatSQLString(oquery.SQL, True, False))

        End Function

        ''' <summary>
        ''' Retourne si une requete access a une condition
        ''' </summary>
        ''' <param name="oquery">Contient la requete access a analyser</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function hasCondition(oquery As Microsoft.Office.Interop.Access.Dao.QueryDef) As Boolean
            ' Keywords are matched with a space on each side, which relies on formatSQLString
            ' having turned line breaks into spaces.
            If formatSQLString(oquery.SQL, False, False).ToLower.Contains(" where ") Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Retourne si une requete access a un tri
        ''' </summary>
        ''' <param name="oquery">Contient la requete access a analyser</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function hasSort(oquery As Microsoft.Office.Interop.Access.Dao.QueryDef) As Boolean
            If formatSQLString(oquery.SQL, False, False).ToLower.Contains(" order by ") Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Retourn si une requete access a un group
        ''' </summary>
        ''' <param name="oquery">Contient la requete access a analyser</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function hasGroup(oquery As Microsoft.Office.Interop.Access.Dao.QueryDef) As Boolean
            If formatSQLString(oquery.SQL, False, False).ToLower.Contains(" group by ") Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Retourne si une requete access a une condition having
        ''' </summary>
        ''' <param name="oquery">Contient la requete access a analyser</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function hasHaving(oquery As Microsoft.Office.Interop.Access.Dao.QueryDef) As Boolean
            If formatSQLString(oquery.SQL, False, False).ToLower.Contains(" having ") Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Retourne si la condition string contient un opérateur
        ''' </summary>
        ''' <param name="sSQLConditionString">Contient la condition à analyser</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function hasOperatorInCondition(sSQLConditionString As String) As Boolean

            For Each Str As String In [Enum].GetNames(GetType(MyQuery.eSQLOperator))
                ' With parentheses removed, "x IN (1, 2)" contains " in " and counts as an
                ' operator. Plain comparisons such as "=" or "<" are not counted.
                If formatSQLString(sSQLConditionString, False, False).ToLower.Contains(" " & Str.ToLower.Replace("e_", "") & " ") Then
                    Return True
                End If
            Next

            Return False

        End Function

        ''' <summary>
        ''' Retourne la liste des conditions
        ''' </summary>
        ''' <param name="sSQLCriteriaString">Contient la condition à analyser</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getCriteriasInCondition(sSQLCriteriaString As String) As List(Of String())
            Dim tListOpeCriteria As New List(Of Object())
            Dim sCriteria As String = ""
            Dim iIndexPrevious As Integer = 0
            Dim iIndex As Integer = 0
            Dim tListOfCriteria As List(Of String())

            TraceHelp.DebutTrace(Me.GetType.ToString, "getCriteriasInCondition")

            sCriteria = sSQLCriteriaString

            ' AND and OR are collected in separate passes, and the sort below puts them back in
            ' text order. Each entry holds the position just before the connector, the text before
            ' it, and the connector without its "e_" prefix.
            For Each sCriteriaOperator As String In [Enum].GetNames(GetType(MyQuery.eSQLCriteria))

                sCriteria = sSQLCriteriaString
                iIndexPrevious = 0
                While sCriteria.ToLower.IndexOf(" " & sCriteriaOperator.ToLower.Replace("e_", "") & " ") <> -1
                    sCriteria = sCriteria.Substring(sCriteria.ToLower.IndexOf(" " & sCriteriaOperator.ToLower.Replace("e_", "") & " "))
                    iIndex = sSQLCriteriaString.ToLower.IndexOf(sCriteria.ToLower) - 1
                    tListOpeCriteria.Add(New Object() {sSQLCriteriaString.ToLower.IndexOf(sCriteria.ToLower) - 1, sSQLCriteriaString.Substring(iIndexPrevious, iIndex - iIndexPrevious + 1), sCriteriaOperator.Replace("e_", "")})
                    iIndexPrevious = iIndex
                    sCriteria = sCriteria.Substring(sCriteria.ToLower.IndexOf(" " & sCriteriaOperator.ToLower.Replace("e_", "") & " ") + sCriteriaOperator.Replace("e_", "").Length + 2)
                End While

            Next

            If tListOpeCriteria.Count > 0 Then
                ' This closing entry, placed at the string length, carries the text after the last
                ' connector and has no connector of its own. Without any AND or OR nothing is
                ' added, and the result is an empty list.
                tListOpeCriteria.Add(New Object() {sSQLCriteriaString.Length, sCriteria, ""})
            End If

            tListOpeCriteria.Sort(New sortByIndex)

            ' Each text runs from the end of the previous connector up to the position of its entry.
            iIndexPrevious = 0
            For Each oOpeCriteria As Object() In tListOpeCriteria
                iIndex = Math.Min(CInt(oOpeCriteria(0)), sSQLCriteriaString.Length - 1)
                oOpeCriteria(1) = sSQLCriteriaString.Substring(iIndexPrevious, iIndex - iIndexPrevious + 1)
                iIndexPrevious = iIndex + oOpeCriteria(2).ToString.Length + 3
            Next

            tListOfCriteria = New List(Of String())

            ' Each criterion is paired with the connector that precedes it. Example: "WHERE a = 1
            ' AND b = 2" gives {"WHERE", "a = 1"} and {"AND", "b = 2"}.
            For i = 0 To tListOpeCriteria.Count - 1
                If i = 0 Then
                    ' Substring(6) removes "WHERE ", so the input must begin with that keyword and
                    ' a space, as returned by getSQLCondition.
                    tListOfCriteria.Add(New String() {"WHERE", tListOpeCriteria(i)(1).ToString.Trim.Substring(6)})
                Else
                    tListOfCriteria.Add(New String() {tListOpeCriteria(i - 1)(2).ToString.Trim, tListOpeCriteria(i)(1).ToString.Trim})
                End If
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "getCriteriasInCondition")

            Return tListOfCriteria

        End Function

        ''' <summary>
        ''' Retourne le nombre de criteria d'une condition
        ''' </summary>
        ''' <param name="sSQLCriteriaString">Contient la condition à analyser</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function countCriterias(sSQLCriteriaString As String) As Integer
            Dim tListCriterias As List(Of String()) = getCriteriasInCondition(sSQLCriteriaString)
            Dim lCount As Long = tListCriterias.Count

            ' The result is the number of connectors. One criterion with no AND or OR gives 0, and
            ' "WHERE a = 1 AND b = 2" gives 1.
            If lCount = 0 Then
                Return 0
            End If

            Return CInt((lCount - 1))

        End Function

        ''' <summary>
        ''' Formate une requete access avec les paramètres standarts écrit en dure
        ''' </summary>
        ''' <param name="sSQLString">Contient une requete sql à formaliser</param>
        ''' <param name="bWithParenthese">Param Optionele pour determiner si le formatage contiendra ou non les parenthete</param>
        ''' <param name="bWithBracket">Param Optionele pour determiner si le formatage contiendra ou non les crochet</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function formatSQLString(sSQLString As String, Optional bWithParenthese As Boolean = False, Optional bWithBracket As Boolean = False) As String
            ' "!" becomes "." so Access bang references read as dotted names. CRLF is replaced
            ' before a lone CR or LF, so a Windows line break yields one space, not two. The
            ' keyword searches elsewhere need spaces around keywords, which line breaks would
            ' otherwise hide.
            Dim sTemp As String = sSQLString.Replace("!", ".").Replace(";", "").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace("'", """")

            TraceHelp.DebutTrace(Me.GetType.ToString, "formatSQLString")

            If bWithParenthese = False Then
                ' Removing parentheses lets "x IN (1, 2)" match " in " and flattens joins nested
                ' in parentheses.
                sTemp = sTemp.Replace("(", "").Replace(")", "")
            End If

            If bWithBracket = False Then
                sTemp = sTemp.Replace("[", "").Replace("]", "")
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "formatSQLString")

            Return sTemp
        End Function
        ''' <summary>
        ''' Retourne le nom du champ en minuscules
        ''' </summary>
        ''' <param name="sFieldName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function toLower(ByVal sFieldName As String) As String
            Return sFieldName.ToLower
        End Function

        ''' <summary>
        ''' Retourne le type de clause passé en argument
        ''' </summary>
        ''' <param name="sSqlString">Contient la requete sql</param>
        ''' <param name="pieClausetype">Contient la type de clause recherché à retirer pour la requete</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function getSQLClauseString(sSqlString As String, pieClausetype As MyQuery.eSQLClauseName) As String
            Dim iIndexSelectOnSQL, iIndexNextClause As Integer
            Dim oListIndex As List(Of Object())

            TraceHelp.DebutTrace(Me.GetType.ToString, "getSQLClauseString")

            'Recupere l'index de la clause
            If pieClausetype = MyQuery.eSQLClauseName.Select_ Then
                iIndexSelectOnSQL = sSqlString.ToLower.IndexOf(([Enum].GetName(GetType(MyQuery.eSQLClauseName), pieClausetype)).Replace("_", "").ToLower & " ")
            Else
                iIndexSelectOnSQL = sSqlString.ToLower.IndexOf(" " & System.Enum.GetName(GetType(MyQuery.eSQLClauseName), pieClausetype).Replace("_", " ").ToLower & " ")
            End If

            If iIndexSelectOnSQL = -1 Then
                Return ""
            End If

            ' Only SELECT opens the text with no space before it, so it is looked up in the mode
            ' that matches keywords without a leading space.
            If pieClausetype = MyQuery.eSQLClauseName.Select_ Then
                oListIndex = getIndexSQLClauseList(sSqlString, True)
            Else
                oListIndex = getIndexSQLClauseList(sSqlString, False)
            End If


            For iIndex As Integer = 0 To oListIndex.Count - 1
                If oListIndex(iIndex)(1).ToString = [Enum].GetName(GetType(MyQuery.eSQLClauseName), pieClausetype) Then
                    ' The last clause in the text runs to its end.
                    If iIndex = oListIndex.Count - 1 Then
                        iIndexNextClause = sSqlString.Length
                        Exit For
                    Else
                        iIndexNextClause = CInt((oListIndex(iIndex + 1)(0)))
                        Exit For
                    End If

                End If
            Next

            If iIndexNextClause - iIndexSelectOnSQL < 0 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getSQLClauseString")

                Return ""
            End If

            If iIndexNextClause - iIndexSelectOnSQL > sSqlString.Length Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getSQLClauseString")

                Return ""
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "getSQLClauseString")

            Return sSqlString.Substring(iIndexSelectOnSQL, iIndexNextClause - iIndexSelectOnSQL)

        End Function

        ''' <summary>
        ''' Retourne la condition where d'une requete
        ''' </summary>
        ''' <param name="sSqlString">Contient la requete sql à analyser</param>
        ''' <returns>Condition where en string</returns>
        ''' <remarks></remarks>
        Private Function getSQLConditionString(sSqlString As String) As String
            Dim iIndexWhereOnSQL, iIndexNextClause As Integer
            Dim oListIndex As List(Of Object())

            TraceHelp.DebutTrace(Me.GetType.ToString, "getSQLConditionString")

            iIndexWhereOnSQL = sSqlString.ToLower.IndexOf(" where ")

            If iIndexWhereOnSQL = -1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getSQLConditionString")
                Return ""
            End If

            ' 7 is the length of " where ". Positions in oListIndex are relative to the text after
            ' it.
            oListIndex = getIndexSQLClauseList(sSqlString.Substring(iIndexWhereOnSQL + 7), False)

            For iIndex As Integer = 0 To oListIndex.Count - 1
                If CInt(oListIndex(iIndex)(0)) <> -1 Then
                    ' A keyword that follows more "(" than ")" sits inside a sub-query, so it does
                    ' not end the condition. This is why getSQLCondition keeps parentheses when
                    ' formatting.
                    If Not clauseInCriteria(sSqlString.Substring(iIndexWhereOnSQL + 7, CInt(oListIndex(iIndex)(0)))) Then
                        iIndexNextClause = CInt(oListIndex(iIndex)(0))
                        Exit For
                    End If
                End If
            Next

            ' Zero means no closing clause was found, so the condition runs to the end. Starting
            ' at +1 drops the leading space, so the result begins with "where".
            If iIndexNextClause = 0 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getSQLConditionString")

                Return sSqlString.Substring(iIndexWhereOnSQL + 1).Trim
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "getSQLConditionString")

                ' The length covers the seven characters of " where " plus the condition up to the
                ' next keyword. Example: "select a from t where x = 1 order by a" gives "where x =
                ' 1".
                Return sSqlString.Substring(iIndexWhereOnSQL, iIndexNextClause + 7).Trim
            End If

        End Function

        ''' <summary>
        ''' Retourne si la requete contient un parenthese ouvante et non fermente
        ''' </summary>
        ''' <param name="sSqlString">Contient la chaine sql à analyser</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function clauseInCriteria(sSqlString As String) As Boolean
            Dim iCountParentheseOuv As Integer = 0, iCountParentheseFerm As Integer = 0

            TraceHelp.DebutTrace(Me.GetType.ToString, "clauseInCriteria")

            For i As Integer = 0 To sSqlString.Length - 1
                If sSqlString.Substring(i, 1) = "(" Then
                    iCountParentheseOuv += 1
                End If
                If sSqlString.Substring(i, 1) = ")" Then
                    iCountParentheseFerm += 1
                End If
            Next

            ' True when the text ends inside an open parenthesis, that is, with more "(" than ")".
            If iCountParentheseOuv > iCountParentheseFerm Then
                TraceHelp.FinTrace(Me.GetType.ToString, "clauseInCriteria")
                Return True
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "clauseInCriteria")
            Return False

        End Function

        ''' <summary>
        ''' Retourne une liste d'index trier pour la chaine sql soumis
        ''' </summary>
        ''' <param name="sSqlString">Contient la requete sql à analyser: [sSqlString].SQL</param>
        ''' <param name="beClauseSelect">Contient si la requete soumis contient une clause de type SELCT</param>
        ''' <returns>Index en Integer et le nom de la clause en String</returns>
        ''' <remarks></remarks>
        Private Function getIndexSQLClauseList(sSqlString As String, Optional beClauseSelect As Boolean = False) As List(Of Object())
            Dim tListIndex As New List(Of Object())
            Dim tempSQL As String = ""
            TraceHelp.DebutTrace(Me.GetType.ToString, "getIndexSQLClauseList")

            tempSQL = sSqlString

            ' Each keyword is searched in the text left over by the previous one, because tempSQL
            ' is not reset between names. A clause is therefore found only after the clauses
            ' declared before it in eSQLClauseName. The stored positions point at the first letter
            ' of the keyword, not at the space before it.
            For Each sTemp As String In [Enum].GetNames(GetType(MyQuery.eSQLClauseName))
                If beClauseSelect = True Then
                    'Index specifiques aux cless SELECT/SELECT DISTINCT
                    While tempSQL.ToLower.IndexOf(sTemp.ToLower.Replace("_", "") & " ") <> -1
                        ' The cut starts one character past the keyword start, and the -1 on the
                        ' next line brings the position back onto the keyword's first letter.
                        tempSQL = tempSQL.Substring(tempSQL.ToLower.IndexOf(sTemp.ToLower.Replace("_", "") & " ") + 1)
                        tListIndex.Add(New Object() {sSqlString.ToLower.IndexOf(tempSQL.ToLower) - 1, sTemp})
                    End While
                Else
                    While tempSQL.ToLower.IndexOf(" " & sTemp.ToLower.Replace("_", " ") & " ") <> -1
                        ' The match begins with a space, so the cut starts two characters in; the
                        ' -1 on the next line brings the position back onto the keyword's first
                        ' letter.
                        tempSQL = tempSQL.Substring(tempSQL.ToLower.IndexOf(" " & sTemp.ToLower.Replace("_", " ") & " ") + 2)
                        tListIndex.Add(New Object() {sSqlString.ToLower.IndexOf(tempSQL.ToLower) - 1, sTemp})
                    End While
                End If

            Next

            tListIndex.Sort(New sortByIndex)

            TraceHelp.FinTrace(Me.GetType.ToString, "getIndexSQLClauseList")

            Return tListIndex

        End Function
    End Class

    Public Class sortByIndex
        Implements IComparer(Of Object())

        Public Function Compare(x() As Object, y() As Object) As Integer Implements Collections.Generic.IComparer(Of Object()).Compare
            ' Orders the entries by their first element, read as an Integer position, in ascending
            ' order.
            Return CInt(x(0)).CompareTo(CInt(y(0)))
        End Function

    End Class

    Public Class OfficeTheme
        Private pioOfficeTheme As Array = Nothing
        ''' <summary>
        ''' Returns a three-slot Object array: [0] the 12 theme colour RGB values as strings, [1]
        ''' three major font names, [2] three minor font names.
        ''' </summary>
        Public ReadOnly Property getPropertiesTheme(oTheme As Microsoft.Office.Core.OfficeTheme) As Array
            Get
                Return PropertyTheme(oTheme)
            End Get
        End Property
        Public Function isEqualArrayPropertiesTheme(tarray1 As Array, tArray2 As Array) As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme")
            Try

                ' This expects the shape built by PropertyTheme: 12 colours in slot 0 and 3 names
                ' in slots 1 and 2. The unfilled last slots are never read. Values are compared as
                ' strings.
                For iIndexColorPalette As Integer = 0 To 2
                    If iIndexColorPalette = 0 Then
                        For iIndexValueColor As Integer = 0 To 11
                            If CType(tarray1.GetValue(iIndexColorPalette), Array).GetValue(iIndexValueColor).ToString <> CType(tArray2.GetValue(iIndexColorPalette), Array).GetValue(iIndexValueColor).ToString Then
                                TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme", "False")
                                Return False
                            End If
                        Next
                    Else
                        For iIndexValueColor As Integer = 0 To 2
                            If CType(tarray1.GetValue(iIndexColorPalette), Array).GetValue(iIndexValueColor).ToString <> CType(tArray2.GetValue(iIndexColorPalette), Array).GetValue(iIndexValueColor).ToString Then
                                TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme", "False")
                                Return False
                            End If
                        Next
                    End If
                Next
            Catch exception As WindowsApplicationException
                ' Exceptions already of this type pass through unchanged; anything else is wrapped
                ' below with this method's error number.
                TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme")
                Throw
            Catch ex As Exception
                Dim exception As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isEqualArrayPropertiesTheme de la classe Tools", ex)
                exception.ErrorNumber = enuExceptionNumber.OfficeTheme_isEqualArrayPropertiesTheme_Error
                TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme")
                Throw exception
            End Try

            TraceHelp.FinTrace(Me.GetType.ToString, "isEqualArrayPropertiesTheme", "True")
            Return True

        End Function

        Public Function isMedianTheme(oTheme As Microsoft.Office.Core.OfficeTheme) As Boolean
            'Valeur de l'indice de couleur du theme median
            Dim tListIndexColor() As Integer = {0, 16777215, 5594999, 12836331, 13809300, 4686045, 8498085, 6075096, 10332027, 9211030, 1423095, 279664}
            Dim tListPoliceTheme(2) As String : tListPoliceTheme(0) = "Tw Cen MT" : tListPoliceTheme(1) = "" : tListPoliceTheme(2) = ""
            ' This is the same array instance, not a copy, so the minor fonts are checked against
            ' the same names as the major fonts.
            Dim tListPoliceNameTheme As String() = tListPoliceTheme

            TraceHelp.DebutTrace(Me.GetType.ToString, "isMedianTheme")
            Try
                For __Index As Integer = 0 To 11
                    ' This parses as (RGB = expected) = False, so the test is true when the colour
                    ' differs.
                    If (oTheme.ThemeColorScheme.Colors(CType(__Index + 1, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB = tListIndexColor(__Index) = False) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme", "False")
                        Return False
                    End If
                Next

                For __Index As Integer = 0 To 2
                    ' Font language indices run 1 to 3. Only the first expects a name, and the
                    ' other two must be empty.
                    If (oTheme.ThemeFontScheme.MajorFont.Item(CType(__Index + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> tListPoliceTheme(__Index)) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme", "False")
                        Return False
                    End If
                Next

                For __Index As Integer = 0 To 2
                    If (oTheme.ThemeFontScheme.MinorFont.Item(CType(__Index + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> tListPoliceNameTheme(__Index)) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme", "False")
                        Return False
                    End If
                Next
            Catch exception As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme")
                Throw
            Catch ex As Exception
                Dim exception As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isMedianTheme de la classe Tools", ex)
                exception.ErrorNumber = enuExceptionNumber.OfficeTheme_isMedianTheme_Error
                TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme")
                Throw exception
            End Try

            TraceHelp.FinTrace(Me.GetType.ToString, "isMedianTheme", "True")
            Return True
        End Function
        Private Function PropertyTheme(oTheme As Microsoft.Office.Core.OfficeTheme) As Array
            ' The declared bounds give 13 and 4 slots. Only indices 0 to 11 and 0 to 2 are filled,
            ' so the last slot stays Nothing.
            Dim pitListColorOfTheme(12) As String, pitFontTheme(3) As String, pitFontMinorTheme(3) As String

            TraceHelp.DebutTrace(Me.GetType.ToString, "PropertyTheme")
            Try
                For __Index As Microsoft.Office.Core.MsoThemeColorSchemeIndex = 0 To 11
                    ' Theme colour scheme indices start at 1, so array slot i holds colour i + 1.
                    pitListColorOfTheme(__Index) = oTheme.ThemeColorScheme.Colors(CType(__Index + 1, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB.ToString
                Next

                For __Index As Microsoft.Office.Core.MsoFontLanguageIndex = 0 To 2
                    pitFontTheme(__Index) = oTheme.ThemeFontScheme.MajorFont.Item(CType(__Index + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name
                Next

                For __Index As Microsoft.Office.Core.MsoFontLanguageIndex = 0 To 2
                    pitFontMinorTheme(__Index) = oTheme.ThemeFontScheme.MinorFont.Item(CType(__Index + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name
                Next

                Dim arrayResult As Array = Array.CreateInstance(GetType(Object), 3)
                arrayResult.SetValue(pitListColorOfTheme, 0)
                arrayResult.SetValue(pitFontTheme, 1)
                arrayResult.SetValue(pitFontMinorTheme, 2)
                TraceHelp.FinTrace(Me.GetType.ToString, "PropertyTheme", "Tableau des propriétés")

                Return arrayResult
            Catch exception As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "PropertyTheme")
                Throw
            Catch ex As Exception
                Dim exception As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction PropertyTheme de la classe Tools", ex)
                exception.ErrorNumber = enuExceptionNumber.OfficeTheme_PropertyTheme_Error
                TraceHelp.FinTrace(Me.GetType.ToString, "PropertyTheme")
                Throw exception
            End Try
        End Function
#Region "Enumerations"

        ''' <summary>
        ''' Enumération des codes d'erreur de notre classe
        ''' Rappel : une exception doit avoir un numéro supérieur à deux millions*
        ''' </summary>
        ''' <remarks></remarks>
        Private Enum enuExceptionNumber As Integer
            OfficeTheme_isEqualArrayPropertiesTheme_Error = 2247543
            OfficeTheme_isMedianTheme_Error = 2247544
            OfficeTheme_PropertyTheme_Error = 2247545
        End Enum

#End Region
    End Class
End Namespace
