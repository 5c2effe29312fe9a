' Stand-in for ODP.NET's OracleCommand, OracleParameter and OracleDbType: runs the statement on MariaDB.
Public Class OracleCommand
    Implements IDisposable

    Public Property CommandText As String
    Public Property CommandType As CommandType = CommandType.Text
    Public Property Connection As OracleConnection
    Public Property Transaction As OracleTransaction
    Public Property ArrayBindCount As Integer
    Public ReadOnly Property Parameters As New List(Of OracleParameter)

    Public Function ExecuteReader() As OracleDataReader
        Connection.mdrdOpen = MariaCommand(OracleSql.Translate(CommandText), -1).ExecuteReader()
        Return New OracleDataReader(Connection.mdrdOpen)
    End Function

    ''' <summary>With ArrayBindCount n the statement runs n times, element i of each array parameter bound on run i.</summary>
    Public Function ExecuteNonQuery() As Integer
        Dim strSql = OracleSql.Translate(CommandText)
        Dim intRows = 0
        For intIdx = If(ArrayBindCount > 0, 0, -1) To ArrayBindCount - 1
            Using cmd = MariaCommand(strSql, intIdx)
                intRows += cmd.ExecuteNonQuery()
            End Using
        Next
        Return intRows
    End Function

    Private Function MariaCommand(strSql As String, intIdx As Integer) As MySqlCommand
        Connection.mdrdOpen?.Close()
        Dim cmd As New MySqlCommand(strSql, Connection.mcnnMaria)
        For Each prm In Parameters
            Dim objValue = prm.mobjValue
            If intIdx >= 0 AndAlso TypeOf objValue Is Array Then objValue = DirectCast(objValue, Array).GetValue(intIdx)
            ' Bound as its declared type, as ODP.NET does: a Decimal bound as Int64 loses its fraction.
            If TypeOf objValue Is IConvertible AndAlso Not IsDBNull(objValue) Then objValue = Convert.ChangeType(objValue, CType(prm.mtypDb, TypeCode))
            ' Parameters bind by name here, whatever their order. ODP.NET binds by position unless
            ' BindByName is set.
            cmd.Parameters.AddWithValue("@" & prm.mstrName, objValue)
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' This does nothing in the stub, while ODP.NET's Dispose releases the command.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public Class OracleParameter

    Friend ReadOnly mstrName As String
    Friend ReadOnly mobjValue As Object
    Friend ReadOnly mtypDb As OracleDbType

    ''' <summary>
    ''' typDirection is ignored here, so an Output parameter gets no value back, unlike in ODP.NET.
    ''' </summary>
    Public Sub New(strName As String, typDb As OracleDbType, objValue As Object, typDirection As ParameterDirection)
        mstrName = strName
        mobjValue = objValue
        mtypDb = typDb
    End Sub

End Class

Public Enum OracleDbType
    Int32 = TypeCode.Int32
    Int64 = TypeCode.Int64
    [Decimal] = TypeCode.Decimal
End Enum
