' Keeps the customer master KMF, its send copy SKMF and the receivable close table URTZT in step
' for the company held in mintKaisya. Receivable balances are written in two steps. URIZAN is
' first zeroed across every customer that shares an effective parent code, then set on each CCD
' row, and the changed rows are then re-copied into SKMF by deleting and reinserting them. SKMF
' work mostly goes through mobjSKMF, which the two dispatch functions first give this object's
' connection, DB helper and Oracle transaction, so those writes share one transaction. Read
' helpers load qualifying customers, referrer pairs or the latest close date through the shared
' mcmdMate and drdMate, and close the reader afterwards. Several routines take their key from
' mudtKMF(0), mlngCd or mlngCCd, so those must be set before the call.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Collections.Generic
Imports System.Linq

Imports Microsoft.VisualBasic
Imports System
Imports clsCommDB

Partial Public Class mclsKMF

    '----------------------------------------------------------------------
    '*002 Insert Start
    '----------------------------------------------------------------------
    '    概要：  【自動処理用】
    '    機能：  売掛残速報の顧客マスター残へ反映
    ' 　引数：  売掛残速報から取得した顧客／売掛金額
    '       D：  2016/04/19
    '----------------------------------------------------------------------
    Public Function Fnc売掛残速報_UpDate(ByVal lngKyaku As Long, ByVal lngCCD As Long, ByVal decURIZAN As Decimal) As Boolean
        ' Starts as success; each failed step below overwrites it with False, and the final copy
        ' step's result becomes the return value.
        Fnc売掛残速報_UpDate = True

        Dim strSQL As String = ""

        strSQL = ""
        ' The first statement clears URIZAN on the whole group, so that a balance left on any
        ' other member of the same parent does not survive. The date and time columns are stamped
        ' with the current system date as yyyyMMdd and the time as HHmmss numbers.
        strSQL = strSQL + " UPDATE KMF SET "                                            '顧客マスタ－更新
        strSQL = strSQL + "   HENDATE = " & Format(Now, "yyyyMMdd")                      '変更終了日付      / システム日付(年月日)
        strSQL = strSQL + "  ,KOSDATE = " & Format(Now, "yyyyMMdd")                      '反映日付          / ｼｽﾃﾑ日付
        strSQL = strSQL + "  ,KOSTIME = " & Format(Now, "HHmmss")                        '反映時間          / ｼｽﾃﾑ時分秒
        strSQL = strSQL + "  ,URIZAN  = 0 "                                              '売上債権額（売掛残）

        strSQL = strSQL + " WHERE "
        strSQL = strSQL & mintKaisya & " = KAISYA "
        ' The effective parent code is UOYACD when it is non-zero, otherwise the row's own CD. For
        ' example, a row with UOYACD 0 and CD 5001 matches lngKyaku 5001, while a row with UOYACD
        ' 5000 and CD 5001 matches only 5000.
        strSQL = strSQL + "   AND " & lngKyaku & " = DECODE(NVL(UOYACD, 0), 0, NVL(CD, 0), NVL(UOYACD, 0)) "

        ' The balance update runs only when the group reset succeeded; otherwise the function
        ' returns False without writing the new value.
        If FncSQL_write_Exec_No(strSQL) = True Then

            strSQL = ""
            strSQL = strSQL + " UPDATE KMF SET "                                            '顧客マスタ－更新
            strSQL = strSQL + "   HENDATE = " & Format(Now, "yyyyMMdd")                      '変更終了日付      / システム日付(年月日)
            strSQL = strSQL + "  ,KOSDATE = " & Format(Now, "yyyyMMdd")                      '反映日付          / ｼｽﾃﾑ日付
            strSQL = strSQL + "  ,KOSTIME = " & Format(Now, "HHmmss")                        '反映時間          / ｼｽﾃﾑ時分秒
            ' Writes the reported balance onto the row whose CCD matches. This must run after the
            ' reset, because that row can belong to the zeroed group and would otherwise be
            ' cleared again.
            strSQL = strSQL + "  ,URIZAN  = " & decURIZAN                                    '売上債権額（売掛残）

            strSQL = strSQL + " WHERE "
            strSQL = strSQL + "       KAISYA = " & mintKaisya
            strSQL = strSQL + "   AND CCD     = " & lngCCD
            If FncSQL_write_Exec_No(strSQL) = True Then
                ' mlngCCd is stored before the call because the CCD-keyed SKMF routines build
                ' their statements from this field rather than from a parameter.
                mlngCCd = lngCCD
                ' Mode 1 re-copies the updated KMF row into SKMF, so True is returned only when
                ' both updates and the copy succeed.
                Fnc売掛残速報_UpDate = Fnc送信顧客ファイル処理_CCD(1)
            Else
                Fnc売掛残速報_UpDate = False
            End If
        Else
            Fnc売掛残速報_UpDate = False
        End If

    End Function
    '----------------------------------------------------------------------


    Public Function Fnc売掛残速報_UpDate(ByVal lngKyaku As IEnumerable(Of Long), ByVal lngCCD As IEnumerable(Of Long), ByVal decURIZAN As IEnumerable(Of Decimal)) As Boolean
        ' Bulk form of the balance update using Oracle array binding, so each statement is sent
        ' once and executed once per array element. lngKyaku drives the number of group resets,
        ' while lngCCD and decURIZAN are paired by position. lngCCD is enumerated several times
        ' (count, array and the two follow-up calls), so it must yield the same items on every
        ' pass. Unlike the single form it does not set mlngCCd and passes the code list on
        ' instead.
        Dim strSQL As String = ""

        strSQL = ""
        strSQL = strSQL + " UPDATE KMF SET "                                            '顧客マスタ－更新
        strSQL = strSQL + "   HENDATE = " & Format(Now, "yyyyMMdd")                      '変更終了日付      / システム日付(年月日)
        strSQL = strSQL + "  ,KOSDATE = " & Format(Now, "yyyyMMdd")                      '反映日付          / ｼｽﾃﾑ日付
        strSQL = strSQL + "  ,KOSTIME = " & Format(Now, "HHmmss")                        '反映時間          / ｼｽﾃﾑ時分秒
        strSQL = strSQL + "  ,URIZAN  = 0 "                                              '売上債権額（売掛残）
        strSQL = strSQL + " WHERE "
        strSQL = strSQL + "   KAISYA = " & mintKaisya
        ' :KYAKU is bound as an Int64 array, so the same reset runs once for each parent code. The
        ' company code is still appended as a literal because it is the same for every execution.
        strSQL = strSQL + "   AND DECODE(NVL(UOYACD, 0), 0, NVL(CD, 0), NVL(UOYACD, 0)) = :KYAKU "
        Try
            Using cmd As Oracle.DataAccess.Client.OracleCommand = mcnnMate.CreateCommand()
                ' The command joins mtrnOracle, so these updates commit or roll back together with
                ' the rest of the caller's work on that transaction.
                cmd.Transaction = mtrnOracle
                cmd.CommandText = strSQL
                ' ArrayBindCount is the number of executions. Taking it and the parameter array
                ' from the same sequence keeps the two sizes equal.
                cmd.ArrayBindCount = lngKyaku.Count()
                cmd.Parameters.Add(New Oracle.DataAccess.Client.OracleParameter("KYAKU", Oracle.DataAccess.Client.OracleDbType.Int64, lngKyaku.ToArray(), ParameterDirection.Input))
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' On any failure the shared transaction is rolled back, which also discards earlier
            ' uncommitted work on it. The SQL text is then logged with psbログ出力ERR in interactive
            ' runs or psbログ出力ERR_LOG when gblnAutoRun is set.
            mtrnOracle.Rollback()
            If Not gblnAutoRun Then
                Call mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Else
                Call mobjcommDB.psbログ出力ERR_LOG(mstrPGMID, strSQL, Nothing)
            End If
            ' Returning here skips the per-CCD update and the SKMF refresh, so nothing after a
            ' failed reset is attempted.
            Return False
        End Try

        strSQL = ""
        strSQL = strSQL + " UPDATE KMF SET "                                            '顧客マスタ－更新
        strSQL = strSQL + "   HENDATE = " & Format(Now, "yyyyMMdd")                      '変更終了日付      / システム日付(年月日)
        strSQL = strSQL + "  ,KOSDATE = " & Format(Now, "yyyyMMdd")                      '反映日付          / ｼｽﾃﾑ日付
        strSQL = strSQL + "  ,KOSTIME = " & Format(Now, "HHmmss")                        '反映時間          / ｼｽﾃﾑ時分秒
        ' :URIZAN and :CCD are bound as parallel arrays, so the n-th balance is written to the row
        ' with the n-th CCD. For example, CCD {11, 12} with balances {300, 0} runs two updates,
        ' giving row 11 a balance of 300 and row 12 a balance of 0.
        strSQL = strSQL + "  ,URIZAN  = :URIZAN "                                    '売上債権額（売掛残）
        strSQL = strSQL + " WHERE "
        strSQL = strSQL + "       KAISYA = " & mintKaisya
        strSQL = strSQL + "   AND CCD     = :CCD "
        Try
            Using cmd As Oracle.DataAccess.Client.OracleCommand = mcnnMate.CreateCommand()
                cmd.Transaction = mtrnOracle
                cmd.CommandText = strSQL
                cmd.ArrayBindCount = lngCCD.Count()
                cmd.Parameters.Add(New Oracle.DataAccess.Client.OracleParameter("URIZAN", Oracle.DataAccess.Client.OracleDbType.Decimal, decURIZAN.ToArray(), ParameterDirection.Input))
                cmd.Parameters.Add(New Oracle.DataAccess.Client.OracleParameter("CCD", Oracle.DataAccess.Client.OracleDbType.Int64, lngCCD.ToArray(), ParameterDirection.Input))
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            mtrnOracle.Rollback()
            If Not gblnAutoRun Then
                Call mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Else
                Call mobjcommDB.psbログ出力ERR_LOG(mstrPGMID, strSQL, Nothing)
            End If
            Return False
        End Try

        ' After KMF is updated, the SKMF copies for the same CCD list are refreshed by calling the
        ' delete routine and then the copy routine with mode 1. False is returned as soon as
        ' either reports failure.
        If Fnc送信顧客_削除(lngCCD) = False Then
            Return False
        End If

        If Fnc顧客_TO_送信顧客_CCD(lngCCD, 1) = False Then
            Return False
        End If

        Return True
    End Function
    '----------------------------------------------------------------------

    '----------------------------------------------------------------------
    '    概要：  【手動処理】
    '　　機能：  売掛締日の取得範囲で対象明細の顧客コードを取得
    ' 　引数：  (I)　売掛残速報データテーブル
    '　　　　　　   顧客コードFrom/To/売掛締日/売掛計算終了日(基準売上日)/店舗コードFrom/To　
    '       R：  True=正常取得、False=取得失敗 
    '       D：  2013/10/24
    '----------------------------------------------------------------------
    Public Function Fnc顧客売掛範囲取得_H0941QF(ByRef dtbTokui As DataTable, ByVal lngKyaku_S As Long, ByVal lngKyaku_E As Long, ByVal intSime As Integer, ByVal intDate As Integer, ByVal intTenpo_S As Integer, ByVal intTenpo_E As Integer) As Boolean

        ' Fills dtbTokui with one row per customer in groups billed on close day intSime, together
        ' with the latest close date before intDate. Parent codes from lngKyaku_S to lngKyaku_E
        ' select the groups, and stores intTenpo_S to intTenpo_E limit which close records count.
        ' Returns False only when the query or the load throws.
        Fnc顧客売掛範囲取得_H0941QF = True

        Dim strSQL As String = ""

        ' The outer level groups by customer code, so MAX collapses the rows that the URTZT join
        ' produces for each customer into one.
        strSQL = strSQL & " SELECT  Coalesce(Y.TOKUI        , 0  ) AS TOKUI  "
        strSQL = strSQL & "        ,Coalesce(MAX(Y.NM)      ,' ' ) AS NM  "
        strSQL = strSQL & "        ,Coalesce(MAX(Y.UOYACD)  , 0  ) AS UOYACD "
        'v2.3.0.0↓↓
        strSQL = strSQL & "        ,Coalesce(MAX(B.S_DATE)  , 0  ) AS ZENDATE "
        'v2.3.0.0↑↑
        strSQL = strSQL & " FROM (      "
        ' Inner level Y lists each KMF row of the company with KAKFLG 0, using its own code as
        ' TOKUI. The name comes from X, and UOYACD is replaced by the effective parent code
        ' (UOYACD when non-zero, otherwise the row's own CD).
        strSQL = strSQL & "      SELECT  Coalesce(A.CD      , 0  ) AS TOKUI  "
        strSQL = strSQL & "             ,Coalesce(X.NM      ,' ' ) AS NM  "
        strSQL = strSQL & "             ,DECODE(Coalesce(A.UOYACD,0) ,0, NVL(A.CD,0),Coalesce(A.UOYACD,0)) AS UOYACD "
        'v2.9.0.0↓↓
        strSQL = strSQL & "        FROM  KMF A  "
        ' X holds the qualifying rows: those of the company whose effective parent code is in
        ' range, with DELDATE 0, KAKFLG 0 and any of SIME1 to SIME4 equal to intSime. Members join
        ' on effective parent = X.CD, so a group appears only when the row whose CD is the parent
        ' code qualifies. For example, with range 5000 to 5999 and parent 5000 qualifying, rows
        ' 5000, 5001 and 5002 (UOYACD 5000) all appear with the name of 5000.
        strSQL = strSQL & "          INNER JOIN (      "
        strSQL = strSQL & "              SELECT  Coalesce(B.CD,0 ) AS  CD "
        strSQL = strSQL & "                     ,Coalesce(B.NM    ,' ' )   AS  NM "
        strSQL = strSQL & "                     ,Coalesce(B.TAXKUBN,0  )   AS  TAXKUBN "
        strSQL = strSQL & "                     ,Coalesce(B.TAXCOMP,0  )   AS  TAXCOMP "
        strSQL = strSQL & "               FROM  KMF B  "
        strSQL = strSQL & "               WHERE B.KAISYA = " & mintKaisya
        strSQL = strSQL & "                 AND DECODE(Coalesce(B.UOYACD,0) ,0, NVL(B.CD,0),Coalesce(B.UOYACD,0)) BETWEEN  " & lngKyaku_S & " AND " & lngKyaku_E
        strSQL = strSQL & "                 AND B.DELDATE = 0        AND B.KAKFLG = 0    "
        strSQL = strSQL & "                 AND (( Coalesce(B.SIME1,0) = " & intSime & " ) OR ( Coalesce(B.SIME2,0) = " & intSime & " ) "
        strSQL = strSQL & "                   OR ( Coalesce(B.SIME3,0) = " & intSime & " ) OR ( Coalesce(B.SIME4,0) = " & intSime & ")) )X "
        'v2.9.0.0↑↑
        strSQL = strSQL & "          ON ( DECODE(Coalesce(A.UOYACD,0) ,0, NVL(A.CD,0),Coalesce(A.UOYACD,0)) = X.CD )  "
        strSQL = strSQL & "       WHERE A.KAISYA = " & mintKaisya & "  AND A.KAKFLG = 0"
        strSQL = strSQL & "       ORDER BY TOKUI ) Y "
        ' URTZT is left-joined so customers with no matching close record are still returned, with
        ' ZENDATE falling back to 0 through Coalesce.
        strSQL = strSQL & " LEFT JOIN URTZT B "
        strSQL = strSQL & "   ON ( B.KYAKU = Y.TOKUI   "
        strSQL = strSQL & "  AND B.KAISYA = " & mintKaisya
        'v2.3.0.0↓↓
        strSQL = strSQL & "  AND B.TENPO BETWEEN " & intTenpo_S & " AND " & intTenpo_E
        'v2.3.0.0↑↑
        strSQL = strSQL & "  AND B.KUBN = 0 AND B.DKUBN = 100 AND B.DELDATE = 0 "
        ' The strict less-than keeps a close dated on intDate itself out, so ZENDATE is the last
        ' close before it. For example, close records 5 and 9 with intDate 9 give ZENDATE 5,
        ' whereas Fnc直近売掛締日取得 uses less-or-equal and would return 9.
        strSQL = strSQL & "  AND B.S_DATE < " & intDate & ") "

        strSQL = strSQL & " GROUP BY  Y.TOKUI "

        ' The table is cleared before the query runs, so a failed run hands back an empty table
        ' rather than the previous result.
        dtbTokui.Clear()

        Try
            ' The shared mcmdMate is repointed at mcnnMate with this SQL, and its reader is kept
            ' in the shared drdMate until it is closed below.
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate

                '実行
                drdMate = .ExecuteReader
                dtbTokui.Clear()


                'OracleからData を取得
                dtbTokui.Load(drdMate, LoadOption.OverwriteChanges)

                Fnc顧客売掛範囲取得_H0941QF = True
            End With
        Catch ex As Exception
            Call mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Fnc顧客売掛範囲取得_H0941QF = False
        End Try

        ' Closes the reader in both outcomes; the IsClosed check keeps an already closed reader
        ' from being closed again.
        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function

    ''' <summary>
    ''' EDI送信対象 POS登録対象データ削除
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Fnc消去処理() As Boolean
        ' Deletes the KMF rows matching the company and CCD held in mudtKMF(0), which must be
        ' loaded before the call, and returns the executor's result directly.
        Fnc消去処理 = True
        Dim strSQL As String = ""

        strSQL = ""
        strSQL = strSQL & " DELETE FROM KMF "
        strSQL = strSQL & "  WHERE "
        strSQL = strSQL & "        KAISYA = " & mudtKMF(0).mintKAISYA
        strSQL = strSQL & "    AND CCD     = " & mudtKMF(0).mlngCCD

        Fnc消去処理 = FncSQL_write_Exec_No(strSQL)
    End Function

    '----------------------------------------------------------------------
    '    概要：  売掛締日の取得
    ' 　引数：  
    '		R：  締日（売掛締日の取得）
    '       D：  2016/04/19
    '----------------------------------------------------------------------
    Public Function Fnc直近売掛締日取得(ByVal intDate As Integer) As Integer
        ' Returns the latest S_DATE in URTZT up to and including intDate for the customer in
        ' mlngCd, counting only rows with KUBN 0, DKUBN 100 and DELDATE 0. NVL turns no matching
        ' rows into 0, so 0 means none found and -1 means the read failed. For example, close
        ' records 5 and 9 with intDate 8 return 5.
        Dim intRet As Integer = 0

        Dim strSQL As String = ""

        strSQL = ""
        strSQL = strSQL & " SELECT NVL(MAX(S_DATE), 0 )  AS SDATE "
        strSQL = strSQL & " FROM URTZT "
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "       KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND KYAKU  = " & mlngCd
        strSQL = strSQL & "   AND KUBN   = 0 "
        strSQL = strSQL & "   AND DKUBN  = 100 "
        strSQL = strSQL & "   AND DELDATE = 0 "
        strSQL = strSQL & "   AND S_DATE <= " & intDate

        ' The query result is read through the shared drdMate after fncSQL_Read_Exec succeeds. An
        ' aggregate without GROUP BY always yields exactly one row.
        If fncSQL_Read_Exec(strSQL) Then '読込

            With drdMate

                If .Read Then

                    'ﾃﾞｰﾀｾｯﾄ

                    intRet = .Item("SDATE")

                End If

            End With

        Else
            intRet = -1
        End If
        ' The reader is closed on both the success and failure paths whenever one was created.
        If drdMate IsNot Nothing Then drdMate.Close()

        Return intRet

    End Function
    '----------------------------------------------------------------------

