Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class TcpConnectionTests
    Private Shared Sub Send(stream As NetworkStream, text As String)
        Dim bytes = Encoding.Default.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
        Thread.Sleep(200) ' each write arrives as a read of its own
    End Sub

    <Fact>
    Public Sub FramingDeliversWholeMessagesOnly()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim connection As New TCPConnection(DebugMode.Off)
        connection.SpecialHandlingXMLPrefixes.Add("LOG,")
        Dim messages As New ConcurrentQueue(Of String)
        AddHandler connection.MessageReceived, Sub(sender, e) messages.Enqueue(e.MessageText)
        connection.StartConnectionAsync("localhost", DirectCast(listener.LocalEndpoint, IPEndPoint).Port, True)

        Using server = listener.AcceptTcpClient()
            Dim stream = server.GetStream()
            Send(stream, "hello wor")
            Assert.Empty(messages)
            Send(stream, "ld" & vbNullChar & "second" & vbNullChar & "third" & vbNullChar)
            Send(stream, "-dropped" & vbNullChar & "+CONNECTED" & vbNullChar & "+CONNECTED Studio A" & vbNullChar)
            Send(stream, "LOG,<lo")
            Send(stream, "g>a" & vbNullChar & "b</log>" & vbNullChar)
            WaitUntil(Function() messages.Count = 6)
            Assert.Equal("Studio A", connection.ServerInformation)
        End Using
        connection.StopConnection()
        listener.Stop()

        Assert.Equal({"hello world", "second", "third", "+CONNECTED", "+CONNECTED Studio A", "LOG,<log>a" & vbNullChar & "b</log>"}, messages)
    End Sub

    <Fact>
    Public Sub SenderSendsOneMessageToAListener()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        ' The listener keeps the link open until the send has returned: a close that comes first
        ' would end the sender's wait before its MessageSent.
        Dim sent As New ManualResetEventSlim(False)
        Dim received = Task.Run(Function()
                                    Using client = listener.AcceptTcpClient()
                                        Dim buffer(99) As Byte
                                        Dim count = client.GetStream().Read(buffer, 0, buffer.Length)
                                        sent.Wait(TimeSpan.FromSeconds(10))
                                        Return Encoding.Default.GetString(buffer, 0, count)
                                    End Using
                                End Function)

        Dim sender As New TCPConnectionMessageSender(DebugMode.Off)
        Dim result = sender.SendMessage("localhost", port, "PING", TimeSpan.FromSeconds(10), True)
        sent.Set()
        Assert.True(result)
        Assert.Equal("PING" & vbNullChar, received.Result)
        listener.Stop()
        ' A later send that finds no listener fails, whatever the earlier one did. It runs on a thread
        ' of its own: xUnit waits for what a send starts on the test's synchronization context, and
        ' the refused connect's retries can outlast the test. (Task.Run may run it on this thread.)
        Dim secondResult = True
        Dim secondSend As New Thread(Sub() secondResult = sender.SendMessage("localhost", port, "PING", TimeSpan.FromSeconds(1), True))
        secondSend.Start()
        secondSend.Join()
        Assert.False(secondResult)
    End Sub

    <Fact>
    Public Sub SenderRefusesABlankAddressAndAPortOutOfRange()
        Dim sender As New TCPConnectionMessageSender(DebugMode.Off)
        Assert.False(sender.SendMessage(" ", 6950, "PING", TimeSpan.FromSeconds(1), True))
        Assert.False(sender.SendMessage("localhost", 0, "PING", TimeSpan.FromSeconds(1), True))
        Assert.False(sender.SendMessage("localhost", 65536, "PING", TimeSpan.FromSeconds(1), True))
    End Sub
End Class
