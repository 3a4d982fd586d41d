Imports System.Net.Sockets
Imports System.Xml.Linq

''' <summary>
''' Builds and starts the stand-in for the site (stubs/GcSite) on a free localhost port with a new
''' certificate for localhost, which Mono is told to trust for a home of the tests' own. Every exe
''' run here uses that home, so its registry holds only these runs and their waits.
''' </summary>
Public Class Site
    Implements IDisposable
    ''' <summary>
    ''' Root starts at the folder the test binaries run from; the constructor walks up from there
    ''' until it reaches the folder that holds stubs, which is then also the base for src/App.config
    ''' in Run.
    ''' </summary>
    ReadOnly Root As String = AppDomain.CurrentDomain.BaseDirectory
    ReadOnly Server As Process
    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "getgpx2-home-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Address As String

    Public Sub New()
        Do Until Directory.Exists(Path.Combine(Root, "stubs"))
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Directory.CreateDirectory(Home)
        Dim Cert As String = Path.Combine(Home, "cert.pem"), Key As String = Path.Combine(Home, "key.pem")
        ' The key is written without a passphrase (-nodes), so Kestrel can load it from the path
        ' given on the server's command line below; the certificate names localhost both as
        ' subject and as subjectAltName and lasts two days.
        Tool("openssl", "req -x509 -newkey rsa:2048 -nodes -subj /CN=localhost -addext subjectAltName=DNS:localhost -days 2 -keyout " & Key & " -out " & Cert)
        Tool("cert-sync", "--user " & Cert)
        Tool("dotnet", "build " & Path.Combine(Root, "stubs", "GcSite", "GcSite.vbproj") & " -o " & Path.Combine(Home, "site"))
        Address = "https://localhost:" & FreePort()
        Server = Process.Start("dotnet", Path.Combine(Home, "site", "GcSite.dll") & " --urls " & Address &
            " --Kestrel:Certificates:Default:Path=" & Cert & " --Kestrel:Certificates:Default:KeyPath=" & Key & " --Logging:LogLevel:Default=Warning")
        ' Polls every half second until a TCP connection succeeds; once the 60 seconds are up the
        ' exception filter no longer matches and the SocketException leaves the constructor, so
        ' the fixture fails instead of waiting forever.
        Dim Until As Date = Date.Now.AddSeconds(60)
        Do
            Try
                Using Client As New TcpClient("localhost", CInt(Address.Split(":"c)(2)))
                End Using
                Exit Do
            Catch Refused As SocketException When Date.Now < Until
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    Private Sub Tool(Name As String, Arguments As String)
        Dim Info As New ProcessStartInfo(Name, Arguments)
        Info.UseShellExecute = False
        ' Only dotnet keeps the caller's real HOME; openssl and cert-sync run with Home, so
        ' whatever they write under the home goes there.
        Info.EnvironmentVariables("HOME") = If(Name = "dotnet", Environment.GetEnvironmentVariable("HOME"), Home)
        Using Running As Process = Process.Start(Info)
            Running.WaitForExit()
            ' Any nonzero exit stops the fixture with the command that failed in the message.
            If Running.ExitCode <> 0 Then Throw New Exception(Name & " " & Arguments & " failed")
        End Using
    End Sub

    ''' <summary>
    ''' Binding to port 0 has the system pick an unused port, which is read and then released, so
    ''' nothing listens on it when it is returned; NoSiteAtTheAddressIsNoConnection relies on that.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim Listener As New TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    ''' <summary>
    ''' Runs the exe in Folder, or in a new one whose GetGpx2.exe.config points at SiteAddress, by
    ''' default the stand-in. Returns the folder.
    ''' </summary>
    Public Function Run(Arguments As String, Optional Folder As String = Nothing, Optional SiteAddress As String = Nothing) As String
        ' A given folder is reused as it is, with the config written by the earlier call, so
        ' successive runs share one batch file and one log.
        If Folder IsNot Nothing Then Return Run(Folder, Arguments)
        Folder = NewFolder()
        ' Every occurrence of the real site's address in the program's App.config is replaced, and
        ' the result is saved beside the copied exe under the name .NET reads as that exe's
        ' configuration.
        File.WriteAllText(Path.Combine(Folder, "GetGpx2.exe.config"),
            File.ReadAllText(Path.Combine(Root, "src", "App.config")).Replace("https://www.geocaching.com", If(SiteAddress, Address)))
        Return Run(Folder, Arguments)
    End Function

    Private Function Run(Folder As String, Arguments As String) As String
        Using Program As Process = Start(Folder, Arguments, Home)
            ' Fails the test if the exe has not exited within 120 seconds.
            Assert.True(Program.WaitForExit(120000))
        End Using
        Return Folder
    End Function

    ''' <summary>
    ''' Deleting Home removes the certificate, key, built site and the Mono registry of every run at
    ''' once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Directory.Delete(Home, True)
    End Sub
End Class

