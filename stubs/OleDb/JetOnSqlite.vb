' Stand-in for Jet (Provider=Microsoft.Jet.OLEDB.4.0), which Mono does not have: the OleDb classes
' that OleDbHelper and DataLayer call, handing on to SQLite through Mono.Data.Sqlite. Compiled into
' the library off Windows only; on Windows the real Jet provider is used.
' What it does in Jet's place: "Data source=PATH" opens the SQLite file at PATH (a missing file is an
' error, as in Jet); #m/d/yyyy# literals become 'yyyy-MM-dd HH:mm:ss' text; a StoredProcedure runs
' the saved query of that name from the SAVED_QUERIES table, its ? markers bound by position; CDATE(x)
' turns a date string of the current culture into the same text form.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection : Implements IDisposable

        Friend Inner As SqliteConnection

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(CDateFunction))
        End Sub

        Public Sub New(ByVal connectionString As String)
            Dim builder As New Common.DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            Inner = New SqliteConnection("Data Source=" & Convert.ToString(builder("Data source")) & ";FailIfMissing=True")
        End Sub

        Public ReadOnly Property State() As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function BeginTransaction(ByVal isolationLevel As IsolationLevel) As OleDbTransaction
            Return New OleDbTransaction(Inner.BeginTransaction(isolationLevel))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbTransaction

        Friend Inner As SqliteTransaction

        Friend Sub New(ByVal transaction As SqliteTransaction)
            Inner = transaction
        End Sub

        Public Sub Commit()
            Inner.Commit()
        End Sub
    End Class

    Public Class OleDbParameter

        Public Value As Object

        ' Parameters bind by position, as in OLE DB, so the name is not kept.
        Public Sub New(ByVal name As String, ByVal value As Object)
            Me.Value = value
        End Sub
    End Class

    Public Class OleDbCommand

        Public CommandType As CommandType = CommandType.Text
        Public Transaction As OleDbTransaction
        Public ReadOnly Parameters As New List(Of OleDbParameter)
        Private _commandText As String
        Private _connection As OleDbConnection

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            _commandText = commandText
            _connection = connection
        End Sub

        Friend Function ToSqlite() As SqliteCommand
            Dim sql As String = _commandText
            If CommandType = CommandType.StoredProcedure Then
                Using lookup As New SqliteCommand("SELECT QuerySql FROM SAVED_QUERIES WHERE QueryName=?", _connection.Inner)
                    lookup.Parameters.Add(New SqliteParameter() With {.Value = _commandText})
                    sql = Convert.ToString(lookup.ExecuteScalar())
                End Using
                If sql = "" Then Throw New InvalidOperationException("No saved query named " & _commandText)
            End If
            ' Jet reads #...# date literals month first, whatever the culture.
            sql = Regex.Replace(sql, "#([^#]+)#", Function(m) "'" & _
                Date.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss") & "'")
            Dim command As New SqliteCommand(sql, _connection.Inner)
            If Not Transaction Is Nothing Then command.Transaction = Transaction.Inner
            For Each parameter As OleDbParameter In Parameters
                command.Parameters.Add(New SqliteParameter() With {.Value = parameter.Value})
            Next
            Return command
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using command As SqliteCommand = ToSqlite()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using command As SqliteCommand = ToSqlite()
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Dim command As SqliteCommand = ToSqlite()
            Return New OleDbDataReader(command, command.ExecuteReader())
        End Function
    End Class

    Public Class OleDbDataReader

        Private _command As SqliteCommand
        Private _reader As SqliteDataReader

        Friend Sub New(ByVal command As SqliteCommand, ByVal reader As SqliteDataReader)
            _command = command
            _reader = reader
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return _reader(name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return _reader.Read()
        End Function

        Public Sub Close()
            _reader.Close()
            _command.Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter

        Private _command As OleDbCommand

        Public Sub New(ByVal command As OleDbCommand)
            _command = command
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Using command As SqliteCommand = _command.ToSqlite()
                Return New SqliteDataAdapter(command).Fill(dataSet)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' Jet's CDate: reads its argument as a date in the current culture.
    ''' </summary>
    <SqliteFunction(Name:="CDATE", Arguments:=1, FuncType:=FunctionType.Scalar)> _
    Friend Class CDateFunction : Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return Convert.ToDateTime(args(0)).ToString("yyyy-MM-dd HH:mm:ss")
        End Function
    End Class

End Namespace
