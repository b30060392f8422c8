' Opens a line-based TCP connection, optionally wrapped in TLS, and relays each received text line
' through an event. The constructor fixes the host, port and TLS choice. Connect builds the
' socket, stream, reader and writer, then starts a reader thread. SendLine uses the shared writer,
' and Dispose tears down those same fields, which also ends the receive loop.
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates

Public Class ClientConnector

    Public Event LineReceived(line As String)
    Public Event ConnectionClosed()

    Private ReadOnly hostName As String
    Private ReadOnly portNumber As Integer
    Private ReadOnly useTls As Boolean

    Private client As TcpClient
    Private transportStream As IO.Stream
    Private reader As IO.StreamReader
    Private writer As IO.StreamWriter
    Private receiveThread As Threading.Thread
    Private disposedValue As Boolean

    Public Sub New()
        Me.New(Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Each setting takes the argument first, then an environment variable, then a default. A blank
    ''' host becomes 127.0.0.1. A missing or non-positive port becomes 7000 when its variable does
    ''' not parse as an integer.
    ''' </summary>
    Public Sub New(host As String, port As Integer?, enableTls As Boolean?)
        If Not String.IsNullOrWhiteSpace(host) Then
            hostName = host.Trim()
        Else
            hostName = Environment.GetEnvironmentVariable("PRODIGY_SERVER_HOST")
            If String.IsNullOrWhiteSpace(hostName) Then
                hostName = "127.0.0.1"
            End If
        End If

        If port.HasValue AndAlso port.Value > 0 Then
            portNumber = port.Value
        Else
            Dim parsedPort As Integer
            If Not Integer.TryParse(Environment.GetEnvironmentVariable("PRODIGY_SERVER_PORT"), parsedPort) Then
                parsedPort = 7000
            End If
            portNumber = parsedPort
        End If

        If enableTls.HasValue Then
            useTls = enableTls.Value
        Else
            Dim tlsText As String = Environment.GetEnvironmentVariable("PRODIGY_SERVER_TLS")
            ' Only "1" or "true", in any letter case, turn TLS on; an unset variable or any other
            ' text leaves it off.
            useTls = String.Equals(tlsText, "1", StringComparison.OrdinalIgnoreCase) OrElse
                     String.Equals(tlsText, "true", StringComparison.OrdinalIgnoreCase)
        End If
    End Sub

    Public ReadOnly Property Host As String
        Get
            Return hostName
        End Get
    End Property

    Public ReadOnly Property Port As Integer
        Get
            Return portNumber
        End Get
    End Property

    Public ReadOnly Property UsesTls As Boolean
        Get
            Return useTls
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return client IsNot Nothing AndAlso client.Connected
        End Get
    End Property

    Public Function Connect() As Boolean
        ' A connector released by a failed attempt may connect again, and must then be released
        ' again by Dispose.
        disposedValue = False
        Try
            client = New TcpClient()
            client.Connect(hostName, portNumber)
            transportStream = client.GetStream()

            If useTls Then
                Dim sslStream = New SslStream(transportStream, False, AddressOf ValidateServerCertificate)
                ' Authenticates against hostName, so the certificate must match the configured
                ' host; only TLS 1.2 is offered, no client certificates are sent and revocation is
                ' not checked.
                sslStream.AuthenticateAsClient(hostName, Nothing, SslProtocols.Tls12, False)
                transportStream = sslStream
            End If

            reader = New IO.StreamReader(transportStream)
            ' AutoFlush pushes each line to the network as soon as SendLine writes it.
            writer = New IO.StreamWriter(transportStream) With {.AutoFlush = True}

            ' As a background thread it does not keep the process alive; both events are raised on
            ' it, not on the caller's thread.
            receiveThread = New Threading.Thread(AddressOf ReceiveLoop)
            receiveThread.IsBackground = True
            receiveThread.Start()
            Return True
        Catch
            ' Any failure, such as a refused connection or a failed handshake, releases whatever
            ' was built so far.
            Dispose()
            Return False
        End Try
    End Function

    Public Sub SendLine(message As String)
        ' Before a successful Connect, or after Dispose, writer is Nothing and the message is
        ' dropped.
        If writer Is Nothing Then Exit Sub
        ' Stripping CR and LF keeps one call to one line on the wire: "a\r\nb" is sent as "ab"
        ' plus the line terminator.
        writer.WriteLine(message.Replace(vbCr, "").Replace(vbLf, ""))
    End Sub

    Private Sub ReceiveLoop()
        Try
            While reader IsNot Nothing
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Exit While
                RaiseEvent LineReceived(line)
            End While
        Catch
            ' Connection closed/error.
        Finally
            ' Runs after a clean end of stream or after a failed read, as when Dispose closes the
            ' stream under a blocked ReadLine.
            RaiseEvent ConnectionClosed()
        End Try
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated calls do nothing until Connect clears it.
        If Not disposedValue Then
            If disposing Then
                If writer IsNot Nothing Then
                    writer.Dispose()
                    writer = Nothing
                End If
                If reader IsNot Nothing Then
                    reader.Dispose()
                    reader = Nothing
                End If
                If transportStream IsNot Nothing Then
                    transportStream.Dispose()
                    transportStream = Nothing
                End If
                If client IsNot Nothing Then
                    client.Close()
                    client = Nothing
                End If
            End If

            disposedValue = True
        End If
    End Sub

    Public Sub Dispose()
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Function ValidateServerCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        ' When there are policy errors, the certificate is accepted only if an environment
        ' variable holds "1" or "true".
        If sslPolicyErrors = SslPolicyErrors.None Then Return True

        Dim allowInvalidText As String = Environment.GetEnvironmentVariable("PRODIGY_ALLOW_INVALID_TLS_CERT")
        Return String.Equals(allowInvalidText, "1", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(allowInvalidText, "true", StringComparison.OrdinalIgnoreCase)
    End Function
End Class
