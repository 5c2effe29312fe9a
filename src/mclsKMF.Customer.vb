' Reads and updates customer rows in the KMF table for the company held in the class, through the
' shared command mcmdMate, connection mcnnMate and reader drdMate. Read methods either load a
' DataTable directly or call fncSQL_Read_Exec and then read the first row from drdMate; each of
' them closes drdMate before returning, so calls must run one at a time on an instance. Most
' queries filter on mintKaisya, but fnc顧客_get takes its keys from mudtKMF(0), which
' sub顧客_Clear_All sizes to one element and blanks, so the caller must set mintKAISYA and mlngCD
' there before reading. With Option Strict Off, reader values go into typed fields by implicit
' runtime conversion.
Option Strict Off
Option Explicit On

Imports Oracle.DataAccess.Client

Partial Public Class mclsKMF

  '''<Summary>
  '''作業区分一覧取得
  '''</Summary>
    Public Function FncKMF_SKUBN_DataTable_Get(ByRef DBTable As DataTable, ByVal lngStart As Long, ByVal lngEnd As Long) As Boolean
        ' blnRet is set to True only after the load finishes, so any exception leaves the method
        ' returning False.
        Dim blnRet As Boolean = False
        Dim strSQL As String = ""

        ' Coalesce turns null numeric columns into 0 and a null NM into a single space rather than
        ' an empty string. BETWEEN is inclusive at both ends: lngStart 1 and lngEnd 100 returns
        ' active rows with CCD 1 through 100. If lngStart is greater than lngEnd, nothing matches,
        ' and the result is an empty table with True.
        strSQL = " SELECT  Coalesce(A.CCD    ,0  ) AS CCD "
        strSQL = strSQL & "       ,Coalesce(A.NM     ,' ') AS NM "
        strSQL = strSQL & "       ,Coalesce(A.SKUBN1 ,0  ) AS SKUBN1 "
        strSQL = strSQL & "       ,Coalesce(A.SKUBN2 ,0  ) AS SKUBN2 "
        strSQL = strSQL & "       ,Coalesce(A.SKUBN3 ,0  ) AS SKUBN3 "
        strSQL = strSQL & "       ,Coalesce(A.SKUBN4 ,0  ) AS SKUBN4 "
        strSQL = strSQL & "       ,Coalesce(A.SKUBN5 ,0  ) AS SKUBN5 "
        strSQL = strSQL & "       ,Coalesce(A.SKUBN6 ,0  ) AS SKUBN6 "
        strSQL = strSQL & "  FROM  KMF A "
        ' Values are joined into the SQL text as literals, not bound as parameters, so each call
        ' builds a new statement string.
        strSQL = strSQL & " WHERE A.KAISYA = " & Me.mintKaisya
        strSQL = strSQL & "   AND A.CCD BETWEEN " & lngStart & " AND " & lngEnd
        strSQL = strSQL & "   AND A.DELDATE = 0 "
        ' ORDER BY 1 sorts on the first selected column, CCD, so rows come back in ascending
        ' branch order.
        strSQL = strSQL & " ORDER BY 1 "

        ' Clearing before the Try means a failed query still hands the caller an emptied table,
        ' not the rows from a previous call.
        DBTable.Clear()
        Try
            ' The command object is shared by the whole class, so its CommandText is simply
            ' overwritten here for this query.
            With Me.mcmdMate
                .CommandText = strSQL
                .Connection = Me.mcnnMate
            End With
            Me.drdMate = Me.mcmdMate.ExecuteReader()
            DBTable.Clear()
            ' OverwriteChanges loads each row with its values marked as unchanged, so the table
            ' reports no pending edits after loading.
            DBTable.Load(Me.drdMate, LoadOption.OverwriteChanges)
            blnRet = True
        Catch ex As Exception
            ' The error is logged with the program ID and the full SQL text, then swallowed. The
            ' caller sees only the False return.
            Me.mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            blnRet = False
        End Try

        'データリーダーを閉じる
        If Me.drdMate IsNot Nothing AndAlso Not Me.drdMate.IsClosed Then
            ' The IsClosed check avoids closing a reader that the load has already closed.
            Me.drdMate.Close()
        End If
        Return blnRet
    End Function

  '''<Summary>
  '''作業区分クリア
  '''</Summary>
    Public Function FncKMF_SKUBN_DataTable_Get(ByVal lngStart As Long, ByVal lngEnd As Long) As Boolean
        ' This overload shares the read method's name but takes no table and runs an UPDATE. It
        ' zeroes the enabled SKUBN columns for the same company, range and active-row filter, and
        ' stamps the change date and time.
        Dim blnRet As Boolean = True
        Dim strSQL As String = ""

        strSQL = strSQL & " UPDATE  KMF  SET "
        ' The dates are written as unquoted yyyyMMdd numbers, and KOSTIME as HHmmss: a run at
        ' 14:05:09 stores 140509. Now is read separately for each column.
        strSQL = strSQL & "   HENDATE = " & Format(Now, "yyyyMMdd")
        strSQL = strSQL & "  ,KOSDATE = " & Format(Now, "yyyyMMdd")
        strSQL = strSQL & "  ,KOSTIME = " & Format(Now, "HHmmss")
        ' mbln有効 entries 26 to 31 gate SKUBN1 to SKUBN6, one flag per column. Each clause starts
        ' with a comma because the SET list already holds the date columns. If no flag is set,
        ' only the date and time stamps are updated.
        If Me.mbln有効(26) Then
            strSQL = strSQL & " ,SKUBN1    = 0 "
        End If
        If Me.mbln有効(27) Then
            strSQL = strSQL & " ,SKUBN2    = 0 "
        End If
        If Me.mbln有効(28) Then
            strSQL = strSQL & " ,SKUBN3    = 0 "
        End If
        If Me.mbln有効(29) Then
            strSQL = strSQL & " ,SKUBN4    = 0 "
        End If
        If Me.mbln有効(30) Then
            strSQL = strSQL & " ,SKUBN5    = 0 "
        End If
        If Me.mbln有効(31) Then
            strSQL = strSQL & " ,SKUBN6    = 0 "
        End If
        ' The filter matches the read overload: this company, CCD inclusive between the bounds,
        ' and DELDATE = 0 so deleted rows are left untouched.
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "       KAISYA = " & Me.mintKaisya
        strSQL = strSQL & "   AND CCD BETWEEN " & lngStart & " AND " & lngEnd
        strSQL = strSQL & "   AND DELDATE = 0 "

        ' Success or failure comes entirely from FncSQL_write_Exec. This method adds no check of
        ' its own, including none on the number of rows changed.
        blnRet = FncSQL_write_Exec(strSQL)
        Return blnRet
    End Function

    ''' <summary>
    ''' StartTenpo, EndTenpo, StartDate and EndDate are plain get/set wrappers over their backing
    ''' fields, with no range or order check, so a start greater than its end is stored as given.
    ''' </summary>
    Public Property StartTenpo() As Integer
        Get
            Return (Me.mintStartTenpo)
        End Get

        Set(ByVal Value As Integer)
            Me.mintStartTenpo = Value
        End Set
    End Property

    Public Property EndTenpo() As Integer
        Get
            Return (Me.mintEndTenpo)
        End Get

        Set(ByVal Value As Integer)
            Me.mintEndTenpo = Value
        End Set
    End Property

    Public Property StartDate() As Integer
        Get
            Return (Me.mintStartDate)
        End Get

        Set(ByVal Value As Integer)
            Me.mintStartDate = Value
        End Set
    End Property

    Public Property EndDate() As Integer
        Get
            Return (Me.mintEndDate)
        End Get

        Set(ByVal Value As Integer)
            Me.mintEndDate = Value
        End Set
    End Property
  '''<Summary>
  '''顧客変数初期化
  '''</Summary>
    Public Sub sub顧客_Clear_All()
        ' ReDim without Preserve throws away any earlier customer records and leaves exactly one
        ' element at index 0, which fnc顧客_get then reads its keys from and writes into.
        ReDim Me.mudtKMF(0)
        With Me.mudtKMF(0)
            .mintKAISYA = 0
            .mlngCD = 0
            .mlngCCD = 0
            .mstrNM = ""
            .mstrKANA = ""
            .mstrTEL = ""
            .mstrKEITAI = ""
            .mstrFAX = ""
            .mstrMAIL = ""
            ' mstrMAIL1, mdecGENDO, mstrMEMO and mdecURIZAN are set to Nothing rather than to the
            ' empty string or 0 used for their neighbours, so code reading them before a
            ' successful fnc顧客_get should allow for that.
            .mstrMAIL1 = Nothing
            .mstrZIPCD = ""
            .mstrADDR1 = ""
            .mstrADDR2 = ""
            .mstrADDR3 = ""
            .mlngOYACD = 0
            .mintTENPO = 0
            .mintTANTO = 0
            .mlngSYOKAISYA = 0
            .mintNYUKAI = 0
            .mintSEX = 0
            .mintMARR = 0
            .mintTYMD = 0
            .mintSYKGYO = 0
            .mintCHIKU = 0
            .mintRANK = 0
            .mintSKUBN1 = 0
            .mintSKUBN2 = 0
            .mintSKUBN3 = 0
            .mintSKUBN4 = 0
            .mintSKUBN5 = 0
            .mintSKUBN6 = 0
            .mintMEIFLG = 0
            .mintDMFLG = 0
            .mintMAILFLG = 0
            .mintBKKUBN = 0
            .mintKAKFLG = 0
            .mlngUOYACD = 0
            .mdecGENDO = Nothing
            .mintSIME1 = 0
            .mintSITE1 = 0
            .mintSIME2 = 0
            .mintSITE2 = 0
            .mintSIME3 = 0
            .mintSITE3 = 0
            .mintSIME4 = 0
            .mintSITE4 = 0
            .mintKYAKUKUBN = 0
            .mintUDATE = 0
            .mintPDATE = 0
            .mintPOINT = 0
            .mstrMEMO = Nothing
            .mintSETDATE = 0
            .mintHENDATE = 0
            .mintDELDATE = 0
            .mintKOSDATE = 0
            .mintKOSTIME = 0
            .mintTNMTNO = 0
            .mstrPGMID = ""
            .mintPTIME = 0
            .mintPRANK = 0
            .mintYukoDate = 0
            .mstrPID = ""
            .mstrPASSWORD = ""
            .mintRPOINT = 0
            .mdecURIZAN = Nothing
            .mstrMEMO2 = ""
            .mintPOINTNOR = 0
            .mintMYCARD = 0
            .mintKFLG = 0
            .mintNBRITU = 0
            .mintZENPOINT = 0
            .mintFBANKCD = 0
            .mintFSTENCD = 0
            .mintKKUBN = 0
            .mlngFKOZA = 0
            .mstrFNAME = ""
            .mstrNM2 = String.Empty
            .mintTel_Ren = 0
            .mintKei_Ren = 0
            .mintTAXKUBN = 0        '性030 内税対応
            .mintTAXCOMP = 0        '性030 内税対応
            .mstrUKAICD = String.Empty
            .mstrUTENCD = String.Empty
            .mstrUTORICD = String.Empty
            .mstrUKAINM = String.Empty
            .mstrUTENNM = String.Empty
            .mintULASTDATE = 0
            .mintKEITAI_TYPE = 0        'FK184
        End With
    End Sub

    ''' <summary>
    ''' Looks up the name for mintKaisya and mlngCd on the CD column, with no DELDATE filter, and
    ''' stores it in mstrKmf_Name. The return reflects only whether the query ran, not whether a row
    ''' was found. An absent row leaves "", while a row with a null name gives a single space.
    ''' </summary>
    Public Function fncKmf_Check() As Boolean
        Dim strSQL As String = ""
        Dim blnFlag As Boolean = False

        strSQL = " SELECT "
        strSQL = strSQL & "  NVL(NM, ' ') "
        strSQL = strSQL & " FROM KMF "
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "       KAISYA = " & Me.mintKaisya
        strSQL = strSQL & "   AND CD     = " & Me.mlngCd
        ' The name is reset before the query so that a failed query or a missing row never leaves
        ' the previous customer's name in place.
        Me.mstrKmf_Name = ""
        blnFlag = fncSQL_Read_Exec(strSQL)
        If blnFlag = True Then
            With Me.drdMate
                If .Read = True Then
                    Me.mstrKmf_Name = .Item(0).ToString
                End If
            End With
        End If

        'データリーダーを閉じる
        If Me.drdMate IsNot Nothing Then Call Me.drdMate.Close()
        Return (blnFlag)
    End Function

    ''' <summary>
    ''' Uses GROUP BY on the single CD, so a CD with no rows returns no row at all instead of one
    ''' row of nulls. In that case mstrKmf_Name stays "" and mlngCCd keeps whatever value it had
    ''' before the call.
    ''' </summary>
    Public Function fncKmf_Check_MAXCCD() As Boolean
        Dim strSQL As String = ""
        Dim blnFlag As Boolean = False

        strSQL = " SELECT "
        strSQL = strSQL & "  MAX(NVL(CCD, 0))  AS CCD "
        ' The two MAX values are taken independently, so the name need not belong to the
        ' highest-branch row. With rows CCD 1 named "B" and CCD 2 named "A", the result is CCD 2
        ' with NM "B".
        strSQL = strSQL & " ,MAX(NVL(NM, ' ')) AS NM "
        strSQL = strSQL & " FROM KMF "
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "       KAISYA = " & Me.mintKaisya
        strSQL = strSQL & "   AND CD     = " & Me.mlngCd
        strSQL = strSQL & "   GROUP BY CD "

        Me.mstrKmf_Name = ""
        blnFlag = fncSQL_Read_Exec(strSQL)
        If blnFlag = True Then
            With Me.drdMate
                If .Read = True Then
                    Me.mstrKmf_Name = .Item("NM")
                    ' mlngCCd is assigned only when a row was read. The highest CCD is found
                    ' across all rows of that CD, deleted ones included.
                    Me.mlngCCd = .Item("CCD")
                End If
            End With
        End If

        'データリーダーを閉じる
        If Me.drdMate IsNot Nothing Then Call Me.drdMate.Close()
        Return (blnFlag)
    End Function
    ''' <summary>
    ''' This works like fncKmf_Check, except that the value in mlngCd is matched against the CCD
    ''' column instead of CD. If several rows match, only the first one read is used, and with no
    ''' ORDER BY that row is not fixed.
    ''' </summary>
    Public Function fncKmf_Check2() As Boolean
        Dim strSQL As String = Nothing
        Dim blnFlag As Boolean = False

        ' The vbCrLf breaks only lay out the statement text and have no effect on the query.
        strSQL = "SELECT NVL(NM, ' ')" & vbCrLf
        strSQL = strSQL & "FROM KMF" & vbCrLf
        strSQL = strSQL & "WHERE KAISYA = " & Me.mintKaisya & vbCrLf
        strSQL = strSQL & "  AND CCD = " & Me.mlngCd
        Me.mstrKmf_Name = ""
        blnFlag = fncSQL_Read_Exec(strSQL)
        If blnFlag = True Then
            With Me.drdMate
                If .Read = True Then
                    Me.mstrKmf_Name = .Item(0).ToString
                End If
            End With
        End If

        'データリーダーを閉じる
        If Me.drdMate IsNot Nothing Then Call Me.drdMate.Close()
        ' Assigning to the function name sets the return value, here the fncSQL_Read_Exec outcome,
        ' not whether a name was found.
        fncKmf_Check2 = blnFlag
    End Function

  '''<Summary>
  '''顧客情報取得
  '''</Summary>
    Public Function fnc顧客_get() As Boolean

        ' Fills mudtKMF(0) from the one row matching its own mintKAISYA and mlngCD, with no
        ' DELDATE filter. mudtKMF must already have an element 0, which sub顧客_Clear_All
        ' guarantees.
        Dim strSQL As String = ""
        Dim blnFlag As Boolean = False

        '-- SQL文設定
        strSQL = " SELECT "
        ' The first 57 columns have no alias and are read back by position 0 to 56, so adding,
        ' removing or reordering any of these lines before PID shifts every later mapping. Their
        ' order differs from the field order in sub顧客_Clear_All; for example, PTIME sits at
        ' position 49 here. Nulls become 0 or a single space.
        strSQL = strSQL & "  NVL(CCD       ,0   ) "
        strSQL = strSQL & " ,NVL(NM        ,' ' ) "
        strSQL = strSQL & " ,NVL(KANA      ,' ' ) "
        strSQL = strSQL & " ,NVL(TEL       ,' ' ) "
        strSQL = strSQL & " ,NVL(KEITAI    ,' ' ) "
        strSQL = strSQL & " ,NVL(FAX       ,' ' ) "
        strSQL = strSQL & " ,NVL(MAIL      ,' ' ) "
        strSQL = strSQL & " ,NVL(MAIL1     ,' ' ) "
        strSQL = strSQL & " ,NVL(ZIPCD     ,' ' ) "
        strSQL = strSQL & " ,NVL(ADDR1     ,' ' ) "
        strSQL = strSQL & " ,NVL(ADDR2     ,' ' ) "
        strSQL = strSQL & " ,NVL(ADDR3     ,' ' ) "
        strSQL = strSQL & " ,NVL(OYACD     ,0   ) "
        strSQL = strSQL & " ,NVL(TENPO     ,0   ) "
        strSQL = strSQL & " ,NVL(TANTO     ,0   ) "
        strSQL = strSQL & " ,NVL(SYOKAISYA ,0   ) "
        strSQL = strSQL & " ,NVL(NYUKAI    ,0   ) "
        strSQL = strSQL & " ,NVL(SEX       ,0   ) "
        strSQL = strSQL & " ,NVL(MARR      ,0   ) "
        strSQL = strSQL & " ,NVL(TYMD      ,0   ) "
        strSQL = strSQL & " ,NVL(SYKGYO    ,0   ) "
        strSQL = strSQL & " ,NVL(CHIKU     ,0   ) "
        strSQL = strSQL & " ,NVL(RANK      ,0   ) "
        strSQL = strSQL & " ,NVL(SKUBN1    ,0   ) "
        strSQL = strSQL & " ,NVL(SKUBN2    ,0   ) "
        strSQL = strSQL & " ,NVL(SKUBN3    ,0   ) "
        strSQL = strSQL & " ,NVL(SKUBN4    ,0   ) "
        strSQL = strSQL & " ,NVL(SKUBN5    ,0   ) "
        strSQL = strSQL & " ,NVL(SKUBN6    ,0   ) "
        strSQL = strSQL & " ,NVL(MEIFLG    ,0   ) "
        strSQL = strSQL & " ,NVL(DMFLG     ,0   ) "
        strSQL = strSQL & " ,NVL(MAILFLG   ,0   ) "
        strSQL = strSQL & " ,NVL(BKKUBN    ,0   ) "
        strSQL = strSQL & " ,NVL(KAKFLG    ,0   ) "
        strSQL = strSQL & " ,NVL(UOYACD    ,0   ) "
        strSQL = strSQL & " ,NVL(GENDO     ,0   ) "
        strSQL = strSQL & " ,NVL(SIME1     ,0   ) "
        strSQL = strSQL & " ,NVL(SITE1     ,0   ) "
        strSQL = strSQL & " ,NVL(SIME2     ,0   ) "
        strSQL = strSQL & " ,NVL(SITE2     ,0   ) "
        strSQL = strSQL & " ,NVL(SIME3     ,0   ) "
        strSQL = strSQL & " ,NVL(SITE3     ,0   ) "
        strSQL = strSQL & " ,NVL(SIME4     ,0   ) "
        strSQL = strSQL & " ,NVL(SITE4     ,0   ) "
        strSQL = strSQL & " ,NVL(KYAKUKUBN ,0   ) "
        strSQL = strSQL & " ,NVL(UDATE     ,0   ) "
        strSQL = strSQL & " ,NVL(PDATE     ,0   ) "
        strSQL = strSQL & " ,NVL(POINT     ,0   ) "
        strSQL = strSQL & " ,NVL(MEMO      ,' ' ) "
        strSQL = strSQL & " ,NVL(PTIME     ,0   ) "
        strSQL = strSQL & " ,NVL(SETDATE   ,0   ) "
        strSQL = strSQL & " ,NVL(HENDATE   ,0   ) "
        strSQL = strSQL & " ,NVL(DELDATE   ,0   ) "
        strSQL = strSQL & " ,NVL(KOSDATE   ,0   ) "
        strSQL = strSQL & " ,NVL(KOSTIME   ,0   ) "
        strSQL = strSQL & " ,NVL(PRANK    ,0   ) "
        strSQL = strSQL & " ,NVL(YUKODATE ,0   ) "
        ' From PID on, every column has an alias and is read by name, so these lines can be
        ' reordered without changing the mapping.
        strSQL = strSQL & " ,NVL(PID      ,' ' ) AS PID "
        strSQL = strSQL & " ,NVL(PASSWORD ,' ' ) AS PASSWORD "
        strSQL = strSQL & " ,NVL(RPOINT    ,0   ) AS RPOINT"
        strSQL = strSQL & " ,NVL(URIZAN    ,0   ) AS URIZAN "
        strSQL = strSQL & " ,NVL(MEMO2      ,' ' ) AS MEMO2 "
        strSQL = strSQL & " ,NVL(POINTNOR    ,0   ) AS POINTNOR "
        strSQL = strSQL & " ,NVL(MYCARD      ,0   ) AS MYCARD "
        strSQL = strSQL & " ,NVL(KFLG        ,0   ) AS KFLG "
        strSQL = strSQL & " ,NVL(NBRITU      ,0   ) AS NBRITU "
        strSQL = strSQL & " ,NVL(ZENPOINT    ,0   ) AS ZENPOINT "
        strSQL = strSQL & " ,NVL(FBANKCD     ,0   ) AS FBANKCD  "
        strSQL = strSQL & " ,NVL(FSTENCD     ,0   ) AS FSTENCD  "
        strSQL = strSQL & " ,NVL(KKUBN       ,0   ) AS KKUBN    "
        strSQL = strSQL & " ,NVL(FKOZA       ,0   ) AS FKOZA    "
        strSQL = strSQL & " ,NVL(FNAME       ,' ' ) AS FNAME    "
        strSQL = strSQL & " ,NVL(NM2        ,' ' ) AS NM2 "
        strSQL = strSQL & " ,NVL(TEL_REN     ,0   ) AS TEL_REN "
        strSQL = strSQL & " ,NVL(KEI_REN     ,0   ) AS KEI_REN "
        strSQL = strSQL & " ,NVL(TAXKUBN     ,0   ) AS TAXKUBN "        '性030 内税対応
        strSQL = strSQL & " ,NVL(TAXCOMP     ,0   ) AS TAXCOMP "        '性030 内税対応
        strSQL = strSQL & " ,NVL(UKAICD      ,' ' ) AS UKAICD "        'FK184
        strSQL = strSQL & " ,NVL(UTENCD      ,' ' ) AS UTENCD "        'FK184
        strSQL = strSQL & " ,NVL(UTORICD     ,' ' ) AS UTORICD "       'FK184
        strSQL = strSQL & " ,NVL(UKAINM      ,' ' ) AS UKAINM "        'FK184
        strSQL = strSQL & " ,NVL(UTENNM      ,' ' ) AS UTENNM "        'FK184
        strSQL = strSQL & " ,NVL(ULASTDATE   ,0   ) AS ULASTDATE "     'FK184
        strSQL = strSQL & " ,NVL(KEITAI_TYPE   ,0   ) AS KEITAI_TYPE "     'FK184
        strSQL = strSQL & " FROM KMF "
        strSQL = strSQL & " WHERE "
        ' The keys come from the record being filled rather than from mintKaisya and mlngCd,
        ' unlike the other lookups in this file.
        strSQL = strSQL & "       KAISYA  = " & Me.mudtKMF(0).mintKAISYA
        strSQL = strSQL & "    AND CD     = " & Me.mudtKMF(0).mlngCD

        '-- SQL実行
        blnFlag = fncSQL_Read_Exec(strSQL)

        ' Unlike fncKmf_Check, a query that runs but finds no row returns False. In that case no
        ' field of mudtKMF(0) is touched and earlier values stay in place.
        If blnFlag = True Then
            With Me.drdMate
                If .Read = True Then
                    ' Each Object value from the reader is converted implicitly to the field's
                    ' type. A value that cannot convert or does not fit raises an exception here,
                    ' which this method does not catch, so the reader would be left open.
                    Me.mudtKMF(0).mlngCCD = .Item(0)                    '枝番
                    Me.mudtKMF(0).mstrNM = .Item(1)                     '顧客名
                    Me.mudtKMF(0).mstrKANA = .Item(2)                     '顧客カナ
                    Me.mudtKMF(0).mstrTEL = .Item(3)                    '電話番号
                    Me.mudtKMF(0).mstrKEITAI = .Item(4)                     '携帯電話
                    Me.mudtKMF(0).mstrFAX = .Item(5)                     'FAX
                    Me.mudtKMF(0).mstrMAIL = .Item(6)                     'メールアドレス
                    Me.mudtKMF(0).mstrMAIL1 = .Item(7)                     'メール２
                    Me.mudtKMF(0).mstrZIPCD = .Item(8)                     '郵便番号
                    Me.mudtKMF(0).mstrADDR1 = .Item(9)                     '住所１
                    Me.mudtKMF(0).mstrADDR2 = .Item(10)                     '住所２
                    Me.mudtKMF(0).mstrADDR3 = .Item(11)                     '住所３
                    Me.mudtKMF(0).mlngOYACD = .Item(12)                     '親コード
                    Me.mudtKMF(0).mintTENPO = .Item(13)                     '店舗コード
                    Me.mudtKMF(0).mintTANTO = .Item(14)                     '担当者コード
                    Me.mudtKMF(0).mlngSYOKAISYA = .Item(15)                     '紹介者コード
                    Me.mudtKMF(0).mintNYUKAI = .Item(16)                     '入会日
                    Me.mudtKMF(0).mintSEX = .Item(17)                     '性別
                    Me.mudtKMF(0).mintMARR = .Item(18)                     '婚姻区分
                    Me.mudtKMF(0).mintTYMD = .Item(19)                     '誕生日
                    Me.mudtKMF(0).mintSYKGYO = .Item(20)                     '職業
                    Me.mudtKMF(0).mintCHIKU = .Item(21)                     '地区コード
                    Me.mudtKMF(0).mintRANK = .Item(22)                     'ランク
                    Me.mudtKMF(0).mintSKUBN1 = .Item(23)                     '作業区分
                    Me.mudtKMF(0).mintSKUBN2 = .Item(24)                     '作業区分
                    Me.mudtKMF(0).mintSKUBN3 = .Item(25)                     '作業区分
                    Me.mudtKMF(0).mintSKUBN4 = .Item(26)                     '作業区分
                    Me.mudtKMF(0).mintSKUBN5 = .Item(27)                     '作業区分
                    Me.mudtKMF(0).mintSKUBN6 = .Item(28)                     '作業区分
                    Me.mudtKMF(0).mintMEIFLG = .Item(29)                     '名簿売ﾌﾗｸﾞ
                    Me.mudtKMF(0).mintDMFLG = .Item(30)                     'ダイレクトメール送付の可否
                    Me.mudtKMF(0).mintMAILFLG = .Item(31)                     'メール配信可否
                    Me.mudtKMF(0).mintBKKUBN = .Item(32)                     '分析区分
                    Me.mudtKMF(0).mintKAKFLG = .Item(33)                     '不達対応
                    Me.mudtKMF(0).mlngUOYACD = .Item(34)                     '売上用親コード
                    Me.mudtKMF(0).mdecGENDO = .Item(35)                     '与信限度額
                    Me.mudtKMF(0).mintSIME1 = .Item(36)                     '締日1
                    Me.mudtKMF(0).mintSITE1 = .Item(37)                     '支払サイト1
                    Me.mudtKMF(0).mintSIME2 = .Item(38)                     '締日2
                    Me.mudtKMF(0).mintSITE2 = .Item(39)                     '支払サイト2
                    Me.mudtKMF(0).mintSIME3 = .Item(40)                     '締日3
                    Me.mudtKMF(0).mintSITE3 = .Item(41)                     '支払サイト3
                    Me.mudtKMF(0).mintSIME4 = .Item(42)                     '締日4
                    Me.mudtKMF(0).mintSITE4 = .Item(43)                     '支払サイト4
                    Me.mudtKMF(0).mintKYAKUKUBN = .Item(44)                     '顧客区分
                    Me.mudtKMF(0).mintUDATE = .Item(45)                     '売上日
                    Me.mudtKMF(0).mintPDATE = .Item(46)                     'ポイント付与/取消し日
                    Me.mudtKMF(0).mintPOINT = .Item(47)                     '現在ポイント
                    Me.mudtKMF(0).mstrMEMO = .Item(48)                     'メモ
                    Me.mudtKMF(0).mintPTIME = .Item(49)                     'ＰＯＳ時間
                    Me.mudtKMF(0).mintSETDATE = .Item(50)                     '登録日
                    Me.mudtKMF(0).mintHENDATE = .Item(51)                     '変更日
                    Me.mudtKMF(0).mintDELDATE = .Item(52)                     '削除日
                    Me.mudtKMF(0).mintKOSDATE = .Item(53)                     '更新側(システム)日付
                    Me.mudtKMF(0).mintKOSTIME = .Item(54)                     '更新側(システム)時刻
                    Me.mudtKMF(0).mintPRANK = .Item(55)                     'ＰＯＳランク
                    Me.mudtKMF(0).mintYukoDate = .Item(56)                     '有効年月日
                    ' Columns aliased in the SELECT are read by name, so their position in the
                    ' statement does not matter.
                    Me.mudtKMF(0).mstrPID = .Item("PID")
                    Me.mudtKMF(0).mstrPASSWORD = .Item("PASSWORD")
                    Me.mudtKMF(0).mintRPOINT = .Item("RPOINT")
                    Me.mudtKMF(0).mdecURIZAN = .Item("URIZAN")
                    Me.mudtKMF(0).mstrMEMO2 = .Item("MEMO2")
                    Me.mudtKMF(0).mintPOINTNOR = .Item("POINTNOR")
                    Me.mudtKMF(0).mintMYCARD = .Item("MYCARD")
                    Me.mudtKMF(0).mintKFLG = .Item("KFLG")
                    Me.mudtKMF(0).mintNBRITU = .Item("NBRITU")
                    Me.mudtKMF(0).mintZENPOINT = .Item("ZENPOINT")
                    Me.mudtKMF(0).mintFBANKCD = .Item("FBANKCD")
                    Me.mudtKMF(0).mintFSTENCD = .Item("FSTENCD")
                    Me.mudtKMF(0).mintKKUBN = .Item("KKUBN")
                    Me.mudtKMF(0).mlngFKOZA = .Item("FKOZA")
                    Me.mudtKMF(0).mstrFNAME = .Item("FNAME")
                    Me.mudtKMF(0).mstrNM2 = .Item("NM2")
                    Me.mudtKMF(0).mintTel_Ren = .Item("TEL_REN")
                    Me.mudtKMF(0).mintKei_Ren = .Item("KEI_REN")
                    Me.mudtKMF(0).mintTAXKUBN = .Item("TAXKUBN")        '性030 内税対応
                    Me.mudtKMF(0).mintTAXCOMP = .Item("TAXCOMP")        '性030 内税対応
                    Me.mudtKMF(0).mstrUKAICD = .Item("UKAICD")         'FK184
                    Me.mudtKMF(0).mstrUTENCD = .Item("UTENCD")         'FK184
                    Me.mudtKMF(0).mstrUTORICD = .Item("UTORICD")       'FK184
                    Me.mudtKMF(0).mstrUKAINM = .Item("UKAINM")         'FK184
                    Me.mudtKMF(0).mstrUTENNM = .Item("UTENNM")         'FK184
                    Me.mudtKMF(0).mintULASTDATE = .Item("ULASTDATE")    'FK184
                    Me.mudtKMF(0).mintKEITAI_TYPE = .Item("KEITAI_TYPE")    'FK184
                    blnFlag = True
                Else
                    blnFlag = False
                End If
            End With
        End If

        'データリーダーを閉じる
        If Me.drdMate IsNot Nothing Then Call Me.drdMate.Close()

        ' True means the query ran and a row was copied into mudtKMF(0); False covers both a
        ' failed query and a missing customer.
        Return (blnFlag)

    End Function

End Class
