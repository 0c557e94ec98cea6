' Stand-in for ADO's Recordset (COM, not to be had here): a client-side cursor over the whole
' result of a query run on PostgreSQL through Connection, with AddNew/Update inserting rows.
Namespace ADODB
    Public Class Recordset
        Private table As DataTable
        Private adapter As NpgsqlDataAdapter
        Private pos As Integer
        Private pending As DataRow

        ''' <summary>1 while open, 0 when closed.</summary>
        Public ReadOnly Property State As Integer
            Get
                Return If(table Is Nothing, 0, 1)
            End Get
        End Property

        Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection, Optional ByVal CursorType As Integer = -1, Optional ByVal LockType As Integer = -1)
            If table IsNot Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            Dim cmd As New NpgsqlCommand(Connection.ToPostgres(Source), ActiveConnection.Conn)
            adapter = New NpgsqlDataAdapter(cmd)
            Dim t As New DataTable()
            adapter.Fill(t)
            table = t
            pos = 0
            pending = Nothing
        End Sub

        Public Sub Close()
            table = Nothing
            pending = Nothing
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return pos >= table.Rows.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                Return table.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            pos += 1
        End Sub

        Public Sub MoveLast()
            pos = table.Rows.Count - 1
        End Sub

        ''' <summary>Starts a pending row; Fields read and write it until Update.</summary>
        Public Sub AddNew()
            pending = table.NewRow()
        End Sub

        ''' <summary>Inserts the pending row, which then is the current record.</summary>
        Public Sub Update()
            table.Rows.Add(pending)
            If adapter.InsertCommand Is Nothing Then adapter.InsertCommand = New NpgsqlCommandBuilder(adapter).GetInsertCommand()
            adapter.Update(New DataRow() {pending})
            pos = table.Rows.IndexOf(pending)
            pending = Nothing
        End Sub

        Public ReadOnly Property Fields(ByVal Name As String) As Field
            Get
                Dim col As DataColumn = table.Columns(Name)
                If col Is Nothing Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
                If pending IsNot Nothing Then Return New Field(pending, col)
                If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
                Return New Field(table.Rows(pos), col)
            End Get
        End Property

        ''' <summary>rs!name reads and writes Fields(name).Value.</summary>
        Default Public Property Item(ByVal Name As String) As Object
            Get
                Return Fields(Name).Value
            End Get
            Set(ByVal value As Object)
                Fields(Name).Value = value
            End Set
        End Property
    End Class

    Public Class Field
        Private ReadOnly row As DataRow
        Private ReadOnly col As DataColumn

        Friend Sub New(ByVal row As DataRow, ByVal col As DataColumn)
            Me.row = row
            Me.col = col
        End Sub

        ''' <summary>A value written takes the column's type at once, as in ADO.</summary>
        Public Property Value As Object
            Get
                Return row(col)
            End Get
            Set(ByVal v As Object)
                row(col) = If(v Is Nothing OrElse IsDBNull(v), DBNull.Value, Convert.ChangeType(v, col.DataType))
            End Set
        End Property
    End Class
End Namespace
