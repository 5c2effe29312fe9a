''' <summary>Jobs 8-14: delivery tables, online members, ranks, receivables, balance flash, SKMF.</summary>
Public Class SalesTests
    Inherits KmfTest

    ''' <summary>
    ''' Adds stores 1 and 2 to TENPO, and customers 100 and 200 with different CHIKU, ZIPCD and RANK
    ''' values, so each attribute column can be told apart.
    ''' </summary>
    Private Sub AddStoresAndCustomers()
        Exec("INSERT INTO TENPO (KAISYA, CD) VALUES (1, 1)")
        Exec("INSERT INTO TENPO (KAISYA, CD) VALUES (1, 2)")
        Register(100, 100, Sub()
                               kmf.mudtKMF(0).mintCHIKU = 5
                               kmf.mudtKMF(0).mstrZIPCD = "123-456"
                               kmf.mudtKMF(0).mintRANK = 2
                           End Sub)
        Register(200, 200, Sub()
                               kmf.mudtKMF(0).mintCHIKU = 6
                               kmf.mudtKMF(0).mstrZIPCD = "654-321"
                               kmf.mudtKMF(0).mintRANK = 3
                           End Sub)
    End Sub

    <Fact>
    Public Sub Job8_DeliveryTables()
        AddStoresAndCustomers()

        ' With the first flag, each store from 1 to 2 is paired with each customer: stores 1, 1,
        ' 2, 2 against customers 100, 200, 100, 200.
        Dim dtb = Load(Function(t) kmf.FncKMF_DataTable_Get(t, True, False, 1, 2))
        Assert.Equal({1D, 1D, 2D, 2D}, Column(dtb, "TENPO"))
        Assert.Equal({100D, 200D, 100D, 200D}, Column(dtb, "KMF"))
        ' With only the second flag, each customer appears once under TENPO 99999.
        dtb = Load(Function(t) kmf.FncKMF_DataTable_Get(t, False, True, 1, 2))
        Assert.Equal({99999D, 99999D}, Column(dtb, "TENPO").Select(Function(o) CDec(o)))
        Assert.Equal({100D, 200D}, Column(dtb, "KMF"))
        ' With both flags, the store rows come first, then the 99999 rows.
        dtb = Load(Function(t) kmf.FncKMF_DataTable_Get(t, True, True, 1, 1))
        Assert.Equal({1D, 1D, 99999D, 99999D}, Column(dtb, "TENPO"))

        ' Type 1 gives only the TENPO and KYAKU columns, with the same layout of store rows
        ' followed by 99999 rows.
        dtb = Load(Function(t) kmf.FncKMF_DataTable_Get_A(t, 1, True, True, 2, 2, 0, 999))
        Assert.Equal({"TENPO", "KYAKU"}, dtb.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({2D, 2D, 99999D, 99999D}, Column(dtb, "TENPO"))
        Assert.Equal({100D, 200D, 100D, 200D}, Column(dtb, "KYAKU"))
    End Sub

    <Fact>
    Public Sub DeliveryTables_TypeAddsAttributeColumn()
        AddStoresAndCustomers()

        ' Type 2 adds CHIKU, which is 5 and 6 for customers 100 and 200.
        Dim dtb = Load(Function(t) kmf.FncKMF_DataTable_Get_A(t, 2, True, False, 1, 1, 0, 999))
        Assert.Equal({5D, 6D}, Column(dtb, "CHIKU"))
        Assert.Equal({100D, 200D}, Column(dtb, "KYAKU"))
        ' Type 3 adds ZIPCD with the hyphen dropped, so "654-321" becomes 654321. The customer
        ' range 200 to 200 keeps only customer 200.
        dtb = Load(Function(t) kmf.FncKMF_DataTable_Get_A(t, 3, True, True, 1, 1, 200, 200))
        Assert.Equal({1D, 99999D}, Column(dtb, "TENPO"))
        Assert.Equal({654321D, 654321D}, Column(dtb, "ZIPCD"))
        ' Type 4 adds RANK, which is 2 and 3.
        dtb = Load(Function(t) kmf.FncKMF_DataTable_Get_A(t, 4, False, True, 1, 1, 0, 999))
        Assert.Equal({2D, 3D}, Column(dtb, "RANK"))
        Assert.Equal({100D, 200D}, Column(dtb, "KYAKU"))
    End Sub

    <Fact>
    Public Sub Numbers_ReadAsDecimalsWithoutTrailingZeros()
        AddStoresAndCustomers()
        Exec("INSERT INTO URTZM (KAISYA, CCD, S_DATE, KUBN, BGYO, URKEI, DELDATE) VALUES (1, 100, 20250101, 1, 0, 150, 0)")

        Dim dtb = Load(Function(t) kmf.FncKMF_DataTable_Get_A(t, 3, False, True, 1, 1, 100, 100))
        ' Both number columns come back as Decimal.
        Assert.Equal({GetType(Decimal), GetType(Decimal)}, {dtb.Columns("TENPO").DataType, dtb.Columns("ZIPCD").DataType})
        ' The text has no trailing zeros: "99999" and "123456".
        Assert.Equal("99999 123456", CStr(dtb.Rows(0)("TENPO")) & " " & CStr(dtb.Rows(0)("ZIPCD")))
        Dim objURKEI = Load(Function(t) kmf.Fnc顧客ランク２_URTZM_Get(t, 20250101, 20251231, 0, 999)).Rows(0)("URKEI")
        Assert.IsType(Of Decimal)(objURKEI)
        ' URKEI 150 likewise prints as "150".
        Assert.Equal("150", objURKEI.ToString())
    End Sub

    <Fact>
    Public Sub Job9_OnlineMemberMemoAndSiteFlags()
        Register(1, 1)
        ' An FNAME holding only full-width and half-width spaces does not make CD 2 appear in the
        ' member list below.
        Register(2, 2, Sub() kmf.mudtKMF(0).mstrFNAME = "　 　")
        Register(3, 3, Sub()
                           kmf.mudtKMF(0).mstrFNAME = "退会"
                           kmf.mudtKMF(0).mintDELDATE = 20250101
                       End Sub)
        kmf.mintTMNTNO = 8
        kmf.mstrPGMIDA = "AD01"

        ' The text goes to FNAME. With the third argument True, SITE1 to SITE3 take 1, 0 and 1,
        ' and TANTO and PGMID come from mintTMNTNO and mstrPGMIDA.
        Assert.True(kmf.FncAD会員自動_Update(1, "会員", True, 1, 0, 1))
        Dim dtb = Load(Function(t) kmf.FncＡＤ顧客_取得(t))
        ' Only CD 1 is listed: CD 2's FNAME is blank and CD 3 is deleted.
        Assert.Equal({1D}, Column(dtb, "CD"))
        Assert.Equal({"会員"}, Column(dtb, "MEMO"))
        Assert.Equal({1D, 0D, 1D, 8D}, Table("SELECT SITE1, SITE2, SITE3, TANTO FROM KMF WHERE CD = 1").Rows(0).ItemArray)
        Assert.Equal("AD01", CStr(Value("SELECT PGMID FROM KMF WHERE CD = 1")))

        ' An empty text leaves FNAME as NULL.
        Assert.True(kmf.FncAD会員自動_Update(1, "", False, 0, 0, 0))
        Assert.Equal(DBNull.Value, Value("SELECT FNAME FROM KMF WHERE CD = 1"))
        ' With the third argument False, the SITE flags are left as they were, even though 0, 0
        ' and 0 are passed.
        Assert.Equal({1D, 0D, 1D}, Table("SELECT SITE1, SITE2, SITE3 FROM KMF WHERE CD = 1").Rows(0).ItemArray)
        Assert.Empty(Load(Function(t) kmf.FncＡＤ顧客_取得(t)).Rows)
    End Sub

    <Fact>
    Public Sub OnlineMember_EachTypeReturnsItsComparison()
        Register(1, 1, Sub()
                           kmf.mudtKMF(0).mstrKANA = "ﾔﾏﾀﾞ　ﾀﾛｳ"
                           kmf.mudtKMF(0).mstrTEL = "03"
                           kmf.mudtKMF(0).mintTYMD = 19800101
                       End Sub)
        Register(2, 2, Sub()
                           kmf.mudtKMF(0).mstrKANA = "ﾔﾏﾀﾞﾀﾛｳ"
                           kmf.mudtKMF(0).mstrTEL = "04"
                           kmf.mudtKMF(0).mintTYMD = 19800101
                       End Sub)
        Register(3, 3, Sub()
                           kmf.mudtKMF(0).mstrKANA = "ｽｽﾞｷ"
                           kmf.mudtKMF(0).mstrTEL = "03"
                           kmf.mudtKMF(0).mintTYMD = 19900101
                       End Sub)

        ' Each call searches for kana "ﾔﾏﾀﾞﾀﾛｳ", TEL "03" and TYMD 19800101 under the given type
        ' and returns the CD column.
        Dim fncCDs = Function(intType As Integer) Column(Load(Function(t) kmf.FncＡＤ顧客_新規(t, "ﾔﾏﾀﾞﾀﾛｳ", "03", 19800101, intType)), "CD")
        ' Type 0 finds CD 1, whose kana differs only by a full-width space and whose TEL and TYMD
        ' match.
        Assert.Equal({1D}, fncCDs(0))
        ' Type 1 finds CD 2, which has the exact kana and TYMD but TEL "04".
        Assert.Equal({2D}, fncCDs(1))
        ' Type 2 finds CD 3, which shares only the TEL.
        Assert.Equal({3D}, fncCDs(2))
        ' A customer with the member's kana is not one to delete.
        Assert.Empty(Load(Function(t) kmf.FncＡＤ顧客_新規(t, "ﾔﾏﾀﾞﾀﾛｳ", "03", 19900101, 2)).Rows)
        ' Type 9 returns all three customers.
        Assert.Equal({1D, 2D, 3D}, fncCDs(9))
    End Sub

    <Fact>
    Public Sub Job10_RankUpdate()
        Register(1, 1, Sub()
                           kmf.mudtKMF(0).mintRANK = 1
                           kmf.mudtKMF(0).mintUDATE = 20240614
                       End Sub)
        Register(2, 2, Sub()
                           kmf.mudtKMF(0).mintRANK = 3
                           kmf.mudtKMF(0).mintUDATE = 20250615
                       End Sub)
        Register(3, 3, Sub()
                           kmf.mudtKMF(0).mintRANK = 2
                           kmf.mudtKMF(0).mintUDATE = 20240615
                       End Sub)
        Register(4, 4, Sub()
                           kmf.mudtKMF(0).mintRANK = 4
                           kmf.mudtKMF(0).mintUDATE = 20240101
                       End Sub)

        Dim dtb As New DataTable
        ' FncKMF_Rank_Get fills the table passed in and also keeps it as mDBTable.
        Assert.True(kmf.FncKMF_Rank_Get(dtb, 20250615))
        Assert.Same(kmf.mDBTable, dtb)
        ' As of 20250615, CCD 1 (last trade 20240614) is listed for rank 4, but CCD 3 (last trade
        ' 20240615) is not. CCD 2, which traded on 20250615 itself, is listed for rank 2.
        Assert.Equal({1D, 2D}, Column(dtb, "CCD"))
        ' CCD 4 already has rank 4 and is not listed.
        Assert.Equal({4L, 2L}, Column(dtb, "RANK").Select(Function(o) CLng(o)))
        For Each dtrRow As DataRow In dtb.Rows
            kmf.mlngCCd = dtrRow("CCD")
            ' Each listed rank is written to the CCD placed in mlngCCd.
            Assert.True(kmf.Fnc顧客ランク_UpDate(dtrRow("RANK")))
        Next
        ' CCDs 3 and 4 keep ranks 2 and 4.
        Assert.Equal({4D, 2D, 2D, 4D}, Column(Table("SELECT RANK FROM KMF ORDER BY CCD"), "RANK"))
    End Sub

    <Fact>
    Public Sub Job11_RankBySales()
        Register(1, 1, Sub() kmf.mudtKMF(0).mintTANTO = 5)
        Register(2, 2)
        Register(3, 3, Sub() kmf.mudtKMF(0).mintDELDATE = 20250101)
        ' Each row holds CCD, S_DATE, KUBN, BGYO and URKEI.
        For Each objRow In {({1, 20250101, 1, 0, 100}), ({1, 20250201, 11, 0, 50}), ({1, 20250201, 5, 0, 999}), ({2, 20250201, 1, 1, 70}), ({2, 20240101, 1, 0, 70})}
            Exec("INSERT INTO URTZM (KAISYA, CCD, S_DATE, KUBN, BGYO, URKEI, DELDATE) VALUES (1, :P0, :P1, :P2, :P3, :P4, 0)", objRow(0), objRow(1), objRow(2), objRow(3), objRow(4))
        Next

        ' CCD 3 is deleted and left out.
        Assert.Equal({1D, 2D}, Column(Load(Function(t) kmf.Fnc顧客ランク２_ALLKMF_Get(t, 1, 3)), "CCD"))
        Dim dtb = Load(Function(t) kmf.Fnc顧客ランク２_URTZM_Get(t, 20250101, 20251231, 1, 3))
        Assert.Equal({1D}, Column(dtb, "CCD"))
        ' 150 is 100 (KUBN 1) plus 50 (KUBN 11). The KUBN 5 sale is left out, CCD 2's BGYO 1 sale
        ' is excluded, and its 2024 sale is out of range.
        Assert.Equal({150D}, Column(dtb, "URKEI"))

        kmf.mlngCCd = 1
        Assert.True(kmf.Fnc顧客ランク２_UpDate(3, 9))
        ' RANK and TANTO take the arguments 3 and 9, overwriting TANTO 5, and PGMID is set to
        ' "SK1092".
        Assert.Equal({3D, 9D, "SK1092"}, Table("SELECT RANK, TANTO, PGMID FROM KMF WHERE CCD = 1").Rows(0).ItemArray)
    End Sub

    ' Parent 500 (closing day 20) bills child 501 (closing day 31); 600 stands alone; 700 is a red-slip customer.
    Private Sub AddBillingGroup()
        Register(500, 500, Sub()
                               kmf.mudtKMF(0).mstrNM = "親"
                               kmf.mudtKMF(0).mintSIME1 = 20
                               kmf.mudtKMF(0).mintKYAKUKUBN = 1
                               kmf.mudtKMF(0).mintTAXKUBN = 1
                               kmf.mudtKMF(0).mdecURIZAN = 1000
                               kmf.mudtKMF(0).mintULASTDATE = 20250131
                           End Sub)
        Register(501, 501, Sub()
                               kmf.mudtKMF(0).mlngUOYACD = 500
                               kmf.mudtKMF(0).mintSIME2 = 31
                               kmf.mudtKMF(0).mintKYAKUKUBN = 1
                           End Sub)
        Register(600, 600, Sub()
                               kmf.mudtKMF(0).mintSIME1 = 25
                               kmf.mudtKMF(0).mintKYAKUKUBN = 1
                           End Sub)
        Register(700, 700, Sub()
                               kmf.mudtKMF(0).mintSIME1 = 20
                               kmf.mudtKMF(0).mintKAKFLG = 1
                           End Sub)
    End Sub

    <Fact>
    Public Sub Job12_ReceivableRangesRollUpToParent()
        AddBillingGroup()

        ' 501 rolls up into its UOYACD 500, and 700 stays out.
        Dim dtb = Load(Function(t) kmf.Fnc顧客売掛範囲取得(t, 0, 999, 0, 9))
        Assert.Equal({500D, 600D}, Column(dtb, "TOKUI"))
        Assert.Equal({20D, 25D}, Column(dtb, "SIME1"))
        ' 500's own SIME2 is 0, so the 31 comes from child 501.
        Assert.Equal({31D, 0D}, Column(dtb, "SIME2"))
        ' A range that covers only the child still reports the parent as TOKUI.
        Assert.Equal({500D}, Column(Load(Function(t) kmf.Fnc顧客売掛範囲取得(t, 501, 501, 0, 9)), "TOKUI"))
        Assert.Equal({500D}, Column(Load(Function(t) kmf.Fnc顧客売掛範囲取得_CCD(t, 501, 501, 0, 9)), "TOKUI"))
        Assert.Equal({500D}, Column(Load(Function(t) kmf.Fnc顧客売掛範囲取得_H0907YK(t, 0, 999, 20)), "CD"))

        dtb = Load(Function(t) kmf.Fnc顧客売掛範囲取得_H0907QF(t, 500, 500, 20))
        ' Both parent and child come back, each with the parent's name, UOYACD and TAXKUBN 1.
        Assert.Equal({500D, 501D}, Column(dtb, "TOKUI").Select(Function(o) CDec(o)).OrderBy(Function(d) d))
        Assert.Equal({"親", "親"}, Column(dtb, "NM"))
        Assert.Equal({500D, 500D}, Column(dtb, "UOYACD"))
        Assert.Equal({1D, 1D}, Column(dtb, "TAXKUBN"))
        Dim lngDenp = Column(dtb, "DENP").Select(Function(o) CLng(o)).OrderBy(Function(l) l).ToArray()
        ' The DENP values are consecutive numbers.
        Assert.Equal(lngDenp(0) + 1, lngDenp(1))
    End Sub

    <Fact>
    Public Sub Receivables_NumbersFollowTokuiOrder()
        ' The customers are registered in the order 200, 102, 101, 100, and 100 is the UOYACD of
        ' itself, 101 and 102.
        For Each lngCD In {200L, 102L, 101L, 100L}
            Register(lngCD, lngCD, Sub()
                                       kmf.mudtKMF(0).mlngUOYACD = If(lngCD = 200, 0, 100)
                                       kmf.mudtKMF(0).mintSIME1 = 20
                                   End Sub)
        Next

        Dim dtb = Load(Function(t) kmf.Fnc顧客売掛範囲取得_H0907QF(t, 0, 999, 20))
        ' Rows come back in TOKUI order, not in registration order.
        Assert.Equal({100D, 101D, 102D, 200D}, Column(dtb, "TOKUI"))
        Dim decDenp = CDec(dtb.Rows(0)("DENP"))
        ' DENP counts up by one along that order: the first row's number plus 0, 1, 2 and 3.
        Assert.Equal({decDenp, decDenp + 1, decDenp + 2, decDenp + 3}, Column(dtb, "DENP"))
    End Sub

    <Fact>
    Public Sub Receivables_ParentOnlyAndDkubn4()
        AddBillingGroup()
        ' Adds a DKUBN 4 sale for child 501.
        AddSale(1, 501, 20250120, 0, 4)

        ' With the default arguments, the child gives no rows.
        Assert.Empty(Load(Function(t) kmf.Fnc顧客売掛範囲取得_H0910QF(t, 501, 501, 20)).Rows)
        ' Passing False returns child 501 with URIZAN 1000 and ULASTDATE 20250131. These are the
        ' parent's values, since 501 has none of its own.
        Dim dtb = Load(Function(t) kmf.Fnc顧客売掛範囲取得_H0910QF(t, 501, 501, 20, False))
        Assert.Equal({501D}, Column(dtb, "TOKUI"))
        Assert.Equal({1000D}, Column(dtb, "URIZAN"))
        Assert.Equal({20250131D}, Column(dtb, "ULASTDATE"))

        Assert.Empty(Load(Function(t) kmf.Fnc顧客売掛範囲取得_CCD_URTZT(t, 0, 999, 0, 9)).Rows)
        ' Only with the last argument True does the DKUBN 4 sale bring in its parent 500.
        Assert.Equal({500D}, Column(Load(Function(t) kmf.Fnc顧客売掛範囲取得_CCD_URTZT(t, 0, 999, 0, 9, True)), "TOKUI"))
    End Sub

    <Fact>
    Public Sub Receivables_LastClosingDates()
        AddBillingGroup()
        AddSale(1, 500, 20250120, 0, 100)
        AddSale(1, 500, 20250220, 0, 100)
        AddSale(2, 500, 20250210, 0, 100)
        ' Adds a deleted sale dated 20250215.
        Exec("INSERT INTO URTZT (KAISYA, TENPO, KYAKU, S_DATE, KUBN, DKUBN, DELDATE) VALUES (1, 1, 500, 20250215, 0, 100, 20250216)")

        ' Parent 500's ZENDATE is 20250120. The 20250220 sale is not taken, the 20250210 sale is
        ' in store 2 and the 20250215 sale is deleted. 501 has no sales and gets 0.
        Dim dtb = Load(Function(t) kmf.Fnc顧客売掛範囲取得_H0941QF(t, 0, 999, 20, 20250220, 0, 1))
        Assert.Equal({500D, 501D}, Column(dtb, "TOKUI"))
        Assert.Equal({500D, 500D}, Column(dtb, "UOYACD"))
        Assert.Equal({20250120D, 0D}, Column(dtb, "ZENDATE"))

        kmf.mlngCd = 500
        ' The lookup uses the CD in mlngCd, counts sales from any store, and includes the given
        ' date itself.
        Assert.Equal(20250220, kmf.Fnc直近売掛締日取得(20250220))
        ' On 20250219 the deleted 20250215 sale is skipped, which leaves 20250210 from store 2.
        Assert.Equal(20250210, kmf.Fnc直近売掛締日取得(20250219))
        ' No sale falls on or before 20250101, so the result is 0.
        Assert.Equal(0, kmf.Fnc直近売掛締日取得(20250101))
    End Sub

    Private Sub AddBalances()
        ' CD 500 with CCD 510 holds 100. Child 501 under parent 500 holds 50. Child 601 holds 30
        ' under parent 600, which has no row of its own.
        Register(500, 510, Sub() kmf.mudtKMF(0).mdecURIZAN = 100)
        Register(501, 501, Sub()
                               kmf.mudtKMF(0).mlngUOYACD = 500
                               kmf.mudtKMF(0).mdecURIZAN = 50
                           End Sub)
        Register(601, 601, Sub()
                               kmf.mudtKMF(0).mlngUOYACD = 600
                               kmf.mudtKMF(0).mdecURIZAN = 30
                           End Sub)
    End Sub

    <Fact>
    Public Sub Job13_BalanceFlash()
        AddBalances()
        Dim dtb = Load(Function(t) kmf.Fnc売掛残速報用_Get(t, 0, 999))
        ' There is one row per parent: 500 sums 100 + 50 = 150, and 600 has only the child's 30.
        Assert.Equal({500D, 600D}, Column(dtb, "KYAKU"))
        ' CCD is 510 for parent 500 and 0 for parent 600, which has no row of its own.
        Assert.Equal({510D, 0D}, Column(dtb, "CCD"))
        Assert.Equal({150D, 30D}, Column(dtb, "URIZAN"))

        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()
        ' The update writes inside the caller's transaction, hence the BeginTransaction and Commit
        ' around it.
        Assert.True(kmf.Fnc売掛残速報_UpDate(500, 510, 150D))
        kmf.mtrnOracle.Commit()
        ' The total 150 goes to the CCD 510 row, and child 501 is set to 0. 601 is untouched.
        Assert.Equal({150D, 0D, 30D}, Column(Table("SELECT URIZAN FROM KMF ORDER BY CD"), "URIZAN"))
        ' A copy of CCD 510 with URIZAN 150 and DELFLAG 0 goes to SKMF.
        Assert.Equal({510D, 150D, 0D}, Table("SELECT CCD, URIZAN, DELFLAG FROM SKMF").Rows(0).ItemArray)

        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()
        ' The array form pairs the arrays element by element: 500 with 501 and 7.25, and 600 with
        ' 601 and 8.
        Assert.True(kmf.Fnc売掛残速報_UpDate({500L, 600L}, {501L, 601L}, {7.25D, 8D}))
        kmf.mtrnOracle.Commit()
        ' Under parent 500, the 510 row is now 0 and 501 holds 7.25. 601 holds 8.
        Assert.Equal({0D, 7.25D, 8D}, Column(Table("SELECT URIZAN FROM KMF ORDER BY CD"), "URIZAN"))
        ' SKMF keeps the earlier 150 for 510 beside the new copies for 501 and 601.
        Assert.Equal({7.25D, 150D, 8D}, Column(Table("SELECT URIZAN FROM SKMF WHERE DELFLAG = 0 ORDER BY CCD"), "URIZAN"))

        ' KAURKAN lists CD 500 under store 3 and TNMTNO 2, which are the arguments of the call
        ' below.
        Exec("INSERT INTO KAURKAN (KAISYA, TENPO, TNMTNO, CD) VALUES (1, 3, 2, 500)")
        Exec("UPDATE KMF SET ULASTDATE = 20250131")
        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()
        Assert.True(kmf.UpdateUrizanSetULastDate(3, 2))
        kmf.mtrnOracle.Commit()
        ' Only the CD 500 row changes, while 501 and 601 keep 7.25 and 8.
        Assert.Equal({20250131D, 7.25D, 8D}, Column(Table("SELECT URIZAN FROM KMF ORDER BY CD"), "URIZAN"))
    End Sub

    <Fact>
    Public Sub BalanceFlash_FailureRollsCallersTransactionBack()
        AddBalances()
        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()
        ' The arrays differ in length, so the call fails and rolls back the caller's transaction.
        ' That is why the balances read on the same connection are the registered ones.
        Assert.False(kmf.Fnc売掛残速報_UpDate({500L}, {510L, 501L}, {7D}))
        Assert.Equal({100D, 50D, 30D}, Column(Table("SELECT URIZAN FROM KMF ORDER BY CD"), "URIZAN"))
    End Sub

    <Fact>
    Public Sub Job14_StoreSendCopyByCD()
        Register(100, 101)
        kmf.mlngCd = 100
        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()

        ' Mode 1 copies the row of CD 100 to SKMF inside the caller's transaction, and a second
        ' call still succeeds.
        Assert.True(kmf.Fnc送信顧客ファイル処理(1))
        Assert.True(kmf.Fnc送信顧客ファイル処理(1))
        Assert.Equal({100D, 101D, "顧客101", 0D}, Table("SELECT CD, CCD, NM, DELFLAG FROM SKMF").Rows(0).ItemArray)
        ' Mode 3 sets DELFLAG to 1 on the copy.
        Assert.True(kmf.Fnc送信顧客ファイル処理(3))
        Assert.Equal(1D, Value("SELECT DELFLAG FROM SKMF"))
        ' Mode 2 returns False.
        Assert.False(kmf.Fnc送信顧客ファイル処理(2))
        ' Mode 4 removes the copy, so SKMF is empty after Commit.
        Assert.True(kmf.Fnc送信顧客ファイル処理(4))
        kmf.mtrnOracle.Commit()
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM SKMF"))
    End Sub

    <Fact>
    Public Sub StoreSendCopy_ByCCD()
        Register(100, 101)
        Register(100, 102)
        kmf.mlngCCd = 101
        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()

        ' The _CCD form picks the row by mlngCCd, so only CCD 101 is copied, although CD 100 has
        ' two CCDs.
        Assert.True(kmf.Fnc送信顧客ファイル処理_CCD(1))
        Assert.Equal({101D, 0D}, Table("SELECT CCD, DELFLAG FROM SKMF").Rows(0).ItemArray)
        Assert.True(kmf.Fnc送信顧客ファイル処理_CCD(3))
        Assert.Equal({101D, 1D}, Table("SELECT CCD, DELFLAG FROM SKMF").Rows(0).ItemArray)
        Assert.False(kmf.Fnc送信顧客ファイル処理_CCD(2))
        Assert.True(kmf.Fnc送信顧客ファイル処理_CCD(4))
        ' The count is read on the same connection, so the removal shows before Commit.
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM SKMF"))

        kmf.mlngCCd = 102
        Assert.True(kmf.Fnc送信顧客ファイル処理_CCD(1))
        ' Fnc送信顧客_削除 removes the copies for the CCDs in the array.
        Assert.True(kmf.Fnc送信顧客_削除({102L}))
        kmf.mtrnOracle.Commit()
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM SKMF"))
    End Sub

End Class
