''' <summary>Jobs 1-7: register, load, change, look up, renumber, erase, lists, work classes.</summary>
Public Class CustomerTests
    Inherits KmfTest

    <Fact>
    Public Sub Job1_RegisterAndLoad()
        ' Register goes through fnc顧客_新規 with CD 100 and CCD 101. The lambda sets kana, store,
        ' balance and PGMID on mudtKMF(0) before the insert, so the reads below can check that
        ' each one came back.
        Register(100, 101, Sub()
                               kmf.mudtKMF(0).mstrKANA = "ｺｷｬｸ"
                               kmf.mudtKMF(0).mintTENPO = 3
                               kmf.mudtKMF(0).mdecURIZAN = 12.5D
                               kmf.mudtKMF(0).mstrPGMID = "TEST01"
                           End Sub)
        ' SETDATE and KOSDATE are compared with mintSYSDATE as it stands after this call, so the
        ' call must come before those assertions.
        kmf.mobjcommDB.pfcGetSysdate()

        ' Only company and CD are set after the clear, so every other field checked below has to
        ' come from the database row and not from what Register left in the record.
        kmf.sub顧客_Clear_All()
        kmf.mudtKMF(0).mintKAISYA = 1
        kmf.mudtKMF(0).mlngCD = 100
        Assert.True(kmf.fnc顧客_get())
        With kmf.mudtKMF(0)
            Assert.Equal(101, .mlngCCD)
            Assert.Equal("顧客101", .mstrNM)
            Assert.Equal("ｺｷｬｸ", .mstrKANA)
            Assert.Equal(3, .mintTENPO)
            Assert.Equal(12.5D, .mdecURIZAN)
            ' TEL was never set at registration and reads back as a single space.
            Assert.Equal(" ", .mstrTEL)
            Assert.Equal(kmf.mobjcommDB.mintSYSDATE, .mintSETDATE)
            Assert.Equal(kmf.mobjcommDB.mintSYSDATE, .mintKOSDATE)
            ' A fresh registration leaves HENDATE at 0. The change in the next tests is what sets
            ' it.
            Assert.Equal(0, .mintHENDATE)
        End With
        ' PGMID is read straight from the KMF table to show that the registration wrote it.
        Assert.Equal("TEST01", CStr(Value("SELECT PGMID FROM KMF WHERE CD = 100")))

        kmf.sub顧客_Clear_All()
        kmf.mudtKMF(0).mintKAISYA = 1
        kmf.mudtKMF(0).mlngCCD = 101
        ' fnc顧客_get2 looks up by CCD and fills in the CD: CCD 101 brings back CD 100.
        Assert.True(kmf.fnc顧客_get2())
        Assert.Equal(100, kmf.mudtKMF(0).mlngCD)
        Assert.Equal("顧客101", kmf.mudtKMF(0).mstrNM)
    End Sub

    <Fact>
    Public Sub GetMiss_ReturnsFalseAndKeepsRecord()
        Register(100, 101, Sub() kmf.mudtKMF(0).mstrTEL = "")
        kmf.mudtKMF(0).mlngCD = 999
        kmf.mudtKMF(0).mstrNM = "keep"
        ' A miss on CD 999 returns False and leaves mudtKMF(0) untouched, so the "keep" name set
        ' just before survives.
        Assert.False(kmf.fnc顧客_get())
        Assert.Equal("keep", kmf.mudtKMF(0).mstrNM)

        kmf.mudtKMF(0).mlngCCD = 999
        ' The CCD lookup misses the same way. Even CD, which a hit would overwrite, stays 999.
        Assert.False(kmf.fnc顧客_get2())
        Assert.Equal("keep", kmf.mudtKMF(0).mstrNM)
        Assert.Equal(999, kmf.mudtKMF(0).mlngCD)
    End Sub

    <Fact>
    Public Sub Job2_ChangeWritesOnlyFlaggedColumns()
        Register(100, 101, Sub() kmf.mudtKMF(0).mstrTEL = "03")
        kmf.mudtKMF(0).mstrNM = "新名"
        kmf.mudtKMF(0).mstrTEL = "99"
        kmf.mudtKMF(0).mintTNMTNO = 7
        kmf.mudtKMF(0).mstrPGMID = "UPD"
        ' Only mbln有効(4) is raised. NM, TNMTNO and PGMID change, while TEL keeps its registered
        ' "03" although the record holds "99".
        kmf.mbln有効(4) = True

        Assert.True(kmf.fnc顧客_変更())
        Dim dtrRow = Table("SELECT NM, TEL, TNMTNO, PGMID, HENDATE, KOSDATE FROM KMF WHERE CCD = 101").Rows(0)
        Assert.Equal("新名", CStr(dtrRow("NM")))
        Assert.Equal("03", CStr(dtrRow("TEL")))
        Assert.Equal("7", CStr(dtrRow("TNMTNO")))
        Assert.Equal("UPD", CStr(dtrRow("PGMID")))
        ' HENDATE and KOSDATE both take the system date. They come back as Decimal from the number
        ' columns, hence the CDec.
        Assert.Equal(CDec(kmf.mobjcommDB.mintSYSDATE), dtrRow("HENDATE"))
        Assert.Equal(CDec(kmf.mobjcommDB.mintSYSDATE), dtrRow("KOSDATE"))
        ' The change also adds a line naming the CCD to today's log file, which LogText reads.
        Assert.Contains("顧客ｺｰﾄﾞ:101 を顧客マスターに変更登録しました", LogText())
    End Sub

    <Fact>
    Public Sub Change_ValueThatDoesNotFitFailsAndKeepsRow()
        Register(100, 101, Sub() kmf.mudtKMF(0).mintRANK = 2)
        kmf.mudtKMF(0).mintRANK = 12
        kmf.mbln有効(25) = True
        ' RANK 12 does not fit the column, so the change returns False.
        Assert.False(kmf.fnc顧客_変更())
        ' RANK and HENDATE keep their registered values 2 and 0, so no part of the failed change
        ' is written.
        Assert.Equal({2D, 0D}, Table("SELECT RANK, HENDATE FROM KMF").Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub Job3_LookUp()
        Register(100, 101, Sub() kmf.mudtKMF(0).mintNBRITU = 1)
        Register(100, 102, Sub() kmf.mudtKMF(0).mstrMEMO = "メモ")
        Register(200, 100, Sub()
                               kmf.mudtKMF(0).mintDELDATE = 20240101
                               kmf.mudtKMF(0).mstrADDR1 = "東京"
                           End Sub)

        ' fncKmf_Check matches CD, fncKmf_Check2 matches CCD.
        kmf.mlngCd = 200
        ' fncKmf_Check finds CD 200 even though that row carries a DELDATE, and it returns the
        ' name of its CCD 100 row.
        Assert.True(kmf.fncKmf_Check())
        Assert.Equal("顧客100", kmf.mstrKmf_Name)
        kmf.mlngCd = 101
        Assert.True(kmf.fncKmf_Check2())
        Assert.Equal("顧客101", kmf.mstrKmf_Name)
        kmf.mlngCd = 100
        ' CD 100 has CCDs 101 and 102, and the larger one, 102, lands in mlngCCd.
        Assert.True(kmf.fncKmf_Check_MAXCCD())
        Assert.Equal(102, kmf.mlngCCd)
        kmf.mlngCCd = 0
        ' With mlngCCd cleared, FncKokyaku_Last_CD also yields 102, the largest CCD among CCDs
        ' 100, 101 and 102.
        Assert.True(kmf.FncKokyaku_Last_CD())
        Assert.Equal(102, kmf.mlngCCd)

        kmf.sub顧客_Clear_All()
        ' fncGetByCCD finds CCD 100 despite its DELDATE and fills in CD 200.
        Assert.True(kmf.fncGetByCCD(100))
        Assert.Equal(200, kmf.mudtKMF(0).mlngCD)
        ' The _Deldate variant also brings DELDATE into the record.
        Assert.True(kmf.fncGetByCCD_Deldate(100))
        Assert.Equal(20240101, kmf.mudtKMF(0).mintDELDATE)
        ' CCD 102 has DELDATE 0, which overwrites the 20240101 left by the previous call. MEMO is
        ' loaded along with it.
        Assert.True(kmf.fncGetByCCD_Deldate(102))
        Assert.Equal(100, kmf.mudtKMF(0).mlngCD)
        Assert.Equal("メモ", kmf.mudtKMF(0).mstrMEMO)
        Assert.Equal(0, kmf.mudtKMF(0).mintDELDATE)

        ' FncDM顧客_get reads the live row whose CCD is mudtKMF(0).mlngCD.
        kmf.mudtKMF(0).mintKAISYA = 1
        ' mlngCD holds a CCD here: 101 selects the row with CCD 101, whose CD is 100.
        kmf.mudtKMF(0).mlngCD = 101
        Assert.True(kmf.FncDM顧客_get())
        Assert.Equal(101, kmf.mudtKMF(0).mlngCCD)
        Assert.Equal("顧客101", kmf.mudtKMF(0).mstrNM)
        ' ADDR1 was never set for this row and reads back as a single space.
        Assert.Equal(" ", kmf.mudtKMF(0).mstrADDR1)
    End Sub

    <Fact>
    Public Sub LookUp_MaxNameComparesBinary()
        ' Binary comparison ranks lowercase "sato" above "Tanaka", since "s" (0x73) sorts after
        ' "T" (0x54). A case-insensitive order would pick "Tanaka".
        Register(100, 101, Sub() kmf.mudtKMF(0).mstrNM = "sato")
        Register(100, 102, Sub() kmf.mudtKMF(0).mstrNM = "Tanaka")
        kmf.mlngCd = 100
        Assert.True(kmf.fncKmf_Check_MAXCCD())
        ' The name returned is the largest NM of CD 100. It is not the name of CCD 102, which is
        ' "Tanaka".
        Assert.Equal("sato", kmf.mstrKmf_Name)
    End Sub

    <Fact>
    Public Sub DmGet_DeletedCustomerIsAMiss()
        Register(100, 101, Sub() kmf.mudtKMF(0).mintDELDATE = 20250101)
        kmf.mudtKMF(0).mlngCD = 101
        kmf.mudtKMF(0).mstrNM = "keep"
        ' CCD 101 carries a DELDATE, so FncDM顧客_get misses and the record keeps its values.
        Assert.False(kmf.FncDM顧客_get())
        Assert.Equal("keep", kmf.mudtKMF(0).mstrNM)
    End Sub

    <Fact>
    Public Sub Job4_RenumberMovesReferencesInsideCallersTransaction()
        Register(100, 101)
        Register(150, 150, Sub()
                               kmf.mudtKMF(0).mlngOYACD = 101
                               kmf.mudtKMF(0).mlngUOYACD = 101
                           End Sub)

        ' Fnc顧客番号変更 runs inside the caller's transaction held in mtrnOracle, so rolling that
        ' transaction back must undo the whole renumbering.
        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()
        Assert.True(kmf.Fnc顧客番号変更(101, 300, 301))
        kmf.mtrnOracle.Rollback()
        ' After the rollback the original row with CD 100 and CCD 101 is still there.
        Assert.Equal(1D, Value("SELECT COUNT(*) FROM KMF WHERE CD = 100 AND CCD = 101"))

        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()
        Assert.True(kmf.Fnc顧客番号変更(101, 300, 301))
        kmf.mtrnOracle.Commit()
        Assert.Equal(1D, Value("SELECT COUNT(*) FROM KMF WHERE CD = 300 AND CCD = 301"))
        ' The row whose OYACD and UOYACD pointed at 101 now holds the new CD 300, not the new CCD
        ' 301.
        Assert.Equal(300D, Value("SELECT OYACD FROM KMF WHERE CCD = 150"))
        Assert.Equal(300D, Value("SELECT UOYACD FROM KMF WHERE CCD = 150"))
    End Sub

    <Fact>
    Public Sub Job5_EraseRow()
        Register(100, 101)
        Register(100, 102)
        kmf.mudtKMF(0).mlngCCD = 101
        ' Fnc消去処理 removes the row whose CCD is in mudtKMF(0).mlngCCD. The other row of the same CD
        ' stays.
        Assert.True(kmf.Fnc消去処理())
        Assert.Equal(102D, Value("SELECT CCD FROM KMF"))
    End Sub

    <Fact>
    Public Sub Job6_CustomerLists()
        Register(100, 100, Sub()
                               kmf.mudtKMF(0).mintNYUKAI = 20200101
                               kmf.mudtKMF(0).mintSKUBN1 = 5
                               kmf.mudtKMF(0).mintSIME1 = 20
                               kmf.mudtKMF(0).mintSITE1 = 10
                               kmf.mudtKMF(0).mintUDATE = 20250101
                               kmf.mudtKMF(0).mintPOINT = 50
                           End Sub)
        Register(100, 101, Sub()
                               kmf.mudtKMF(0).mintNYUKAI = 20210101
                               kmf.mudtKMF(0).mintUDATE = 20250101
                           End Sub)
        Register(200, 200, Sub()
                               kmf.mudtKMF(0).mlngSYOKAISYA = 100
                               kmf.mudtKMF(0).mintKAKFLG = 1
                           End Sub)
        Register(300, 300, Sub() kmf.mudtKMF(0).mintDELDATE = 20250101)
        ' fncSQL_DataTable_Index_Get lists one entry per row: CD 100 appears twice, and the
        ' deleted CD 300 is kept.
        Assert.Equal({100D, 100D, 200D, 300D}, Column(Load(Function(t) kmf.fncSQL_DataTable_Index_Get(t)), "CD"))
        Dim dtb = Load(Function(t) kmf.fncSQL_DataTable_Index_Get_1(t))
        ' The _1 variant gives one row per CD. CD 100 carries the name 顧客101 from its CCD 101 row.
        Assert.Equal({100D, 200D, 300D}, Column(dtb, "CD"))
        Assert.Equal({"顧客101", "顧客200", "顧客300"}, Column(dtb, "NM"))
        ' In this list the CD column carries 100, 101, 200 and 300, which are the CCD values of
        ' the four rows.
        Assert.Equal({100D, 101D, 200D, 300D}, Column(Load(Function(t) kmf.fncSQL_DataTable_Index_Get2(t)), "CD"))
        ' CCDs 101 to 200 match the rows of CD 100 and CD 200, and their CD values fill GKAYKU.
        Assert.Equal({100D, 200D}, Column(Load(Function(t) kmf.FncKMF_DataTable_Get_CCD(t, 101, 200)), "GKAYKU"))
        ' The range 100 to 100 returns both CCD rows of CD 100: SKUBN1 is 5 from CCD 100 and 0
        ' from CCD 101.
        Assert.Equal({5D, 0D}, Column(Load(Function(t) kmf.FncKMF_NM_SKUBN_DataTable_Get(t, 100, 100)), "SKUBN1"))
        ' CCD 300 is deleted and drops out, although it lies inside the range.
        Assert.Equal({100D, 101D, 200D}, Column(Load(Function(t) kmf.FncKMF_SKUBN_DataTable_Get(t, 100, 300)), "CCD"))
        ' CD 200 is the only row with SYOKAISYA set.
        Assert.Equal({200D}, Column(Load(Function(t) kmf.Fnc紹介者_DataTable_Get(t)), "CD"))
        Assert.Equal({20D, 0D}, Column(Load(Function(t) kmf.Fnc顧客締日_取得(t, 0, 999)), "SIME1"))
        Assert.Equal({10D, 0D}, Column(Load(Function(t) kmf.Fnc顧客締日支払予定日_取得(t, 0, 999)), "SITE1"))
        ' Only CD 100 comes back for 20251231.
        Assert.Equal({100D}, Column(Load(Function(t) kmf.FncKMF_Get_H7674DK(t, 20251231)), "KYAKU"))
    End Sub

    <Fact>
    Public Sub Job6_NyukaiMinAndMax()
        Register(100, 100, Sub() kmf.mudtKMF(0).mintNYUKAI = 20200101)
        Register(100, 101, Sub() kmf.mudtKMF(0).mintNYUKAI = 20210101)
        Register(200, 200, Sub() kmf.mudtKMF(0).mintDELDATE = 20250101)

        ' The deleted CD 200 row has NYUKAI 0. Counting it would make the minimum 0, so only live
        ' rows are used.
        Assert.Equal({20200101D}, Column(Load(Function(t) kmf.FncKMF_DataTable_NYUKAI(t, False)), "NYUKAI"))
        Assert.Equal({20210101D}, Column(Load(Function(t) kmf.FncKMF_DataTable_NYUKAI(t, True)), "NYUKAI"))
    End Sub

    <Fact>
    Public Sub Job7_ClearFlaggedWorkClassesOfLiveRows()
        For Each lngCCD In {100, 101, 102}
            Register(lngCCD, lngCCD, Sub()
                                         kmf.mudtKMF(0).mintSKUBN1 = 1
                                         kmf.mudtKMF(0).mintSKUBN2 = 2
                                         kmf.mudtKMF(0).mintSKUBN3 = 3
                                         If lngCCD = 101 Then kmf.mudtKMF(0).mintDELDATE = 20250101
                                     End Sub)
        Next
        ' Under these two flags only SKUBN1 and SKUBN3 are cleared, as the results below show.
        kmf.mbln有効(26) = True
        kmf.mbln有効(28) = True

        ' Without a table argument, this overload clears the flagged columns for CCD 100 to 101
        ' instead of listing rows.
        Assert.True(kmf.FncKMF_SKUBN_DataTable_Get(100, 101))
        Dim dtb = Table("SELECT CCD, SKUBN1, SKUBN2, SKUBN3 FROM KMF ORDER BY CCD")
        ' CCD 100 loses SKUBN1 and SKUBN3 but keeps SKUBN2.
        Assert.Equal({0D, 2D, 0D}, {dtb.Rows(0)("SKUBN1"), dtb.Rows(0)("SKUBN2"), dtb.Rows(0)("SKUBN3")})
        ' CCD 101 is in range but deleted, so it keeps all three values.
        Assert.Equal({1D, 2D, 3D}, {dtb.Rows(1)("SKUBN1"), dtb.Rows(1)("SKUBN2"), dtb.Rows(1)("SKUBN3")})
        ' CCD 102 is outside the range and keeps all three values.
        Assert.Equal({1D, 2D, 3D}, {dtb.Rows(2)("SKUBN1"), dtb.Rows(2)("SKUBN2"), dtb.Rows(2)("SKUBN3")})
    End Sub

End Class
