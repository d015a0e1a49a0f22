''' <summary>
''' One connection to a SQL Server database of the accounting program. A query made while the
''' connection is closed opens it and closes it again itself.
''' </summary>
Public Class DataConnection
    Implements IDisposable

    Private ReadOnly m_Connection As SqlConnection
    Private m_Transaction As SqlTransaction

    Public Sub New(ByVal connectionString As String)
        m_Connection = New SqlConnection(connectionString)
    End Sub

    Public Sub Open()
        If m_Connection.State = ConnectionState.Closed Then m_Connection.Open()
    End Sub

    Public Sub Close()
        m_Connection.Close()
    End Sub

    Public Function GetDataTable(ByVal sql As String) As DataTable
        Return GetDataTable(sql, "Table")
    End Function

    Public Function GetDataTable(ByVal sql As String, ByVal tableName As String) As DataTable
        Dim table As New DataTable(tableName)
        NewAdapter(sql).Fill(table)
        Return table
    End Function

    ''' <summary>
    ''' The table that the query reads, with its columns' schema (keys, types, defaults); with its rows
    ''' when withRows is True, else empty, to add rows to.
    ''' </summary>
    Public Function GetTableSchema(ByVal sql As String, ByVal withRows As Boolean) As DataTable
        Dim table As New DataTable()
        Dim adapter As SqlDataAdapter = NewAdapter(sql)
        adapter.FillSchema(table, SchemaType.Source)
        If withRows Then adapter.Fill(table)
        Return table
    End Function

    Public Function ExecuteScaler(ByVal sql As String) As Object
        Dim wasClosed As Boolean = (m_Connection.State = ConnectionState.Closed)
        Using cmd As New SqlCommand(sql, m_Connection, m_Transaction)
            Open()
            Try
                Return cmd.ExecuteScalar()
            Finally
                If wasClosed Then Close()
            End Try
        End Using
    End Function

    Public Sub BeginTransaction()
        m_Transaction = m_Connection.BeginTransaction()
    End Sub

    Public Sub CommitTransaction()
        m_Transaction.Commit()
        m_Transaction = Nothing
    End Sub

    Public Sub RollbackTransaction()
        If m_Transaction IsNot Nothing Then m_Transaction.Rollback()
        m_Transaction = Nothing
    End Sub

    ''' <summary>
    ''' Inserts the table's new rows into the table that the query reads, within the open transaction.
    ''' </summary>
    Public Sub UpdateDataTable(ByVal sql As String, ByVal table As DataTable)
        Dim adapter As SqlDataAdapter = NewAdapter(sql)
        Using builder As New SqlCommandBuilder(adapter)
            adapter.InsertCommand = builder.GetInsertCommand()
            adapter.InsertCommand.Transaction = m_Transaction
            adapter.Update(table)
        End Using
    End Sub

    Private Function NewAdapter(ByVal sql As String) As SqlDataAdapter
        Return New SqlDataAdapter(New SqlCommand(sql, m_Connection, m_Transaction))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Transaction IsNot Nothing Then m_Transaction.Dispose()
        m_Connection.Dispose()
    End Sub

End Class
