' Stand-in for the RBControl framework, written from the program's calls: the database access,
' here on SQLite (Microsoft.Data.Sqlite) instead of the framework's SQL Server.
Imports System.IO
Imports Microsoft.Data.Sqlite

Namespace DBs
    Public Class DataBaseManager

        Public Shared Property tablesWithTabPages As New List(Of String)

        Private Shared ReadOnly tableTitles As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Project", "Projekt"}, {"Projects", "Projekte"}, {"ProjectPosition", "Projektposition"}, {"WorkingTime", "Arbeitszeit"},
            {"ProjectWorkingTime", "Projektbuchung"}, {"Users", "Benutzer"}, {"Mandate", "Auftrag"}, {"MandatePosition", "Auftragsposition"},
            {"Article", "Artikel"}, {"Customer", "Kunde"}, {"ProjectTemplate", "Projektvorlage"}, {"ProjectTemplatePosition", "Vorlagenposition"},
            {"Dictionary", "Eintrag"}}

        Public Shared Function translateTableName(tableName As String, rootNameSpace As String) As String
            Return If(tableTitles.ContainsKey(tableName), tableTitles(tableName), tableName)
        End Function

        ''' <summary>The file of a connection string, beside the program when the path is relative.</summary>
        Private Shared Function dataSource(connectionString As String) As String
            Dim file As String = New SqliteConnectionStringBuilder(connectionString).DataSource
            Return If(Path.IsPathRooted(file), file, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file))
        End Function

        ''' <summary>Opens the configured database; a missing file is created from QualaLia.sql.</summary>
        Public Shared Function openConnection() As SqliteConnection
            Dim builder As New SqliteConnectionStringBuilder(Configs.QualaLiaConfig.ConnectionString)
            Dim file As String = dataSource(builder.ConnectionString)
            builder.DataSource = file
            ' One creation at a time: sign-in may open the database from another thread.
            SyncLock GetType(DataBaseManager)
                Dim isNew As Boolean = Not IO.File.Exists(file)
                Dim connection As New SqliteConnection(builder.ConnectionString)
                connection.Open()
                If isNew Then
                    Using cmd = connection.CreateCommand()
                        cmd.CommandText = IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QualaLia.sql"))
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                Return connection
            End SyncLock
        End Function

        Public Shared Function isDBOnline(connectionString As String) As Boolean
            Try
                Using connection = openConnection()
                    Return connection.State = Data.ConnectionState.Open
                End Using
            Catch ex As Exception
                LogManager.logDebug("Datenbank nicht erreichbar: " & ex.Message, True)
                Return False
            End Try
        End Function

        Public Shared Function DBName(connectionString As String) As String
            Return Path.GetFileName(dataSource(connectionString))
        End Function

        ''' <summary>Seconds between the database's clock and this machine's.</summary>
        Public Shared Function getServerTimeDifferenceInSeconds(rootNameSpace As String) As Integer
            Using connection = openConnection(), cmd = connection.CreateCommand()
                cmd.CommandText = "SELECT datetime('now', 'localtime')"
                Dim serverTime As Date = Date.Parse(CStr(cmd.ExecuteScalar()), Globalization.CultureInfo.InvariantCulture)
                Return CInt(Math.Round((serverTime - Date.Now).TotalSeconds))
            End Using
        End Function

        ''' <summary>The column names of a table, in any case.</summary>
        Public Shared Function columnsOf(table As String) As HashSet(Of String)
            Return New HashSet(Of String)(columnNames(table, "1 = 1"), StringComparer.OrdinalIgnoreCase)
        End Function

        Public Shared Function textColumnsOf(table As String) As List(Of String)
            Return columnNames(table, "upper(type) = 'TEXT'")
        End Function

        ''' <summary>Column names by table and condition; the schema does not change while the program runs.</summary>
        Private Shared ReadOnly columnCache As New Dictionary(Of String, List(Of String))

        Private Shared Function columnNames(table As String, condition As String) As List(Of String)
            SyncLock columnCache
                If columnCache.ContainsKey(table & "|" & condition) Then Return columnCache(table & "|" & condition)
            End SyncLock
            Dim columns As New List(Of String)
            Using connection = openConnection(), cmd = connection.CreateCommand()
                cmd.CommandText = "SELECT name FROM pragma_table_info($t) WHERE " & condition
                cmd.Parameters.AddWithValue("$t", table)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        columns.Add(reader.GetString(0))
                    End While
                End Using
            End Using
            SyncLock columnCache
                columnCache(table & "|" & condition) = columns
            End SyncLock
            Return columns
        End Function

        ''' <summary>Turns a value into what SQLite stores: Booleans as 0/1, dates as sortable text.</summary>
        Public Shared Function toDb(value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            If TypeOf value Is Decimal Then Return CDbl(value)
            Return value
        End Function
    End Class
End Namespace
