' Copies customer rows from KMF into the send table SKMF and deletes them from SKMF, reads
' customer lists from KMF into a caller's DataTable, and logically deletes inactive customers. The
' copy and delete methods bind an array of CCD values, so Oracle runs one statement once for each
' key, inside the shared transaction mtrnOracle. On failure they roll that transaction back and
' log the SQL. The read methods share the command mcmdMate and the reader field drdMate, and close
' the reader afterwards. The purge path counts, then lists, then updates customers with CD above
' 10000, SITE1 to SITE3 zero and DELDATE zero.
Option Strict On
Option Explicit On

Imports Oracle.DataAccess.Client
Imports clsCommDB.mclsCommDB
Partial Public Class mclsKMF


#Region "顧客_To_送信顧客_SQL_CCD"

    ''' <summary>
    ''' Only builds the INSERT ... SELECT text into the caller's strSQL and does not run it. The key
    ''' is one customer taken from the fields mintKaisya and mlngCCd, written into the text as
    ''' literals. Unlike Fnc顧客_TO_送信顧客_CCD, this version also copies NM2.
    ''' </summary>
    Private Sub sub顧客_To_送信顧客_SQL_CCD(ByRef strSQL As String, intMODE As Integer)

        ' Resetting first discards any text the caller passed in, so the result is always a
        ' complete single statement.
        strSQL = ""
        strSQL = strSQL & "INSERT INTO SKMF ("
        strSQL = strSQL & "  KAISYA"
        strSQL = strSQL & " ,CD"
        strSQL = strSQL & " ,CCD"
        strSQL = strSQL & " ,NM"
        strSQL = strSQL & " ,KANA"
        strSQL = strSQL & " ,TEL"
        strSQL = strSQL & " ,KEITAI"
        strSQL = strSQL & " ,FAX"
        strSQL = strSQL & " ,MAIL"
        strSQL = strSQL & " ,MAIL1"
        strSQL = strSQL & " ,ZIPCD"
        strSQL = strSQL & " ,ADDR1"
        strSQL = strSQL & " ,ADDR2"
        strSQL = strSQL & " ,ADDR3"
        strSQL = strSQL & " ,OYACD"
        strSQL = strSQL & " ,TENPO"
        strSQL = strSQL & " ,TANTO"
        strSQL = strSQL & " ,SYOKAISYA"
        strSQL = strSQL & " ,NYUKAI"
        strSQL = strSQL & " ,SEX"
        strSQL = strSQL & " ,MARR"
        strSQL = strSQL & " ,TYMD"
        strSQL = strSQL & " ,SYKGYO"
        strSQL = strSQL & " ,CHIKU"
        strSQL = strSQL & " ,RANK"
        strSQL = strSQL & " ,SKUBN1"
        strSQL = strSQL & " ,SKUBN2"
        strSQL = strSQL & " ,SKUBN3"
        strSQL = strSQL & " ,SKUBN4"
        strSQL = strSQL & " ,SKUBN5"
        strSQL = strSQL & " ,SKUBN6"
        strSQL = strSQL & " ,MEIFLG"
        strSQL = strSQL & " ,DMFLG"
        strSQL = strSQL & " ,MAILFLG"
        strSQL = strSQL & " ,BKKUBN"
        strSQL = strSQL & " ,KAKFLG"
        strSQL = strSQL & " ,UOYACD"
        strSQL = strSQL & " ,GENDO"
        strSQL = strSQL & " ,SIME1"
        strSQL = strSQL & " ,SITE1"
        strSQL = strSQL & " ,SIME2"
        strSQL = strSQL & " ,SITE2"
        strSQL = strSQL & " ,SIME3"
        strSQL = strSQL & " ,SITE3"
        strSQL = strSQL & " ,SIME4"
        strSQL = strSQL & " ,SITE4"
        strSQL = strSQL & " ,KYAKUKUBN"
        strSQL = strSQL & " ,UDATE"
        strSQL = strSQL & " ,PDATE"
        strSQL = strSQL & " ,POINT"
        strSQL = strSQL & " ,MEMO"
        strSQL = strSQL & " ,SETDATE"
        strSQL = strSQL & " ,HENDATE"
        strSQL = strSQL & " ,KOSDATE"
        strSQL = strSQL & " ,KOSTIME"
        strSQL = strSQL & " ,TNMTNO"
        strSQL = strSQL & " ,PGMID"
        strSQL = strSQL & " ,PTIME"
        strSQL = strSQL & " ,DELDATE"
        strSQL = strSQL & " ,PRANK"
        strSQL = strSQL & " ,DELFLAG "
        strSQL = strSQL & " ,YUKODATE "
        strSQL = strSQL & " ,PID "
        strSQL = strSQL & " ,PASSWORD "
        strSQL = strSQL & " ,RPOINT "
        strSQL = strSQL & " ,URIZAN"
        strSQL = strSQL & " ,MEMO2"
        strSQL = strSQL & " ,POINTNOR"
        strSQL = strSQL & " ,MYCARD"
        strSQL = strSQL & " ,KFLG"
        strSQL = strSQL & " ,NBRITU"
        strSQL = strSQL & " ,ZENPOINT"
        strSQL = strSQL & " ,FBANKCD"
        strSQL = strSQL & " ,FSTENCD"
        strSQL = strSQL & " ,KKUBN"
        strSQL = strSQL & " ,FKOZA"
        strSQL = strSQL & " ,FNAME"
        strSQL = strSQL & " ,NM2"
        strSQL = strSQL & " ) "
        ' The SELECT list must match the INSERT column list position by position. DELFLAG has no
        ' source column here; the literal chosen below fills its slot between PRANK and YUKODATE.
        strSQL = strSQL & " SELECT  "
        strSQL = strSQL & "  KAISYA"
        strSQL = strSQL & " ,CD"
        strSQL = strSQL & " ,CCD"
        strSQL = strSQL & " ,NM"
        strSQL = strSQL & " ,KANA"
        strSQL = strSQL & " ,TEL"
        strSQL = strSQL & " ,KEITAI"
        strSQL = strSQL & " ,FAX"
        strSQL = strSQL & " ,MAIL"
        strSQL = strSQL & " ,MAIL1"
        strSQL = strSQL & " ,ZIPCD"
        strSQL = strSQL & " ,ADDR1"
        strSQL = strSQL & " ,ADDR2"
        strSQL = strSQL & " ,ADDR3"
        strSQL = strSQL & " ,OYACD"
        strSQL = strSQL & " ,TENPO"
        strSQL = strSQL & " ,TANTO"
        strSQL = strSQL & " ,SYOKAISYA"
        strSQL = strSQL & " ,NYUKAI"
        strSQL = strSQL & " ,SEX"
        strSQL = strSQL & " ,MARR"
        strSQL = strSQL & " ,TYMD"
        strSQL = strSQL & " ,SYKGYO"
        strSQL = strSQL & " ,CHIKU"
        strSQL = strSQL & " ,RANK"
        strSQL = strSQL & " ,SKUBN1"
        strSQL = strSQL & " ,SKUBN2"
        strSQL = strSQL & " ,SKUBN3"
        strSQL = strSQL & " ,SKUBN4"
        strSQL = strSQL & " ,SKUBN5"
        strSQL = strSQL & " ,SKUBN6"
        strSQL = strSQL & " ,MEIFLG"
        strSQL = strSQL & " ,DMFLG"
        strSQL = strSQL & " ,MAILFLG"
        strSQL = strSQL & " ,BKKUBN"
        strSQL = strSQL & " ,KAKFLG"
        strSQL = strSQL & " ,UOYACD"
        strSQL = strSQL & " ,GENDO"
        strSQL = strSQL & " ,SIME1"
        strSQL = strSQL & " ,SITE1"
        strSQL = strSQL & " ,SIME2"
        strSQL = strSQL & " ,SITE2"
        strSQL = strSQL & " ,SIME3"
        strSQL = strSQL & " ,SITE3"
        strSQL = strSQL & " ,SIME4"
        strSQL = strSQL & " ,SITE4"
        strSQL = strSQL & " ,KYAKUKUBN"
        strSQL = strSQL & " ,UDATE"
        strSQL = strSQL & " ,PDATE"
        strSQL = strSQL & " ,POINT"
        strSQL = strSQL & " ,MEMO"
        strSQL = strSQL & " ,SETDATE"
        strSQL = strSQL & " ,HENDATE"
        strSQL = strSQL & " ,KOSDATE"
        strSQL = strSQL & " ,KOSTIME"
        strSQL = strSQL & " ,TNMTNO"
        strSQL = strSQL & " ,PGMID"
        strSQL = strSQL & " ,PTIME"
        strSQL = strSQL & " ,DELDATE"
        strSQL = strSQL & " ,PRANK"
        ' Mode 3 stores 1 in SKMF.DELFLAG and every other mode stores 0. For example, intMODE = 2
        ' copies the row with DELFLAG 0.
        Select Case intMODE
            Case 3
                strSQL = strSQL & " ,1    "
            Case Else
                strSQL = strSQL & " ,0    "
        End Select
        strSQL = strSQL & " ,YUKODATE "
        strSQL = strSQL & " ,PID "
        strSQL = strSQL & " ,PASSWORD "
        strSQL = strSQL & " ,RPOINT"
        strSQL = strSQL & " ,URIZAN"
        strSQL = strSQL & " ,MEMO2"
        strSQL = strSQL & " ,POINTNOR"
        strSQL = strSQL & " ,MYCARD"
        strSQL = strSQL & " ,KFLG"
        strSQL = strSQL & " ,NBRITU"
        strSQL = strSQL & " ,ZENPOINT"
        strSQL = strSQL & " ,FBANKCD"
        strSQL = strSQL & " ,FSTENCD"
        strSQL = strSQL & " ,KKUBN"
        strSQL = strSQL & " ,FKOZA"
        strSQL = strSQL & " ,FNAME"
        strSQL = strSQL & " ,NM2"
        strSQL = strSQL & " FROM KMF "
        strSQL = strSQL & "  WHERE "
        ' Both key values are concatenated as numbers, so the statement matches at most the rows
        ' of one company and one CCD.
        strSQL = strSQL & "        KAISYA = " & mintKaisya
        strSQL = strSQL & "    AND CCD    = " & mlngCCd

    End Sub

#End Region

#Region "顧客_To_送信顧客　削除"

    ''' <summary>
    ''' Deletes the SKMF rows of the company in mintKaisya for every CCD in lngCCD by array binding.
    ''' ArrayBindCount and the Int64 array make Oracle run the one DELETE once per element. Returns
    ''' True on success, or False after rolling back and logging.
    ''' </summary>
    Public Function Fnc送信顧客_削除(lngCCD As IEnumerable(Of Long)) As Boolean

        'SKMFテーブル　Delete

        Dim strSQL As String = ""

        strSQL = ""

        strSQL = strSQL & " DELETE FROM SKMF "
        strSQL = strSQL & "  WHERE "
        strSQL = strSQL & "        KAISYA = " & mintKaisya
        ' :CCD takes each array element in turn, while KAISYA stays a literal shared by all
        ' executions.
        strSQL = strSQL & "    AND CCD    = :CCD "

        'SQL文実行
        Try
            Using cmd As OracleCommand = mcnnMate.CreateCommand

                ' Joining mtrnOracle means nothing is committed here. The deletes become permanent
                ' only when the owner of that transaction commits.
                cmd.Transaction = mtrnOracle
                cmd.CommandText = strSQL
                ' lngCCD is enumerated twice, by Count and by ToArray. Both passes must yield the
                ' same elements, or the bind count will not match the array length.
                cmd.ArrayBindCount = lngCCD.Count
                cmd.Parameters.Add(New OracleParameter("CCD", OracleDbType.Int64, lngCCD.ToArray(), ParameterDirection.Input))

                cmd.ExecuteNonQuery()

            End Using

        Catch ex As Exception
            ' Rollback undoes everything done so far in the shared transaction, not just this
            ' delete. Callers must treat False as the loss of the whole unit of work.
            mtrnOracle.Rollback()
            ' gblnAutoRun picks which logging routine records the failure. The logged text holds
            ' the :CCD placeholder, not the bound values.
            If gblnAutoRun = False Then
                mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Else
                mobjcommDB.psbログ出力ERR_LOG(mstrPGMID, strSQL, Nothing)
            End If

            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Copies each KMF customer listed in lngCCD into SKMF with one array-bound INSERT ... SELECT
    ''' in mtrnOracle. For example, lngCCD = {101, 205} with intMODE = 3 runs twice and inserts the
    ''' matching KMF rows with DELFLAG 1. A CCD with no KMF row inserts nothing. NM2 is not copied,
    ''' unlike sub顧客_To_送信顧客_SQL_CCD.
    ''' </summary>
    Private Function Fnc顧客_TO_送信顧客_CCD(lngCCD As IEnumerable(Of Long), intMODE As Integer) As Boolean

        'SKMFテーブル　Insert
        Dim strSQL As String = ""
        strSQL = strSQL & "INSERT INTO SKMF ("
        strSQL = strSQL & "  KAISYA"
        strSQL = strSQL & " ,CD"
        strSQL = strSQL & " ,CCD"
        strSQL = strSQL & " ,NM"
        strSQL = strSQL & " ,KANA"
        strSQL = strSQL & " ,TEL"
        strSQL = strSQL & " ,KEITAI"
        strSQL = strSQL & " ,FAX"
        strSQL = strSQL & " ,MAIL"
        strSQL = strSQL & " ,MAIL1"
        strSQL = strSQL & " ,ZIPCD"
        strSQL = strSQL & " ,ADDR1"
        strSQL = strSQL & " ,ADDR2"
        strSQL = strSQL & " ,ADDR3"
        strSQL = strSQL & " ,OYACD"
        strSQL = strSQL & " ,TENPO"
        strSQL = strSQL & " ,TANTO"
        strSQL = strSQL & " ,SYOKAISYA"
        strSQL = strSQL & " ,NYUKAI"
        strSQL = strSQL & " ,SEX"
        strSQL = strSQL & " ,MARR"
        strSQL = strSQL & " ,TYMD"
        strSQL = strSQL & " ,SYKGYO"
        strSQL = strSQL & " ,CHIKU"
        strSQL = strSQL & " ,RANK"
        strSQL = strSQL & " ,SKUBN1"
        strSQL = strSQL & " ,SKUBN2"
        strSQL = strSQL & " ,SKUBN3"
        strSQL = strSQL & " ,SKUBN4"
        strSQL = strSQL & " ,SKUBN5"
        strSQL = strSQL & " ,SKUBN6"
        strSQL = strSQL & " ,MEIFLG"
        strSQL = strSQL & " ,DMFLG"
        strSQL = strSQL & " ,MAILFLG"
        strSQL = strSQL & " ,BKKUBN"
        strSQL = strSQL & " ,KAKFLG"
        strSQL = strSQL & " ,UOYACD"
        strSQL = strSQL & " ,GENDO"
        strSQL = strSQL & " ,SIME1"
        strSQL = strSQL & " ,SITE1"
        strSQL = strSQL & " ,SIME2"
        strSQL = strSQL & " ,SITE2"
        strSQL = strSQL & " ,SIME3"
        strSQL = strSQL & " ,SITE3"
        strSQL = strSQL & " ,SIME4"
        strSQL = strSQL & " ,SITE4"
        strSQL = strSQL & " ,KYAKUKUBN"
        strSQL = strSQL & " ,UDATE"
        strSQL = strSQL & " ,PDATE"
        strSQL = strSQL & " ,POINT"
        strSQL = strSQL & " ,MEMO"
        strSQL = strSQL & " ,SETDATE"
        strSQL = strSQL & " ,HENDATE"
        strSQL = strSQL & " ,KOSDATE"
        strSQL = strSQL & " ,KOSTIME"
        strSQL = strSQL & " ,TNMTNO"
        strSQL = strSQL & " ,PGMID"
        strSQL = strSQL & " ,PTIME"
        strSQL = strSQL & " ,DELDATE"
        strSQL = strSQL & " ,PRANK"
        strSQL = strSQL & " ,DELFLAG "
        strSQL = strSQL & " ,YUKODATE "
        strSQL = strSQL & " ,PID "
        strSQL = strSQL & " ,PASSWORD "
        strSQL = strSQL & " ,RPOINT "
        strSQL = strSQL & " ,URIZAN"
        strSQL = strSQL & " ,MEMO2"
        strSQL = strSQL & " ,POINTNOR"
        strSQL = strSQL & " ,MYCARD"
        strSQL = strSQL & " ,KFLG"
        strSQL = strSQL & " ,NBRITU"
        strSQL = strSQL & " ,ZENPOINT"
        strSQL = strSQL & " ,FBANKCD"
        strSQL = strSQL & " ,FSTENCD"
        strSQL = strSQL & " ,KKUBN"
        strSQL = strSQL & " ,FKOZA"
        strSQL = strSQL & " ,FNAME"
        strSQL = strSQL & " ) "
        strSQL = strSQL & " SELECT  "
        strSQL = strSQL & "  KAISYA"
        strSQL = strSQL & " ,CD"
        strSQL = strSQL & " ,CCD"
        strSQL = strSQL & " ,NM"
        strSQL = strSQL & " ,KANA"
        strSQL = strSQL & " ,TEL"
        strSQL = strSQL & " ,KEITAI"
        strSQL = strSQL & " ,FAX"
        strSQL = strSQL & " ,MAIL"
        strSQL = strSQL & " ,MAIL1"
        strSQL = strSQL & " ,ZIPCD"
        strSQL = strSQL & " ,ADDR1"
        strSQL = strSQL & " ,ADDR2"
        strSQL = strSQL & " ,ADDR3"
        strSQL = strSQL & " ,OYACD"
        strSQL = strSQL & " ,TENPO"
        strSQL = strSQL & " ,TANTO"
        strSQL = strSQL & " ,SYOKAISYA"
        strSQL = strSQL & " ,NYUKAI"
        strSQL = strSQL & " ,SEX"
        strSQL = strSQL & " ,MARR"
        strSQL = strSQL & " ,TYMD"
        strSQL = strSQL & " ,SYKGYO"
        strSQL = strSQL & " ,CHIKU"
        strSQL = strSQL & " ,RANK"
        strSQL = strSQL & " ,SKUBN1"
        strSQL = strSQL & " ,SKUBN2"
        strSQL = strSQL & " ,SKUBN3"
        strSQL = strSQL & " ,SKUBN4"
        strSQL = strSQL & " ,SKUBN5"
        strSQL = strSQL & " ,SKUBN6"
        strSQL = strSQL & " ,MEIFLG"
        strSQL = strSQL & " ,DMFLG"
        strSQL = strSQL & " ,MAILFLG"
        strSQL = strSQL & " ,BKKUBN"
        strSQL = strSQL & " ,KAKFLG"
        strSQL = strSQL & " ,UOYACD"
        strSQL = strSQL & " ,GENDO"
        strSQL = strSQL & " ,SIME1"
        strSQL = strSQL & " ,SITE1"
        strSQL = strSQL & " ,SIME2"
        strSQL = strSQL & " ,SITE2"
        strSQL = strSQL & " ,SIME3"
        strSQL = strSQL & " ,SITE3"
        strSQL = strSQL & " ,SIME4"
        strSQL = strSQL & " ,SITE4"
        strSQL = strSQL & " ,KYAKUKUBN"
        strSQL = strSQL & " ,UDATE"
        strSQL = strSQL & " ,PDATE"
        strSQL = strSQL & " ,POINT"
        strSQL = strSQL & " ,MEMO"
        strSQL = strSQL & " ,SETDATE"
        strSQL = strSQL & " ,HENDATE"
        strSQL = strSQL & " ,KOSDATE"
        strSQL = strSQL & " ,KOSTIME"
        strSQL = strSQL & " ,TNMTNO"
        strSQL = strSQL & " ,PGMID"
        strSQL = strSQL & " ,PTIME"
        strSQL = strSQL & " ,DELDATE"
        strSQL = strSQL & " ,PRANK"

        ' Fills the DELFLAG slot: 1 for mode 3, otherwise 0. It must stay between PRANK and
        ' YUKODATE to line up with the column list.
        strSQL = strSQL & If(intMODE = 3, " ,1", " ,0")

        strSQL = strSQL & " ,YUKODATE "
        strSQL = strSQL & " ,PID "
        strSQL = strSQL & " ,PASSWORD "
        strSQL = strSQL & " ,RPOINT"
        strSQL = strSQL & " ,URIZAN"
        strSQL = strSQL & " ,MEMO2"
        strSQL = strSQL & " ,POINTNOR"
        strSQL = strSQL & " ,MYCARD"
        strSQL = strSQL & " ,KFLG"
        strSQL = strSQL & " ,NBRITU"
        strSQL = strSQL & " ,ZENPOINT"
        strSQL = strSQL & " ,FBANKCD"
        strSQL = strSQL & " ,FSTENCD"
        strSQL = strSQL & " ,KKUBN"
        strSQL = strSQL & " ,FKOZA"
        strSQL = strSQL & " ,FNAME"
        strSQL = strSQL & " FROM KMF "
        strSQL = strSQL & "  WHERE "
        strSQL = strSQL & "        KAISYA = " & mintKaisya
        ' Each execution binds the next CCD from the array passed in below.
        strSQL = strSQL & "    AND CCD    = :CCD "

        'SQL文実行
        Try
            Using cmd As OracleCommand = mcnnMate.CreateCommand

                cmd.Transaction = mtrnOracle
                cmd.CommandText = strSQL
                cmd.ArrayBindCount = lngCCD.Count
                cmd.Parameters.Add(New OracleParameter("CCD", OracleDbType.Int64, lngCCD.ToArray(), ParameterDirection.Input))

                cmd.ExecuteNonQuery()

            End Using

        Catch ex As Exception
            ' As in Fnc送信顧客_削除, a failure rolls back the whole shared transaction and returns
            ' False.
            mtrnOracle.Rollback()
            If gblnAutoRun = False Then
                mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Else
                mobjcommDB.psbログ出力ERR_LOG(mstrPGMID, strSQL, Nothing)
            End If

            Return False
        End Try

        Return True

    End Function

