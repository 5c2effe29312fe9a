' Stand-in for ODP.NET's OracleDataReader: a DbDataReader over MariaDB's reader, so DataTable.Load takes it.
' As ODP.NET describes an Oracle result, every column allows NULL and every number is a Decimal.
Public Class OracleDataReader
    Inherits DbDataReader

    Private ReadOnly mdrdMaria As MySqlDataReader

    Friend Sub New(drdMaria As MySqlDataReader)
        mdrdMaria = drdMaria
    End Sub

    Default Public Overrides ReadOnly Property Item(intOrdinal As Integer) As Object
        Get
            Return GetValue(intOrdinal)
        End Get
    End Property
    Default Public Overrides ReadOnly Property Item(strName As String) As Object
        Get
            Return GetValue(GetOrdinal(strName))
        End Get
    End Property
    Public Overrides ReadOnly Property Depth As Integer = 0
    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return mdrdMaria.FieldCount
        End Get
    End Property
    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return mdrdMaria.HasRows
        End Get
    End Property
    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return mdrdMaria.IsClosed
        End Get
    End Property
    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return mdrdMaria.RecordsAffected
        End Get
    End Property

    Public Overrides Function Read() As Boolean
        Return mdrdMaria.Read()
    End Function
    Public Overrides Function NextResult() As Boolean
        Return mdrdMaria.NextResult()
    End Function
    Public Overrides Sub Close()
        mdrdMaria.Close()
    End Sub
    Public Overrides Function GetSchemaTable() As DataTable
        Dim dtbSchema = mdrdMaria.GetSchemaTable()
        For Each dtrColumn As DataRow In dtbSchema.Rows
            dtrColumn("AllowDBNull") = True
            If IsNumber(dtrColumn("DataType")) Then dtrColumn("DataType") = GetType(Decimal)
        Next
        Return dtbSchema
    End Function
    Public Overrides Function GetEnumerator() As IEnumerator
        ' For Each yields MariaDB's own records, so their numbers keep MariaDB's types and are not
        ' turned into Decimal as GetValue does. ODP.NET's records give the same values as its
        ' GetValue.
        Return mdrdMaria.GetEnumerator()
    End Function
    Public Overrides Function GetName(intOrdinal As Integer) As String
        Return mdrdMaria.GetName(intOrdinal)
    End Function
    Public Overrides Function GetOrdinal(strName As String) As Integer
        Return mdrdMaria.GetOrdinal(strName)
    End Function
    Public Overrides Function GetDataTypeName(intOrdinal As Integer) As String
        ' This gives MariaDB's type names, not the Oracle type names that ODP.NET gives.
        Return mdrdMaria.GetDataTypeName(intOrdinal)
    End Function
    Public Overrides Function GetFieldType(intOrdinal As Integer) As Type
        Return If(IsNumber(mdrdMaria.GetFieldType(intOrdinal)), GetType(Decimal), mdrdMaria.GetFieldType(intOrdinal))
    End Function
    ''' <summary>A number comes as a Decimal without trailing zeros (15001, not 15001.0000000000).</summary>
    Public Overrides Function GetValue(intOrdinal As Integer) As Object
        Dim objValue = mdrdMaria.GetValue(intOrdinal)
        Return If(IsNumber(objValue.GetType()), CDec(objValue) / 1.0000000000000000000000000000D, objValue)
    End Function
    Public Overrides Function GetValues(objValues As Object()) As Integer
        Dim intCount = Math.Min(objValues.Length, FieldCount)
        For intIdx = 0 To intCount - 1
            objValues(intIdx) = GetValue(intIdx)
        Next
        Return intCount
    End Function
    Public Overrides Function IsDBNull(intOrdinal As Integer) As Boolean
        Return mdrdMaria.IsDBNull(intOrdinal)
    End Function
    Public Overrides Function GetBoolean(intOrdinal As Integer) As Boolean
        Return mdrdMaria.GetBoolean(intOrdinal)
    End Function
    Public Overrides Function GetByte(intOrdinal As Integer) As Byte
        Return mdrdMaria.GetByte(intOrdinal)
    End Function
    Public Overrides Function GetBytes(intOrdinal As Integer, lngOffset As Long, bytBuffer As Byte(), intBufferOffset As Integer, intLength As Integer) As Long
        Return mdrdMaria.GetBytes(intOrdinal, lngOffset, bytBuffer, intBufferOffset, intLength)
    End Function
    Public Overrides Function GetChar(intOrdinal As Integer) As Char
        Return mdrdMaria.GetChar(intOrdinal)
    End Function
    Public Overrides Function GetChars(intOrdinal As Integer, lngOffset As Long, chrBuffer As Char(), intBufferOffset As Integer, intLength As Integer) As Long
        Return mdrdMaria.GetChars(intOrdinal, lngOffset, chrBuffer, intBufferOffset, intLength)
    End Function
    Public Overrides Function GetDateTime(intOrdinal As Integer) As Date
        Return mdrdMaria.GetDateTime(intOrdinal)
    End Function
    Public Overrides Function GetDecimal(intOrdinal As Integer) As Decimal
        Return mdrdMaria.GetDecimal(intOrdinal)
    End Function
    Public Overrides Function GetDouble(intOrdinal As Integer) As Double
        Return mdrdMaria.GetDouble(intOrdinal)
    End Function
    Public Overrides Function GetFloat(intOrdinal As Integer) As Single
        Return mdrdMaria.GetFloat(intOrdinal)
    End Function
    Public Overrides Function GetGuid(intOrdinal As Integer) As Guid
        Return mdrdMaria.GetGuid(intOrdinal)
    End Function
    Public Overrides Function GetInt16(intOrdinal As Integer) As Short
        Return mdrdMaria.GetInt16(intOrdinal)
    End Function
    Public Overrides Function GetInt32(intOrdinal As Integer) As Integer
        Return mdrdMaria.GetInt32(intOrdinal)
    End Function
    Public Overrides Function GetInt64(intOrdinal As Integer) As Long
        Return mdrdMaria.GetInt64(intOrdinal)
    End Function
    Public Overrides Function GetString(intOrdinal As Integer) As String
        Return mdrdMaria.GetString(intOrdinal)
    End Function

    Private Shared Function IsNumber(typValue As Type) As Boolean
        Return Type.GetTypeCode(typValue) >= TypeCode.SByte AndAlso Type.GetTypeCode(typValue) <= TypeCode.Decimal
    End Function

End Class
