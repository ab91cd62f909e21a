' Stand-in for the Access (Jet) OLE DB provider, for running here on SQLite.
' The library compiles the files in stubs/Jet in place of System.Data.OleDb when it is built off
' Windows (see the library's .vbproj); a Windows build keeps the real provider. The work is
' handed to SQLite through Mono.Data.Sqlite, and the Access SQL is rewritten by AccessSql.
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbConnection
        Inherits DbConnection

        Private connectionStringValue As String = ""
        Private sqliteConnectionValue As SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            connectionStringValue = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return connectionStringValue
            End Get
            Set(ByVal value As String)
                connectionStringValue = If(value, "")
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' The Data Source of the connection string, with "\" read as the path separator. The user
        ''' and the password in the connection string are ignored.
        ''' </summary>
        Public Overrides ReadOnly Property DataSource As String
            Get
                Dim builder As New DbConnectionStringBuilder()
                builder.ConnectionString = connectionStringValue
                If Not builder.ContainsKey("Data Source") Then
                    Return ""
                End If
                Return CStr(builder("Data Source")).Replace("\"c, Path.DirectorySeparatorChar)
            End Get
        End Property

        ''' <summary>
        ''' This reports the SQLite version rather than a Jet version.
        ''' </summary>
        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return SqliteConnection.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                If sqliteConnectionValue Is Nothing Then
                    Return ConnectionState.Closed
                End If
                Return sqliteConnectionValue.State
            End Get
        End Property

        ''' <summary>
        ''' The open SQLite connection that the commands run on.
        ''' </summary>
        Friend ReadOnly Property SqliteConnection As SqliteConnection
            Get
                If State <> ConnectionState.Open Then
                    Throw New InvalidOperationException("The connection is not open.")
                End If
                Return sqliteConnectionValue
            End Get
        End Property

        Public Overrides Sub Open()
            If State = ConnectionState.Open Then
                Throw New InvalidOperationException("The connection was not closed. The connection's current state is open.")
            End If
            Dim path As String = DataSource
            ' Jet reports a missing database file; SQLite would create an empty one.
            If path = "" OrElse Not File.Exists(path) Then
                Throw New FileNotFoundException("Could not find file '" & path & "'.", path)
            End If
            AccessSql.RegisterFunctions()
            ' Only the Data Source is passed on, so Provider and every other keyword of the
            ' connection string are ignored, whereas the real class needs a Provider keyword.
            Dim builder As New DbConnectionStringBuilder()
            builder("Data Source") = path
            builder("FailIfMissing") = "True"
            If sqliteConnectionValue IsNot Nothing Then
                sqliteConnectionValue.Dispose()
            End If
            sqliteConnectionValue = New SqliteConnection(builder.ConnectionString)
            sqliteConnectionValue.Open()
            OnStateChange(New StateChangeEventArgs(ConnectionState.Closed, ConnectionState.Open))
        End Sub

        Public Overrides Sub Close()
            If sqliteConnectionValue Is Nothing Then
                Return
            End If
            Dim wasOpen As Boolean = (sqliteConnectionValue.State = ConnectionState.Open)
            sqliteConnectionValue.Dispose()
            sqliteConnectionValue = Nothing
            If wasOpen Then
                OnStateChange(New StateChangeEventArgs(ConnectionState.Open, ConnectionState.Closed))
            End If
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw New NotSupportedException("The Jet stand-in cannot change the database.")
        End Sub

        ''' <summary>
        ''' This always throws, unlike the real provider, which begins Jet transactions.
        ''' </summary>
        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Throw New NotSupportedException("The Jet stand-in does not support transactions.")
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OleDbCommand("", Me)
        End Function

        ''' <summary>
        ''' Only OleDbSchemaGuid.Tables is supported. The rows hold TABLE_CATALOG, TABLE_SCHEMA,
        ''' TABLE_NAME and TABLE_TYPE ("TABLE", "VIEW" or "SYSTEM TABLE"); a restriction gives the
        ''' table name (index 2) and the table type (index 3), and Nothing means any.
        ''' </summary>
        Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions As Object()) As DataTable
            If schema <> OleDbSchemaGuid.Tables Then
                Throw New NotSupportedException("The Jet stand-in supports only the Tables schema.")
            End If
            Dim nameRestriction As Object = Nothing
            Dim typeRestriction As Object = Nothing
            ' Restrictions at index 0 and 1, catalog and schema, are ignored.
            If restrictions IsNot Nothing AndAlso restrictions.Length > 2 Then
                nameRestriction = restrictions(2)
            End If
            If restrictions IsNot Nothing AndAlso restrictions.Length > 3 Then
                typeRestriction = restrictions(3)
            End If

            ' The real schema table also has columns such as TABLE_GUID, DESCRIPTION, DATE_CREATED
            ' and DATE_MODIFIED, which this one lacks.
            Dim table As New DataTable("Tables")
            table.Columns.Add("TABLE_CATALOG", GetType(String))
            table.Columns.Add("TABLE_SCHEMA", GetType(String))
            table.Columns.Add("TABLE_NAME", GetType(String))
            table.Columns.Add("TABLE_TYPE", GetType(String))
            Using command As New SqliteCommand("select name, type from sqlite_master where type in ('table', 'view') order by name", SqliteConnection)
                Using reader As SqliteDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim name As String = reader.GetString(0)
                        Dim tableType As String = "TABLE"
                        If reader.GetString(1) = "view" Then
                            tableType = "VIEW"
                        ElseIf name.StartsWith("sqlite_", StringComparison.OrdinalIgnoreCase) Then
                            tableType = "SYSTEM TABLE"
                        End If
                        If (nameRestriction Is Nothing OrElse String.Equals(CStr(nameRestriction), name, StringComparison.OrdinalIgnoreCase)) AndAlso
                           (typeRestriction Is Nothing OrElse String.Equals(CStr(typeRestriction), tableType, StringComparison.OrdinalIgnoreCase)) Then
                            table.Rows.Add(DBNull.Value, DBNull.Value, name, tableType)
                        End If
                    End While
                End Using
            End Using
            Return table
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                Close()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

    ''' <summary>
    ''' Of the real class's many schema GUIDs, only Tables is defined here.
    ''' </summary>
    Public NotInheritable Class OleDbSchemaGuid

        ' DBSCHEMA_TABLES
        Public Shared ReadOnly Tables As Guid = New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")

    End Class

End Namespace
