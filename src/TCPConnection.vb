Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadPlayoutRemote6.My.Resources

<NotLocalizable>
Public Class TCPConnection
    Implements INotifyPropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        'Note: VS2008 compatible version (VBC9):
        Dim handler As PropertyChangedEventHandler = PropertyChangedEvent
        If handler IsNot Nothing Then
            handler(Me, New PropertyChangedEventArgs(propName))
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Connecting
    Public Delegate Sub ConnectingEventHandler(ByVal sender As TCPConnection, ByVal e As EventArgs)

    Public Event Connecting As ConnectingEventHandler

    ' Connected
    Public Delegate Sub ConnectedEventHandler(ByVal sender As TCPConnection, ByVal e As EventArgs)

    Public Event Connected As ConnectedEventHandler

    ' Server Information Recieved
    Public Delegate Sub ServerInformationRecievedEventHandler(ByVal sender As TCPConnection, ByVal e As EventArgs)

    Public Event ServerInformationRecieved As ServerInformationRecievedEventHandler

    ' Disconnecting
    Public Delegate Sub DisconnectingEventHandler(ByVal sender As TCPConnection, ByVal e As EventArgs)

    Public Event Disconnecting As DisconnectingEventHandler

    ' Disconnected
    Public Delegate Sub DisconnectedEventHandler(ByVal sender As TCPConnection, ByVal e As EventArgs)

    Public Event Disconnected As DisconnectedEventHandler

    Public Delegate Sub RawNetworkMessageEventHandler(ByVal sender As Object, ByVal e As MessageEventArgs)

    Public Event RawNetworkMessage As RawNetworkMessageEventHandler

    Public Delegate Sub RawBytesRecievedEventHandler(ByVal sender As TCPConnection, ByVal e As BytesReceivedEventArgs)
    Public Event RawBytesRecieved As RawBytesRecievedEventHandler
    Public Delegate Sub MessageReceivedEventHandler(ByVal sender As Object, ByVal e As MessageEventArgs)

    Public Event MessageReceived As MessageReceivedEventHandler

    Public Delegate Sub MessageSentEventHandler(ByVal sender As Object, ByVal e As MessageEventArgs)

    Public Event MessageSent As MessageSentEventHandler

    Private _ServerInformation As String

    Public Property ServerInformation As String
        Get
            Return _ServerInformation
        End Get
        Protected Set(ByVal value As String)
            If _ServerInformation Is Nothing OrElse Not _ServerInformation.Equals(value) Then
                _ServerInformation = value
                NotifyPropertyChanged("ServerInformation")
            End If
        End Set
    End Property

    Public ReadOnly Property ServerName As String
        Get
            If _TcpClient Is Nothing Then
                Return ""
            End If
            Dim s = _TcpClient.Client
            ' Only a connection the OS confirms reports an address. Anything else gives "".
            If CheckSocketConnected() Then
                Try
                    Dim ipEndPoint = DirectCast(s.RemoteEndPoint, Net.IPEndPoint)
                    Return ipEndPoint.Address.ToString
                Catch ex As Exception
                    Return ""
                End Try
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property ServerRemotePort As Integer
        Get
            If _TcpClient Is Nothing Then
                ' Nothing converts to 0 for an Integer, so 0 means not connected or unknown.
                Return Nothing
            End If
            Dim s = _TcpClient.Client
            If CheckSocketConnected() Then
                Try
                    Dim ipEndPoint = DirectCast(s.RemoteEndPoint, Net.IPEndPoint)
                    Return ipEndPoint.Port
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ServerIpAddress As System.Net.IPAddress
        Get
            If _TcpClient Is Nothing Then
                Return Nothing
            End If
            Dim s = _TcpClient.Client
            If CheckSocketConnected() Then
                Try
                    Dim ipEndPoint = DirectCast(s.RemoteEndPoint, Net.IPEndPoint)
                    Return ipEndPoint.Address
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The default terminator is the NUL character. An empty terminator disables splitting.
    ''' </summary>
    Private Const DEFAULT_MESSAGETERMINATOR As String = vbNullChar

    Private _MessageTerminator As String = DEFAULT_MESSAGETERMINATOR

    Public Property MessageTerminator As String
        Get
            Return _MessageTerminator
        End Get
        Set(ByVal value As String)
            If _MessageTerminator Is Nothing OrElse Not _MessageTerminator.Equals(value) Then
                _MessageTerminator = value
                NotifyPropertyChanged("MessageTerminator")
            End If
        End Set
    End Property

    Private _AppendMessageTerminatorToSentMessages As Boolean = True

    Public Property AppendMessageTerminatorToSentMessages As Boolean
        Get
            Return _AppendMessageTerminatorToSentMessages
        End Get
        Set(ByVal value As Boolean)
            If Not _AppendMessageTerminatorToSentMessages.Equals(value) Then
                _AppendMessageTerminatorToSentMessages = value
                NotifyPropertyChanged("AppendMessageTerminatorToSentMessages")
            End If
        End Set
    End Property


    ' Special Handling XML Prefixes
    Private _SpecialHandlingXMLPrefixes As New List(Of String)()

    ''' <summary>
    ''' The list itself is exposed, so callers add or remove prefixes directly and changes apply
    ''' from the next arrival.
    ''' </summary>
    Public ReadOnly Property SpecialHandlingXMLPrefixes As List(Of String)
        Get
            Return _SpecialHandlingXMLPrefixes
        End Get
    End Property

    ' Strip Line Feeds From Messages?
    Private _StripLineFeeds As Boolean = True

    Public Property StripLineFeeds As Boolean
        Get
            Return _StripLineFeeds
        End Get
        Set(value As Boolean)
            If Not _StripLineFeeds.Equals(value) Then
                _StripLineFeeds = value
                NotifyPropertyChanged("StripLineFeeds")
            End If
        End Set
    End Property

    <Obsolete("Use LogAllMessagesToDebugFile instead", True)>
    Public Property DebugMode As DebugMode = DebugMode.Off

    Public Property LogAllMessagesToDebugFile As Boolean = False

    Public Property ReceiveBufferSize As Integer = 8192

    Public Property ReadBufferSize As Integer = 8192

    ''' <summary>
    ''' The values are ordered and the code tests "&gt;= Connected" and "&lt; Connected", so
    ''' Connected must stay the highest value for those tests to hold.
    ''' </summary>
    Public Enum StatusEnum
        Disconnected = 0 ' Not connected
        Connecting = 1 ' Trying to connect
        Connected = 2 ' Connected
    End Enum

    Public Event StatusChanged(ByVal sender As TCPConnection, ByVal e As EventArgs)

    Private _Status As StatusEnum

    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Protected Set(ByVal sd As StatusEnum)
            ' Events fire only on a real change. StatusChanged follows PropertyChanged and passes
            ' Nothing as its EventArgs.
            If Not _Status.Equals(sd) Then
                _Status = sd
                NotifyPropertyChanged("Status")
                RaiseEvent StatusChanged(Me, Nothing)
            End If
        End Set
    End Property


    Private _CancelationTokenSource As Threading.CancellationTokenSource
    Private _TcpClient As System.Net.Sockets.TcpClient

    Private _RemoteComputerAddress As String = ""
    Private _RemoteComputerPort As Integer

    ' <summary>
    ' Contains the socket's network buffer
    ' </summary>
    Private _NetworkBuffer As String = ""

    ''' <summary>
    ''' Add newMessage to the netWorkBuffer.  This function will also parse the buffer extracting any completed messages (delimited by the MessageTerminator)
    ''' </summary>
    Private Sub AddToNetworkBuffer(ByVal newMessage As String)
        If LogAllMessagesToDebugFile Then
            ' CR and LF are escaped so each arrival stays on one log line.
            Dim logString = "TCPConnection:DataArrival: " & newMessage.Replace(vbCr, "\r").Replace(vbLf, "\n")
            ___BRDebug.Append(logString)
        End If

        ' Data is appended before parsing, so a message split across reads is joined here.
        _NetworkBuffer &= newMessage

        If StripLineFeeds Then
            ' Applied to the whole buffer before any search, so line feeds can never be part of a
            ' match. Carriage returns are kept.
            _NetworkBuffer = _NetworkBuffer.Replace(vbLf, "")
        End If

        ' process the netWorkBuffer
        Do Until _NetworkBuffer = ""

            Dim delimitingText = _MessageTerminator
            Dim parseXML = False
            If SpecialHandlingXMLPrefixes.Count > 0 Then
                For Each XMLPrefix In SpecialHandlingXMLPrefixes
                    ' Only the first matching prefix is used. This StartsWith overload is
                    ' culture-sensitive and case-sensitive.
                    If _NetworkBuffer.StartsWith(XMLPrefix) Then
                        Dim cmdPos As Integer = 0
                        ParseLine(_NetworkBuffer, 0, ",", cmdPos, True)
                        ' With no command position the plain terminator is used for this message.
                        If cmdPos <= 0 Then Exit For
                        ' Mid is 1-based, so this is the trimmed text after character cmdPos.
                        Dim xmlCommand = Mid(_NetworkBuffer, cmdPos + 1).Trim
                        If xmlCommand > "" Then
                            ' workout the end tag for this command
                            Dim spacePos = InStr(xmlCommand, " ")
                            Dim tagClosePos = InStr(xmlCommand, ">")
                            ' Without ">" the tag name cannot be known yet, so the buffer is left
                            ' as it is and parsing resumes when more data arrives.
                            If tagClosePos <= 0 Then
                                ' wait for the rest of the data
                                Exit Sub
                            End If
                            Dim endTagPos = tagClosePos
                            ' The tag name ends at the first space if that comes before ">". For
                            ' "<Reply id=1>" spacePos is 7 and tagClosePos 12, so Mid returns
                            ' "Reply" and the delimiter becomes "</Reply>" followed by the
                            ' terminator.
                            If spacePos > 0 And spacePos < tagClosePos Then
                                endTagPos = spacePos
                            End If
                            Dim openTag = Mid(xmlCommand, 2, endTagPos - 2)
                            delimitingText = "</" & openTag & ">" & _MessageTerminator
                            parseXML = True
                        End If
                        Exit For
                    End If
                Next
            End If
            ' Reached only when the terminator is empty or Nothing and no XML end tag was built.
            ' The whole buffer then becomes one message, with no "+CONNECTED" check and no "-"
            ' filtering.
            If String.IsNullOrEmpty(delimitingText) Then
                ' no special handlng needed- send whole buffer contents
                Dim newMessageBuffer = _NetworkBuffer
                _NetworkBuffer = ""

                RaiseEvent MessageReceived(Me, New MessageEventArgs(newMessageBuffer))
                Exit Sub
            End If

            ' Case-insensitive, so a closing tag that differs in case from the opening tag still
            ' ends the message. Ordinal, so a NUL terminator is matched as a character.
            Dim ind = _NetworkBuffer.IndexOf(delimitingText, StringComparison.OrdinalIgnoreCase)

            ' The message is incomplete, so the buffer is kept for the next call.
            If ind < 0 Then Exit Sub
            Dim extractedMessage As String
            If parseXML Then
                ' For an XML reply the closing tag stays in the message and only the terminator is
                ' cut. With terminator NUL and buffer "X,<A>1</A>" & NUL & "rest", ind is 6 and
                ' the delimiter length 5, so the message is the first 10 characters, "X,<A>1</A>",
                ' and "rest" stays in the buffer.
                extractedMessage = _NetworkBuffer.Substring(0, ind + delimitingText.Length - _MessageTerminator.Length)
            Else
                extractedMessage = _NetworkBuffer.Substring(0, ind)
            End If
            ' Drops the message and its delimiter. The loop then parses whatever follows.
            _NetworkBuffer = _NetworkBuffer.Substring(ind + delimitingText.Length)

            Dim firstSpace = extractedMessage.IndexOf(" "c)
            If firstSpace < 0 Then
                firstSpace = Len(extractedMessage)
            End If
            ' Messages starting with "-" are removed from the buffer but never raised.
            If extractedMessage.StartsWith("-") Then
                ' ignore this for the moment!
            Else
                Dim firstTextWord = extractedMessage.Substring(0, firstSpace).ToUpper()

                Select Case firstTextWord
                    ' The first word is upper-cased, so "+connected" also matches.
                    ' ServerInformation is set before the events so handlers see the new value.
                    ' MessageReceived is still raised for this line. A line with no text after
                    ' the word gives empty ServerInformation.
                    Case "+CONNECTED"
                        Me.ServerInformation = extractedMessage.Substring(Math.Min(firstSpace + 1, extractedMessage.Length))
                        RaiseEvent ServerInformationRecieved(Me, Nothing)
                End Select
                RaiseEvent MessageReceived(Me, New MessageEventArgs(extractedMessage))
            End If
        Loop
    End Sub

    Public Event ConnectionException As Action(Of TCPConnection, Exception)

    ''' <summary>
    ''' The socket alone may not notice a dropped link, so the OS TCP table is searched for an entry
    ''' with the same local and remote endpoints, and only Established counts. Any failure,
    ''' including reading the endpoints of a closed client, returns False after a silent report.
    ''' </summary>
    Friend Function CheckSocketConnected() As Boolean
        Const METHOD_DEBUG_MODE As DebugMode = DebugMode.LogAllMessagesToDebugFile
        EnterMethod2(METHOD_DEBUG_MODE)
        ' This does NOT always detect that the socket has disconnected!
        If _TcpClient Is Nothing Then
            ExitMethod2(METHOD_DEBUG_MODE, "No TCPClient")
            Return False
        End If
        ' alternative is using connection info from Windows O/S
        ' This is important as the socket isn't always aware of dropped connections!
        Try
            Dim allConnections = IPGlobalProperties.GetIPGlobalProperties() _
                    .GetActiveTcpConnections() _
                    .Where(Function(x) x.LocalEndPoint.Equals(_TcpClient.Client.LocalEndPoint) _
                                    AndAlso x.RemoteEndPoint.Equals(_TcpClient.Client.RemoteEndPoint)).ToArray()
            If allConnections IsNot Nothing AndAlso allConnections.Length > 0 Then
                Dim connection = allConnections.First()
                If connection.State = TcpState.Established Then
                    ExitMethod2(METHOD_DEBUG_MODE, "Connection Established")
                    Return True
                Else
                    ExitMethod2(METHOD_DEBUG_MODE, "Connection not established")
                    Return False
                End If
            Else
                ExitMethod2(METHOD_DEBUG_MODE, "Could not find connection")
                Return False
            End If
        Catch ex As Exception
            ' note - we are ignoring this for the moment...
            ReportError(Nothing, "querying the connection list ", ex, True)
            ExitMethod2(METHOD_DEBUG_MODE, "exception querying connection list")
            Return False
        End Try
    End Function

#Region "Control Functions"


    ''' <summary>
    ''' Stop the working thread that Connect created, close the socket and free Winsock
    ''' </summary>
    Public Sub StopConnection()
        Const METHOD_DEBUG_MODE As DebugMode = DebugMode.LogAllMessagesToDebugFile
        EnterMethod2(METHOD_DEBUG_MODE)
        Dim paramDictionary As New Dictionary(Of String, String)
        paramDictionary.Add("status", ToInvariantString(CType(_Status, [Enum])))

        Try
            ' Raised before anything is torn down, so handlers can still use the connection. Their
            ' exceptions never stop the close.
            RaiseEvent Disconnecting(Me, Nothing)
        Catch ex As Exception
            ' ignore errors in event handler
        End Try

        Try
            ' Cancelling first stops StartConnectionAsync from reconnecting once the read loop
            ' ends. False lets every registered callback run even if one throws.
            _CancelationTokenSource?.Cancel(False)
        Catch ex As Exception
            ' ignore errors here
        End Try

        Try
            CloseNetConnection()
        Catch ex As Exception
            ' ignore errors here
        End Try
        ExitMethod2(METHOD_DEBUG_MODE)
    End Sub

    Private _CloseInProgress As Boolean = False
    Private Sub CloseNetConnection()
        Const METHOD_DEBUG_MODE As DebugMode = DebugMode.LogAllMessagesToDebugFile
        EnterMethod2(METHOD_DEBUG_MODE)

        ' Re-entrancy guard. Status and Disconnected handlers, or a read failing during a close,
        ' can call back in here.
        If _CloseInProgress Then
            ' another thread is in the process of closing the connection- it is safest to let it do
            'its work so we will exit here without doing more
            ExitMethod2(METHOD_DEBUG_MODE, "Already closing")
            Exit Sub
        End If
        _CloseInProgress = True
        Try
            ' Captured before Status is reset, so Disconnected is raised only if the link had
            ' reached Connected.
            Dim exRaise = _Status >= StatusEnum.Connected

            If _TcpClient IsNot Nothing Then
                ' get a reference for this so we can tidy up
                Dim oldTcpClient = _TcpClient
                ' stops other threads getting us while we are closing it
                If oldTcpClient Is _TcpClient Then
                    ' Cleared before shutdown so other code sees no client while the old one is
                    ' torn down.
                    _TcpClient = Nothing
                End If
                'allow for the possibility only a partial (or no) connection
                Try
                    ' Shutdown, Close and Dispose each have their own Try so one failing cannot
                    ' skip the others.
                    oldTcpClient.Client.Shutdown(SocketShutdown.Both)
                Catch ex As Exception
                    ' we don't care if this fails
                End Try
                Try
                    oldTcpClient.Close()
                Catch ex As Exception
                    ' we don't care if this fails
                End Try
                Try
                    oldTcpClient.Dispose()
                Catch ex As Exception
                    ' we don't care if this fails
                End Try
            End If

            ' Leftover partial data and server details belong to the old connection and must not
            ' carry into the next one.
            _NetworkBuffer = ""
            Me.ServerInformation = ""

            Me.Status = StatusEnum.Disconnected

            If exRaise Then
                Try
                    RaiseEvent Disconnected(Me, Nothing)
                Catch ex As Exception
                    ' ignore this
                End Try
            End If
        Catch ex As Exception
            'prevent any errors happening here propagating up the stack
        Finally
            ' Reset even after an exception so later closes are never blocked.
            _CloseInProgress = False
        End Try
        ExitMethod2(METHOD_DEBUG_MODE)
    End Sub


