' The tests share one database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a real mclsKMF whose mcnnMate is open on KMF_CONNECTION, company 1, and empty tables.
''' </summary>
Public MustInherit Class KmfTest
    Implements IDisposable

    Protected ReadOnly kmf As New mclsKMF

    Protected Sub New()
        kmf.mcnnMate.ConnectionString = If(Environment.GetEnvironmentVariable("KMF_CONNECTION"), "User Id=kmf;Password=kmf;Data Source=localhost:3306/kmf")
        kmf.mcnnMate.Open()
        kmf.mintKaisya = 1
        For Each strTable In {"KMF", "SKMF", "URTZT", "URTZM", "TENPO", "SNAME", "KAURKAN"}
            Exec("DELETE FROM " & strTable)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        kmf.mcnnMate.Close()
    End Sub

    ''' <summary>Registers customer CD/CCD of company 1 through fnc顧客_新規; subFill sets more fields of mudtKMF(0).</summary>
    Protected Sub Register(lngCD As Long, lngCCD As Long, Optional subFill As Action = Nothing)
        kmf.sub顧客_Clear_All()
        kmf.mudtKMF(0).mintKAISYA = 1
        kmf.mudtKMF(0).mlngCD = lngCD
        kmf.mudtKMF(0).mlngCCD = lngCCD
        kmf.mudtKMF(0).mstrNM = "顧客" & lngCCD
        subFill?.Invoke()
        Assert.True(kmf.fnc顧客_新規())
    End Sub

    ''' <summary>Adds a live URTZT row of company 1.</summary>
    Protected Sub AddSale(intTenpo As Integer, lngKyaku As Long, intDate As Integer, intKubn As Integer, intDkubn As Integer, Optional decData3 As Decimal = 0)
        Exec("INSERT INTO URTZT (KAISYA, TENPO, KYAKU, S_DATE, KUBN, DKUBN, DATA3, DATA10, DATA11, DELDATE) VALUES (1, :P0, :P1, :P2, :P3, :P4, :P5, 0, 0, 0)",
             intTenpo, lngKyaku, intDate, intKubn, intDkubn, decData3)
    End Sub

    ''' <summary>Runs SQL with the values bound to :P0, :P1, ...</summary>
    Protected Sub Exec(strSQL As String, ParamArray objValues() As Object)
        Using cmd = Command(strSQL, objValues)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Protected Function Table(strSQL As String, ParamArray objValues() As Object) As DataTable
        Dim dtbRows As New DataTable
        Using cmd = Command(strSQL, objValues)
            dtbRows.Load(cmd.ExecuteReader())
        End Using
        Return dtbRows
    End Function

    Protected Function Value(strSQL As String, ParamArray objValues() As Object) As Object
        Return Table(strSQL, objValues).Rows(0)(0)
    End Function

    '''<summary>Today's log file of clsCommDB, beside the test program.</summary>
    Protected Function LogText() As String
        Dim strPath = IO.Path.Combine(AppContext.BaseDirectory, "LOG", Format(Now, "yyyyMMdd") & ".log")
        Return If(IO.File.Exists(strPath), IO.File.ReadAllText(strPath), "")
    End Function

    '''<summary>Fills a new table through fncLoad, which must succeed.</summary>
    Protected Function Load(fncLoad As Func(Of DataTable, Boolean)) As DataTable
        Dim dtbRows As New DataTable
        Assert.True(fncLoad(dtbRows))
        Return dtbRows
    End Function

    Protected Function Column(dtbRows As DataTable, strName As String) As Object()
        Return dtbRows.Rows.Cast(Of DataRow)().Select(Function(dtrRow) dtrRow(strName)).ToArray()
    End Function

    Private Function Command(strSQL As String, objValues() As Object) As OracleCommand
        Dim cmd = kmf.mcnnMate.CreateCommand()
        cmd.CommandText = strSQL
        For intIdx = 0 To objValues.Length - 1
            cmd.Parameters.Add(New OracleParameter("P" & intIdx, OracleDbType.Int64, objValues(intIdx), ParameterDirection.Input))
        Next
        Return cmd
    End Function

End Class
