' Stand-in for ADO's Connection (COM, not to be had here): opens the program's SQLOLEDB
' connection string on PostgreSQL and runs its T-SQL there. stubs/sqlserver.sql teaches the
' database the T-SQL it can learn; the rest is rewritten here.
Namespace ADODB
    Public Enum CursorTypeEnum
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum

    Public Enum CursorLocationEnum
        adUseClient = 3
    End Enum

    Public Class Connection
        Public CursorLocation As Integer
        Public CommandTimeout As Integer
        Friend Conn As NpgsqlConnection

        ''' <summary>
        ''' Takes Data Source (the host is the part before "\"), Initial Catalog, User ID and
        ''' Password from the SQLOLEDB string.
        ''' </summary>
        Public Sub Open(ByVal ConnectionString As String)
            Dim b As New NpgsqlConnectionStringBuilder()
            For Each part As String In ConnectionString.Split(";"c)
                Dim kv() As String = part.Split(New Char() {"="c}, 2)
                If kv.Length < 2 Then Continue For
                Dim v As String = kv(1).Trim()
                Select Case kv(0).Trim().ToLowerInvariant()
                    Case "data source" : b.Host = v.Split("\"c)(0)
                    Case "initial catalog" : b.Database = v
                    Case "user id" : b.Username = v
                    Case "password" : b.Password = v
                End Select
            Next
            b.CommandTimeout = CommandTimeout
            Conn = New NpgsqlConnection(b.ConnectionString)
            Conn.Open()
        End Sub

        Public Sub Execute(ByVal CommandText As String)
            Dim sql As String = ToPostgres(CommandText)
            If sql = "" Then Return
            Using cmd As New NpgsqlCommand(sql, Conn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Rewrites what PostgreSQL cannot be taught: [name] to name, convert(varchar, to
        ''' convert(, nvarchar to varchar, ON [PRIMARY] dropped; set dateformat is a no-op ("").
        ''' </summary>
        Friend Shared Function ToPostgres(ByVal sql As String) As String
            If Regex.IsMatch(sql, "^\s*set\s+dateformat\b", RegexOptions.IgnoreCase) Then Return ""
            sql = Regex.Replace(sql, "\s+ON\s+\[PRIMARY\]", "", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\[(\w+)\]", " $1 ")
            sql = Regex.Replace(sql, "convert\(\s*varchar\s*,", "convert(", RegexOptions.IgnoreCase)
            Return Regex.Replace(sql, "\bnvarchar\b", "varchar", RegexOptions.IgnoreCase)
        End Function
    End Class
End Namespace
