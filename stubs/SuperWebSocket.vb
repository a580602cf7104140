' Stand-in for SuperWebSocket's server, which no registry serves: only the members Wrapper calls,
' handing the work to the served package WebSocketSharp-netstandard.
Namespace SuperWebSocket
    ''' <summary>
    ''' A WebSocket server on path "/" that raises an event for each session opened, text message
    ''' received and session closed.
    ''' </summary>
    Public Class WebSocketServer
        Public Event NewSessionConnected(session As WebSocketSession)
        Public Event NewMessageReceived(session As WebSocketSession, value As String)
        Public Event SessionClosed(session As WebSocketSession, value As CloseReason)
        Private Config As ServerConfig
        Private Server As WebSocketSharp.Server.WebSocketServer

        ''' <summary>Keeps the config for Start.</summary>
        Public Function Setup(config As ServerConfig) As Boolean
            Me.Config = config
            Return config IsNot Nothing
        End Function

        ''' <summary>
        ''' Listens on the config's Ip ("Any": every address) and Port; when Security is "Tls", serves
        ''' wss with the certificate whose Thumbprint is in the config's store.
        ''' </summary>
        Public Function Start() As Boolean
            Dim Tls As Boolean = Config.Security = "Tls"
            Server = New WebSocketSharp.Server.WebSocketServer(If(Config.Ip = "Any", IPAddress.Any, IPAddress.Parse(Config.Ip)), Config.Port, Tls)
            Server.Log.Output = Sub(data, file)
                                End Sub
            If Tls Then
                Dim Store As New X509Store(Config.Certificate.StoreName, Config.Certificate.StoreLocation)
                Store.Open(OpenFlags.ReadOnly)
                Server.SslConfiguration.ServerCertificate = Store.Certificates.Find(X509FindType.FindByThumbprint, Config.Certificate.Thumbprint, False)(0)
                Store.Close()
                Server.SslConfiguration.ClientCertificateRequired = Config.Certificate.ClientCertificateRequired
            End If
            Server.AddWebSocketService(Of WebSocketSession)("/", Sub(session) session.Owner = Me)
            Server.Start()
            Return Server.IsListening
        End Function

        Public Sub [Stop]()
            If Server IsNot Nothing Then Server.Stop()
        End Sub

        Friend Sub Opened(session As WebSocketSession)
            RaiseEvent NewSessionConnected(session)
        End Sub

        Friend Sub Received(session As WebSocketSession, value As String)
            RaiseEvent NewMessageReceived(session, value)
        End Sub

        Friend Sub Closed(session As WebSocketSession)
            RaiseEvent SessionClosed(session, CloseReason.Unknown)
        End Sub
    End Class

    ''' <summary>One peer's connection to a WebSocketServer.</summary>
    Public Class WebSocketSession
        Inherits WebSocketSharp.Server.WebSocketBehavior
        Friend Owner As WebSocketServer

        Public ReadOnly Property Connected As Boolean
            Get
                Return State = WebSocketSharp.WebSocketState.Open
            End Get
        End Property

        Public Overloads Sub Send(message As String)
            MyBase.Send(message)
        End Sub

        Public Sub Close()
            Context.WebSocket.Close()
        End Sub

        Protected Overrides Sub OnOpen()
            Owner.Opened(Me)
        End Sub

        Protected Overrides Sub OnMessage(e As WebSocketSharp.MessageEventArgs)
            If e.IsText Then Owner.Received(Me, e.Data)
        End Sub

        Protected Overrides Sub OnClose(e As WebSocketSharp.CloseEventArgs)
            Owner.Closed(Me)
        End Sub
    End Class
End Namespace

Namespace SuperSocket.SocketBase
    Public Enum CloseReason
        Unknown
    End Enum

    Public Enum SocketMode
        Tcp
    End Enum
End Namespace

Namespace SuperSocket.SocketBase.Config
    ''' <summary>
    ''' What the server is started with. KeepAliveInterval, Mode, MaxConnectionNumber,
    ''' MaxRequestLength and Name are kept but not applied.
    ''' </summary>
    Public Class ServerConfig
        Public Property Ip As String
        Public Property Port As Integer
        Public Property KeepAliveInterval As Integer
        Public Property Mode As SocketMode
        Public Property MaxConnectionNumber As Integer
        Public Property MaxRequestLength As Integer
        Public Property Name As String
        Public Property Security As String
        Public Property Certificate As ICertificateConfig
    End Class

    ''' <summary>The server certificate: which store holds it, its thumbprint.</summary>
    Public Interface ICertificateConfig
        ReadOnly Property StoreLocation As StoreLocation
        ReadOnly Property StoreName As String
        ReadOnly Property Thumbprint As String
        ReadOnly Property ClientCertificateRequired As Boolean
    End Interface

    Public Class CertificateConfig
        Implements ICertificateConfig
        Public Property StoreLocation As StoreLocation Implements ICertificateConfig.StoreLocation
        Public Property StoreName As String Implements ICertificateConfig.StoreName
        Public Property Thumbprint As String Implements ICertificateConfig.Thumbprint
        Public Property ClientCertificateRequired As Boolean Implements ICertificateConfig.ClientCertificateRequired
    End Class
End Namespace