#Region "【手動処理】（紹介者SQL_DataTable作成）"
    '----------------------------------------------------------------------
    '   概要：  紹介者SQL_DataTable作成
    '    引数：  (O)DBTable         :
    '       R：  True=正常終了、False=エラー終了
    '       D：  2013/10/17
    '----------------------------------------------------------------------
    Public Function Fnc紹介者_DataTable_Get(ByRef DBTable As DataTable) As Boolean

        ' Loads every customer of the company that has a referrer (SYOKAISYA above 0) into DBTable
        ' as CD/SYOKAISYA pairs ordered by CD. The table is cleared first, so on failure it comes
        ' back empty, the SQL is logged and the function returns False.
        Fnc紹介者_DataTable_Get = True

        Dim strSQL As String = ""

        strSQL = " SELECT  NVL(A.CD         ,0  ) AS CD "
        strSQL = strSQL & "       ,NVL(A.SYOKAISYA  ,0  ) AS SYOKAISYA "
        strSQL = strSQL & "  FROM KMF A "
        strSQL = strSQL & " WHERE A.KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND A.SYOKAISYA > 0 "
        strSQL = strSQL & " ORDER BY 1 "

        DBTable.Clear()

        Try
            ' Reuses the shared mcmdMate and drdMate in the same way as the range query, closing
            ' the reader afterwards.
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate

                '実行
                drdMate = .ExecuteReader
                DBTable.Clear()

                'OracleからData を取得
                DBTable.Load(drdMate, LoadOption.OverwriteChanges)

            End With
        Catch ex As Exception
            Call mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Fnc紹介者_DataTable_Get = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If


    End Function
