' Entry point of the command-line exporter. It parses arguments, sets up console and event-log
' logging, loads settings and opens the SQL handler, then builds and runs each requested CSV
' exporter in turn. SqlHandler, Log and Settings are module-level so that Exporter.Csv and
' Sender.Ftp can reach them directly, which means Main must assign them before any exporter is
' built. The process exits with 0 on completion, 2 for argument errors, 3 for SQL errors and 1 for
' anything else.
Imports System.Reflection

Imports Lorvidor.Core.Diagnostics.Log
Imports Lorvidor.Core.Settings.Objects.SqlClient
Imports Lorvidor.Database.SqlClient

Module Main

    Public Property SqlHandler As Handler
    Public Property ConnectionString As String = String.Empty
    Public Property Log As Pool
    Dim logLevel As Core.Diagnostics.Log.Levels = Core.Diagnostics.Log.Levels.Information

    Public ReadOnly Property Settings As AppSettings

    Public Sub Main()

        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)

        Try

            Dim exporters As String = ""
            Dim processExporters As New List(Of IExporter)

            Dim cl As New Core.Diagnostics.Log.ConsoleLog(logLevel)
            Dim el As New Core.Diagnostics.Log.EventLog("Lorvidor Concept DataExporter", logLevel)
            Log = New Pool({el, cl})
            ' Options are keyed by their switch. "-" and "-c" set the connection string, "--log"
            ' rebuilds both loggers at the new level, and "-e" or "--exp" takes a comma-separated
            ' list of exporter keys.
            Dim cmd = Core.Environment.CommandLine.Split(Environment.CommandLine, "-"c)
            For Each k In cmd.Keys

                Select Case k

                    Case "-", "-c"
                        ConnectionString = cmd(k)

                    Case "--log"
                        logLevel = CInt(cmd(k))
                        cl = New Core.Diagnostics.Log.ConsoleLog(logLevel)
                        el = New Core.Diagnostics.Log.EventLog("Lorvidor Concept DataExporter", logLevel)
                        Log = New Pool({el, cl})

                    Case "-e", "--exp"
                        exporters = cmd(k)

                    Case Else
                        Throw New ArgumentException("Unknown command line argument", k)

                End Select

            Next 'k

            If exporters.Length = 0 Then Throw New ArgumentException("No exporter specified", "-e")

            ' An empty connection string makes settings load from the server path, and only then
            ' is Server populated to supply the fallback connection below.
            _Settings = New AppSettings(ConnectionString.Length = 0)

            If ConnectionString.Length = 0 Then
                ConnectionString = Settings.Server.Connection.BuildConnectionString()
            End If
            If ConnectionString.Length = 0 Then Throw New ArgumentException("No connection string specified", "-c")

            Dim conn As New Connection(ConnectionString) With {.Timeout = 0}
            SqlHandler = New Handler(Log, conn) With {.RaiseError = True}

            For Each exp In exporters.Split(","c)

                Try
                    ' Any failure here, including a key missing from the settings, is only logged
                    ' as a warning, so the remaining exporters are still tried. An exporter whose
                    ' constructor failed stays uninitialized and is skipped.
                    Dim exporterSettings = Settings.App.Csv(exp)

                    Dim csvExporter As Exporter.Csv = New Exporter.Csv(exp, exporterSettings)

                    If csvExporter IsNot Nothing AndAlso csvExporter.Initialized Then
                        processExporters.Add(csvExporter)
                    End If

                Catch ex As Exception
                    Log.Warning(New Message("Exporter not configured").Append("exporter key", exp))
                End Try

            Next 'exp

            If processExporters.Count = 0 Then

                Log.Warning(New Message("No exporter to execute"))

            Else

                For Each proc In processExporters

                    ' Time is measured around Execute, which logs its own errors, so this message
                    ' is logged even when the export failed.
                    Dim dt As Date = Date.Now

                    proc.Execute()

                    Dim elapsedTime As TimeSpan = Date.Now.Subtract(dt)
                    Log.Information(New Message("Exporter executed").Append("exporter key", proc.Key).Append("exported rows", proc.Rows.ToString()).Append(elapsedTime))

                Next

            End If

            Environment.Exit(0)

        Catch ex As ArgumentException

            Log.Error(New Message("Argument exception!"), ex)
            Environment.Exit(2)

        Catch ex As Data.SqlClient.SqlException

            Log.Error(New Message("SQL exception!"), ex)
            Environment.Exit(3)

        Catch ex As Exception

            Log.Error(New Message("Unhandled exception!"), ex)
            Environment.Exit(1)

        End Try

    End Sub

End Module
