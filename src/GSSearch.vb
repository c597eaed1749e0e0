' Turns free-text user searches into keyword strings, and then into SQL that scores matching
' records and writes them to a result table. The keyword string uses » as a delimiter, with a
' leading + for a word that must appear and a leading - for a word that must not, e.g. "»big
' car»+fast»-old»red»". Search does all the steps in one call. The other public functions form a
' chain: GenerateSearchString, then GenerateSearchID (optionally AppendSearchString), then
' GenerateResult, then GenerateDisplay. The SearchID and SearchString from the early steps feed
' the later ones, and GenerateDisplay fills in rows that GenerateResult inserted for the same
' SearchID and ModName. Fields and weights come from a lookup table whose Description holds
' "Table|FieldExpression" and whose DispOrder holds the weight. Failures show up as text appended
' to the ByRef strError and a zero or negative return value.
Imports System.Text.RegularExpressions

Public Module GSSearch
#Region " Search functions "
    ''' <summary>
    ''' Partial rewrites the generated SQL so keywords match anywhere inside a field. Exact keeps
    ''' the space padding, so only whole words match.
    ''' </summary>
    Public Enum MatchType
        [Partial]
        Exact
    End Enum
    'Self contained Search Function
    Public Function Search(
ByVal _ConnStr As String, _
ByVal SearchString As String, _
ByVal tblSearch As String, _
ByVal tblResult As String, _
ByVal tblLookup As String, _
ByVal LookupCat As String, _
ByVal KeyField As String, _
Optional ByRef strError As String = "", _
Optional ByVal Matching As MatchType = MatchType.Partial, _
Optional ByVal SearchScope As String = Nothing) As Integer

        ' Returns the new SearchID. It returns 0, with strError set, when the text yields no
        ' keyword or the search row can't be inserted.
        Return _Search(_ConnStr, _
        SearchString, tblSearch, tblResult, tblLookup, LookupCat, KeyField, strError, Matching, SearchScope)
    End Function

    'Generate SearchString (used to pass to other overload Search Functions)
    Public Function GenerateSearchString(ByVal UserSearchText As String, Optional ByRef strError As String = "") As String

        ' Returns the »-delimited keyword string. For text that cleans down to nothing it returns
        ' "" and appends a message. If no keyword survives it returns a lone "»" and also appends
        ' a message.
        Return _GenerateSearchString(UserSearchText, strError)
    End Function

    'Generate SearchID (register SearchString to tblSearch) 
    Public Function GenerateSearchID(ByVal SearchString As String, ByVal tblSearch As String, Optional ByRef strError As String = "") As Integer

        ' Returns the new identity, or 0 or less with a message appended to strError.
        Return _GenerateSearchID(SearchString, tblSearch, strError)
    End Function

    'Append SearchString to SearchID then update tblSearch
    Public Function AppendSearchString(ByVal SearchID As Integer, ByVal SearchString As String, ByVal tblSearch As String, Optional ByRef strError As String = "") As Integer

        ' Returns the number of rows updated, so 0 means no search row has that SearchID.
        Return _AppendSearchString(SearchID, SearchString, tblSearch, strError)
    End Function

    'Generate Results using given SearchString and SearchID
    Public Function GenerateResult(
  ByVal SearchID As Integer, _
  ByVal SearchString As String, _
  ByVal tblResult As String, _
  ByVal tblLookup As String, _
  ByVal LookupCat As String, _
  ByVal ModName As String, _
  ByVal Key1 As String, _
  ByVal Key2 As String, _
  ByVal Key3 As String, _
  ByVal SQLTblSec As String, _
  ByVal SQLTblSecOn As String, _
  ByVal FKey1 As String, _
  ByVal FKey2 As String, _
  ByVal FKey3 As String, _
  ByVal RSFN As String, _
  ByVal ModConnStr As String, _
  Optional ByRef strError As String = "", _
  Optional ByVal Matching As MatchType = MatchType.Partial, _
  Optional ByVal SearchScope As String = Nothing) As Integer

        ' Key1–Key3 are SQL expressions for up to three key columns. FKey1–FKey3 and SQLTblSecOn
        ' describe an optional join to SQLTblSec. Returns the number of rows inserted, or -1 when
        ' no key expression is given.
        Return _GenerateResult(
        SearchID, _
        SearchString, _
        tblResult, _
        tblLookup, _
        LookupCat, _
        ModName, _
        Key1, _
        Key2, _
        Key3, _
        SQLTblSec, _
        SQLTblSecOn, _
        FKey1, _
        FKey2, _
        FKey3, _
        RSFN, _
        ModConnStr, _
        strError, _
        Matching, _
        SearchScope)
    End Function

    'Fill in display fields
    Public Function GenerateDisplay(
  ByVal SearchID As Integer, _
  ByVal tblResult As String, _
  ByVal ModName As String, _
  ByVal Key1 As String, _
  ByVal Key2 As String, _
  ByVal Key3 As String, _
  ByVal SQLTitle As String, _
  ByVal SQLDescription As String, _
  ByVal SQLLink As String, _
  ByVal SQLJS As String, _
  ByVal SQLOLLit As String, _
  ByVal SQLILLit As String, _
  ByVal SQLIRLit As String, _
  ByVal SQLORLit As String, _
  ByVal SQLView As String, _
  ByVal ModConnStr As String, _
  Optional ByRef strError As String = "") As Integer

        ' Only updates rows that GenerateResult inserted for the same SearchID and ModName. Each
        ' SQL* argument is an SQL expression evaluated against SQLView.
        Return _GenerateDisplay(
        SearchID, _
        tblResult, _
        ModName, _
        Key1, _
        Key2, _
        Key3, _
        SQLTitle, _
        SQLDescription, _
        SQLLink, _
        SQLJS, _
        SQLOLLit, _
        SQLILLit, _
        SQLIRLit, _
        SQLORLit, _
        SQLView, _
        ModConnStr, _
        strError)
    End Function