#End Region

#Region "【自動処理】（送信顧客ファイル処理）"
    Public Function Fnc送信顧客ファイル処理(ByVal intMode As Integer) As Boolean

        ' Gives mobjSKMF this object's connection, DB helper and current transaction, so the SKMF
        ' statements it runs belong to the same Oracle transaction as the KMF updates. This wiring
        ' must happen before any mode's work.
        mobjSKMF.mcnnMate = mcnnMate
        mobjSKMF.mobjcommDB = mobjcommDB
        mobjSKMF.mtrnOracle = mtrnOracle

        ' Mode 1 rebuilds the SKMF copy of the customer in mudtKMF(0), mode 3 runs mobjSKMF's
        ' delete-target statement and mode 4 its delete statement. Any other value matches no
        ' Case, and the function returns its default of False.
        Select Case intMode
            Case 1
                Fnc送信顧客ファイル処理 = Fnc顧客_TO_送信顧客()
            Case 3
                Fnc送信顧客ファイル処理 = Sub送信顧客_削除対象()
            Case 4
                Fnc送信顧客ファイル処理 = Sub送信顧客_削除()
        End Select

    End Function

    '----------------------------------------------------------------------
    '   概要：  送信顧客_新規
    '    引数：  Nothing
    '       R：  True=正常処理、False=エラー終了 
    '       D：  2009/03/21
    '----------------------------------------------------------------------
    Private Function Sub送信顧客_新規() As Boolean
        Sub送信顧客_新規 = True

    End Function

    '----------------------------------------------------------------------
    '   概要：  送信顧客_削除対象
    '    引数：  Nothing
    '       R：  True=正常処理、False=エラー終了 
    '       D：  2009/03/21
    '----------------------------------------------------------------------
    Private Function Sub送信顧客_削除対象() As Boolean
        ' Keys mobjSKMF by the company and CD from mudtKMF(0), lets it build its own delete-target
        ' statement, and runs that through its executor, returning the executor's result.
        Sub送信顧客_削除対象 = True
        Dim strSQL As String = ""

        With mobjSKMF
            '企業コード
            .mintKaisya = mudtKMF(0).mintKAISYA
            .mlngCD = mudtKMF(0).mlngCD
            .Sub削除対象_SQL_作成(strSQL)
            Sub送信顧客_削除対象 = .FncSQL_write_Exec_No(strSQL)
        End With

    End Function

    '----------------------------------------------------------------------
    '   概要：  送信顧客_削除
    '    引数：  Nothing
    '       R：  True=正常処理、False=エラー終了 
    '       D：  2009/03/21
    '----------------------------------------------------------------------
    Private Function Sub送信顧客_削除() As Boolean
        ' Follows the same pattern as the delete-target routine but is keyed by this object's
        ' mintKaisya and mlngCd rather than mudtKMF(0), so those fields must hold the intended
        ' customer.
        Sub送信顧客_削除 = True
        Dim strSQL As String = ""

        With mobjSKMF
            '企業コード
            .mintKaisya = mintKaisya
            .mlngCD = mlngCd
            .Sub削除_SQL_作成(strSQL)
            Sub送信顧客_削除 = .FncSQL_write_Exec_No(strSQL)
        End With
    End Function

    '----------------------------------------------------------------------
    '   概要：  顧客_TO_送信顧客
    '    引数：  (I)Nothing
    '       R：  True=正常終了、False=エラー終了
    '       D：  2009/03/30
    '----------------------------------------------------------------------
    Private Function Fnc顧客_TO_送信顧客() As Boolean
        ' Refreshes the SKMF copy of the customer in mudtKMF(0) by deleting rows with its company
        ' and CD, then inserting the current KMF rows, so each run replaces the copy instead of
        ' adding to it. The insert runs only if the delete succeeds, and both go through
        ' mobjSKMF's executor on the shared transaction.
        Fnc顧客_TO_送信顧客 = True
        Dim strSQL As String = ""

        With mobjSKMF
            '更新SQL編集

            strSQL = ""
            strSQL = strSQL & " DELETE FROM SKMF "
            strSQL = strSQL & "  WHERE "
            strSQL = strSQL & "        KAISYA = " & mudtKMF(0).mintKAISYA
            strSQL = strSQL & "    AND CD     = " & mudtKMF(0).mlngCD

            '前更新
            If .FncSQL_write_Exec_No(strSQL) Then

                'SQL作成
                Call sub顧客_To_送信顧客_SQL(strSQL)

                ' Returns the insert's result, so a successful delete followed by a failed insert
                ' still reports False.
                Fnc顧客_TO_送信顧客 = .FncSQL_write_Exec_No(strSQL)
            Else
                Fnc顧客_TO_送信顧客 = False
            End If

        End With

    End Function
    '----------------------------------------------------------------------
    '   概要：  顧客_To_送信顧客_SQL
    '    引数：  (IO)strSQL
    '       D：  2009/03/30
    '----------------------------------------------------------------------
    Private Sub sub顧客_To_送信顧客_SQL(ByRef strSQL As String)
        ' Builds an INSERT ... SELECT that copies the KMF rows with the company and CD from
        ' mudtKMF(0) into SKMF, column for column. The two column lists map by position, so a
        ' column added to or removed from one list must be changed at the same place in the other.
        strSQL = ""
        strSQL = strSQL & "INSERT INTO SKMF ("
        strSQL = strSQL & "  KAISYA"                                             '                     NUMBER(3)
        strSQL = strSQL & " ,CD"                                                 '                     NUMBER(10)
        strSQL = strSQL & " ,CCD"                                                '                     NUMBER(10)
        strSQL = strSQL & " ,NM"                                                 '                     VARCHAR2(80)
        strSQL = strSQL & " ,KANA"                                               '                     VARCHAR2(80)
        strSQL = strSQL & " ,TEL"                                                '                     VARCHAR2(12)
        strSQL = strSQL & " ,KEITAI"                                             '                     VARCHAR2(12)
        strSQL = strSQL & " ,FAX"                                                '                     VARCHAR2(12)
        strSQL = strSQL & " ,MAIL"                                               '                     VARCHAR2(50)
        strSQL = strSQL & " ,MAIL1"                                              '                     VARCHAR2(50)
        strSQL = strSQL & " ,ZIPCD"                                              '                     VARCHAR2(7)
        strSQL = strSQL & " ,ADDR1"                                              '                     VARCHAR2(80)
        strSQL = strSQL & " ,ADDR2"                                              '                     VARCHAR2(80)
        strSQL = strSQL & " ,ADDR3"                                              '                     VARCHAR2(80)
        strSQL = strSQL & " ,OYACD"                                              '                     NUMBER(10)
        strSQL = strSQL & " ,TENPO"                                              '                     NUMBER(6)
        strSQL = strSQL & " ,TANTO"                                              '                     NUMBER(6)
        strSQL = strSQL & " ,SYOKAISYA"                                          '                     NUMBER(10)
        strSQL = strSQL & " ,NYUKAI"                                             '                     NUMBER(8)
        strSQL = strSQL & " ,SEX"                                                '                     NUMBER(1)
        strSQL = strSQL & " ,MARR"                                               '                     NUMBER(1)
        strSQL = strSQL & " ,TYMD"                                               '                     NUMBER(8)
        strSQL = strSQL & " ,SYKGYO"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,CHIKU"                                              '                     NUMBER(3)
        strSQL = strSQL & " ,RANK"                                               '                     NUMBER(1)
        strSQL = strSQL & " ,SKUBN1"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,SKUBN2"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,SKUBN3"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,SKUBN4"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,SKUBN5"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,SKUBN6"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,MEIFLG"                                             '                     NUMBER(1)
        strSQL = strSQL & " ,DMFLG"                                              '                     NUMBER(1)
        strSQL = strSQL & " ,MAILFLG"                                            '                     NUMBER(1)
        strSQL = strSQL & " ,BKKUBN"                                             '                     NUMBER(1)
        strSQL = strSQL & " ,KAKFLG"                                             '                     NUMBER(1)
        strSQL = strSQL & " ,UOYACD"                                             '                     NUMBER(10)
        strSQL = strSQL & " ,GENDO"                                              '                     NUMBER(6)
        strSQL = strSQL & " ,SIME1"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SITE1"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SIME2"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SITE2"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SIME3"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SITE3"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SIME4"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SITE4"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,KYAKUKUBN"                                          '                     NUMBER(1)
        strSQL = strSQL & " ,UDATE"                                              '                     NUMBER(8)
        strSQL = strSQL & " ,PDATE"                                              '                     NUMBER(8)
        strSQL = strSQL & " ,POINT"                                              '                     NUMBER(10)
        strSQL = strSQL & " ,MEMO"                                               '                     VARCHAR2(100)
        strSQL = strSQL & " ,SETDATE"                                            '                     NUMBER(8)
        strSQL = strSQL & " ,HENDATE"                                            '                     NUMBER(8)
        strSQL = strSQL & " ,KOSDATE"                                            '                     NUMBER(8)
        strSQL = strSQL & " ,KOSTIME"                                            '                     NUMBER(6)
        strSQL = strSQL & " ,TNMTNO"                                             '                     VARCHAR2(25)
        strSQL = strSQL & " ,PGMID"                                              '                     VARCHAR2(20)
        strSQL = strSQL & " ,PTIME"                                              '                     DATE
        strSQL = strSQL & " ,DELDATE"                                            '                     NUMBER(8)
        strSQL = strSQL & " ,PRANK"                                              '                     NUMBER(1)
        strSQL = strSQL & " ,DELFLAG "                                           '                     NUMBER(1)
        strSQL = strSQL & " ,YUKODATE "                                          '                     NUMBER(8)
        strSQL = strSQL & " ,PID "                                               '                     VARCHAR2(20)
        strSQL = strSQL & " ,PASSWORD "                                          '                     VARCHAR2(20)
        strSQL = strSQL & " ,RPOINT "                                            '                     NUMBER(11)
        strSQL = strSQL & " ,URIZAN"                                             '                     NUMBER(11,2)
        strSQL = strSQL & " ,MEMO2"                                              '                     VARCHAR2(200)
        strSQL = strSQL & " ,POINTNOR"                                           '                     NUMBER(11)
        strSQL = strSQL & " ,MYCARD"                                             '                     NUMBER(1)
        strSQL = strSQL & " ,KFLG"                                               '                     NUMBER(1)
        strSQL = strSQL & " ,NBRITU"                                             '                     NUMBER(1)
        strSQL = strSQL & " ,ZENPOINT"                                           '                     NUMBER(11)
        strSQL = strSQL & " ,FBANKCD"                                            '                     VARCHAR2(4)
        strSQL = strSQL & " ,FSTENCD"                                            '                     VARCHAR2(3)
        strSQL = strSQL & " ,KKUBN"                                              '                     NUMBER(1)
        strSQL = strSQL & " ,FKOZA"                                              '                     VARCHAR2(12)
        strSQL = strSQL & " ,FNAME"                                              '                     VARCHAR2(70)
        strSQL = strSQL & " ,NM2"                                                '                     VARCHAR2(40)
        strSQL = strSQL & " ) "
        strSQL = strSQL & " SELECT  "
        strSQL = strSQL & "  KAISYA"                                             '                     NUMBER(3)
        strSQL = strSQL & " ,CD"                                                 '                     NUMBER(10)
        strSQL = strSQL & " ,CCD"                                                '                     NUMBER(10)
        strSQL = strSQL & " ,NM"                                                 '                     VARCHAR2(80)
        strSQL = strSQL & " ,KANA"                                               '                     VARCHAR2(80)
        strSQL = strSQL & " ,TEL"                                                '                     VARCHAR2(12)
        strSQL = strSQL & " ,KEITAI"                                             '                     VARCHAR2(12)
        strSQL = strSQL & " ,FAX"                                                '                     VARCHAR2(12)
        strSQL = strSQL & " ,MAIL"                                               '                     VARCHAR2(50)
        strSQL = strSQL & " ,MAIL1"                                              '                     VARCHAR2(50)
        strSQL = strSQL & " ,ZIPCD"                                              '                     VARCHAR2(7)
        strSQL = strSQL & " ,ADDR1"                                              '                     VARCHAR2(80)
        strSQL = strSQL & " ,ADDR2"                                              '                     VARCHAR2(80)
        strSQL = strSQL & " ,ADDR3"                                              '                     VARCHAR2(80)
        strSQL = strSQL & " ,OYACD"                                              '                     NUMBER(10)
        strSQL = strSQL & " ,TENPO"                                              '                     NUMBER(6)
        strSQL = strSQL & " ,TANTO"                                              '                     NUMBER(6)
        strSQL = strSQL & " ,SYOKAISYA"                                          '                     NUMBER(10)
        strSQL = strSQL & " ,NYUKAI"                                             '                     NUMBER(8)
        strSQL = strSQL & " ,SEX"                                                '                     NUMBER(1)
        strSQL = strSQL & " ,MARR"                                               '                     NUMBER(1)
        strSQL = strSQL & " ,TYMD"                                               '                     NUMBER(8)
        strSQL = strSQL & " ,SYKGYO"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,CHIKU"                                              '                     NUMBER(3)
        strSQL = strSQL & " ,RANK"                                               '                     NUMBER(1)
        strSQL = strSQL & " ,SKUBN1"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,SKUBN2"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,SKUBN3"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,SKUBN4"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,SKUBN5"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,SKUBN6"                                             '                     NUMBER(6)
        strSQL = strSQL & " ,MEIFLG"                                             '                     NUMBER(1)
        strSQL = strSQL & " ,DMFLG"                                              '                     NUMBER(1)
        strSQL = strSQL & " ,MAILFLG"                                            '                     NUMBER(1)
        strSQL = strSQL & " ,BKKUBN"                                             '                     NUMBER(1)
        strSQL = strSQL & " ,KAKFLG"                                             '                     NUMBER(1)
        strSQL = strSQL & " ,UOYACD"                                             '                     NUMBER(10)
        strSQL = strSQL & " ,GENDO"                                              '                     NUMBER(6)
        strSQL = strSQL & " ,SIME1"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SITE1"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SIME2"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SITE2"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SIME3"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SITE3"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SIME4"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,SITE4"                                              '                     NUMBER(2)
        strSQL = strSQL & " ,KYAKUKUBN"                                          '                     NUMBER(1)
        strSQL = strSQL & " ,UDATE"                                              '                     NUMBER(8)
        strSQL = strSQL & " ,PDATE"                                              '                     NUMBER(8)
        strSQL = strSQL & " ,POINT"                                              '                     NUMBER(10)
        strSQL = strSQL & " ,MEMO"                                               '                     VARCHAR2(100)
        strSQL = strSQL & " ,SETDATE"                                            '                     NUMBER(8)
        strSQL = strSQL & " ,HENDATE"                                            '                     NUMBER(8)
        strSQL = strSQL & " ,KOSDATE"                                            '                     NUMBER(8)
        strSQL = strSQL & " ,KOSTIME"                                            '                     NUMBER(6)
        strSQL = strSQL & " ,TNMTNO"                                             '                     VARCHAR2(25)
        strSQL = strSQL & " ,PGMID"                                              '                     VARCHAR2(20)
        strSQL = strSQL & " ,PTIME"                                              '                     DATE
        strSQL = strSQL & " ,DELDATE"                                            '                     NUMBER(8)
        strSQL = strSQL & " ,PRANK"                                              '                     NUMBER(1)
        ' DELFLAG is filled with the literal 0 instead of a KMF column, so every fresh copy starts
        ' with DELFLAG 0 whatever the source row holds.
        strSQL = strSQL & " ,0       "                                           '                     NUMBER(1)
        strSQL = strSQL & " ,YUKODATE "                                          '                     NUMBER(8)
        strSQL = strSQL & " ,PID "                                               '                     VARCHAR2(20)
        strSQL = strSQL & " ,PASSWORD "                                          '                     VARCHAR2(20)
        strSQL = strSQL & " ,RPOINT "                                            '                     NUMBER(11)
        strSQL = strSQL & " ,URIZAN"                                             '                     NUMBER(11,2)
        strSQL = strSQL & " ,MEMO2"                                              '                     VARCHAR2(200)
        strSQL = strSQL & " ,POINTNOR"                                           '                     NUMBER(11)
        strSQL = strSQL & " ,MYCARD"                                             '                     NUMBER(1)
        strSQL = strSQL & " ,KFLG"                                               '                     NUMBER(1)
        strSQL = strSQL & " ,NBRITU"                                             '                     NUMBER(1)
        strSQL = strSQL & " ,ZENPOINT"                                           '                     NUMBER(11)
        strSQL = strSQL & " ,FBANKCD"                                            '                     VARCHAR2(4)
        strSQL = strSQL & " ,FSTENCD"                                            '                     VARCHAR2(3)
        strSQL = strSQL & " ,KKUBN"                                              '                     NUMBER(1)
        strSQL = strSQL & " ,FKOZA"                                              '                     VARCHAR2(12)
        strSQL = strSQL & " ,FNAME"                                              '                     VARCHAR2(70)
        strSQL = strSQL & " ,NM2"                                                '                     VARCHAR2(40)
        strSQL = strSQL & " FROM KMF "
        strSQL = strSQL & "  WHERE "
        strSQL = strSQL & "        KAISYA = " & mudtKMF(0).mintKAISYA
        strSQL = strSQL & "    AND CD     = " & mudtKMF(0).mlngCD
    End Sub
