' Builds Oracle SQL for the KMF customer table by joining numeric arguments and the company code
' mintKaisya into text, then runs it through the shared command mcmdMate on connection mcnnMate.
' Read methods clear and fill a DataTable from the shared reader drdMate, then close it. Write
' methods call ExecuteNonQuery in one of two ways. FncSQL_write_Exec and fnc更新SQL実行 open and
' commit their own transaction. FncSQL_write_Exec_No and FncSql_write_Exec取引更新 only join the
' transaction already held in mtrnOracle, so the caller owns its begin and commit. Failures are
' logged with the SQL text through mobjcommDB and returned as False rather than thrown.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Math
Imports Oracle.DataAccess.Client

Partial Public Class mclsKMF
    ' ADOオブジェクトを定義

    ' 会社コード

    Public Function Fnc顧客番号変更(lngKyakuF As Long, lngCD As Long, lngCCD As Long) As Boolean
        ' Renumbers a customer in three statements. The row whose CCD equals lngKyakuF gets the
        ' new CD and CCD plus fresh change and update stamps. Then every OYACD and UOYACD that
        ' pointed at lngKyakuF is moved to lngCD. Each statement goes through FncSQL_write_Exec_No
        ' inside the caller's mtrnOracle. The first failure rolls that transaction back and stops
        ' the rest, returning False.
        Fnc顧客番号変更 = True

        Dim strSQL As String = ""
        strSQL = strSQL & " UPDATE  KMF  SET "
        ' Date and time are formatted and joined unquoted, so they land as plain numbers. For
        ' example, 09:05:07 becomes 090507, which Oracle reads as 90507.
        strSQL = strSQL & "   HENDATE = " & Format(Now, "yyyyMMdd")
        strSQL = strSQL & "  ,KOSDATE = " & Format(Now, "yyyyMMdd")
        strSQL = strSQL & "  ,KOSTIME = " & Format(Now, "HHmmss")
        strSQL = strSQL & "  ,CD      = " & lngCD
        strSQL = strSQL & "  ,CCD     = " & lngCCD
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "       KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND CCD    = " & lngKyakuF
        Fnc顧客番号変更 = FncSQL_write_Exec_No(strSQL)
        If Fnc顧客番号変更 = False Then Exit Function

        ' Runs only when the CCD update succeeded. It moves child rows whose OYACD referenced the
        ' old number over to lngCD, not lngCCD.
        strSQL = " UPDATE  KMF  SET "
        strSQL = strSQL & "  OYACD      = " & lngCD
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "       KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND OYACD    = " & lngKyakuF
        Fnc顧客番号変更 = FncSQL_write_Exec_No(strSQL)
        If Fnc顧客番号変更 = False Then Exit Function

        strSQL = " UPDATE  KMF  SET "
        strSQL = strSQL & "  UOYACD      = " & lngCD
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "       KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND UOYACD    = " & lngKyakuF
        ' The result of the UOYACD update becomes the function's result directly.
        Fnc顧客番号変更 = FncSQL_write_Exec_No(strSQL)
        Exit Function

    End Function

