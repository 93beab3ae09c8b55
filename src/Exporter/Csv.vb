' Runs one configured CSV export. The constructor checks the export folder and file name and sets
' Initialized only if both pass. Execute selects every row of the configured view through the
' shared SqlHandler, formats the rows as delimited text and writes the file, then optionally
' uploads it by FTP and optionally deletes it. Both methods log their own exceptions instead of
' throwing.
Imports System.IO
Imports System.Text

Imports Lorvidor.Core.Diagnostics.Log
Imports Lorvidor.Database.SqlClient

Namespace Exporter

Public Class Csv
    Implements IExporter

    Private Property Settings As AppSettings.RootSettings.CsvSettings
    Private _Key As String
    Private _Rows As Integer
    Private _Initialized As Boolean = False
    Public ReadOnly Property Initialized As Boolean Implements IExporter.Initialized
        Get
            Return Me._Initialized
        End Get
    End Property
    Public ReadOnly Property Key As String Implements IExporter.Key
        Get
            Return Me._Key
        End Get
    End Property
    Public ReadOnly Property Rows As Integer Implements IExporter.Rows
        Get
            Return Me._Rows
        End Get
    End Property

    Public Sub Execute() Implements IExporter.Execute

        Try

            Dim sb As New StringBuilder()

            Dim qb As New SqlBuilder.Query(SqlHandler)
            qb.Sql.AppendLine($"SELECT * FROM {Settings.View}")

            Dim dt As Data.DataTable = qb.Execute()

            ' Rows is set before the file is written, so it reports the queried count even if a
            ' later step fails.
            _Rows = dt.Rows.Count

            If Settings.HeaderRow Then

                For Each c In dt.Columns
                    ' sb is still empty while the header is built, so the length test puts the
                    ' separator between names but not before the first one.
                    If sb.Length > 0 Then sb.Append(Settings.Separator)
                    sb.Append(If(Settings.UseQuotes, $"""{ c.ToString() }""", c.ToString()))
                Next
                sb.Append(System.Environment.NewLine)

            End If
            For Each r As Data.DataRow In dt.Rows
                sb.AppendLine(String.Join(Settings.Separator, r.ItemArray.Select(
                    Function(value)
                        ' Each value is trimmed and CRLF pairs are removed. With UseQuotes every
                        ' field is wrapped and inner quotes are doubled; otherwise a field is
                        ' quoted only when it contains the separator, e.g. separator "," and value
                        ' a,b give "a,b".
                        Return If(Settings.UseQuotes, $"""{ value.ToString().Trim().Replace(vbCrLf, "").Replace("""", """""") }""",
                                  If(value.ToString.Trim().Contains(Settings.Separator),
                                     $"""{ value.ToString().Trim().Replace(vbCrLf, "") }""",
                                     value.ToString().Trim().Replace(vbCrLf, "")))
                    End Function
                )))
            Next

            Dim fl As String = Settings.ExportFileName

            If Settings.AppendDateTime Then
                ' Inserts a timestamp before the extension, e.g. data.csv becomes
                ' data_yyyyMMdd_HHmmss.csv filled with the current local time.
                fl = $"{System.IO.Path.GetFileNameWithoutExtension(fl)}_{Date.Now:yyyyMMdd_HHmmss}{System.IO.Path.GetExtension(fl)}"
            End If

            fl = Path.Combine(Settings.ExportPath, fl)
            ' AppendData makes the writer add to an existing file rather than overwrite it. The
            ' encoding name must be one GetEncoding accepts; Main registers the code-page provider
            ' before this runs.
            Using sw = New StreamWriter(fl, Settings.AppendData, System.Text.Encoding.GetEncoding(Settings.Encoding))
                sw.Write(sb.ToString())
                sw.Close()
            End Using

            ' An upload failure is caught and logged here, so the DeleteFile step still runs after
            ' it.
            If Settings.Senders.Ftp.Enabled Then
                Try
                    Concept.Tools.DataExporter.Sender.Ftp.UploadFile(fl, Settings.Senders.Ftp)
                Catch ex As Exception
                    Log.Error(New Message("Error uploading file to FTP").Append("exporter key", Me._Key).Append("file to upload", fl), ex)
                End Try
            End If

            If Settings.DeleteFile Then
                File.Delete(fl)
            End If

        Catch ex As Exception
            Log.Error(New Message("Error executing Exporter").Append("exporter key", Me._Key), ex)
        End Try

    End Sub

    Public Sub New(key As String, settings As AppSettings.RootSettings.CsvSettings)

        Try

            Me._Key = key
            Me.Settings = settings

            If Not Directory.Exists(Settings.ExportPath) Then
                Throw New DirectoryNotFoundException($"Export path { Settings.ExportPath } not valid")
            End If

            If settings.ExportFileName.Length = 0 Then
                Throw New FileNotFoundException("Export file name not set")
            End If

            Me._Initialized = True

        Catch ex As Exception
            Log.Error(New Message("Error creating Exporter").Append("exporter key", key), ex)
        End Try

    End Sub

End Class

End Namespace
