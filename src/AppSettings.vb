' Builds the exporter's configuration: a settings root keyed by exporter name, where each entry
' describes one CSV export and its optional FTP upload, plus, when requested, the server settings
' that supply a database connection. The constructor picks the settings folder, creates a Handler
' for that file, builds RootSettings on it and populates it. Main later reads App.Csv by key, and
' reads Server.Connection when no connection string was given.
Imports System.IO

Imports Lorvidor.Core.Settings

Public Class AppSettings

    Public Class RootSettings
        Inherits Root

            Public Class SendersSettings

                Public Class FtpSettings

                    Public Enabled As Boolean = False
                    Public Host As String = ""
                    Public Folder As String = ""
                    Public Username As String = ""
                    Public Password As New EncryptedString()

                End Class

                Public Ftp As New FtpSettings()

            End Class

            Public Class CsvSettings

                Public View As String = ""
                Public ExportPath As String = ""
                Public ExportFileName As String = ""

                Public AppendDateTime As Boolean = False
                Public HeaderRow As Boolean = False
                Public Encoding As String = "UTF-8"
                Public Separator As String = ","
                Public UseQuotes As Boolean = False
                Public AppendData As Boolean = False
                Public DeleteFile As Boolean = False

                Public Senders As New SendersSettings()

            End Class

        ''' <summary>
        ''' Keyed by the exporter names passed with -e; indexing with an unknown key throws, which
        ''' Main reports as an unconfigured exporter.
        ''' </summary>
        Public Csv As New Dictionary(Of String, CsvSettings)

        Friend Sub New(handler As Handler)
            MyBase.New(handler)
        End Sub

    End Class

    Public ReadOnly Handler As Handler
    Private ReadOnly _serverHandler As Handler

    Public ReadOnly App As RootSettings
    Public ReadOnly Server As Core.Settings.Objects.Server

    Public Sub New(useServerPath As Boolean)

        Dim appDataFolder As String
        ' With no connection string supplied, the settings file sits beside the server settings
        ' file, and Server is populated so Main can build a connection string from it.
        If useServerPath Then
            appDataFolder = Path.Combine(Path.GetDirectoryName(Core.Settings.Server.FilePath), "Concept.Tools")
            _serverHandler = New Handler(Core.Settings.Server.FilePath, True)
            Me.Server = New Core.Settings.Objects.Server(_serverHandler)
            Me.Server.Populate()
        Else
            appDataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Lorvidor")
        End If

        Dim settingsFileName As String = Path.Combine(appDataFolder, "DataExporter.settings")
        Handler = New Handler(settingsFileName, False)
        Me.App = New RootSettings(Handler)
        Me.App.Populate()

        ' Default sample Csv export setting
        If Me.App.Csv.Count = 0 Then

            ' A default CsvSettings under "keyname" is added only when nothing was populated, and
            ' saved so the file shows the layout to edit.
            Me.App.Csv.Add("keyname", New RootSettings.CsvSettings())
            Handler.Save()

        End If

    End Sub

End Class
