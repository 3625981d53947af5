' Sends one text message over a TCP connection and blocks the caller until the send ends, fails or
' times out. SendMessage stores the message and mode in fields, resets a wait handle, starts the
' connection and waits. The connection's event handlers then do the work: Connected sends the
' stored text, while an exception or disconnect only releases the wait and leaves the result
' False. After each wait the connection is stopped.
Imports System.Threading
Imports GaldeLio.Common5

Public Class TCPConnectionMessageSender
  Private WithEvents _TcpConnection As TCPConnection
  Public ReadOnly Property TcpConnection As TCPConnection
    Get
      Return _TcpConnection
    End Get
  End Property

  Private _Message As String
  Private _SilentMode As Boolean
  ''' <summary>
  ''' Hands the outcome from the event handlers to the waiting SendMessage. It stays set until the
  ''' next call resets it.
  ''' </summary>
  Private ReadOnly _SendMessageCompleted As New ManualResetEventSlim(False)
  Private _SendResult As Boolean

#Region "Event Handlers for _TCPConnection"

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

  Private Async Sub _TcpConnection_Connected(sender As TCPConnection, e As EventArgs) Handles _TcpConnection.Connected
    ' Sleep a while to give the server time to set up
    Await Task.Delay(10)

    Try
      ' In VB string comparison Nothing compares as empty, so Nothing and "" both skip the send
      ' and count as success.
      If _Message > "" Then
        If Not Await sender.SendMessageAsync(_Message, _SilentMode, Nothing) Then _SendResult = False
      Else
        _SendResult = True
      End If
    Catch ex As Exception
      _SendResult = False
    Finally
      _SendMessageCompleted.Set()
    End Try
  End Sub

#End Region

  ''' <summary>
  ''' Hidden so that every instance is built with a connection.
  ''' </summary>
  Private Sub New()
  End Sub

  Public Sub New(debugMode As DebugMode)
    _TcpConnection = New TCPConnection(debugMode)
  End Sub

  Public Function SendMessage(ipAddress As String, ipPort As Integer, message As String, timeout As TimeSpan, silentMode As Boolean) As Boolean
    If String.IsNullOrWhiteSpace(ipAddress) Then Return False
    If Not IsInRange(ipPort, 1, 65535) Then Return False
    _Message = message
    _SilentMode = silentMode
    ' Clear any signal and result left from an earlier call, so this wait only ends on events
    ' from the new connection and only its send counts.
    _SendResult = False
    _SendMessageCompleted.Reset()

    ' Start connection
    _TcpConnection.StartConnectionAsync(ipAddress, ipPort, silentMode)

    ' The timeout result is ignored. On a timeout _SendResult stays False unless a handler set it
    ' first.
    _SendMessageCompleted.Wait(timeout)
    If _TcpConnection IsNot Nothing Then _TcpConnection.StopConnection()
    Return _SendResult
  End Function

  Public Sub Shutdown()
    If _TcpConnection IsNot Nothing Then
      _TcpConnection.StopConnection()
      _TcpConnection = Nothing
    End If
    ' Releases any SendMessage still blocked in Wait.
    _SendMessageCompleted.Set()
  End Sub

End Class
