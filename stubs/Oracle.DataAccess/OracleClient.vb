' Stand-in for Oracle's ODP.NET (Oracle.DataAccess.Client), which needs Oracle's unmanaged client
' and an Oracle server. Only the members that mclsVAL, its example and its tests call. The SQL is
' handed on to MariaDB in sql_mode=ORACLE through MySqlConnector; stubs/oracle_functions.sql and
' OracleCommand supply the few Oracle behaviours that MariaDB lacks.

Public Class OracleConnection
    Friend ReadOnly Inner As New MySqlConnection
    Friend OpenReader As OracleDataReader

    Public Property ConnectionString As String
        Get
            Return Inner.ConnectionString
        End Get
        Set(value As String)
            Inner.ConnectionString = value
        End Set
    End Property

    Public Sub Open()
        Inner.Open()
        ' Runs an extra statement on every open, which ODP.NET's Open does not; each later command
        ' here depends on the Oracle mode it sets.
        Using cmd As New MySqlCommand("SET SESSION sql_mode = 'ORACLE'", Inner)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function BeginTransaction() As OracleTransaction
        Return New OracleTransaction(Inner.BeginTransaction())
    End Function

    ' Oracle keeps several readers open on one connection; MariaDB allows one, so the one left
    ' open is closed before the next command runs.
    Friend Sub CloseReader()
        If OpenReader IsNot Nothing Then OpenReader.Close()
        OpenReader = Nothing
    End Sub

    Public Sub Close()
        CloseReader()
        Inner.Close()
    End Sub
End Class

Public Class OracleTransaction
    Friend ReadOnly Inner As MySqlTransaction

    Friend Sub New(transaction As MySqlTransaction)
        Inner = transaction
    End Sub

    Public Sub Commit()
        Inner.Commit()
    End Sub

    Public Sub Rollback()
        Inner.Rollback()
    End Sub
End Class

Public Class OracleCommand
    Public Property CommandText As String
    Public Property CommandType As CommandType = CommandType.Text
    Public Property Connection As OracleConnection
    Public Property Transaction As OracleTransaction

    ' Oracle takes U+3000 as white space and TO_CHAR of a number as its text.
    Private Function Prepare() As MySqlCommand
        ' The replacement covers the whole SQL text, string literals included, whereas Oracle
        ' keeps the characters inside a literal as written.
        Dim strSQL As String = CommandText.Replace(ChrW(&H3000), " ")

        ' Only a one-argument TO_CHAR whose argument has no parentheses or commas is rewritten;
        ' TO_CHAR(x, format) or TO_CHAR(f(x)) reach MariaDB unchanged, whereas Oracle evaluates
        ' them itself.
        strSQL = Regex.Replace(strSQL, "\bTO_CHAR\s*\(([^(),]*)\)", "CAST($1 AS CHAR)", RegexOptions.IgnoreCase)
        Connection.CloseReader()
        Dim cmd As New MySqlCommand(strSQL, Connection.Inner)
        cmd.CommandType = CommandType
        ' A committed transaction no longer binds the connection, as in Oracle.
        If Transaction IsNot Nothing AndAlso Transaction.Inner.Connection IsNot Nothing Then cmd.Transaction = Transaction.Inner
        Return cmd
    End Function

    Public Function ExecuteReader() As OracleDataReader
        Connection.OpenReader = New OracleDataReader(Prepare().ExecuteReader())
        Return Connection.OpenReader
    End Function

    Public Function ExecuteNonQuery() As Integer
        Using cmd As MySqlCommand = Prepare()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function
End Class

''' <summary>Passes every member on to MySqlConnector's reader, as DataTable.Load needs.</summary>
Public Class OracleDataReader
    Inherits DbDataReader

    Private ReadOnly mdrdInner As MySqlDataReader

    Friend Sub New(reader As MySqlDataReader)
        mdrdInner = reader
    End Sub

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return mdrdInner.Depth
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return mdrdInner.FieldCount
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return mdrdInner.HasRows
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return mdrdInner.IsClosed
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return mdrdInner.RecordsAffected
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return mdrdInner(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(name As String) As Object
        Get
            Return mdrdInner(name)
        End Get
    End Property

    Public Overrides Sub Close()
        mdrdInner.Close()
    End Sub

    Public Overrides Function GetSchemaTable() As DataTable
        Return mdrdInner.GetSchemaTable()
    End Function

    Public Overrides Function Read() As Boolean
        Return mdrdInner.Read()
    End Function

    Public Overrides Function NextResult() As Boolean
        Return mdrdInner.NextResult()
    End Function

    Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
        Return mdrdInner.GetBoolean(ordinal)
    End Function

    Public Overrides Function GetByte(ordinal As Integer) As Byte
        Return mdrdInner.GetByte(ordinal)
    End Function

    Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
        Return mdrdInner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetChar(ordinal As Integer) As Char
        Return mdrdInner.GetChar(ordinal)
    End Function

    Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
        Return mdrdInner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetDataTypeName(ordinal As Integer) As String
        Return mdrdInner.GetDataTypeName(ordinal)
    End Function

    Public Overrides Function GetDateTime(ordinal As Integer) As Date
        Return mdrdInner.GetDateTime(ordinal)
    End Function

    Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
        Return mdrdInner.GetDecimal(ordinal)
    End Function

    Public Overrides Function GetDouble(ordinal As Integer) As Double
        Return mdrdInner.GetDouble(ordinal)
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return mdrdInner.GetEnumerator()
    End Function

    Public Overrides Function GetFieldType(ordinal As Integer) As Type
        Return mdrdInner.GetFieldType(ordinal)
    End Function

    Public Overrides Function GetFloat(ordinal As Integer) As Single
        Return mdrdInner.GetFloat(ordinal)
    End Function

    Public Overrides Function GetGuid(ordinal As Integer) As Guid
        Return mdrdInner.GetGuid(ordinal)
    End Function

    Public Overrides Function GetInt16(ordinal As Integer) As Short
        Return mdrdInner.GetInt16(ordinal)
    End Function

    Public Overrides Function GetInt32(ordinal As Integer) As Integer
        Return mdrdInner.GetInt32(ordinal)
    End Function

    Public Overrides Function GetInt64(ordinal As Integer) As Long
        Return mdrdInner.GetInt64(ordinal)
    End Function

    Public Overrides Function GetName(ordinal As Integer) As String
        Return mdrdInner.GetName(ordinal)
    End Function

    Public Overrides Function GetOrdinal(name As String) As Integer
        Return mdrdInner.GetOrdinal(name)
    End Function

    Public Overrides Function GetString(ordinal As Integer) As String
        Return mdrdInner.GetString(ordinal)
    End Function

    Public Overrides Function GetValue(ordinal As Integer) As Object
        Return mdrdInner.GetValue(ordinal)
    End Function

    Public Overrides Function GetValues(values() As Object) As Integer
        Return mdrdInner.GetValues(values)
    End Function

    Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
        Return mdrdInner.IsDBNull(ordinal)
    End Function
End Class