#Region "テンプレートデータ配信用データテーブル取得"
    ''' <summary>
    ''' Returns rows of (TENPO, KMF). With blnItem, each store code in intStart..intEnd is paired
    ''' with every customer CD of the company, since the two tables are joined only on KAISYA. With
    ''' blnAll, each distinct customer code comes back once under TENPO 99999. When both flags are
    ''' set the two parts are combined. When both are False, the text is only the ORDER BY clause,
    ''' so the reader call throws and the method logs and returns False.
    ''' </summary>
    Public Function FncKMF_DataTable_Get(ByRef DBTable As DataTable, ByVal blnItem As Boolean, ByVal blnAll As Boolean, ByVal intStart As Integer, ByVal intEnd As Integer) As Boolean
        FncKMF_DataTable_Get = False

        Dim strSQL As String = ""

        '項目設定がある場合
        If blnItem = True Then
            'SQL文作成
            strSQL = " SELECT  NVL(A.CD,   0) AS TENPO"
            strSQL = strSQL & "       ,NVL(B.CD,   0) AS KMF "
            strSQL = strSQL & "  FROM TENPO A , KMF B "
            strSQL = strSQL & " WHERE A.KAISYA = " & mintKaisya & " And  B.KAISYA = " & mintKaisya
            strSQL = strSQL & "   AND A.CD BETWEEN " & intStart & " AND " & intEnd
        End If

        'オール出力設定がありの場合
        If blnItem = True And blnAll = True Then
            ' UNION ALL keeps duplicate rows. The two SELECTs must match in column count and
            ' order, which is why both produce TENPO then KMF.
            strSQL = strSQL & "UNION ALL  "
        End If

        'オール項目がONだった場合
        If blnAll = True Then
            ' The fixed store value 99999 marks the company-wide group. ORDER BY 1 places it after
            ' real stores whose codes are lower.
            strSQL = strSQL & " SELECT  99999             AS TENPO"
            strSQL = strSQL & "        ,NVL(A.KMF,   0)   AS KMF"
            strSQL = strSQL & " FROM "
            strSQL = strSQL & " (SELECT  DISTINCT(NVL(A.CD,   0)) AS KMF "
            strSQL = strSQL & "    FROM  KMF A WHERE A.KAISYA = " & mintKaisya & ") A "
        End If

        ' This ORDER BY applies to the combined result, not just the last SELECT.
        strSQL = strSQL & " ORDER BY 1,2 "
        ''テーブルクリア
        DBTable.Clear()

        Try
            ' コマンドオブジェクトへ設定
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            ' drdMate is a class field shared with the other readers. It is closed after the Try,
            ' so it is also closed when Load fails.
            drdMate = mcmdMate.ExecuteReader
            DBTable.Clear()
            DBTable.Load(drdMate, LoadOption.OverwriteChanges)

            FncKMF_DataTable_Get = True

        Catch objException As Exception
            ' Only the program id and SQL text are logged. The exception itself is dropped and the
            ' caller sees just False.
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            FncKMF_DataTable_Get = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed <> True Then
            drdMate.Close()
        End If

    End Function

    ''' <summary>
    ''' Works like FncKMF_DataTable_Get, but adds an optional middle column chosen by intType: 2
    ''' gives CHIKU, 3 gives ZIPCD, 4 gives RANK, and any other value gives none. Customers in both
    ''' parts are limited to CCD in lngKYAKU_S..lngKYAKU_E. For example, intType 3 with both flags
    ''' True yields TENPO, ZIPCD, KYAKU, sorted by store and then by zip.
    ''' </summary>
    Public Function FncKMF_DataTable_Get_A(ByRef DBTable As DataTable,
                                       ByVal intType As Integer,
                                       ByVal blnItem As Boolean,
                                       ByVal blnAll As Boolean,
                                       ByVal intTENPO_S As Integer,
                                       ByVal intTENPO_E As Integer,
                                       ByVal lngKYAKU_S As Long,
                                       ByVal lngKYAKU_E As Long) As Boolean


        FncKMF_DataTable_Get_A = False

        Dim strSQL As String = ""

        '項目設定がある場合
        If blnItem = True Then
            '店
            strSQL = " SELECT  NVL(A.CD ,  0) AS TENPO"
            '抽出条件追加
            Select Case intType
                Case 2
                    '地区
                    strSQL = strSQL & "       ,NVL(B.CHIKU,  0) AS CHIKU "
                Case 3
                    '郵便番号
                    strSQL = strSQL & "       ,NVL(B.ZIPCD,  0)  AS ZIPCD "
                Case 4
                    '得意様ランク
                    strSQL = strSQL & "       ,NVL(B.RANK ,  0) AS RANK "
            End Select
            '顧客
            strSQL = strSQL & "       ,NVL(B.KMF,  0) AS KYAKU "
            strSQL = strSQL & "  FROM TENPO A ,"
            ' Inline view B removes duplicate customer-code rows together with the extra column.
            ' KMF is its alias for Y.CD, and the outer list reads it as KYAKU.
            strSQL = strSQL & " (SELECT  DISTINCT(NVL(Y.CD,   0)) AS KMF "
            Select Case intType
                Case 2
                    '地区
                    strSQL = strSQL & "       ,NVL(Y.CHIKU,  0) AS CHIKU "
                Case 3
                    '郵便番号
                    strSQL = strSQL & "       ,TO_NUMBER(REPLACE(NVL(Y.ZIPCD,'0'),'-','')) AS ZIPCD "
                Case 4
                    '得意様ランク
                    strSQL = strSQL & "       ,NVL(Y.RANK ,  0) AS RANK "
            End Select
            strSQL = strSQL & "    FROM  KMF Y WHERE Y.KAISYA = " & mintKaisya
            strSQL = strSQL & "   AND Y.CCD BETWEEN " & lngKYAKU_S & " AND " & lngKYAKU_E & ") B "

            strSQL = strSQL & " WHERE A.KAISYA = " & mintKaisya
            strSQL = strSQL & "   AND A.CD BETWEEN " & intTENPO_S & " AND " & intTENPO_E
        End If

        'オール出力設定がありの場合
        If blnItem = True And blnAll = True Then
            ' Both SELECTs add the same intType column in the same position, so the union lines
            ' up.
            strSQL = strSQL & "UNION ALL  "
        End If

        'オール項目がONだった場合
        If blnAll = True Then
            ' Keeps the first part's column order (TENPO, optional column, KYAKU) so the UNION ALL
            ' columns line up.
            strSQL = strSQL & " SELECT  99999             AS TENPO"
            Select Case intType
                Case 2
                    '地区
                    strSQL = strSQL & "       ,NVL(A.CHIKU,  0) AS CHIKU "
                Case 3
                    '郵便番号
                    strSQL = strSQL & "       ,NVL(A.ZIPCD,  0) AS ZIPCD "
                Case 4
                    '得意様ランク
                    strSQL = strSQL & "       ,NVL(A.RANK ,  0) AS RANK "
            End Select
            strSQL = strSQL & "        ,NVL(A.KMF,   0)   AS KYAKU"
            strSQL = strSQL & " FROM "
            strSQL = strSQL & " (SELECT  DISTINCT(NVL(A.CD,   0)) AS KMF "
            Select Case intType
                Case 2
                    '地区
                    strSQL = strSQL & "       ,NVL(A.CHIKU,  0) AS CHIKU "
                Case 3
                    '郵便番号
                    strSQL = strSQL & "       ,TO_NUMBER(REPLACE(NVL(A.ZIPCD,'0'),'-','')) AS ZIPCD "
                Case 4
                    '得意様ランク
                    strSQL = strSQL & "       ,NVL(A.RANK ,  0) AS RANK "
            End Select
            strSQL = strSQL & "    FROM  KMF A WHERE A.KAISYA = " & mintKaisya
            ' The same customer range is applied here as in the blnItem branch.
            strSQL = strSQL & "   AND A.CCD BETWEEN " & lngKYAKU_S & " AND " & lngKYAKU_E & ") A "

        End If

        strSQL = strSQL & " ORDER BY 1,2 "
        ''テーブルクリア
        DBTable.Clear()

        Try
            ' コマンドオブジェクトへ設定
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader
            DBTable.Clear()
            DBTable.Load(drdMate, LoadOption.OverwriteChanges)

            FncKMF_DataTable_Get_A = True

        Catch objException As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            FncKMF_DataTable_Get_A = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed <> True Then
            drdMate.Close()
        End If

    End Function
#End Region

    ' ****************************************************************
    '　データセット作成(SQL開放有り)
    ' ****************************************************************
    Private Function fncSQL_Read_Exec(ByVal strSQL As String) As Boolean
        ' Returns True only when the query produced at least one row. The reader is left open in
        ' drdMate for the caller to read and close. On an error, the failure is logged and the
        ' result is False.
        fncSQL_Read_Exec = False

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            drdMate = mcmdMate.ExecuteReader

            If drdMate.HasRows = True Then
                fncSQL_Read_Exec = True
            Else
                fncSQL_Read_Exec = False
            End If

        Catch objException As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            fncSQL_Read_Exec = False
        End Try

    End Function

    ' ****************************************************************
    '　テーブル作成(SQL開放無し)
    ' ****************************************************************
    Public Function fncSQL_DataTable_EXEC(ByVal strSQL As String) As Boolean
        ' Results go into the class field mDBTable, which is cleared first, so each call replaces
        ' what the previous call loaded.
        Dim drdTable As OracleDataReader

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            drdTable = mcmdMate.ExecuteReader
            mDBTable.Clear()

            mDBTable.Load(drdTable, LoadOption.OverwriteChanges)

            fncSQL_DataTable_EXEC = True

        Catch objException As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            fncSQL_DataTable_EXEC = False

        End Try

    End Function

    ''' <summary>
    ''' Runs one statement in its own transaction. Only after the commit does it log with
    ''' mudtKMF(0).mlngCCD: int処理 新規 logs a new entry, 変更 a change, 削除 a delete. Any other value
    ''' logs nothing.
    ''' </summary>
    Private Function fnc更新SQL実行(ByVal int処理 As Integer, ByVal strSQL As String) As Boolean
        ' 更新系ＳＱＬ実行

        mtrnOracle = mcnnMate.BeginTransaction()

        ' BeginTransaction runs before the Try, so an error while opening the transaction reaches
        ' the caller instead of being logged here.
        Try
            ' コマンドオブジェクトへ設定
            With mcmdMate
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            mcmdMate.Transaction = mtrnOracle

            mcmdMate.ExecuteNonQuery()
            mtrnOracle.Commit()

            If int処理 = 新規 Then
                ' "#############0" and "####0" print the number with no grouping and at least one
                ' digit. For example, 0 prints as "0" and 1234 as "1234". The customer shown is
                ' always mudtKMF(0).mlngCCD, whatever the SQL touched.
                mobjcommDB.psbログ出力(mstrPGMID & ",顧客ｺｰﾄﾞ:" & Format(mudtKMF(0).mlngCCD, "#############0") & " を顧客マスターに新規登録しました。 担当者:" & Format(mlngTANTO, "####0"))
            ElseIf int処理 = 変更 Then
                mobjcommDB.psbログ出力(mstrPGMID & ",顧客ｺｰﾄﾞ:" & Format(mudtKMF(0).mlngCCD, "#############0") & " を顧客マスターに変更登録しました。 担当者:" & Format(mlngTANTO, "####0"))
            ElseIf int処理 = 削除 Then
                mobjcommDB.psbログ出力(mstrPGMID & ",顧客ｺｰﾄﾞ:" & Format(mudtKMF(0).mlngCCD, "#############0") & " を顧客マスターから削除しました。   担当者:" & Format(mlngTANTO, "####0"))
            End If

            fnc更新SQL実行 = True

        Catch objException As Exception
            ' Rollback undoes this method's own transaction, then the SQL is logged and False is
            ' returned.
            mtrnOracle.Rollback()

            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            fnc更新SQL実行 = False

        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Runs one statement inside the transaction already in mtrnOracle and never commits, so
    ''' several calls can be grouped before the caller commits. On failure, the rollback discards
    ''' every earlier statement in that same transaction, and the transaction cannot be used again.
    ''' </summary>
    Public Function FncSQL_write_Exec_No(ByVal strSQL As String) As Boolean

        Try
            ' コマンドオブジェクトへ設定
            With mcmdMate
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            mcmdMate.Transaction = mtrnOracle
            mcmdMate.ExecuteNonQuery()

            FncSQL_write_Exec_No = True

        Catch objException As Exception
            mtrnOracle.Rollback()
            ' gblnAutoRun chooses which of the two mobjcommDB error loggers receives the failed
            ' SQL.
            If gblnAutoRun = False Then
                mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Else
                mobjcommDB.psbログ出力ERR_LOG(mstrPGMID, strSQL, Nothing)
            End If
            FncSQL_write_Exec_No = False

        End Try

        Exit Function
    End Function

    ''' <summary>
    ''' Opens, uses and commits its own transaction for a single statement. The new transaction
    ''' replaces whatever mtrnOracle held before the call. The result starts True and turns False
    ''' only in the Catch.
    ''' </summary>
    Public Function FncSQL_write_Exec(ByVal strSQL As String) As Boolean

        FncSQL_write_Exec = True

        '  トランザクション開始
        mtrnOracle = mcnnMate.BeginTransaction()

        Try
            ' コマンドオブジェクトへ設定
            With mcmdMate
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            mcmdMate.Transaction = mtrnOracle
            mcmdMate.ExecuteNonQuery()
            mtrnOracle.Commit()


        Catch objException As Exception
            mtrnOracle.Rollback()
            If gblnAutoRun = False Then
                mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Else
                mobjcommDB.psbログ出力ERR_LOG(mstrPGMID, strSQL, Nothing)
            End If
            FncSQL_write_Exec = False

        End Try

        Exit Function
    End Function

