' Stand-in for the Access (Jet) OLE DB provider, for running here on SQLite.
' Each execution rewrites the command text with AccessSql.Translate and runs it as a new
' SqliteCommand on the connection, with the parameters bound by position.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbCommand
        Inherits DbCommand

        Private commandTextValue As String = ""
        Private commandTimeoutValue As Integer = 30
        Private commandTypeValue As CommandType = CommandType.Text
        Private connectionValue As OleDbConnection
        Private designTimeVisibleValue As Boolean = True
        Private updatedRowSourceValue As UpdateRowSource = UpdateRowSource.Both
        Private ReadOnly parametersValue As New OleDbParameterCollection()
        ' The SQLite command behind the last reader, disposed when the next one is made.
        Private readerCommand As SqliteCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String)
            CommandText = cmdText
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            connectionValue = connection
        End Sub

        Public Overrides Property CommandText As String
            Get
                Return commandTextValue
            End Get
            Set(ByVal value As String)
                commandTextValue = If(value, "")
            End Set
        End Property

        ''' <summary>
        ''' The timeout is stored but never handed to SQLite, so here it limits nothing, unlike the
        ''' real command, which applies it to each execution.
        ''' </summary>
        Public Overrides Property CommandTimeout As Integer
            Get
                Return commandTimeoutValue
            End Get
            Set(ByVal value As Integer)
                commandTimeoutValue = value
            End Set
        End Property

        ''' <summary>
        ''' Only CommandType.Text is run.
        ''' </summary>
        Public Overrides Property CommandType As CommandType
            Get
                Return commandTypeValue
            End Get
            Set(ByVal value As CommandType)
                commandTypeValue = value
            End Set
        End Property

        Public Shadows Property Connection As OleDbConnection
            Get
                Return connectionValue
            End Get
            Set(ByVal value As OleDbConnection)
                connectionValue = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return connectionValue
            End Get
            Set(ByVal value As DbConnection)
                connectionValue = CType(value, OleDbConnection)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return parametersValue
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return parametersValue
            End Get
        End Property

        ''' <summary>
        ''' This always reads Nothing, and setting any transaction throws, where the real command
        ''' runs inside a transaction begun on its connection.
        ''' </summary>
        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return Nothing
            End Get
            Set(ByVal value As DbTransaction)
                If value IsNot Nothing Then
                    Throw New NotSupportedException("The Jet stand-in does not support transactions.")
                End If
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean
            Get
                Return designTimeVisibleValue
            End Get
            Set(ByVal value As Boolean)
                designTimeVisibleValue = value
            End Set
        End Property

        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return updatedRowSourceValue
            End Get
            Set(ByVal value As UpdateRowSource)
                updatedRowSourceValue = value
            End Set
        End Property

        ''' <summary>
        ''' This does nothing, unlike the real command, which asks the provider to stop a running
        ''' execution.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        ''' <summary>
        ''' This does nothing, where the real command prepares the statement on the data source.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OleDbParameter()
        End Function

        ''' <summary>
        ''' Returns the number of rows changed, as SQLite counts them.
        ''' </summary>
        Public Overrides Function ExecuteNonQuery() As Integer
            Using command As SqliteCommand = CreateSqliteCommand("ExecuteNonQuery")
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using command As SqliteCommand = CreateSqliteCommand("ExecuteScalar")
                Return command.ExecuteScalar()
            End Using
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Dim command As SqliteCommand = CreateSqliteCommand("ExecuteReader")
            DisposeReaderCommand()
            readerCommand = command
            Return command.ExecuteReader(behavior)
        End Function

        ''' <summary>
        ''' Builds the SQLite command. Every ? and @name placeholder in the text becomes a ?, and the
        ''' parameters are bound to them in the order of the Parameters collection; their names are
        ''' not used, as with Jet.
        ''' </summary>
        Private Function CreateSqliteCommand(ByVal method As String) As SqliteCommand
            If connectionValue Is Nothing Then
                Throw New InvalidOperationException(method & ": Connection property has not been initialized.")
            End If
            If connectionValue.State <> ConnectionState.Open Then
                Throw New InvalidOperationException(method & " requires an open and available Connection. The connection's current state is closed.")
            End If
            If commandTypeValue <> CommandType.Text Then
                Throw New NotSupportedException("The Jet stand-in runs only CommandType.Text.")
            End If
            Dim command As New SqliteCommand(AccessSql.Translate(commandTextValue), connectionValue.SqliteConnection)
            For Each parameter As OleDbParameter In parametersValue
                command.Parameters.Add(parameter.ToSqliteParameter())
            Next
            Return command
        End Function

        Private Sub DisposeReaderCommand()
            If readerCommand IsNot Nothing Then
                readerCommand.Dispose()
                readerCommand = Nothing
            End If
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                DisposeReaderCommand()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