#End Region

#Region "【自動処理】（送信顧客ファイル処理_CCD）"
    Public Function Fnc送信顧客ファイル処理_CCD(ByVal intMode As Integer) As Boolean

        ' Performs the same wiring of connection, helper and transaction as the CD-keyed
        ' dispatcher, so the CCD-keyed SKMF statements run in the caller's transaction.
        mobjSKMF.mcnnMate = mcnnMate
        mobjSKMF.mobjcommDB = mobjcommDB
        mobjSKMF.mtrnOracle = mtrnOracle

        ' Modes 1 and 3 both rebuild the copy and pass the mode on to the SQL builder, while mode
        ' 4 only deletes the copy; any other value returns False. Every path keys on mlngCCd.
        Select Case intMode
            Case 1
                Fnc送信顧客ファイル処理_CCD = Fnc顧客_TO_送信顧客_CCD(intMode)

            Case 3
                Fnc送信顧客ファイル処理_CCD = Fnc顧客_TO_送信顧客_CCD(intMode)
            Case 4
                Fnc送信顧客ファイル処理_CCD = Fnc送信顧客_削除()
        End Select

    End Function

    '----------------------------------------------------------------------
    '   概要：  送信顧客_削除
    '機能：    売掛のﾚｼﾞ未処理は【送信】は行わないが、【削除】は売掛の全顧客を行う。
    '    引数：  Nothing
    '       R：  True=正常処理、False=エラー終了 
    '----------------------------------------------------------------------
    Public Function Fnc送信顧客_削除() As Boolean
        ' Removes the SKMF rows with this object's company and the CCD in mlngCCd, using this
        ' object's own executor rather than mobjSKMF. It returns False only when that statement
        ' fails.
        Fnc送信顧客_削除 = True

        Dim strSQL As String = ""

        strSQL = ""
        strSQL = strSQL & " DELETE FROM SKMF "
        strSQL = strSQL & "  WHERE "
        strSQL = strSQL & "        KAISYA = " & mintKaisya
        strSQL = strSQL & "    AND CCD    = " & mlngCCd

        If FncSQL_write_Exec_No(strSQL) Then
        Else
            Fnc送信顧客_削除 = False
        End If

    End Function


    '----------------------------------------------------------------------
    '   概要：  顧客_TO_送信顧客_CCD
    '    引数：  intMODE
    '       R：  True=正常処理、False=エラー終了 
    '       D：  2009/03/21
    '----------------------------------------------------------------------
    Private Function Fnc顧客_TO_送信顧客_CCD(ByVal intMODE As Integer) As Boolean
        ' CCD-keyed counterpart of the CD-keyed refresh. It deletes the SKMF rows for mintKaisya
        ' and mlngCCd, then inserts a new copy built for intMODE, running the insert only when the
        ' delete succeeded. The single-value balance update sets mlngCCd before reaching here.
        Fnc顧客_TO_送信顧客_CCD = True
        Dim strSQL As String = ""

        With mobjSKMF
            '更新SQL編集

            strSQL = ""
            ' The delete matches on CCD rather than CD, so only the copies sharing that CCD are
            ' replaced, not the whole group.
            strSQL = strSQL & " DELETE FROM SKMF "
            strSQL = strSQL & "  WHERE "
            strSQL = strSQL & "        KAISYA = " & mintKaisya
            strSQL = strSQL & "    AND CCD    = " & mlngCCd

            '前更新
            If .FncSQL_write_Exec_No(strSQL) Then

                'SQL作成
                Call sub顧客_To_送信顧客_SQL_CCD(strSQL, intMODE)

                '更新実行
                Fnc顧客_TO_送信顧客_CCD = .FncSQL_write_Exec_No(strSQL)
            Else
                Fnc顧客_TO_送信顧客_CCD = False
            End If

        End With

    End Function


#End Region

End Class
