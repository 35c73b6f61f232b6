' Extracts parts of an Access DAO QueryDef's SQL by string searching rather than parsing: field
' names, FROM tables, ORDER BY and GROUP BY entries, HAVING text, and the WHERE condition split
' into AND/OR criteria. Each extractor first normalises the text with formatSQLString. Then
' getSQLClauseString cuts out one clause, using the keyword positions that getIndexSQLClauseList
' finds and sortByIndex orders. Keywords are matched case-insensitively, mostly with a space on
' each side, so the same word inside a name or a literal also counts.
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao

Namespace Tools
Public Class MyQuery

#Region "Enumerations internes"
    ''' <summary>
    ''' Member names double as the SQL keywords. "_" becomes a space (Group_By gives "group by") or
    ''' is dropped for Select_, and getIndexSQLClauseList searches the names in this declaration
    ''' order.
    ''' </summary>
    Private Enum eSQLClauseName
        Select_
        From
        Where
        Group_By
        Having
        Order_By
        Pivot
    End Enum
    ''' <summary>
    ''' hasOperatorInCondition strips "e_" from each name to get the word it looks for, e.g.
    ''' e_BETWEEN gives " between ".
    ''' </summary>
    Private Enum eSQLOperator
        e_NOT
        e_LIKE
        e_IN
        e_BETWEEN
    End Enum
    ''' <summary>
    ''' getCriteriasInCondition strips "e_" to search for " and " and " or ", and the stripped name
    ''' (AND or OR) becomes the label of the criterion that follows.
    ''' </summary>
    Private Enum eSQLCriteria
        e_AND
        e_OR
    End Enum
#End Region

#Region "Functions & Subs"

    '----------------------------------------------------------------------------------------
    '   Get Fields & Tables & Sort
    '----------------------------------------------------------------------------------------
    Public Function getFields(ByVal Query As QueryDef) As List(Of String)
        Dim ListeFields As New List(Of String)
        Dim ListeFieldsSQL As New List(Of String)
        TraceHelp.DebutTrace(Me.GetType.ToString, "getFields")
        If Query.Fields.Count = 0 Then
            ' The SELECT text is lower-cased before "select " and "distinctrow " are removed, so
            ' any case matches and names come back in lower case. The text is then split on
            ' commas, and an " as " alias replaces its expression, so "a, b+1 as total" gives
            ' {"a","total"}.
            Dim LibFields As String = getSQLClauseString(formatSQLString(Query.SQL), eSQLClauseName.Select_).ToLower.Replace("select ", "").Replace("distinctrow ", "").Trim
            ListeFieldsSQL.AddRange(LibFields.Split(","c))
            For Each Fields As String In ListeFieldsSQL
                If Fields.ToLower.Contains(" as ") Then
                    ListeFields.Add(Fields.Substring(Fields.IndexOf(" as ") + 4))
                Else
                    ListeFields.Add(Fields.Trim)
                End If
            Next
            Return ListeFields
        End If
        ' When DAO reports fields, names are read from the Fields collection in its order and
        ' original case.
        For Each Fields As Field In Query.Fields
            ListeFields.Add(Fields.Name)
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "getFields")
        Return ListeFields
    End Function
    Public Overloads Function findField(ByVal ListSQLFields As List(Of String), ByVal FieldName As String) As Boolean
        ' Case-insensitive: the list is lowered through toLower and FieldName is lowered before
        ' Contains, so "Name" matches "name".
        If ListSQLFields.ConvertAll(Of String)(AddressOf toLower).Contains(FieldName.ToLower) Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Overloads Function findField(ByVal query As QueryDef, ByVal FieldName As String) As Boolean
        Return findField(Me.getFields(query), FieldName)
    End Function
    ''' <summary>
    ''' Returns the first name of ListCompare missing from ListFields, ignoring case, or an empty
    ''' string when every name is present or ListCompare is empty.
    ''' </summary>
    Public Function compareFieldsList(ByVal ListFields As List(Of String), ByVal ListCompare As List(Of String)) As String
        For Each Fields As String In ListCompare
            If Not findField(ListFields, Fields) Then
                Return Fields
            End If
        Next
        Return ""
    End Function

    Private Function toLower(ByVal FieldName As String) As String
        Return FieldName.ToLower
    End Function

    Public Function getTables(ByVal query As QueryDef) As List(Of String)

        Dim ListSQLTables As List(Of String) = New List(Of String)
        Dim SQLFromClause As String = Me.getSQLClauseString(Me.formatSQLString(query.SQL), eSQLClauseName.From)
        TraceHelp.DebutTrace(Me.GetType.ToString, "getTables")
        If SQLFromClause = String.Empty Then
            TraceHelp.FinTrace(Me.GetType.ToString, "getTables")
            Return ListSQLTables
        End If
        ' Join keywords, " on " and "= " all become commas, and tokens containing a dot are
        ' dropped as ON-condition fields. For " from a inner join b on a.id = b.id" the tokens are
        ' " a", "b" and "a.id b.id", giving {"a","b"}.
        Dim Tables As String = SQLFromClause.ToLower.Replace("from ", "").Replace(" inner join ", ",").Replace("left join ", ",").Replace(" right join ", ",").Replace(" on ", ",").Replace("= ", "")
        Dim ListSQLTablesString As List(Of String) = New List(Of String)
        ListSQLTablesString.AddRange(Tables.Split(","c))
        For Each table As String In ListSQLTablesString
            ' Enleve les champs pivot
            If Not table.Contains(".") And table <> "" Then
                ' Enleve les doublons
                If Not ListSQLTables.Contains(table.Trim) Then
                    ListSQLTables.Add(table.Trim)
                End If
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "getTables")
        Return ListSQLTables
    End Function

    Public Function getSorts(ByVal Query As QueryDef) As List(Of String())
        ' Each entry is {name, "asc" or "desc"}, and a field without a trailing " desc" counts as ascending.
        ' Without ORDER BY, Split still yields one empty item, giving {"", "asc"}.
        Dim ListeSorts As New List(Of String())
        ' Sort format:
        'ListeSortsName shd (0) contains the name of each item and (1) the sort kind(asc/desc)
        Dim Sort As String = getSQLClauseString(Me.formatSQLString(Query.SQL), eSQLClauseName.Order_By).ToLower.Replace("order by ", "").Trim
        Dim ListeSortsName As New List(Of String)
        ListeSortsName.AddRange(Sort.Split(","c))
        For Each NomChamp As String In ListeSortsName
            ' The regex anchors " desc" to the end of the trimmed entry, so "name desc" gives
            ' {"name","desc"} while "description" stays ascending. A trailing " asc" is stripped
            ' the same way.
            If System.Text.RegularExpressions.Regex.IsMatch(NomChamp.Trim, " desc$") Then
                ListeSorts.Add(New String() {System.Text.RegularExpressions.Regex.Replace(NomChamp.Trim, " desc$", ""), "desc"})
            Else
                ListeSorts.Add(New String() {System.Text.RegularExpressions.Regex.Replace(NomChamp.Trim, " asc$", ""), "asc"})
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "getSorts")
        Return ListeSorts
    End Function

    Public Function getGroups(ByVal query As QueryDef) As List(Of String)
        Dim NomsGroupes As New List(Of String)
        ' Entries are only lower-cased and trimmed; like getSorts, a query without GROUP BY yields
        ' one empty string rather than an empty list.
        Dim GroupepartSQL As String = getSQLClauseString(Me.formatSQLString(query.SQL), eSQLClauseName.Group_By).ToLower.Replace("group by ", "").Trim
        Dim ListeGroups As New List(Of String)
        ListeGroups.AddRange(GroupepartSQL.Split(","c))
        Dim ListeGroupsClean As New List(Of String)
        For Each Groups As String In ListeGroups
            ListeGroupsClean.Add(Groups.Trim)
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "getGroups")
        Return ListeGroupsClean
    End Function

    Public Function getHavings(ByVal query As QueryDef, Optional ByVal WithBracket As Boolean = False) As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "getHavings")
        If Not Me.hasHaving(query) Then
            TraceHelp.FinTrace(Me.GetType.ToString, "getHavings")
            Return String.Empty
        End If
        ' Parentheses are always stripped here, while WithBracket lets a caller keep [ ] around
        ' names.
        Dim HavingpartSQL As String = getSQLClauseString(Me.formatSQLString(query.SQL, False, WithBracket), eSQLClauseName.Having)
        TraceHelp.FinTrace(Me.GetType.ToString, "getHavings")
        Return HavingpartSQL.ToLower.Replace("having ", "").Trim()
    End Function
#End Region

#Region "Condition"
    Public Function getSQLCondition(ByVal query As QueryDef) As String
        TraceHelp.DebutTrace(Me.GetType.ToString, "getSQLCondition")
        If Not hasCondition(query) Then
            TraceHelp.FinTrace(Me.GetType.ToString, "getSQLCondition")
            Return ""
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "getSQLCondition")
        ' Unlike the other extractors, this one keeps parentheses, so getSQLConditionString can
        ' tell a keyword inside a sub-expression from a real clause boundary; brackets are still
        ' removed.
        Return getSQLConditionString(formatSQLString(query.SQL, True))
    End Function
#End Region

#Region "Has"
    Public Function hasCondition(ByVal query As QueryDef) As Boolean
        ' Each has* test looks for its keyword in the normalised, lower-cased SQL with a space on
        ' each side. Because line breaks become spaces, a keyword that starts a new line still
        ' counts, but one at the very start of the text does not.
        If formatSQLString(query.SQL).ToLower.Contains(" where ") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function hasSort(ByVal query As QueryDef) As Boolean
        If formatSQLString(query.SQL).ToLower.Contains(" order by ") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function hasGroup(ByVal query As QueryDef) As Boolean
        If formatSQLString(query.SQL).ToLower.Contains(" group by ") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function hasHaving(ByVal query As QueryDef) As Boolean
        If formatSQLString(query.SQL).ToLower.Contains(" having ") Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function hasOperatorInCondition(ByVal SQLConditionString As String) As Boolean
        Dim ListeOperator() As String = System.Enum.GetNames(GetType(eSQLOperator))
        For Each sql_Operator As String In ListeOperator
            ' Each operator is checked as a space-delimited word after normalisation: "x in (1,2)"
            ' becomes "x in 1,2", which contains " in ", and the first hit returns True.
            If formatSQLString(SQLConditionString).ToLower.Contains(" " & sql_Operator.ToLower.Replace("e_", "") + " ") Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Splits a WHERE condition into {connector, criterion} pairs, the first pair labelled "WHERE",
    ''' by recording each connector's position, sorting the positions and cutting the text between
    ''' them. For "where a = 1 and b = 2 or c = 3" the positions are 10 (AND), 20 (OR) and an end
    ''' marker at 30. That gives {"WHERE","a = 1"}, {"AND","b = 2"} and {"OR","c = 3"}. With no
    ''' connector the result is empty.
    ''' </summary>
    Public Function getCriteriasInCondition(ByVal SQLCriteriaString As String) As List(Of String())
        Dim ListeCriterias As New List(Of Object())
        Dim CriteriaspartSQL As String = String.Empty 'chaine à traiter , diminue à chaque itération
        Dim idx_Debut_Critere As Integer = 0 ' idx de debut du critère
        Dim idx_Fin_Critere As Integer = 0 ' idx de fin du critère (début+longueur du critere-1)
        TraceHelp.DebutTrace(Me.GetType.ToString, "getCriteriasInCondition")
        CriteriaspartSQL = SQLCriteriaString

        Dim ListeCriteria() As String = System.Enum.GetNames(GetType(eSQLCriteria))
        For Each Criteria As String In ListeCriteria
            CriteriaspartSQL = SQLCriteriaString
            idx_Debut_Critere = 0
            ' Each connector is searched afresh over the whole string, and the loop walks through
            ' the tail so every occurrence is recorded. The stored position is the last character
            ' of the criterion before the connector, e.g. 10 for " and " starting at 11.
            While CriteriaspartSQL.ToLower.IndexOf(" " & Criteria.ToLower.Replace("e_", "") + " ") <> -1
                ' coupe tout ce qui suit le groupe difference avec la cond where
                CriteriaspartSQL = CriteriaspartSQL.Substring(CriteriaspartSQL.ToLower.IndexOf(" " & Criteria.ToLower.Replace("e_", "") + " "))
                ' recupere idx debut critere
                idx_Fin_Critere = SQLCriteriaString.ToLower.IndexOf(CriteriaspartSQL.ToLower) - 1
                ' Only the position and the connector name are used later; the middle slot is
                ' recomputed after sorting.
                ListeCriterias.Add(New Object() {SQLCriteriaString.ToLower.IndexOf(CriteriaspartSQL.ToLower) - 1, SQLCriteriaString.Substring(idx_Debut_Critere, (idx_Fin_Critere - idx_Debut_Critere) + 1), Criteria.Replace("e_", "")})
                ' coupe la chaine SQL
                CriteriaspartSQL = CriteriaspartSQL.Substring(CriteriaspartSQL.ToLower.IndexOf(" " & Criteria.ToLower.Replace("e_", "") + " ") + Criteria.Replace("e_", "").Length + 2)
                idx_Debut_Critere = idx_Fin_Critere
            End While
        Next
        'Ajoute le dernier critere 
        If ListeCriterias.Count > 0 Then
            ' The end marker takes the full length as its position and an empty connector, so the
            ' last criterion runs to the end of the text.
            ListeCriterias.Add(New Object() {SQLCriteriaString.Length, CriteriaspartSQL, ""})
        End If


        ' Trier le tableaux par ordre d' d index
        ListeCriterias.Sort(New sortByIndex())
        ' Each criterion runs from just past the previous connector up to its own index.
        For i As Integer = 0 To ListeCriterias.Count - 1
            idx_Debut_Critere = 0
            If i > 0 Then
                ' The next criterion starts at the previous position plus the connector length
                ' plus 3 (space, connector, space), e.g. 10 + 3 + 3 = 16 after AND.
                idx_Debut_Critere = CInt(ListeCriterias.Item(i - 1)(0)) + ListeCriterias.Item(i - 1)(2).ToString.Length + 3
            End If
            ' Caps the end marker's position at the last valid index, 29 for a 30-character
            ' string.
            idx_Fin_Critere = Math.Min(CInt(ListeCriterias.Item(i)(0)), SQLCriteriaString.Length - 1)
            ListeCriterias.Item(i)(1) = SQLCriteriaString.Substring(idx_Debut_Critere, idx_Fin_Critere - idx_Debut_Critere + 1)
        Next

        getCriteriasInCondition = New List(Of String())
        For i As Integer = 0 To ListeCriterias.Count - 1
            If i = 0 Then

                ' Substring(6) drops "where " from the first criterion, so the input must begin
                ' with that word and a space, as getSQLConditionString's result does.
                getCriteriasInCondition.Add(New String() {"WHERE", ListeCriterias.Item(i)(1).ToString.Trim.Substring(6)})
            Else
                getCriteriasInCondition.Add(New String() {ListeCriterias.Item(i - 1)(2).ToString.Trim(), ListeCriterias.Item(i)(1).ToString.Trim()})
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "getCriteriasInCondition")

    End Function

    ''' <summary>
    ''' Returns the number of AND/OR connectors, one less than the number of pairs. The
    ''' three-criterion example gives 2, and a condition with no connector gives 0.
    ''' </summary>
    Public Function countCriterias(ByVal SQLCriteriaString As String) As Integer
        Dim countListCriteria As Long = getCriteriasInCondition(SQLCriteriaString).Count()
        If countListCriteria = 0 Then
            Return 0
        Else
            Return CInt(countListCriteria - 1)
        End If

    End Function

    Public Function formatSQLString(ByVal SQLString As String, _
                                    Optional ByVal WithParenthese As Boolean = False, _
                                    Optional ByVal WithBracket As Boolean = False) As String
        ' vbCrLf is replaced before a lone vbCr or vbLf, so a Windows line break becomes one
        ' space, not two.
        Dim SQL_formatee As String = SQLString.Replace("!", ".").Replace(";", "").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace("'", Chr(34))
        TraceHelp.DebutTrace(Me.GetType.ToString, "formatSQLString")
        If Not WithParenthese Then
            ' Parentheses are stripped by default, so "x in (1,2)" reads as "x in 1,2".
            SQL_formatee = SQL_formatee.Replace("(", "").Replace(")", "")
        End If
        If Not WithBracket Then
            SQL_formatee = SQL_formatee.Replace("[", "").Replace("]", "")
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "formatSQLString")
        Return SQL_formatee
    End Function

    ''' <summary>
    ''' Returns the text from the clause keyword up to the next keyword in the sorted list, or to
    ''' the end of the SQL when it is the last. For " from t where x = 1", From starts at 0 and the
    ''' Where entry is at 8, giving " from t " with spaces that callers trim or strip.
    ''' </summary>
    Private Function getSQLClauseString(ByVal SqlString As String, ByVal pieClausetype As eSQLClauseName) As String
        Dim idx_Debut_Clause As Integer ' idx de la clause
        Dim idx_Fin_Clause As Integer ' idx de la clause suivante ou idx de longeur de la chaine
        TraceHelp.DebutTrace(Me.GetType.ToString, "getSQLClauseString")
        ' Test si select sinon cas to_string(now())
        If pieClausetype = eSQLClauseName.Select_ Then
            ' SELECT normally opens the text, so it is searched as "select " with no leading
            ' space; the other names become " from ", " group by " and so on.
            idx_Debut_Clause = SqlString.ToLower.IndexOf(System.Enum.GetName(GetType(eSQLClauseName), pieClausetype).Replace("_", "").ToLower & " ") ' on recupere la clause select
        Else
            idx_Debut_Clause = SqlString.ToLower.IndexOf(" " & System.Enum.GetName(GetType(eSQLClauseName), pieClausetype).Replace("_", " ").ToLower & " ") ' on recupere la clause
        End If
        If idx_Debut_Clause = -1 Then
            Return String.Empty
        End If


        Dim listeClauseTypeIndex As List(Of Object()) ' on liste les clauses du sql
        If pieClausetype = eSQLClauseName.Select_ Then
            listeClauseTypeIndex = getIndexSQLClauseList(SqlString, True)
        Else
            listeClauseTypeIndex = getIndexSQLClauseList(SqlString)
        End If


        For i As Integer = 0 To listeClauseTypeIndex.Count - 1
            ' on cherche un clause / trouvée
            If (listeClauseTypeIndex.Item(i)(1).ToString() = System.Enum.GetName(GetType(eSQLClauseName), pieClausetype)) Then
                ' la clause est il une derniere ?
                If (i = listeClauseTypeIndex.Count - 1) Then
                    ' oui ok on prend jusqu'a la fin du SQL
                    idx_Fin_Clause = SqlString.Length()
                    Exit For
                Else
                    ' non c est pas la derniere clause, on considere la suivante
                    idx_Fin_Clause = CType(listeClauseTypeIndex.Item(i + 1)(0), Integer)
                    Exit For
                End If
            End If
        Next ' for

        ' idx_Fin_Clause keeps its default 0 when no entry of the requested type is listed, making
        ' the span negative, and an empty string is returned instead of calling Substring.
        If (idx_Fin_Clause - idx_Debut_Clause) < 0 Then
            TraceHelp.FinTrace(Me.GetType.ToString, "getSQLClauseString")
            Return String.Empty
        ElseIf (idx_Fin_Clause - idx_Debut_Clause) > SqlString.Length() Then
            TraceHelp.FinTrace(Me.GetType.ToString, "getSQLClauseString")
            Return String.Empty
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "getSQLClauseString")
        Return SqlString.Substring(idx_Debut_Clause, idx_Fin_Clause - idx_Debut_Clause)
    End Function

    ''' <summary>
    ''' Returns the condition from "where" up to the first later clause keyword that is not inside
    ''' open parentheses, or to the end. For "select a from t where x = 1 order by a", ORDER BY sits
    ''' at 6 in the tail after " where ", so the result is "where x = 1".
    ''' </summary>
    Private Function getSQLConditionString(ByVal SqlString As String) As String
        Dim idx_Debut_Where As Integer
        Dim idx_Fin_Where As Integer = 0
        TraceHelp.DebutTrace(Me.GetType.ToString, "getSQLConditionString")
        idx_Debut_Where = SqlString.ToLower.IndexOf(" where ") ' on recupere la clause
        If idx_Debut_Where = -1 Then
            TraceHelp.FinTrace(Me.GetType.ToString, "getSQLConditionString")
            Return String.Empty
        End If

        Dim listeClausesAfterWhere As List(Of Object()) = getIndexSQLClauseList(SqlString.Substring(idx_Debut_Where + 7))
        For i As Integer = 0 To listeClausesAfterWhere.Count - 1
            ' In "x in (select y from z) order by a", the text before FROM has an unclosed "(", so
            ' FROM is skipped and ORDER BY ends the condition.
            If (CType(listeClausesAfterWhere.Item(i)(0), Integer) <> -1) Then
                ' une  vrai clause et non une colonne calculee dans le where
                If Not clauseInCriteria(SqlString.Substring(idx_Debut_Where + 7, CType(listeClausesAfterWhere.Item(i)(0), Integer))) Then
                    idx_Fin_Where = CType(listeClausesAfterWhere.Item(i)(0), Integer) ' clause avant ou
                    Exit For
                End If
            End If
        Next
        ' An end of 0 means no boundary was found, so the text runs from "where" to the end.
        If idx_Fin_Where = 0 Then
            ' aucune clause apres or on prend jusqu'à la fin
            TraceHelp.FinTrace(Me.GetType.ToString, "getSQLConditionString")
            Return SqlString.Substring(idx_Debut_Where + 1).Trim()
        Else
            TraceHelp.FinTrace(Me.GetType.ToString, "getSQLConditionString")
            Return SqlString.Substring(idx_Debut_Where, idx_Fin_Where + 7).Trim()
        End If

    End Function


    ''
    '' La clause est elle dans un critere. On s'arrete alors de calculer.
    ''
    Private Function clauseInCriteria(ByVal criteriaString As String) As Boolean
        ' A keyword counts as inside a criterion only when "(" outnumbers ")" in the text before
        ' it; balanced text or extra closing parentheses count as outside.
        Dim countParenthesing As Integer = 0
        Dim countAltParenthesing As Integer = 0
        TraceHelp.DebutTrace(Me.GetType.ToString, "clauseInCriteria")
        For i As Integer = 0 To criteriaString.Length - 1
            If criteriaString.Substring(i, 1) = "(" Then
                countParenthesing += 1
            End If
            If criteriaString.Substring(i, 1) = ")" Then
                countAltParenthesing += 1
            End If
        Next
        If countParenthesing > countAltParenthesing Then
            TraceHelp.FinTrace(Me.GetType.ToString, "clauseInCriteria")
            Return True
        Else
            TraceHelp.FinTrace(Me.GetType.ToString, "clauseInCriteria")
            Return False
        End If
    End Function
    ''
    '' Retourne la liste indexes de toutes les clauses du SQL
    ''
    Private Function getIndexSQLClauseList(ByVal SqlString As String, Optional ByVal isClauseSelect As Boolean = False) As List(Of Object())
        ' After each hit the search resumes in the tail just past the hit. The position is found
        ' by locating that tail in the whole string and subtracting one, which lands on the
        ' keyword's first letter: 8 for the w of " where " at 7.
        getIndexSQLClauseList = New List(Of Object())
        Dim listeClausesAfterWhere As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString, "getIndexSQLClauseList")
        listeClausesAfterWhere = SqlString
        Dim ListeClause() As String = System.Enum.GetNames(GetType(eSQLClauseName))
        ' The tail is not reset between names, so each name, in enum order, is looked for only
        ' after the last hit of the names before it; this fits the usual SELECT, FROM, WHERE,
        ' GROUP BY, HAVING, ORDER BY order.
        For Each Clause As String In ListeClause

            If isClauseSelect Then
                While listeClausesAfterWhere.ToLower().IndexOf(Clause.ToLower().Replace("_", "") & " ") <> -1
                    listeClausesAfterWhere = listeClausesAfterWhere.Substring(listeClausesAfterWhere.ToLower.IndexOf(Clause.ToLower().Replace("_", "") & " ") + 1)
                    getIndexSQLClauseList.Add(New Object() {SqlString.ToLower().IndexOf(listeClausesAfterWhere.ToLower()) - 1, _
                                                                Clause})
                End While
            Else
                While listeClausesAfterWhere.ToLower().IndexOf(" " & Clause.ToLower().Replace("_", " ") & " ") <> -1
                    listeClausesAfterWhere = listeClausesAfterWhere.Substring(listeClausesAfterWhere.ToLower.IndexOf(" " & Clause.ToLower().Replace("_", " ") & " ") + 2)
                    getIndexSQLClauseList.Add(New Object() {SqlString.ToLower().IndexOf(listeClausesAfterWhere.ToLower()) - 1, _
                                                                Clause})
                End While
            End If


        Next
        ' Trier le tableaux par ordre d' d index
        getIndexSQLClauseList.Sort(New sortByIndex())
        TraceHelp.FinTrace(Me.GetType.ToString, "getIndexSQLClauseList")
        Return getIndexSQLClauseList
    End Function

End Class
''' <summary>
''' Compares {position, …} arrays by their first element as an Integer, ascending, so clause and
''' criterion entries come out in text order; entries with equal positions have no defined order.
''' </summary>
Public Class sortByIndex
    Implements IComparer(Of Object())

    Function Compare(ByVal x() As Object, ByVal y() As Object) As Integer Implements System.Collections.Generic.IComparer(Of Object()).Compare
        Return CInt(x(0)).CompareTo(CInt(y(0)))
    End Function
End Class
End Namespace
