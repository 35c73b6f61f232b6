Imports System.Windows.Forms
Imports TelbeFen.Common
Imports Microsoft.Office.Interop
Namespace Tools
    ''' <summary>
    ''' Parses the SQL text of a DAO QueryDef by searching lower-cased keywords in plain text, with
    ''' no SQL grammar, so every result depends on keywords being surrounded by spaces after
    ''' formatSQLString.
    ''' </summary>
    Public Class MyQuery
        ' *****************************************************************************************
        ' type enumeration propre à la classe 'pour les clauses (SELECT, WHERE, ORDER BY)
        Private Enum eSQLClauseName
            ''' <summary>
            ''' Member names become the searched keywords: an underscore turns into a space
            ''' ("Group_By" gives "group by"), or is dropped for SELECT. The order must follow SQL
            ''' clause order, because getIndexSQLClauseList looks for each name only in the text
            ''' left after the previous names' matches.
            ''' </summary>
            Select_ = 0
            From = 1
            Where = 2
            Group_By = 3
            Having = 4
            Order_By = 5
            Pivot = 6
        End Enum
        ' type enumeration propre à la classe 'pour les operateurs (AND, OR)
        Private Enum eSQLCriteria
            ''' <summary>
            ''' The "e_" prefix is stripped to give " and " and " or ". GetNames follows value
            ''' order, so every AND is processed before any OR.
            ''' </summary>
            e_AND = 0
            e_OR = 1
        End Enum

        ''' <summary>
        ''' The "e_" prefix is stripped to give " not ", " like ", " in " and " between ", searched
        ''' by hasOperatorInCondition.
        ''' </summary>
        Private Enum eSQLOperator
            e_NOT = 0
            e_LIKE = 1
            e_IN = 2
            e_BETWEEN = 3
        End Enum
        ''' <summary>
        ''' Returns the query's field names. When DAO exposes no fields, the names are read from the
        ''' SELECT text instead. Those come back lower case and trimmed.
        ''' </summary>
        Public Function getFields(Query As Microsoft.Office.Interop.Access.Dao.QueryDef) As List(Of String)
            Dim ListSQLFields As New List(Of String)
            Dim ListStringFields As New List(Of String)

            Dim Champ As Microsoft.Office.Interop.Access.Dao.Field
            Dim SQLSelectString As String
            Dim SQLFieldString As String
            Dim SQLField As String
            'Lecture des parametres de requete =====================================================
            'récupération de la liste de champs de la requete
            TraceHelp.DebutTrace(Me.GetType.ToString, "getFields")
            If (Query.Fields.Count = 0) Then 'requete non définie
                'Définition de la clause select d'une requete non définie
                SQLSelectString = getSQLClauseString(formatSQLString(Query.SQL), eSQLClauseName.Select_)
                'Définition de la chaine de champs de la requete non définie
                SQLFieldString = SQLSelectString.ToLower.Replace("select ", "").Replace("distinctrow ", "").Trim
                ListStringFields.AddRange(SQLFieldString.Split(","))
                'récupération de la liste de champs de la requete non définie
                For Each SQLField In ListStringFields
                    ' Only the text after the first " as " is kept, so an alias replaces its
                    ' expression.
                    If SQLField.ToLower.Contains(" as ") Then
                        ListSQLFields.Add(SQLField.Substring(SQLField.IndexOf(" as ") + 4))
                    Else
                        'sinon on ajoute simplement le champ a la liste
                        ListSQLFields.Add(SQLField.Trim)
                    End If
                Next
                Return ListSQLFields
            End If
            'récupération de la liste de champs de la requete
            For Each Champ In Query.Fields
                ListSQLFields.Add(Champ.Name)
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "getFields")
            Return ListSQLFields
        End Function

        ''' <summary>
        ''' Case-insensitive exact match with no trimming, so " x" and "x" differ.
        ''' </summary>
        Public Function findField(ListSQLFields As List(Of String), FieldName As String) As Boolean
            Dim listCompareField As List(Of String)
            listCompareField = ListSQLFields.ConvertAll(AddressOf toLower)
            If listCompareField.Contains(FieldName.ToLower) Then Return True
            Return False
        End Function

        Public Function findField(query As Microsoft.Office.Interop.Access.Dao.QueryDef, FieldName As String) As Boolean
            Return findField(Me.getFields(query), FieldName)
        End Function

        ''' <summary>
        ''' Returns the first name in ListCompare that is absent from ListFields, or an empty string
        ''' when all are present. The order of ListCompare decides which missing name is reported.
        ''' </summary>
        Public Function compareFieldsList(ListFields As List(Of String), ListCompare As List(Of String)) As String
            For Each Compare As String In ListCompare
                If Not findField(ListFields, Compare) Then
                    Return Compare
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Lists the FROM tables in lower case. The list is empty when the text has no " from ".
        ''' </summary>
        Public Function getTables(query As Microsoft.Office.Interop.Access.Dao.QueryDef) As List(Of String)
            Dim ListSQLTables As New List(Of String)

            Dim SQLFromString As String = getSQLClauseString(formatSQLString(query.SQL), eSQLClauseName.From)

            Dim SQLTableString As String
            Dim SQLTable As String

            TraceHelp.DebutTrace(Me.GetType.ToString, "getTables")
            If SQLFromString = String.Empty Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getTables")
                Return ListSQLTables
            End If

            ' Example: " from a inner join b on a.id = b.id" leaves "a,b,a.id b.id", and the last
            ' piece is dropped for its dot, giving "a" and "b". formatSQLString also turns "!"
            ' into that dot.
            SQLTableString = SQLFromString.ToLower.Replace("from ", "").Replace(" inner join ", ",").Replace("left join ", ",").Replace(" right join ", ",").Replace(" on ", ",").Replace("= ", "")

            Dim SQLSelectTab As New List(Of String)
            SQLSelectTab.AddRange(SQLTableString.Split(","))

            For Each SQLTable In SQLSelectTab
                ' Pieces with a dot are skipped, which removes the ON conditions.
                If Not SQLTable.Contains(".") And (Not SQLTable = "") AndAlso
                    Not ListSQLTables.Contains(SQLTable.Trim) Then
                    ListSQLTables.Add(SQLTable.Trim)
                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "getTables")
            Return ListSQLTables

        End Function

        ''' <summary>
        ''' Returns one {field, "asc"|"desc"} pair per ORDER BY item, with fields lower case and
        ''' trimmed. Without ORDER BY, splitting the empty string still yields one pair, {"",
        ''' "asc"}.
        ''' </summary>
        Public Function getSorts(Query As Microsoft.Office.Interop.Access.Dao.QueryDef) As List(Of String())

            Dim ListSQLSorts As New List(Of String())
            Dim SQLSorts As String
            Dim SortFields As String
            Dim SQLSort As String
            Dim ListSortFields As List(Of String)

            SQLSorts = getSQLClauseString(formatSQLString(Query.SQL), eSQLClauseName.Order_By)
            ' Example: "ORDER BY name, total DESC" gives {"name","asc"} and {"total","desc"}.
            SortFields = SQLSorts.ToLower.Replace("order by ", "").Trim


            ListSortFields = New List(Of String)
            ListSortFields.AddRange(SortFields.Split(","))

            For Each SQLSort In ListSortFields
                ' A trailing " desc" marks the item descending and is removed from the name.
                If System.Text.RegularExpressions.Regex.IsMatch(SQLSort.Trim, " desc$") Then
                    ListSQLSorts.Add({System.Text.RegularExpressions.Regex.Replace(SQLSort.Trim, " desc$", ""), "desc"})
                Else
                    ListSQLSorts.Add({System.Text.RegularExpressions.Regex.Replace(SQLSort.Trim, " asc$", ""), "asc"})
                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "getSorts")
            Return ListSQLSorts
        End Function

        ''' <summary>
        ''' Returns the GROUP BY items lower-cased and trimmed. Without GROUP BY the list holds one
        ''' empty string, not zero items.
        ''' </summary>
        Public Function getGroups(query As Microsoft.Office.Interop.Access.Dao.QueryDef) As List(Of String)
            Dim ListSQLGroups As New List(Of String)

            Dim SQLGroups As String
            Dim GroupFields As String
            Dim SQLGroup As String
            Dim ListGroupFields As List(Of String)

            SQLGroups = getSQLClauseString(formatSQLString(query.SQL), eSQLClauseName.Group_By)
            GroupFields = SQLGroups.ToLower.Replace("group by ", "").Trim


            ListGroupFields = New List(Of String)
            ListGroupFields.AddRange(GroupFields.Split(","))

            ListSQLGroups = New List(Of String)
            For Each SQLGroup In ListGroupFields
                ListSQLGroups.Add(SQLGroup.Trim)
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "getGroups")
            Return ListSQLGroups
        End Function

        ''' <summary>
        ''' Returns the HAVING condition lower-cased without its keyword, or an empty string.
        ''' Parentheses are always removed, and square brackets stay only when WithBracket is True.
        ''' </summary>
        Public Function getHavings(query As Microsoft.Office.Interop.Access.Dao.QueryDef, Optional ByVal WithBracket As Boolean = False) As String
            Dim SQLHavingString As String
            TraceHelp.DebutTrace(Me.GetType.ToString, "getHavings")
            If Not hasHaving(query) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getHavings")
                Return String.Empty
            End If
            SQLHavingString = getSQLClauseString(formatSQLString(query.SQL, False, WithBracket), eSQLClauseName.Having)
            TraceHelp.FinTrace(Me.GetType.ToString, "getHavings")
            Return SQLHavingString.ToLower.Replace("having ", "").Trim
        End Function

        ''' <summary>
        ''' Parentheses are kept so getSQLConditionString can skip keywords inside them. The result
        ''' still begins with the WHERE keyword in its original case, and getCriteriasInCondition
        ''' relies on that by dropping six characters.
        ''' </summary>
        Public Function getSQLCondition(query As Microsoft.Office.Interop.Access.Dao.QueryDef) As String
            'renvoie la condition SQL de la requete sans l'instruction where
            ' si la condition "where" n'a jamais été renseignée => empty=""
            ' sinon la condition SQL de la requete 
            ' ex: "ISNID LIKE "97829""
            TraceHelp.DebutTrace(Me.GetType.ToString, "getSQLCondition")
            If Not hasCondition(query) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getSQLCondition")
                Return ""
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "getSQLCondition")
            Return getSQLConditionString(formatSQLString(query.SQL, True))
        End Function

        ''' <summary>
        ''' Line breaks count as spaces here, since formatSQLString replaces them, so a keyword on
        ''' its own line still matches.
        ''' </summary>
        Public Function hasCondition(query As Microsoft.Office.Interop.Access.Dao.QueryDef) As Boolean
            Dim SQLWhereString As String
            SQLWhereString = formatSQLString(query.SQL)
            If SQLWhereString.ToLower.Contains(" where ") Then
                Return True
            End If
            Return False
        End Function

        Public Function hasSort(query As Microsoft.Office.Interop.Access.Dao.QueryDef) As Boolean
            Dim SQLWhereString As String
            SQLWhereString = formatSQLString(query.SQL)
            If SQLWhereString.ToLower.Contains(" order by ") Then
                Return True
            End If
            Return False
        End Function

        Public Function hasGroup(query As Microsoft.Office.Interop.Access.Dao.QueryDef) As Boolean
            Dim SQLWhereString As String
            SQLWhereString = formatSQLString(query.SQL)
            If SQLWhereString.ToLower.Contains(" group by ") Then
                Return True
            End If
            Return False
        End Function

        Public Function hasHaving(query As Microsoft.Office.Interop.Access.Dao.QueryDef) As Boolean
            Dim SQLWhereString As String
            SQLWhereString = formatSQLString(query.SQL)
            If SQLWhereString.ToLower.Contains(" having ") Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' True when the condition holds NOT, LIKE, IN or BETWEEN as a space-delimited word, after
        ''' parentheses and brackets are removed.
        ''' </summary>
        Public Function hasOperatorInCondition(SQLConditionString As String) As Boolean
            Dim Operateurs As String()
            Dim Operateur As String

            Operateurs = System.Enum.GetNames(GetType(eSQLOperator))
            For Each Operateur In Operateurs
                If formatSQLString(SQLConditionString).ToLower.Contains(" " & Operateur.ToLower.Replace("e_", "") & " ") Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Splits a condition starting with "WHERE " into {connector, criterion} pairs, the first
        ''' tagged "WHERE". Example: "WHERE a = 1 AND b = 2" gives {"WHERE","a = 1"} and {"AND","b =
        ''' 2"}. With no AND or OR the list is empty.
        ''' </summary>
        Public Function getCriteriasInCondition(SQLCriteriaString As String) As List(Of String())
            Dim ListIndexArray As New List(Of Object())
            Dim tmpCriteria As String = String.Empty

            Dim FirstIndexInSQLCriteria As Integer = 0
            Dim CurrentIndex As Integer = 0
            Dim operateur As String
            Dim eSQLCriteriaList As String()
            Dim CriteriaList As New List(Of String())
            TraceHelp.DebutTrace(Me.GetType.ToString, "getCriteriasInCondition")
            tmpCriteria = SQLCriteriaString

            'si chaine de caractere du critere contient un operateur
            eSQLCriteriaList = System.Enum.GetNames(GetType(eSQLCriteria))
            For Each operateur In eSQLCriteriaList
                tmpCriteria = SQLCriteriaString
                CurrentIndex = 0
                Do While tmpCriteria.ToLower.IndexOf(" " & operateur.ToLower.Replace("e_", "") & " ") <> -1
                    tmpCriteria = tmpCriteria.Substring(tmpCriteria.ToLower.IndexOf(" " & operateur.ToLower.Replace("e_", "") & " "))
                    FirstIndexInSQLCriteria = SQLCriteriaString.ToLower.IndexOf(tmpCriteria.ToLower) - 1

                    ' Each entry is {position just before the connector, text since the previous
                    ' split, connector name}.
                    ListIndexArray.Add({SQLCriteriaString.ToLower.IndexOf(tmpCriteria.ToLower) - 1,
                        SQLCriteriaString.Substring(CurrentIndex, FirstIndexInSQLCriteria - CurrentIndex + 1), operateur.Replace("e_", "")})
                    CurrentIndex = FirstIndexInSQLCriteria
                    tmpCriteria = tmpCriteria.Substring(tmpCriteria.ToLower.IndexOf(" " & operateur.ToLower.Replace("e_", "") & " ") + operateur.Replace("e_", "").Length + 2)

                Loop
            Next operateur

            ' The remainder after the last connector gets index Length so it sorts last, and it
            ' has no connector of its own.
            If ListIndexArray.Count > 0 Then
                ListIndexArray.Add({SQLCriteriaString.Length, tmpCriteria, ""})
            End If

            'classement des criteres par ordre d'index
            ListIndexArray.Sort(New sortByIndex())
            ' Each criterion runs from just past the previous connector up to its own index.
            For index As Integer = 0 To ListIndexArray.Count - 1
                CurrentIndex = 0
                If index > 0 Then
                    CurrentIndex = CInt(ListIndexArray.Item(index - 1)(0)) + ListIndexArray.Item(index - 1)(2).ToString.Length + 3
                End If
                FirstIndexInSQLCriteria = Math.Min(CInt(ListIndexArray.Item(index)(0)), SQLCriteriaString.Length - 1)
                ListIndexArray.Item(index)(1) = SQLCriteriaString.Substring(CurrentIndex, FirstIndexInSQLCriteria - CurrentIndex + 1)
            Next

            ' AND pieces were found before OR pieces, so the position sort restores text order
            ' before pairing.
            For index As Integer = 0 To ListIndexArray.Count - 1
                If index = 0 Then
                    ' Substring(6) removes "WHERE ", so the first piece must start with it and be
                    ' at least six characters long.
                    CriteriaList.Add({"WHERE", ListIndexArray.Item(index)(1).ToString.Trim.Substring(6)})
                Else
                    ' A criterion takes the connector stored on the previous entry, which is the
                    ' one preceding it in the text.
                    CriteriaList.Add({ListIndexArray.Item(index - 1)(2).ToString.Trim, ListIndexArray.Item(index)(1).ToString.Trim})

                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "getCriteriasInCondition")
            Return CriteriaList
        End Function

        ''' <summary>
        ''' Counts connectors: 0 for one criterion or none, 1 for "a AND b".
        ''' </summary>
        Public Function countCriterias(SQLCriteriaString As String) As Integer
            Dim count As Long = getCriteriasInCondition(SQLCriteriaString).Count
            If count = 0 Then Return 0
            Return count - 1
        End Function

        ''' <summary>
        ''' Normalises SQL for keyword search. ";" is removed, "!" becomes ".", and single quotes
        ''' become double quotes. Parentheses and brackets are removed unless kept by the flags.
        ''' </summary>
        Public Function formatSQLString(SQLString As String, Optional ByVal WithParenthese As Boolean = False, Optional ByVal WithBracket As Boolean = False) As String
            'supprime 
            ' ";"
            ' les sauts de lignes
            ' les doubles yottas " ' " par un simple yottas " " "

            Dim Resultstring As String

            ' vbCrLf is replaced before vbCr and vbLf so a Windows line break gives one space, not
            ' two.
            Resultstring = SQLString.Replace(Chr(33) & "", ".").Replace(Chr(59) & "", "").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace("'", Chr(34) & "")
            TraceHelp.DebutTrace(Me.GetType.ToString, "formatSQLString")
            If Not WithParenthese Then   ' = False => comportera pas les ( )
                Resultstring = Resultstring.Replace("(", "").Replace(")", "")
            End If
            'Si WithBracket = False alors la chaine de caracteres ne contient pas les []
            If Not WithBracket Then
                Resultstring = Resultstring.Replace("[", "").Replace("]", "")
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "formatSQLString")
            Return Resultstring
        End Function

        ''' <summary>
        ''' Converter used by ConvertAll in findField.
        ''' </summary>
        Private Function toLower(FieldName As String) As String
            Return FieldName.ToLower
        End Function

        ''' <summary>
        ''' Returns the requested clause with its keyword, up to the next clause or the end of the
        ''' text, or an empty string when the keyword is absent. SELECT is searched without a
        ''' leading space because it opens the text. Other keywords need a space on both sides.
        ''' </summary>
        Private Function getSQLClauseString(SqlString As String, pieClausetype As eSQLClauseName) As String
            Dim IndexBegin As Integer
            Dim IndexNext As Integer
            Dim ListIndexArray As List(Of Object())

            TraceHelp.DebutTrace(Me.GetType.ToString, "getSQLClauseString")
            ' Ici IndexBegin = index ou démarre la clause demandée.
            If pieClausetype = eSQLClauseName.Select_ Then
                IndexBegin = SqlString.ToLower.IndexOf(System.Enum.GetName(GetType(eSQLClauseName), pieClausetype).Replace("_", "").ToLower + " ")
            Else
                IndexBegin = SqlString.ToLower.IndexOf(" " & System.Enum.GetName(GetType(eSQLClauseName), pieClausetype).Replace("_", " ").ToLower + " ")
            End If

            If IndexBegin = -1 Then
                Return String.Empty
            End If
            If pieClausetype = eSQLClauseName.Select_ Then
                ListIndexArray = getIndexSQLClauseList(SqlString, True)
            Else
                ListIndexArray = getIndexSQLClauseList(SqlString)
            End If

            ' Ici IndexNext = index ou démarre la clause suivante.
            'recherche incrémentale de l'index 
            For i = 0 To ListIndexArray.Count - 1
                ' The first entry with this clause name is used. The entry after it in position
                ' order marks where the clause stops.
                If ListIndexArray(i)(1).ToString = System.Enum.GetName(GetType(eSQLClauseName), pieClausetype) Then
                    If (i = ListIndexArray.Count - 1) Then ' on positionne l'index de la chaine SQL
                        IndexNext = SqlString.Length       '    en fin de chaine.
                    Else
                        ' on positionne l'index de la chaine SQL sur le démarrage de la clause suivante trouvée.
                        IndexNext = ListIndexArray.Item(i + 1)(0)
                    End If
                    Exit For
                End If
            Next
            ' Ici (IndexNext - IndexBegin) = longueur de la clause.
            If (IndexNext - IndexBegin) < 0 Then
                ' Positions out of order give an empty string instead of an exception from
                ' Substring.
                TraceHelp.FinTrace(Me.GetType.ToString, "getSQLClauseString")
                Return String.Empty
            End If
            If (IndexNext - IndexBegin) > SqlString.Length Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getSQLClauseString")
                Return String.Empty
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "getSQLClauseString")
            ' Example: for "select a from t where x = 1", From gives " from t " (start 8, WHERE
            ' letter at 16, length 8).
            Return SqlString.Substring(IndexBegin, (IndexNext - IndexBegin))
        End Function

        ''' <summary>
        ''' Positions are relative to the text after " where ", which is 7 characters, hence the +7
        ''' offsets. A keyword ends the condition only outside any open parenthesis, so an ORDER BY
        ''' inside parentheses stays in it.
        ''' </summary>
        Private Function getSQLConditionString(SqlString As String) As String
            ' Retourne la condition du where.
            Dim IndexBegin As Integer
            Dim IndexNext As Integer = 0
            Dim ListIndexArray As List(Of Object())


            'Positionnement sur le WHERE : IndexBegin = index ou démarre la clause Where.
            TraceHelp.DebutTrace(Me.GetType.ToString, "getSQLConditionString")
            IndexBegin = SqlString.ToLower.IndexOf(" where ")
            If IndexBegin = -1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getSQLConditionString")
                Return String.Empty
            End If
            ListIndexArray = getIndexSQLClauseList(SqlString.Substring(IndexBegin + 7))

            ' IndexNext = index ou démarre la clause suivante chaine ORDER BY par exemple.
            ' deja positionné sur première possibilité de fin de chaine                            
            '   ( => GROUPE BY, HAVING ,ORDER BY, PIVOT).
            '  à lexcetion des clauses se trouvants entre parenthétese
            For i = 0 To ListIndexArray.Count - 1
                If (CInt(ListIndexArray(i)(0)) <> -1) AndAlso
                    Not clauseInCriteria(SqlString.Substring(IndexBegin + 7, ListIndexArray(i)(0))) Then
                    IndexNext = ListIndexArray(i)(0)
                    Exit For
                End If
            Next
            ' 0 means no closing keyword was found, so the condition runs to the end of the text.
            If IndexNext = 0 Then ' il n'y a plus de clauses apres WHERE
                TraceHelp.FinTrace(Me.GetType.ToString, "getSQLConditionString")
                Return SqlString.Substring(IndexBegin + 1).Trim  ' on positionne l'index de la chaine SQL
            End If
            '   en fin de chaine.
            TraceHelp.FinTrace(Me.GetType.ToString, "getSQLConditionString")
            ' Example: in "select * from t where (a = 1) order by a", ORDER BY is at 8 after "
            ' where ". Taking 15 characters gives "where (a = 1)".
            Return SqlString.Substring(IndexBegin, IndexNext + 7).Trim
        End Function

        ''' <summary>
        ''' True when the text has more "(" than ")", meaning its end lies inside an open
        ''' parenthesis.
        ''' </summary>
        Private Function clauseInCriteria(criteriaString As String) As Boolean
            ' Ici (1) (( toto ) or ( titi ))))
            ' Ici (1)  tuotis ( toto ) not      =>  Return true
            Dim countOpen As Integer = 0
            Dim countClose As Integer = 0
            TraceHelp.DebutTrace(Me.GetType.ToString, "clauseInCriteria")
            For i = 0 To criteriaString.Length - 1
                If criteriaString.Substring(i, 1) = "(" Then
                    countOpen += 1
                End If
                If criteriaString.Substring(i, 1) = ")" Then
                    countClose += 1
                End If
            Next
            If countOpen > countClose Then
                TraceHelp.FinTrace(Me.GetType.ToString, "clauseInCriteria")
                Return True
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "clauseInCriteria")
                Return False
            End If
        End Function

        ''' <summary>
        ''' Each entry is {position of the keyword's first letter in SqlString, enum name}, sorted
        ''' by position. tmpSqlString is not reset between names, so a keyword is found only after
        ''' the earlier names' last match.
        ''' </summary>
        Private Function getIndexSQLClauseList(SqlString As String, Optional isClauseSelect As Boolean = False) As List(Of Object())
            ' Retourne une liste de array [index de la clause la chaine SQL, nom de la clause].
            ' Les index sont orginise de facon cumulative.
            ' Ex. SqlString.Substring(IndexOfClause)
            Dim ListIndexArray As New List(Of Object())
            Dim tmpSqlString As String = String.Empty

            TraceHelp.DebutTrace(Me.GetType.ToString, "getIndexSQLClauseList")
            tmpSqlString = SqlString
            For Each sqlname In System.Enum.GetNames(GetType(eSQLClauseName))
                ' Gere les special cases "group by"
                If isClauseSelect Then
                    Do While tmpSqlString.ToLower.IndexOf(sqlname.ToLower.Replace("_", "") & " ") <> -1
                        ' Cutting just past the match lets the next IndexOf find the following
                        ' occurrence. The remainder's position minus one maps back to the
                        ' keyword's first letter, and the same holds below with +2 for the leading
                        ' space.
                        tmpSqlString = tmpSqlString.Substring(tmpSqlString.ToLower.IndexOf(sqlname.ToLower.Replace("_", "") & " ") + 1)
                        ListIndexArray.Add({SqlString.ToLower.IndexOf(tmpSqlString.ToLower) - 1, sqlname})
                    Loop
                Else
                    Do While tmpSqlString.ToLower.IndexOf(" " & sqlname.ToLower.Replace("_", " ") & " ") <> -1
                        tmpSqlString = tmpSqlString.Substring(tmpSqlString.ToLower.IndexOf(" " & sqlname.ToLower.Replace("_", " ") & " ") + 2)
                        ListIndexArray.Add({SqlString.ToLower.IndexOf(tmpSqlString.ToLower) - 1, sqlname})
                    Loop
                End If
            Next
            ' classement des index par ordre croissant.
            ListIndexArray.Sort(New sortByIndex())
            TraceHelp.FinTrace(Me.GetType.ToString, "getIndexSQLClauseList")
            Return ListIndexArray
        End Function
    End Class

    ''' <summary>
    ''' Orders arrays by their first element, which must convert to Integer.
    ''' </summary>
    Public Class sortByIndex
        Implements IComparer(Of Object())
        Function Compare(ByVal x() As Object, ByVal y() As Object) As Integer _
            Implements IComparer(Of Object()).Compare
            Return CType(x(0), Integer).CompareTo(CType(y(0), Integer))
        End Function
    End Class

End Namespace