#Region "データ抽出SQL文取得(データ取得：お誕生日ﾘｽﾄ)"
    ' ***********************************************************************************
    '　機能      : データ抽出SQL文取得(データ取得：お誕生日ﾘｽﾄ)
    '　返り値    : True:データあり False:データなし
    '　機能説明  : 概要:          対象データの取得用SQL文を取得する。
    '　            入力: intTenpo_S： 対象開始店舗コード
    '　            入力: intTenpo_E： 対象終了店舗コード
    ' 　            入力: intChiku_S： 対象開始地区コード
    ' 　            入力: intChiku_E： 対象終了地区コード
    ' 　            入力: intTymd  :   ダイレクトメール配布対象生年月日
    '                                 生年月日の月数ｰ1(12月を入力した場合、
    '                                                  12ヶ月後に誕生日を迎える＝
    '                                                  1月にが誕生日のデータを抽出)
    '　            出力: DBTable : データセット
    '   　　　　　+---------------+--------+------------------------------------+
    '　            |UDATE          |   10   | 取引月日                           |
    '　            |TYMD           |    8   | 生年月日                           |
    '　            |KYAKU          |   13   | 顧客コード                         |
    '   　　　　　|NM             |LEN(40) | 顧客名                            |
    '　            |ADDR1          |LEN(40) | 顧客住所1                          |
    '　            |ADDR2          |LEN(40) | 顧客住所2                          |
    '　            |ADDR3          |LEN(40) | 顧客住所3                          |
    '　            |TEL            |LEN(15) | 顧客電話番号                       |
    '　            |TENPO          |    4   | 顧客店舗コード                     |
    '　            |CHIKU_CD       |    4   | 顧客地区コード                     |
    '　            |CHIKU_NM       |LEN(40) | 地区名称                           |
    '　            |KINGAKU        |        | 金額(0固定)                        |
    '　            +---------------+--------+------------------------------------+
    ' ***********************************************************************************
    Public Function fncSQL_お誕生日ﾘｽﾄ(ByVal intTenpo_S As Integer, ByVal intTenpo_E As Integer, _
                               ByVal intChiku_S As Integer, ByVal intChiku_E As Integer, _
                               ByVal intTymd As Integer, _
                               ByRef DBTable As DataTable) As Boolean
        ' Selects customers whose birth month matches intTymd, within the store and district
        ' ranges. Characters 5 and 6 of an eight-digit TYMD are the month, so '03' compares equal
        ' to an intTymd of 3. The method returns True whenever the query runs, even when no rows
        ' match.
        Dim strSQL As String

        fncSQL_お誕生日ﾘｽﾄ = False
        strSQL = ""
        strSQL = " SELECT"
        strSQL = strSQL & " NVL(A.CD,0)      AS KYAKU  , "
        strSQL = strSQL & " NVL(A.NM,' ')    AS NM, "
        strSQL = strSQL & " NVL(A.ADDR1,' ') AS ADDR1,     "
        strSQL = strSQL & " NVL(A.ADDR2,' ') AS ADDR2,     "
        strSQL = strSQL & " NVL(A.ADDR3,' ') AS ADDR3,     "
        strSQL = strSQL & " NVL(A.TEL,' ')   AS TEL,      "
        strSQL = strSQL & " NVL(A.TENPO,0)   AS TENPO,  "
        strSQL = strSQL & " NVL(A.CHIKU,0)   AS CHIKU_CD, "
        strSQL = strSQL & " NVL(B.NM, ' ')      AS CHIKU_NM, "
        strSQL = strSQL & " NVL(A.TYMD,0)    AS TYMD,     "
        strSQL = strSQL & " NVL(A.UDATE,0)   AS UDATE,    "
        strSQL = strSQL & " 0                AS KINGAKU   "

        strSQL = strSQL & " FROM KMF A , SNAME B,"
        strSQL = strSQL & " (SELECT NVL(CCD,0)   AS CCD   "
        strSQL = strSQL & "    FROM KMF "
        strSQL = strSQL & "   WHERE KAISYA = " & mintKaisya

        strSQL = strSQL & "     AND TENPO BETWEEN " & intTenpo_S & " AND " & intTenpo_E
        strSQL = strSQL & "     AND CHIKU BETWEEN " & intChiku_S & " AND " & intChiku_E
        ' Inline view C picks the CCDs that meet the same store, district and month filters. It is
        ' joined back to A on CCD at the end of the WHERE clause.
        strSQL = strSQL & "     AND SUBSTR(TYMD,5,2) = " & intTymd & ") C "

        strSQL = strSQL & "   WHERE A.KAISYA =" & mintKaisya

        strSQL = strSQL & "     AND A.TENPO  BETWEEN " & intTenpo_S & " AND " & intTenpo_E
        strSQL = strSQL & "     AND A.CHIKU  BETWEEN " & intChiku_S & " AND " & intChiku_E
        strSQL = strSQL & "     AND SUBSTR(A.TYMD,5,2)  = " & intTymd
        strSQL = strSQL & "     AND C.CCD    = A.CCD "

        ' (+) is Oracle's outer-join marker. A customer with no SNAME row for MAIN 90 and its
        ' district still appears, with CHIKU_NM set to ' ' by the NVL.
        strSQL = strSQL & "     AND A.KAISYA = B.kaisya(+)  "
        strSQL = strSQL & "     AND 90       = B.MAIN(+) "
        strSQL = strSQL & "     AND A.chiku  = B.SUB(+) "

        DBTable.Clear()

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            drdMate = mcmdMate.ExecuteReader
            DBTable.Clear()
            DBTable.Load(drdMate, LoadOption.OverwriteChanges)

            fncSQL_お誕生日ﾘｽﾄ = True

        Catch objException As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            fncSQL_お誕生日ﾘｽﾄ = False

        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed <> True Then drdMate.Close()

    End Function
