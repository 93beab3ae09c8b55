Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>
''' Runs the built program as its own process, with its settings, event log and exports in a fresh
''' folder, on a database made from stubs/sample.sql in a folder whose name has a space.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' Tests the exporter end to end by starting the built program with dotnet, then checking its
    ''' exit code, its standard output and the files it leaves behind. Each test gets its own
    ''' temporary Home. The constructor builds an SQLite database there from sample.sql, in a folder
    ''' whose name has a space, and Dispose stops any FTP server before deleting Home. Run makes
    ''' Home the working, data and temp folder, so settings, exports and the event log file all land
    ''' inside it. Profiles are written as single-quoted JSON, and expected CSV text goes through
    ''' Csv. The data source is relative and resolves against the working folder Home, so it names
    ''' the database the constructor builds.
    ''' </summary>
    Private Const Conn As String = "Data Source=some dir/orders.db"
    ' The rows of sample.sql as a profile with the defaults writes them; ' stands for " and | ends a line.
    Private Const Orders As String = "1,Café Noir,'rush, 'today''|2,Bakery,twolines|3,Mill,|"

    ''' <summary>
    ''' Set before the constructor runs; each test has its own instance and so its own folder.
    ''' </summary>
    Private ReadOnly Home As String = Directory.CreateTempSubdirectory().FullName
    Private _ftp As Process

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Home, "some dir"))
        ' Waits for sqlite3 to finish so the database exists before any test runs the program;
        ' sample.sql is found four folders up from the test output folder.
        Process.Start("sqlite3", {Path.Combine(Home, "some dir", "orders.db"), ".read " & Path.Combine(AppContext.BaseDirectory, "../../../../stubs/sample.sql")}).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only set by tests that call StartFtp; the server is stopped before its folder inside
        ' Home is deleted.
        _ftp?.Kill()
        Directory.Delete(Home, True)
    End Sub

    Private Function Run(ParamArray args As String()) As (Code As Integer, Output As String)
        ' With Home as working folder, the profiles' ExportPath '.' and the relative data source
        ' both resolve inside Home.
        Dim start As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True, .WorkingDirectory = Home}
        start.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "LorvidorConceptToolsDataExporter.dll"))
        For Each a In args
            start.ArgumentList.Add(a)
        Next
        ' The program's settings are then expected under Home/Lorvidor, and the event log under
        ' TMPDIR, that is Home.
        start.Environment("XDG_DATA_HOME") = Home
        start.Environment("TMPDIR") = Home
        Using p = Process.Start(start)
            ' Reads all output before waiting, so a full pipe cannot block the child while the
            ' test waits on it.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return (p.ExitCode, output)
        End Using
    End Function

    Private Shared Function Csv(text As String) As String
        ' For example "1,'a'|" becomes 1,"a" followed by a line end.
        Return text.Replace("'", """").Replace("|", Environment.NewLine)
    End Function

    ''' <summary>
    ''' A profile exporting the orders view to "name.csv" in the working folder.
    ''' </summary>
    Private Shared Function Profile(name As String, Optional options As String = "") As String
        ' Profile("a") gives 'a':{'View':'orders_view','ExportPath':'.','ExportFileName':'a.csv'};
        ' options must start with a comma, and the doubled braces are literal braces.
        Return $"'{name}':{{'View':'orders_view','ExportPath':'.','ExportFileName':'{name}.csv'{options}}}"
    End Function

    Private Sub WriteProfiles(folder As String, ParamArray profiles As String())
        Directory.CreateDirectory(folder)
        ' The file holds one Csv object keyed by profile name.
        File.WriteAllText(Path.Combine(folder, "DataExporter.settings"), "{'Csv':{" & String.Join(",", profiles) & "}}")
    End Sub

    ''' <summary>
    ''' Starts Debian's pyftpdlib on 127.0.0.1 at a free port, serving the folder ftp, and waits
    ''' until it listens.
    ''' </summary>
    Private Function StartFtp(ParamArray args As String()) As Integer
        ' Port 0 lets the system pick a free port; the listener is stopped so pyftpdlib can bind
        ' it.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' The in folder must exist for the profile whose Folder is 'in'.
        Directory.CreateDirectory(Path.Combine(Home, "ftp", "in"))
        ' -w allows uploads and -d sets the served root; args may add -u and -P for a login, and
        ' without them access is anonymous.
        _ftp = Process.Start("/usr/bin/python3", {"-m", "pyftpdlib", "-i", "127.0.0.1", "-p", port.ToString(), "-w", "-d", Path.Combine(Home, "ftp")}.Concat(args))
        ' Polls up to 50 times, 100 ms apart, about 5 seconds; if the server never listens the
        ' port is still returned and the test fails later.
        For i = 1 To 50
            Try
                Using client As New Sockets.TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return port
    End Function

    <Fact>
    Public Sub ArgumentErrorsExitWithTwoAndANonNumericLogLevelWithOne()
        Dim noExporter = Run("-c", Conn)
        Assert.Equal(2, noExporter.Code)
        Assert.Contains("No exporter specified", noExporter.Output)
        Dim unknown = Run("-e", "a", "--bogus")
        Assert.Equal(2, unknown.Code)
        Assert.Contains("Unknown command line argument", unknown.Output)
        ' A connection string the provider rejects is an argument error too.
        Assert.Equal(2, Run("-e", "a", "-c", "bogus").Code)
        ' A non-numeric log level exits with 1, unlike the other argument errors.
        Assert.Equal(1, Run("-e", "a", "--log", "abc").Code)
    End Sub

    <Fact>
    Public Sub EntriesGoToConsoleAndEventLogAndLogOneLeavesOnlyErrors()
        ' At the default level the warning goes both to the console and to the event log file.
        Dim all = Run("-e", "missing", "-c", Conn).Output
        Assert.Contains("Warning Exporter not configured; exporter key: missing", all)
        Assert.Contains("Warning Exporter not configured; exporter key: missing", File.ReadAllText(Path.Combine(Home, "Lorvidor Concept DataExporter.log")))
        ' Level 1 is Error, so the warning for missing is filtered while the error for keyname
        ' still shows.
        Dim errors = Run("--log", "1", "-e", "missing,keyname", "-c", Conn).Output
        Assert.Contains("Error Error creating Exporter; exporter key: keyname", errors)
        Assert.DoesNotContain("Warning", errors)
    End Sub

    <Fact>
    Public Sub FirstRunWritesTheSampleProfileAndASecondRunKeepsIt()
        ' No settings file exists yet, so this run writes the sample profile; its keyname profile
        ' cannot be created, yet the exit code is 0.
        Dim first = Run("-e", "keyname", "-c", Conn)
        Dim settings = Path.Combine(Home, "Lorvidor", "DataExporter.settings")
        Dim written = File.ReadAllText(settings)
        Assert.Contains("""keyname"": {", written)
        Assert.Equal(0, first.Code)
        Assert.Contains("Error creating Exporter; exporter key: keyname", first.Output)
        Assert.Contains("No exporter to execute", first.Output)
        Run("-e", "keyname", "-c", Conn)
        ' The second run leaves the file byte for byte unchanged.
        Assert.Equal(written, File.ReadAllText(settings))
    End Sub

    <Fact>
    Public Sub WithoutConnectionStringTheServerSettingsAreRead()
        ' This is the machine-wide folder, not Home, so Finally removes both files whatever the
        ' outcome.
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Lorvidor")
        Dim server = Path.Combine(folder, "Server.settings")
        Try
            WriteProfiles(Path.Combine(folder, "Concept.Tools"), Profile("a"))
            File.WriteAllText(server, "{'Connection':{'DataSource':'some dir/orders.db'}}")
            Assert.Equal(0, Run("-e", "a").Code)
            Assert.Equal(Csv(Orders), File.ReadAllText(Path.Combine(Home, "a.csv")))
            ' With no DataSource, BuildConnectionString returns an empty string, which counts as
            ' no connection string and exits with 2.
            File.WriteAllText(server, "{}")
            Dim noDataSource = Run("-e", "a")
            Assert.Equal(2, noDataSource.Code)
            Assert.Contains("No connection string specified", noDataSource.Output)
        Finally
            File.Delete(server)
            File.Delete(Path.Combine(folder, "Concept.Tools", "DataExporter.settings"))
        End Try
    End Sub

    <Fact>
    Public Sub ExportWritesTheFileAsTheProfileSays()
        WriteProfiles(Path.Combine(Home, "Lorvidor"),
                      Profile("a", ",'HeaderRow':true,'Encoding':'windows-1252','AppendData':true"),
                      Profile("orders", ",'UseQuotes':true,'Separator':';','AppendDateTime':true"))
        Dim result = Run("-e", "a,a,orders", "-c", Conn)
        Assert.Equal(0, result.Code)
        Assert.Contains("Exporter executed; exporter key: orders; exported rows: 3", result.Output)
        ' A repeated key runs twice, and AppendData adds the second export to the first.
        Dim a = Csv("id,customer,note|" & Orders)
        ' Latin1 reads the windows-1252 file correctly here, because é is the same single byte in
        ' both.
        Assert.Equal(a & a, File.ReadAllText(Path.Combine(Home, "a.csv"), Text.Encoding.Latin1))
        ' The pattern stands for the 8-digit date and 6-digit time that AppendDateTime adds;
        ' quotes inside a quoted field are doubled.
        Assert.Equal(Csv("'1';'Café Noir';'rush, ''today'''|'2';'Bakery';'twolines'|'3';'Mill';''|"),
                     File.ReadAllText(Assert.Single(Directory.GetFiles(Home, "orders_????????_??????.csv"))))
    End Sub

    <Fact>
    Public Sub EachProfileRunsOrFailsOnItsOwn()
        WriteProfiles(Path.Combine(Home, "Lorvidor"), Profile("a"), Profile("gone", ",'DeleteFile':true"),
                      Profile("nopath", ",'ExportPath':'nowhere'"), Profile("noview", ",'View':'missing_view'"))
        ' Failures come before and between the good keys, and each is logged on its own while the
        ' run still exits 0.
        Dim result = Run("-e", "nopath,missing,noview,a,gone", "-c", Conn)
        Assert.Equal(0, result.Code)
        Assert.Contains("Error creating Exporter; exporter key: nopath", result.Output)
        Assert.Contains("Exporter not configured; exporter key: missing", result.Output)
        Assert.Contains("Error executing Exporter; exporter key: noview; SqliteException", result.Output)
        Assert.Contains("Exporter executed; exporter key: gone; exported rows: 3", result.Output)
        ' DeleteFile removes the local export after it has been written and counted.
        Assert.False(File.Exists(Path.Combine(Home, "gone.csv")))
        Assert.Equal(Csv(Orders), File.ReadAllText(Path.Combine(Home, "a.csv")))
    End Sub

    <Fact>
    Public Sub UploadsWithCredentialsAndLogsAFailedUpload()
        Dim port = StartFtp("-u", "user", "-P", "secret")
        ' c2VjcmV0 is the Base64 of secret.
        WriteProfiles(Path.Combine(Home, "Lorvidor"),
                      Profile("up", $",'DeleteFile':true,'Senders':{{'Ftp':{{'Enabled':true,'Host':'127.0.0.1:{port}','Folder':'in','Username':'user','Password':{{'Value':'c2VjcmV0'}}}}}}"),
                      Profile("down", ",'DeleteFile':true,'Senders':{'Ftp':{'Enabled':true,'Host':'127.0.0.1:1'}}"))
        Dim result = Run("-e", "up,down", "-c", Conn)
        Assert.Equal(0, result.Code)
        Assert.Equal(Csv(Orders), File.ReadAllText(Path.Combine(Home, "ftp", "in", "up.csv")))
        ' Nothing listens on port 1, so this upload fails and is logged with the local path.
        Assert.Contains("Error uploading file to FTP; exporter key: down; file to upload: ./down.csv", result.Output)
        ' Both local files are deleted, including the one whose upload failed.
        Assert.Empty(Directory.GetFiles(Home, "*.csv"))
    End Sub

    <Fact>
    Public Sub UploadsAnonymouslyWithoutUsername()
        Dim port = StartFtp()
        WriteProfiles(Path.Combine(Home, "Lorvidor"), Profile("anon", $",'Senders':{{'Ftp':{{'Enabled':true,'Host':'127.0.0.1:{port}'}}}}"))
        Assert.Equal(0, Run("-e", "anon", "-c", Conn).Code)
        ' With no Folder the file goes to the FTP root; without DeleteFile the local copy stays,
        ' so both are compared byte for byte.
        Assert.Equal(File.ReadAllBytes(Path.Combine(Home, "anon.csv")), File.ReadAllBytes(Path.Combine(Home, "ftp", "anon.csv")))
    End Sub

End Class
