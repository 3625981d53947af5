' Plain stand-in for a Playout 4 computer (a host program, not rebuilt here). Started as
' "Myriad4Server PORT FILE", it serves the station name, log, players and QAE mode held in FILE:
'   <station name="Studio A" qaeMode="live">
'     <log><item reference="101" type="Song" title="..." artist="..." duration="00:03:25"/>...</log>
'     <players><player number="1" reference="101" title="..." playing="true"/>...</players>
'   </station>
' It speaks the program's Playout 4 protocol (see Myriad4RemoteConnection): it greets with
' "+CONNECTED name" and "QAEMODE mode", answers "PLAYERS" and "LOG n", reads FILE for each answer,
' and sends all again to every client when FILE changes. Every message ends with a NUL.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Class Playout4Server
    Private ReadOnly _Listener As TcpListener
    Private ReadOnly _File As String
    Private ReadOnly _Clients As New List(Of Client)
    Private _FileWatch As Timer
    Private _LastWrite As Date

    Public Sub New(port As Integer, file As String)
        _Listener = New TcpListener(IPAddress.Any, port)
        _File = file
    End Sub

    Public Sub Start()
        _LastWrite = File.GetLastWriteTimeUtc(_File)
        _Listener.Start()
        _FileWatch = New Timer(AddressOf CheckFile, Nothing, 250, 250)
        AcceptClientsAsync()
    End Sub

    Public Sub [Stop]()
        _FileWatch.Dispose()
        _Listener.Stop()
        For Each c In ClientsNow()
            c.Connection.Close()
        Next
    End Sub

    Private Async Sub AcceptClientsAsync()
        Do
            Dim connection As TcpClient
            Try
                connection = Await _Listener.AcceptTcpClientAsync()
            Catch ex As Exception When TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is SocketException
                Return ' stopped
            End Try
            ServeAsync(New Client(connection))
        Loop
    End Sub

    Private Async Sub ServeAsync(c As Client)
        SyncLock _Clients
            _Clients.Add(c)
        End SyncLock
        Dim station = ReadStation()
        c.Send("+CONNECTED " & station.@name)
        c.Send("QAEMODE " & station.@qaeMode)

        Dim received = ""
        Dim buffer(4095) As Byte
        Try
            Do
                Dim count = Await c.Connection.GetStream().ReadAsync(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                received &= Encoding.Default.GetString(buffer, 0, count)
                Dim terminator = received.IndexOf(vbNullChar)
                While terminator >= 0
                    Answer(c, received.Substring(0, terminator))
                    received = received.Substring(terminator + 1)
                    terminator = received.IndexOf(vbNullChar)
                End While
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
            ' The client went away.
        End Try
        SyncLock _Clients
            _Clients.Remove(c)
        End SyncLock
        c.Connection.Close()
    End Sub

    Private Sub Answer(c As Client, request As String)
        Dim words = request.Split(" "c)
        Select Case words(0).ToUpperInvariant()
            Case "PLAYERS"
                c.WantsPlayers = True
                SendPlayers(c, ReadStation())
            Case "LOG"
                c.LogLines = Integer.Parse(words(1))
                SendLog(c, ReadStation())
        End Select
    End Sub

    Private Sub CheckFile(state As Object)
        Dim station As XElement
        Try
            Dim lastWrite = File.GetLastWriteTimeUtc(_File)
            If lastWrite = _LastWrite Then Return
            station = ReadStation()
            _LastWrite = lastWrite
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is XmlException
            Return ' still being written: the next look reads it
        End Try
        For Each c In ClientsNow()
            If c.WantsPlayers Then SendPlayers(c, station)
            If c.LogLines.HasValue Then SendLog(c, station)
            c.Send("QAEMODE " & station.@qaeMode)
        Next
    End Sub

    Private Sub SendPlayers(c As Client, station As XElement)
        c.Send("PLAYERS," & Root("players", station.Element("players").Elements("player")))
    End Sub

    Private Sub SendLog(c As Client, station As XElement)
        c.Send("LOG," & Root("log", station.Element("log").Elements("item").Take(c.LogLines.Value)))
    End Sub

    ''' <summary>On one line, and never self-closing: the client finds a message's end by its closing tag.</summary>
    Private Shared Function Root(name As String, children As IEnumerable(Of XElement)) As String
        Return New XElement(name, children, "").ToString(SaveOptions.DisableFormatting)
    End Function

    Private Function ReadStation() As XElement
        Return XElement.Load(_File)
    End Function

    Private Function ClientsNow() As List(Of Client)
        SyncLock _Clients
            Return _Clients.ToList()
        End SyncLock
    End Function

    Private Class Client
        Public Sub New(connection As TcpClient)
            Me.Connection = connection
        End Sub

        Public ReadOnly Property Connection As TcpClient
        Public Property WantsPlayers As Boolean
        Public Property LogLines As Integer?

        Public Sub Send(message As String)
            Dim bytes = Encoding.Default.GetBytes(message & vbNullChar)
            SyncLock Me
                Try
                    Connection.GetStream().Write(bytes, 0, bytes.Length)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                    ' The client went away; its reader ends it.
                End Try
            End SyncLock
        End Sub
    End Class
End Class

Public Module Program
    Public Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length <> 2 OrElse Not Integer.TryParse(args(0), port) OrElse Not File.Exists(args(1)) Then
            Console.Error.WriteLine("Usage: Myriad4Server PORT FILE")
            Return 1
        End If
        Dim server As New Playout4Server(port, args(1))
        server.Start()
        Console.WriteLine($"Serving {args(1)} on port {port}; Ctrl+C stops.")
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function
End Module
