' Plays the other end of a Wrapper's WebSocket link in tests, either dialling a listening Wrapper
' or serving a port that a Wrapper dials. Both ends put each received text into Messages, which
' NextMessage and Ask take in arrival order with a timeout. In server mode the PeerSession
' registers itself on open, so Send needs a Wrapper to have connected first. Parallel test runs
' are turned off because CARD_READERS, PLAYBACK_VOLUME and the registry are shared by the whole
' process.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A test peer: a client of a listening Wrapper, or a server that a Wrapper connects to.</summary>
Public Class Peer
    Implements IDisposable
    Friend ReadOnly Messages As New BlockingCollection(Of String)
    Private Client As WebSocketSharp.WebSocket
    Private Server As WebSocketSharp.Server.WebSocketServer
    Friend Session As PeerSession
    Public ServerThumbprint As String

    ''' <summary>Connects to a listening Wrapper; wss accepts any certificate.</summary>
    Public Shared Function Dial(Url As String) As Peer
        Dim p As New Peer
        p.Client = New WebSocketSharp.WebSocket(Url)
        p.Client.Log.Output = Sub(d, f)
                              End Sub
        If Url.StartsWith("wss") Then
            ' Accepts any certificate and records its hash, so a test can compare it with the
            ' thumbprint the Wrapper was given.
            p.Client.SslConfiguration.ServerCertificateValidationCallback = Function(s, c, ch, e)
                                                                                 p.ServerThumbprint = c.GetCertHashString()
                                                                                 Return True
                                                                             End Function
        End If
        AddHandler p.Client.OnMessage, Sub(s, e) p.Messages.Add(e.Data)
        p.Client.Connect()
        Return p
    End Function

    ''' <summary>Serves ws://127.0.0.1:Port/ for a Wrapper to connect to.</summary>
    Public Shared Function Serve(Port As Integer) As Peer
        Dim p As New Peer
        p.Server = New WebSocketSharp.Server.WebSocketServer(IPAddress.Loopback, Port)
        p.Server.Log.Output = Sub(d, f)
                              End Sub
        ' Runs for every new session and ties it to this Peer; OnOpen then makes the latest
        ' session the one that Send and Open use.
        p.Server.AddWebSocketService(Of PeerSession)("/", Sub(s) s.Peer = p)
        p.Server.Start()
        Return p
    End Function

    Public ReadOnly Property Open As Boolean
        Get
            If Client IsNot Nothing Then Return Client.ReadyState = WebSocketSharp.WebSocketState.Open
            Return Session IsNot Nothing AndAlso Session.State = WebSocketSharp.WebSocketState.Open
        End Get
    End Property

    ''' <summary>The next message, or Nothing after Seconds.</summary>
    Public Function NextMessage(Optional Seconds As Integer = 10) As String
        Dim Text As String = Nothing
        ' TryTake leaves Text as Nothing when no message arrives in time; the default of 10 s
        ' waits 10000 ms.
        Messages.TryTake(Text, Seconds * 1000)
        Return Text
    End Function

    Public Sub Send(Text As String)
        If Client IsNot Nothing Then Client.Send(Text) Else Session.Say(Text)
    End Sub

    ''' <summary>Sends Text and returns the answer, or Nothing after Seconds.</summary>
    Public Function Ask(Text As String, Optional Seconds As Integer = 10) As String
        Send(Text)
        Return NextMessage(Seconds)
    End Function

    ''' <summary>Waits up to 5 s for Condition.</summary>
    Public Shared Function Within(Condition As Func(Of Boolean)) As Boolean
        ' Fifty tries 100 ms apart give about 5 s, and one last check follows the final sleep.
        For i As Integer = 1 To 50
            If Condition() Then Return True
            Thread.Sleep(100)
        Next
        Return Condition()
    End Function

    Public Shared Function FreePort() As Integer
        ' Port 0 makes the system pick a free loopback port, which is released at once so the
        ' caller can bind it.
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    ''' <summary>A Wrapper listening on a free port, and a peer past its greeting.</summary>
    Public Shared Function Listening(ByRef Bridge As Wrapper, Optional ByRef Port As Integer = 0) As Peer
        Port = FreePort()
        Bridge = New Wrapper(Port, , "DESK1")
        Dim p As Peer = Dial("ws://127.0.0.1:" & Port & "/")
        ' A listening Wrapper is expected to send the welcome line, with its CRLF, first and its
        ' ID second.
        Assert.Equal("Welcome to Selravio" & vbCrLf, p.NextMessage())
        Assert.Equal("My ID: DESK1", p.NextMessage())
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Client IsNot Nothing Then Client.Close()
        If Server IsNot Nothing Then Server.Stop()
    End Sub
End Class

Public Class PeerSession
    Inherits WebSocketSharp.Server.WebSocketBehavior
    Friend Peer As Peer

    Friend Sub Say(Text As String)
        Send(Text)
    End Sub

    Protected Overrides Sub OnOpen()
        Peer.Session = Me
    End Sub

    Protected Overrides Sub OnMessage(e As WebSocketSharp.MessageEventArgs)
        Peer.Messages.Add(e.Data)
    End Sub
End Class