#End Region

#Region "データ抽出SQL文取得(データ取得：休眠対象者リスト)"
    ' ***********************************************************************************
    '　機能      : データ抽出SQL文取得(データ取得：休眠対象者リスト)
    '　返り値    : True:データあり False:データなし
    '　機能説明  : 概要:          対象データの取得用SQL文を取得する。
    '　            入力: intTenpo_S： 対象開始店舗コード
    '　            入力: intTenpo_E： 対象終了店舗コード
    ' 　            入力: intChiku_S： 対象開始地区コード
    ' 　            入力: intChiku_E： 対象終了地区コード
    ' 　            入力: intUdate:   取引日付(この日付より前に利用していない得意様)
    '　            出力: DBTable : データセット
    '   　　　　　+---------------+--------+------------------------------------+
    '　            |KYAKU_CD       |   13   | 顧客コード                         |
    '   　　　　　|KYAKU_NM       |LEN(40) | 顧客名                             |
    '　            |ADDR1          |LEN(40) | 顧客住所1                          |
    '　            |ADDR2          |LEN(40) | 顧客住所2                          |
    '　            |ADDR3          |LEN(40) | 顧客住所3                          |
    '　            |TEL            |LEN(15) | 顧客電話番号                       |
    '　            |K_TENPO        |   4    | 顧客店舗                           |
    '　            |CHIKU_CD       |   4    | 顧客地区コード                     |
    '　            |CHIKU_NM       |LEN(40) | 顧客地区名                         |
    '　            |RANK           |   1    | 顧客ランク                         |
    '　            |UDATE          |   10   | 取引月日                           |
    '　            +---------------+--------+------------------------------------+
    ' ***********************************************************************************
    Public Function fncSQL_休眠ﾘｽﾄ(ByVal intTenpo_S As Integer, ByVal intTenpo_E As Integer, _
                               ByVal intChiku_S As Integer, ByVal intChiku_E As Integer, _
                               ByVal intUdate As Integer, _
                               ByRef DBTable As DataTable) As Boolean
        ' Lists customers whose last transaction date UDATE is on or before intUdate, within the
        ' store and district ranges. Inline view C picks the qualifying CCD and UDATE pairs, and A
        ' must match both. A customer with a NULL UDATE passes C as 0 but fails A.UDATE = C.UDATE,
        ' so it drops out.
        Dim strSQL As String

        fncSQL_休眠ﾘｽﾄ = False
        strSQL = ""
        strSQL = " SELECT"
        strSQL = strSQL & " NVL(A.CD,0)      AS KYAKU_CD, "
        strSQL = strSQL & " NVL(A.NM,' ')    AS KYAKU_NM, "
        strSQL = strSQL & " NVL(A.ADDR1,' ') AS ADDR1,     "
        strSQL = strSQL & " NVL(A.ADDR2,' ') AS ADDR2,     "
        strSQL = strSQL & " NVL(A.ADDR3,' ') AS ADDR3,     "
        strSQL = strSQL & " NVL(A.TEL,' ')   AS TEL,      "
        strSQL = strSQL & " NVL(A.TENPO,0)   AS K_TENPO,  "
        strSQL = strSQL & " NVL(A.CHIKU,0)   AS CHIKU_CD, "
        ' NVL converts 0 to the type of the name column. A missing district name therefore shows
        ' as '0' here, where the birthday list shows ' '.
        strSQL = strSQL & " NVL(B.NM,0)      AS CHIKU_NM, "
        strSQL = strSQL & " NVL(A.RANK,0)    AS RANK,     "
        strSQL = strSQL & " NVL(A.UDATE,0)   AS UDATE     "

        strSQL = strSQL & " FROM KMF A , SNAME B,"
        strSQL = strSQL & " (SELECT NVL(CCD,0)   AS CCD,  "
        strSQL = strSQL & "         NVL(UDATE,0) AS UDATE "
        strSQL = strSQL & "    FROM KMF "
        strSQL = strSQL & "   WHERE KAISYA = " & mintKaisya

        strSQL = strSQL & "     AND TENPO BETWEEN " & intTenpo_S & " AND " & intTenpo_E
        strSQL = strSQL & "     AND CHIKU BETWEEN " & intChiku_S & " AND " & intChiku_E
        strSQL = strSQL & "     AND UDATE <= " & intUdate & ") C "

        strSQL = strSQL & "   WHERE A.KAISYA =" & mintKaisya

        strSQL = strSQL & "     AND A.TENPO  BETWEEN " & intTenpo_S & " AND " & intTenpo_E
        strSQL = strSQL & "     AND A.CHIKU  BETWEEN " & intChiku_S & " AND " & intChiku_E

        strSQL = strSQL & "     AND A.CCD    = C.CCD "
        strSQL = strSQL & "     AND A.UDATE  = C.UDATE "

        strSQL = strSQL & "     AND A.KAISYA = B.kaisya(+)  "
        strSQL = strSQL & "     AND 90       = B.MAIN(+) "
        strSQL = strSQL & "     AND A.chiku  = B.SUB(+) "

        DBTable.Clear()

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            drdMate = mcmdMate.ExecuteReader
            DBTable.Clear()
            DBTable.Load(drdMate, LoadOption.OverwriteChanges)

            fncSQL_休眠ﾘｽﾄ = True

        Catch objException As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            fncSQL_休眠ﾘｽﾄ = False

        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed <> True Then drdMate.Close()

    End Function
