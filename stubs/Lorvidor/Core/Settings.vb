' Small replacement of the maker's Lorvidor.Core library, written from this program's callers.
Imports System.IO

Imports Newtonsoft.Json

Namespace Core.Settings

    ''' <summary>
    ''' Reads and writes the public fields of its Root as a JSON file; a read-only handler never
    ''' writes.
    ''' </summary>
    Public Class Handler

        Friend ReadOnly FileName As String
        Private ReadOnly _readOnly As Boolean
        Friend Root As Root

        Public Sub New(fileName As String, [readOnly] As Boolean)
            Me.FileName = fileName
            _readOnly = [readOnly]
        End Sub

        Public Sub Save()
            If _readOnly Then Return
            Directory.CreateDirectory(Path.GetDirectoryName(FileName))
            File.WriteAllText(FileName, JsonConvert.SerializeObject(Root, Formatting.Indented))
        End Sub

        ''' <summary>
        ''' Stand-in for Windows data protection: Value holds the Base64 of the secret's UTF-8 bytes.
        ''' </summary>
        Public Function Decrypt(value As EncryptedString) As String
            Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(value.Value))
        End Function

    End Class

    Public MustInherit Class Root

        Private ReadOnly _handler As Handler

        Protected Sub New(handler As Handler)
            _handler = handler
            handler.Root = Me
        End Sub

        ''' <summary>
        ''' Fills the public fields from the file; without one they keep their defaults.
        ''' </summary>
        Public Sub Populate()
            If File.Exists(_handler.FileName) Then JsonConvert.PopulateObject(File.ReadAllText(_handler.FileName), Me)
        End Sub

    End Class

    Public Class EncryptedString
        Public Value As String = ""
    End Class

    Public Class Server
        Public Shared ReadOnly Property FilePath As String = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), "Lorvidor", "Server.settings")
    End Class

End Namespace

Namespace Core.Settings.Objects

    Public Class Server
        Inherits Root

        Public Connection As New SqlClient.ConnectionSettings()

        Public Sub New(handler As Handler)
            MyBase.New(handler)
        End Sub

    End Class

End Namespace

Namespace Core.Settings.Objects.SqlClient

    Public Class ConnectionSettings

        Public DataSource As String = ""

        Public Function BuildConnectionString() As String
            Return If(DataSource.Length = 0, "", "Data Source=" & DataSource)
        End Function

    End Class

End Namespace
