Imports System.Data.OleDb

''' <summary>
''' Holds one OLE DB connection and runs SQL text and saved queries over it. Init sets the connection
''' string; Open and Close the connection. A Nothing slot in a parameter array is skipped, and the
''' rest bind by position.
''' </summary>
Public Class OleDbHelper : Implements IDisposable

    ''' <summary>
    ''' The one connection every command runs over. Init must run before Open, Close,
    ''' ConnectionState, BeginTransaction or any Execute call, because each of them dereferences
    ''' this field.
    ''' </summary>
    Private _connection As OleDbConnection

    Public Sub Init(ByVal connectionString As String)
        _connection = New OleDbConnection(connectionString)
    End Sub

    Public Sub Open()
        _connection.Open()
    End Sub

    Public Sub Close()
        _connection.Close()
    End Sub

    ''' <summary>
    ''' Dispose checks for Nothing and then clears the field, so it can be called before Init or
    ''' more than once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _connection Is Nothing Then _connection.Dispose()
        _connection = Nothing
    End Sub

    Public ReadOnly Property ConnectionState() As System.Data.ConnectionState
        Get
            Return _connection.State
        End Get
    End Property

    ''' <summary>
    ''' A command joins this transaction only when it is passed to the four-argument
    ''' ExecuteNonQuery; every other overload hands CreateCommand Nothing.
    ''' </summary>
    Public Function BeginTransaction(ByVal isolationLevel As IsolationLevel) As OleDbTransaction
        Return _connection.BeginTransaction(isolationLevel)
    End Function

    ''' <summary>
    ''' The shorter overloads all fall through to the four-argument form with no transaction, and
    ''' the SQL-text ones with no parameters either.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sql As String) As Integer
        Return ExecuteNonQuery(Nothing, CommandType.Text, sql, Nothing)
    End Function

    Public Function ExecuteNonQuery(ByVal commandType As CommandType, ByVal commandText As String) As Integer
        Return ExecuteNonQuery(Nothing, commandType, commandText, Nothing)
    End Function

    Public Function ExecuteNonQuery(ByVal commandType As CommandType, ByVal commandText As String, ByVal params() As OleDbParameter) As Integer
        Return ExecuteNonQuery(Nothing, commandType, commandText, params)
    End Function

    Public Function ExecuteNonQuery(ByVal transaction As OleDbTransaction, ByVal commandType As CommandType, _
    ByVal commandText As String, ByVal params() As OleDbParameter) As Integer
        Dim command As OleDbCommand = CreateCommand(transaction, commandType, commandText, params)
        ' Assigning to the function name sets the result and still lets the parameter cleanup
        ' below run before returning.
        ExecuteNonQuery = command.ExecuteNonQuery()
        ' A parameter belongs to one command at a time, and DataLayer passes the same ones again.
        command.Parameters.Clear()
    End Function

    ''' <summary>
    ''' The connection must already be open, and the caller must close the reader that comes back;
    ''' Exists shows that pattern.
    ''' </summary>
    Public Function ExecuteReader(ByVal sql As String) As OleDbDataReader
        Return CreateCommand(Nothing, CommandType.Text, sql, Nothing).ExecuteReader()
    End Function

    ''' <summary>
    ''' The adapter fills a new DataSet with one table per result set; callers such as TestData.Rows
    ''' read Tables(0). The parameters are cleared afterwards so the same objects can be passed
    ''' again.
    ''' </summary>
    Public Function ExecuteDataSet(ByVal commandType As CommandType, ByVal commandText As String, ByVal params() As OleDbParameter) As DataSet
        Dim command As OleDbCommand = CreateCommand(Nothing, commandType, commandText, params)
        Dim result As New DataSet
        Dim adapter As New OleDbDataAdapter(command)
        adapter.Fill(result)
        command.Parameters.Clear()
        Return result
    End Function

    ''' <summary>
    ''' Returns the first column of the first row; a query with no rows gives Nothing.
    ''' </summary>
    Public Function ExecuteScalar(ByVal sql As String) As Object
        Return ExecuteScalar(CommandType.Text, sql, Nothing)
    End Function

    Public Function ExecuteScalar(ByVal commandType As CommandType, ByVal commandText As String, ByVal params() As OleDbParameter) As Object
        Dim command As OleDbCommand = CreateCommand(Nothing, commandType, commandText, params)
        ExecuteScalar = command.ExecuteScalar()
        command.Parameters.Clear()
    End Function

    ''' <summary>
    ''' True when the query returns at least one row.
    ''' </summary>
    Public Function Exists(ByVal sql As String) As Boolean
        ' Only one Read is attempted, so at most one row is fetched. The reader is then closed
        ' before the result is returned.
        Dim reader As OleDbDataReader = ExecuteReader(sql)
        Exists = reader.Read()
        reader.Close()
    End Function

    Private Function CreateCommand(ByVal transaction As OleDbTransaction, ByVal commandType As CommandType, _
    ByVal commandText As String, ByVal params() As OleDbParameter) As OleDbCommand
        ' Every command gets the shared connection, and a Nothing transaction leaves it outside
        ' any transaction. Nothing entries are skipped, so the later parameters shift forward: {a,
        ' Nothing, b} binds a to the first ? marker and b to the second.
        Dim command As New OleDbCommand(commandText, _connection)
        command.CommandType = commandType
        command.Transaction = transaction
        If Not params Is Nothing Then
            For Each param As OleDbParameter In params
                If Not param Is Nothing Then command.Parameters.Add(param)
            Next
        End If
        Return command
    End Function

End Class
