''' <summary>
''' Exercises Wrapper end to end over real WebSocket connections. It runs Wrapper as a server that
''' greets and answers a dialling Peer, and as a client that announces its ID, follows a c:connect
''' command and fails over along a URI list. It also runs Wrapper as a TLS server whose certificate
''' clients check according to a registry policy. Each test builds its own Wrappers on ports from
''' Peer.FreePort and closes them with CloseAll. ImportCertificate and Run call openssl and certmgr
''' to place a new self-signed certificate, with its private key, in CurrentUser\My.
''' </summary>
Public Class WrapperTests
    ''' <summary>
    ''' The full path with the hive name, as Registry.GetValue and SetValue need; the SSL policy and
    ''' the last client error are expected under this key.
    ''' </summary>
    Private Const Web As String = "HKEY_CURRENT_USER\Software\Selravio\web"

    <Fact>
    Public Sub Listen_GreetsAndAnswersPeer()
        Dim Bridge As Wrapper = Nothing
        Using p As Peer = Peer.Listening(Bridge)
            Assert.Equal("hello", p.Ask("a:hello"))
            Assert.Equal("hello", p.Ask("c:hello"))
            ' A message without a prefix is expected to get no answer, so this waits only 1 s
            ' before accepting Nothing.
            Assert.Null(p.Ask("hello", 1))
        End Using
        Bridge.CloseAll()
    End Sub

    <Fact>
    Public Sub Volume_AnswersThePlaybackDevice()
        Environment.SetEnvironmentVariable("PLAYBACK_VOLUME", "37.6")
        Dim Bridge As Wrapper = Nothing
        Using p As Peer = Peer.Listening(Bridge)
            ' The value 37.6 is expected to come back rounded to the whole number 38.
            Assert.Equal("38", p.Ask("c:volume"))
        End Using
        Bridge.CloseAll()
    End Sub

    <Fact>
    Public Sub Client_AnswersServerAndMoves()
        Dim First As Integer = Peer.FreePort()
        Using A As Peer = Peer.Serve(First)
            Dim Events As New BlockingCollection(Of String)
            Dim Bridge As New Wrapper(URI:="ws://127.0.0.1:" & First, ID:="DESK1")
            AddHandler Bridge.ClientConnected, Sub(URL) Events.Add("connected " & URL)
            AddHandler Bridge.ClientDisconnected, Sub() Events.Add("disconnected")
            ' A Wrapper that dials a server is expected to open with its ID line rather than the
            ' welcome text a listening Wrapper sends.
            Assert.Equal("My ID: DESK1", A.NextMessage())
            Assert.True(Peer.Within(Function() Events.Count > 0))
            Assert.Equal("connected ws://127.0.0.1:" & First, Events.Take())
            Assert.Equal("hi", A.Ask("a:hi"))

            Dim Second As Integer = Peer.FreePort()
            Using B As Peer = Peer.Serve(Second)
                A.Send("c:connect:ws://127.0.0.1:" & Second & "/")
                Assert.Equal("My ID: DESK1", B.NextMessage())
                Assert.True(Peer.Within(Function() Events.Count > 1))
                ' Moving must raise ClientDisconnected for the old server before ClientConnected
                ' for the new URL, given exactly as in the command.
                Assert.Equal({"disconnected", "connected ws://127.0.0.1:" & Second & "/"}, Events.ToArray())

                ' Connectold takes the host and port as separate arguments and is expected to
                ' bring the client back to the first server.
                Bridge.Connectold("127.0.0.1", First)
                Assert.Equal("My ID: DESK1", A.NextMessage())
                Assert.Equal("again", A.Ask("a:again"))
            End Using
            Bridge.CloseAll()
        End Using
    End Sub

    <Fact>
    Public Sub Client_FailsOverToTheNextUri()
        Dim Closed As Integer = Peer.FreePort()
        Dim Live As Integer = Peer.FreePort()
        Using A As Peer = Peer.Serve(Live)
            ' The first URI's port has no listener, so reaching Live needs a failover; the 25 s
            ' wait leaves room for the failed attempt.
            Dim Bridge As New Wrapper(URI:="ws://127.0.0.1:" & Closed & "/,ws://127.0.0.1:" & Live & "/", ID:="DESK1")
            Assert.Equal("My ID: DESK1", A.NextMessage(25))
            Assert.Equal("hi", A.Ask("a:hi"))
            Bridge.CloseAll()
        End Using
    End Sub

    <Fact>
    Public Sub Tls_ServesTheCertificateAndClientsFollowTheSslPolicy()
        Dim Certificate As X509Certificate2 = ImportCertificate()
        Dim Port As Integer = Peer.FreePort()
        Dim Server As New Wrapper(Port, , "TLS1", Certificate.Thumbprint)
        Using p As Peer = Peer.Dial("wss://127.0.0.1:" & Port & "/")
            Assert.Equal("Welcome to Selravio" & vbCrLf, p.NextMessage())
            ' The peer's validation callback saw the served certificate, which shows the
            ' thumbprint selected it.
            Assert.Equal(Certificate.Thumbprint, p.ServerThumbprint)
        End Using

        ' Both values are cleared first, so the assertions below see only what this refused
        ' connection writes.
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Selravio\web")
            Key.DeleteValue("CheckSSLPolicy", False)
            Key.DeleteValue("LastWebSockClientError", False)
        End Using
        Dim Connected As Boolean = False
        Dim Refused As Boolean = False
        Dim Checking As New Wrapper(URI:="wss://127.0.0.1:" & Port, ID:="C1")
        AddHandler Checking.ClientConnected, Sub(URL) Connected = True
        AddHandler Checking.ClientDisconnected, Sub() Refused = True
        ' Under the default policy the self-signed certificate is expected to be refused, which
        ' shows as ClientDisconnected without ClientConnected.
        Assert.True(Peer.Within(Function() Refused), "refused")
        Thread.Sleep(500) ' lets Client_Error write the error; Mono's registry is not safe across threads
        Assert.False(Connected)
        Assert.Equal("1", Registry.GetValue(Web, "CheckSSLPolicy", ""))
        Assert.NotEqual("", Registry.GetValue(Web, "LastWebSockClientError", ""))

        ' Policy 0 is expected to let a new client accept the same self-signed certificate.
        Registry.SetValue(Web, "CheckSSLPolicy", "0")
        Dim Trusting As New Wrapper(URI:="wss://127.0.0.1:" & Port, ID:="C2")
        AddHandler Trusting.ClientConnected, Sub(URL) Connected = True
        Assert.True(Peer.Within(Function() Connected), "trusting")
        Trusting.CloseAll()
        Checking.CloseAll()
        Server.CloseAll()
    End Sub

    <Fact>
    Public Sub StopListenAndCloseAll_EndTheConnections()
        Dim Bridge As Wrapper = Nothing
        Dim Port As Integer
        Using p As Peer = Peer.Listening(Bridge, Port)
            Bridge.StopListen()
            ' StopListen is expected to drop peers that are already connected, not only to stop
            ' new ones.
            Assert.True(Peer.Within(Function() Not p.Open))
        End Using

        Dim Other As Integer = Peer.FreePort()
        Using A As Peer = Peer.Serve(Other)
            Bridge.Connect("ws://127.0.0.1:" & Other)
            Assert.Equal("My ID: DESK1", A.NextMessage())
            Dim Disconnected As Boolean = False
            AddHandler Bridge.ClientDisconnected, Sub() Disconnected = True
            Bridge.CloseAll()
            ' Checked without waiting, because CloseAll is expected to raise ClientDisconnected
            ' before it returns.
            Assert.True(Disconnected)
            Assert.True(Peer.Within(Function() Not A.Open))
            Using Late As Peer = Peer.Dial("ws://127.0.0.1:" & Port & "/")
                Assert.False(Late.Open)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Makes a self-signed certificate and adds it, with its key, to CurrentUser\My. Mono's store
    ''' hands on no private key for some RSA keys, so a new key is made until it gives one.
    ''' </summary>
    Private Shared Function ImportCertificate() As X509Certificate2
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        ' At most ten attempts; the temp folder is reused, so each attempt overwrites k.pem, c.pem
        ' and c.pfx.
        For Attempt As Integer = 1 To 10
            Run(Folder, "openssl", "req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -subj /CN=localhost -days 30")
            ' The empty export password matches the empty -p argument that certmgr is given next.
            Run(Folder, "openssl", "pkcs12 -export -in c.pem -inkey k.pem -out c.pfx -passout pass: -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
            Run(Folder, "certmgr", "-add -c -p """" My c.pfx")
            Dim Store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            Store.Open(OpenFlags.ReadOnly)
            ' The thumbprint of the newly written c.pem picks out the copy just added to the
            ' store.
            Dim Found As X509Certificate2 = Store.Certificates.Find(X509FindType.FindByThumbprint, New X509Certificate2(Path.Combine(Folder, "c.pem")).Thumbprint, False)(0)
            Store.Close()
            If Found.HasPrivateKey Then Return Found
        Next
        Throw New InvalidOperationException("CurrentUser\My gives no private key")
    End Function

    Private Shared Sub Run(Folder As String, Program As String, Arguments As String)
        Dim Info As New ProcessStartInfo(Program, Arguments) With {.WorkingDirectory = Folder, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(Info)
            ' Both streams are read to the end and go into the assertion message if the program
            ' fails.
            Dim Output As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            Assert.True(p.ExitCode = 0, Program & " " & Arguments & ": " & Output)
        End Using
    End Sub
End Class