#End Region

#Region "会員公開データ取得"

    ''' <summary>
    ''' Loads customers of mintKaisya that are not deleted, have a positive POINT and have UDATE
    ''' from 1 up to intDate inclusive. A row with UDATE 0 never qualifies because the range starts
    ''' at 1. NVL turns a null CCD, UDATE or POINT into 0 and a null NM into a space. The result
    ''' columns are KYAKU, NAME, UDATE and POINT.
    ''' </summary>
    Public Function FncKMF_Get_H7674DK(ByRef dtbTable As DataTable, intDate As Integer) As Boolean

        'INPUT：  intDate  ＝ 更新期間（開始年月日〜intDate）
        Dim strSQL As String

        ' The result starts as True, and only the Catch block turns it to False.
        FncKMF_Get_H7674DK = True

        strSQL = " SELECT" &
                 "  NVL(A.CCD   ,0  ) AS KYAKU " &
                 " ,NVL(A.NM    ,' ') AS NAME " &
                 " ,NVL(A.UDATE ,0  ) AS UDATE " &
                 " ,NVL(A.POINT ,0  ) AS POINT " &
                 " FROM KMF A "

        strSQL = strSQL & "   WHERE A.KAISYA =" & mintKaisya
        strSQL = strSQL & "     AND A.DELDATE = 0 "
        strSQL = strSQL & "     AND A.UDATE BETWEEN 1 AND " & intDate
        strSQL = strSQL & "     AND A.POINT > 0 "

        ' Clearing before the Try means a failed query leaves the caller an empty table, not stale
        ' rows.
        dtbTable.Clear()
        Try
            ' mcmdMate is shared and gets no transaction here, so its CommandText is overwritten
            ' on every read call.
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader()
            dtbTable.Clear()
            ' OverwriteChanges replaces both the current and original values of any row whose key
            ' already exists.
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)

        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            FncKMF_Get_H7674DK = False
        End Try

        ' This runs whether or not the query failed. If ExecuteReader threw, drdMate may still
        ' hold a reader from an earlier call, so it is checked before closing.
        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function

