' Holds one customer row in memory and runs Oracle SQL against the KMF customer table for reports,
' counts, a new-customer insert and a closing-day lookup. The queries share the connection,
' command and reader fields (mcnnMate, mcmdMate, drdMate), and each method closes the reader
' before returning so the next call can reuse it. Every query filters on the company code in
' mintKaisya, so it must be set first. Writes and the closing-day lookup both go through the first
' element of mudtKMF, which the caller fills before an insert.
Option Strict Off
Option Explicit On

Imports Oracle.DataAccess.Client
Imports clsCommDB
Imports System.Data

Partial Public Class mclsKMF
    ''' <summary>
    ''' One customer row whose fields match the KMF columns in name and order. fnc顧客_新規 reads the
    ''' first mudtKMF element of this type, but it takes SETDATE, HENDATE, KOSDATE and KOSTIME from
    ''' the system date or a constant rather than from the fields here.
    ''' </summary>
    Structure Data
        Dim mintKAISYA As Integer           '会社コード
        ''' <summary>
        ''' A customer CD can have several KMF rows told apart by CCD. The queries below keep only
        ''' the row with the smallest CCD for each CD.
        ''' </summary>
        Dim mlngCD As Long                  '顧客CD
        Dim mlngCCD As Long                 '顧客連番
        Dim mstrNM As String                '顧客名
        Dim mstrKANA As String              'フリガナ
        Dim mstrTEL As String               '電話番号
        Dim mstrKEITAI As String            '携帯電話
        Dim mstrFAX As String               'FAX
        Dim mstrMAIL As String              'mail
        Dim mstrMAIL1 As String             'mail1
        Dim mstrZIPCD As String             'ZIPCD
        Dim mstrADDR1 As String             '住所1
        Dim mstrADDR2 As String             '住所2
        Dim mstrADDR3 As String             '住所3
        Dim mlngOYACD As Long               '親（代表者）CD
        Dim mintTENPO As Integer            '管理店舗コード
        Dim mintTANTO As Integer            '担当者コード
        Dim mlngSYOKAISYA As Long           '初回者
        ''' <summary>
        ''' Dates are held as integers and compared numerically in the queries, so their encoding
        ''' must sort in date order.
        ''' </summary>
        Dim mintNYUKAI As Integer           '入会日
        Dim mintSEX As Integer              '性別
        Dim mintMARR As Integer             '婚姻区分
        Dim mintTYMD As Integer             '年齢
        Dim mintSYKGYO As Integer           '職業
        Dim mintCHIKU As Integer            '地区
        Dim mintRANK As Integer             'ランク
        Dim mintSKUBN1 As Integer           '傷区分１
        Dim mintSKUBN2 As Integer           '傷区分２
        Dim mintSKUBN3 As Integer           '傷区分３
        Dim mintSKUBN4 As Integer           '傷区分４
        Dim mintSKUBN5 As Integer           '傷区分５
        Dim mintSKUBN6 As Integer           '傷区分６
        Dim mintMEIFLG As Integer           '名簿目隠し
        Dim mintDMFLG As Integer            'DM目隠し
        Dim mintMAILFLG As Integer          'ＭＡＩＬ目隠し
        Dim mintBKKUBN As Integer           '物販一括区分
        Dim mintKAKFLG As Integer           '赤伝顧客フラグ
        Dim mlngUOYACD As Long              '売上親CD
        Dim mdecGENDO As Decimal            '得意先限度額
        Dim mintSIME1 As Integer            '締日1
        Dim mintSITE1 As Integer            '支払日1
        Dim mintSIME2 As Integer            '締日2
        Dim mintSITE2 As Integer            '支払日2
        Dim mintSIME3 As Integer            '締日3
        Dim mintSITE3 As Integer            '支払日3
        Dim mintSIME4 As Integer            '締日4
        Dim mintSITE4 As Integer            '支払日4
        Dim mintSIME5 As Integer            '締日5
        Dim mintSITE5 As Integer            '支払日5
        Dim mintKYAKUKUBN As Integer        '顧客区分
        Dim mintUDATE As Integer            '有効日
        Dim mintPDATE As Integer            '更新無期限フラグ
        Dim mintPOINT As Integer            '顧客ポイント
        Dim mstrMEMO As String              'メモ
        Dim mintSETDATE As Integer          '作成日
        Dim mintHENDATE As Integer          '更新日
        ''' <summary>
        ''' The queries treat a DELDATE of 0 as "not deleted". Any other value is compared with the
        ''' period bounds.
        ''' </summary>
        Dim mintDELDATE As Integer          '削除日
        Dim mintKOSDATE As Integer          '更新日
        Dim mintKOSTIME As Integer          '更新時間
        Dim mintTNMTNO As Integer           '端末区分
        Dim mstrPGMID As String             'プログラムID
        Dim mintPTIME As Integer            '更新時間
        Dim mintPRANK As Integer            'ランク変更前
        Dim mintYukoDate As Integer         '有効期限
        Dim mstrPID As String               'パスワード
        Dim mstrPASSWORD As String          'ＰＡＳＳＷＯＲＤ
        Dim mintRPOINT As Integer           'リワードＰ
        Dim mdecURIZAN As Decimal           '売上残
        Dim mstrMEMO2 As String             'メモ２
        Dim mintPOINTNOR As Integer         'ポイント(通常）
        Dim mintMYCARD As Integer           'MYCARD Flg
        Dim mintKFLG As Integer             'K_flg
        Dim mintNBRITU As Integer           '入会時ｷｬﾝﾍﾟｰﾝフラグ
        Dim mintZENPOINT As Integer         '残Pｷｬﾝﾍﾟｰﾝフラグ
        Dim mintFBANKCD As Integer          '銀行Ｃｏｄｅ
        Dim mintFSTENCD As Integer          '支店Ｃｏｄｅ
        Dim mintKKUBN As Integer            '口座区分
        Dim mlngFKOZA As Long               '口座ＮＯ
        Dim mstrFNAME As String             '口座名
        Dim mstrNM2 As String               '顧客名ｲﾝﾎﾞｰｽ
        Dim mintTel_Ren As Integer          '電話連絡
        Dim mintKei_Ren As Integer          'メール携帯メール連絡
        Dim mintTAXKUBN As Integer          '消費税-本体/課税区分
        Dim mintTAXCOMP As Integer          '消費税-本体/計算区分
        Dim mstrUKAICD As String            '受注会社コード
        Dim mstrUTENCD As String            '受注店舗コード
        Dim mstrUTORICD As String           '受取人コード
        Dim mstrUKAINM As String            '受取人の氏名
        Dim mstrUTENNM As String            '受取人の店舗名
        Dim mintULASTDATE As Integer        '最終購買日
        Dim mintKEITAI_TYPE As Integer      '携帯電話タイプ
    End Structure

    'UPGRADE_NOTE: データ メンバー mintKaisya は、宣言されている型の既定のインシデント プロパティにアップグレードされませんでした。 詳細: "ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="79F07CA0-CBE1-48FE-9321-94A8D31BCD64"”

    Public Function fncSQL_年齢別売上報告書_New(ByVal intTenpo As Integer, ByVal lngKyaku As Long, ByVal intDate_S As Integer, ByVal intDate_E As Integer) As Integer
        Dim blnRet As Boolean
        Dim intRet As Integer
        Dim strSQL As String = ""

        ' Returns the TYMD of the customer's lowest-CCD row, but only if that row joined on or
        ' before intDate_E and was not deleted before intDate_S. For example, with S=100 and
        ' E=200, NYUKAI 150 and DELDATE 0 qualify, while DELDATE 90 gives no row. If no row
        ' qualifies, or the read fails, the result is 0. intTenpo takes no part in the SQL.
        strSQL &= " SELECT NVL(A.TYMD,0) "
        strSQL &= "   FROM KMF A ,"
        ' The inner query returns a single minimum CCD for the customer, so the join yields at
        ' most that one row.
        strSQL &= " (SELECT MIN(CCD) AS CCD "
        strSQL &= "   FROM KMF "
        strSQL = strSQL & "  WHERE KAISYA = " & mintKaisya
        strSQL = strSQL & "    AND CD     = " & lngKyaku & " ) B "
        strSQL = strSQL & "  WHERE A.KAISYA  = " & mintKaisya
        strSQL &= "    AND A.CCD     = B.CCD"
        strSQL = strSQL & "    AND A.NYUKAI <= " & intDate_E
        strSQL = strSQL & "    AND ( A.DELDATE = 0 OR A.DELDATE >= " & intDate_S & " ) "

        ' When this returns True, drdMate holds the open reader. Only its first row is read.
        blnRet = fncSQL_Read_Exec(strSQL)
        If blnRet Then
            With drdMate
                If .Read() Then
                    ' NVL turns a NULL TYMD into 0, so CInt never sees DBNull here.
                    intRet = CInt(.Item(0))
                End If
            End With
        Else
            intRet = 0
        End If
        ' The reader is closed on both the success and failure paths because drdMate is shared
        ' with the other query methods.
        If drdMate IsNot Nothing Then drdMate.Close()

        Return intRet
    End Function

    ''' <summary>
    ''' Fills dtbTable with TENPO, CD (as KYAKU), TYMD and CHIKU for customers active in the period.
    ''' The inner query keeps rows in the store range that joined by intEDate and were not deleted
    ''' before intSDate. It groups them by CD and keeps each CD's smallest CCD. The outer query then
    ''' returns company rows whose CCD equals one of those minimums. It returns False after logging
    ''' the SQL if the command fails.
    ''' </summary>
    Public Function Fnc店別月別顧客取得(ByRef dtbTable As DataTable, ByVal intStenpo As Integer, ByVal intEtenpo As Integer, ByVal intSDate As Integer, ByVal intEDate As Integer) As Boolean
        Dim blnRet As Boolean = True
        Dim strSQL As String = ""

        strSQL &= " SELECT NVL(A.TENPO,0) AS TENPO " & vbCrLf
        strSQL &= "       ,NVL(A.CD   ,0) AS KYAKU " & vbCrLf
        strSQL &= "       ,NVL(A.TYMD ,0) AS TYMD " & vbCrLf
        strSQL &= "       ,NVL(A.CHIKU,0) AS CHIKU " & vbCrLf
        strSQL &= "   FROM KMF A ," & vbCrLf
        ' NVL inside MIN makes a NULL CCD count as 0 instead of being ignored by the aggregate.
        strSQL &= " (SELECT MIN(NVL(Z.CCD, 0)) AS CCD " & vbCrLf
        strSQL &= "   FROM KMF Z " & vbCrLf
        strSQL = strSQL & "  WHERE Z.KAISYA = " & mintKaisya & vbCrLf
        strSQL = strSQL & "    AND Z.NYUKAI <= " & intEDate & vbCrLf
        strSQL = strSQL & "    AND Z.TENPO BETWEEN " & intStenpo & " AND " & intEtenpo & vbCrLf
        strSQL = strSQL & "    AND ( Z.DELDATE = 0 OR Z.DELDATE >= " & intSDate & " )" & vbCrLf
        strSQL &= "    GROUP BY CD  ) B " & vbCrLf
        strSQL = strSQL & "  WHERE A.KAISYA  = " & mintKaisya & vbCrLf
        strSQL &= "    AND A.CCD     = B.CCD" & vbCrLf

        ' Clearing before the Try means the caller gets an empty table, not stale rows, when the
        ' query fails.
        dtbTable.Clear()
        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            drdMate = mcmdMate.ExecuteReader()
            dtbTable.Clear()
            ' OverwriteChanges replaces any existing row with the same primary key by the loaded
            ' values.
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)
            blnRet = True
        Catch ex As Exception
            ' Only the program ID and the SQL text are logged. The exception itself goes no
            ' further, and the caller just sees False.
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            blnRet = False
        End Try

        ' The IsClosed check lets this cleanup run whether the reader was never reopened, was
        ' already closed by Load, or is still open.
        If drdMate IsNot Nothing AndAlso Not drdMate.IsClosed Then
            drdMate.Close()
        End If

        Return blnRet
    End Function

    ''' <summary>
    ''' Builds one INSERT from the first mudtKMF element and runs it through fnc更新SQL実行 in
    ''' new-record mode, returning that call's result. The caller must fill every field beforehand,
    ''' including CD and CCD, because none is generated here.
    ''' </summary>
    Public Function fnc顧客_新規() As Boolean
        Dim blnRet As Boolean
        Dim strSQL As String = Nothing

        ' This must run before the VALUES list is built, because mintSYSDATE and mintSYSDATE_Time
        ' below come from it. SETDATE and KOSDATE get the same system date.
        mobjcommDB.pfcGetSysdate()

        With mudtKMF(0)
            strSQL = "INSERT INTO KMF("
            strSQL &= "  KAISYA"
            strSQL &= " ,CD"
            strSQL &= " ,CCD"
            strSQL &= " ,NM"
            strSQL &= " ,KANA"
            strSQL &= " ,TEL"
            strSQL &= " ,KEITAI"
            strSQL &= " ,FAX"
            strSQL &= " ,MAIL"
            strSQL &= " ,MAIL1"
            strSQL &= " ,ZIPCD"
            strSQL &= " ,ADDR1"
            strSQL &= " ,ADDR2"
            strSQL &= " ,ADDR3"
            strSQL &= " ,OYACD"
            strSQL &= " ,TENPO"
            strSQL &= " ,TANTO"
            strSQL &= " ,SYOKAISYA"
            strSQL &= " ,NYUKAI"
            strSQL &= " ,SEX"
            strSQL &= " ,MARR"
            strSQL &= " ,TYMD"
            strSQL &= " ,SYKGYO"
            strSQL &= " ,CHIKU"
            strSQL &= " ,RANK"
            strSQL &= " ,SKUBN1"
            strSQL &= " ,SKUBN2"
            strSQL &= " ,SKUBN3"
            strSQL &= " ,SKUBN4"
            strSQL &= " ,SKUBN5"
            strSQL &= " ,SKUBN6"
            strSQL &= " ,MEIFLG"
            strSQL &= " ,DMFLG"
            strSQL &= " ,MAILFLG"
            strSQL &= " ,BKKUBN"
            strSQL &= " ,KAKFLG"
            strSQL &= " ,UOYACD"
            strSQL &= " ,GENDO"
            strSQL &= " ,SIME1"
            strSQL &= " ,SITE1"
            strSQL &= " ,SIME2"
            strSQL &= " ,SITE2"
            strSQL &= " ,SIME3"
            strSQL &= " ,SITE3"
            strSQL &= " ,SIME4"
            strSQL &= " ,SITE4"
            strSQL &= " ,KYAKUKUBN"
            strSQL &= " ,UDATE"
            strSQL &= " ,PDATE"
            strSQL &= " ,POINT"
            strSQL &= " ,MEMO"
            strSQL &= " ,SETDATE"
            strSQL &= " ,HENDATE"
            strSQL &= " ,KOSDATE"
            strSQL &= " ,KOSTIME"
            strSQL &= " ,TNMTNO"
            strSQL &= " ,PGMID"
            strSQL &= " ,PTIME"
            strSQL &= " ,DELDATE"
            strSQL &= " ,PRANK"
            strSQL &= " ,YUKODATE"
            strSQL &= " ,PID"
            strSQL &= " ,PASSWORD"
            strSQL &= " ,RPOINT"
            strSQL &= " ,URIZAN"
            strSQL &= " ,MEMO2"
            strSQL &= " ,POINTNOR"
            strSQL &= " ,MYCARD"
            strSQL &= " ,KFLG"
            strSQL &= " ,NBRITU"
            strSQL &= " ,ZENPOINT"
            strSQL &= " ,FBANKCD"
            strSQL &= " ,FSTENCD"
            strSQL &= " ,KKUBN"
            strSQL &= " ,FKOZA"
            strSQL &= " ,FNAME"
            strSQL &= " ,NM2"
            strSQL &= " ,TEL_REN"
            strSQL &= " ,KEI_REN"
            strSQL &= " ,TAXKUBN"
            strSQL &= " ,TAXCOMP"
            strSQL &= " ,UKAICD"
            strSQL &= " ,UTENCD"
            strSQL &= " ,UTORICD"
            strSQL &= " ,UKAINM"
            strSQL &= " ,UTENNM"
            strSQL &= " ,ULASTDATE"
            strSQL &= " ,KEITAI_TYPE"
            ' The values must follow the column list one for one. Adding or moving a column means
            ' changing both lists at the same position.
            strSQL &= ") VALUES("
            strSQL &= CStr(.mintKAISYA)
            strSQL = strSQL & "," & .mlngCD
            strSQL = strSQL & "," & .mlngCCD
            ' Each text value is wrapped in single quotes, with any embedded quote doubled. For
            ' example, O'Neil becomes 'O''Neil'.
            strSQL = strSQL & ",'" & Replace(.mstrNM, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrKANA, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrTEL, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrKEITAI, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrFAX, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrMAIL, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrMAIL1, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrZIPCD, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrADDR1, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrADDR2, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrADDR3, "'", "''") & "'"
            strSQL = strSQL & "," & .mlngOYACD
            strSQL = strSQL & "," & .mintTENPO
            strSQL = strSQL & "," & .mintTANTO
            strSQL = strSQL & "," & .mlngSYOKAISYA
            strSQL = strSQL & "," & .mintNYUKAI
            strSQL = strSQL & "," & .mintSEX
            strSQL = strSQL & "," & .mintMARR
            strSQL = strSQL & "," & .mintTYMD
            strSQL = strSQL & "," & .mintSYKGYO
            strSQL = strSQL & "," & .mintCHIKU
            strSQL = strSQL & "," & .mintRANK
            strSQL = strSQL & "," & .mintSKUBN1
            strSQL = strSQL & "," & .mintSKUBN2
            strSQL = strSQL & "," & .mintSKUBN3
            strSQL = strSQL & "," & .mintSKUBN4
            strSQL = strSQL & "," & .mintSKUBN5
            strSQL = strSQL & "," & .mintSKUBN6
            strSQL = strSQL & "," & .mintMEIFLG
            strSQL = strSQL & "," & .mintDMFLG
            strSQL = strSQL & "," & .mintMAILFLG
            strSQL = strSQL & "," & .mintBKKUBN
            strSQL = strSQL & "," & .mintKAKFLG
            strSQL = strSQL & "," & .mlngUOYACD
            strSQL = strSQL & "," & .mdecGENDO
            strSQL = strSQL & "," & .mintSIME1
            strSQL = strSQL & "," & .mintSITE1
            strSQL = strSQL & "," & .mintSIME2
            strSQL = strSQL & "," & .mintSITE2
            strSQL = strSQL & "," & .mintSIME3
            strSQL = strSQL & "," & .mintSITE3
            strSQL = strSQL & "," & .mintSIME4
            strSQL = strSQL & "," & .mintSITE4
            strSQL = strSQL & "," & .mintKYAKUKUBN
            strSQL = strSQL & "," & .mintUDATE
            strSQL = strSQL & "," & .mintPDATE
            strSQL = strSQL & "," & .mintPOINT
            strSQL = strSQL & ",'" & Replace(.mstrMEMO, "'", "''") & "'"
            ' SETDATE takes the system date rather than the mintSETDATE field.
            strSQL = strSQL & "," & mobjcommDB.mintSYSDATE
            ' A new row always starts with HENDATE 0, whatever mintHENDATE holds.
            strSQL &= ",0"
            strSQL = strSQL & "," & mobjcommDB.mintSYSDATE
            strSQL = strSQL & "," & mobjcommDB.mintSYSDATE_Time
            strSQL = strSQL & "," & .mintTNMTNO
            ' The program ID is trimmed before quoting, unlike the other text fields.
            strSQL = strSQL & ",'" & Replace(.mstrPGMID.Trim(), "'", "''") & "'"
            strSQL = strSQL & "," & .mintPTIME
            strSQL = strSQL & "," & .mintDELDATE
            strSQL = strSQL & "," & .mintPRANK
            strSQL = strSQL & "," & .mintYukoDate
            strSQL = strSQL & ",'" & Replace(.mstrPID, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrPASSWORD, "'", "''") & "'"
            strSQL = strSQL & "," & .mintRPOINT
            strSQL = strSQL & "," & .mdecURIZAN
            strSQL = strSQL & ",'" & Replace(.mstrMEMO2, "'", "''") & "'"
            strSQL = strSQL & "," & .mintPOINTNOR
            strSQL = strSQL & "," & .mintMYCARD
            strSQL = strSQL & "," & .mintKFLG
            strSQL = strSQL & "," & .mintNBRITU
            strSQL = strSQL & "," & .mintZENPOINT
            strSQL = strSQL & "," & .mintFBANKCD
            strSQL = strSQL & "," & .mintFSTENCD
            strSQL = strSQL & "," & .mintKKUBN
            strSQL = strSQL & "," & .mlngFKOZA
            strSQL = strSQL & ",'" & Replace(.mstrFNAME, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrNM2, "'", "''") & "'"
            strSQL = strSQL & "," & .mintTel_Ren
            strSQL = strSQL & "," & .mintKei_Ren
            strSQL = strSQL & "," & .mintTAXKUBN
            strSQL = strSQL & "," & .mintTAXCOMP
            strSQL = strSQL & ",'" & Replace(.mstrUKAICD, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrUTENCD, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrUTORICD, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrUKAINM, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(.mstrUTENNM, "'", "''") & "'"
            strSQL = strSQL & "," & .mintULASTDATE
            strSQL = strSQL & "," & .mintKEITAI_TYPE
            strSQL &= ")"
        End With

        blnRet = fnc更新SQL実行(新規, strSQL)

        Return blnRet
    End Function

    ''' <summary>
    ''' Returns which of the four closing-day slots (1 to 4) first equals int締日, or 0 if none does.
    ''' For example, with SIME1=10, SIME2=20 and SIME3=20, an argument of 20 returns 2, because Exit
    ''' For stops at the first match. The result is read from mudtKMF(0) after fnc顧客_get is called.
    ''' </summary>
    Public Function Fnc締日のチェック(ByVal int締日 As Integer) As Integer
        Dim intCnt As Integer
        Dim intRet As Integer = 0

        fnc顧客_get()

        With mudtKMF(0)
            ' As a side effect, the four closing days are copied into mintSime_date positions 1 to
            ' 4 for other code to read. Position 0 is left untouched.
            mintSime_date(1) = .mintSIME1
            mintSime_date(2) = .mintSIME2
            mintSime_date(3) = .mintSIME3
            mintSime_date(4) = .mintSIME4

            ' Looping with a Select maps each counter value to its SIME field. Only slots 1 to 4
            ' are examined.
            For intCnt = 1 To 4
                Select Case intCnt
                    Case 1
                        If .mintSIME1 = int締日 Then
                            intRet = intCnt
                            Exit For
                        End If
                    Case 2
                        If .mintSIME2 = int締日 Then
                            intRet = intCnt
                            Exit For
                        End If
                    Case 3
                        If .mintSIME3 = int締日 Then
                            intRet = intCnt
                            Exit For
                        End If
                    Case 4
                        If .mintSIME4 = int締日 Then
                            intRet = intCnt
                            Exit For
                        End If
                End Select
            Next
        End With

        Return intRet
    End Function

    ''' <summary>
    ''' Counts customers registered during the period within the area range CHIKU from intChiku_S to
    ''' intChiku_E. A customer counts if it joined on or before intDate_E and was not deleted before
    ''' intDate_S. Grouping by CD makes the inner query return one row per customer, so a CD with
    ''' two qualifying CCD rows is counted once.
    ''' </summary>
    Public Function Fnc登録顧客数(ByVal intDate_S As Integer, ByVal intDate_E As Integer, ByVal intChiku_S As Integer, ByVal intChiku_E As Integer) As Integer
        Dim blnRet As Boolean
        Dim intRet As Integer
        Dim strSQL As String = ""

        strSQL &= " SELECT COUNT(*) FROM ( "
        strSQL &= "   SELECT MIN(CD)  FROM KMF "
        strSQL = strSQL & "    WHERE KAISYA = " & mintKaisya
        strSQL = strSQL & "      AND CHIKU BETWEEN " & intChiku_S & " AND " & intChiku_E
        strSQL = strSQL & "      AND NYUKAI <= " & intDate_E
        strSQL = strSQL & "      AND ( DELDATE = 0 OR DELDATE >= " & intDate_S & " )"
        strSQL &= "    GROUP BY CD "
        strSQL &= "                      ) "

        ' A failed query returns 0, the same as a genuine count of zero, so callers cannot tell
        ' the two apart.
        blnRet = fncSQL_Read_Exec(strSQL)
        If blnRet Then
            With drdMate
                If .Read() Then
                    ' COUNT(*) always returns exactly one row, so Read succeeds whenever the query
                    ' ran.
                    intRet = CInt(.Item(0))
                End If
            End With
        Else
            intRet = 0
        End If
        If drdMate IsNot Nothing Then drdMate.Close()

        Return intRet
    End Function

    ''' <summary>
    ''' Counts customers that are still valid, per CD, in the same area range. It differs from
    ''' Fnc登録顧客数 in two ways: it requires UDATE on or after intDate_S instead of a join-date test,
    ''' and it excludes deletions before intDate_E rather than before intDate_S. For example, with
    ''' S=100 and E=200, a customer with DELDATE 150 is counted by Fnc登録顧客数 but not here.
    ''' </summary>
    Public Function Fnc有効顧客数(ByVal intDate_S As Integer, ByVal intDate_E As Integer, ByVal intChiku_S As Integer, ByVal intChiku_E As Integer) As Integer
        Dim blnRet As Boolean
        Dim intRet As Integer
        Dim strSQL As String = ""

        strSQL &= " SELECT COUNT(*) FROM ( "
        strSQL &= "   SELECT MIN(CD)  FROM KMF "
        strSQL = strSQL & "    WHERE KAISYA = " & mintKaisya
        strSQL = strSQL & "      AND CHIKU BETWEEN " & intChiku_S & " AND " & intChiku_E
        strSQL = strSQL & "      AND UDATE >= " & intDate_S
        strSQL = strSQL & "      AND ( DELDATE = 0 OR DELDATE >= " & intDate_E & " )"
        strSQL &= "    GROUP BY CD "
        strSQL &= "                      ) "

        ' Same read pattern as Fnc登録顧客数: one COUNT row, 0 on failure, and the reader closed
        ' afterwards.
        blnRet = fncSQL_Read_Exec(strSQL)
        If blnRet Then
            With drdMate
                If .Read() Then
                    intRet = CInt(.Item(0))
                End If
            End With
        Else
            intRet = 0
        End If
        If drdMate IsNot Nothing Then drdMate.Close()

        Return intRet
    End Function
End Class
