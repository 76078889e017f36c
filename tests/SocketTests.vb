''' <summary>
''' Tests ClientWinsockObject sending to a ServerWinsockObject listener on loopback ports, with one
''' port per test so that listeners don't share traffic. A Recorder set as ParentObject turns each
''' Notify into a "sender: message" line in a blocking queue. NextHeard waits up to five seconds for
''' the next line and returns Nothing on timeout, so a lost message fails an assertion rather than
''' hanging. Every test that starts a listener stops it in Finally.
''' </summary>
Public Class SocketTests
    ''' <summary>Parent object that records each Notify as "sender: message".</summary>
    Public Class Recorder
        Public ReadOnly Heard As New Concurrent.BlockingCollection(Of String)

        Public Sub Notify(ByVal Sender As String, ByVal Message As String)
            Heard.Add(Sender & ": " & Message)
        End Sub

        Public Function NextHeard() As String
            Dim Line As String = Nothing
            Heard.TryTake(Line, 5000)
            Return Line
        End Function
    End Class

    Private Shared Function Listen(ByVal Port As Integer, ByVal Parent As Recorder) As ServerWinsockObject
        Dim Server As New ServerWinsockObject
        Server.ParentObject = Parent
        Server.StartListener(Port)
        Return Server
    End Function

    <Fact>
    Public Sub SendReachesTheListenerByAddressHostNameAndLocalhost()
        Dim Parent As New Recorder
        Dim Server = Listen(18101, Parent)
        Dim Client As New ClientWinsockObject
        Try
            For Each Machine In {"127.0.0.1", Net.Dns.GetHostName(), "localhost"}
                Client.Send(Machine, 18101, "to " & Machine)
                ' All three ways of naming the machine are expected to reach the listener from
                ' 127.0.0.1.
                Assert.Equal("127.0.0.1: to " & Machine, Parent.NextHeard())
            Next
        Finally
            Server.StopListener()
        End Try
    End Sub

    <Fact>
    Public Sub ListenerHandsEachMessageToOnMessageAndNotify()
        Dim Parent As New Recorder
        Dim Events As New Concurrent.BlockingCollection(Of String)
        Dim Server As New ServerWinsockObject
        ' OnMessage subscribers get the bare message, while ParentObject.Notify also gets the
        ' sender.
        AddHandler Server.OnMessage, Sub(Message) Events.Add(Message)
        Server.ParentObject = Parent
        Server.PortNumber = 18102
        Server.StartListener()
        Dim Client As New ClientWinsockObject
        Try
            ' The 6000-character message checks that a long message arrives whole and as one
            ' notification.
            For Each Sent In {"first", "second", New String("x"c, 6000)}
                Client.Send("LOCALHOST", 18102, Sent)
                Assert.Equal("127.0.0.1: " & Sent, Parent.NextHeard())
                Dim Raised As String = Nothing
                Assert.True(Events.TryTake(Raised, 5000))
                Assert.Equal(Sent, Raised)
            Next
        Finally
            Server.StopListener()
        End Try
    End Sub

    <Fact>
    Public Sub SendsInQuickSuccessionEachArrive()
        Dim Parent As New Recorder
        Dim Server = Listen(18106, Parent)
        Dim Client As New ClientWinsockObject
        Try
            Client.Send("127.0.0.1", 18106, "one")
            Client.Send("127.0.0.1", 18106, "two")
            ' The two lines are sorted before comparing, since the test does not require them to
            ' arrive in send order.
            Assert.Equal({"127.0.0.1: one", "127.0.0.1: two"}, {Parent.NextHeard(), Parent.NextHeard()}.OrderBy(Function(Line) Line))
        Finally
            Server.StopListener()
        End Try
    End Sub

    <Fact>
    Public Sub ConnectionClosedWithoutAMessageIsClosedByTheServer()
        Dim Server = Listen(18107, New Recorder)
        Try
            Using Quiet As New TcpClient("127.0.0.1", 18107)
                ' Shutting down only the send side ends the stream with no message. A 0-byte
                ' Receive then shows that the server closed the connection, and the timeout turns
                ' a server that keeps it open into an exception.
                Quiet.Client.Shutdown(SocketShutdown.Send)
                Quiet.Client.ReceiveTimeout = 5000
                Assert.Equal(0, Quiet.Client.Receive(New Byte(0) {}))
            End Using
        Finally
            Server.StopListener()
        End Try
    End Sub

    <Fact>
    Public Sub NonNumericPortKeepsTheLastOne()
        Dim Parent As New Recorder
        Dim Server = Listen(18103, Parent)
        Dim Client As New ClientWinsockObject
        Try
            Client.Send("LOCALHOST", 18103, "numeric")
            Assert.Equal("127.0.0.1: numeric", Parent.NextHeard())
            ' A port that is not numeric is expected to fall back to the last port used, 18103.
            Client.Send("LOCALHOST", "none", "kept")
            Assert.Equal("127.0.0.1: kept", Parent.NextHeard())
        Finally
            Server.StopListener()
        End Try
    End Sub

    <Fact>
    Public Sub SendThatNobodyHearsIsPrinted()
        Dim Output As New IO.StringWriter
        Dim Original = Console.Out
        Console.SetOut(Output)
        Try
            Dim Client As New ClientWinsockObject
            ' Nothing listens on 18104, so the send fails and is reported on the console.
            Client.Send("127.0.0.1", 18104, "lost")
            Dim Waited = Stopwatch.StartNew()
            ' Polls every 20 ms for up to five seconds, because the failure may be printed after
            ' Send returns.
            Do Until Output.ToString().Contains("Can't send:lost") OrElse Waited.ElapsedMilliseconds > 5000
                Thread.Sleep(20)
            Loop
        Finally
            Console.SetOut(Original)
        End Try
        Assert.Contains("Can't send:lost", Output.ToString())
    End Sub

    <Fact>
    Public Sub StoppedListenerDetachesItsParentRefusesConnectionsAndServesAgainOnRestart()
        Dim Parent As New Recorder
        Dim Server = Listen(18105, Parent)
        Server.StopListener()
        ' Stopping is expected to clear ParentObject, which is why it is set again before
        ' restarting.
        Assert.Null(Server.ParentObject)
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient().Connect("127.0.0.1", 18105))
        Server.ParentObject = Parent
        Server.StartListener(18105)
        Try
            Call New ClientWinsockObject().Send("127.0.0.1", 18105, "again")
            Assert.Equal("127.0.0.1: again", Parent.NextHeard())
        Finally
            Server.StopListener()
        End Try
    End Sub
End Class
