Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>TCP Connection to a remote server</summary>
Public Class TCPConnection
   Implements INotifyPropertyChanged

   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
   Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
   End Sub

#Region "Events"


   ''' <summary>Event Arguments for a Message event</summary>
   <DebuggerDisplay("{MessageText}")>
   Public NotInheritable Class MessageEventArgs
      Inherits EventArgs

      ''' <summary>Message text</summary>
      Public MessageText As String

      Public Sub New(ByVal messageText As String)
         Me.MessageText = messageText
      End Sub
   End Class


   ''' <summary>
   ''' Bytes holds only the bytes actually read, trimmed to the read count.
   ''' </summary>
   Public Class BytesReceivedEventArgs
      Inherits EventArgs

      Public Bytes As Byte()

   End Class

   ''' <summary>Raised as the Connection is started</summary>
   Public Event Connecting(ByVal sender As TCPConnection, ByVal e As EventArgs)
   ''' <summary>Raised as the Connection is connected to the remote computer</summary>
   Public Event Connected(ByVal sender As TCPConnection, ByVal e As EventArgs)
   ''' <summary>Raised when Server sends the '+CONNECTED' message when the client connects</summary>
   Public Event ServerInformationRecieved(ByVal sender As TCPConnection, ByVal e As EventArgs)
   ''' <summary>Raised as the Connection is being closed</summary>
   Public Event Disconnecting(ByVal sender As TCPConnection, ByVal e As EventArgs)
   ''' <summary>Raised as the Connection is closed</summary>
   Public Event Disconnected(ByVal sender As TCPConnection, ByVal e As EventArgs)
   ''' <summary>Raised when the raw network message arrives (including the terminator)</summary>
   Public Event RawNetworkMessage(ByVal sender As Object, ByVal e As MessageEventArgs)
   ''' <summary>
   ''' Raised with exactly the bytes read, before they are decoded and buffered.
   ''' </summary>
   Public Event RawBytesRecieved(ByVal sender As TCPConnection, ByVal e As BytesReceivedEventArgs)
   ''' <summary>
   ''' The text excludes the plain terminator, while XML messages keep their closing tag. Messages
   ''' starting with "-" are never raised.
   ''' </summary>
   Public Event MessageReceived(ByVal sender As Object, ByVal e As MessageEventArgs)
   ''' <summary>Raised when a Message has been sent to the remote computer</summary>
   Public Event MessageSent(ByVal sender As Object, ByVal e As MessageEventArgs)

#End Region

#Region "Properties"

   ''' <summary>Enumeration of the connection status </summary>
   Public Enum StatusEnum
      ''' <summary>Not Connected</summary>
      Disconnected = 0
      ''' <summary>In the process of connection</summary>
      Connecting
      ''' <summary>Fully connected</summary>
      Connected
   End Enum

   Private _ServerInformation As String
   ''' <summary>Server information provided when the connections is made</summary>
   Public Property ServerInformation As String
      Get
         Return _ServerInformation
      End Get
      Protected Set(ByVal value As String)
         ' A Nothing current value always counts as changed.
         If _ServerInformation Is Nothing OrElse Not _ServerInformation.Equals(value) Then
            _ServerInformation = value
            NotifyPropertyChanged("ServerInformation")
         End If
      End Set
   End Property

   ''' <summary>Server Name of the connected computer if connected, or blank</summary>
   Public ReadOnly Property ServerName As String
      Get
         If _TcpClient Is Nothing Then
            Return ""
         End If
         Dim sock As Socket = _TcpClient.Client
         ' Each read of this property queries the OS connection table through
         ' CheckSocketConnected.
         If CheckSocketConnected() = True Then
            Try
               Return DirectCast(sock.RemoteEndPoint, IPEndPoint).Address.ToString()
            Catch ex As Exception
               Return ""
            End Try
         Else
            Return ""
         End If
      End Get
   End Property

   ''' <summary>Server Remote Port if connected, or 0</summary>
   Public ReadOnly Property ServerRemotePort As Integer
      Get
         If _TcpClient Is Nothing Then
            Return 0
         End If
         Dim sock As Socket = _TcpClient.Client
         If CheckSocketConnected() = True Then
            Try
               Return DirectCast(sock.RemoteEndPoint, IPEndPoint).Port
            Catch ex As Exception
               Return 0
            End Try
         Else
            Return 0
         End If
      End Get
   End Property

   ''' <summary>Server IP Address if connected, or nothing</summary>
   Public ReadOnly Property ServerIpAddress As IPAddress
      Get
         If _TcpClient Is Nothing Then
            Return Nothing
         End If
         Dim sock As Socket = _TcpClient.Client
         If CheckSocketConnected() = True Then
            Try
               Return DirectCast(sock.RemoteEndPoint, IPEndPoint).Address
            Catch ex As Exception
               Return Nothing
            End Try
         Else
            Return Nothing
         End If
      End Get
   End Property

   ''' <summary>
   ''' The same terminator frames both sent and received messages.
   ''' </summary>
   Private Const DEFAULT_MESSAGETERMINATOR = vbNullChar
   Private _MessageTerminator As String = DEFAULT_MESSAGETERMINATOR
   ''' <summary>Message Terminator</summary>
   ''' <remarks>By default this is NULL character(chr(0))</remarks>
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

   ''' <summary>
   ''' The live list is returned, so callers add prefixes to it directly.
   ''' </summary>
   Private _SpecialHandlingXMLPrefixes As New List(Of String)
   ''' <summary>List of XML Prefixes to do special handling on.</summary>
   ''' <remarks>Special Handling means that anything coming in looking like XML is terminted with a /tag and </remarks>
   Public ReadOnly Property SpecialHandlingXMLPrefixes As List(Of String)
      Get
         Return _SpecialHandlingXMLPrefixes
      End Get
   End Property

   Private _StripLineFeeds As Boolean = True
   ''' <summary>Remove vbLF's from the message before processing it.</summary>
   ''' <remarks>True - Strip Line Fees
   ''' </remarks>
   Public Property StripLineFeeds As Boolean
      Get
         Return _StripLineFeeds
      End Get
      Set(ByVal value As Boolean)
         If Not _StripLineFeeds.Equals(value) Then
            _StripLineFeeds = value
            NotifyPropertyChanged("StripLineFeeds")
         End If
      End Set
   End Property

   ''' <summary>Debug Mode</summary>
   Public Property DebugMode As DebugMode = DebugMode.Off

   ''' <summary>Buffer Size value to provide to the TCP Connection</summary>
   Public Property ReceiveBufferSize As Integer = 8192

   ''' <summary>Buffer Size value to read from the network stream</summary>
   Public Property ReadBufferSize As Integer = 8192
#End Region

#Region "Connection"

   ''' <summary>
   ''' Raised after PropertyChanged for Status, with Nothing as the event arguments.
   ''' </summary>
   Public Event StatusChanged(ByVal sender As TCPConnection, ByVal e As EventArgs)

   Private _Status As StatusEnum

   ''' <summary>Current Connection/Server Status</summary>
   Public Property Status As StatusEnum
      Get
         Return _Status
      End Get
      Protected Set(ByVal value As StatusEnum)
         If Not _Status.Equals(value) Then
            _Status = value
            NotifyPropertyChanged("Status")
            RaiseEvent StatusChanged(Me, Nothing)
         End If
      End Set
   End Property

   ''' <summary>Task Cancellation Token Source for stopping gracefully the connection </summary>
   Private _CancelationTokenSource As CancellationTokenSource

   Private _TcpClient As TcpClient  'connection to the remote computer

   ''' <summary>Network buffer of recieved data that has not been handled/stripped</summary>
   Private _NetworkBuffer As String = ""
   ' -- handles incoming messages from the server connection
   Private Sub AddToNetworkBuffer(ByVal newMessage As String)
      BRDebug.Append("TCPConnection:DataArrival: " + newMessage.Replace(vbCr, "\r").Replace(vbLf, "\n"), DebugMode, DebugIndent.None)
      _NetworkBuffer &= newMessage
      If StripLineFeeds = True Then
         ' Applies to the whole accumulated buffer, so while this is True a terminator containing
         ' vbLf can never be found.
         _NetworkBuffer = _NetworkBuffer.Replace(vbLf, "")
      End If

      'checking if we have arrived a complete message
      Do Until _NetworkBuffer = ""
         'first we find the terminator character 
         Dim terminator As String = _MessageTerminator
         Dim XMLEnd As Boolean = False

         If SpecialHandlingXMLPrefixes.Count > 0 Then
            For Each prefix As String In SpecialHandlingXMLPrefixes
               If _NetworkBuffer.StartsWith(prefix) = True Then
                  Dim electedpos As Integer = 0
                  ParseLine(_NetworkBuffer, 0, ",", electedpos, True, True) 'remove the command from the beginning  
                  ' Zero means ParseLine gave no position. The buffer is then split on the plain
                  ' terminator.
                  If electedpos > 0 Then
                     Dim XMLLine As String = Mid(_NetworkBuffer, electedpos + 1).Trim
                     ' A prefix followed only by blanks also falls back to the plain terminator.
                     If XMLLine > "" Then
                        'we look for the end of the '<XMLELEMENT....>' which might be '<xmlElement />'
                        Dim elementend As Integer = InStr(XMLLine, " ")
                        Dim xmltagcompleted As Integer = InStr(XMLLine, ">")
                        If xmltagcompleted <= 0 Then
                           ' Leaving here keeps the whole buffer, so the next read re-parses this
                           ' message from its start. While a buffer begins with a listed prefix
                           ' and no '>' has arrived, nothing behind it is delivered either.
                           Exit Sub 'if the XML tag is not completed we have to wait for more data from the network
                        End If
                        Dim XMLEndPoint As Integer = xmltagcompleted
                        If elementend > 0 And elementend < xmltagcompleted Then XMLEndPoint = elementend
                        ' Worked example: XMLLine "<Item id=1>..." has its space at 6 and '>' at
                        ' 11, so XMLEndPoint is 6 and Mid gives "Item". The terminator becomes
                        ' "</Item>" plus MessageTerminator.
                        Dim XMLElement As String = Mid(XMLLine, 2, XMLEndPoint - 2)
                        terminator = "</" & XMLElement & ">" & _MessageTerminator
                        XMLEnd = True
                     End If
                  End If
                  ' Only the first matching prefix is used.
                  Exit For
               End If
            Next
         End If

         Dim message As String = ""
         'no terminator? then we empty the connection buffer
         If String.IsNullOrEmpty(terminator) = True Then
            message = _NetworkBuffer
            _NetworkBuffer = ""
            RaiseEvent MessageReceived(Me, New MessageEventArgs(message))
            Exit Do
         End If

         ' Case is ignored, so an XML closing tag matches whatever case the server uses. The
         ' comparison is ordinal, so the null character terminator is matched and not ignored.
         Dim pos As Integer = _NetworkBuffer.IndexOf(terminator, StringComparison.OrdinalIgnoreCase)
         If pos < 0 Then Exit Do 'no terminator found? we have not completed a line still


         If XMLEnd = True Then
            ' The message keeps the closing tag and drops only the plain terminator. With
            ' terminator "</Item>" & vbNullChar (8 chars), it keeps pos + 7 chars.
            message = _NetworkBuffer.Substring(0, pos + terminator.Length - _MessageTerminator.Length)
         Else
            message = _NetworkBuffer.Substring(0, pos)
         End If

         ' Both the closing tag and the plain terminator are removed from the buffer.
         _NetworkBuffer = _NetworkBuffer.Substring(pos + terminator.Length) 'strip the message out

         Dim command As String
         Dim commandpos As Integer = message.IndexOf(" "c)
         If commandpos < 0 Then commandpos = Len(message)
         ' Messages starting with "-" are removed from the buffer but never raised.
         If message.StartsWith("-") = False Then
            command = message.Substring(0, commandpos).ToUpper

            ' The command is compared upper-cased. The server information is the text after the
            ' first space, and empty when nothing follows the command.
            If command = "+CONNECTED" Then
               ServerInformation = Mid(message, commandpos + 2)
               RaiseEvent ServerInformationRecieved(Me, Nothing)
            End If
            RaiseEvent MessageReceived(Me, New MessageEventArgs(message))
         End If
      Loop
      Return
   End Sub
#End Region


#Region "Connect"


   Public Sub New(ByVal debug As DebugMode)
      Me.DebugMode = debug
   End Sub


   Private _RemoteComputerAddress As String = ""
   Private _RemoteComputerPort As Integer

   ''' <summary>Start a connect and then run a Network Loop</summary>
   ''' <param name="computerAddress">Remote computer address</param>
   ''' <param name="computerPort">Remote computer port</param>
   ''' <remarks>This will run its own lifetime, checking if it needs to reconnect, etc</remarks>
   Public Async Sub StartConnectionAsync(ByVal computerAddress As String, ByVal computerPort As Integer, ByVal silentMode As Boolean)
      BRDebug.EnterMethod2(DebugMode, $"computerAddress:{computerAddress},computerPort:{computerPort}")

      ' An empty address or port 0 returns without raising any event.
      If computerAddress = "" Or computerPort = 0 Then
         BRDebug.ExitMethod2(DebugMode, "No address/port")
         Exit Sub                           'no computer name, then do nothing
      End If

      ' An existing client is kept only for the same address and port, with an established socket
      ' and Status Connected. Anything else is stopped first, which cancels the previous
      ' lifetime's token.
      If Not _TcpClient Is Nothing Then
         If computerAddress = _RemoteComputerAddress _
         And computerPort = _RemoteComputerPort Then
            If CheckSocketConnected() = True _
            AndAlso _Status = StatusEnum.Connected Then
               BRDebug.ExitMethod2(DebugMode, "Already connecting/connected")
               Exit Sub           'nothing to do here
            End If
         End If
         StopConnection()
      End If

      'once we get this far than we are not connected (or are connecting to the wrong thing)
      _RemoteComputerAddress = computerAddress
      _RemoteComputerPort = computerPort
      Dim wasConnectedOnce As Boolean = False

      'Connecting
      _CancelationTokenSource = New CancellationTokenSource()
      ' This lifetime keeps its own token, so a later start that replaces the source cannot
      ' revive it.
      Dim ct As CancellationToken = _CancelationTokenSource.Token

      ' A successful connect runs the network loop until it ends, then connects again. A zero-byte
      ' read or a socket error therefore leads to a reconnect unless StopConnection cancelled the
      ' token. A failed DoConnectAsync ends the whole lifetime.
      Do

         Dim result As Boolean = Await DoConnectAsync(ct, silentMode)
         If Not result Then
            BRDebug.ExitMethod2(DebugMode, "Failed to connect, Result:False")
            Exit Sub
         End If
         wasConnectedOnce = True

         'Begin Network Loop
         Await DoNetworkLoopAsync(ct)
      Loop Until ct.IsCancellationRequested

      ' Closes here only if cancellation left the connection open, and only this lifetime's.
      If _Status >= StatusEnum.Connected AndAlso ct.Equals(_CancelationTokenSource.Token) Then
         CloseNetConnection()
      End If

      BRDebug.ExitMethod2(DebugMode, $"Was connected at least once, Result:{wasConnectedOnce}")

   End Sub

   ''' <summary>
   ''' Raised only for connect failures that are not retried.
   ''' </summary>
   Public Event ConnectionException As Action(Of TCPConnection, Exception)

   ''' <summary>
   ''' Looks the socket up in the OS-wide TCP table by both local and remote endpoint. Only
   ''' Established counts, and any exception counts as not connected.
   ''' </summary>
   Friend Function CheckSocketConnected() As Boolean
      BRDebug.EnterMethod2(DebugMode, "")
      If _TcpClient Is Nothing Then
         BRDebug.ExitMethod2(DebugMode, "No TCPClient")
         Return False
      End If
      Try
         'WARNING: Potential Problem with MONO support for this
         'http://stackoverflow.com/questions/17554955/detect-tcpclient-disconnection
         'might be worth trying the Alternate version here - 'Socket Poll'
         'http://stackoverflow.com/questions/2661764/how-to-check-if-a-socket-is-connected-disconnected-in-c
         Dim ActiveConnections As TcpConnectionInformation() = (From x As TcpConnectionInformation In IPGlobalProperties.GetIPGlobalProperties.GetActiveTcpConnections()
                                                               Where x.LocalEndPoint.Equals(_TcpClient.Client.LocalEndPoint) _
                                                               AndAlso x.RemoteEndPoint.Equals(_TcpClient.Client.RemoteEndPoint)).ToArray()

         If ActiveConnections IsNot Nothing _
         AndAlso ActiveConnections.Length > 0 Then
            If ActiveConnections.First.State = TcpState.Established Then
               BRDebug.ExitMethod2(DebugMode, "Connection Established")
               Return True
            Else
               BRDebug.ExitMethod2(DebugMode, "Connection not established")
               Return False
            End If
         Else
            BRDebug.ExitMethod2(DebugMode, "Could not find connection")
            Return False
         End If
      Catch ex As Exception
         BRDebug.ReportError(Nothing, "querying the connection list ", ex, True, False)
         BRDebug.ExitMethod2(DebugMode, "exception querying connection list")
         Return False
      End Try
   End Function

   Public Sub StopConnection()
      BRDebug.EnterMethod2(DebugMode.Normal, "")

      RaiseEvent Disconnecting(Me, Nothing)

      If Not _CancelationTokenSource Is Nothing Then
         ' Cancelling first makes the lifetime loop stop rather than reconnect once the network
         ' loop returns.
         _CancelationTokenSource.Cancel(False)
         CloseNetConnection()
      End If
      BRDebug.ExitMethod2(DebugMode.Normal, "")
   End Sub

   Private _CloseInProgress As Boolean
   Private Sub CloseNetConnection()
      BRDebug.EnterMethod2(DebugMode.Normal, "")
      ' CloseNetConnection is called from several paths, including inside StopConnection and the
      ' network loop. This flag stops a nested call from closing twice.
      If _CloseInProgress Then
         BRDebug.ExitMethod2(DebugMode.Normal, "Already closing")
         Exit Sub
      End If
      _CloseInProgress = True

      ' Captured before Status is reset, so Disconnected is raised only if a connection existed.
      Dim wasConnected As Boolean = _Status >= TCPConnection.StatusEnum.Connected

      If _TcpClient IsNot Nothing Then
         Dim tcpclient As TcpClient = _TcpClient
         ' Shutdown and Dispose run for a connected client, and Dispose alone for one whose
         ' connect failed. One whose connect a stop left pending is not disposed, so that connect
         ' ends quietly. Either way the field is cleared below.
         If tcpclient.Connected Then
            Try
               tcpclient.Client.Shutdown(SocketShutdown.Both)
               tcpclient.Client.Close()
            Catch ex As Exception
            End Try
            Try
               tcpclient.Dispose()
            Catch ex As Exception
            End Try
         ElseIf Not _CancelationTokenSource.IsCancellationRequested Then
            tcpclient.Dispose()
         End If
         ' Clears the field only if it still refers to the client just closed.
         If tcpclient Is _TcpClient Then
            _TcpClient = Nothing
         End If
      End If

      ' Any partial message is discarded.
      _NetworkBuffer = ""
      ServerInformation = ""
      ' StatusChanged is raised before Disconnected.
      Me.Status = StatusEnum.Disconnected
      _CloseInProgress = False
      If wasConnected Then RaiseEvent Disconnected(Me, Nothing)
      BRDebug.ExitMethod2(DebugMode.Normal, "")
   End Sub

