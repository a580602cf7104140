' Runs a WebSocket server and a WebSocket client in one object, and both answer short text
' commands. Listen starts a SuperWebSocket server, using TLS with a certificate picked by
' thumbprint when one is set. Connect opens a WebSocket4Net client to the first of a
' comma-separated URI list, and while not connected a timer tries the next URI about every ten
' seconds. Text from either side goes to MessageReceived, which parses "c:"/"a:" prefixes, calls
' the card-reader and volume helpers, and sends the reply back through the last server session or
' the client. Most errors are swallowed, and the latest message is kept in LastError.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports SuperWebSocket
Imports SuperSocket
Imports SuperSocket.SocketBase
Imports SuperSocket.SocketBase.Command
Imports SuperSocket.SocketBase.Config
Imports SuperWebSocket.Protocol
Imports SuperSocket.SocketBase.Logging
Imports System.Net
Imports System.Net.Security
Imports System.Xml
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates
Imports WebSocket4Net
Imports System.Timers
Imports AudioSwitcher.AudioApi.CoreAudio
Imports System.Text

Public Class Wrapper
Public Event ClientConnected(URL As String)
Public Event ClientDisconnected()
    ''' <summary>
    ''' Sent to every new server session, and dropped when it arrives as incoming text on either
    ''' side.
    ''' </summary>
    Private Const WelcomeMessage As String = "Welcome to Selravio" & vbCrLf
    Private _port As Integer = 0
    Private WithEvents Server As WebSocketServer = Nothing
    Private WithEvents Client As WebSocket
    ''' <summary>
    ''' Holds whichever server session last connected or sent a message, so server-side replies go
    ''' only to that peer.
    ''' </summary>
    Private _session As WebSocketSession = Nothing
    Private LastError As String = ""
    Private IsListening As Boolean = False
    Private IsConnected As Boolean = False
    Private WithEvents MyTimer As Timers.Timer
    Private _uri As String = ""
    ''' <summary>
    ''' Filled by splitting a comma-separated URI string; the timer cycles through it. Entries are
    ''' not trimmed when stored.
    ''' </summary>
    Private _uris() As String = {}
    ''' <summary>
    ''' Index into _uris for the next timer retry; Client_Closed sets it to -1 so the next tick
    ''' starts again at 0.
    ''' </summary>
    Private CurrentURI As Integer = 0
    Private ConnectedURI As Integer = -1
    Private _ID As String = ""
    ''' <summary>
    ''' Makes a timer tick that arrives while an earlier one is still running return without doing
    ''' anything.
    ''' </summary>
    Private MyTimerLock As Boolean = False
    Private MyTimerLockObject As New Object
    Private _ServerCertThumb As String = ""
    Private _CheckSSLPolicy As String = ""
    ''' <summary>
    ''' Caches the setting as "1" or "0". Any other value is reloaded through RegistryRW_STR, and if
    ''' it is still invalid it becomes "1" and "1" is written back, so checking is on by default.
    ''' </summary>
    Private ReadOnly Property CheckSSLPolicy As Boolean
        Get
            If _CheckSSLPolicy <> "1" And _CheckSSLPolicy <> "0" Then
                _CheckSSLPolicy = Trim$(RegistryRW_STR("HKCU\Software\Selravio\web\CheckSSLPolicy", True, False))
            End If
            If _CheckSSLPolicy <> "1" And _CheckSSLPolicy <> "0" Then
                _CheckSSLPolicy = "1"
                RegistryRW_STR("HKCU\Software\Selravio\web\CheckSSLPolicy", True, True) = "1"
            End If
            If _CheckSSLPolicy = "1" Then Return True Else Return False
        End Get
    End Property
    ''' <summary>
    ''' Same logic as CheckSSLPolicy without the cache: myVal starts empty, so the first test always
    ''' reloads the stored value.
    ''' </summary>
    Private Shared ReadOnly Property Check_SSLPolicy As Boolean
        Get
            Dim myVal As String = ""
            If myVal <> "1" And myVal <> "0" Then
                myVal = Trim$(RegistryRW_STR("HKCU\Software\Selravio\web\CheckSSLPolicy", True, False))
            End If
            If myVal <> "1" And myVal <> "0" Then
                myVal = "1"
                RegistryRW_STR("HKCU\Software\Selravio\web\CheckSSLPolicy", True, True) = "1"
            End If
            If myVal = "1" Then Return True Else Return False
        End Get
    End Property
    ''' <summary>
    ''' Closes only the current session and leaves the server running; CloseAll also stops the
    ''' server.
    ''' </summary>
    Public Sub StopListen()

        On Error Resume Next
        If IsListening = True Then
            _session.Close()
            _session = Nothing
            IsListening = False
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' A positive Port replaces the stored port, so a later Listen() with no argument reuses it;
    ''' with no port set, nothing is started.
    ''' </summary>
    Public Sub Listen(Optional Port As Integer = 0)
        Try
            If Port > 0 Then _port = Port
            If _port > 0 Then
                Dim serverConfig As New SuperSocket.SocketBase.Config.ServerConfig
                serverConfig.Port = _port
                serverConfig.KeepAliveInterval = 30
                serverConfig.Mode = SocketMode.Tcp
                serverConfig.MaxConnectionNumber = 100
                serverConfig.Ip = "Any"
                serverConfig.MaxRequestLength = 100000
                serverConfig.Name = "Selravio WebSocket Server"
                ' Spaces are removed from the thumbprint, so "ab cd" and "abcd" select the same
                ' certificate from the CurrentUser "My" store.
                If _ServerCertThumb Is Nothing Then _ServerCertThumb = ""
                _ServerCertThumb = Replace(_ServerCertThumb, " ", "")
                If Trim(_ServerCertThumb) <> "" Then
                    Dim mycert As New SuperSocket.SocketBase.Config.CertificateConfig
                    mycert.StoreLocation = System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser
                    mycert.StoreName = "My"
                    mycert.Thumbprint = _ServerCertThumb
                    mycert.ClientCertificateRequired = True
                    serverConfig.Certificate = mycert
                    serverConfig.Security = "Tls"
                End If
                Server = New WebSocketServer
                ' IsListening becomes true only if both Setup and Start succeed; any exception
                ' just stores its message.
                If Server.Setup(serverConfig) Then
                    IsListening = Server.Start()
                End If
            End If
        Catch ex As Exception
            LastError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' When the policy setting is "0" every certificate is accepted; otherwise only one with no
    ''' policy errors.
    ''' </summary>
    Private Function ValidateRemoteCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal policyErrors As SslPolicyErrors) As Boolean
        On Error Resume Next
        If Not CheckSSLPolicy Then Return True
        If policyErrors = SslPolicyErrors.None Then Return True Else Return False
    End Function
    Public Sub Connect(URI As String)
        Try
            If URI Is Nothing Then URI = ""
            If URI <> "" Then
                If _uris.Length < 1 Or (InStr(URI, ",") > 0) Then
                    _uris = Split(URI, ",")
                    URI = Trim(_uris(0))
                    _uri = URI
                End If

                ' Sets a process-wide callback, not one limited to this client.
                ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateRemoteCertificate

                If Right(URI, 1) <> "/" Then URI += "/"
                If Client IsNot Nothing Then
                    ' Client is cleared before the old socket is closed: assigning a WithEvents
                    ' field unhooks its handlers, so the old socket's Closed event does not reach
                    ' Client_Closed.
                    Dim Pending As WebSocket = Client
                    Client = Nothing
                    Pending.Close()
                End If
                Client = New WebSocket(URI)
                Client.AutoSendPingInterval = 30
                ' These flags mirror ValidateRemoteCertificate for the WebSocket4Net connection.
                If CheckSSLPolicy = False Then
                    Client.Security.AllowCertificateChainErrors = True
                    Client.Security.AllowNameMismatchCertificate = True
                    Client.Security.AllowUnstrustedCertificate = True
                Else
                    Client.Security.AllowCertificateChainErrors = False
                    Client.Security.AllowNameMismatchCertificate = False
                    Client.Security.AllowUnstrustedCertificate = False
                End If

                Client.Open()
            End If
        Catch ex As Exception
            LastError = ex.Message
        End Try
    End Sub
    Public Sub Connectold(TargetServer As String, Optional Port As Integer = 0)
        If TargetServer Is Nothing Then TargetServer = ""
        If Port < 1 Then Port = _port
        If TargetServer <> "" And Port > 0 Then
            Try
                Dim theuri As String = "ws://" & TargetServer & ":" & Port & "/"
                If theuri Is Nothing Then theuri = ""
                If theuri <> "" Then
                    If Right(theuri, 1) <> "/" Then theuri += "/"
                    Client = New WebSocket(theuri)
                    Client.Open()
                End If
            Catch ex As Exception
                LastError = ex.Message
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Errors are swallowed here, so a failed Listen or Connect still leaves a usable object. The
    ''' timer is started even with no URI; its first tick then stops it if _uri is empty.
    ''' </summary>
    Public Sub New(Optional Port As Integer = 0, Optional URI As String = "", Optional ID As String = "", Optional ServerCertThumb As String = "")
        On Error Resume Next
        _ID = ID
        _ServerCertThumb = ServerCertThumb
        If Port > 0 Then _port = Port
        If URI Is Nothing Then URI = ""
        If _port > 0 Then Listen(_port)
        If Trim(URI) <> "" Then Connect(URI)
        MyTimer = New Timers.Timer(9999)
        MyTimer.Start()
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Each new connection replaces _session, so replies go to the newest peer. The ID line follows
    ''' the welcome text only when an ID was given.
    ''' </summary>
    Private Sub Server_NewSessionConnected(ByVal session As WebSocketSession) Handles Server.NewSessionConnected
        On Error Resume Next
        _session = session
        session.Send(WelcomeMessage)
        If Trim(_ID) <> "" Then session.Send("My ID: " & _ID)
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Empty text and the welcome text are ignored; everything else is handled with FromServer =
    ''' True.
    ''' </summary>
    Private Sub Server_NewMessageReceived(ByVal session As WebSocketSession, ByVal value As String) Handles Server.NewMessageReceived
        On Error Resume Next
        _session = session
        Dim myData As String = value
        If myData Is Nothing Then myData = ""
        If myData <> "" Then
            If myData <> WelcomeMessage Then
                MessageReceived(myData, True)
            End If
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Clears the reply target whichever session closed, even if another is still open.
    ''' </summary>
    Private Sub Server_SessionClosed(ByVal session As WebSocketSession, ByVal value As CloseReason) Handles Server.SessionClosed
        Try
            _session = Nothing
        Catch ex As Exception
            LastError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Marks the client connected, which stops the timer's retries, and reports _uri rather than
    ''' the slash-suffixed address.
    ''' </summary>
    Private Sub Client_Opened(sender As Object, e As EventArgs) Handles Client.Opened
        On Error Resume Next
        IsConnected = True
        ConnectedURI = CurrentURI
        If Trim(_ID) <> "" Then Client.Send("My ID: " & _ID)
        RaiseEvent ClientConnected(_uri)
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Any non-empty message also counts as proof of connection.
    ''' </summary>
    Private Sub Client_MessageReceived(sender As Object, e As WebSocket4Net.MessageReceivedEventArgs) Handles Client.MessageReceived
        On Error Resume Next
        Dim myData As String = e.Message
        If myData Is Nothing Then myData = ""
        If myData <> "" Then
            IsConnected = True
            ConnectedURI = CurrentURI
            If myData <> WelcomeMessage Then
                MessageReceived(myData, False)
            End If
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' IsConnected is cleared on both paths, so the timer starts retrying on its next tick.
    ''' </summary>
    Private Sub Client_Closed(sender As Object, e As EventArgs) Handles Client.Closed
        Try
            Client.Close()
            IsConnected = False
        Catch ex As Exception
            LastError = ex.Message
            IsConnected = False
        End Try
        CurrentURI = -1
        RaiseEvent ClientDisconnected()
    End Sub
    ''' <summary>
    ''' Message is ByRef, so callers see it stripped of its two-character prefix. Text without a
    ''' "c:" or "a:" prefix gets no reply.
    ''' </summary>
    Public Sub MessageReceived(ByRef Message As String, ByVal FromServer As Boolean)
        On Error Resume Next
        Dim TheReturn As String = ""
        If Message Is Nothing Then Message = ""
        If Message <> "" Then
            ' The prefix test ignores case, so "C:" and "A:" also match.
            Dim myTopChar As String = LCase$(Trim(Left(Message, 2)))
            If myTopChar = "c:" Or myTopChar = "a:" Then
                Message = Strings.Right(Message, Len(Message) - 2)
                ' "a:hello" replies "hello" without running any command.
                If myTopChar = "a:" Then ' Direct Ask Command
                    TheReturn = Message
                    GoTo redir
                End If
                If myTopChar = "c:" Then ' ask command
                    ' A command without a colon is a single word; unknown words are echoed back.
                    If InStr(Message, ":") < 1 Then
                        Select Case LCase(Message)
                            Case "serials"
                                TheReturn = HealthCardReader.CardSerials()
                                If Trim(TheReturn) = "" Then TheReturn = "NoCard"
                            Case "readers"
                                TheReturn = HealthCardReader.Readers()
                                If Trim(TheReturn) = "" Then TheReturn = "NoReader"
                            Case "volume"
                                TheReturn = CStr(Multimedia.Volume)
                            Case Else
                                TheReturn = Message ' just send back whatever if no command
                        End Select
                    Else
                        ' With a colon the first field is the command name and the rest are
                        ' arguments: "egk:1:0:1234" gives SFID "1", reader 0 and PIN "1234". A
                        ' missing or non-numeric field raises an error that Resume Next skips.
                        ' Err.Number is then nonzero, the card call is skipped, and the reply
                        ' becomes "NoData".
                        Dim Splitted() As String = Split(Message, ":")
                        Splitted(0) = LCase(Trim(Splitted(0)))
                        Select Case Splitted(0)

                            Case "egk"
                                Dim mySFID As String = LCase(Trim(Splitted(1)))
                                Dim myReader As Integer = CInt(Trim(Splitted(2)))
                                Dim myPIN As String = LCase(Trim(Splitted(3)))
                                If Err.Number = 0 Then TheReturn = HealthCardReader.get_eGK_Data(mySFID, myReader, myPIN)
                                If Trim(TheReturn) = "" Then TheReturn = "NoData"
                            Case "xml"
                                Dim mySFID As String = LCase(Trim(Splitted(1)))
                                Dim myReader As Integer = CInt(Trim(Splitted(2)))
                                Dim myPIN As String = LCase(Trim(Splitted(3)))
                                If Err.Number = 0 Then TheReturn = HealthCardReader.get_eGK_Data(mySFID, myReader, myPIN)
                                If Trim(TheReturn) = "" Then TheReturn = "NoData"
                            Case "b64"
                                Dim mySFID As String = LCase(Trim(Splitted(1)))
                                Dim myReader As Integer = CInt(Trim(Splitted(2)))
                                Dim myPIN As String = LCase(Trim(Splitted(3)))
                                ' On error mydata is "", its Base64 form is "", and the reply is
                                ' "NoData".
                                Dim mydata As String = If(Err.Number = 0, HealthCardReader.get_eGK_Data(mySFID, myReader, myPIN), "")
                                TheReturn = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(mydata))
                                If Trim(TheReturn) = "" Then TheReturn = "NoData"
                            Case "record"
                                Dim mySFID As String = LCase(Trim(Splitted(1)))
                                Dim myReader As Integer = CInt(Trim(Splitted(2)))
                                ' "record" and "csv" differ only in the final Boolean passed to
                                ' get_record. Here the SFID goes in as a number and the reader as
                                ' a string.
                                If Err.Number = 0 Then TheReturn = HealthCardReader.get_record(CInt(mySFID), CStr(myReader), False)
                                If Trim(TheReturn) = "" Then TheReturn = "NoData"
                            Case "csv"
                                Dim mySFID As String = LCase(Trim(Splitted(1)))
                                Dim myReader As Integer = CInt(Trim(Splitted(2)))
                                If Err.Number = 0 Then TheReturn = HealthCardReader.get_record(CInt(mySFID), CStr(myReader), True)
                                If Trim(TheReturn) = "" Then TheReturn = "NoData"

                            Case "connect"
                                ' 1st get message minus the first cmd

                                Dim nextURI As String = Right(Message, Len(Message) - Len(Split(Message, ":")(0)) - 1)
                                DoConnectCommand(nextURI)
                                TheReturn = "OK"
                            Case Else
                                TheReturn = Message ' just send back whatever if no command
                        End Select

                    End If

                End If
            End If
        End If
redir:
        ' A server-side message goes to _session. If there is no session, ElseIf falls through to
        ' the client, so the reply may go out on the client connection when that is open.
        If TheReturn <> "" Then
            If FromServer = True And _session IsNot Nothing Then
                If _session.Connected Then
                    _session.Send(TheReturn)
                End If
            ElseIf Client IsNot Nothing Then
                If Client.State = WebSocket4Net.WebSocketState.Open Then
                    Client.Send(TheReturn)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Targets without a colon are ignored. Otherwise the old client is closed, listeners get
    ''' ClientDisconnected, and the list is rebuilt before connecting.
    ''' </summary>
    Private Sub DoConnectCommand(url As String)
        On Error Resume Next
        If InStr(url, ":") > 0 Then
            If Client IsNot Nothing Then
                Client.Close()
                Client = Nothing
            End If
            IsConnected = False
            RaiseEvent ClientDisconnected()
            _uris = Split(url, ",")
            _uri = Trim(_uris(0))
            Connect(url)
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Raises ClientDisconnected even when no client existed.
    ''' </summary>
    Public Sub CloseAll()
        On Error Resume Next
        StopListen()
        If Server IsNot Nothing Then
            Server.Stop()
            Server = Nothing
        End If
        If _session IsNot Nothing Then
            _session = Nothing
        End If
        If Client IsNot Nothing Then
            Client.Close()
            Client = Nothing
        End If
        RaiseEvent ClientDisconnected()
        IsListening = False
        IsConnected = False
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Runs about every 9.999 seconds and acts only while not connected, moving to the next URI and
    ''' reconnecting.
    ''' </summary>
    Private Sub MyTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MyTimer.Elapsed
        On Error Resume Next
        If MyTimerLock = False Then
            MyTimerLock = True
            SyncLock MyTimerLockObject
                If IsConnected = False Then
                    CurrentURI += 1
                    ' Wraps around: with two URIs, index 1 becomes 2 and then 0.
                    If CurrentURI > _uris.Length - 1 Then CurrentURI = 0
                    Err.Clear()
                    ' Err is cleared first so an empty list (index 0 out of range) is detected;
                    ' _uri is then left unchanged. Only entries containing a colon replace _uri.
                    If _uris(CurrentURI) <> "" And Err.Number = 0 Then
                        If InStr(_uris(CurrentURI), ":") > 0 Then
                            _uri = _uris(CurrentURI)
                        End If
                    End If
                    ' With no usable URI the timer stops and is not restarted anywhere in this
                    ' class.
                    If Trim(_uri) <> "" Then
                        Connect(_uri) ' Try next URI!
                    Else
                        MyTimer.Stop()
                    End If
                End If
            End SyncLock
            MyTimerLock = False
        End If
        Err.Clear()
    End Sub
    Private Sub Client_Error(sender As Object, e As SuperSocket.ClientEngine.ErrorEventArgs) Handles Client.Error
        On Error Resume Next
        If Client IsNot Nothing Then
            ' Unhooks the client before closing it: Close on a failed socket raises Error again.
            Client = Nothing
            ' Closed through sender because Client is already Nothing at this point.
            sender.Close()
        End If
        IsConnected = False
        RaiseEvent ClientDisconnected()
        ' Records the error text in LastError and also assigns it through RegistryRW_STR.
        If e.Exception.Message <> "" Then
            LastError = e.Exception.Message
            RegistryRW_STR("HKCU\Software\Selravio\web\LastWebSockClientError", True, False) = LastError
        End If
        Err.Clear()
    End Sub
End Class