#End Region

    ''' <summary>
    ''' Send the given message to the remote server and return true if successful, false if failed
    ''' </summary>
    Public Function SendMessage(ByVal message As String, ByVal silentMode As Boolean) As Boolean
        Const METHOD_DEBUG_MODE As DebugMode = DebugMode.LogAllMessagesToDebugFile
        EnterMethod2(METHOD_DEBUG_MODE, $"message:'{message}'")
        If _TcpClient Is Nothing Then
            ExitMethod2(METHOD_DEBUG_MODE, "No TCPClient")
            Return False
        End If

        If _Status < StatusEnum.Connected Then
            ExitMethod2(METHOD_DEBUG_MODE, "Not connected")
            Return False
        End If

        ' The terminator is also part of the text passed to MessageSent.
        If AppendMessageTerminatorToSentMessages Then
            message &= Me.MessageTerminator
        End If

        Dim bytes As Byte()
        ' _Encoder is set only through the Encoding property. Until then Encoding.Default is used
        ' directly.
        If _Encoder Is Nothing Then
            bytes = Text.Encoding.Default.GetBytes(message)
        Else
            Dim chars = message.ToCharArray()
            ' Flush True resets the encoder after each message, so no state carries into the next
            ' send.
            ReDim bytes(_Encoder.GetByteCount(chars, 0, chars.Length, True) - 1)
            _Encoder.GetBytes(chars, 0, chars.Length, bytes, 0, True)
        End If

        Try
            Dim stream = _TcpClient.GetStream()
            If stream Is Nothing Then
                ExitMethod2(METHOD_DEBUG_MODE, "No NetworkStream")
                Return False
            End If
            stream.Write(bytes, 0, bytes.Length)
            stream.Flush()
            RaiseEvent MessageSent(Me, New MessageEventArgs(message))
            ExitMethod2(METHOD_DEBUG_MODE)
            Return True
        Catch ex As System.IO.IOException
            ' I/O errors are always reported silently, whatever silentMode says.
            ReportError(Nothing, $"IOException ", ex, True)
            ExitMethod2(METHOD_DEBUG_MODE)
            Return False
        Catch ex As ObjectDisposedException
            ' Happens when closing socket
            ExitMethod2(METHOD_DEBUG_MODE)
            ' A disposed stream during close returns False without any report.
            Return False
        Catch ex As Exception
            ReportError(
                    String.Format(GeneralResources.SendingMessageToNetwork0Text, message),
                    ex, silentMode)
            ExitMethod2(METHOD_DEBUG_MODE)
            Return False
        End Try
    End Function

    <Obsolete("Use LogAllMessagesToDebugFile overload instead", True)>
    Public Sub New(ByRef debug As DebugMode)
        Me.DebugMode = debug
    End Sub

    Public Sub New(ByVal logAllMessagesToDebugFile As Boolean)
        Me.LogAllMessagesToDebugFile = logAllMessagesToDebugFile
    End Sub

    Public Sub New(ByVal logAllMessagesToDebugFile As Boolean, ByVal encodingMethod As System.Text.Encoding)
        Me.LogAllMessagesToDebugFile = logAllMessagesToDebugFile
        ' A Nothing encoding is ignored, so the encoder and decoder stay unset and
        ' Encoding.Default is used.
        If encodingMethod IsNot Nothing Then
            Me.Encoding = encodingMethod
        End If
    End Sub

    Public Class BytesReceivedEventArgs
        Inherits EventArgs
        Public Bytes As Byte()
    End Class

    <DebuggerDisplay("{MessageText}")>
    Public NotInheritable Class MessageEventArgs
        Inherits EventArgs
        Public MessageText As String

        Public Sub New(ByVal text As String)
            Me.MessageText = text
        End Sub
    End Class

    ''' <summary>
    ''' Connect the container to the given network, port
    ''' </summary>
    Public Async Sub StartConnectionAsync(ByVal computerAddress As String, ByVal computerPort As Integer, ByVal silentMode As Boolean)
        ' As an Async Sub this hands control back to the caller at the first Await and cannot be
        ' awaited. Progress is visible only through events and Status.
        Const METHOD_DEBUG_MODE As DebugMode = DebugMode.LogAllMessagesToDebugFile
        EnterMethod2(METHOD_DEBUG_MODE, $"computerAddress:{computerAddress},computerPort:{computerPort}")

        Dim paramDictionary As New Dictionary(Of String, String)
        paramDictionary.Add("computerAddress", computerAddress)
        paramDictionary.Add("computerPort", ToInvariantString(computerPort))

        ' computerPort = Nothing is a test for 0, so port 0 or an empty address does nothing.
        If computerAddress = "" Or computerPort = Nothing Then
            ExitMethod2(METHOD_DEBUG_MODE, "No address/port")
            Exit Sub
        End If

        If _TcpClient IsNot Nothing Then
            ' Same target and really connected means there is nothing to do. Same target but not
            ' connected, or another target, means tearing down first, so the new attempt starts
            ' from Disconnected.
            If computerAddress = _RemoteComputerAddress And
                computerPort = _RemoteComputerPort Then
                ' already trying to connect to the server
                If CheckSocketConnected() AndAlso _Status = StatusEnum.Connected Then
                    ' already connected 
                    ExitMethod2(METHOD_DEBUG_MODE, "Already connecting/connected")
                    Exit Sub
                Else
                    ' in some way an attempt has failed- notify the user and
                    ' destroy the winsock control to return everything to a known state
                    StopConnection()
                End If
            Else
                ' another server- the old connection and its read loop end here
                StopConnection()
            End If
        End If

        _RemoteComputerAddress = computerAddress
        _RemoteComputerPort = computerPort

        Dim connectedOnce As Boolean = False

        ' A fresh source is created for each start. StopConnection cancels it, and that is the
        ' only way the loop below ends after a successful connect. The loop keeps its own source,
        ' so a later start that replaces the field cannot keep this loop reconnecting.
        _CancelationTokenSource = New Threading.CancellationTokenSource()
        Dim cancelationTokenSource = _CancelationTokenSource

        Do

            ' DoConnectAsync returns False on a non-retryable error or when cancelled before
            ' connecting. Either ends the whole method.
            If Not Await DoConnectAsync(cancelationTokenSource.Token, silentMode) Then
                ExitMethod2(METHOD_DEBUG_MODE, "Failed to connect, Result:False")
                Exit Sub
            End If

            connectedOnce = True

            Await DoNetworkLoopAsync(cancelationTokenSource.Token)


            ' The read loop also ends when the server closes or a read fails. Without cancellation
            ' that means reconnecting.
            If Not cancelationTokenSource.IsCancellationRequested Then Continue Do

            ' A later start that replaced the source owns the connection now, so it is left open.
            If _Status >= StatusEnum.Connected AndAlso cancelationTokenSource Is _CancelationTokenSource Then

                CloseNetConnection()

            End If

            ExitMethod2(METHOD_DEBUG_MODE, $"Was connected at least once, Result:{connectedOnce}")
            Exit Do
        Loop

    End Sub

    ''' <summary>
    ''' Asynchronously connects (or validates that we are already connected)
    ''' Returns True if successful, false if failed (and raises a ConnectionException event)
    ''' </summary>
    Private Async Function DoConnectAsync(ByVal ct As Threading.CancellationToken, ByVal silentMode As Boolean) As Task(Of Boolean)
        Const METHOD_DEBUG_MODE As DebugMode = DebugMode.LogAllMessagesToDebugFile
        EnterMethod2(METHOD_DEBUG_MODE)

        ' If the OS still lists the connection as established, the existing client is reused and
        ' only Status is brought into line.
        If CheckSocketConnected() Then
            If Status <> StatusEnum.Connected Then
                Status = StatusEnum.Connected
            End If
            ExitMethod2(METHOD_DEBUG_MODE, "Already Connected")
            Return True
        End If

        _NetworkBuffer = ""

        ' A client left by a read loop that ended without closing it is closed before it is
        ' replaced.
        _TcpClient?.Close()
        ' IPv4 only. NoDelay disables Nagle so short commands go out at once. ReceiveBufferSize is
        ' read only here, so changes apply from the next connection.
        _TcpClient = New Net.Sockets.TcpClient(AddressFamily.InterNetwork) With {
        .ReceiveBufferSize = ReceiveBufferSize,
        .NoDelay = True
        }

        Status = StatusEnum.Connecting
        Dim firstTime As Boolean = True
        ' Stops when connected, when cancelled, or when CloseNetConnection has cleared the client.
        ' Cancellation is checked only here, not during the delay or the connect call.
        Do Until (_TcpClient Is Nothing OrElse _Status >= StatusEnum.Connected) Or ct.IsCancellationRequested
            RaiseEvent Connecting(Me, Nothing)

            Try
                If firstTime Then
                    firstTime = False
                Else
                    ' Waits 750 ms between attempts. The first attempt is immediate.
                    Await Task.Delay(750)
                End If

                If _TcpClient Is Nothing Then
                    Dim debugMsg = "TcpClient is nothing, exiting loop"
                    ___BRDebug.Append(debugMsg)
                    Exit Do
                End If
                Dim debugMsg2 As String
                debugMsg2 = $"Connecting to {_RemoteComputerAddress}:{_RemoteComputerPort}"
                ___BRDebug.Append(debugMsg2)
                Await _TcpClient.ConnectAsync(_RemoteComputerAddress, _RemoteComputerPort)
                debugMsg2 = "TcpClient.ConnectAsync request has completed"
                ___BRDebug.Append(debugMsg2)
                Status = StatusEnum.Connected
                RaiseEvent Connected(Me, Nothing)

                ' note - we do not keep track of any possible remote server ID's - do we want to do this?
            Catch socketException As SocketException
                Select Case socketException.NativeErrorCode
                    ' Winsock codes: 10060 timed out, 10061 refused, 10053 aborted, 10054 reset,
                    ' 11001 host not found, 11002 try again, 11004 no data. These loop back for
                    ' another attempt and raise no error.
                    Case 10060, 10061, 10053, 10054, 11001, 11002, 11004
                        ' connection timed out/refused/aborted or no such host - retry to connect
                    Case Else
                        ' Any other socket error ends retrying. The connection is closed,
                        ' ConnectionException is raised, and then the error is reported.
                        Dim debugMsg = "Failed to connect (socketException) " & socketException.NativeErrorCode.ToString
                        ___BRDebug.Append(debugMsg)
                        CloseNetConnection()
                        RaiseEvent ConnectionException(Me, socketException)

                        ReportError(Nothing, String.Format(GeneralResources.ConnectingToTcpSocketOn01Error2Text,
                                                           _RemoteComputerAddress, _RemoteComputerPort,
                                                           socketException.NativeErrorCode), socketException, silentMode)
                        ExitMethod2(METHOD_DEBUG_MODE, "Failed with Socket Exception")
                        Return False
                End Select

            Catch generalException As Exception
                Dim debugMsg = "Failed to connect (generalException) " & generalException.ToString
                ___BRDebug.Append(debugMsg)
                CloseNetConnection()
                RaiseEvent ConnectionException(Me, generalException)

                ReportError(Nothing, String.Format(GeneralResources.GeneralExceptionConnectingTo01Text, _RemoteComputerAddress, _RemoteComputerPort), generalException, silentMode)
                ExitMethod2(METHOD_DEBUG_MODE, "Failed with General Exception")
                Return False
            End Try

        Loop

        ExitMethod2(METHOD_DEBUG_MODE, "Status: " & _Status)
        Return _Status >= StatusEnum.Connected
    End Function

    ''' <summary>
    ''' Processes the (async) network loop
    ''' Uses .NET 4 Async method
    ''' </summary>
    Private Async Function DoNetworkLoopAsync(ByVal ct As Threading.CancellationToken) As Task(Of Boolean)
        Const METHOD_DEBUG_MODE As DebugMode = DebugMode.LogAllMessagesToDebugFile
        EnterMethod2(METHOD_DEBUG_MODE)
        If _TcpClient Is Nothing Then
            ExitMethod2(METHOD_DEBUG_MODE, "No TCPClient")
            Return False
        End If
        If Not CheckSocketConnected() Then
            ExitMethod2(METHOD_DEBUG_MODE, "CheckSocketConnected returned false")
            Return False
        End If

        Dim stream As NetworkStream
        Try
            stream = _TcpClient.GetStream()
            If stream Is Nothing Then
                ExitMethod2(METHOD_DEBUG_MODE, "Couldn't get stream")
                Return False
            End If
        Catch generalException As Exception
            Dim debugMsg = "Failed to get the network data stream (generalException) " & generalException.ToString
            ___BRDebug.Append(debugMsg)
            CloseNetConnection()

            ReportError(Nothing, String.Format(GeneralResources.GeneralExceptionWhileReadingStreamForConnectionTo01Text, _RemoteComputerAddress, _RemoteComputerPort), generalException, True)
            ExitMethod2(METHOD_DEBUG_MODE, "General exception getting stream")
            Return False
        End Try
        Dim tempByteReaderSize = 0
        ' Ends when cancelled, or when CloseNetConnection has cleared the client or lowered
        ' Status.
        Do While Not ct.IsCancellationRequested AndAlso (_TcpClient IsNot Nothing AndAlso _Status >= StatusEnum.Connected)
            Try

                Dim bufferSize = ReadBufferSize
                ' Reading the full Available count drains everything queued in one read. With
                ' 20000 bytes waiting the buffer is 20000 bytes rather than ReadBufferSize.
                If _TcpClient.Available > 0 Then
                    bufferSize = _TcpClient.Available
                End If
                Dim readBuffer(bufferSize - 1) As Byte
                tempByteReaderSize = Await stream.ReadAsync(readBuffer, 0, bufferSize, ct)
                ' A zero-byte read means the peer closed the connection. Returning lets
                ' StartConnectionAsync reconnect unless it was cancelled.
                If tempByteReaderSize > 0 Then
                    ' This copies exactly the bytes read, so handlers never see the unused tail of
                    ' the buffer.
                    Dim mBuff() = readBuffer.Take(tempByteReaderSize).ToArray()

                    RaiseEvent RawBytesRecieved(Me, New BytesReceivedEventArgs With {
                                                        .Bytes = mBuff
                                                    })
                    Dim bytesString As String
                    If _Decoder IsNot Nothing Then
                        ' The Decoder keeps state between calls, so a multi-byte character split
                        ' across two reads is completed on the next read.
                        Dim chars(0 To _Decoder.GetCharCount(mBuff, 0, mBuff.Length) - 1) As Char
                        _Decoder.GetChars(mBuff, 0, mBuff.Length, chars, 0)
                        bytesString = New String(chars)
                    Else
                        bytesString = Text.Encoding.Default.GetString(mBuff)
                    End If
                    RaiseEvent RawNetworkMessage(Me, New MessageEventArgs(bytesString))
                    AddToNetworkBuffer(bytesString)
                Else
                    ' server has closed connection- report error
                    Dim debugMsg = "Read zero bytes from network stream - server terminated connection?"
                    ___BRDebug.Append(debugMsg)
                    CloseNetConnection()
                    Exit Do
                End If
            Catch stopped As Exception When ct.IsCancellationRequested
                ' StopConnection cancelled this loop and then closed its socket. A later start may
                ' already own the client, buffer and status, so none of them is touched here.
                ExitMethod2(METHOD_DEBUG_MODE, "Cancelled")
                Return True
            Catch objectDisposed As ObjectDisposedException
                ' this is raised when we close the socket from a different thread
                _NetworkBuffer = ""
                ' The buffer is cleared and no error is reported.
                ExitMethod2(METHOD_DEBUG_MODE, "ObjectDisposed exception (client termination?)")
                Return True
            Catch socketException As SocketException
                Dim debugMsg = "Failed to read data from stream (socketException) " & socketException.NativeErrorCode.ToString
                ___BRDebug.Append(debugMsg)
                ' The connection is closed for every socket error. The listed codes are only
                ' excluded from reporting. The caller ignores the result and reconnects unless
                ' cancelled.
                CloseNetConnection()
                Select Case socketException.NativeErrorCode
                    Case 10060, 10061, 10053, 10054, 11001, 11002, 11004
                        ' socketErrors "connection timed out/refused" or "connection aborted by client machine" or "no such host"
                        ' ignore these and retry to connect
                    Case Else
                        ' Unexpected read error - report it
                        ReportError(Nothing, String.Format(GeneralResources.WhileTcpSocketWasConnectedTo01Error2Text,
                                                           _RemoteComputerAddress, _RemoteComputerPort, socketException.NativeErrorCode), socketException, True)
                End Select
                ExitMethod2(METHOD_DEBUG_MODE, $"Socket Exception {socketException.NativeErrorCode}")
                Return False
            Catch generalException As Exception
                Dim debugMsg = "Failed to read data from stream (generalException) " & generalException.ToString
                ___BRDebug.Append(debugMsg)
                CloseNetConnection()
                ReportError(Nothing, String.Format(GeneralResources.GeneralExceptionWhileConnectedTo01Text,
                                                   _RemoteComputerAddress, _RemoteComputerPort), generalException, True)
                ExitMethod2(METHOD_DEBUG_MODE, "General exception")
                Return False

            End Try
        Loop

        ExitMethod2(METHOD_DEBUG_MODE, $"Success, Status:{_Status}")
        Return True
    End Function

    ''' <summary>
    ''' Send the given message to the remote server and return true if successful, false if failed
    ''' </summary>
    Public Async Function SendMessageAsync(ByVal message As String, ByVal silentMode As Boolean, ByVal ct As Threading.CancellationToken) As Task(Of Boolean)
        Const METHOD_DEBUG_MODE As DebugMode = DebugMode.LogAllMessagesToDebugFile

        Dim limitedMsg As String

        ' Nothing is rejected before logging or any state checks.
        If message Is Nothing Then
            Return False
        End If

        ' Only the logged text is shortened. A 500-character message logs 200 characters plus "...
        ' (Length: 500)", and the full message is still sent.
        limitedMsg = If(message.Length > 200, message.Substring(0, 200) & "... (Length: " & message.Length & ")", message)

        EnterMethod2(METHOD_DEBUG_MODE, $"message:'{limitedMsg}'")
        If _TcpClient Is Nothing Then
            ExitMethod2(METHOD_DEBUG_MODE, "No TCPClient")
            Return False
        End If
        If _Status < StatusEnum.Connected Then
            ExitMethod2(METHOD_DEBUG_MODE, "Not connected")
            Return False
        End If

        If AppendMessageTerminatorToSentMessages Then
            message &= Me.MessageTerminator
        End If

        Dim bytes() As Byte
        If _Encoder Is Nothing Then
            bytes = Text.Encoding.Default.GetBytes(message)
        Else
            Dim chars = message.ToCharArray()
            ReDim bytes(_Encoder.GetByteCount(chars, 0, chars.Length, True) - 1)
            _Encoder.GetBytes(chars, 0, chars.Length, bytes, 0, True)
        End If

        Try
            Dim stream As NetworkStream = _TcpClient.GetStream()
            If stream Is Nothing Then
                ExitMethod2(METHOD_DEBUG_MODE, "No NetworkStream")
                Return False
            End If
            Await stream.WriteAsync(bytes, 0, bytes.Length, ct)
            Await stream.FlushAsync(ct)
            RaiseEvent MessageSent(Me, New MessageEventArgs(message))
            ExitMethod2(METHOD_DEBUG_MODE)
            Return True
        Catch taskCancel As TaskCanceledException
            ' Cancellation is reported silently regardless of silentMode.
            ReportError(Nothing, String.Format(GeneralResources.MessageSendWasCancelled0Text, limitedMsg), taskCancel, True)
            ExitMethod2(METHOD_DEBUG_MODE)
            Return False
        Catch ex As System.IO.IOException
            ReportError(Nothing, $"IOException ", ex, True)
            ExitMethod2(METHOD_DEBUG_MODE)
            Return False
        Catch ex As ObjectDisposedException
            ' Happens when closing socket
            ExitMethod2(METHOD_DEBUG_MODE)
            Return False
        Catch ex As Exception
            ReportError(Nothing,
                        String.Format(GeneralResources.SendingMessageToNetwork0Text,
                                                   limitedMsg), ex, silentMode)
            ExitMethod2(METHOD_DEBUG_MODE)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends a message with timeout.
    ''' </summary>
    ''' <param name="message">The message.</param>
    ''' <param name="silentMode">if set to <c>true</c> [silent mode].</param>
    ''' <param name="timeout">The time to wait before considering timeout has occured.</param>
    ''' <param name="ct">The ct.</param>
    ''' <returns></returns>
    Public Async Function SendMessageWithTimeoutAsync(ByVal message As String, ByVal silentMode As Boolean,
                                                      ByVal timeout As TimeSpan,
                                                      ByVal ct As Threading.CancellationToken) As Task(Of Boolean)
        ' A zero or negative timeout sends nothing and returns False.
        If timeout <= TimeSpan.Zero Then Return False

        Dim t As Task(Of Boolean) = SendMessageAsync(message, silentMode, ct)
        Dim timeoutTask As Task = Task.Delay(timeout)
        ' The delay waits on a linked source, disposed below, so it is not left registered on a
        ' token that lives on.
        Dim cancelSource = Threading.CancellationTokenSource.CreateLinkedTokenSource(ct)
        Dim cancelTask As Task = Task.Delay(-1, cancelSource.Token) ' Seems waste, doesnt stop the cancellation.
        ' Whichever of send, timeout or cancellation finishes first wins.
        Dim t2 = Await Task.WhenAny(t, timeoutTask, cancelTask)
        cancelSource.Dispose()

        If t2 Is t Then
            Return Await t
        End If

        ' On timeout or cancellation the whole connection is stopped, and the send task is not
        ' awaited.
        StopConnection()
        If t2 Is cancelTask Then
            ' Cancellation surfaces as OperationCanceledException after the connection is stopped.
            ' A timeout returns False.
            ct.ThrowIfCancellationRequested()
        End If

        Return False
    End Function

    Private _Encoding As System.Text.Encoding = System.Text.Encoding.Default
    Private _Encoder As System.Text.Encoder
    Private _Decoder As System.Text.Decoder
    Public Property Encoding As System.Text.Encoding
        Get
            Return _Encoding
        End Get
        Set(ByVal value As System.Text.Encoding)
            ' A new encoder and decoder are made on every set, discarding any partly decoded
            ' bytes. Nothing makes both send and receive fall back to Encoding.Default.
            _Encoding = value
            If _Encoding IsNot Nothing Then
                _Encoder = _Encoding.GetEncoder()
                _Decoder = _Encoding.GetDecoder()
            Else
                _Encoder = Nothing
                _Decoder = Nothing
            End If
        End Set
    End Property

End Class
