' Stand-in for modData of the maker's IGWebAppSecure library: SQL Server access through
' System.Data.SqlClient, with the helpers the module's pages call.
Imports System.Data
Imports System.Data.SqlClient

Public Module modData
    ''' <summary>The connection string the forms without one use.</summary>
    Public ConnStr As String

    Public Enum DBType
        DBStringN
    End Enum

    ''' <summary>An N'…' literal with single quotes doubled.</summary>
    Public Function SQLQuotes(ByVal Value As Object, ByVal Type As DBType) As String
        Return "N'" & Replace(NZStr(Value), "'", "''") & "'"
    End Function

    Public Function NZStr(ByVal Value As Object, Optional ByVal DefaultValue As String = "") As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        Return CStr(Value)
    End Function

    Public Function NZInt(ByVal Value As Object, Optional ByVal DefaultValue As Integer = 0) As Integer
        If Value Is Nothing OrElse IsDBNull(Value) OrElse Not IsNumeric(Value) Then Return DefaultValue
        Return CInt(Value)
    End Function

    ''' <summary>Fills Table and returns its row count, or -1 on a SQL error.</summary>
    Public Function ExecSQLDR(ByVal SQL As String, ByVal Table As DataTable, Optional ByVal Timeout As Integer = 240, Optional ByVal ThrowOnError As Boolean = False, Optional ByVal LogAppName As String = "") As Integer
        Return ExecSQLDRCustom(SQL, Table, ConnStr, Timeout, ThrowOnError, LogAppName)
    End Function

    Public Function ExecSQLDRCustom(ByVal SQL As String, ByVal Table As DataTable, ByVal ConnectionString As String, Optional ByVal Timeout As Integer = 240, Optional ByVal ThrowOnError As Boolean = False, Optional ByVal LogAppName As String = "") As Integer
        Return Run(SQL, ConnectionString, Timeout, ThrowOnError, LogAppName, -1,
                   Function(cmd)
                       Using da As New SqlDataAdapter(cmd)
                           da.Fill(Table)
                       End Using
                       Return Table.Rows.Count
                   End Function)
    End Function

    ''' <summary>The first value of the first row, or Nothing on a SQL error.</summary>
    Public Function ExecSQLScalar(ByVal SQL As String, Optional ByVal Timeout As Integer = 240, Optional ByVal ThrowOnError As Boolean = False, Optional ByVal LogAppName As String = "") As Object
        Return ExecSQLScalarCustom(SQL, ConnStr, Timeout, ThrowOnError, LogAppName)
    End Function

    Public Function ExecSQLScalarCustom(ByVal SQL As String, ByVal ConnectionString As String, Optional ByVal Timeout As Integer = 240, Optional ByVal ThrowOnError As Boolean = False, Optional ByVal LogAppName As String = "") As Object
        Return Run(Of Object)(SQL, ConnectionString, Timeout, ThrowOnError, LogAppName, Nothing, Function(cmd) cmd.ExecuteScalar())
    End Function

    ''' <summary>The rows affected, or -1 on a SQL error.</summary>
    Public Function ExecSQLNonQuery(ByVal SQL As String, Optional ByVal Timeout As Integer = 240, Optional ByVal ThrowOnError As Boolean = False, Optional ByVal LogAppName As String = "") As Integer
        Return ExecSQLNonQueryCustom(SQL, ConnStr, Timeout, ThrowOnError, LogAppName)
    End Function

    Public Function ExecSQLNonQueryCustom(ByVal SQL As String, ByVal ConnectionString As String, Optional ByVal Timeout As Integer = 240, Optional ByVal ThrowOnError As Boolean = False, Optional ByVal LogAppName As String = "") As Integer
        Return Run(SQL, ConnectionString, Timeout, ThrowOnError, LogAppName, -1, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    ''' <summary>Runs one command on its own connection; a SQL error is logged and gives Failed.</summary>
    Private Function Run(Of T)(ByVal SQL As String, ByVal ConnectionString As String, ByVal Timeout As Integer, ByVal ThrowOnError As Boolean, ByVal LogAppName As String, ByVal Failed As T, ByVal Work As Func(Of SqlCommand, T)) As T
        Try
            Using cnn As New SqlConnection(ConnectionString), cmd As New SqlCommand(SQL, cnn)
                cmd.CommandTimeout = Timeout
                cnn.Open()
                Return Work(cmd)
            End Using
        Catch ex As SqlException When Not ThrowOnError
            modLogging.Log(IIf(Len(LogAppName) > 0, LogAppName, "modData"), ex.Message & vbCrLf & SQL, modLogging.SeverityLvl.ErrorNotify, True, True)
            Return Failed
        End Try
    End Function
End Module