#End Region

#Region "Network Loop"

   ''' <summary>Send a message to the remote computer</summary>
   ''' <param name="message">Message to send</param>
   ''' <remarks> a terminator is automatically added to the message</remarks>
   Public Function SendMessage(ByVal message As String, ByVal silentMode As Boolean) As Boolean
      BRDebug.EnterMethod2(DebugMode, $"message:'{message}'")
      If _TcpClient Is Nothing Then
         BRDebug.ExitMethod2(DebugMode, "No TCPClient")
         Return False
      End If

      If _Status < TCPConnection.StatusEnum.Connected Then
         BRDebug.ExitMethod2(DebugMode, "Not connected")
         Return False
      End If

      ' The terminator is appended here, so callers pass the bare command. Encoding.Default must
      ' match the receiving decode.
      Dim formattedmessage As Byte() = Encoding.Default.GetBytes(message & MessageTerminator)
      Try
         Dim netstream As NetworkStream = _TcpClient.GetStream()
         If netstream Is Nothing Then
            BRDebug.ExitMethod2(DebugMode, "No NetworkStream")
            Return False
         End If
         netstream.Write(formattedmessage, 0, formattedmessage.Length)
         netstream.Flush()
         RaiseEvent MessageSent(Me, New MessageEventArgs(message))

         BRDebug.ExitMethod2(DebugMode, "")
         Return True
      Catch ex As IOException
         BRDebug.ReportError(Nothing, String.Format("IOException "), ex, True, False)
         BRDebug.ExitMethod2(DebugMode, "")
         Return False
      Catch ex As ObjectDisposedException
         BRDebug.ExitMethod2(DebugMode, "")
         Return False
      Catch ex As Exception
         BRDebug.ReportError($"sending the message to the network '{message}'", ex, silentMode)
         BRDebug.ExitMethod2(DebugMode, "")
         Return False
      End Try
   End Function


   ''' <summary>Do not return UNLESS the connection has ended or been stopped</summary>
   ''' <returns>True if the Network Loop is ended as the connection has been stopped/completed.  False if the network loops ended due to a socket error rasing an exception that was caught</returns>
   Private Async Function DoNetworkLoopAsync(ByVal ct As CancellationToken) As Task(Of Boolean)

      BRDebug.EnterMethod2(DebugMode, "")

      If _TcpClient Is Nothing Then
         BRDebug.ExitMethod2(DebugMode, "No TCPClient")
         Return False
      End If

      If CheckSocketConnected() = False Then
         BRDebug.ExitMethod2(DebugMode, "CheckSocketConnected returned false")
         Return False
      End If

      Dim netstream As NetworkStream
      Try
         netstream = _TcpClient.GetStream()
         If netstream Is Nothing Then
            BRDebug.ExitMethod2(DebugMode, "Couldn't get stream")
            Return False
         End If
      Catch ex As Exception
         BRDebug.Append("Failed to get the network data stream (generalException) " + ex.ToString(), DebugMode.Normal, DebugIndent.None)
         CloseNetConnection()
         BRDebug.ReportError(Nothing, String.Format("(general exception) while reading the stream for the connection to '{0}:{1}' ", _RemoteComputerAddress, _RemoteComputerPort), ex, True, False)
         BRDebug.ExitMethod2(DebugMode, "General exception getting stream")
         Return False
      End Try

      While Not ct.IsCancellationRequested AndAlso _TcpClient IsNot Nothing AndAlso _Status >= StatusEnum.Connected
         Try

            ' Reads what is already waiting, or ReadBufferSize when nothing is. For example, 20000
            ' available bytes allocate a 20000-byte buffer even though ReadBufferSize is 8192.
            Dim thisread As Integer = ReadBufferSize
            If _TcpClient.Available > 0 Then
               thisread = _TcpClient.Available
            End If

            Dim buf(thisread - 1) As Byte
            Dim byteCount As Integer = Await netstream.ReadAsync(buf, 0, thisread, ct)

            ' Zero bytes means the remote side closed the stream. The loop then exits and returns
            ' True.
            If byteCount > 0 Then

               Dim trimmedBytes() As Byte = buf.Take(byteCount).ToArray()

               RaiseEvent RawBytesRecieved(Me, New BytesReceivedEventArgs() With {.Bytes = trimmedBytes})

               ' Decoded with Encoding.Default, the same encoding used for sending.
               Dim newMessage As String = System.Text.Encoding.Default.GetString(trimmedBytes)
               RaiseEvent RawNetworkMessage(Me, New MessageEventArgs(newMessage))

               AddToNetworkBuffer(newMessage)

            Else
               BRDebug.Append("Read zero bytes from network stream - server terminated connection?", DebugMode.Normal, DebugIndent.None)
               CloseNetConnection()
               Exit While
            End If
         Catch ex As ObjectDisposedException
            ' Reached when the stream is disposed during a read, for example by StopConnection
            ' closing the client.
            _NetworkBuffer = ""  'we are in the process of closing this connection, so we will lose all the incomplete messages in the network buffer
            ' -- reading the disposed network stream, so we assume that the client closed the connection or we are sutting it down
            BRDebug.ExitMethod2(DebugMode, "ObjectDisposed exception (client termination?)")
            Return True

         Catch ex As SocketException
            BRDebug.Append("Failed to read data from stream (socketException) " + ex.NativeErrorCode.ToString(), DebugMode.Normal, DebugIndent.None)

            CloseNetConnection()
            ' The listed codes are only logged. Others are reported as errors. Either way the
            ' connection is closed and False is returned.
            Select Case ex.NativeErrorCode
               Case SocketError.ConnectionAborted, SocketError.ConnectionReset, SocketError.TimedOut, SocketError.ConnectionRefused, SocketError.HostNotFound, SocketError.TryAgain, SocketError.NoData ' Connection Timed Out, Failed...
               Case Else
                  BRDebug.ReportError(Nothing, String.Format("while a TCP Socket was connected to '{0}:{1}' (Error {2})", _RemoteComputerAddress, _RemoteComputerPort, ex.NativeErrorCode), ex, True, False)
            End Select
            BRDebug.ExitMethod2(DebugMode, $"Socket Exception {ex.NativeErrorCode}")
            Return False

         Catch ex As Exception
            BRDebug.Append("Failed to read data from stream (generalException) " + ex.ToString(), DebugMode.Normal, DebugIndent.None)

            CloseNetConnection()
            BRDebug.ReportError(Nothing, String.Format("(general exception) while connected to '{0}:{1}' ", _RemoteComputerAddress, _RemoteComputerPort), ex, True, False)
            BRDebug.ExitMethod2(DebugMode, "General exception")
            Return False

         End Try
      End While

      BRDebug.ExitMethod(DebugMode, $"Success, Status:{_Status}")
      Return True
   End Function

   ''' <summary>Start an asyncronous connection and return to the calling function as soon we got positive feedback</summary>
   ''' <returns>TRUE if connect was successful. True is ALSO returned if connection is already connected DoNetworkLoop = False if any other issue causes a failure to connect</returns>
   Private Async Function DoConnectAsync(ByVal ct As CancellationToken, ByVal silentMode As Boolean) As Task(Of Boolean)

      'Query the current connection status
      BRDebug.EnterMethod2(DebugMode.Normal, "")

      ' If the OS still lists this socket as established, it is reused rather than replaced.
      If CheckSocketConnected() = True Then
         If Status <> StatusEnum.Connected Then
            Me.Status = StatusEnum.Connected
         End If
         BRDebug.ExitMethod2(DebugMode, "Already Connected")
         Return True
      End If

      _NetworkBuffer = ""

      ' A new client is created for each connect, using the current ReceiveBufferSize. NoDelay
      ' sends short commands without Nagle buffering.
      _TcpClient = New TcpClient(AddressFamily.InterNetwork) With {.ReceiveBufferSize = ReceiveBufferSize, .NoDelay = True}   'tcpclient must be initialised here

      Me.Status = StatusEnum.Connecting
      ' Keeps trying while a client exists, Status is below Connected and no cancellation is
      ' requested. Cancellation is checked only between attempts, because ConnectAsync takes no
      ' token.
      While Not ((_TcpClient Is Nothing OrElse Not _Status < TCPConnection.StatusEnum.Connected) Or ct.IsCancellationRequested)
         RaiseEvent Connecting(Me, Nothing)
         Try

            BRDebug.Append($"Connecting to {_RemoteComputerAddress}:{_RemoteComputerPort}", DebugMode.Normal, DebugIndent.None)

            Await _TcpClient.ConnectAsync(_RemoteComputerAddress, _RemoteComputerPort)

            BRDebug.Append("TcpClient.ConnectAsync request has completed", DebugMode.Normal, DebugIndent.None)

            Me.Status = StatusEnum.Connected
            RaiseEvent Connected(Me, Nothing)
         Catch ex As SocketException
            Select Case ex.NativeErrorCode
               ' The listed codes retry at once with no delay and no attempt limit. Only
               ' cancellation, another status or a different error ends the loop.
               Case SocketError.ConnectionAborted, SocketError.ConnectionReset, SocketError.TimedOut, SocketError.ConnectionRefused, SocketError.HostNotFound, SocketError.TryAgain, SocketError.NoData ' Connection refused/error
                  Continue While  'go around again
               Case Else
                  BRDebug.Append("Failed to connect (socketException) " + ex.NativeErrorCode.ToString(), DebugMode.Normal, DebugIndent.None)

                  CloseNetConnection()
                  RaiseEvent ConnectionException(Me, ex)
                  BRDebug.ReportError(Nothing, String.Format("connecting to a TCP Socket on '{0}:{1}' (Error {2})", _RemoteComputerAddress, _RemoteComputerPort, ex.NativeErrorCode), ex, silentMode, False)
            End Select

            ' Reached only for codes outside the retried list.
            BRDebug.ExitMethod2(DebugMode, "Failed with Socket Exception")
            Return False

         Catch ex As Exception
            BRDebug.Append("Failed to connect (generalException) " + ex.ToString(), DebugMode.Normal, DebugIndent.None)
            CloseNetConnection()
            RaiseEvent ConnectionException(Me, ex)
            BRDebug.ReportError(Nothing, String.Format("(general exception) connecting to '{0}:{1}'", _RemoteComputerAddress, _RemoteComputerPort), ex, silentMode, False)

            BRDebug.ExitMethod2(DebugMode, "Failed with General Exception")
            Return False

         End Try
      End While

      BRDebug.ExitMethod2(DebugMode, "Status: " & _Status)
      ' False when cancellation stopped the loop before a connection was made.
      Return (_Status >= TCPConnection.StatusEnum.Connected)
   End Function

   Public Async Function SendMessageAsync(ByVal message As String, ByVal silentMode As Boolean, ByVal ct As CancellationToken) As Task(Of Boolean)
      BRDebug.EnterMethod2(DebugMode, $"message:'{message}'")
      If _TcpClient Is Nothing Then
         BRDebug.ExitMethod2(DebugMode, "No TCPClient")
         Return False
      End If

      If _Status < TCPConnection.StatusEnum.Connected Then
         BRDebug.ExitMethod2(DebugMode, "Not connected")
         Return False
      End If

      Dim formattedmessage As Byte() = Encoding.Default.GetBytes(message & MessageTerminator)
      Try
         Dim netstream As NetworkStream = _TcpClient.GetStream()
         If netstream Is Nothing Then
            BRDebug.ExitMethod2(DebugMode, "No NetworkStream")
            Return False
         End If
         Await netstream.WriteAsync(formattedmessage, 0, formattedmessage.Length, ct)
         Await netstream.FlushAsync(ct)
         RaiseEvent MessageSent(Me, New MessageEventArgs(message))

         BRDebug.ExitMethod2(DebugMode, "")
         Return True
      Catch ex As TaskCanceledException
         BRDebug.ReportError(Nothing, String.Format("message Send was cancelled '{0}'", message), ex, True, False)
         BRDebug.ExitMethod2(DebugMode, "")
         Return False
      Catch ex As IOException
         BRDebug.ReportError(Nothing, String.Format("IOException "), ex, True, False)
         BRDebug.ExitMethod2(DebugMode, "")
         Return False
      Catch ex As ObjectDisposedException
         BRDebug.ExitMethod2(DebugMode, "")
         Return False
      Catch ex As Exception
         BRDebug.ReportError(Nothing, $"sending the message to the network '{message}'", ex, silentMode, False)
         BRDebug.ExitMethod2(DebugMode, "")
         Return False
      End Try

   End Function


#End Region


End Class
