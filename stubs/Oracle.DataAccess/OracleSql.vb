' Stand-in for Oracle's SQL dialect: bridges, outside string literals, what MariaDB's Oracle mode lacks.
Friend Module OracleSql

    Private ReadOnly mchrOpen As Char = ChrW(&HE000)
    Private ReadOnly mchrShut As Char = ChrW(&HE001)

    Friend Function Translate(strSql As String) As String
        ' Literals are set aside so that no rule touches their text; the empty literal is NULL, as in Oracle.
        Dim lstLiteral As New List(Of String)
        Dim strCode = Regex.Replace(strSql, "'(?:[^']|'')*'",
            Function(mtc)
                If mtc.Value = "''" Then Return "NULL"
                lstLiteral.Add(mtc.Value)
                Return mchrOpen & (lstLiteral.Count - 1) & mchrShut
            End Function)
        ' Oracle's lexer ends a number at the first letter: "500UNION ALL" is "500 UNION ALL".
        strCode = Regex.Replace(strCode, "(?<![\w.])(\d+)(?=[A-Za-z_])", "$1 ")
        strCode = Regex.Replace(strCode, "\bFROM\s+DUAL\s*,", "FROM ", RegexOptions.IgnoreCase)
        strCode = Regex.Replace(strCode, "(?<![\w:]):(\w+)", "@$1")
        strCode = KeepViewOrder(strCode)
        If strCode.Contains("(+)") Then strCode = OuterJoin(strCode)
        Return Regex.Replace(strCode, mchrOpen & "(\d+)" & mchrShut, Function(mtc) lstLiteral(CInt(mtc.Groups(1).Value)))
    End Function

    ' The (+) conditions of the outermost WHERE become LEFT JOIN <that table> ON (<those conditions>).
    Private Function OuterJoin(strCode As String) As String
        Dim intFrom = TopLevel(strCode, "FROM", 0)
        Dim intWhere = TopLevel(strCode, "WHERE", intFrom)
        Dim intEnd = {TopLevel(strCode, "GROUP\s+BY", intWhere), TopLevel(strCode, "ORDER\s+BY", intWhere), strCode.Length}.Where(Function(i) i >= 0).Min()
        Dim lstItem = SplitTop(strCode.Substring(intFrom + 4, intWhere - intFrom - 4), ",")

        ' A condition split at BETWEEN's own AND is joined again.
        Dim lstCond As New List(Of String)
        Dim blnBetween = False
        For Each strPart In SplitTop(strCode.Substring(intWhere + 5, intEnd - intWhere - 5), "\bAND\b")
            If blnBetween Then
                lstCond(lstCond.Count - 1) &= " AND " & strPart
                blnBetween = False
            Else
                lstCond.Add(strPart)
                blnBetween = TopLevel(strPart, "BETWEEN", 0) >= 0
            End If
        Next

        Dim lstOn = lstCond.Where(Function(strCond) strCond.Contains("(+)")).ToList()
        If lstOn.Any(Function(strCond) Regex.IsMatch(strCond, "\bOR\b", RegexOptions.IgnoreCase)) Then
            Throw New InvalidOperationException("ORA-01719: outer join operator (+) not allowed in operand of OR or IN")
        End If
        Dim strAlias = Regex.Match(lstOn(0), "(\w+)\s*\.\s*\w+\s*\(\+\)").Groups(1).Value
        Dim strTable = lstItem.First(Function(strItem) Regex.IsMatch(strItem, "\b" & strAlias & "\s*$", RegexOptions.IgnoreCase))
        lstItem.Remove(strTable)
        lstCond.RemoveAll(Function(strCond) strCond.Contains("(+)"))
        Return strCode.Substring(0, intFrom) & "FROM (" & String.Join(",", lstItem) & ") LEFT JOIN " & strTable &
            " ON (" & String.Join(" AND ", lstOn).Replace("(+)", "") & ") WHERE " & String.Join(" AND ", lstCond) & " " & strCode.Substring(intEnd)
    End Function

    ' MariaDB drops the ORDER BY of a derived table that has no LIMIT; Oracle keeps the order of an
    ' inline view, so such a view gets a LIMIT that holds every row.
    Private Function KeepViewOrder(strCode As String) As String
        For Each mtc In Regex.Matches(strCode, "\bORDER\s+BY\b", RegexOptions.IgnoreCase).Reverse()
            Dim intDepth = Depth(strCode, mtc.Index)
            If intDepth = 0 Then Continue For
            Dim intOpen = Enumerable.Range(0, mtc.Index).Last(Function(i) strCode(i) = "("c AndAlso Depth(strCode, i) = intDepth - 1)
            Dim intShut = Enumerable.Range(mtc.Index, strCode.Length - mtc.Index).First(Function(i) strCode(i) = ")"c AndAlso Depth(strCode, i) = intDepth)
            If Regex.IsMatch(strCode.Substring(intOpen + 1), "^\s*SELECT\b", RegexOptions.IgnoreCase) Then
                strCode = strCode.Insert(intShut, " LIMIT 18446744073709551615 ")
            End If
        Next
        Return strCode
    End Function

    Private Function TopLevel(strCode As String, strWord As String, intStart As Integer) As Integer
        For Each mtc As Match In Regex.Matches(strCode, "\b" & strWord & "\b", RegexOptions.IgnoreCase)
            If mtc.Index >= intStart AndAlso Depth(strCode, mtc.Index) = 0 Then Return mtc.Index
        Next
        Return -1
    End Function

    Private Function SplitTop(strText As String, strSeparator As String) As List(Of String)
        Dim lstPart As New List(Of String)
        Dim intLast = 0
        For Each mtc As Match In Regex.Matches(strText, strSeparator, RegexOptions.IgnoreCase)
            If Depth(strText, mtc.Index) = 0 Then
                lstPart.Add(strText.Substring(intLast, mtc.Index - intLast))
                intLast = mtc.Index + mtc.Length
            End If
        Next
        lstPart.Add(strText.Substring(intLast))
        Return lstPart
    End Function

    Private Function Depth(strText As String, intIndex As Integer) As Integer
        Dim strHead = strText.Substring(0, intIndex)
        Return strHead.Count(Function(c) c = "("c) - strHead.Count(Function(c) c = ")"c)
    End Function

End Module
