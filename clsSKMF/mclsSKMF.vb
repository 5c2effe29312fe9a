Option Strict Off
Option Explicit On

''' <summary>
''' The store-send customer table (SKMF). Connection, transaction and logger are handed in by the
''' caller, so its statements run inside the caller's transaction.
''' </summary>
Public Class mclsSKMF

    Public mcnnMate As OracleConnection
    Public mobjcommDB As clsCommDB.mclsCommDB
    Public mtrnOracle As OracleTransaction

    Public mintKaisya As Integer
    Public mlngCD As Long

    Private Const mstrPGMID As String = "clsSKMF"

    ''' <summary>
    ''' The UPDATE that marks the SKMF rows of (mintKaisya, mlngCD) for deletion.
    ''' </summary>
    Public Sub Sub削除対象_SQL_作成(ByRef strSQL As String)
        strSQL = " UPDATE SKMF SET "
        strSQL &= "   DELFLAG = 1 "
        strSQL &= " WHERE KAISYA = :KAISYA "
        strSQL &= "   AND CD     = :CD "
    End Sub

    ''' <summary>
    ''' The DELETE of the SKMF rows of (mintKaisya, mlngCD).
    ''' </summary>
    Public Sub Sub削除_SQL_作成(ByRef strSQL As String)
        strSQL = " DELETE FROM SKMF "
        strSQL &= " WHERE KAISYA = :KAISYA "
        strSQL &= "   AND CD     = :CD "
    End Sub

    ''' <summary>
    ''' Runs one statement inside mtrnOracle, binding mintKaisya and mlngCD to the markers it holds.
    ''' On failure the transaction is rolled back and the SQL logged.
    ''' </summary>
    Public Function FncSQL_write_Exec_No(ByVal strSQL As String) As Boolean
        Try
            Using cmd As OracleCommand = mcnnMate.CreateCommand()
                cmd.Transaction = mtrnOracle
                cmd.CommandText = strSQL
                If strSQL.Contains(":KAISYA") Then cmd.Parameters.Add(New OracleParameter("KAISYA", OracleDbType.Int32, mintKaisya, ParameterDirection.Input))
                If strSQL.Contains(":CD") Then cmd.Parameters.Add(New OracleParameter("CD", OracleDbType.Int64, mlngCD, ParameterDirection.Input))
                cmd.ExecuteNonQuery()
            End Using
            FncSQL_write_Exec_No = True

        Catch objExcept As Exception
            mtrnOracle.Rollback()
            mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, objExcept)
            FncSQL_write_Exec_No = False
        End Try
    End Function

End Class
