Imports System.Threading

''' <summary>For what the connections do on their own threads.</summary>
Public Module Wait
    Public Sub WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 10)
        Dim giveUp = Date.UtcNow.AddSeconds(seconds)
        While Not condition()
            If Date.UtcNow > giveUp Then Throw New TimeoutException("The condition was not met in time.")
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>A port that nothing listens on now.</summary>
    Public Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = DirectCast(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function
End Module