#End Region

#Region "削除顧客（件数取得）"
    ''' <summary>
    ''' Counts the company's customers with CD above 10000, SITE1 to SITE3 zero and DELDATE zero.
    ''' Unlike Fnc削除顧客_取得 and Fnc削除顧客_削除, it applies no TENPO, NYUKAI or UDATE filter. The count can
    ''' therefore exceed the rows those methods list or update.
    ''' </summary>
    Public Function Fnc削除顧客_件数() As Integer

        Dim blnRet As Boolean
        Dim intKYK_CNT As Integer = 0

        'SQL文作成
        Dim strSQL As String = ""
        strSQL = strSQL & " SELECT COUNT(*) FROM KMF "
        strSQL = strSQL & "    WHERE KAISYA = " & mintKaisya
        strSQL = strSQL & "      AND CD > 10000 "
        strSQL = strSQL & "      AND SITE1 = 0 "
        strSQL = strSQL & "      AND SITE2 = 0 "
        strSQL = strSQL & "      AND SITE3 = 0 "
        strSQL = strSQL & "      AND DELDATE = 0 "

        'SQL文実行
        blnRet = fncSQL_Read_Exec(strSQL)

        ' The count is read from drdMate after fncSQL_Read_Exec reports success. Failure or an
        ' empty result leaves 0.
        If blnRet = True Then
            With drdMate
                If .Read = True Then
                    intKYK_CNT = CInt(.Item(0))
                End If
            End With
        Else
            intKYK_CNT = 0
        End If

        ' The reader is closed even after a failed execution, as long as drdMate is set.
        If drdMate IsNot Nothing Then drdMate.Close()

        Return intKYK_CNT

    End Function

    ''' <summary>
    ''' Lists the customers that Fnc削除顧客_削除 would mark deleted, with a sales total per customer. KMF
    ''' is outer-joined to URTZT, so customers without sales still appear with URKEI 0. URKEI sums
    ''' DATA3 - DATA10 - DATA11 over URTZT rows with KUBN 1 or 2, DKUBN 0 and DELDATE 0. For
    ''' example, rows (1000, 100, 50) and (500, 0, 0) give 850 + 500 = 1350.
    ''' </summary>
    Public Function Fnc削除顧客_取得(ByRef dtbTable As DataTable) As Boolean

        Dim strSQL As String

        Fnc削除顧客_取得 = True

        strSQL = ""
        strSQL = strSQL & " SELECT "
        ' Rows are grouped by A.CD alone, so MAX wraps the other KMF columns to satisfy GROUP BY.
        ' KAISYA is fixed by the WHERE clause.
        strSQL = strSQL & "        nvl(A.CD     ,0   )  as KYAKU "
        strSQL = strSQL & "   ,MAX(nvl(A.TENPO  ,0   )) as TENPO "
        strSQL = strSQL & "   ,MAX(nvl(A.NM     ,' ' )) as NAME "
        strSQL = strSQL & "   ,MAX(nvl(A.ADDR1  ,' ' )) as ADDR1 " & vbNewLine
        strSQL = strSQL & "   ,MAX(nvl(A.ADDR2  ,' ' )) as ADDR2 "
        strSQL = strSQL & "   ,MAX(nvl(A.ADDR3  ,' ' )) as ADDR3 "
        strSQL = strSQL & "   ,MAX(nvl(A.NYUKAI ,0   )) as NYUKAI "
        strSQL = strSQL & "   ,MAX(nvl(A.UDATE  ,0   )) as UDATE "
        strSQL = strSQL & "   ,MAX(nvl(A.POINT  ,0   )) as POINT " & vbNewLine
        strSQL = strSQL & "   ,SUM(nvl(B.DATA3  ,0   )- nvl(B.DATA10  ,0   )- nvl(B.DATA11  ,0   )) as URKEI "
        strSQL = strSQL & " FROM  KMF A ,URTZT B "

        strSQL = strSQL & "   WHERE A.KAISYA = " & mintKaisya
        strSQL = strSQL & "     AND A.CD > 10000 "
        strSQL = strSQL & "     AND A.SITE1 = 0 "
        strSQL = strSQL & "     AND A.SITE2 = 0 " & vbNewLine
        strSQL = strSQL & "     AND A.SITE3 = 0 "
        strSQL = strSQL & "     AND A.DELDATE = 0 "
        ' The store range from mintTenpo_S to mintTenpo_E is inclusive at both ends.
        strSQL = strSQL & "     AND A.TENPO BETWEEN " & mintTenpo_S & " AND " & mintTenpo_E & vbNewLine

        ' Each date cutoff applies only when its flag is set, and both use strict less-than. For
        ' example, mintNyukai = 100 keeps NYUKAI 99 and drops 100.
        If mblnNyukai = True Then
            strSQL = strSQL & "      AND A.NYUKAI <  " & mintNyukai
        End If
        If mblnUdate = True Then
            strSQL = strSQL & "      AND A.UDATE  <  " & mintUdate
        End If
        ' Each URTZT condition carries (+), so it filters only URTZT rows. A customer with no
        ' matching sales rows is kept, and its B columns are null.
        strSQL = strSQL & "   AND  A.KAISYA   = B.KAISYA(+) "
        strSQL = strSQL & "   AND  A.CD       = B.KYAKU(+) " & vbNewLine
        strSQL = strSQL & "   AND  0          = B.DELDATE(+) "
        strSQL = strSQL & "   AND  0          = B.DKUBN(+) "
        ' The KUBN range is also marked (+). Sales rows of other kinds are excluded from the sum
        ' without dropping the customer.
        strSQL = strSQL & "   AND  B.KUBN(+) BETWEEN 1 AND 2 "
        strSQL = strSQL & " GROUP BY A.CD "

        dtbTable.Clear()
        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader()
            dtbTable.Clear()
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)

        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Fnc削除顧客_取得 = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function

    ''' <summary>
    ''' Marks customers deleted instead of removing them. The WHERE clause repeats the one in
    ''' Fnc削除顧客_取得, so the rows updated are the rows that method lists, provided the filter fields
    ''' have not changed in between. Returns the result of FncSQL_write_Exec.
    ''' </summary>
    Public Function Fnc削除顧客_削除() As Boolean

        Fnc削除顧客_削除 = True
        'SQL文作成
        Dim strSQL As String = ""
        strSQL = strSQL & " UPDATE  KMF  SET "
        ' A nonzero DELDATE takes the rows out of every query here that requires DELDATE = 0,
        ' including this one, so running it again updates nothing new.
        strSQL = strSQL & "   DELDATE = " & Format(Now(), "yyyyMMdd")
        strSQL = strSQL & "  ,KOSDATE = " & Format(Now(), "yyyyMMdd")
        strSQL = strSQL & "  ,KOSTIME = " & Format(Now(), "HHmmss")
        strSQL = strSQL & "  ,TANTO   = " & mintTMNTNO
        ' Doubling single quotes keeps mstrPGMIDA a valid SQL string literal.
        strSQL = strSQL & "  ,PGMID   = '" & Replace(mstrPGMIDA, "'", "''") & "'"
        strSQL = strSQL & "   WHERE KAISYA = " & mintKaisya
        strSQL = strSQL & "     AND CD > 10000 "
        strSQL = strSQL & "     AND SITE1 = 0 "
        strSQL = strSQL & "     AND SITE2 = 0 " & vbNewLine
        strSQL = strSQL & "     AND SITE3 = 0 "
        strSQL = strSQL & "     AND DELDATE = 0 "
        ' The same inclusive store range and optional cutoffs follow, and they must stay in step
        ' with Fnc削除顧客_取得.
        strSQL = strSQL & "     AND TENPO BETWEEN " & mintTenpo_S & " AND " & mintTenpo_E & vbNewLine

        If mblnNyukai = True Then
            strSQL = strSQL & "      AND NYUKAI <  " & mintNyukai
        End If
        If mblnUdate = True Then
            strSQL = strSQL & "      AND UDATE  <  " & mintUdate
        End If

        'SQL文実行
        Fnc削除顧客_削除 = FncSQL_write_Exec(strSQL)

    End Function