#End Region


#Region "顧客更新処理"
    '
    ' 顧客の取引日付・ポイント日付を更新
    '
    Public Function Fnc取引日付_Syori(ByVal intDKubn As Integer, ByVal intDate As Integer, ByVal intUTime As Integer, _
                                 ByVal int会社 As Integer, ByVal lngKYAKU As Long, ByVal lngCCD As Long, _
                                 ByVal intPoint As Integer, _
                                 ByVal intSysDate As Integer, ByVal intSysTime As Integer, Optional intYUKODATE As Integer = 0) As Boolean
        ' Clears the update record, then fills mudtKMF(0) with the key and stamp values before
        ' building the update. A negative intSysTime is a flag: its absolute value becomes KOSTIME
        ' and mblnPoint更新禁止 is set, so POINT is left alone. For example, -93000 stores KOSTIME
        ' 93000 and blocks the point change. The flag must be set before Fnc取引更新 runs, because it
        ' is read there.
        Fnc取引日付_Syori = True

        ' 更新情報を初期化
        Call sub顧客_Clear_All()

        With mudtKMF(0)
            .mintKAISYA = int会社
            .mlngCD = lngKYAKU
            .mlngCCD = lngCCD
            .mintHENDATE = intSysDate
            .mintKOSDATE = intSysDate
            If intSysTime < 0 Then
                .mintKOSTIME = intSysTime * -1
                mblnPoint更新禁止 = True
            Else
                .mintKOSTIME = intSysTime
                mblnPoint更新禁止 = False
            End If

            ' 日付情報の設定
            Fnc取引日付_Syori = Fnc取引更新(intDKubn, intDate, intUTime, intPoint, intYUKODATE)
        End With

        Exit Function

    End Function

    ''' <summary>
    ''' Builds one conditional UPDATE on mudtKMF(0)'s key. intDKubn 0 sets UDATE, and 28 sets PDATE
    ''' and PTIME, plus POINT and YUKODATE when allowed. Both guards only move values forward: a row
    ''' whose stored value is not older is left unchanged, and the method still returns True.
    ''' </summary>
    Private Function Fnc取引更新(ByVal intDKubn As Integer, ByVal intDate As Integer, ByVal intUTime As Integer, ByVal intPOINT As Integer, Optional intYUKODATE As Integer = 0) As Boolean
        Dim strSQL As String
        Dim lng判定時間 As Long

        Fnc取引更新 = True
        ' Merges date and time into one comparable number: the date times 1000000 plus the HHmmss
        ' time. A later date therefore always outranks any time of day. The L suffix makes the
        ' product a Long, since an eight-digit date times 1000000 would overflow Integer.
        lng判定時間 = intDate * 1000000L + intUTime

        With mudtKMF(0)
            strSQL = ""
            strSQL = strSQL & " UPDATE  KMF  SET "
            Select Case intDKubn
                Case 0
                    strSQL = strSQL & "  UDATE = " & intDate
                Case 28
                    strSQL = strSQL & "  PDATE = " & intDate
                    strSQL = strSQL & " ,PTIME = " & intUTime
                    If mblnPoint更新禁止 = False Then
                        strSQL = strSQL & " ,POINT = " & intPOINT
                    End If
                    'この項目は0より大きい場合に更新する。
                    If 0 < intYUKODATE Then
                        ' Positive values only. A zero or negative intYUKODATE leaves the stored
                        ' YUKODATE unchanged.
                        strSQL = strSQL & " ,YUKODATE = " & intYUKODATE
                    End If
                ' Any other intDKubn returns the True set at the top without running any SQL.
                Case Else
                    'なんもしね～よ
                    Exit Function
            End Select

            ' These stamps start with a comma because every case above has already written at
            ' least one column.
            strSQL = strSQL & " ,HENDATE = " & .mintHENDATE
            strSQL = strSQL & " ,KOSDATE = " & .mintKOSDATE
            strSQL = strSQL & " ,KOSTIME = " & .mintKOSTIME
            strSQL = strSQL & "  WHERE "
            strSQL = strSQL & "        KAISYA = " & .mintKAISYA
            strSQL = strSQL & "    AND CD     = " & .mlngCD
            strSQL = strSQL & "    AND CCD    = " & .mlngCCD
            Select Case intDKubn
                Case 0
                    ' NVL treats a NULL UDATE as 0, so a customer with no date yet is always
                    ' updated.
                    strSQL = strSQL & " AND NVL(UDATE,0) < " & intDate
                Case 28
                    ' Applies the same date-times-1000000-plus-time encoding on the database side,
                    ' so it can be compared with lng判定時間.
                    strSQL = strSQL & " AND NVL(PDATE,0) * 1000000 + NVL(PTIME,0) < " & lng判定時間
            End Select
            Fnc取引更新 = FncSql_write_Exec取引更新(strSQL)
        End With
    End Function

    ''' <summary>
    ''' Runs inside the caller's mtrnOracle without committing, like FncSQL_write_Exec_No. Unlike
    ''' that method, it always uses psbログ出力ERR, whatever gblnAutoRun is. A failure rolls back the
    ''' whole caller transaction.
    ''' </summary>
    Private Function FncSql_write_Exec取引更新(ByVal strSQL As String) As Boolean

        Try
            ' コマンドオブジェクトへ設定
            With mcmdMate
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            mcmdMate.Transaction = mtrnOracle
            mcmdMate.ExecuteNonQuery()
            FncSql_write_Exec取引更新 = True

        Catch objException As Exception
            mtrnOracle.Rollback()
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            FncSql_write_Exec取引更新 = False
        End Try
    End Function
