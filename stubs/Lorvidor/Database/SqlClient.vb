' Small replacement of the maker's Lorvidor.Database library, written from this program's callers.
' No SQL Server runs here, so it runs the SQL on the SQLite database that the connection string names.
Imports Microsoft.Data.Sqlite

Namespace Database.SqlClient

    Public Class Connection

        Friend ReadOnly ConnectionString As String
        ''' <summary>
        ''' Command timeout in seconds, 0 for none.
        ''' </summary>
        Public Property Timeout As Integer

        ''' <summary>
        ''' A string the provider rejects throws its ArgumentException here.
        ''' </summary>
        Public Sub New(connectionString As String)
            Me.ConnectionString = New SqliteConnectionStringBuilder(connectionString).ToString()
        End Sub

    End Class

    Public Class Handler

        Friend ReadOnly Log As Core.Diagnostics.Log.Log
        Friend ReadOnly Connection As Connection
        Public Property RaiseError As Boolean = False

        Public Sub New(log As Core.Diagnostics.Log.Log, connection As Connection)
            Me.Log = log
            Me.Connection = connection
        End Sub

    End Class

End Namespace

Namespace Database.SqlClient.SqlBuilder

    Public Class Query

        Private ReadOnly _handler As Handler
        Public ReadOnly Property Sql As New Text.StringBuilder()

        Public Sub New(handler As Handler)
            _handler = handler
        End Sub

        ''' <summary>
        ''' On a failure logs the error with the SQL, then rethrows when RaiseError, else returns
        ''' Nothing.
        ''' </summary>
        Public Function Execute() As Data.DataTable

            Try
                Using connection As New SqliteConnection(_handler.Connection.ConnectionString), command = connection.CreateCommand()
                    connection.Open()
                    command.CommandText = Sql.ToString()
                    command.CommandTimeout = _handler.Connection.Timeout
                    Dim table As New Data.DataTable()
                    Using reader = command.ExecuteReader()
                        table.Load(reader)
                    End Using
                    Return table
                End Using
            Catch ex As Exception
                _handler.Log.Error(New Core.Diagnostics.Log.Message("SQL error").Append("sql", Sql.ToString()), ex)
                If _handler.RaiseError Then Throw
                Return Nothing
            End Try

        End Function

    End Class

End Namespace
