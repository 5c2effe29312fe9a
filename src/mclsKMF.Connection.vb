' Reads customer rows from the Oracle KMF table, either into the shared record mudtKMF(0) or into
' a DataTable the caller passes in, always filtered by a company code. Each query is a string with
' its values concatenated in. Single-row lookups run through fncSQL_Read_Exec, which leaves the
' shared reader drdMate open for the method to read. List and count queries run on mcmdMate over
' mcnnMate and load the reader into a DataTable. drdMate and mcmdMate are shared, so each query's
' reader must be closed before the next starts; nothing here opens mcnnMate, so it must already be
' open.
Option Strict Off
Option Explicit On

Imports Oracle.DataAccess.Client

Partial Public Class mclsKMF


    ''' <summary>
    ''' Connection given to every DataTable query in this file; these methods neither open nor close
    ''' it.
    ''' </summary>
    Public mcnnMate As New OracleConnection
    ''' <summary>
    ''' Used here only to log a failed DataTable query, with the program id and the SQL text.
    ''' </summary>
    Public mobjcommDB As New clsCommDB.mclsCommDB
    Public mobjSKMF As New clsSKMF.mclsSKMF

    Public mDBTable As New DataTable

    ''' <summary>
    ''' Upper bound 82, so the array holds 83 flags, indices 0 through 82.
    ''' </summary>
    Public mbln有効(82) As Boolean

    ''' <summary>
    ''' Upper bound 4, so the array holds five values, indices 0 through 4.
    ''' </summary>
    Public mintSime_date(4) As Integer

    Public mblnNyukai As Boolean = False            ' 入会情報更新用   '2003/09/17
    Public mblnUdate As Boolean = False             ' ユーザー更新用

    ''' <summary>
    ''' One command object serves every DataTable query, and each call overwrites its CommandText,
    ''' so two of these queries cannot be in progress at once.
    ''' </summary>
    Private mcmdMate As New OracleCommand

    Private mblnPoint更新禁止 As Boolean = False

    ''' <summary>
    ''' Reads every column of one KMF row into mudtKMF(0). The key comes from mudtKMF(0).mintKAISYA
    ''' and mudtKMF(0).mlngCCD rather than mintKaisya, so the caller sets those two fields first.
    ''' NVL turns NULLs into 0 or a single space, so no assignment below receives DBNull.
    ''' </summary>
    Public Function fnc顧客_get2() As Boolean
        Dim strSQL As String = Nothing

        ' If fncSQL_Read_Exec fails, the If block is skipped and the function returns this False.
        fnc顧客_get2 = False

        strSQL = "SELECT NVL(CD,        0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(NM,      ' ')" & vbCrLf
        strSQL = strSQL & "     ,NVL(KANA,    ' ')" & vbCrLf
        strSQL = strSQL & "     ,NVL(TEL,     ' ')" & vbCrLf
        strSQL = strSQL & "     ,NVL(KEITAI,  ' ')" & vbCrLf
        strSQL = strSQL & "     ,NVL(FAX,     ' ')" & vbCrLf
        strSQL = strSQL & "     ,NVL(MAIL,    ' ')" & vbCrLf
        strSQL = strSQL & "     ,NVL(MAIL1,   ' ')" & vbCrLf
        strSQL = strSQL & "     ,NVL(ZIPCD,   ' ')" & vbCrLf
        strSQL = strSQL & "     ,NVL(ADDR1,   ' ')" & vbCrLf
        strSQL = strSQL & "     ,NVL(ADDR2,   ' ')" & vbCrLf
        strSQL = strSQL & "     ,NVL(ADDR3,   ' ')" & vbCrLf
        strSQL = strSQL & "     ,NVL(OYACD,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(TENPO,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(TANTO,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SYOKAISYA, 0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(NYUKAI,    0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SEX,       0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(MARR,      0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(TYMD,      0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SYKGYO,    0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(CHIKU,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(RANK,      0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SKUBN1,    0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SKUBN2,    0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SKUBN3,    0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SKUBN4,    0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SKUBN5,    0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SKUBN6,    0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(MEIFLG,    0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(DMFLG,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(MAILFLG,   0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(BKKUBN,    0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(KAKFLG,    0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(UOYACD,    0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(GENDO,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SIME1,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SITE1,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SIME2,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SITE2,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SIME3,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SITE3,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SIME4,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SITE4,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(KYAKUKUBN, 0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(UDATE,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(PDATE,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(POINT,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(MEMO,    ' ')" & vbCrLf
        strSQL = strSQL & "     ,NVL(PTIME,     0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(SETDATE,   0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(HENDATE,   0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(DELDATE,   0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(KOSDATE,   0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(KOSTIME,   0)" & vbCrLf
        strSQL = strSQL & "     ,NVL(PRANK ,   0)" & vbCrLf
        ' The 57 columns up to here are read back by position, 0 through 56, so this list's order
        ' must match the Item indexes below; inserting a column in the middle shifts every later
        ' index.
        strSQL = strSQL & "     ,NVL(YUKODATE,   0)" & vbCrLf

        '' 2015.04.27 Add Start
        strSQL = strSQL & " ,NVL(PID      ,' ' ) AS PID "
        ' The columns from here on carry aliases and are read back by name, so their order does
        ' not matter. Some fragments lack vbCrLf, so each one's leading space is what keeps it
        ' apart from the one before.
        strSQL = strSQL & " ,NVL(PASSWORD ,' ' ) AS PASSWORD "
        strSQL = strSQL & " ,NVL(RPOINT,   0) AS RPOINT" & vbCrLf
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
        strSQL = strSQL & " ,NVL(NM2        ,' ' )  AS NM2 "
        strSQL = strSQL & " ,NVL(TEL_REN     ,0   ) AS TEL_REN "
        strSQL = strSQL & " ,NVL(KEI_REN     ,0   ) AS KEI_REN "

        '2015.10.19 消費税計算対応
        strSQL = strSQL & " ,NVL(TAXKUBN     ,0   ) AS TAXKUBN "
        strSQL = strSQL & " ,NVL(TAXCOMP     ,0   ) AS TAXCOMP "

        '2015.09.07 且つ条件
        strSQL = strSQL & " ,NVL(UKAICD      ,' ' ) AS UKAICD "
        strSQL = strSQL & " ,NVL(UTENCD      ,' ' ) AS UTENCD "
        strSQL = strSQL & " ,NVL(UTORICD     ,' ' ) AS UTORICD "
        strSQL = strSQL & " ,NVL(UKAINM      ,' ' ) AS UKAINM "
        strSQL = strSQL & " ,NVL(UTENNM      ,' ' ) AS UTENNM "

        '2015.09.07
        strSQL = strSQL & " ,NVL(ULASTDATE   ,0   ) AS ULASTDATE "

        '2016.03.25
        strSQL = strSQL & " ,NVL(KEITAI_TYPE   ,0   ) AS KEITAI_TYPE "


        '' 2015.04.27 Add End

        strSQL = strSQL & "FROM KMF" & vbCrLf
        strSQL = strSQL & "WHERE KAISYA = " & mudtKMF(0).mintKAISYA & vbCrLf
        strSQL = strSQL & "  AND CCD    = " & mudtKMF(0).mlngCCD


        ' データセットの取得
        If fncSQL_Read_Exec(strSQL) = True Then

            ' drdMate is the reader that fncSQL_Read_Exec left open on the query above.
            With drdMate
                ' データセットからのデータ取り出し
                If .Read = True Then
                    ' Option Strict Off lets each Object from Item convert implicitly to the
                    ' field's type. A value that does not fit that type raises an exception out of
                    ' this method.
                    mudtKMF(0).mlngCD = .Item(0)
                    mudtKMF(0).mstrNM = .Item(1)
                    mudtKMF(0).mstrKANA = .Item(2)
                    mudtKMF(0).mstrTEL = .Item(3)
                    mudtKMF(0).mstrKEITAI = .Item(4)
                    mudtKMF(0).mstrFAX = .Item(5)
                    mudtKMF(0).mstrMAIL = .Item(6)
                    mudtKMF(0).mstrMAIL1 = .Item(7)
                    mudtKMF(0).mstrZIPCD = .Item(8)
                    mudtKMF(0).mstrADDR1 = .Item(9)
                    mudtKMF(0).mstrADDR2 = .Item(10)
                    mudtKMF(0).mstrADDR3 = .Item(11)
                    mudtKMF(0).mlngOYACD = .Item(12)
                    mudtKMF(0).mintTENPO = .Item(13)
                    mudtKMF(0).mintTANTO = .Item(14)
                    mudtKMF(0).mlngSYOKAISYA = .Item(15)
                    mudtKMF(0).mintNYUKAI = .Item(16)
                    mudtKMF(0).mintSEX = .Item(17)
                    mudtKMF(0).mintMARR = .Item(18)
                    mudtKMF(0).mintTYMD = .Item(19)
                    mudtKMF(0).mintSYKGYO = .Item(20)
                    mudtKMF(0).mintCHIKU = .Item(21)
                    mudtKMF(0).mintRANK = .Item(22)
                    mudtKMF(0).mintSKUBN1 = .Item(23)
                    mudtKMF(0).mintSKUBN2 = .Item(24)
                    mudtKMF(0).mintSKUBN3 = .Item(25)
                    mudtKMF(0).mintSKUBN4 = .Item(26)
                    mudtKMF(0).mintSKUBN5 = .Item(27)
                    mudtKMF(0).mintSKUBN6 = .Item(28)
                    mudtKMF(0).mintMEIFLG = .Item(29)
                    mudtKMF(0).mintDMFLG = .Item(30)
                    mudtKMF(0).mintMAILFLG = .Item(31)
                    mudtKMF(0).mintBKKUBN = .Item(32)
                    mudtKMF(0).mintKAKFLG = .Item(33)
                    mudtKMF(0).mlngUOYACD = .Item(34)
                    mudtKMF(0).mdecGENDO = .Item(35)
                    mudtKMF(0).mintSIME1 = .Item(36)
                    mudtKMF(0).mintSITE1 = .Item(37)
                    mudtKMF(0).mintSIME2 = .Item(38)
                    mudtKMF(0).mintSITE2 = .Item(39)
                    mudtKMF(0).mintSIME3 = .Item(40)
                    mudtKMF(0).mintSITE3 = .Item(41)
                    mudtKMF(0).mintSIME4 = .Item(42)
                    mudtKMF(0).mintSITE4 = .Item(43)
                    mudtKMF(0).mintKYAKUKUBN = .Item(44)
                    mudtKMF(0).mintUDATE = .Item(45)
                    mudtKMF(0).mintPDATE = .Item(46)
                    mudtKMF(0).mintPOINT = .Item(47)
                    mudtKMF(0).mstrMEMO = .Item(48)
                    mudtKMF(0).mintPTIME = .Item(49)
                    mudtKMF(0).mintSETDATE = .Item(50)
                    mudtKMF(0).mintHENDATE = .Item(51)
                    mudtKMF(0).mintDELDATE = .Item(52)
                    mudtKMF(0).mintKOSDATE = .Item(53)
                    mudtKMF(0).mintKOSTIME = .Item(54)
                    mudtKMF(0).mintPRANK = .Item(55)
                    ' Index 56 is YUKODATE, the last column read by position.
                    mudtKMF(0).mintYukoDate = .Item(56)

                    '' 2015.04.27 ADD Start
                    mudtKMF(0).mstrPID = .Item("PID")
                    mudtKMF(0).mstrPASSWORD = .Item("PASSWORD")
                    mudtKMF(0).mintRPOINT = .Item("RPOINT")
                    mudtKMF(0).mdecURIZAN = .Item("URIZAN")
                    mudtKMF(0).mstrMEMO2 = .Item("MEMO2")
                    mudtKMF(0).mintPOINTNOR = .Item("POINTNOR")
                    mudtKMF(0).mintMYCARD = .Item("MYCARD")
                    mudtKMF(0).mintKFLG = .Item("KFLG")
                    mudtKMF(0).mintNBRITU = .Item("NBRITU")
                    mudtKMF(0).mintZENPOINT = .Item("ZENPOINT")
                    mudtKMF(0).mintFBANKCD = .Item("FBANKCD")
                    mudtKMF(0).mintFSTENCD = .Item("FSTENCD")
                    mudtKMF(0).mintKKUBN = .Item("KKUBN")
                    mudtKMF(0).mlngFKOZA = .Item("FKOZA")
                    mudtKMF(0).mstrFNAME = .Item("FNAME")
                    mudtKMF(0).mstrNM2 = .Item("NM2")
                    mudtKMF(0).mintTel_Ren = .Item("TEL_REN")
                    mudtKMF(0).mintKei_Ren = .Item("KEI_REN")

                    '2015.10.19 消費税の計算区分
                    mudtKMF(0).mintTAXKUBN = .Item("TAXKUBN")
                    mudtKMF(0).mintTAXCOMP = .Item("TAXCOMP")

                    '2015.09.07 且つの着店情報

                    mudtKMF(0).mstrUKAICD = .Item("UKAICD")
                    mudtKMF(0).mstrUTENCD = .Item("UTENCD")
                    mudtKMF(0).mstrUTORICD = .Item("UTORICD")
                    mudtKMF(0).mstrUKAINM = .Item("UKAINM")
                    mudtKMF(0).mstrUTENNM = .Item("UTENNM")

                    '2015.09.07
                    mudtKMF(0).mintULASTDATE = .Item("ULASTDATE")

                    '2016.03.25
                    mudtKMF(0).mintKEITAI_TYPE = .Item("KEITAI_TYPE")


                    '' 2015.04.27 ADD End

                    fnc顧客_get2 = True
                Else
                    ' No matching row: mudtKMF(0) keeps whatever values it held before.
                    fnc顧客_get2 = False
                End If
            End With

        End If

        ' Runs whether or not a row was read. It also runs after a failed query if drdMate still
        ' holds a reader from an earlier call.
        If drdMate IsNot Nothing Then drdMate.Close()

    End Function

    ''' <summary>
    ''' Fills DBTable with CD and NM for every KMF row of company mintKaisya, ordered by CD. Rows
    ''' sharing a CD each appear. Returns True when the load completes; on error it logs the SQL and
    ''' returns False.
    ''' </summary>
    Public Function fncSQL_DataTable_Index_Get(ByRef DBTable As DataTable) As Boolean
        Dim strSQL As String = ""

        fncSQL_DataTable_Index_Get = False

        strSQL = " SELECT NVL(CD, 0) AS CD, NVL(NM, ' ') AS NM FROM KMF " & _
            "WHERE KAISYA = " & mintKaisya
        strSQL += " ORDER BY 1 "

        ' Clearing before the Try means a failed query leaves DBTable empty or partly loaded,
        ' never holding the previous result.
        DBTable.Clear()

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader

            DBTable.Clear()
            ' With the table cleared, Load just appends rows, taking the CD and NM columns from
            ' the reader's schema when the table has none yet.
            DBTable.Load(drdMate, LoadOption.OverwriteChanges)

            fncSQL_DataTable_Index_Get = True

        Catch ex As Exception
            ' Only the program id and SQL text are logged; the exception itself is not passed on.
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            fncSQL_DataTable_Index_Get = False
        End Try

        ' If ExecuteReader threw, drdMate may still point at a reader from an earlier call,
        ' possibly already closed, hence the IsClosed check.
        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            ' データリーダーのクローズ
            drdMate.Close()
        End If

    End Function

    ''' <summary>
    ''' Like fncSQL_DataTable_Index_Get, but GROUP BY gives one row per CD, carrying the greatest
    ''' name under MAX. Example: rows (5, "A") and (5, "B") yield one row (5, "B"). Rows with a NULL
    ''' CD form their own group, which also shows as 0.
    ''' </summary>
    Public Function fncSQL_DataTable_Index_Get_1(ByRef DBTable As DataTable) As Boolean
        Dim strSQL As String = ""

        fncSQL_DataTable_Index_Get_1 = False

        strSQL = " SELECT NVL(CD, 0) AS CD " _
            & "      ,MAX(NVL(NM, ' ')) AS NM " _
            & "  FROM KMF WHERE KAISYA = " & mintKaisya
        strSQL += " GROUP BY CD "
        strSQL += " ORDER BY 1 "

        DBTable.Clear()

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader

            DBTable.Clear()
            DBTable.Load(drdMate, LoadOption.OverwriteChanges)

            fncSQL_DataTable_Index_Get_1 = True

        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            fncSQL_DataTable_Index_Get_1 = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            ' データリーダーのクローズ
            drdMate.Close()
        End If

    End Function
    ''' <summary>
    ''' Returns CCD under the alias CD, so callers reading column "CD" get CCD values. The sort uses
    ''' the raw CCD, so in Oracle's default ascending order NULL CCDs come last even though they
    ''' display as 0.
    ''' </summary>
    Public Function fncSQL_DataTable_Index_Get2(ByRef DBTable As DataTable) As Boolean
        Dim strSQL As String = Nothing

        fncSQL_DataTable_Index_Get2 = False

        strSQL = "SELECT NVL(CCD,  0) AS CD," & vbCrLf _
         & "      NVL(NM, ' ') AS NM" & vbCrLf _
         & "FROM KMF" & vbCrLf _
         & "WHERE KAISYA = " & mintKaisya & vbCrLf
        strSQL += "ORDER BY CCD"

        DBTable.Clear()

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader

            DBTable.Clear()
            DBTable.Load(drdMate, LoadOption.OverwriteChanges)

            fncSQL_DataTable_Index_Get2 = True

        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            fncSQL_DataTable_Index_Get2 = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            ' データリーダーのクローズ
            drdMate.Close()
        End If

    End Function

    ''' <summary>
    ''' Copies CD and NM of the row with this CCD for company mintKaisya into mudtKMF(0). The result
    ''' only says whether the query ran: when no row matches, it still returns True and mudtKMF(0)
    ''' is left unchanged.
    ''' </summary>
    Public Function fncGetByCCD(ByVal lngCCD As Long) As Boolean
        Dim strSQL As String = ""

        fncGetByCCD = False

        strSQL += " SELECT NVL(CD, 0), NVL(NM, ' ') "
        strSQL += " FROM KMF "
        strSQL += " WHERE "
        strSQL += "       KAISYA = " & mintKaisya.ToString
        strSQL += "   AND CCD     = " & lngCCD.ToString

        fncGetByCCD = fncSQL_Read_Exec(strSQL)

        If fncGetByCCD = True Then
            With drdMate
                If .Read = True Then
                    mudtKMF(0).mlngCD = .Item(0)
                    mudtKMF(0).mstrNM = .Item(1)
                End If
            End With
        End If
        If drdMate IsNot Nothing Then drdMate.Close()

    End Function

    ''' <summary>
    ''' Same lookup as fncGetByCCD, also copying DELDATE, NBRITU and MEMO, with every column read by
    ''' alias. It likewise returns True even when no row matches.
    ''' </summary>
    Public Function fncGetByCCD_Deldate(ByVal lngCCD As Long) As Boolean

        Dim strSQL As String = ""

        fncGetByCCD_Deldate = False

        strSQL += " SELECT NVL(CD, 0) AS CD , NVL(NM, ' ') AS NM ,NVL(DELDATE, 0) AS DELDATE, NVL(NBRITU, 0) As NBRITU  "
        strSQL += " ,NVL(MEMO, ' ') As MEMO  "
        strSQL += " FROM KMF "
        strSQL += " WHERE "
        strSQL += "       KAISYA = " & mintKaisya.ToString
        strSQL += "   AND CCD     = " & lngCCD.ToString

        fncGetByCCD_Deldate = fncSQL_Read_Exec(strSQL)

        If fncGetByCCD_Deldate = True Then

            With drdMate
                If .Read = True Then
                    mudtKMF(0).mlngCD = .Item("CD")
                    mudtKMF(0).mstrNM = .Item("NM")
                    mudtKMF(0).mintDELDATE = .Item("DELDATE")
                    mudtKMF(0).mintNBRITU = .Item("NBRITU")
                    mudtKMF(0).mstrMEMO = .Item("MEMO")

                End If
            End With

        End If

        If drdMate IsNot Nothing Then drdMate.Close()

    End Function

    ''' <summary>
    ''' Calls sub顧客_Clear_All, then sets the widest filters. Start store 0 with end store 99999 is
    ''' the exact pair the count queries treat as no store filter, and 0 to 99999999 spans every
    ''' eight-digit date value.
    ''' </summary>
    Public Sub New()

        Call sub顧客_Clear_All()

        mintStartTenpo = 0
        mintEndTenpo = 99999

        mintStartDate = 0
        mintEndDate = 99999999

    End Sub

    ''' <summary>
    ''' Per TENPO, counts distinct (TENPO, CD) pairs among rows still live at mintStartDate and
    ''' joined on or before mintEndDate. Example: in store 3, CD 10 appearing twice and CD 11 once
    ''' gives MEMSUU 2.
    ''' </summary>
    Public Function fncSQL_Get_MemberCount( _
        ByRef DBTable As DataTable) As Boolean

        Dim strSQL As String = Nothing

        fncSQL_Get_MemberCount = False

        strSQL = "SELECT NVL(TENPO, 0) AS TENPO, COUNT(*) AS MEMSUU" & vbCrLf
        strSQL &= "FROM (" & vbCrLf
        'SQL文の作成
        strSQL &= "  SELECT DISTINCT NVL(TENPO, 0) AS TENPO, NVL(CD, 0) " & vbCrLf
        strSQL &= "  FROM KMF" & vbCrLf
        strSQL &= "  WHERE  KAISYA = " & mintKaisya & vbCrLf
        ' DELDATE 0 keeps the row; any other DELDATE keeps it only if it is on or after
        ' mintStartDate.
        strSQL &= "    AND (DELDATE = 0 OR DELDATE >= " & mintStartDate & ")" & vbCrLf
        ' This fragment has no vbCrLf, so the optional store filter and the closing parenthesis
        ' each start with spaces.
        strSQL &= "    AND NYUKAI <= " & mintEndDate

        ' Three cases. The default pair 0 and 99999 adds no filter, so NULL-store rows count under
        ' store 0. Equal bounds, for example 5 and 5, add TENPO = 5. Any other pair, for example 0
        ' and 500, adds an inclusive BETWEEN on the raw column, which drops NULL-store rows.
        If mintStartTenpo = 0 And mintEndTenpo = 99999 Then
            'NOP
        ElseIf mintStartTenpo = mintEndTenpo Then
            '（固定）
            strSQL &= "    AND TENPO = " & mintStartTenpo & vbCrLf
        Else
            '（選択)
            strSQL &= "    AND TENPO BETWEEN " & mintStartTenpo & " AND " & mintEndTenpo & vbCrLf
        End If

        strSQL &= " ) " & vbCrLf

        ' Groups on the inner alias TENPO, which NVL has already set to 0 for NULLs.
        strSQL &= " GROUP BY TENPO "

        DBTable.Clear()

        Try

            With mcmdMate
                '' データリーダーオープン
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader

            DBTable.Clear()
            DBTable.Load(drdMate, LoadOption.OverwriteChanges)

            fncSQL_Get_MemberCount = True

        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)

            fncSQL_Get_MemberCount = False

        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            ' データリーダーのクローズ
            drdMate.Close()
        End If

    End Function

    ''' <summary>
    ''' Per TENPO, counts rows joined between mintStartDate and mintEndDate inclusive and not
    ''' deleted by mintEndDate. With no DISTINCT, each duplicate CD row counts once more. Example:
    ''' with start 100 and end 200, a row with NYUKAI 150 counts if DELDATE is 0 or 201, but not if
    ''' it is 200.
    ''' </summary>
    Public Function fncSQL_Get_NewMember( _
        ByRef DBTable As DataTable) As Boolean

        Dim strSQL As String = Nothing

        fncSQL_Get_NewMember = False

        strSQL = "SELECT NVL(TENPO, 0) AS TENPO, COUNT(*) AS MEMSUU" & vbCrLf
        ' No vbCrLf after the parenthesis; the next fragment's leading spaces keep the tokens
        ' apart.
        strSQL &= "FROM ("
        'SQL文の作成
        strSQL &= "  SELECT NVL(TENPO, 0) TENPO, NVL(CD, 0)" & vbCrLf
        strSQL &= "  FROM KMF" & vbCrLf
        strSQL &= "  WHERE KAISYA = " & mintKaisya & vbCrLf

        ' Stricter than the member count: DELDATE must be after mintEndDate, not merely on or
        ' after the start date.
        strSQL &= "    AND (DELDATE = 0 OR DELDATE > " & mintEndDate & ")" & vbCrLf

        strSQL &= "    AND NYUKAI BETWEEN " & mintStartDate & " AND " & mintEndDate & vbCrLf

        ' The default pair adds no store filter; the other two branches follow the same rules as
        ' fncSQL_Get_MemberCount.
        If mintStartTenpo = 0 And mintEndTenpo = 99999 Then

        ElseIf mintStartTenpo = mintEndTenpo Then
            ' 店が固定の場合
            strSQL = strSQL & "    AND TENPO = " & mintStartTenpo & vbCrLf
        Else
            strSQL = strSQL & "    AND TENPO BETWEEN " & mintStartTenpo & " AND " & mintEndTenpo & vbCrLf
        End If

        strSQL &= " ) " & vbCrLf
        strSQL &= "GROUP BY TENPO"

        ' Cleared before the Try, so a failed query leaves no earlier counts in DBTable.
        DBTable.Clear()

        Try

            With mcmdMate
                '' データリーダーオープン
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            drdMate = mcmdMate.ExecuteReader

            DBTable.Clear()
            DBTable.Load(drdMate, LoadOption.OverwriteChanges)

            fncSQL_Get_NewMember = True

        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)

            fncSQL_Get_NewMember = False

        End Try

        ' Closes the reader only if one exists and is still open, whether the load succeeded or
        ' threw.
        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            ' データリーダーのクローズ
            drdMate.Close()
        End If

    End Function

End Class
