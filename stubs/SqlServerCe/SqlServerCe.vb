' Stand-in for System.Data.SqlServerCe (SQL Server Compact, a Windows-only native engine): only the
' members the program calls, handing on to SQLite through Mono.Data.Sqlite. The T-SQL forms of
' SQL Server Compact that SQLite lacks are rewritten in SqlCeCommand.Translate.
Imports System.Data
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Enum ResultSetOptions
        None = 0
        Updatable = 1
        Scrollable = 2
    End Enum

    Public Class SqlCeException
        Inherits DbException

        Public Sub New(ByVal Inner As Exception)
            MyBase.New(Inner.Message, Inner)
        End Sub
    End Class

    Public Class SqlCeConnection
        Inherits DbConnection

        Friend ReadOnly Inner As SqliteConnection
        Private _ConnectionString As String

        Public Sub New(ByVal ConnectionString As String)
            _ConnectionString = ConnectionString
            ' "\BACKUP\LivraisonDatabase.sdf" is that path on this machine.
            Dim Path As String = Regex.Match(ConnectionString, "Data Source\s*=\s*([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            ' Only Data Source is taken from the connection string, and SQLite opens that file;
            ' other keywords, such as a password, are ignored, whereas SQL Server Compact applies
            ' them.
            Inner = New SqliteConnection("Data Source=" & Path.Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return _ConnectionString
            End Get
            Set(ByVal value As String)
                _ConnectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return Inner.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Inner.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Inner.ChangeDatabase(databaseName)
        End Sub

        Public Overrides Sub Open()
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Return Inner.BeginTransaction(isolationLevel)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlCeCommand("", Me)
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class SqlCeCommand
        Inherits DbCommand

        Friend ReadOnly Inner As New SqliteCommand
        Private _Connection As SqlCeConnection
        Private _CommandText As String = ""
        Private _CommandType As CommandType = CommandType.Text

        Public Sub New()
        End Sub

        Public Sub New(ByVal CommandText As String, ByVal Connection As SqlCeConnection)
            Me.CommandText = CommandText
            Me.Connection = Connection
        End Sub

        Public Overrides Property CommandText As String
            Get
                Return _CommandText
            End Get
            Set(ByVal value As String)
                _CommandText = If(value, "")
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return _CommandType
            End Get
            Set(ByVal value As CommandType)
                _CommandType = value
            End Set
        End Property

        Public Shadows Property Connection As SqlCeConnection
            Get
                Return _Connection
            End Get
            Set(ByVal value As SqlCeConnection)
                _Connection = value
                Inner.Connection = If(value Is Nothing, Nothing, value.Inner)
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _Connection
            End Get
            Set(ByVal value As DbConnection)
                Connection = CType(value, SqlCeConnection)
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer
            Get
                Return Inner.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                Inner.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean

        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return Inner.UpdatedRowSource
            End Get
            Set(ByVal value As UpdateRowSource)
                Inner.UpdatedRowSource = value
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return Inner.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return Inner.Transaction
            End Get
            Set(ByVal value As DbTransaction)
                Inner.Transaction = CType(value, SqliteTransaction)
            End Set
        End Property

        ''' <summary>SQL Server Compact's forms that SQLite does not take, rewritten as SQLite's.</summary>
        Friend Function Translate() As String
            If _CommandType = CommandType.TableDirect Then Return "SELECT * FROM [" & _CommandText & "]"
            ' Only these two rewrites are made, so any other SQL Server Compact syntax reaches
            ' SQLite as written.
            Dim Sql As String = Regex.Replace(_CommandText, "^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ", RegexOptions.IgnoreCase)
            Return Regex.Replace(Sql, "\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        End Function

        Public Overrides Sub Cancel()
            Inner.Cancel()
        End Sub

        ''' <summary>
        ''' Prepare does nothing here, whereas SQL Server Compact's Prepare prepares the command.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return Inner.CreateParameter
        End Function

        ''' <summary>Runs the translated statement; SQLite's errors come out as SqlCeException.</summary>
        Private Function Run(Of T)(ByVal Action As Func(Of T)) As T
            Inner.CommandText = Translate()
            Try
                Return Action()
            Catch ex As SqliteException
                ' The exception carries SQLite's message rather than SQL Server Compact's own
                ' error text.
                Throw New SqlCeException(ex)
            End Try
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return Run(Function() Inner.ExecuteReader(behavior))
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return Run(Function() Inner.ExecuteNonQuery)
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return Run(Function() Inner.ExecuteScalar)
        End Function

        ''' <summary>The table named by a TableDirect command, open for inserts.</summary>
        Public Function ExecuteResultSet(ByVal Options As ResultSetOptions) As SqlCeResultSet
            ' Options is ignored, and the result set returned can only insert rows, whereas SQL
            ' Server Compact's result set can also read, scroll and update them.
            Dim Columns As DataTable
            Using Reader As DbDataReader = ExecuteReader(CommandBehavior.SchemaOnly)
                Columns = Reader.GetSchemaTable
            End Using
            Return New SqlCeResultSet(Me, Columns)
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class SqlCeUpdatableRecord
        Friend ReadOnly Names As String()
        Friend ReadOnly Values As Object()
        Friend ReadOnly Assigned As Boolean()

        Friend Sub New(ByVal Names As String())
            Me.Names = Names
            ReDim Values(Names.Length - 1)
            ReDim Assigned(Names.Length - 1)
        End Sub

        Public Function GetOrdinal(ByVal Name As String) As Integer
            Dim Index As Integer = Array.FindIndex(Names, Function(N) String.Equals(N, Name, StringComparison.OrdinalIgnoreCase))
            If Index < 0 Then Throw New IndexOutOfRangeException(Name)
            Return Index
        End Function

        Default Public Property Item(ByVal Ordinal As Integer) As Object
            Get
                Return Values(Ordinal)
            End Get
            Set(ByVal value As Object)
                Values(Ordinal) = value
                Assigned(Ordinal) = True
            End Set
        End Property
    End Class

    Public Class SqlCeResultSet
        Implements IDisposable

        Private ReadOnly _Command As SqlCeCommand
        Private ReadOnly _Names As String()

        Friend Sub New(ByVal Command As SqlCeCommand, ByVal Columns As DataTable)
            _Command = Command
            _Names = Columns.Rows.Cast(Of DataRow).Select(Function(R) CStr(R("ColumnName"))).ToArray
        End Sub

        Public Function CreateRecord() As SqlCeUpdatableRecord
            Return New SqlCeUpdatableRecord(_Names)
        End Function

        ''' <summary>Inserts the values set on the record; the others take their defaults.</summary>
        Public Sub Insert(ByVal Record As SqlCeUpdatableRecord)
            Using Cmd As New SqliteCommand(_Command.Connection.Inner)
                Dim Cols As New List(Of String)
                For i As Integer = 0 To _Names.Length - 1
                    If Record.Assigned(i) Then
                        Cols.Add("[" & _Names(i) & "]")
                        Cmd.Parameters.Add(New SqliteParameter("@p" & i, If(Record.Values(i), DBNull.Value)))
                    End If
                Next
                Cmd.CommandText = "INSERT INTO [" & _Command.CommandText & "] (" & String.Join(",", Cols) & ") VALUES (" & String.Join(",", Cmd.Parameters.Cast(Of SqliteParameter).Select(Function(P) P.ParameterName)) & ")"
                Try
                    Cmd.ExecuteNonQuery()
                Catch ex As SqliteException
                    Throw New SqlCeException(ex)
                End Try
            End Using
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SqlCeDataAdapter
        Inherits DbDataAdapter

        Public Sub New(ByVal SelectCommandText As String, ByVal Connection As SqlCeConnection)
            SelectCommand = New SqlCeCommand(SelectCommandText, Connection)
        End Sub

        Public Shadows Property SelectCommand As SqlCeCommand
            Get
                Return CType(MyBase.SelectCommand, SqlCeCommand)
            End Get
            Set(ByVal value As SqlCeCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

        ''' <summary>A row inserted takes the identity the database gave it.</summary>
        Protected Overrides Sub OnRowUpdated(ByVal value As RowUpdatedEventArgs)
            If value.StatementType = StatementType.Insert AndAlso value.Status = UpdateStatus.Continue Then
                Dim Identity As Object
                Using Cmd As New SqlCeCommand("SELECT last_insert_rowid()", SelectCommand.Connection)
                    Identity = Cmd.ExecuteScalar
                End Using
                ' The identity column is the one the table's schema marks auto-increment.
                Using Reader As DbDataReader = SelectCommand.ExecuteReader(CommandBehavior.SchemaOnly Or CommandBehavior.KeyInfo)
                    For Each Field As DataRow In Reader.GetSchemaTable.Rows
                        Dim Col As DataColumn = value.Row.Table.Columns(CStr(Field("ColumnName")))
                        If CBool(Field("IsAutoIncrement")) AndAlso Col IsNot Nothing Then
                            Dim WasReadOnly As Boolean = Col.ReadOnly
                            Col.ReadOnly = False
                            value.Row(Col) = Identity
                            Col.ReadOnly = WasReadOnly
                        End If
                    Next
                End Using
            End If
            MyBase.OnRowUpdated(value)
        End Sub
    End Class

    Public Class SqlCeCommandBuilder
        Inherits DbCommandBuilder

        Public Sub New(ByVal Adapter As SqlCeDataAdapter)
            QuotePrefix = "["
            QuoteSuffix = "]"
            DataAdapter = Adapter
        End Sub

        Public Shadows Function GetInsertCommand() As SqlCeCommand
            Return CType(MyBase.GetInsertCommand, SqlCeCommand)
        End Function

        Public Shadows Function GetUpdateCommand() As SqlCeCommand
            Return CType(MyBase.GetUpdateCommand, SqlCeCommand)
        End Function

        Public Shadows Function GetDeleteCommand() As SqlCeCommand
            Return CType(MyBase.GetDeleteCommand, SqlCeCommand)
        End Function

        Protected Overrides Sub ApplyParameterInfo(ByVal parameter As DbParameter, ByVal row As DataRow, ByVal statementType As StatementType, ByVal whereClause As Boolean)
        End Sub

        Protected Overrides Function GetParameterName(ByVal parameterOrdinal As Integer) As String
            Return "@p" & parameterOrdinal
        End Function

        Protected Overrides Function GetParameterName(ByVal parameterName As String) As String
            Return "@" & parameterName
        End Function

        Protected Overrides Function GetParameterPlaceholder(ByVal parameterOrdinal As Integer) As String
            Return "@p" & parameterOrdinal
        End Function

        ''' <summary>
        ''' No RowUpdating handler is hooked, so the adapter has insert, update and delete commands
        ''' only when they are assigned from GetInsertCommand, GetUpdateCommand and
        ''' GetDeleteCommand, whereas SQL Server Compact's builder supplies them during Update by
        ''' itself.
        ''' </summary>
        Protected Overrides Sub SetRowUpdatingHandler(ByVal adapter As DbDataAdapter)
        End Sub
    End Class
End Namespace
