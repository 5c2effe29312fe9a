' Each function here builds one Oracle SQL statement over the KMF table and runs it. Values are
' put straight into the SQL text, either by concatenation or by String.Format placeholders. The
' read functions clear the caller's DataTable, run the query through the shared mcmdMate command
' on mcnnMate, and load the shared reader drdMate into the table. They log the SQL text through
' mobjcommDB when the query throws and return False, then close drdMate if it is still open. The
' two update functions hand their finished SQL to FncSQL_write_Exec_No or fnc更新SQL実行, and fnc顧客_変更
' takes its values from mudtKMF(0) under the mbln有効 flags.
Option Strict Off
Option Explicit On

Imports Oracle.DataAccess.Client
Imports System
Imports Microsoft.VisualBasic

Partial Public Class mclsKMF

    '構造体宣言

#Region "Privateメンバ"


#End Region

    ''' <summary>
    ''' 得意先毎売掛範囲取得(clsCCD)
    ''' </summary>
    ''' <param name="dtbTable">データテーブル</param>
    ''' <param name="lngKMF_S">顧客CD範囲(開始)</param>
    ''' <param name="lngKMF_E">顧客CD範囲(終了)</param>
    ''' <param name="intTKubn_S">売掛範囲区分範囲(開始)</param>
    ''' <param name="intTKubn_E">売掛範囲区分範囲(終了)</param>
    Public Function Fnc顧客売掛範囲取得_CCD(ByRef dtbTable As DataTable, ByVal lngKMF_S As Long, ByVal lngKMF_E As Long, ByVal intTKubn_S As Integer, ByVal intTKubn_E As Integer) As Boolean

        Dim blnReturn As Boolean = True

        Dim strSQL As String = ""

        strSQL = " SELECT  "
        ' Gives the grouping key: UOYACD when it is nonzero, otherwise CD. For example, CD=105
        ' with UOYACD=100 gives 100, and CD=100 with UOYACD=0 (or NULL) also gives 100, so both
        ' rows fall into group 100.
        strSQL &= "        DECODE(NVL(A.UOYACD,0) ,0, NVL(A.CD,0),NVL(A.UOYACD,0)) AS TOKUI  "
        strSQL &= "       ,MAX(NVL(A.SIME1 ,   0)) AS SIME1  "
        strSQL &= "       ,MAX(NVL(A.SIME2 ,   0)) AS SIME2  "
        strSQL &= "       ,MAX(NVL(A.SIME3 ,   0)) AS SIME3  "
        strSQL &= "       ,MAX(NVL(A.SIME4 ,   0)) AS SIME4  "
        strSQL &= "  FROM  KMF A "
        ' Every filter is scoped to the company in mintKaisya, and the numeric arguments are
        ' written into the SQL text as literals.
        strSQL &= " WHERE  A.KAISYA = " & mintKaisya
        ' BETWEEN includes both ends, so a start value greater than the end value matches no row
        ' and yields an empty table.
        strSQL &= "   AND  A.CCD        BETWEEN " & lngKMF_S & " AND " & lngKMF_E
        strSQL &= "   AND  A.KYAKUKUBN BETWEEN " & intTKubn_S & " AND " & intTKubn_E
        strSQL &= "   AND  A.KAKFLG = 0 "
        ' Repeats the key expression from the SELECT so each key gives one row. Each SIMEn column
        ' is the largest value found among that key's rows, with NULL counted as 0.
        strSQL &= " GROUP BY DECODE(NVL(A.UOYACD,0) ,0, NVL(A.CD,0),NVL(A.UOYACD,0)) "
        ' Sorts by the first select column, TOKUI.
        strSQL &= " ORDER BY 1 "

        ' Emptied before the query, so when the query throws before loading, the caller gets an
        ' empty table rather than old rows.
        dtbTable.Clear()

        Try
            ' The command and connection are shared class fields, so each call overwrites
            ' CommandText. These functions must not run at the same time on one instance.
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            ' drdMate is a class field rather than a local, so it is still reachable by the
            ' cleanup after the Try block.
            drdMate = mcmdMate.ExecuteReader

            dtbTable.Clear()
            ' DataTable.Load reads the reader to its end. OverwriteChanges means that rows matched
            ' by primary key, if the table has one, take the loaded values.
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)

            blnReturn = True

        Catch ex As Exception
            ' The exception is not rethrown. The SQL text is logged and the caller learns of the
            ' failure only through the False result.
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            blnReturn = False
        End Try

        '後処理
        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then drdMate.Close()

        ' True means the table holds the query result, which may have zero rows. False means the
        ' query failed.
        Return blnReturn

    End Function

    ''' <summary>
    ''' 得意先毎売掛範囲取得(clsCCD)
    ''' </summary>
    ''' <param name="dtbTable">データテーブル</param>
    ''' <param name="lngKMF_S">顧客CD範囲(開始)</param>
    ''' <param name="lngKMF_E">顧客CD範囲(終了)</param>
    ''' <param name="intTKubn_S">売掛範囲区分範囲(開始)</param>
    ''' <param name="intTKubn_E">売掛範囲区分範囲(終了)</param>
    Public Function Fnc顧客売掛範囲取得_CCD_URTZT(ByRef dtbTable As DataTable, ByVal lngKMF_S As Long, ByVal lngKMF_E As Long, ByVal intTKubn_S As Integer, ByVal intTKubn_E As Integer) As Boolean
        ' The short overload passes False, so rows with DKUBN 4 in URTZT do not count.
        Return Fnc顧客売掛範囲取得_CCD_URTZT(dtbTable, lngKMF_S, lngKMF_E, intTKubn_S, intTKubn_E, False)
    End Function

    ''' <summary>
    ''' 得意先毎売掛範囲取得(clsCCD)
    ''' </summary>
    ''' <param name="dtbTable">データテーブル</param>
    ''' <param name="lngKMF_S">顧客CD範囲(開始)</param>
    ''' <param name="lngKMF_E">顧客CD範囲(終了)</param>
    ''' <param name="intTKubn_S">売掛範囲区分範囲(開始)</param>
    ''' <param name="intTKubn_E">売掛範囲区分範囲(終了)</param>
    Public Function Fnc顧客売掛範囲取得_CCD_URTZT(ByRef dtbTable As DataTable, ByVal lngKMF_S As Long, ByVal lngKMF_E As Long, ByVal intTKubn_S As Integer, ByVal intTKubn_E As Integer, ByVal blnContainDkubn4 As Boolean) As Boolean

        Dim blnReturn As Boolean = True

        ' Returns one row per key code A.CD. Each row carries the largest SIME1–SIME4 of that
        ' key's own KMF row A.
        Dim strSQL As String = " SELECT "
        strSQL &= "   A.CD AS TOKUI "
        strSQL &= "   , MAX(NVL(A.SIME1, 0)) AS SIME1 "
        strSQL &= "   , MAX(NVL(A.SIME2, 0)) AS SIME2 "
        strSQL &= "   , MAX(NVL(A.SIME3, 0)) AS SIME3 "
        strSQL &= "   , MAX(NVL(A.SIME4, 0)) AS SIME4 "
        strSQL &= " FROM "
        strSQL &= "   KMF A "
        strSQL &= "   INNER JOIN KMF B "
        ' B is every KMF row whose key, UOYACD or else CD, equals A.CD. So A is the row whose CD
        ' is the key, and B ranges over that row and every row pointing to it.
        strSQL &= "     ON (B.KAISYA = A.KAISYA AND DECODE(NVL(B.UOYACD, 0), 0, B.CD, NVL(B.UOYACD, 0)) = A.CD) "
        strSQL &= " WHERE "
        strSQL &= "   A.KAISYA = {0} "
        ' The range matches when either the key row or any member row has CCD in range.
        ' Placeholders {1} and {2} are each used twice and are filled by the one String.Format
        ' call below.
        strSQL &= "   AND (A.CCD BETWEEN {1} AND {2} OR B.CCD BETWEEN {1} AND {2}) "
        ' The customer-type and KAKFLG filters are applied to member row B, not to key row A.
        strSQL &= "   AND B.KYAKUKUBN BETWEEN {3} AND {4} "
        strSQL &= "   AND B.KAKFLG = 0 "
        ' Keeps a B row only if URTZT holds at least one record for that customer code in one of
        ' the listed DKUBN values.
        strSQL &= "   AND EXISTS ( "
        strSQL &= "     SELECT * FROM URTZT U "
        strSQL &= "     WHERE "
        strSQL &= "       U.KAISYA = B.KAISYA "
        ' The two lists differ only in whether DKUBN 4 is included.
        If blnContainDkubn4 Then
            strSQL &= "       AND U.DKUBN IN (3,4,31,31,32,33,34,35,36,37,38,39,40,100) "
        Else
            strSQL &= "       AND U.DKUBN IN (3,31,31,32,33,34,35,36,37,38,39,40,100) "
        End If
        strSQL &= "       AND U.KYAKU = B.CD "
        strSQL &= "   ) "
        ' Grouping by A.CD collapses the several B rows of one key into a single output row, so
        ' SIME values come from A, the same for every B.
        strSQL &= " GROUP BY A.CD "
        strSQL &= " ORDER BY TOKUI "

        ' The placeholders are filled by position: {0} company, {1}/{2} CCD range, {3}/{4}
        ' customer-type range.
        strSQL = String.Format(strSQL, mintKaisya, lngKMF_S, lngKMF_E, intTKubn_S, intTKubn_E)

        dtbTable.Clear()

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader

            dtbTable.Clear()
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)

            blnReturn = True

        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            blnReturn = False
        End Try

        '後処理
        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then drdMate.Close()

        Return blnReturn

    End Function

    ''' <summary>
    ''' 顧客売掛範囲取得(clsH0907QF)
    ''' </summary>
    ''' <param name="dtbTable">データテーブル</param>
    ''' <param name="lngKMF_S">顧客CD(開始)</param>
    ''' <param name="lngKMF_E">顧客CD(終了)</param>
    ''' <param name="intSIME">締日</param>
    Public Function Fnc顧客売掛範囲取得_H0907QF(ByRef dtbTable As DataTable, ByVal lngKMF_S As Long, ByVal lngKMF_E As Long, ByVal intSIME As Integer) As Boolean

        Dim blnReturn As Boolean = True

        Dim strSQL As String = ""


        ' A sequence value is drawn for each output row. Each call uses new numbers even when its
        ' result is discarded.
        strSQL &= " SELECT  URITZSEQ_999.NEXTVAL as DENP "
        strSQL &= "        ,B.TOKUI   AS TOKUI "
        strSQL &= "        ,B.NM      AS NM  "
        strSQL &= "        ,B.UOYACD  AS UOYACD "
        strSQL &= "        ,B.TAXKUBN AS TAXKUBN "
        strSQL &= "        ,B.TAXCOMP AS TAXCOMP "
        ' DUAL has one row, so the cross join with inline view B gives exactly the rows of B.
        strSQL &= "  FROM  DUAL "
        ' Each row of B is a KMF row A, with name and tax fields taken from the qualifying row X
        ' it joins to.
        strSQL &= " ,( SELECT  Coalesce(A.CD      , 0  ) AS TOKUI  "
        strSQL &= "        ,Coalesce(X.NM      ,' ' ) AS NM  "
        strSQL &= "        ,DECODE(Coalesce(A.UOYACD,0) ,0, NVL(A.CD,0),Coalesce(A.UOYACD,0)) AS UOYACD "
        strSQL &= "        ,Coalesce(X.TAXKUBN , 0   ) AS TAXKUBN "
        strSQL &= "        ,Coalesce(X.TAXCOMP , 0   ) AS TAXCOMP "
        strSQL &= "    FROM  KMF A  "
        strSQL &= "         INNER JOIN (      "
        ' X is the set of KMF rows of this company whose key lies in the given range, with DELDATE
        ' and KAKFLG both 0, and with at least one of SIME1–SIME4 equal to intSIME.
        strSQL &= "              SELECT  Coalesce(B.CD,0 ) AS  CD "
        strSQL &= "                     ,Coalesce(B.NM    ,' ' )   AS  NM "
        strSQL &= "                     ,Coalesce(B.TAXKUBN,0  )   AS  TAXKUBN "
        strSQL &= "                     ,Coalesce(B.TAXCOMP,0  )   AS  TAXCOMP "
        strSQL &= "               FROM  KMF B  "
        strSQL &= "               WHERE B.KAISYA = " & mintKaisya
        strSQL &= "                 AND DECODE(Coalesce(B.UOYACD,0) ,0, NVL(B.CD,0),Coalesce(B.UOYACD,0)) BETWEEN  " & lngKMF_S & " AND " & lngKMF_E
        strSQL &= "                 AND B.DELDATE = 0        AND B.KAKFLG = 0    "
        strSQL &= "                 AND (( Coalesce(B.SIME1,0) = " & intSIME & " ) OR ( Coalesce(B.SIME2,0) = " & intSIME & " ) "
        strSQL &= "                   OR ( Coalesce(B.SIME3,0) = " & intSIME & " ) OR ( Coalesce(B.SIME4,0) = " & intSIME & ")) )X "
        ' An A row joins when its key equals X.CD. For example, X with CD=100 matches A rows
        ' CD=100 and CD=105 with UOYACD=100, giving two rows with TOKUI 100 and 105, both with
        ' UOYACD 100 and X's NM and tax fields.
        strSQL &= "          ON ( DECODE(Coalesce(A.UOYACD,0) ,0, NVL(A.CD,0),Coalesce(A.UOYACD,0)) = X.CD )  "
        ' A is filtered only on company and KAKFLG, so deleted member rows can still appear if
        ' their key row qualifies.
        strSQL &= "    WHERE A.KAISYA = " & mintKaisya & "  AND A.KAKFLG = 0"
        strSQL &= "    ORDER BY TOKUI  ) B "


        dtbTable.Clear()

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader

            dtbTable.Clear()
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)

            blnReturn = True

        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            blnReturn = False
        End Try

        '後処理
        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then drdMate.Close()

        Return blnReturn

    End Function

    ''' <summary>
    ''' 顧客売掛範囲取得(clsH0910QF)
    ''' </summary>
    ''' <param name="dtbTable">データテーブル</param>
    ''' <param name="lngKMF_S">顧客CD(開始)</param>
    ''' <param name="lngKMF_E">顧客CD(終了)</param>
    ''' <param name="intSIME">締日</param>
    Public Function Fnc顧客売掛範囲取得_H0910QF(ByRef dtbTable As DataTable, ByVal lngKMF_S As Long, ByVal lngKMF_E As Long, ByVal intSIME As Integer) As Boolean
        ' The short overload passes True, so only key rows with CCD in range are selected.
        Return Fnc顧客売掛範囲取得_H0910QF(dtbTable, lngKMF_S, lngKMF_E, intSIME, True)
    End Function

    ''' <summary>
    ''' 顧客売掛範囲取得(clsH0910QF)
    ''' </summary>
    ''' <param name="dtbTable">データテーブル</param>
    ''' <param name="lngKMF_S">顧客CD(開始)</param>
    ''' <param name="lngKMF_E">顧客CD(終了)</param>
    ''' <param name="intSIME">締日</param>
    Public Function Fnc顧客売掛範囲取得_H0910QF(ByRef dtbTable As DataTable, ByVal lngKMF_S As Long, ByVal lngKMF_E As Long, ByVal intSIME As Integer, ByVal IsOyaOnly As Boolean) As Boolean

        Dim blnReturn As Boolean = True

        ' Returns one row per member row B, without grouping, with B's name, address and tax
        ' fields plus the URIZAN and ULASTDATE of key row A.
        Dim strSQL As String = " SELECT "
        strSQL &= "   NVL(B.CD, 0) AS TOKUI "
        strSQL &= "   , NVL(B.NM, ' ') AS NM "
        strSQL &= "   , NVL(B.NM2, ' ') AS NM2 "
        ' OYACD is the key that B points to, which always equals A.CD through the join below.
        strSQL &= "   , DECODE(NVL(B.UOYACD, 0), 0, NVL(B.CD, 0), NVL(B.UOYACD, 0)) AS OYACD "
        strSQL &= "   , NVL(B.TAXKUBN, 0) AS TAXKUBN "
        strSQL &= "   , NVL(B.TAXCOMP, 0) AS TAXCOMP "
        strSQL &= "   , NVL(B.ZIPCD, ' ') AS ZIPCD "
        strSQL &= "   , NVL(B.ADDR1, ' ') AS ADDR1 "
        strSQL &= "   , NVL(B.ADDR2, ' ') AS ADDR2 "
        strSQL &= "   , NVL(B.TEL, ' ') AS TEL "
        strSQL &= "   , NVL(B.FAX, ' ') AS FAX "
        strSQL &= "   , NVL(A.URIZAN, 0) AS URIZAN "
        strSQL &= "   , NVL(A.ULASTDATE, 0) AS ULASTDATE "
        strSQL &= "   FROM KMF A "
        strSQL &= "   INNER JOIN KMF B "
        ' The join condition is the same as in Fnc顧客売掛範囲取得_CCD_URTZT: B is each row whose UOYACD,
        ' or CD when UOYACD is 0, equals A.CD.
        strSQL &= "     ON (B.KAISYA = A.KAISYA AND DECODE(NVL(B.UOYACD, 0), 0, B.CD, NVL(B.UOYACD, 0)) = A.CD) "
        strSQL &= " WHERE "
        strSQL &= "   A.KAISYA = {0} "
        ' With IsOyaOnly the CCD range is tested on key row A only. Otherwise a member row B with
        ' CCD in range also brings in its key group.
        If IsOyaOnly Then
            strSQL &= "   AND A.CCD BETWEEN {1} AND {2} "
        Else
            strSQL &= "   AND (A.CCD BETWEEN {1} AND {2} OR B.CCD BETWEEN {1} AND {2}) "
        End If
        ' The KAKFLG, DELDATE and SIME filters apply to key row A, so every member of a selected
        ' key group is returned whatever its own flags.
        strSQL &= "   AND A.KAKFLG = 0  "
        strSQL &= "   AND A.DELDATE = 0  "
        strSQL &= "   AND (  "
        ' A key row qualifies if any of its four SIME columns equals intSIME, with NULL taken as
        ' 0.
        strSQL &= "     (NVL(A.SIME1, 0) = {3}) "
        strSQL &= "     OR (NVL(A.SIME2, 0) = {3}) "
        strSQL &= "     OR (NVL(A.SIME3, 0) = {3}) "
        strSQL &= "     OR (NVL(A.SIME4, 0) = {3}) "
        strSQL &= "   ) "
        strSQL &= " ORDER BY TOKUI "

        ' {3} is used four times and is filled with intSIME.
        strSQL = String.Format(strSQL, mintKaisya, lngKMF_S, lngKMF_E, intSIME)

        dtbTable.Clear()

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader

            dtbTable.Clear()
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)

            blnReturn = True

        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            blnReturn = False
        End Try

        '後処理
        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then drdMate.Close()

        Return blnReturn

    End Function
    ''' <summary>
    ''' 売残、売残最終登録日更新
    ''' </summary>
    Public Function UpdateUrizanSetULastDate(ByVal intTENPO As Integer, ByVal intTNMTNO As Integer) As Boolean
        ' Copies each matching row's ULASTDATE into its URIZAN.
        Dim strSQL = " UPDATE KMF "
        strSQL &= " SET "
        strSQL &= "   URIZAN = ULASTDATE "
        strSQL &= " WHERE "
        strSQL &= "   KAISYA = {0} "
        ' A KMF row is updated only if KAURKAN has a record with the same company, the given TENPO
        ' and TNMTNO, and the same CD.
        strSQL &= "   AND EXISTS ( "
        strSQL &= "     SELECT "
        strSQL &= "       * "
        strSQL &= "     FROM "
        strSQL &= "       KAURKAN "
        strSQL &= "     WHERE "
        strSQL &= "       KAISYA = {0} "
        strSQL &= "       AND TENPO = {1} "
        strSQL &= "       AND TNMTNO ={2} "
        strSQL &= "       AND KAURKAN.CD = KMF.CD "
        strSQL &= "   ) "
        ' The result is whatever FncSQL_write_Exec_No returns for this statement.
        Return FncSQL_write_Exec_No(
            String.Format(strSQL, mintKaisya, intTENPO, intTNMTNO)
            )

    End Function
    ''' <summary>
    ''' SQL実行[顧客更新]
    ''' </summary>
    Public Function fnc顧客_変更() As Boolean

        Dim strSQL As String = Nothing

        ' Refreshes mintSYSDATE and mintSYSDATE_Time first, so the timestamps written below are
        ' current.
        Call mobjcommDB.pfcGetSysdate()

        ' The values come from the first element of mudtKMF, and the WHERE clause uses that
        ' element's own mintKAISYA and mlngCCD.
        With mudtKMF(0)

            strSQL = Nothing
            ' HENDATE is always written first, so every optional column can safely begin with a
            ' comma.
            strSQL &= "UPDATE KMF SET "
            strSQL &= "  HENDATE = " & mobjcommDB.mintSYSDATE
            strSQL &= " ,KOSDATE = " & mobjcommDB.mintSYSDATE
            strSQL &= " ,KOSTIME = " & mobjcommDB.mintSYSDATE_Time
            ' Each column is written only when its mbln有効 flag is True. An unset flag leaves the
            ' stored value unchanged. Flags 0, 1 and 3 are not read here.
            If mbln有効(2) = True Then strSQL &= " ,CD        = " & .mlngCD

            ' Single quotes in text values are doubled so that the string literal stays closed.
            If mbln有効(4) = True Then strSQL &= " ,NM        = '" & Replace(.mstrNM, "'", "''") & "'"
            If mbln有効(5) = True Then strSQL &= " ,KANA      = '" & Replace(.mstrKANA, "'", "''") & "'"

            If mbln有効(6) = True Then strSQL &= " ,TEL       = '" & Replace(.mstrTEL, "'", "''") & "'"
            If mbln有効(8) = True Then strSQL &= " ,FAX       = '" & Replace(.mstrFAX, "'", "''") & "'"
            ' The flag numbers are not in column order here (8 before 7, and later 19 before 18),
            ' so match each column by its flag number, not by position.
            If mbln有効(7) = True Then strSQL &= " ,KEITAI    = '" & Replace(.mstrKEITAI, "'", "''") & "'"

            If mbln有効(9) = True Then strSQL &= " ,MAIL      = '" & Replace(.mstrMAIL, "'", "''") & "'"
            If mbln有効(10) = True Then strSQL &= " ,MAIL1     = '" & Replace(.mstrMAIL1, "'", "''") & "'"

            If mbln有効(11) = True Then strSQL &= " ,ZIPCD     = '" & Replace(.mstrZIPCD, "'", "''") & "'"
            If mbln有効(12) = True Then strSQL &= " ,ADDR1     = '" & Replace(.mstrADDR1, "'", "''") & "'"
            If mbln有効(13) = True Then strSQL &= " ,ADDR2     = '" & Replace(.mstrADDR2, "'", "''") & "'"
            If mbln有効(14) = True Then strSQL &= " ,ADDR3     = '" & Replace(.mstrADDR3, "'", "''") & "'"

            If mbln有効(15) = True Then strSQL &= " ,OYACD     = " & .mlngOYACD
            If mbln有効(16) = True Then strSQL &= " ,TENPO     = " & .mintTENPO

            If mbln有効(17) = True Then strSQL &= " ,TANTO     = " & .mintTANTO
            If mbln有効(19) = True Then strSQL &= " ,NYUKAI    = " & .mintNYUKAI
            If mbln有効(18) = True Then strSQL &= " ,SYOKAISYA = " & .mlngSYOKAISYA

            If mbln有効(32) = True Then strSQL &= " ,MEIFLG    = " & .mintMEIFLG
            If mbln有効(33) = True Then strSQL &= " ,DMFLG     = " & .mintDMFLG
            If mbln有効(34) = True Then strSQL &= " ,MAILFLG   = " & .mintMAILFLG
            If mbln有効(35) = True Then strSQL &= " ,BKKUBN    = " & .mintBKKUBN

            If mbln有効(22) = True Then strSQL &= " ,TYMD      = " & .mintTYMD
            If mbln有効(23) = True Then strSQL &= " ,SYKGYO      = " & .mintSYKGYO
            If mbln有効(20) = True Then strSQL &= " ,SEX       = " & .mintSEX
            If mbln有効(21) = True Then strSQL &= " ,MARR      = " & .mintMARR
            If mbln有効(24) = True Then strSQL &= " ,CHIKU     = " & .mintCHIKU

            If mbln有効(25) = True Then strSQL &= " ,RANK      = " & .mintRANK
            If mbln有効(26) = True Then strSQL &= " ,SKUBN1    = " & .mintSKUBN1
            If mbln有効(27) = True Then strSQL &= " ,SKUBN2    = " & .mintSKUBN2
            If mbln有効(28) = True Then strSQL &= " ,SKUBN3    = " & .mintSKUBN3
            If mbln有効(29) = True Then strSQL &= " ,SKUBN4    = " & .mintSKUBN4
            If mbln有効(30) = True Then strSQL &= " ,SKUBN5    = " & .mintSKUBN5
            If mbln有効(31) = True Then strSQL &= " ,SKUBN6    = " & .mintSKUBN6
            If mbln有効(36) = True Then strSQL &= " ,KAKFLG    = " & .mintKAKFLG

            If mbln有効(37) = True Then strSQL &= " ,UOYACD    = " & .mlngUOYACD
            If mbln有効(38) = True Then strSQL &= " ,GENDO     = " & .mdecGENDO

            If mbln有効(39) = True Then strSQL &= " ,SIME1     = " & .mintSIME1
            If mbln有効(40) = True Then strSQL &= " ,SITE1     = " & .mintSITE1
            If mbln有効(41) = True Then strSQL &= " ,SIME2     = " & .mintSIME2
            If mbln有効(42) = True Then strSQL &= " ,SITE2     = " & .mintSITE2
            If mbln有効(43) = True Then strSQL &= " ,SIME3     = " & .mintSIME3
            If mbln有効(44) = True Then strSQL &= " ,SITE3     = " & .mintSITE3
            If mbln有効(45) = True Then strSQL &= " ,SIME4     = " & .mintSIME4
            If mbln有効(46) = True Then strSQL &= " ,SITE4     = " & .mintSITE4

            If mbln有効(47) = True Then strSQL &= " ,KYAKUKUBN = " & .mintKYAKUKUBN

            If mbln有効(48) = True Then strSQL &= " ,UDATE     = " & .mintUDATE
            If mbln有効(49) = True Then strSQL &= " ,PDATE     = " & .mintPDATE

            If mbln有効(50) = True Then strSQL &= " ,POINT     = " & .mintPOINT
            If mbln有効(51) = True Then strSQL &= " ,MEMO      = '" & Replace(.mstrMEMO, "'", "''") & "'"
            If mbln有効(52) = True Then strSQL &= " ,PTIME     = " & .mintPTIME
            If mbln有効(53) = True Then strSQL &= " ,DELDATE   = " & .mintDELDATE

            If mbln有効(54) = True Then strSQL &= " ,PRANK      = " & .mintPRANK
            If mbln有効(55) = True Then strSQL &= " ,YUKODATE   = " & .mintYukoDate

            If mbln有効(56) = True Then strSQL &= " ,PID        = '" & Replace(.mstrPID, "'", "''") & "'"
            If mbln有効(57) = True Then strSQL &= " ,PASSWORD   = '" & Replace(.mstrPASSWORD, "'", "''") & "'"
            If mbln有効(58) = True Then strSQL &= " ,RPOINT   = " & .mintRPOINT
            If mbln有効(59) = True Then strSQL &= " ,URIZAN   = " & .mdecURIZAN
            If mbln有効(60) = True Then strSQL &= " ,MEMO2   = '" & Replace(.mstrMEMO2, "'", "''") & "'"
            If mbln有効(61) = True Then strSQL &= " ,POINTNOR = " & .mintPOINTNOR
            If mbln有効(62) = True Then strSQL &= " ,MYCARD = " & .mintMYCARD
            If mbln有効(63) = True Then strSQL &= " ,KFLG = " & .mintKFLG
            If mbln有効(64) = True Then strSQL &= " ,NBRITU = " & .mintNBRITU
            If mbln有効(65) = True Then strSQL &= " ,ZENPOINT = " & .mintZENPOINT
            If mbln有効(66) = True Then strSQL &= " ,FBANKCD = " & .mintFBANKCD
            If mbln有効(67) = True Then strSQL &= " ,FSTENCD = " & .mintFSTENCD
            If mbln有効(68) = True Then strSQL &= " ,KKUBN = " & .mintKKUBN
            If mbln有効(69) = True Then strSQL &= " ,FKOZA = " & .mlngFKOZA
            If mbln有効(70) = True Then strSQL &= " ,FNAME   = '" & Replace(.mstrFNAME, "'", "''") & "'"
            If mbln有効(71) = True Then strSQL &= " ,NM2        = '" & Replace(.mstrNM2, "'", "''") & "'"
            If mbln有効(72) = True Then strSQL &= " ,TEL_REN = " & .mintTel_Ren
            If mbln有効(73) = True Then strSQL &= " ,KEI_REN = " & .mintKei_Ren

            If mbln有効(74) = True Then strSQL &= " ,TAXKUBN = " & .mintTAXKUBN
            If mbln有効(75) = True Then strSQL &= " ,TAXCOMP = " & .mintTAXCOMP
            If mbln有効(76) = True Then strSQL &= " ,UKAICD        = '" & Replace(.mstrUKAICD, "'", "''") & "'"            '売掛会社CD
            If mbln有効(77) = True Then strSQL &= " ,UTENCD        = '" & Replace(.mstrUTENCD, "'", "''") & "'"            '売掛店CD
            If mbln有効(78) = True Then strSQL &= " ,UTORICD       = '" & Replace(.mstrUTORICD, "'", "''") & "'"           '取引先CD
            If mbln有効(79) = True Then strSQL &= " ,UKAINM        = '" & Replace(.mstrUKAINM, "'", "''") & "'"            '売掛会社名
            If mbln有効(80) = True Then strSQL &= " ,UTENNM        = '" & Replace(.mstrUTENNM, "'", "''") & "'"            '売掛店名
            If mbln有効(81) = True Then strSQL &= " ,ULASTDATE     = " & .mintULASTDATE                  '売残最終登録日
            If mbln有効(82) = True Then strSQL &= " ,KEITAI_TYPE     = " & .mintKEITAI_TYPE                  '顧客形態

            ' TNMTNO and PGMID are written on every call, whatever the flags say. PGMID is trimmed
            ' before quoting.
            strSQL &= " ,TNMTNO    = " & .mintTNMTNO
            strSQL &= " ,PGMID     = '" & Replace(.mstrPGMID.Trim, "'", "''") & "'"

            ' The row is located by company and CCD. If no row matches, the update changes
            ' nothing.
            strSQL &= "  WHERE KAISYA = " & .mintKAISYA
            strSQL &= "    AND CCD    = " & .mlngCCD

        End With

        ' The statement and the value 変更 are passed to fnc更新SQL実行, whose result is returned.
        Return fnc更新SQL実行(変更, strSQL)

    End Function

    ''' <summary>
    ''' 年齢別売上報告書データの取得
    ''' </summary>
    Public Function fncSQL_年齢別売上報告書(ByVal intTenpo As Integer, ByVal lngKyaku As Long, ByVal intDate_S As Integer, ByVal intDate_E As Integer) As Integer

        ' The result is the TYMD value of one customer row, not the Boolean. A failed read or no
        ' matching row gives 0.
        Dim blnReturn As Boolean

        ' An Integer starts at 0, so the result stays 0 when Read finds no row.
        Dim intRstDate As Integer

        'SQL文を生成する
        Dim strSQL As String = ""

        strSQL &= " SELECT NVL(A.TYMD,0) "
        strSQL &= "   FROM KMF A ,"
        ' The inner query picks the smallest CCD among this company's rows with the given TENPO
        ' and CD. When several rows share a CD, only the first by CCD is used.
        strSQL &= " (SELECT MIN(CCD) AS CCD "
        strSQL &= "   FROM KMF "
        strSQL &= "  WHERE KAISYA = " & mintKaisya
        strSQL &= "    AND TENPO  = " & intTenpo
        strSQL &= "    AND CD     = " & lngKyaku & " ) B "
        strSQL &= "  WHERE A.KAISYA  = " & mintKaisya
        strSQL &= "    AND A.TENPO   = " & intTenpo
        strSQL &= "    AND A.CCD     = B.CCD"
        ' The row must have NYUKAI on or before the end value and DELDATE either 0 or on or after
        ' the start value, compared as integers. Otherwise no row comes back and the result is 0.
        strSQL &= "    AND A.NYUKAI <= " & intDate_E
        strSQL &= "    AND ( A.DELDATE = 0 OR A.DELDATE >= " & intDate_S & " ) "

        'SQL設定とデータ取得
        blnReturn = fncSQL_Read_Exec(strSQL)

        If blnReturn = True Then

            '取得内容セット
            With drdMate

                ' Only the first row is read, and a NULL TYMD has already been turned into 0 by
                ' NVL.
                If .Read = True Then
                    intRstDate = .Item(0)
                End If

            End With

        Else
            ' On a failed read the result is 0, the same value as a missing customer.
            intRstDate = 0

        End If

        '後処理
        If drdMate IsNot Nothing Then drdMate.Close()

        ' Callers cannot tell a failed query from a customer without a TYMD, since both give 0.
        Return intRstDate

    End Function

End Class
