' Sends one text message over a TCPConnection and blocks the caller until the send finishes, the
' connection fails or drops, or a timeout passes. SendMessage starts the connection and then waits
' on a reset event. The Connected, MessageSent, Disconnected and ConnectionException handlers, and
' Shutdown, each set that event, while the Connected and MessageSent handlers decide the Boolean
' result. Only one message is held at a time, so calls are expected one after another.
Imports System.Threading

Public Class TCPConnectionMessageSender

    Private WithEvents _TcpConnection As TCPConnection
    Private _Message As String
    Private _SilentMode As Boolean
    Private ReadOnly _SendMessageCompleted As New ManualResetEventSlim(False)
    Private _SendResult As Boolean

    Public ReadOnly Property TcpConnection As TCPConnection
        Get
            Return _TcpConnection
        End Get
    End Property

    Private Sub _TcpConnection_ConnectionException(sender As TCPConnection, exception As Exception) Handles _TcpConnection.ConnectionException
        _SendMessageCompleted.Set()
    End Sub

    Private Sub _TcpConnection_Disconnected(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.Disconnected
        _SendMessageCompleted.Set()
    End Sub

    Private Sub _TcpConnection_MessageSent(sender As Object, e As TCPConnection.MessageEventArgs) Handles _TcpConnection.MessageSent
        _SendResult = True
        _SendMessageCompleted.Set()
    End Sub

    ''' <summary>
    ''' Keeps callers from creating an instance without a connection.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Passing True makes any use of this constructor a compile error.
    ''' </summary>
    <Obsolete("Use LogAllMessagesToDebugFile overload instead", True)>
    Public Sub New(selectedDebugMode As DebugMode)
        _TcpConnection = New TCPConnection(selectedDebugMode)
    End Sub

    Public Sub New(logAllMessagesToDebugFile As Boolean)
        _TcpConnection = New TCPConnection(logAllMessagesToDebugFile)
    End Sub

    Public Function SendMessage(ipAddress As String, ipPort As Integer, message As String, timeout As TimeSpan, silentMode As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(ipAddress) Then
            Return False
        ElseIf Not ModGeneral.IsInRange(ipPort, 1, 65535) Then
            Return False
        End If

        _Message = message
        _SilentMode = silentMode
        ' Resetting the signal and the result before starting the connection keeps a signal or
        ' success left over from an earlier call from ending this wait early.
        _SendMessageCompleted.Reset()
        _SendResult = False
        _TcpConnection.StartConnectionAsync(ipAddress, ipPort, silentMode)
        ' The wait's outcome is not checked: after a timeout the result is whatever the handlers
        ' have set so far, and the connection is stopped either way.
        _SendMessageCompleted.Wait(timeout)
        ' Shutdown may have cleared the connection while this call was waiting.
        If _TcpConnection IsNot Nothing Then
            _TcpConnection.StopConnection()
        End If
        Return _SendResult
    End Function

    Public Sub Shutdown()
        If _TcpConnection IsNot Nothing Then
            _TcpConnection.StopConnection()
            _TcpConnection = Nothing
        End If
        _SendMessageCompleted.Set()
    End Sub

    Private Async Sub _TcpConnection_Connected(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.Connected
        ' Because this is an Async Sub, the handler returns to the event raiser at this first
        ' Await and sends the message afterwards.
        Await Task.Delay(10)
        Try
            ' An empty or missing message counts as success once connected. A successful send
            ' leaves the result to the MessageSent handler, while a failed or throwing send clears
            ' it.
            If _Message > "" Then
                If Not Await sender.SendMessageAsync(_Message, _SilentMode, Nothing) Then
                    _SendResult = False
                End If
            Else
                _SendResult = True
            End If
        Catch ex As Exception
            _SendResult = False
        Finally
            _SendMessageCompleted.Set()
        End Try
    End Sub

End Class
