' Stand-in for ODP.NET's OracleConnection: opens a MariaDB session in Oracle mode through MySqlConnector.
Public Class OracleConnection
    Implements IDisposable

    Friend mcnnMaria As MySqlConnection
    ' The session's last reader: MariaDB runs no other command while it is open, Oracle does.
    Friend mdrdOpen As MySqlDataReader

    ''' <summary>ODP.NET form: User Id=..;Password=..;Data Source=host[:port]/database</summary>
    Public Property ConnectionString As String

    Public Sub Open()
        Dim dicPart As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each strPart In ConnectionString.Split(";"c, StringSplitOptions.RemoveEmptyEntries)
            Dim intEq = strPart.IndexOf("="c)
            dicPart(strPart.Substring(0, intEq).Trim()) = strPart.Substring(intEq + 1).Trim()
        Next
        Dim mtcSource = Regex.Match(dicPart("Data Source"), "^([^:/]+)(?::(\d+))?/(\w+)$")
        ' Commands join the session's open transaction whatever their Transaction property holds, as in ODP.NET.
        Dim bldMaria As New MySqlConnectionStringBuilder With {
            .Server = mtcSource.Groups(1).Value,
            .Port = If(mtcSource.Groups(2).Success, CUInt(mtcSource.Groups(2).Value), 3306UI),
            .Database = mtcSource.Groups(3).Value,
            .UserID = dicPart("User Id"),
            .Password = dicPart("Password"),
            .IgnoreCommandTransaction = True}
        mcnnMaria = New MySqlConnection(bldMaria.ConnectionString)
        mcnnMaria.Open()
        ' Strict mode: a value that doesn't fit its column fails, as ORA-01438 / ORA-12899 do.
        Using cmd As New MySqlCommand("SET sql_mode = 'ORACLE,STRICT_ALL_TABLES'", mcnnMaria)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Close()
        mcnnMaria?.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    Public Function CreateCommand() As OracleCommand
        Return New OracleCommand With {.Connection = Me}
    End Function

    Public Function BeginTransaction() As OracleTransaction
        Return New OracleTransaction(mcnnMaria.BeginTransaction())
    End Function

End Class

' Stand-in for ODP.NET's OracleTransaction.
Public Class OracleTransaction

    Private ReadOnly mtrnMaria As MySqlTransaction

    Friend Sub New(trnMaria As MySqlTransaction)
        mtrnMaria = trnMaria
    End Sub

    Public Sub Commit()
        mtrnMaria.Commit()
    End Sub

    Public Sub Rollback()
        mtrnMaria.Rollback()
    End Sub

End Class