' Jobs 2 to 6 of ../shared/JOBS.md, through the exe against the stand-in for the site.
Public Class DownloadTests
    Implements IClassFixture(Of Site)
    ReadOnly Site As Site
    ''' <summary>
    ''' The trailing space lets further switches be appended directly.
    ''' </summary>
    Const PREMIUM As String = "/u PremiumCacher /p premium-secret "

    Public Sub New(Site As Site)
        Me.Site = Site
    End Sub

    ''' <summary>
    ''' Single fails unless the log holds exactly one line, so each caller also checks that the run
    ''' logged only once.
    ''' </summary>
    Private Shared Function LogLine(Folder As String) As String
        Return File.ReadAllLines(Path.Combine(Folder, "GetGPX20.log")).Single()
    End Function

    <Fact>
    Public Sub OneCacheIsWrittenToItsCodeDotGpx()
        Dim Folder As String = Site.Run(PREMIUM & "/wp GC1001")
        Assert.Equal("OK", ReadErr(Folder))
        Assert.EndsWith(" WP-GC1001: No Errors To Report", LogLine(Folder))
        Dim Wpt As XElement = XDocument.Load(Path.Combine(Folder, "GC1001.GPX")).Root.Elements().Single(Function(Child) Child.Name.LocalName = "wpt")
        Assert.Equal("51.50135", Wpt.@lat)
        Assert.Contains("Old Mill Wheel by Miller", Wpt.Value)
    End Sub

    <Fact>
    Public Sub BatchOfThreeRunsIsOneWellFormedFile()
        Dim Folder As String = Nothing
        ' The first pass gives Nothing, so Run makes a new folder; each later pass gets the folder
        ' back and so adds to the same batch.gpx, with /batchstart, /batchrun and /batchend
        ' marking first, middle and last.
        For Each Run As String In {"GC1001 /batchstart", "GC1002 /batchrun", "GC1003 /batchend"}
            Folder = Site.Run(PREMIUM & "/wp " & Run & " batch.gpx", Folder)
            Assert.Equal("OK", ReadErr(Folder))
        Next
        Dim Root As XElement = XDocument.Load(Path.Combine(Folder, "batch.gpx")).Root
        Assert.Equal("gpx", Root.Name.LocalName)
        ' The waypoint names must come out in the order of the runs.
        Assert.Equal({"GC1001", "GC1002", "GC1003"}, Root.Elements().Where(Function(Child) Child.Name.LocalName = "wpt").Select(Function(Wpt) Wpt.Elements().First(Function(Child) Child.Name.LocalName = "name").Value))
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsReportedAndNothingWritten()
        Dim Folder As String = Site.Run("/u PremiumCacher /p wrong /wp GC1001")
        Assert.Equal("PASSWORD", ReadErr(Folder))
        Assert.EndsWith(" WP-GC1001: Bad Username or Password Supplied for GC.COM : PremiumCacher, wrong", LogLine(Folder))
        Assert.False(File.Exists(Path.Combine(Folder, "GC1001.GPX")))
    End Sub

    <Fact>
    Public Sub ABasicAccountGetsNoGpxAndTheBatchStartKeepsItsHeader()
        Dim Folder As String = Site.Run("/u BasicCacher /p basic-secret /wp GC1001 /batchstart batch.gpx")
        Assert.Equal("ERROR", ReadErr(Folder))
        Assert.EndsWith(" WP-GC1001: The GPX Download Button Was Not Found! Are You A Premium Member?", LogLine(Folder))
        Dim Header As String = File.ReadAllText(Path.Combine(Folder, "batch.gpx"))
        ' Only the XML declaration line, one line break (CRLF or LF), the opening gpx tag and
        ' trailing whitespace are allowed, so no waypoint and no closing tag were written.
        Assert.Matches("^<\?xml [^\n]*\r?\n<gpx [^>]*>\s*$", Header)
    End Sub

    <Fact>
    Public Sub RetryTriesThreeTimesButStopsOnSuccessOrAWrongPassword()
        ' With a basic account every try fails, giving the first line plus retries numbered 1 and
        ' 2.
        Dim Lines() As String = File.ReadAllLines(Path.Combine(Site.Run("/retry /u BasicCacher /p basic-secret /wp GC1001"), "GetGPX20.log"))
        Assert.Equal(3, Lines.Length)
        Assert.EndsWith("Premium Member?", Lines(0))
        Assert.EndsWith("Premium Member? Retry Attempt #1", Lines(1))
        Assert.EndsWith("Premium Member? Retry Attempt #2", Lines(2))
        ' A successful first try logs one line, so no retry follows success.
        Assert.EndsWith(" WP-GC1001: No Errors To Report", LogLine(Site.Run("/retry " & PREMIUM & "/wp GC1001")))
        ' The /retry switch comes last here, and LogLine still demands one line, so a wrong
        ' password is not retried.
        Dim Folder As String = Site.Run("/u PremiumCacher /p wrong /wp GC1001 /retry")
        Assert.Equal("PASSWORD", ReadErr(Folder))
        Assert.Contains("Bad Username or Password", LogLine(Folder))
    End Sub

    <Fact>
    Public Sub NoSiteAtTheAddressIsNoConnection()
        ' FreePort's port has no listener, so the connection is refused.
        Dim Folder As String = Site.Run(PREMIUM & "/wp GC1001", SiteAddress:="https://localhost:" & Site.FreePort())
        Assert.Equal("ERROR", ReadErr(Folder))
        Assert.EndsWith(" WP-GC1001: No Connection Found! Please Check You Internet Connection", LogLine(Folder))
    End Sub
End Class