#End Region

#Region "顧客情報取得 （顧客テーブルより締日で抽出）"

    ''' <summary>
    ''' Loads customers of mintKaisya whose CD lies in the inclusive range lngKMF_S to lngKMF_E,
    ''' with KAKFLG 0 and not deleted. It returns name, contact, address and the four SIME values.
    ''' For example, 1 and 999 select CDs 1 through 999, and a start above the end returns no rows.
    ''' Coalesce turns null numbers into 0 and null text into a space.
    ''' </summary>
    Public Function Fnc顧客締日_取得(ByRef dtbTable As DataTable, lngKMF_S As Long, lngKMF_E As Long) As Boolean

        Dim strSQL As String

        Fnc顧客締日_取得 = True

        '顧客テーブルよりデータを取得

        strSQL = ""
        strSQL = strSQL & " SELECT "
        strSQL = strSQL & "    Coalesce(A.CD     ,0   ) as CD "
        strSQL = strSQL & "   ,Coalesce(A.NM     ,' ' ) as NAME "
        strSQL = strSQL & "   ,Coalesce(A.KANA   ,' ' ) as KANA "
        strSQL = strSQL & "   ,Coalesce(A.TEL    ,' ' ) as TEL "
        strSQL = strSQL & "   ,Coalesce(A.ZIPCD  ,' ' ) as ZIPCD "
        strSQL = strSQL & "   ,Coalesce(A.TYMD   ,0   ) as TYMD "
        strSQL = strSQL & "   ,Coalesce(A.ADDR1  ,' ' ) as ADDR1 "
        strSQL = strSQL & "   ,Coalesce(A.ADDR2  ,' ' ) as ADDR2 "
        strSQL = strSQL & "   ,Coalesce(A.SIME1  ,0   ) as SIME1 "
        strSQL = strSQL & "   ,Coalesce(A.SIME2  ,0   ) as SIME2 "
        strSQL = strSQL & "   ,Coalesce(A.SIME3  ,0   ) as SIME3 "
        strSQL = strSQL & "   ,Coalesce(A.SIME4  ,0   ) as SIME4 "
        strSQL = strSQL & " FROM  KMF A "

        strSQL = strSQL & " WHERE  A.KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND  A.CD BETWEEN " & lngKMF_S & " AND " & lngKMF_E
        strSQL = strSQL & "   AND  A.KAKFLG = 0 "
        strSQL = strSQL & "   AND  A.DELDATE =  0"

        dtbTable.Clear()
        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader()
            dtbTable.Clear()
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)

        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Fnc顧客締日_取得 = False
        End Try
        ' Closes the reader left in drdMate, whether the load succeeded or not.
        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If
    End Function

