Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports GaldeLio.MyriadPlayoutRemote6
Imports Xunit

''' <summary>
''' TCPConnection and TCPConnectionMessageSender against a listener on this machine.
''' </summary>
Public Class TcpMessagingTests

    ''' <summary>
    ''' One limit for every wait, so a broken exchange fails the test instead of hanging it.
    ''' </summary>
    Private Shared ReadOnly WaitLimit As TimeSpan = TimeSpan.FromSeconds(10)

    <Fact>
    Public Sub SendMessageDeliversTheMessageWithItsTerminator()
        ' Port 0 lets the system choose a free port, read back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim port = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
            ' Reading starts on another task before sending, so accepting the connection does not
            ' block the test thread.
            Dim received = Task.Run(Function() ReadUntilClosed(listener))

            Dim sender As New TCPConnectionMessageSender(False)
            Dim context As New WpfFreeContext()
            Dim sent As Boolean
            ' SendMessage is run through the context's Run, and its Failures are checked as empty
            ' at the end.
            context.Run(Sub() sent = sender.SendMessage("127.0.0.1", port, "PLAY 12", WaitLimit, True))

            Assert.True(sent)
            Assert.True(received.Wait(WaitLimit))
            ' The text arrives followed by a NUL character, which ends each message.
            Assert.Equal("PLAY 12" & vbNullChar, received.Result)
            Assert.Empty(context.Failures)
        Finally
            listener.Stop()
        End Try
    End Sub

    <Theory>
    <InlineData("", 5000)>
    <InlineData("127.0.0.1", 0)>
    <InlineData("127.0.0.1", 65536)>
    Public Sub SendMessageRefusesAnEmptyAddressOrAPortOutOfRange(address As String, port As Integer)
        Dim sender As New TCPConnectionMessageSender(False)
        Assert.False(sender.SendMessage(address, port, "PLAY 12", TimeSpan.FromSeconds(1), True))
    End Sub

    <Fact>
    Public Sub IncomingStreamIsCutIntoMessagesAtTheTerminatorAcrossReads()
        Using peer As New ConnectedPeer()
            ' "TW" and "O" arrive 300 milliseconds apart, yet are joined into the single message
            ' "TWO" once its NUL arrives.
            peer.Send("ONE" & vbNullChar & "TW")
            Thread.Sleep(300)
            peer.Send("O" & vbNullChar)

            Assert.Equal({"ONE", "TWO"}, peer.WaitForMessages(2))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectedLineSetsServerInformationAndDashLinesAreDropped()
        Using peer As New ConnectedPeer()
            ' The line starting with "-" never reaches MessageReceived; "+CONNECTED" lines are
            ' passed on, and the text after the prefix becomes ServerInformation.
            peer.Send("-ERR busy" & vbNullChar & "+CONNECTED Studio Server 6" & vbNullChar & "READY" & vbNullChar)

            Assert.Equal({"+CONNECTED Studio Server 6", "READY"}, peer.WaitForMessages(2))
            Assert.Equal("Studio Server 6", peer.Connection.ServerInformation)

            peer.Send("+CONNECTED" & vbNullChar & "DONE" & vbNullChar)
            Assert.Equal({"+CONNECTED", "DONE"}, peer.WaitForMessages(2))
            ' A bare "+CONNECTED" has no text after the prefix, so ServerInformation becomes
            ' empty.
            Assert.Equal("", peer.Connection.ServerInformation)
        End Using
    End Sub

    <Fact>
    Public Sub ReplyWithAnXmlPrefixIsKeptWholeUpToItsClosingTag()
        Using peer As New ConnectedPeer()
            peer.Connection.SpecialHandlingXMLPrefixes.Add("REPLY")
            ' With "REPLY" registered, the NUL before "b</Data>" does not end the message; it is
            ' kept until the closing tag, and "NEXT" follows as usual.
            peer.Send("REPLY,<Data id=""1"">a" & vbNullChar & "b</Data>" & vbNullChar & "NEXT" & vbNullChar)

            Assert.Equal({"REPLY,<Data id=""1"">a" & vbNullChar & "b</Data>", "NEXT"}, peer.WaitForMessages(2))
        End Using
    End Sub

    <Fact>
    Public Sub StartingAConnectionToAnotherServerClosesTheFirstAndReadsFromTheOther()
        Using first As New ConnectedPeer()
            first.Send("HELLO" & vbNullChar)
            Assert.Equal({"HELLO"}, first.WaitForMessages(1))

            ' Starting the first connection against a new listener must close its socket to the
            ' first server and read only from the new one.
            Using other As New ConnectedPeer(first.Connection)
                Assert.True(first.ClosedByClient())
                other.Send("READY" & vbNullChar)
                Assert.Equal({"READY"}, other.WaitForMessages(1))
                ' After a second's wait no further connection attempt may be pending on the new
                ' listener.
                Thread.Sleep(1000)
                Assert.False(other.HasAnotherConnection())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Read returns 0 only when the sender closes its end, so this returns the whole text only
    ''' after the sender disconnects.
    ''' </summary>
    Private Shared Function ReadUntilClosed(listener As TcpListener) As String
        Using client = listener.AcceptTcpClient(), stream = client.GetStream()
            Dim buffer(1023) As Byte
            Dim text As New StringBuilder()
            Dim count = stream.Read(buffer, 0, buffer.Length)
            While count > 0
                text.Append(Encoding.Default.GetString(buffer, 0, count))
                count = stream.Read(buffer, 0, buffer.Length)
            End While
            Return text.ToString()
        End Using
    End Function

    ''' <summary>
    ''' A TCPConnection connected to a listener whose accepted socket the test writes to.
    ''' </summary>
    Private NotInheritable Class ConnectedPeer
        Implements IDisposable

        Private ReadOnly _Listener As New TcpListener(IPAddress.Loopback, 0)
        Private ReadOnly _Server As TcpClient
        ''' <summary>
        ''' MessageReceived may fire on another thread, so messages go into a blocking collection
        ''' that WaitForMessages takes from with a timeout.
        ''' </summary>
        Private ReadOnly _Messages As New Concurrent.BlockingCollection(Of String)
        Private ReadOnly _Context As New WpfFreeContext()
        Public ReadOnly Connection As TCPConnection

        ''' <param name="existing">An already started connection to move to this listener.</param>
        Public Sub New(Optional existing As TCPConnection = Nothing)
            ' A passed-in connection keeps the handler added by the peer it came from as well, so
            ' its messages also reach that peer's queue.
            Connection = If(existing, New TCPConnection(False))
            _Listener.Start()
            AddHandler Connection.MessageReceived, Sub(sender, e) _Messages.Add(e.MessageText)
            ' Accepting starts before the connection is started, and the test then waits for the
            ' accept rather than for the task StartConnectionAsync returns.
            Dim accepted = _Listener.AcceptTcpClientAsync()
            _Context.Run(Sub() Connection.StartConnectionAsync("127.0.0.1", DirectCast(_Listener.LocalEndpoint, IPEndPoint).Port, True))
            Assert.True(accepted.Wait(WaitLimit))
            _Server = accepted.Result
        End Sub

        Public Sub Send(text As String)
            Dim bytes = Encoding.Default.GetBytes(text)
            _Server.GetStream().Write(bytes, 0, bytes.Length)
        End Sub

        Public Function ClosedByClient() As Boolean
            ' The timeout makes Read fail instead of blocking forever if the client keeps the
            ' socket open; a read of 0 bytes means the client closed it.
            _Server.ReceiveTimeout = CInt(WaitLimit.TotalMilliseconds)
            Return _Server.GetStream().Read(New Byte(0) {}, 0, 1) = 0
        End Function

        Public Function HasAnotherConnection() As Boolean
            Return _Listener.Pending()
        End Function

        Public Function WaitForMessages(count As Integer) As String()
            Dim result As New List(Of String)
            Dim message As String = Nothing
            ' Stops when enough messages have arrived or when one wait of WaitLimit passes with
            ' none, so fewer messages may come back and fail the caller's comparison.
            While result.Count < count AndAlso _Messages.TryTake(message, WaitLimit)
                result.Add(message)
            End While
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' The connection is stopped before the server side is closed, and the context's Failures
        ''' are checked last so errors from its work fail the test.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.StopConnection()
            _Server.Close()
            _Listener.Stop()
            Assert.Empty(_Context.Failures)
        End Sub
    End Class

End Class
