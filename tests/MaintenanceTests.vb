''' <summary>Jobs 15-21: trade dates, DM lists, statistics, clean-up, closing day, given SQL, failures.</summary>
Public Class MaintenanceTests
    Inherits KmfTest

    ''' <summary>
    ''' Returns UDATE, PDATE, PTIME, POINT and YUKODATE of CCD 101 in that order, which is the shape
    ''' the assertions below compare against.
    ''' </summary>
    Private Function Dates() As Object()
        Return Table("SELECT UDATE, PDATE, PTIME, POINT, YUKODATE FROM KMF WHERE CCD = 101").Rows(0).ItemArray
    End Function

    <Fact>
    Public Sub Job15_TradeDateMovesForward()
        Register(100, 101, Sub() kmf.mudtKMF(0).mintUDATE = 20250101)
        ' Fnc取引日付_Syori writes inside the caller's transaction, so one is opened here and
        ' committed after the three calls.
        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()
        ' With DKUBN 0, the trade date 20250301 is later than the stored 20250101. UDATE moves
        ' forward, and HENDATE 20250302 and KOSTIME 101500 are written.
        Assert.True(kmf.Fnc取引日付_Syori(0, 20250301, 0, 1, 100, 101, 0, 20250302, 101500))
        ' 20250201 is earlier than the UDATE now stored, so this call writes nothing, not even
        ' HENDATE 20250303.
        Assert.True(kmf.Fnc取引日付_Syori(0, 20250201, 0, 1, 100, 101, 0, 20250303, 90000))
        ' Any other DKUBN writes nothing and leaves the caller's transaction going.
        Assert.True(kmf.Fnc取引日付_Syori(5, 20250401, 0, 1, 100, 101, 0, 20250402, 111500))
        kmf.mtrnOracle.Commit()
        ' All four columns still hold the values from the first call.
        Assert.Equal({20250301D, 20250302D, 20250302D, 101500D}, Table("SELECT UDATE, HENDATE, KOSDATE, KOSTIME FROM KMF").Rows(0).ItemArray)

        ' A trade date never set (NULL) is set by the next trade.
        Exec("UPDATE KMF SET UDATE = NULL")
        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()
        ' With UDATE NULL, even the earlier date 20250201 is written.
        Assert.True(kmf.Fnc取引日付_Syori(0, 20250201, 0, 1, 100, 101, 0, 20250303, 90000))
        kmf.mtrnOracle.Commit()
        Assert.Equal(20250201D, Value("SELECT UDATE FROM KMF"))
    End Sub

    <Fact>
    Public Sub TradeDate_PointDateOnlyForLaterTime()
        Register(100, 101, Sub()
                               kmf.mudtKMF(0).mintPDATE = 20250101
                               kmf.mudtKMF(0).mintPTIME = 120000
                               kmf.mudtKMF(0).mintPOINT = 10
                           End Sub)
        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()
        ' With DKUBN 28, time 110000 comes before the stored PTIME 120000 on the same day. PDATE,
        ' PTIME, POINT and YUKODATE all stay as they were, and UDATE stays 0 throughout.
        Assert.True(kmf.Fnc取引日付_Syori(28, 20250101, 110000, 1, 100, 101, 99, 20250101, 110000, 20990101))
        Assert.Equal({0D, 20250101D, 120000D, 10D, 0D}, Dates())
        ' 130000 is later on the same day, so PTIME becomes 130000 and POINT becomes 20. The
        ' expiry argument is omitted, so YUKODATE stays 0.
        Assert.True(kmf.Fnc取引日付_Syori(28, 20250101, 130000, 1, 100, 101, 20, 20250101, 130000))
        Assert.Equal({0D, 20250101D, 130000D, 20D, 0D}, Dates())
        ' A later day sets PDATE 20250102, PTIME 90000 and YUKODATE 20260101. POINT stays 20 and
        ' does not take the 30 passed.
        Assert.True(kmf.Fnc取引日付_Syori(28, 20250102, 90000, 1, 100, 101, 30, 20250102, -153000, 20260101))
        Assert.Equal({0D, 20250102D, 90000D, 20D, 20260101D}, Dates())
        ' KOSTIME was passed as -153000 and is stored as 153000.
        Assert.Equal(153000D, Value("SELECT KOSTIME FROM KMF"))
        Exec("UPDATE KMF SET PDATE = NULL, PTIME = NULL")
        ' With PDATE and PTIME NULL, any trade counts as later. 20250101 at 80000 is taken with
        ' POINT 40, and YUKODATE keeps 20260101 because no new value is passed.
        Assert.True(kmf.Fnc取引日付_Syori(28, 20250101, 80000, 1, 100, 101, 40, 20250101, 80000))
        Assert.Equal({0D, 20250101D, 80000D, 40D, 20260101D}, Dates())
        kmf.mtrnOracle.Commit()
    End Sub

    Private Sub AddDistricts()
        ' The lists below take district names only from the MAIN 90 row. The MAIN 91 row for SUB 7
        ' is not used for a name.
        Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM) VALUES (1, 90, 5, '北区')")
        Exec("INSERT INTO SNAME (KAISYA, MAIN, SUB, NM) VALUES (1, 91, 7, '別表')")
        ' Each row holds CD (also used as CCD), store, CHIKU, TYMD and UDATE.
        For Each intRow In {({1, 1, 5, 19800415, 20240101}), ({2, 1, 7, 19900420, 20240301}), ({3, 1, 5, 19850515, 20250101}), ({4, 9, 5, 19800401, 20200101})}
            Register(intRow(0), intRow(0), Sub()
                                               kmf.mudtKMF(0).mintTENPO = intRow(1)
                                               kmf.mudtKMF(0).mintCHIKU = intRow(2)
                                               kmf.mudtKMF(0).mintTYMD = intRow(3)
                                               kmf.mudtKMF(0).mintUDATE = intRow(4)
                                           End Sub)
        Next
    End Sub

    <Fact>
    Public Sub Job16_DmLists()
        AddDistricts()

        ' Store 1 with birth month 4 gives customers 1 (19800415) and 2 (19900420). Customer 3 was
        ' born in May, and customer 4 is in store 9.
        Dim dtb = Load(Function(t) kmf.fncSQL_お誕生日ﾘｽﾄ(1, 1, 0, 99, 4, t))
        Dim dtrRows = dtb.Select("", "KYAKU")
        Assert.Equal({1D, 2D}, dtrRows.Select(Function(r) r("KYAKU")))
        ' Customer 2 has CHIKU 7, which is named only under MAIN 91, so its name is a single
        ' space.
        Assert.Equal({"北区", " "}, dtrRows.Select(Function(r) r("CHIKU_NM")))
        ' No sales were added, so KINGAKU is 0 for both customers.
        Assert.Equal({0, 0}, dtrRows.Select(Function(r) CInt(r("KINGAKU"))))

        ' The last trade must be on or before 20240301: customers 1 (20240101) and 2 (20240301)
        ' qualify. Customer 3 traded in 2025.
        dtb = Load(Function(t) kmf.fncSQL_休眠ﾘｽﾄ(1, 1, 0, 99, 20240301, t))
        dtrRows = dtb.Select("", "KYAKU_CD")
        Assert.Equal({1D, 2D}, dtrRows.Select(Function(r) r("KYAKU_CD")))
        Assert.Equal("北区", CStr(dtrRows(0)("CHIKU_NM")))
        ' Both store 1 customers traded after 20231231, so neither is dormant as of that date.
        Assert.Empty(Load(Function(t) kmf.fncSQL_休眠ﾘｽﾄ(1, 1, 0, 99, 20231231, t)).Rows)
    End Sub

    ' In January 2025: CD 1 (two CCDs, store 1), 5 (new, store 1), 2 (store 2, deleted in the period),
    ' 3 (store 3), 4 (deleted before the period).
    Private Sub AddMembers()
        ' Each row holds CD, CCD, store, NYUKAI, DELDATE, UDATE and TYMD.
        For Each intRow In {({1, 1, 1, 20240101, 0, 20250110, 19800101}), ({1, 2, 1, 20240101, 0, 0, 19810101}),
                            ({2, 3, 2, 20250105, 20250120, 20250110, 0}), ({3, 4, 3, 20241201, 0, 0, 0}),
                            ({4, 5, 2, 20230101, 20241231, 0, 0}), ({5, 6, 1, 20250110, 0, 0, 0})}
            Register(intRow(0), intRow(1), Sub()
                                               kmf.mudtKMF(0).mintTENPO = intRow(2)
                                               kmf.mudtKMF(0).mintNYUKAI = intRow(3)
                                               kmf.mudtKMF(0).mintDELDATE = intRow(4)
                                               kmf.mudtKMF(0).mintUDATE = intRow(5)
                                               kmf.mudtKMF(0).mintTYMD = intRow(6)
                                               kmf.mudtKMF(0).mintCHIKU = 5
                                           End Sub)
        Next
        ' The statistics read their period from StartDate and EndDate, not from arguments.
        kmf.StartDate = 20250101
        kmf.EndDate = 20250131
    End Sub

    Private Function Counts(fncLoad As Func(Of DataTable, Boolean)) As String
        ' Sorts the rows by TENPO and joins "store:count" pairs with spaces, for example "1:2
        ' 2:1".
        Return String.Join(" ", Load(fncLoad).Select("", "TENPO").Select(Function(r) r("TENPO") & ":" & r("MEMSUU")))
    End Function

    <Fact>
    Public Sub Job17_MemberStatistics()
        AddMembers()

        ' Store 1 counts CD 1 once despite its two CCDs, plus CD 5. Store 2 keeps CD 2, deleted
        ' within January, but not CD 4, deleted on 20241231.
        Assert.Equal("1:2 2:1 3:1", Counts(Function(t) kmf.fncSQL_Get_MemberCount(t)))
        ' Only CD 5 counts as new. CD 2 also joined in January but was deleted within the period.
        Assert.Equal("1:1", Counts(Function(t) kmf.fncSQL_Get_NewMember(t)))
        ' CDs 1, 2, 3 and 5 are counted. CD 4 was deleted before the period.
        Assert.Equal(4, kmf.Fnc登録顧客数(20250101, 20250131, 0, 99))
        ' No registered customer has a CD or store of 6 or more.
        Assert.Equal(0, kmf.Fnc登録顧客数(20250101, 20250131, 6, 99))
        ' Only CCDs 1 and 3 traded in January, and CD 2 (CCD 3) is deleted, which leaves CD 1.
        Assert.Equal(1, kmf.Fnc有効顧客数(20250101, 20250131, 0, 99))
        Dim dtb = Load(Function(t) kmf.Fnc店別月別顧客取得(t, 1, 2, 20250101, 20250131))
        ' CD 4, deleted before the period, stays out of the list for stores 1 and 2.
        Assert.Equal({1D, 2D, 5D}, dtb.Select("", "KYAKU").Select(Function(r) r("KYAKU")))
        Assert.Equal(19800101, kmf.fncSQL_年齢別売上報告書(1, 1, 20250101, 20250131))
        Assert.Equal(0, kmf.fncSQL_年齢別売上報告書(9, 1, 20250101, 20250131))
        ' For the first argument 9, the older query gives 0 while the _New one still gives
        ' 19800101.
        Assert.Equal(19800101, kmf.fncSQL_年齢別売上報告書_New(9, 1, 20250101, 20250131))
    End Sub

    <Fact>
    Public Sub MemberStatistics_StoreFilter()
        AddMembers()
        ' StartTenpo and EndTenpo limit the counts. Both are set here, because the next step
        ' changes only StartTenpo.
        kmf.StartTenpo = 2
        kmf.EndTenpo = 2
        Assert.Equal("2:1", Counts(Function(t) kmf.fncSQL_Get_MemberCount(t)))
        kmf.StartTenpo = 1
        ' StartTenpo 1 with EndTenpo still 2 covers stores 1 and 2.
        Assert.Equal("1:2 2:1", Counts(Function(t) kmf.fncSQL_Get_MemberCount(t)))
        kmf.StartTenpo = 2
        kmf.EndTenpo = 3
        ' The only new member is in store 1, which lies outside stores 2 to 3.
        Assert.Equal("", Counts(Function(t) kmf.fncSQL_Get_NewMember(t)))
    End Sub

    ' Candidates are CD over 10000 with all SITE flags 0; 10002 is in store 2, 10003 joined late,
    ' 10005 traded late.
    Private Sub AddDormant()
        ' Each row holds CD (also used as CCD), store, NYUKAI, UDATE and SITE1.
        For Each intRow In {({10001, 1, 20200101, 20210101, 0}), ({10002, 2, 20200101, 20210101, 0}), ({10003, 1, 20230101, 20210101, 0}),
                            ({10004, 1, 20200101, 20210101, 1}), ({9999, 1, 20200101, 20210101, 0}), ({10005, 1, 20200101, 20240101, 0})}
            Register(intRow(0), intRow(0), Sub()
                                               kmf.mudtKMF(0).mintTENPO = intRow(1)
                                               kmf.mudtKMF(0).mintNYUKAI = intRow(2)
                                               kmf.mudtKMF(0).mintUDATE = intRow(3)
                                               kmf.mudtKMF(0).mintSITE1 = intRow(4)
                                           End Sub)
        Next
        ' These set the store range and the NYUKAI and UDATE cut-offs for the clean-up. The two
        ' dates apply only when mblnNyukai or mblnUdate is set.
        kmf.mintTenpo_S = 1
        kmf.mintTenpo_E = 1
        kmf.mintNyukai = 20220101
        kmf.mintUdate = 20220101
    End Sub

    <Fact>
    Public Sub Job18_DormantCleanUp()
        AddDormant()
        ' Four sales for 10001: KUBN 1, 2 and 3 with DKUBN 0, plus one KUBN 1 sale with DKUBN 1.
        AddSale(1, 10001, 20210101, 1, 0, 5000)
        AddSale(1, 10001, 20210101, 2, 0, 1000)
        AddSale(1, 10001, 20210101, 3, 0, 700)
        AddSale(1, 10001, 20210101, 1, 1, 900)
        kmf.mblnNyukai = True
        kmf.mblnUdate = True
        kmf.mintTMNTNO = 4
        kmf.mstrPGMIDA = "SK9999"

        ' The count is 4 while the list holds one row. The CDs above 10000 with SITE1 0 are 10001,
        ' 10002, 10003 and 10005.
        Assert.Equal(4, kmf.Fnc削除顧客_件数())
        Dim dtb = Load(Function(t) kmf.Fnc削除顧客_取得(t))
        ' With both flags set only 10001 remains: 10003 joined after 20220101, and 10005 traded
        ' after it.
        Assert.Equal({10001D}, Column(dtb, "KYAKU"))
        ' URKEI 6000 is 5000 + 1000 from KUBN 1 and 2. The KUBN 3 sale and the DKUBN 1 sale are
        ' left out.
        Assert.Equal({6000D}, Column(dtb, "URKEI"))
        Assert.True(kmf.Fnc削除顧客_削除())
        ' The marked row takes today's date as DELDATE, PGMID from mstrPGMIDA and TANTO from
        ' mintTMNTNO.
        Assert.Equal({10001D, CDec(Format(Now, "yyyyMMdd")), "SK9999", 4D}, Table("SELECT CD, DELDATE, PGMID, TANTO FROM KMF WHERE DELDATE > 0").Rows(0).ItemArray)
        Assert.Equal(1L, Value("SELECT COUNT(*) FROM KMF WHERE DELDATE > 0"))
    End Sub

    <Fact>
    Public Sub DormantCleanUp_DateConditionsOnlyWhenFlagged()
        AddDormant()
        Dim dtb = Load(Function(t) kmf.Fnc削除顧客_取得(t))
        ' Without flags, store 1, CD above 10000 and SITE1 0 pick 10001, 10003 and 10005. 10002 is
        ' in store 2, 10004 has SITE1 1 and 9999 is too low.
        Assert.Equal({10001D, 10003D, 10005D}, dtb.Select("", "KYAKU").Select(Function(r) r("KYAKU")))
        Assert.Equal({0D, 0D, 0D}, Column(dtb, "URKEI"))
        kmf.mblnNyukai = True
        ' The NYUKAI cut-off drops 10003, which joined on 20230101.
        Assert.Equal({10001D, 10005D}, Load(Function(t) kmf.Fnc削除顧客_取得(t)).Select("", "KYAKU").Select(Function(r) r("KYAKU")))
        Assert.True(kmf.Fnc削除顧客_削除())
        ' The delete uses the same conditions as the list, so exactly the two listed CDs get a
        ' DELDATE.
        Assert.Equal({10001D, 10005D}, Column(Table("SELECT CD FROM KMF WHERE DELDATE > 0 ORDER BY CD"), "CD"))
    End Sub

    <Fact>
    Public Sub Job19_ClosingDaySlot()
        Register(100, 101, Sub()
                               kmf.mudtKMF(0).mintSIME1 = 10
                               kmf.mudtKMF(0).mintSIME2 = 20
                               kmf.mudtKMF(0).mintSIME3 = 20
                               kmf.mudtKMF(0).mintSIME4 = 31
                           End Sub)
        ' Searches SIME1 to SIME4 (10, 20, 20, 31) for the closing day and returns the first slot
        ' holding it, 2, although slot 3 also holds 20.
        Assert.Equal(2, kmf.Fnc締日のチェック(20))
        ' mintSime_date keeps the four days starting at index 1, with 0 at index 0.
        Assert.Equal({0, 10, 20, 20, 31}, kmf.mintSime_date)
        Assert.Equal(4, kmf.Fnc締日のチェック(31))
        ' 15 is in no slot, so the result is 0.
        Assert.Equal(0, kmf.Fnc締日のチェック(15))
    End Sub

    ''' <summary>What another session sees: only committed rows.</summary>
    Private Function CommittedCount() As Long
        ' A second connection sees only committed rows, so its count shows whether a write has
        ' been committed yet.
        Using cnnOther As New OracleConnection With {.ConnectionString = kmf.mcnnMate.ConnectionString}
            cnnOther.Open()
            Dim cmd = cnnOther.CreateCommand()
            cmd.CommandText = "SELECT COUNT(*) FROM TENPO"
            Dim drd = cmd.ExecuteReader()
            drd.Read()
            Return drd.GetInt64(0)
        End Using
    End Function

    <Fact>
    Public Sub Job20_RunGivenSql()
        ' FncSQL_write_Exec commits on its own, so the other session sees the row at once.
        Assert.True(kmf.FncSQL_write_Exec("INSERT INTO TENPO (KAISYA, CD) VALUES (1, 7)"))
        Assert.Equal(1L, CommittedCount())

        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()
        ' The _No form runs inside mtrnOracle and leaves the commit to the caller, so the
        ' committed count stays 1 until Commit.
        Assert.True(kmf.FncSQL_write_Exec_No("INSERT INTO TENPO (KAISYA, CD) VALUES (1, 8)"))
        Assert.Equal(1L, CommittedCount())
        kmf.mtrnOracle.Commit()
        Assert.Equal(2L, CommittedCount())

        ' The query result is loaded into mDBTable.
        Assert.True(kmf.fncSQL_DataTable_EXEC("SELECT CD FROM TENPO ORDER BY CD"))
        Assert.Equal({7D, 8D}, Column(kmf.mDBTable, "CD"))
    End Sub

    <Fact>
    Public Sub RunGivenSql_NextQueryLoadsIntoSameTable()
        Register(100, 101)
        ' The first query loads CCD and RANK into mDBTable, and the second loads NM into the same
        ' table.
        Assert.True(kmf.fncSQL_DataTable_EXEC("SELECT NVL(CCD,0) AS CCD, 4 AS RANK FROM KMF"))
        Assert.True(kmf.fncSQL_DataTable_EXEC("SELECT NVL(NM,' ') AS NM FROM KMF"))
        Assert.Equal({"顧客101"}, Column(kmf.mDBTable, "NM"))
    End Sub

    <Fact>
    Public Sub Job21_FailureReturnsFalseAndLogs()
        ' Console.Error is swapped for a StringWriter to capture what failures print. It is
        ' restored in Finally so later tests keep the real stream.
        Dim twOld = Console.Error
        Dim swErr As New IO.StringWriter
        Console.SetError(swErr)
        Try
            ' A failed query returns False and writes the error, which names the table, to both
            ' the log file and Console.Error.
            Assert.False(kmf.fncSQL_DataTable_EXEC("SELECT * FROM NO_TABLE_A"))
            Assert.Contains("NO_TABLE_A", LogText())
            Assert.Contains("NO_TABLE_A", swErr.ToString())

            ' With gblnAutoRun set, the failure is still logged but nothing is written to
            ' Console.Error.
            kmf.gblnAutoRun = True
            Assert.False(kmf.FncSQL_write_Exec("DELETE FROM NO_TABLE_B"))
            Assert.Contains("NO_TABLE_B", LogText())
            Assert.DoesNotContain("NO_TABLE_B", swErr.ToString())
        Finally
            Console.SetError(twOld)
        End Try

        kmf.mtrnOracle = kmf.mcnnMate.BeginTransaction()
        Assert.True(kmf.FncSQL_write_Exec_No("INSERT INTO TENPO (KAISYA, CD) VALUES (1, 9)"))
        ' A failure in the _No form rolls back the caller's transaction, so the earlier insert of
        ' store 9 is gone even on this connection.
        Assert.False(kmf.FncSQL_write_Exec_No("INSERT INTO NO_TABLE_C VALUES (1)"))
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM TENPO"))
        Assert.Contains("NO_TABLE_C", LogText())
    End Sub

    <Fact>
    Public Sub Failure_FailedLoadLeavesSessionWorking()
        Register(100, 101)
        ' After the 'ab' load, loading KMF's NM into mDBTable fails. The update that follows still
        ' runs on the same session.
        Assert.True(kmf.fncSQL_DataTable_EXEC("SELECT 'ab' AS NM FROM DUAL"))
        Assert.False(kmf.fncSQL_DataTable_EXEC("SELECT NM FROM KMF"))
        Assert.True(kmf.FncSQL_write_Exec("UPDATE KMF SET CD = 200"))
        Assert.False(kmf.fncSQL_DataTable_EXEC("SELECT NM FROM KMF"))
        ' A different column loads without error and shows the updated CD 200.
        Assert.True(kmf.fncSQL_DataTable_EXEC("SELECT CD FROM KMF"))
        Assert.Equal({200D}, Column(kmf.mDBTable, "CD"))
    End Sub

    <Fact>
    Public Sub Failure_NumberResultOnMissingTable()
        ' With no URTZT rows, the result is 0.
        Assert.Equal(0, kmf.Fnc直近売掛締日取得(20250101))
        ' Renaming URTZT away makes the query fail, and the call returns -1. The Finally block
        ' renames the table back for later tests.
        Exec("ALTER TABLE URTZT RENAME TO URTZT_OFF")
        Try
            Assert.Equal(-1, kmf.Fnc直近売掛締日取得(20250101))
        Finally
            Exec("ALTER TABLE URTZT_OFF RENAME TO URTZT")
        End Try
    End Sub

End Class