#End Region

#Region "ダイレクトＤＭ"
    ' ***********************************************************************************
    '　機能      : 売掛金額取得
    '　機能説明  : 概要:   売掛金額取得
    ' ***********************************************************************************
    Public Function Fnc顧客売掛範囲取得(ByRef dtbTable As DataTable,
                                   ByVal lngKMF_S As Long,
                                   ByVal lngKMF_E As Long,
                                   ByVal intTKubn_S As Integer,
                                   ByVal intTKubn_E As Integer) As Boolean
        ' Returns one row per billing parent. The parent is UOYACD when it is non-zero, otherwise
        ' the customer's own CD. For example, customers 101 and 102 with UOYACD 100, plus 100
        ' itself with UOYACD 0, give a single TOKUI 100. SIME1 to SIME4 are the largest values in
        ' each group. Rows are limited to the CD range, the KYAKUKUBN range and KAKFLG = 0.
        Fnc顧客売掛範囲取得 = True

        Dim strSQL As String = ""

        strSQL = " SELECT  "
        strSQL = strSQL & "        DECODE(NVL(A.UOYACD,0) ,0, NVL(A.CD,0),NVL(A.UOYACD,0)) AS TOKUI  "
        strSQL = strSQL & "       ,MAX(NVL(A.SIME1 ,   0)) AS SIME1  "
        strSQL = strSQL & "       ,MAX(NVL(A.SIME2 ,   0)) AS SIME2  "
        strSQL = strSQL & "       ,MAX(NVL(A.SIME3 ,   0)) AS SIME3  "
        strSQL = strSQL & "       ,MAX(NVL(A.SIME4 ,   0)) AS SIME4  "
        strSQL = strSQL & "  FROM  KMF A "
        strSQL = strSQL & " WHERE  A.KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND  A.CD        BETWEEN " & lngKMF_S & " AND " & lngKMF_E
        strSQL = strSQL & "   AND  A.KYAKUKUBN BETWEEN " & intTKubn_S & " AND " & intTKubn_E
        strSQL = strSQL & "   AND  A.KAKFLG = 0 "
        ' GROUP BY repeats the whole DECODE expression because Oracle does not accept the
        ' select-list alias TOKUI here.
        strSQL = strSQL & " GROUP BY DECODE(NVL(A.UOYACD,0) ,0, NVL(A.CD,0),NVL(A.UOYACD,0)) "
        strSQL = strSQL & " ORDER BY 1 "

        dtbTable.Clear()

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            drdMate = mcmdMate.ExecuteReader

            dtbTable.Clear()
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)

            Fnc顧客売掛範囲取得 = True

        Catch objException As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Fnc顧客売掛範囲取得 = False
        End Try

        ' Closes the shared reader whether the load succeeded or failed.
        If drdMate IsNot Nothing AndAlso drdMate.IsClosed <> True Then drdMate.Close()
        Exit Function

    End Function
#End Region

End Class
