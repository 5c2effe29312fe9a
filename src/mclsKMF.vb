' Reads and updates rows of the Oracle table KMF, plus a sales total from URTZM, for the company
' held in mintKaisya, building each statement as literal SQL text with quotes in string values
' doubled. Query methods either fill a caller's DataTable through the shared command mcmdMate on
' mcnnMate, or copy one row into mudtKMF(0) or mlngCCd. Update methods hand their statement to
' FncSQL_write_Exec_No and return its result. Every read goes through the single reader field
' drdMate, which each method closes before returning, so calls must not overlap. The update
' methods take their row key and audit values from fields callers must set first, such as mlngCCd,
' mintTMNTNO and mstrPGMIDA.
Option Strict Off
Imports System.Data.OleDb
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types
Imports clsCommDB

Partial Public Class mclsKMF

    Public mtrnOracle As OracleTransaction
    ''' <summary>
    ''' Company key added as a KAISYA filter to every statement here except FncDM顧客_get, which uses
    ''' mudtKMF(0).mintKAISYA instead.
    ''' </summary>
    Public mintKaisya As Integer
    Public mlngCd As Long
    ''' <summary>
    ''' Row key for both rank update methods, matched against the CCD column. FncKokyaku_Last_CD
    ''' also overwrites it with the highest CCD, so set it again after that call before updating.
    ''' </summary>
    Public mlngCCd As Long
    Public mstrKmf_Name As String

    Private mintStartTenpo As Integer
    Private mintEndTenpo As Integer
    Private mintStartDate As Integer
    Private mintEndDate As Integer

    ''' <summary>
    ''' Only element 0 is used here: FncDM顧客_get reads its key from it and writes the fetched
    ''' columns back into it, so the array must already hold that element.
    ''' </summary>
    Public mudtKMF() As Data
    Public mlngTANTO As Long

    ''' <summary>
    ''' Chooses which logging routine the two ランク２ query methods call on failure. The other methods
    ''' always use psbログ出力ERR.
    ''' </summary>
    Public gblnAutoRun As Boolean

    Public mintTenpo_S As Integer
    Public mintTenpo_E As Integer

    Public mintNyukai As Integer
    Public mintUdate As Integer
    ''' <summary>
    ''' Written to KMF.TANTO by FncAD会員自動_Update, together with mstrPGMIDA as PGMID. Both must be
    ''' set before that call.
    ''' </summary>
    Public mintTMNTNO As Integer

    Public mstrPGMIDA As String

    ''' <summary>
    ''' Shared by all methods, so a reader from an earlier call may still be referenced here. That
    ''' is why the close checks test both Nothing and IsClosed.
    ''' </summary>
    Private drdMate As OracleDataReader
    ''' <summary>
    ''' Tag passed to every error log call in this class.
    ''' </summary>
    Private Const mstrPGMID As String = "clsKMF"

    Private Const 新規 As Integer = 1
    Private Const 変更 As Integer = 2
    Private Const 削除 As Integer = 3

    Function FncＡＤ顧客_取得(ByRef dtbTable As DataTable) As Boolean

        ' Starts True and only the Catch sets False, so a query that returns no rows still reports
        ' success.
        FncＡＤ顧客_取得 = True

        ''---------------------------------------------------------------------------------------------------------------------------------
        '' SQL編集
        ''---------------------------------------------------------------------------------------------------------------------------------
        Dim strSQL As String = ""
        strSQL = ""
        strSQL = strSQL & " SELECT "
        strSQL = strSQL & "    nvl(A.CD     ,0   ) as CD "
        strSQL = strSQL & "   ,nvl(A.NM     ,' ' ) as NAME "
        strSQL = strSQL & "   ,nvl(A.KANA   ,' ' ) as KANA "
        strSQL = strSQL & "   ,nvl(A.TEL    ,' ' ) as TEL "
        strSQL = strSQL & "   ,nvl(A.ZIPCD  ,' ' ) as ZIPCD "
        strSQL = strSQL & "   ,nvl(A.TYMD   ,0   ) as TYMD "
        strSQL = strSQL & "   ,nvl(A.ADDR1  ,' ' ) as ADDR1 "
        strSQL = strSQL & "   ,nvl(A.ADDR2  ,' ' ) as ADDR2 "
        strSQL = strSQL & "   ,nvl(A.SITE1  ,0   ) as SITE1 "
        strSQL = strSQL & "   ,nvl(A.SITE2  ,0   ) as SITE2 "
        strSQL = strSQL & "   ,nvl(A.SITE3  ,0   ) as SITE3 "
        strSQL = strSQL & "   ,nvl(A.FNAME  ,' ' ) as MEMO "
        strSQL = strSQL & " FROM  KMF A "
        strSQL = strSQL & "   WHERE A.KAISYA = " & mintKaisya
        ' Oracle treats an empty string as NULL. Stripping full-width spaces with Replace and
        ' half-width ones with Trim therefore drops rows whose FNAME is null, empty, or only
        ' blanks of either width.
        strSQL = strSQL & "     AND Trim(Replace(FNAME ,'　','')) IS NOT NULL"
        strSQL = strSQL & "     AND DELDATE =  0"
        ' Clearing before the Try leaves the caller with an empty table even when the query throws
        ' before Load runs.
        dtbTable.Clear()

        Try
            With mcmdMate
                .CommandText = strSQL '発行するＳＱＬの設定
                .Connection = mcnnMate 'コネクションの設定
            End With
            ''  SQL実行処理
            drdMate = mcmdMate.ExecuteReader

            dtbTable.Clear()
            ' The table was just cleared, so OverwriteChanges simply loads the reader's rows, with
            ' column names taken from the SQL aliases (NAME, MEMO and so on).
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)

        Catch objExcept As Exception
            '' エラーログファイル出力
            ''---------------------------------------------------------------------------------------------------------------------------------
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            FncＡＤ顧客_取得 = False
        End Try

        ' Runs after the Try whether or not the query succeeded, so the connection is not left
        ' with an open reader.
        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function

    ''' <summary>
    ''' Despite the name, intType picks one of three matching rules against the given kana, phone
    ''' and birth date. 0 matches kana and phone; 1 matches kana with a different phone or TYMD; 2
    ''' matches phone with a different kana and TYMD. Any other value adds no filter and returns
    ''' every undeleted row of the company.
    ''' </summary>
    Function FncＡＤ顧客_新規(ByRef dtbTable As DataTable, ByVal strKANA As String, ByVal strTEL As String, ByVal intTYMD As Integer, ByVal intType As Integer) As Boolean

        FncＡＤ顧客_新規 = True

        ''---------------------------------------------------------------------------------------------------------------------------------
        '' SQL編集
        ''---------------------------------------------------------------------------------------------------------------------------------
        Dim strSQL As String = ""
        strSQL = ""
        strSQL = strSQL & " SELECT "
        strSQL = strSQL & "    nvl(A.CD     ,0   ) as CD "
        strSQL = strSQL & "   ,nvl(A.NM     ,' ' ) as NAME "
        strSQL = strSQL & "   ,nvl(A.KANA   ,' ' ) as KANA "
        strSQL = strSQL & "   ,nvl(A.TEL    ,' ' ) as TEL "
        strSQL = strSQL & "   ,nvl(A.ZIPCD  ,' ' ) as ZIPCD "
        strSQL = strSQL & "   ,nvl(A.TYMD   ,0   ) as TYMD "
        strSQL = strSQL & "   ,nvl(A.ADDR1  ,' ' ) as ADDR1 "
        strSQL = strSQL & "   ,nvl(A.ADDR2  ,' ' ) as ADDR2 "
        strSQL = strSQL & "   ,nvl(A.SITE1  ,0   ) as SITE1 "
        strSQL = strSQL & "   ,nvl(A.SITE2  ,0   ) as SITE2 "
        strSQL = strSQL & "   ,nvl(A.SITE3  ,0   ) as SITE3 "
        strSQL = strSQL & "   ,nvl(A.FNAME   ,' ' ) as MEMO "
        strSQL = strSQL & " FROM  KMF A "
        strSQL = strSQL & "   WHERE A.KAISYA = " & mintKaisya

        Select Case intType
            Case 0
                '２．取得できない場合
                ' 　KMF.KANA =ADMemberデータ.（お客様フリガナ）、かつ
                '　KMF.TEL=ADMemberデータ.（TEL）の場合、新規
                strSQL = strSQL & "     AND Trim(Replace(A.KANA ,'　','')) = '" & Replace(strKANA, "'", "''") & "'"
                strSQL = strSQL & "     AND Trim(A.TEL) = '" & Replace(strTEL, "'", "''") & "'"
            Case 1
                '　KMF.KANA =ADMemberデータ.（お客様フリガナ）、かつ
                '　KMF.TEL≠ADMemberデータ.（TEL）、もしくは、KMF.TYMD≠ADMemberデータ.（生年月日）の場合、変更
                strSQL = strSQL & "     AND Trim(Replace(A.KANA ,'　','')) = '" & Replace(strKANA, "'", "''") & "'"
                ' The OR is bracketed so it binds only within this condition; without the brackets
                ' a TYMD mismatch alone would match rows of any kana or company.
                strSQL = strSQL & "     AND ( Trim(A.TEL) != '" & Replace(strTEL, "'", "''") & "' or A.TYMD != " & intTYMD & " ) "
            Case 2
                '　KMF.KANA≠ADMemberデータ.（お客様フリガナ）、かつ
                '　KMF.TEL=ADMemberデータ.（TEL）、かつ
                '　KMF.TYMD≠ADMemberデータ.（生年月日）の場合、削除
                strSQL = strSQL & "     AND Trim(Replace(A.KANA ,'　','')) != '" & Replace(strKANA, "'", "''") & "'"
                strSQL = strSQL & "     AND Trim(A.TEL) = '" & Replace(strTEL, "'", "''") & "'"
                strSQL = strSQL & "     AND A.TYMD != " & intTYMD
            Case Else
        End Select

        strSQL = strSQL & "     AND DELDATE =  0"
        ' Ordering by CD gives the caller a stable order when several rows match the same rule.
        strSQL = strSQL & " Order By CD "

        dtbTable.Clear()
        Try
            With mcmdMate
                .CommandText = strSQL '発行するＳＱＬの設定
                .Connection = mcnnMate 'コネクションの設定
            End With
            ''  SQL実行処理
            drdMate = mcmdMate.ExecuteReader

            dtbTable.Clear()
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)

        Catch objExcept As Exception
            '' エラーログファイル出力
            ''---------------------------------------------------------------------------------------------------------------------------------
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            FncＡＤ顧客_新規 = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function

    ''' <summary>
    ''' Updates one row chosen by KAISYA and CD, not CCD. The memo always goes to FNAME. SITE1 to
    ''' SITE3 are written only when blnType is True, and otherwise keep their stored values.
    ''' </summary>
    Function FncAD会員自動_Update(ByVal lngCD As Long, ByVal strMemo As String, ByVal blnType As Boolean, ByVal intSITE1 As Integer, ByVal intSITE2 As Integer, ByVal intSITE3 As Integer) As Boolean

        FncAD会員自動_Update = True

        Dim strSQL As String = ""

        '-----------------------------------------------------------------------------------------------------------------------------
        ' SQLの設定
        '-----------------------------------------------------------------------------------------------------------------------------

        strSQL = ""
        strSQL = strSQL & " UPDATE  KMF  SET "
        ' Format with yyyyMMdd gives an eight-digit number that is concatenated unquoted, so
        ' HENDATE and KOSDATE are stored as numeric yyyyMMdd and KOSTIME as HHmmss.
        strSQL = strSQL & "   HENDATE = " & Format(Now, "yyyyMMdd")
        strSQL = strSQL & "  ,KOSDATE = " & Format(Now, "yyyyMMdd")
        strSQL = strSQL & "  ,KOSTIME = " & Format(Now, "HHmmss")
        strSQL = strSQL & "  ,TANTO   = " & mintTMNTNO
        strSQL = strSQL & "  ,PGMID   = '" & Replace(mstrPGMIDA, "'", "''") & "'"
        strSQL = strSQL & "  ,FNAME    = '" & Replace(strMemo, "'", "''") & "'"
        If blnType = True Then
            strSQL = strSQL & "  ,SITE1   = " & intSITE1
            strSQL = strSQL & "  ,SITE2   = " & intSITE2
            strSQL = strSQL & "  ,SITE3   = " & intSITE3
        End If
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "       KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND CD    = " & lngCD

        FncAD会員自動_Update = FncSQL_write_Exec_No(strSQL)

    End Function

    ''' <summary>
    ''' Looks up by CCD, using mudtKMF(0).mlngCD as the value, and copies the first row into
    ''' mudtKMF(0). Returns True only when the query ran and a row was read, so False can mean
    ''' either an error or no match.
    ''' </summary>
    Function FncDM顧客_get() As Boolean

        Dim strSQL As String = ""
        Dim blnRet As Boolean = False

        ''---------------------------------------------------------------------------------------------------------------------------------
        '' SQL編集
        ''---------------------------------------------------------------------------------------------------------------------------------
        '' コードから一致するレコードを取得する
        strSQL = " SELECT "
        strSQL &= "  NVL(CCD       ,0   ) AS CCD "

        strSQL &= " ,NVL(NM        ,' ' ) AS NM "
        strSQL &= " ,NVL(ZIPCD     ,' ' ) AS ZIPCD "
        strSQL &= " ,NVL(ADDR1     ,' ' ) AS ADDR1 "
        strSQL &= " ,NVL(ADDR2     ,' ' ) AS ADDR2 "
        strSQL &= " ,NVL(ADDR3     ,' ' ) AS ADDR3 "
        strSQL &= " ,NVL(DMFLG     ,0   ) AS DMFLG "
        strSQL &= " ,NVL(TENPO     ,0   ) AS TENPO "
        strSQL &= " ,NVL(TANTO     ,0   ) AS TANTO "
        strSQL &= " ,NVL(TYMD     ,0   ) AS TYMD "
        strSQL &= " ,NVL(NM2       ,' ' ) AS NM2 "

        strSQL &= " FROM KMF "

        strSQL &= " WHERE "
        ' Company and key come from mudtKMF(0), not from mintKaisya or mlngCCd, so the caller must
        ' fill that element first.
        strSQL &= "       KAISYA  = " & mudtKMF(0).mintKAISYA
        strSQL &= "    AND CCD     = " & mudtKMF(0).mlngCD
        strSQL &= "    AND DELDATE = 0 "
        strSQL &= "    ORDER BY CCD DESC  "

        blnRet = fncSQL_Read_Exec(strSQL)

        If blnRet = True Then
            With drdMate
                If .Read() Then

                    ' Every column is wrapped in NVL, so no DBNull reaches these assignments.
                    ' Option Strict Off lets the Object values convert implicitly to each field's
                    ' type.
                    mudtKMF(0).mlngCCD = .Item("CCD")

                    mudtKMF(0).mstrNM = .Item("NM")
                    mudtKMF(0).mstrZIPCD = .Item("ZIPCD")
                    mudtKMF(0).mstrADDR1 = .Item("ADDR1")
                    mudtKMF(0).mstrADDR2 = .Item("ADDR2")
                    mudtKMF(0).mstrADDR3 = .Item("ADDR3")
                    mudtKMF(0).mintDMFLG = .Item("DMFLG")

                    mudtKMF(0).mintTENPO = .Item("TENPO")
                    mudtKMF(0).mintTANTO = .Item("TANTO")

                    mudtKMF(0).mintTYMD = .Item("TYMD")

                    mudtKMF(0).mstrNM2 = .Item("NM2")

                    blnRet = True

                Else
                    blnRet = False
                End If

            End With
        End If

        ' Closed whether or not a row was read, so the next method gets a free reader.
        If drdMate IsNot Nothing Then drdMate.Close()

        Return blnRet

    End Function

    '*********************************************************************************
    '処理名 KMFマスタから条件を指定して取得
    '機 能 指定条件の顧客コード一覧を取得する
    '*********************************************************************************
    Public Function FncKMF_DataTable_Get_CCD(ByRef DBTable As DataTable, ByVal lngStart As Long, ByVal lngEnd As Long) As Boolean
        FncKMF_DataTable_Get_CCD = False
        Dim strSQL As String

        ''---------------------------------------------------------------------------------------------------------------------------------
        '' SQL編集
        ''---------------------------------------------------------------------------------------------------------------------------------
        strSQL = ""
        strSQL = " SELECT  NVL(A.CD      ,0  )  AS GKAYKU "
        strSQL = strSQL & "       ,MAX(NVL(A.NM  ,' ')) AS NAME "
        strSQL = strSQL & "  FROM KMF A "
        strSQL = strSQL & " WHERE A.KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND A.CCD BETWEEN " & lngStart & " AND " & lngEnd
        strSQL = strSQL & " GROUP BY A.CD "
        strSQL = strSQL & " ORDER BY 1 "
        DBTable.Clear()
        Try
            With mcmdMate
                .CommandText = strSQL '発行するＳＱＬの設定
                .Connection = mcnnMate '接続するコネクションオブジェクトの設定
            End With

            drdMate = mcmdMate.ExecuteReader

            DBTable.Clear()
            DBTable.Load(drdMate, LoadOption.OverwriteChanges)

            ' Starts False and becomes True only once Load finishes, which is the same outcome as
            ' the methods that start True and reset on error.
            FncKMF_DataTable_Get_CCD = True
        Catch objExcept As Exception
            '' エラーログファイル出力
            ''---------------------------------------------------------------------------------------------------------------------------------
            Call mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            FncKMF_DataTable_Get_CCD = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function

    '*********************************************************************************
    '処理名 KMFマスタから取得
    '機 能 入会年度の取得
    '*********************************************************************************
    Public Function FncKMF_DataTable_NYUKAI(ByRef DBTable As DataTable, ByVal blnMax As Boolean) As Boolean

        FncKMF_DataTable_NYUKAI = True
        Dim strSQL As String
        ''---------------------------------------------------------------------------------------------------------------------------------
        '' SQL編集
        ''---------------------------------------------------------------------------------------------------------------------------------

        strSQL = ""

        ''  顧客マスタから
        '' 入会年度が取得できないものは対象外
        '' 顧客コード・入会年度別
        strSQL = strSQL & " SELECT  NVL(A.CD     ,0) AS CD "
        If blnMax = False Then
            strSQL = strSQL & " ,MIN(NVL(A.NYUKAI ,0)) AS NYUKAI "
        Else
            strSQL = strSQL & " ,MAX(NVL(A.NYUKAI ,0)) AS NYUKAI "
        End If
        strSQL = strSQL & "  FROM KMF A "
        strSQL = strSQL & " WHERE A.KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND A.DELDATE = 0 "
        strSQL = strSQL & "   AND NVL(A.NYUKAI ,0) <> 0 "
        strSQL = strSQL & " GROUP BY A.CD "

        DBTable.Clear()
        Try
            With mcmdMate
                .CommandText = strSQL '発行するＳＱＬの設定
                .Connection = mcnnMate 'コネクションの設定
            End With
            ''  SQL実行処理
            drdMate = mcmdMate.ExecuteReader

            DBTable.Clear()
            DBTable.Load(drdMate, LoadOption.OverwriteChanges)
        Catch objExcept As Exception
            '' エラーログファイル出力
            ''---------------------------------------------------------------------------------------------------------------------------------
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            FncKMF_DataTable_NYUKAI = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function
    ''' <summary>
    ''' MAX over no rows is NULL, so the outer NVL makes an empty company give 0. Deleted rows are
    ''' counted too. mlngCCd is changed only when the read succeeds, and the return value reflects
    ''' the query run rather than whether a row came back.
    ''' </summary>
    Function FncKokyaku_Last_CD() As Boolean

        Dim strSQL As String = ""
        Dim blnRet As Boolean = False

        ''---------------------------------------------------------------------------------------------------------------------------------
        '' SQL編集
        ''---------------------------------------------------------------------------------------------------------------------------------
        '' コードから一致するレコードを取得する

        strSQL = " SELECT "
        strSQL &= "  NVL(MAX(NVL(CCD, 0)), 0) AS CCD "
        strSQL &= " FROM KMF "

        strSQL &= " WHERE "
        strSQL &= "        KAISYA = " & mintKaisya

        blnRet = fncSQL_Read_Exec(strSQL)

        If blnRet = True Then

            With drdMate
                If .Read() Then
                    mlngCCd = .Item("CCD")
                End If
            End With
        End If

        If drdMate IsNot Nothing Then drdMate.Close()

        Return blnRet

    End Function

    'KMF名称取得
    Public Function FncKMF_NM_SKUBN_DataTable_Get(ByRef DBTable As DataTable, ByVal lngStart As Long, ByVal lngEnd As Long) As Boolean
        FncKMF_NM_SKUBN_DataTable_Get = False
        Dim strSQL As String

        ''---------------------------------------------------------------------------------------------------------------------------------
        '' SQL編集
        ''---------------------------------------------------------------------------------------------------------------------------------
        strSQL = ""
        strSQL = " SELECT  NVL(A.CD     ,0  ) AS CD "
        strSQL = strSQL & "       ,NVL(A.NM     ,' ') AS NM "
        strSQL = strSQL & "       ,NVL(A.SKUBN1 ,0  ) AS SKUBN1 "
        strSQL = strSQL & "       ,NVL(A.SKUBN2 ,0  ) AS SKUBN2 "
        strSQL = strSQL & "       ,NVL(A.SKUBN3 ,0  ) AS SKUBN3 "
        strSQL = strSQL & "       ,NVL(A.SKUBN4 ,0  ) AS SKUBN4 "
        strSQL = strSQL & "       ,NVL(A.SKUBN5 ,0  ) AS SKUBN5 "
        strSQL = strSQL & "       ,NVL(A.SKUBN6 ,0  ) AS SKUBN6 "
        strSQL = strSQL & "  FROM KMF A "
        strSQL = strSQL & " WHERE A.KAISYA = " & mintKaisya
        ' Unlike FncKMF_DataTable_Get_CCD this filters on CD, and both bounds are inclusive.
        strSQL = strSQL & "   AND A.CD BETWEEN " & lngStart & " AND " & lngEnd
        strSQL = strSQL & " ORDER BY 1 "
        DBTable.Clear()
        Try
            With mcmdMate
                .CommandText = strSQL '発行するＳＱＬの設定
                .Connection = mcnnMate '接続するコネクションオブジェクトの設定
            End With

            drdMate = mcmdMate.ExecuteReader

            DBTable.Clear()
            DBTable.Load(drdMate, LoadOption.OverwriteChanges)

            FncKMF_NM_SKUBN_DataTable_Get = True
        Catch objExcept As Exception
            '' エラーログファイル出力
            ''---------------------------------------------------------------------------------------------------------------------------------
            Call mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            FncKMF_NM_SKUBN_DataTable_Get = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function


    ''' <summary>
    ''' Builds the list of CCDs whose rank should move, each paired with a target rank: 4 for rows
    ''' ranked 1 to 3 whose UDATE is before the date one year earlier than intDate, and 2 for rows
    ''' ranked 3 or 4 whose UDATE equals intDate. intDateOld is always before intDate, so no row can
    ''' satisfy both branches and UNION ALL cannot duplicate one.
    ''' </summary>
    Function FncKMF_Rank_Get(ByRef dtbTable As DataTable, ByVal intDate As Integer) As Boolean

        FncKMF_Rank_Get = True

        Dim dtBase As DateTime
        Dim intDateOld As Integer
        Dim strSQL As String = ""

        ''基準日
        dtBase = CDate(Format(intDate, "0000/00/00")).AddYears(-1)
        intDateOld = Format(dtBase, "yyyyMMdd")

        strSQL = ""
        ''S4 1月～12月
        strSQL = strSQL & " SELECT NVL(CCD, 0 ) AS CCD , 4 AS RANK "
        strSQL = strSQL & "   FROM KMF "
        strSQL = strSQL & "  WHERE KAISYA = " & mintKaisya
        strSQL = strSQL & "    AND DELDATE = 0 "
        strSQL = strSQL & "    AND RANK BETWEEN 1 AND 3 "
        strSQL = strSQL & "    AND UDATE < " & intDateOld
        strSQL = strSQL & " UNION ALL "
        strSQL = strSQL & " SELECT NVL(CCD, 0 ) AS CCD , 2 AS RANK "
        strSQL = strSQL & "   FROM KMF "
        strSQL = strSQL & "  WHERE KAISYA = " & mintKaisya
        strSQL = strSQL & "    AND DELDATE = 0 "
        strSQL = strSQL & "    AND RANK  IN ( 3, 4 ) "
        strSQL = strSQL & "    AND UDATE = " & intDate

        FncKMF_Rank_Get = fncSQL_DataTable_EXEC(strSQL)
        ' dtbTable is ByRef, so the caller's variable is replaced by the mDBTable instance rather
        ' than having rows copied into its own table.
        dtbTable = mDBTable

    End Function

    ''' <summary>
    ''' Sets only RANK and the change stamps on the row whose CCD equals mlngCCd, so mlngCCd must
    ''' hold the target customer before the call.
    ''' </summary>
    Function Fnc顧客ランク_UpDate(ByVal intRANK As Integer) As Boolean

        Dim strSQL As String = ""

        '-----------------------------------------------------------------------------------------------------------------------------
        ' SQLの設定
        '-----------------------------------------------------------------------------------------------------------------------------
        strSQL = ""
        strSQL = strSQL & " UPDATE KMF SET "
        strSQL = strSQL & "   HENDATE = " & Format(Now, "yyyyMMdd")
        strSQL = strSQL & "  ,KOSDATE = " & Format(Now, "yyyyMMdd")
        strSQL = strSQL & "  ,KOSTIME = " & Format(Now, "HHmmss")
        strSQL = strSQL & "  ,RANK    = " & intRANK
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "       KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND CCD    = " & mlngCCd

        Fnc顧客ランク_UpDate = FncSQL_write_Exec_No(strSQL)

    End Function

    ''' <summary>
    ''' Returns CCD, RANK and TANTO for undeleted rows in an inclusive CCD range, sorted by CCD, as
    ''' the per-customer side of the ランク２ process.
    ''' </summary>
    Function Fnc顧客ランク２_ALLKMF_Get(ByRef dtbTable As DataTable, ByVal lngKyakuS As Long, ByVal lngKyakuE As Long) As Boolean

        Fnc顧客ランク２_ALLKMF_Get = True

        Dim strSQL As String = ""
        strSQL = "SELECT NVL(CCD  ,0 ) AS CCD " & vbCrLf
        strSQL = strSQL & "     ,NVL(RANK ,0 ) AS RANK " & vbCrLf
        strSQL = strSQL & "     ,NVL(TANTO,0 ) AS TANTO " & vbCrLf
        strSQL = strSQL & "FROM KMF" & vbCrLf
        strSQL = strSQL & "WHERE KAISYA = " & mintKaisya & vbCrLf
        strSQL = strSQL & "  AND DELDATE = 0 "
        strSQL = strSQL & "  AND CCD BETWEEN " & lngKyakuS & " AND " & lngKyakuE
        strSQL = strSQL & "ORDER BY CCD"

        dtbTable.Clear()
        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            drdMate = mcmdMate.ExecuteReader
            dtbTable.Clear()
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)
        Catch objExcept As Exception
            ' gblnAutoRun decides which logging routine receives the failing SQL. Either way the
            ' method returns False instead of throwing.
            If gblnAutoRun = False Then
                mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Else
                mobjcommDB.psbログ出力ERR_LOG(mstrPGMID, strSQL, Nothing)
            End If
            Fnc顧客ランク２_ALLKMF_Get = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function

    ''' <summary>
    ''' Totals URKEI per CCD from URTZM over inclusive S_DATE and CCD ranges, restricted to the
    ''' listed KUBN values and BGYO 0. A customer with no matching rows is absent from the result
    ''' rather than present with 0.
    ''' </summary>
    Function Fnc顧客ランク２_URTZM_Get(ByRef dtbTable As DataTable, ByVal intdateS As Integer, ByVal intdatee As Integer, ByVal lngKyakuS As Long, ByVal lngKyakuE As Long) As Boolean

        Fnc顧客ランク２_URTZM_Get = True

        Dim strSQL As String = ""
        strSQL = "SELECT NVL(CCD  ,0 )  AS CCD " & vbCrLf
        strSQL = strSQL & "     ,SUM(NVL(URKEI ,0 )) AS URKEI " & vbCrLf
        strSQL = strSQL & "FROM URTZM " & vbCrLf
        strSQL = strSQL & "WHERE KAISYA = " & mintKaisya & vbCrLf
        strSQL = strSQL & "  AND DELDATE = 0 "
        strSQL = strSQL & "  AND KUBN IN ( 1,2,11,12 )"
        strSQL = strSQL & "  AND BGYO = 0 "
        strSQL = strSQL & "  AND S_DATE BETWEEN " & intdateS & " AND " & intdatee
        strSQL = strSQL & "  AND CCD    BETWEEN " & lngKyakuS & " AND " & lngKyakuE
        strSQL = strSQL & " GROUP BY CCD "
        strSQL = strSQL & " ORDER BY CCD "

        dtbTable.Clear()
        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            drdMate = mcmdMate.ExecuteReader
            dtbTable.Clear()
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)
        Catch objExcept As Exception
            If gblnAutoRun = False Then
                mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Else
                mobjcommDB.psbログ出力ERR_LOG(mstrPGMID, strSQL, Nothing)
            End If
            Fnc顧客ランク２_URTZM_Get = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function

    ''' <summary>
    ''' Writes RANK, TANTO and a fixed PGMID to the row whose CCD equals mlngCCd. Unlike
    ''' Fnc顧客ランク_UpDate it also replaces the person code.
    ''' </summary>
    Function Fnc顧客ランク２_UpDate(ByVal intRANK As Integer, ByVal LngTANTO As Long) As Boolean

        Dim strSQL As String = ""

        '-----------------------------------------------------------------------------------------------------------------------------
        ' SQLの設定
        '-----------------------------------------------------------------------------------------------------------------------------
        strSQL = ""
        strSQL = strSQL & " UPDATE KMF SET "
        strSQL = strSQL & "   HENDATE = " & Format(Now, "yyyyMMdd")
        strSQL = strSQL & "  ,KOSDATE = " & Format(Now, "yyyyMMdd")
        strSQL = strSQL & "  ,KOSTIME = " & Format(Now, "HHmmss")
        strSQL = strSQL & "  ,RANK    = " & intRANK
        strSQL = strSQL & "  ,TANTO   = " & LngTANTO
        strSQL = strSQL & "  ,PGMID   = 'SK1092' "
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "       KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND CCD    = " & mlngCCd

        Fnc顧客ランク２_UpDate = FncSQL_write_Exec_No(strSQL)

    End Function

    ''' <summary>
    ''' Lists undeleted rows with KAKFLG 0 in an inclusive CD range where any one of SIME1 to SIME4
    ''' equals intSIME, so one matching column is enough.
    ''' </summary>
    Function Fnc顧客売掛範囲取得_H0907YK(ByRef dtbTable As DataTable, ByVal lngKMF_S As Long, ByVal lngKMF_E As Long, ByVal intSIME As Integer) As Boolean

        Fnc顧客売掛範囲取得_H0907YK = True

        Dim strSQL As String
        strSQL = " SELECT "
        strSQL = strSQL & "    Coalesce(A.CD , 0  )  AS CD "
        strSQL = strSQL & "   ,Coalesce(A.NM , ' ')  AS NM "
        strSQL = strSQL & " FROM KMF A "
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "   A.KAISYA = " & mintKaisya
        strSQL = strSQL & "   AND A.CD BETWEEN " & lngKMF_S & " AND " & lngKMF_E
        strSQL = strSQL & "   AND ( A.SIME1 = " & intSIME & " OR A.SIME2 = " & intSIME & " OR A.SIME3 = " & intSIME & " OR A.SIME4 = " & intSIME & ")"
        strSQL = strSQL & "   AND A.KAKFLG  = 0 "
        strSQL = strSQL & "   AND A.DELDATE = 0 "
        dtbTable.Clear()
        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            drdMate = mcmdMate.ExecuteReader
            dtbTable.Clear()
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)
            Fnc顧客売掛範囲取得_H0907YK = True
        Catch objExcept As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Fnc顧客売掛範囲取得_H0907YK = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function

    ''' <summary>
    ''' Groups receivables under a parent key: UOYACD when it is nonzero, otherwise the row's own
    ''' CD. If CD 105 has UOYACD 100 and CD 100 has UOYACD 0, both go to key 100 and their URIZAN
    ''' values are summed.
    ''' </summary>
    Function Fnc売掛残速報用_Get(ByRef dtbTable As DataTable, ByVal lngKMF_S As Long, ByVal lngKMF_E As Long) As Boolean

        Fnc売掛残速報用_Get = True

        Dim strSQL As String = ""

        strSQL = " SELECT  "
        strSQL = strSQL & "        DECODE(NVL(A.UOYACD,0) ,0, NVL(A.CD,0),NVL(A.UOYACD,0)) AS KYAKU  "
        strSQL = strSQL & "       ,MAX(NVL(B.CCD   ,   0)) AS CCD "
        strSQL = strSQL & "       ,SUM(NVL(A.URIZAN,   0)) AS URIZAN  "
        strSQL = strSQL & "  FROM  KMF A , KMF B "
        strSQL = strSQL & " WHERE  A.KAISYA = " & mintKaisya
        ' The range applies to A.CD, not to the grouping key, so a child in range is still
        ' reported under a parent CD that lies outside the range.
        strSQL = strSQL & "   AND  A.CD        BETWEEN " & lngKMF_S & " AND " & lngKMF_E
        strSQL = strSQL & "   AND  A.KAKFLG = 0 "
        ' The (+) marks make this an Oracle outer join, so keys with no KMF row of that CD are
        ' still returned, with CCD 0 from the NVL.
        strSQL = strSQL & "   AND A.KAISYA = B.KAISYA(+) "
        strSQL = strSQL & "   AND DECODE(NVL(A.UOYACD,0) ,0, NVL(A.CD,0),NVL(A.UOYACD,0)) = B.CD(+) "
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
            Fnc売掛残速報用_Get = True

        Catch objExcept As Exception
            '' エラーログファイル出力
            ''---------------------------------------------------------------------------------------------------------------------------------
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Fnc売掛残速報用_Get = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function

End Class