#End Region

#Region "顧客情報取得 （顧客テーブルより締日支払い予定日で抽出）"

    ''' <summary>
    ''' Uses the same filter as Fnc顧客締日_取得 and also returns SITE1 to SITE4 next to each SIME value,
    ''' with null turned into 0. It loads the caller's table the same way and returns False only if
    ''' the query throws.
    ''' </summary>
    Public Function Fnc顧客締日支払予定日_取得(ByRef dtbTable As DataTable, lngKMF_S As Long, lngKMF_E As Long) As Boolean

        Dim strSQL As String

        Fnc顧客締日支払予定日_取得 = True

        '顧客テーブルよりデータを取得

        strSQL = ""
        strSQL = strSQL & " SELECT "
        strSQL = strSQL & "    Coalesce(A.CD     ,0   ) as CD "
        strSQL = strSQL & "   ,Coalesce(A.NM     ,' ' ) as NAME "
        strSQL = strSQL & "   ,Coalesce(A.KANA   ,' ' ) as KANA "
        strSQL = strSQL & "   ,Coalesce(A.TEL    ,' ' ) as TEL "
        strSQL = strSQL & "   ,Coalesce(A.ZIPCD  ,' ' ) as ZIPCD "
        strSQL = strSQL & "   ,Coalesce(A.TYMD   ,0   ) as TYMD "
        strSQL = strSQL & "   ,Coalesce(A.ADDR1  ,' ' ) as ADDR1 "
        strSQL = strSQL & "   ,Coalesce(A.ADDR2  ,' ' ) as ADDR2 "
        strSQL = strSQL & "   ,Coalesce(A.SIME1  ,0   ) as SIME1 "
        strSQL = strSQL & "   ,Coalesce(A.SIME2  ,0   ) as SIME2 "
        strSQL = strSQL & "   ,Coalesce(A.SIME3  ,0   ) as SIME3 "
        strSQL = strSQL & "   ,Coalesce(A.SIME4  ,0   ) as SIME4 "
        strSQL = strSQL & "   ,Coalesce(A.SITE1  ,0   ) as SITE1 "
        strSQL = strSQL & "   ,Coalesce(A.SITE2  ,0   ) as SITE2 "
        strSQL = strSQL & "   ,Coalesce(A.SITE3  ,0   ) as SITE3 "
        strSQL = strSQL & "   ,Coalesce(A.SITE4  ,0   ) as SITE4 "
        strSQL = strSQL & " FROM  KMF A "

        strSQL = strSQL & " WHERE  A.KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND  A.CD BETWEEN " & lngKMF_S & " AND " & lngKMF_E
        strSQL = strSQL & "   AND  A.KAKFLG = 0 "
        strSQL = strSQL & "   AND  A.DELDATE =  0"

        dtbTable.Clear()
        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader()
            dtbTable.Clear()
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)

        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Fnc顧客締日支払予定日_取得 = False
        End Try
        ' Closes the reader only if it is still open, as the other read methods do.
        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If
    End Function

#End Region

End Class