#Region " Self contained Search "
    ''' <summary>
    ''' Parses the raw text, registers it in tblSearch and inserts one scored row per KeyField
    ''' value, all on _ConnStr. The text is first cleaned by four regex passes: characters matching
    ''' strExcludeChar become spaces, each "quoted phrase" becomes «quoted phrase», leftover quotes
    ''' and empty «» pairs become spaces, and whitespace runs collapse to one space. For example,
    ''' red "big car" becomes red «big car».
    ''' </summary>
    Private Function _Search(
        ByVal _ConnStr As String, _
        ByVal SearchString As String, _
        ByVal tblSearch As String, _
        ByVal tblResult As String, _
        ByVal tblLookup As String, _
        ByVal LookupCat As String, _
        ByVal KeyField As String, _
        ByRef strError As String, _
        ByVal Matching As MatchType, _
        ByVal SearchScope As String) As Integer

        'Remove Non-AlphaNum Characters
        Dim s1 As String = Regex.Replace( _
        Regex.Replace( _
        Regex.Replace( _
        Regex.Replace(SearchString, GlobalSearchMod.strExcludeChar, " "), _
        """([^""]*)""", "«$1»"), _
        """|«\s*»", " "), _
        "\s+", " ")

        'Invalid search string
        If Len(s1) = 0 Then
            ' This path appends to strError, whereas the later failure paths in this function
            ' overwrite it.
            strError = strError & "Invalid search string. Please refine your search string."
            Return 0
        End If

        ' Starts as a lone », and every entry is followed by ». Each keyword therefore sits
        ' between two » marks, so the duplicate checks can match »word» without hitting part of a
        ' longer entry.
        Dim sIncludeKeywords As String
        Dim sSQL As String
        'Take all the exact keywords between «»s and store into sIncludeKeywords
        sIncludeKeywords = "»"
        ' The loop walks matches from s1 as it was when Match ran, while each pass removes only
        ' the first «phrase» still in s1. A phrase given twice is stored once, and both copies are
        ' removed. Example: "red «big car»" leaves "»big car»" stored and "red " in s1.
        Dim m As Match = Regex.Match(s1, "«([^»]+)»")
        Do While m.Success
            'Add to sIncludeKeywords if sIncludeKeywords has no duplicates
            If Not Regex.IsMatch(sIncludeKeywords, "»" & Regex.Escape(m.Groups(1).Value) & "»", RegexOptions.IgnoreCase) Then sIncludeKeywords = sIncludeKeywords & m.Groups(1).Value & "»"
            'Remove from search string
            s1 = Replace(s1, "«" & m.Groups(1).Value & "»", "", 1, 1)
            m = m.NextMatch()
        Loop

        'Take all included words and store into sIncludeKeywords
        m = Regex.Match(s1, "\s(\+([^ ]+))")
        ' Group 1 is the signed token and group 2 the bare word. The pattern needs whitespace
        ' before the +, and the token runs to the next space. If the word is already stored bare
        ' or with a +, that entry is rewritten as +word, so only one entry remains; "»fast»"
        ' becomes "»+fast»".
        Do While m.Success
            'Add to sIncludeKeywords if sIncludeKeywords has no duplicates
            If Not Regex.IsMatch(sIncludeKeywords, "»\+?" & Regex.Escape(m.Groups(2).Value) & "»", RegexOptions.IgnoreCase) Then
                sIncludeKeywords = sIncludeKeywords & m.Groups(1).Value & "»"
            Else
                'Replace the existing keyword with the included one
                sIncludeKeywords = Regex.Replace(sIncludeKeywords, "»\+?" & Regex.Escape(m.Groups(2).Value) & "»", "»" & m.Groups(1).Value & "»", RegexOptions.IgnoreCase)
            End If
            'Remove from search string
            s1 = Replace(s1, m.Groups(1).Value, "", 1, 1)
            m = m.NextMatch()
        Loop
        'Take all excluded words and store into sIncludeKeywords
        m = Regex.Match(s1, "\s(-([^ ]+))")
        ' There are three cases. An unseen word is added as -word. A word stored as +word has that
        ' entry removed and -word is not added, so the two cancel. A word stored bare or as -word
        ' is rewritten as -word.
        Do While m.Success
            'Add to sIncludeKeywords if sIncludeKeywords has no duplicates
            If Not Regex.IsMatch(sIncludeKeywords, "»[+\-]?" & Regex.Escape(m.Groups(2).Value) & "»", RegexOptions.IgnoreCase) Then
                sIncludeKeywords = sIncludeKeywords & m.Groups(1).Value & "»"
            ElseIf Regex.IsMatch(sIncludeKeywords, "»\+" & Regex.Escape(m.Groups(2).Value) & "»", RegexOptions.IgnoreCase) Then
                'The same word is also included, drop the included word
                'Replace only the exact string (eg. +O4 -O404 or -O404 +O4 only matches +O4)
                sIncludeKeywords = Regex.Replace(sIncludeKeywords, "»\+" & Regex.Escape(m.Groups(2).Value) & "»", "»", RegexOptions.IgnoreCase)
            Else
                'Replace the existing keyword with the excluded one
                sIncludeKeywords = Regex.Replace(sIncludeKeywords, "»-?" & Regex.Escape(m.Groups(2).Value) & "»", "»" & m.Groups(1).Value & "»", RegexOptions.IgnoreCase)
            End If
            'Remove from search string
            s1 = Replace(s1, m.Groups(1).Value, "", 1, 1)
            m = m.NextMatch()
        Loop
        'Remove exclude words
        Dim s2 As String = Trim(Regex.Replace(" " & s1.Replace(" ", "  ") & " ", GlobalSearchMod.strExcludeList, " "))
        ' s2 is what remains of s1 after the exclude-list pattern. Every space is doubled and the
        ' text is padded at both ends first, so each word has its own space on both sides. Words
        ' already stored, signed or not, are skipped.
        If Len(s2) > 0 Then
            Dim _s1 As String
            For Each _s1 In Regex.Split(s2, "\s+")
                'Add to sIncludeKeywords if sIncludeKeywords has no duplicates
                If Not Regex.IsMatch(sIncludeKeywords, "»[+\-]?" & Regex.Escape(_s1) & "»", RegexOptions.IgnoreCase) Then sIncludeKeywords = sIncludeKeywords & _s1 & "»"
            Next
        End If

        'If no keyword is found, add the leftover keywords to sIncludeKeywords 
        If Len(sIncludeKeywords) = 1 Then
            Dim _s2 As String
            For Each _s2 In Regex.Split(Trim(s1), "\s+")
                'Add to sIncludeKeywords if sIncludeKeywords has no duplicates
                If Not Regex.IsMatch(sIncludeKeywords, "»" & Regex.Escape(_s2) & "»", RegexOptions.IgnoreCase) Then sIncludeKeywords = sIncludeKeywords & _s2 & "»"
            Next
        End If

        ' Still nothing searchable. Here strError is overwritten, not appended to.
        If Len(sIncludeKeywords) = 1 Then
            strError = "Invalid search string. Please refine your search string."
            Return 0
        End If

        Dim UniqueSearchID As Integer

        'Clean up old or stale records
        sSQL = "DELETE FROM " & tblSearch & " WHERE SearchOn < DATEADD(dd,-2,GETDATE())"
        ' Each registration first purges search rows whose SearchOn is more than two days before
        ' the database's current time. The outcome of the delete is not inspected.
        ExecSQLNonQueryCustom(sSQL, _ConnStr, 240, False, "")

        'Always insert to record SearchString in tblSearch
        sSQL = "INSERT INTO " & tblSearch & " (SearchString) Values (" & SQLQuotes(sIncludeKeywords, DBType.DBStringN) & ");SELECT SCOPE_IDENTITY();"
        ' INSERT and SELECT SCOPE_IDENTITY() run as one batch, so the scalar is the identity of
        ' the row just inserted. The 0 fallback turns a missing value into the failure case below.
        UniqueSearchID = NZInt(ExecSQLScalarCustom(sSQL, _ConnStr, 240, False, ""), 0)
        If UniqueSearchID <= 0 Then
            strError = "Error inserting into " & tblSearch
            Return 0
        End If

        'Resolve include keywords and exclude keywords
        Dim sWhere, sWhere_PlusQuery, sWhere_Query, sWhere_MinusQuery As String
        Dim bIsEmptySearchString As Boolean
        Dim sQueryPoints As String
        Dim iCntPositiveKeyword As Integer
        Dim bNoInclusions As Boolean

        ' These fragments are templates. «Fields» stands for a field expression, and in the score
        ' «Points» stands for a weight; both are filled in per lookup row later.
        sWhere_PlusQuery = ""
        sWhere_MinusQuery = ""
        sWhere_Query = ""
        sQueryPoints = ""
        iCntPositiveKeyword = 0
        bNoInclusions = False
        ' Mid strips the outer » from each end, e.g. "»big car»+fast»-old»red»" becomes "big
        ' car»+fast»-old»red", which splits into four tokens.
        For Each _s As String In Regex.Split(Mid(sIncludeKeywords, 2, Len(sIncludeKeywords) - 2), "»")
            ' A token starting with + or - followed by text is a required or forbidden word;
            ' anything else is a plain keyword. Padding both sides with spaces, as in ' '+F+' '
            ' LIKE '% red %', makes the match whole-word. Example: "red" hits "a red car" but not
            ' "bored".
            If Regex.IsMatch(_s, "^[+\-][^»]+") Then
                Select Case Left(_s, 1)
                    Case "+"
                        ' Required words are joined with AND, so a row must contain every one of
                        ' them in the same field.
                        sWhere_PlusQuery = sWhere_PlusQuery & " AND ' '+«Fields»+' ' LIKE " & SQLQuotes("% " & Mid(_s, 2) & " %", DBType.DBStringN)
                    Case "-"
                        sWhere_MinusQuery = sWhere_MinusQuery & " OR ' '+«Fields»+' ' LIKE " & SQLQuotes("% " & Mid(_s, 2) & " %", DBType.DBStringN)
                End Select
            Else
                ' Plain keywords are joined with OR, and each also adds its own CASE term to the
                ' score.
                sWhere_Query = sWhere_Query & " OR ' '+«Fields»+' ' LIKE " & SQLQuotes("% " & _s & " %", DBType.DBStringN)
                sQueryPoints = sQueryPoints & "+CASE WHEN ' '+«Fields»+' ' LIKE " & SQLQuotes("% " & _s & " %", DBType.DBStringN) & " THEN «Points» ELSE 0 END"
                iCntPositiveKeyword = iCntPositiveKeyword + 1
            End If
        Next

        'If the search string is empty (no positive keyword and no "+" keyword)
        bIsEmptySearchString = (Len(sWhere_Query) + Len(sWhere_PlusQuery)) = 0

        ' Mid drops the leading + of the first CASE term. With no plain keyword, the score is the
        ' literal 0.
        If iCntPositiveKeyword > 0 Then sQueryPoints = Mid(sQueryPoints, 2) Else sQueryPoints = "0"
        sWhere = sWhere_PlusQuery
        ' With at least one required word, the WHERE is the AND chain minus its leading " AND " (5
        ' characters), and each matched plain keyword is worth a flat 5 per field. Without one,
        ' bNoInclusions is set, the WHERE is the OR chain minus its leading " OR " (4 characters),
        ' and the score flips to NOT LIKE. In that case each missing keyword later costs the field
        ' weight divided by the keyword count.
        If Len(sWhere) > 5 Then
            sWhere = Mid(sWhere, 6)
            sQueryPoints = Replace(sQueryPoints, "«Points»", "5")
        Else
            bNoInclusions = True
            sWhere = Mid(sWhere_Query, 5)
            ' Example: weight 10, two plain keywords, and a field holding only one of them. The
            ' Points term adds 10 and the missing keyword adds 10 / -2.0 = -5, so that field
            ' contributes 5.
            sQueryPoints = Replace(sQueryPoints, " LIKE ", " NOT LIKE ")
        End If
        ' Forbidden words are ORed onto the positive condition so that rows containing them are
        ' still selected and can be flagged by Exclude. With only forbidden words, the WHERE is
        ' just their OR chain.
        If Len(sWhere) > 0 Then
            sWhere = "(" & sWhere & ")" & sWhere_MinusQuery
        Else
            sWhere = Mid(sWhere_MinusQuery, 5)
        End If
        ' Becomes the per-field exclusion test. "0" marks that there is none, and the code below
        ' compares against that exact text.
        If Len(sWhere_MinusQuery) > 3 Then
            sWhere_MinusQuery = Mid(sWhere_MinusQuery, 4)
        Else
            sWhere_MinusQuery = "0"
        End If

        Dim sSearchScopeString As String = ""
        ' A pipe-separated scope such as "A|B" becomes " AND (LookupKey LIKE 'A|%' OR LookupKey
        ' LIKE 'B|%')". This keeps only lookup rows whose key starts with one of the listed
        ' prefixes; Mid drops the first " OR ".
        If Len(SearchScope) > 0 Then
            For Each _scope As String In Split(SearchScope, "|")
                sSearchScopeString &= " OR LookupKey LIKE " & SQLQuotes(_scope & "|%", DBType.DBStringN)
            Next
            sSearchScopeString = " AND (" & Mid(sSearchScopeString, 5) & ")"
        End If

        ' Ordering by Description keeps all rows of one table adjacent, which the grouping loop
        ' below depends on.
        sSQL = "SELECT Description as tblFields, DispOrder as Points FROM " & tblLookup & " WHERE LookupCat = " & SQLQuotes(LookupCat, DBType.DBStringN) & sSearchScopeString & " ORDER BY Description"
        Dim dtSearchFields As New DataTable
        ExecSQLDRCustom(sSQL, dtSearchFields, _ConnStr, 240, False, "")

        sSQL = ""
        ' CurrentTblName is the table whose fields are being gathered. The accumulators hold that
        ' table's Points, Bonus, Exclude and WHERE expressions.
        Dim CurrentTblName As String = ""
        Dim sIgnoreExcludeQuery As String = ""
        Dim sPositiveWhere As String = ""
        Dim sUnion As String = ""
        Dim sExcludeQuery As String = ""
        Dim tblFields, TblName, FieldsName, sPositiveQuery, sNegativeQuery As String
        Dim j As Integer
        For Each dr As DataRow In dtSearchFields.Rows
            tblFields = NZStr(dr("tblFields"), "")
            ' Description must contain a |. j is its position; the table name is the text before
            ' it and the field expression the text after it.
            j = InStr(tblFields, "|")
            TblName = Left(tblFields, j - 1)
            FieldsName = Mid(tblFields, j + 1)
            ' The same templates serve every field, with the field expression put in place of
            ' «Fields».
            sPositiveQuery = Replace(sWhere, "«Fields»", FieldsName)
            sNegativeQuery = Replace(sWhere_MinusQuery, "«Fields»", FieldsName)

            ' The first row always takes the Else branch because CurrentTblName starts empty,
            ' and the length check there skips the flush.
            If TblName = CurrentTblName Then
                ' This is another field of the same table, so its terms are added to the running
                ' sums with + and its conditions are ORed in. The result is one SELECT per table
                ' covering all its fields.
                If bNoInclusions Then
                    ' Without required words the weight is added for every selected row. The Bonus
                    ' then subtracts for each keyword missing from this field.
                    sIgnoreExcludeQuery &= "+" & NZStr(dr("Points"), "")
                Else
                    sIgnoreExcludeQuery &= "+CASE WHEN " & sPositiveQuery & " THEN " & NZStr(dr("Points"), "") & " ELSE 0 END"
                End If
                ' «Points» survives in the score only when there are no required words. It becomes
                ' "weight / -n.0", e.g. "10 / -2.0", and the .0 keeps the division from truncating
                ' to an integer.
                sUnion &= "+" & Replace(Replace(sQueryPoints, "«Points»", NZStr(dr("Points"), "") & " / -" & iCntPositiveKeyword & ".0"), "«Fields»", FieldsName)
                ' NegativeQuery is "0" either for every row or for none, since all rows come from
                ' one template. Only real conditions are ORed in.
                If sNegativeQuery <> "0" Then
                    sExcludeQuery &= " OR " & sNegativeQuery
                End If
                sPositiveWhere &= " OR " & sPositiveQuery
            Else
                ' A new table name closes the previous table as one UNION ALL branch. Its Exclude
                ' is 1 for rows holding a forbidden word in any of that table's fields.
                If Len(CurrentTblName) > 0 Then
                    If sExcludeQuery <> "0" Then sExcludeQuery = "CASE WHEN " & sExcludeQuery & " THEN 1 ELSE 0 END"
                    ' With no plain or required word there is no WHERE, so every row of the table
                    ' is scored and only Exclude filters it.
                    sSQL &= " UNION ALL SELECT " & UniqueSearchID & " AS SearchID, " & KeyField & ", " & sIgnoreExcludeQuery & " AS Points, " & sUnion & " AS Bonus, " & sExcludeQuery & " AS Exclude FROM " & CurrentTblName & IIf(bIsEmptySearchString, "", " WHERE " & sPositiveWhere)
                End If

                ' Start the accumulators afresh from this row for the new table.
                If bNoInclusions Then
                    sIgnoreExcludeQuery = NZStr(dr("Points"), "")
                Else
                    sIgnoreExcludeQuery = "CASE WHEN " & sPositiveQuery & " THEN " & NZStr(dr("Points"), "") & " ELSE 0 END"
                End If
                sUnion = Replace(Replace(sQueryPoints, "«Points»", NZStr(dr("Points"), "") & " / -" & iCntPositiveKeyword & ".0"), "«Fields»", FieldsName)
                sExcludeQuery = sNegativeQuery
                sPositiveWhere = sPositiveQuery
                CurrentTblName = TblName
            End If
        Next

        ' The last table is never closed inside the loop, so its branch is emitted here in the
        ' same way.
        If sExcludeQuery <> "0" Then sExcludeQuery = "CASE WHEN " & sExcludeQuery & " THEN 1 ELSE 0 END"
        sSQL &= " UNION ALL SELECT " & UniqueSearchID & " AS SearchID, " & KeyField & ", " & sIgnoreExcludeQuery & " AS Points, " & sUnion & " AS Bonus, " & sExcludeQuery & " AS Exclude FROM " & CurrentTblName & IIf(bIsEmptySearchString, "", " WHERE " & sPositiveWhere)

        ' Mid(sSQL, 12) removes the first " UNION ALL " (11 characters). Branches for the same key
        ' from different tables are summed into PercentMatch, and HAVING SUM(Exclude) = 0 drops a
        ' key if any branch flagged a forbidden word.
        sSQL = "INSERT INTO " & tblResult & " (SearchID, " & KeyField & ", PercentMatch) SELECT SearchID, " & KeyField & ", SUM(Points + Bonus) AS PercentMatch FROM (" & Mid(sSQL, 12) & ") tbResult GROUP BY SearchID, " & KeyField & " HAVING SUM(Exclude) = 0"

        'Additional Filter for precise matching
        If Matching = MatchType.Partial Then
            ' The rewrite works on the whole statement text, so it reaches every LIKE built above.
            ' It unwraps each ' '+expr+' ' to expr and turns each N'% word %' pattern into
            ' N'%word%'. Keywords then match inside words, so "red" also hits "bored".
            sSQL = Replace( _
            Regex.Replace( _
            Regex.Replace(sSQL, "'\s'\+(.+?)\+'\s'", "$1"), _
            "N'%\s(.+?)\s%'", "N'%$1%'"), _
            "' » '", "'»'")
        End If

        ' The SearchID is returned whether or not any rows were inserted.
        ExecSQLNonQueryCustom(sSQL, _ConnStr, 240, False, "")

        'Return SearchID
        Return UniqueSearchID
    End Function
#End Region

#Region " Generate SearchString "
    ''' <summary>
    ''' Applies the same four cleanup passes and keyword rules as _Search but touches no database,
    ''' so the string can be registered and reused across several GenerateResult calls.
    ''' </summary>
    Private Function _GenerateSearchString(ByVal UserSearchText As String, ByRef strError As String) As String
        'Remove Non-AlphaNum Characters
        Dim s1 As String = Regex.Replace( _
        Regex.Replace( _
        Regex.Replace( _
        Regex.Replace(UserSearchText, GlobalSearchMod.strExcludeChar, " "), _
        """([^""]*)""", "«$1»"), _
        """|«\s*»", " "), _
        "\s+", " ")

        'Invalid search string
        If Len(s1) = 0 Then
            ' Later steps strip one » from each end of the keyword string, so callers should stop
            ' on this "" rather than pass it on.
            strError = strError & "Invalid search string. Please refine your search string."
            Return ""
        End If

        'Take all the exact keywords between «»s and store into IncludeKeywords
        Dim IncludeKeywords As String

        ' Same framing as in _Search: a lone » to start, and » after every entry.
        IncludeKeywords = "»"
        Dim m As Match = Regex.Match(s1, "«([^»]+)»")
        Do While m.Success
            'Add to IncludeKeywords if IncludeKeywords has no duplicates
            If Not Regex.IsMatch(IncludeKeywords, "»" & Regex.Escape(m.Groups(1).Value) & "»", RegexOptions.IgnoreCase) Then IncludeKeywords = IncludeKeywords & m.Groups(1).Value & "»"
            'Remove from search string
            s1 = Replace(s1, "«" & m.Groups(1).Value & "»", "", 1, 1)
            m = m.NextMatch()
        Loop

        'Take all included words and store into IncludeKeywords
        m = Regex.Match(s1, "\s?(\+([^ +\-]+))")
        ' Unlike _Search, the whitespace before + is optional and a word stops at a space, + or -.
        ' A leading "+fast" is therefore picked up, and "x+y-z" yields +y here, -z in the next
        ' loop and x as a plain keyword.
        Do While m.Success
            'Edge Case: Sometimes + will be used as part of the search text
            'Assuming that most users do not use complicated regular expression search

            'Add to IncludeKeywords if IncludeKeywords has no duplicates
            If Not Regex.IsMatch(IncludeKeywords, "»\+?" & Regex.Escape(m.Groups(2).Value) & "»", RegexOptions.IgnoreCase) Then
                IncludeKeywords = IncludeKeywords & m.Groups(1).Value & "»"
            Else
                'Replace the existing keyword with the included one
                IncludeKeywords = Regex.Replace(IncludeKeywords, "»\+?" & Regex.Escape(m.Groups(2).Value) & "»", "»" & m.Groups(1).Value & "»", RegexOptions.IgnoreCase)
            End If
            'Remove from search string
            s1 = Replace(s1, m.Groups(1).Value, "", 1, 1)
            m = m.NextMatch()
        Loop

        'Take all excluded words and store into IncludeKeywords
        m = Regex.Match(s1, "\s?(-([^ +\-]+))")
        ' Same three-way rule as in _Search. Example: "car +old -old" ends as "»car»", while "fast
        ' -fast" keeps only -fast because the plain word is skipped once its signed form is
        ' stored.
        Do While m.Success
            'Add to IncludeKeywords if IncludeKeywords has no duplicates
            If Not Regex.IsMatch(IncludeKeywords, "»[+\-]?" & Regex.Escape(m.Groups(2).Value) & "»", RegexOptions.IgnoreCase) Then
                'Edge Case: Sometimes - will be used as part of the search text
                'Assuming that most users do not use complicated regular expression search

                IncludeKeywords = IncludeKeywords & m.Groups(1).Value & "»"
            ElseIf Regex.IsMatch(IncludeKeywords, "»\+" & Regex.Escape(m.Groups(2).Value) & "»", RegexOptions.IgnoreCase) Then
                'The same word is also included, drop the included word
                'Replace only the exact string (eg. +O4 -O404 or -O404 +O4 only matches +O4)
                IncludeKeywords = Regex.Replace(IncludeKeywords, "»\+" & Regex.Escape(m.Groups(2).Value) & "»", "»", RegexOptions.IgnoreCase)
            Else
                'Replace the existing keyword with the excluded one
                IncludeKeywords = Regex.Replace(IncludeKeywords, "»-?" & Regex.Escape(m.Groups(2).Value) & "»", "»" & m.Groups(1).Value & "»", RegexOptions.IgnoreCase)
            End If
            'Remove from search string
            s1 = Replace(s1, m.Groups(1).Value, "", 1, 1)
            m = m.NextMatch()
        Loop

        'Remove exclude words
        Dim s2 As String = Trim(Regex.Replace(" " & s1.Replace(" ", "  ") & " ", GlobalSearchMod.strExcludeList, " "))
        ' Each word that survives the exclude list is stored unless it is already present with or
        ' without a sign.
        If Len(s2) > 0 Then
            For Each _s1 As String In Regex.Split(s2, "\s+")
                'Add to IncludeKeywords if IncludeKeywords has no duplicates
                If Not Regex.IsMatch(IncludeKeywords, "»[+\-]?" & Regex.Escape(_s1) & "»", RegexOptions.IgnoreCase) Then IncludeKeywords = IncludeKeywords & _s1 & "»"
            Next
        End If

        'If no keyword is found, add the leftover keywords to IncludeKeywords 
        If Len(IncludeKeywords) = 1 Then
            For Each _s2 As String In Regex.Split(Trim(s1), "\s+")
                'Add to IncludeKeywords if IncludeKeywords has no duplicates
                If Not Regex.IsMatch(IncludeKeywords, "»" & Regex.Escape(_s2) & "»", RegexOptions.IgnoreCase) Then IncludeKeywords = IncludeKeywords & _s2 & "»"
            Next
        End If

        ' An unusable string still comes back as a lone », with the message appended.
        If Len(IncludeKeywords) = 1 Then strError = strError & "Invalid search string. Please refine your search string."

        Return IncludeKeywords
    End Function
#End Region

#Region " Generate SearchID "
    Private Function _GenerateSearchID(ByVal SearchString As String, ByVal tblSearch As String, ByRef strError As String) As Integer
        Dim UniqueSearchID As Integer

        'Clean up old or stale records
        Dim sSQL As String = "DELETE FROM " & tblSearch & " WHERE SearchOn < DATEADD(dd,-2,GETDATE())"
        ' Uses the default-connection helpers, not a passed connection string, and purges entries
        ' more than two days old before inserting.
        ExecSQLNonQuery(sSQL, 240, False, "")

        'Always insert to record SearchString in tblSearch
        sSQL = "INSERT INTO " & tblSearch & " (SearchString) Values (" & SQLQuotes(SearchString, DBType.DBStringN) & ");SELECT SCOPE_IDENTITY();"
        ' The value is returned either way. Zero or less signals failure and adds a message to
        ' strError.
        UniqueSearchID = NZInt(ExecSQLScalar(sSQL, 240, False, ""), 0)
        If UniqueSearchID <= 0 Then strError = strError & "Error inserting into " & tblSearch

        Return UniqueSearchID
    End Function
#End Region

#Region " Append to SearchString "
    ''' <summary>
    ''' Concatenates onto the SearchString already stored for SearchID, on the default connection.
    ''' The added text should therefore keep the » framing that _GenerateResult expects when it
    ''' strips one » from each end.
    ''' </summary>
    Private Function _AppendSearchString(ByVal SearchID As Integer, ByVal SearchString As String, ByVal tblSearch As String, ByRef strError As String) As Integer

        'Record SearchString to tblSearch
        Dim sSQL As String = "UPDATE " & tblSearch & " SET SearchString = SearchString + " & SQLQuotes(SearchString, DBType.DBStringN) & " WHERE SearchID = " & SearchID
        ' ret is the number of affected rows from the helper.
        Dim ret As Integer = ExecSQLNonQuery(sSQL, 240, False, "")
        If ret <= 0 Then strError = strError & "Error updating " & tblSearch

        Return ret
    End Function
#End Region

#Region " Generate Results "
    ''' <summary>
    ''' Uses the same scoring scheme as _Search, with these differences: each branch selects up to
    ''' three key expressions, rows are tagged with ModName, the work runs on ModConnStr, and rows
    ''' can be restricted through a joined security table.
    ''' </summary>
    Private Function _GenerateResult(
  ByVal SearchID As Integer, _
  ByVal SearchString As String, _
  ByVal tblResult As String, _
  ByVal tblLookup As String, _
  ByVal LookupCat As String, _
  ByVal ModName As String, _
  ByVal Key1 As String, _
  ByVal Key2 As String, _
  ByVal Key3 As String, _
  ByVal SQLTblSec As String, _
  ByVal SQLTblSecOn As String, _
  ByVal FKey1 As String, _
  ByVal FKey2 As String, _
  ByVal FKey3 As String, _
  ByVal RSFN As String, _
  ByVal ModConnStr As String, _
  ByRef strError As String, _
  ByVal Matching As MatchType, _
  ByVal SearchScope As String) As Integer

        'Default, there is no result
        _GenerateResult = -1

        ' At least one key expression is required; otherwise the function returns -1 without
        ' running any SQL.
        If Len(Key1) + Len(Key2) + Len(Key3) = 0 Then
            strError = strError & "Invalid key field"
            Exit Function
        End If

        'Generate result and insert to tblResult
        Dim ModClientPass As String
        Dim ModFields As String
        Dim sKeyFields As String
        Dim CurrentTblName As String
        Dim sWhere_PlusQuery, sWhere_MinusQuery, sWhere, sWhere_Query As String
        Dim sUnion As String
        Dim tblFields As String
        Dim IgnoreExcludeQuery As String
        Dim PositiveQuery As String
        Dim CurrentPositiveQuery As String
        Dim NegativeQuery As String
        Dim CurrentNegativeQuery As String
        Dim bIsEmptySearchString As Boolean
        Dim QueryPoints As String
        Dim TblName As String
        Dim iCntPositiveKeyword As Integer
        Dim bNoInclusions As Boolean
        Dim SearchScopeString, _sSQL, sSQL As String

        ModFields = ""
        ' Each given FKey becomes a condition comparing a key column of the derived table aliased
        ' tblResult with that expression. SQLTblSecOn adds one more condition, and every piece
        ' starts with " AND ".
        ModClientPass = IIf(Len(FKey1) = 0, "", " AND tblResult.Key1 = " & FKey1) &
        IIf(Len(FKey2) = 0, "", " AND tblResult.Key2 = " & FKey2) &
        IIf(Len(FKey3) = 0, "", " AND tblResult.Key3 = " & FKey3) &
        IIf(Len(SQLTblSecOn) > 0, " AND " & SQLTblSecOn, "")
        ' With conditions present and SQLTblSec given, the leading " AND " is dropped and the
        ' conditions become the ON clause of an inner join to SQLTblSec, aliased tblSec. Every
        ' {{RS}} in it, matched case-insensitively, is replaced by the recipient query string
        ' built for the current login ID and RSFN.
        If Len(ModClientPass) > 5 And Len(SQLTblSec) > 0 Then
            'Use sec view
            ModClientPass = Replace(" INNER JOIN " & SQLTblSec & " tblSec ON " & Mid(ModClientPass, 6), "{{RS}}", IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID(), RSFN), 1, -1, CompareMethod.Text)
            ModFields = IIf(Len(FKey1) > 0, ", " & FKey1, "") & IIf(Len(FKey2) > 0, ", " & FKey2, "") & IIf(Len(FKey3) > 0, ", " & FKey3, "")
        End If

        ' Missing keys become '' so every UNION ALL branch has the same three key columns.
        ' Example: Key1 "ID" alone gives "ID AS Key1, '' AS Key2, '' AS Key3".
        sKeyFields = IIf(Len(Key1) = 0, "''", Key1) & " AS Key1, " & IIf(Len(Key2) = 0, "''", Key2) & " AS Key2, " & IIf(Len(Key3) = 0, "''", Key3) & " AS Key3"
        Dim j As Integer
        Dim FieldsName As String

        sWhere_PlusQuery = ""
        sWhere_MinusQuery = ""
        sWhere_Query = ""
        QueryPoints = ""
        iCntPositiveKeyword = 0
        bNoInclusions = False
        bIsEmptySearchString = False
        'Take away the starting and ending »
        For Each _s As String In Regex.Split(Mid(SearchString, 2, Len(SearchString) - 2), "»")
            If Regex.IsMatch(_s, "^[+\-][^»]+") Then
                'Includes or exclude word(s)
                Select Case Left(_s, 1)
                    Case "+"
                        'Includes
                        sWhere_PlusQuery = sWhere_PlusQuery & " AND ' '+«Fields»+' ' LIKE " & SQLQuotes("% " & Mid(_s, 2) & " %", DBType.DBStringN)
                    Case "-"
                        'Excludes
                        sWhere_MinusQuery = sWhere_MinusQuery & " OR ' '+«Fields»+' ' LIKE " & SQLQuotes("% " & Mid(_s, 2) & " %", DBType.DBStringN)
                End Select
            Else
                'Normal keyword
                sWhere_Query = sWhere_Query & " OR ' '+«Fields»+' ' LIKE " & SQLQuotes("% " & _s & " %", DBType.DBStringN)
                QueryPoints = QueryPoints & "+CASE WHEN ' '+«Fields»+' ' LIKE " & SQLQuotes("% " & _s & " %", DBType.DBStringN) & " THEN «Points» ELSE 0 END"
                iCntPositiveKeyword = iCntPositiveKeyword + 1
            End If
        Next

        'If there is no include words and no normal words
        bIsEmptySearchString = (Len(sWhere_Query) + Len(sWhere_PlusQuery)) = 0

        ' With no plain keyword the score expression is the literal 0.
        If iCntPositiveKeyword > 0 Then
            QueryPoints = Mid(QueryPoints, 2)
        Else
            QueryPoints = "0"
        End If

        sWhere = sWhere_PlusQuery
        ' Same flat-5 versus weight-divided-by-count choice as in _Search, driven by whether any
        ' required word exists.
        If Len(sWhere) > 5 Then
            sWhere = Mid(sWhere, 6)
            QueryPoints = Replace(QueryPoints, "«Points»", "5")
        Else
            bNoInclusions = True
            sWhere = Mid(sWhere_Query, 5)
            QueryPoints = Replace(QueryPoints, " LIKE ", " NOT LIKE ")
        End If
        If Len(sWhere) > 0 Then
            sWhere = "(" & sWhere & ")" & sWhere_MinusQuery
        Else
            sWhere = Mid(sWhere_MinusQuery, 5)
        End If
        ' As in _Search, "0" is the marker for no forbidden words.
        If Len(sWhere_MinusQuery) > 3 Then
            sWhere_MinusQuery = Mid(sWhere_MinusQuery, 4)
        Else
            sWhere_MinusQuery = "0"
        End If

        SearchScopeString = ""
        If Len(SearchScope) > 0 Then
            For Each _scope As String In Split(SearchScope, "|")
                SearchScopeString &= " OR LookupKey LIKE " & SQLQuotes(_scope & "|%", DBType.DBStringN)
            Next
            ' Mid drops the first " OR " of the scope conditions.
            SearchScopeString = " AND (" & Mid(SearchScopeString, 5) & ")"
        End If

        _sSQL = "SELECT Description as tblFields, DispOrder as Points FROM " & tblLookup & " WHERE LookupCat = " & SQLQuotes(LookupCat, DBType.DBStringN) & SearchScopeString & " ORDER BY Description"
        Dim dtSearchFields As New DataTable
        ' An empty lookup is logged with all parameters, and processing continues with no rows.
        If ExecSQLDRCustom(_sSQL, dtSearchFields, ModConnStr, 240, False, "") <= 0 Then
            ModuleLog("!!! _GenerateResult dtSearchFields No Results!" & vbCrLf & _
                            "Params == " &
                            "SearchID:" & SearchID &
                            ", SearchString:" & SearchString &
                            ", tblResult:" & tblResult &
                            ", tblLookup:" & tblLookup &
                            ", LookupCat:" & LookupCat &
                            ", ModName:" & ModName &
                            ", Key1:" & Key1 &
                            ", Key2:" & Key2 &
                            ", Key3:" & Key3 &
                            ", SQLTblSec:" & SQLTblSec &
                            ", SQLTblSecOn:" & SQLTblSecOn &
                            ", FKey1:" & FKey1 &
                            ", FKey2:" & FKey2 &
                            ", FKey3:" & FKey3 &
                            ", RSFN:" & RSFN &
                            ", Matching:" & Matching &
                            ", SearchScope:" & SearchScope &
                            vbCrLf & "dtSearchFields SQL Err:" & vbCrLf & _sSQL, modLogging.SeverityLvl.DebugInfo, True, True)
        End If

        sSQL = ""
        CurrentTblName = ""
        IgnoreExcludeQuery = ""
        CurrentPositiveQuery = ""
        sUnion = ""
        CurrentNegativeQuery = ""
        For Each dr As DataRow In dtSearchFields.Rows
            tblFields = NZStr(dr("tblFields"), "")
            j = InStr(tblFields, "|")
            ' The table name is trimmed here, unlike in _Search, before it is compared with
            ' CurrentTblName.
            TblName = Trim(Left(tblFields, j - 1))
            FieldsName = Mid(tblFields, j + 1)
            PositiveQuery = Replace(sWhere, "«Fields»", FieldsName)
            NegativeQuery = Replace(sWhere_MinusQuery, "«Fields»", FieldsName)

            'If the TblName is the same as previous record
            If TblName = CurrentTblName Then
                ' Same accumulation as in _Search: add this field's weight or CASE term, its share
                ' of the keyword score, and its exclusion and positive conditions.
                If bNoInclusions Then
                    IgnoreExcludeQuery = IgnoreExcludeQuery & "+" & NZStr(dr("Points"), "")
                Else
                    IgnoreExcludeQuery = IgnoreExcludeQuery & "+CASE WHEN " & PositiveQuery & " THEN " & NZStr(dr("Points"), "") & " ELSE 0 END"
                End If
                sUnion = sUnion & "+" & Replace(Replace(QueryPoints, "«Points»", NZStr(dr("Points"), "") & " / -" & iCntPositiveKeyword & ".0"), "«Fields»", FieldsName)

                If NegativeQuery <> "0" Then
                    CurrentNegativeQuery = CurrentNegativeQuery & " OR " & NegativeQuery
                End If
                CurrentPositiveQuery = CurrentPositiveQuery & " OR " & PositiveQuery

            Else
                'TblName is different(new) compared to previous record
                'To escape the 1st empty string of CurrentTblName
                If Len(CurrentTblName) > 0 Then
                    ' Closes the previous table's branch when a new table name appears.
                    If CurrentNegativeQuery <> "0" Then CurrentNegativeQuery = "CASE WHEN " & CurrentNegativeQuery & " THEN 1 ELSE 0 END"
                    sSQL &= " UNION ALL SELECT " & SearchID & " AS SearchID, " & sKeyFields & ", " & IgnoreExcludeQuery & " AS Points, " & sUnion & " AS Bonus, " & CurrentNegativeQuery & " AS Exclude FROM " & CurrentTblName & IIf(bIsEmptySearchString, "", " WHERE " & CurrentPositiveQuery)
                End If

                If bNoInclusions Then
                    IgnoreExcludeQuery = NZStr(dr("Points"), "")
                Else
                    IgnoreExcludeQuery = "CASE WHEN " & PositiveQuery & " THEN " & NZStr(dr("Points"), "") & " ELSE 0 END"
                End If
                sUnion = Replace(Replace(QueryPoints, "«Points»", NZStr(dr("Points"), "") & " / -" & iCntPositiveKeyword & ".0"), "«Fields»", FieldsName)
                CurrentNegativeQuery = NegativeQuery
                CurrentPositiveQuery = PositiveQuery
                CurrentTblName = TblName
            End If
        Next

        If CurrentNegativeQuery <> "0" Then CurrentNegativeQuery = "CASE WHEN " & CurrentNegativeQuery & " THEN 1 ELSE 0 END"

        ' The last table's branch is emitted after the loop.
        sSQL &= " UNION ALL SELECT " & SearchID & " AS SearchID, " & sKeyFields & ", " & IgnoreExcludeQuery & " AS Points, " & sUnion & " AS Bonus, " & CurrentNegativeQuery & " AS Exclude FROM " & CurrentTblName & IIf(bIsEmptySearchString, "", " WHERE " & CurrentPositiveQuery)

        ' Mid(sSQL, 12) drops the first " UNION ALL ". The ModName literal stored on each row is
        ' what _GenerateDisplay later filters on, together with SearchID.
        sSQL = "INSERT INTO " & tblResult & " (SearchID, Key1, Key2, Key3, PercentMatch, ModName) SELECT SearchID, Key1, Key2, Key3, SUM(Points + Bonus) AS PercentMatch, " & SQLQuotes(ModName, DBType.DBStringN) & " FROM (" & Mid(sSQL, 12) & ") tblResult" & ModClientPass & " GROUP BY SearchID, Key1, Key2, Key3" & ModFields & " HAVING SUM(Exclude) = 0"

        'Additional Filter for precise matching
        If Matching = MatchType.Partial Then
            ' Same partial-match rewrite as in _Search, applied to the final statement text.
            sSQL = Replace( _
            Regex.Replace( _
            Regex.Replace(sSQL, "'\s'\+(.+?)\+'\s'", "$1"), _
            "N'%\s(.+?)\s%'", "N'%$1%'"), _
            "' » '", "'»'")
        End If

        ' The inserted row count is the return value. Zero or less is logged together with both
        ' the insert SQL and the lookup SQL.
        _GenerateResult = ExecSQLNonQueryCustom(sSQL, ModConnStr, 240, False, "")
        If _GenerateResult <= 0 Then
            ModuleLog("_GenerateResult No Results" & vbCrLf & _
                "Params == " &
                "SearchID:" & SearchID &
                ", SearchString:" & SearchString &
                ", tblResult:" & tblResult &
                ", tblLookup:" & tblLookup &
                ", LookupCat:" & LookupCat &
                ", ModName:" & ModName &
                ", Key1:" & Key1 &
                ", Key2:" & Key2 &
                ", Key3:" & Key3 &
                ", SQLTblSec:" & SQLTblSec &
                ", SQLTblSecOn:" & SQLTblSecOn &
                ", FKey1:" & FKey1 &
                ", FKey2:" & FKey2 &
                ", FKey3:" & FKey3 &
                ", RSFN:" & RSFN &
                ", Matching:" & Matching &
                ", SearchScope:" & SearchScope &
                vbCrLf & vbCrLf & "SQL:" & sSQL &
                vbCrLf & vbCrLf & "Search Field SQL:" & vbCrLf & _sSQL, modLogging.SeverityLvl.DebugInfo, True, True)
        End If
    End Function
#End Region

#Region " Fill in Display Fields "
    ''' <summary>
    ''' Fills the display columns of already-inserted result rows by joining tblResult to SQLView on
    ''' the key expressions.
    ''' </summary>
    Private Function _GenerateDisplay(
ByVal SearchID As Integer, _
ByVal tblResult As String, _
ByVal ModName As String, _
ByVal Key1 As String, _
ByVal Key2 As String, _
ByVal Key3 As String, _
ByVal SQLTitle As String, _
ByVal SQLDescription As String, _
ByVal SQLLink As String, _
ByVal SQLJS As String, _
ByVal SQLOLLit As String, _
ByVal SQLILLit As String, _
ByVal SQLIRLit As String, _
ByVal SQLORLit As String, _
ByVal SQLView As String, _
ByVal ModConnStr As String, _
ByRef strError As String) As Integer

        'Default, there is no result
        _GenerateDisplay = -1

        'Display
        Dim ModClientPass, sSQL As String

        ' Each key pairs the result table's KeyN column with the given expression. Example: Key1
        ' "v.ID" gives " AND <tblResult>.Key1 = v.ID".
        ModClientPass = IIf(Len(Key1) = 0, "", " AND " & tblResult & ".Key1 = " & Key1) & _
        IIf(Len(Key2) = 0, "", " AND " & tblResult & ".Key2 = " & Key2) & _
        IIf(Len(Key3) = 0, "", " AND " & tblResult & ".Key3 = " & Key3)
        ' Drops the leading " AND ". With no key, the function returns -1 before any SQL runs.
        If Len(ModClientPass) > 5 Then
            ModClientPass = Mid(ModClientPass, 6)
        Else
            strError = strError & "Invalid Keys Fields"
            Exit Function
        End If

        ' An UPDATE with a FROM and join sets each display column from its SQLView expression.
        ' Only rows for this ModName and SearchID are touched, so other modules' rows in the same
        ' search keep their values.
        sSQL = "UPDATE " & tblResult & " SET Title = " & SQLTitle & ", Description = " & SQLDescription & ", Link = " & SQLLink & ", JS = " & SQLJS & ", OLLit = " & SQLOLLit & ", ILLit = " & SQLILLit & ", IRLit = " & SQLIRLit & ", ORLit = " & SQLORLit & " FROM " & tblResult & " INNER JOIN " & SQLView & " ON " & ModClientPass & " WHERE " & tblResult & ".ModName = " & SQLQuotes(ModName, DBType.DBStringN) & " AND " & tblResult & ".SearchID = " & SearchID
        ' Returns the number of rows updated. Zero or less is logged with the statement.
        _GenerateDisplay = ExecSQLNonQueryCustom(sSQL, ModConnStr, 240, False, "")

        If _GenerateDisplay <= 0 Then ModuleLog("_GenerateDisplay SQL:" & sSQL, modLogging.SeverityLvl.DebugInfo, True, True)
    End Function
#End Region

#End Region

End Module
