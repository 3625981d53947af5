Imports System.ComponentModel
Imports System.Globalization
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

Namespace MyriadLegacy
''' <summary>
''' Link to a Playout 4 computer over TCPConnection. Every message ends with TCPConnection's NUL
''' terminator. The server greets with "+CONNECTED station name"; the client then asks "PLAYERS"
''' and "LOG n". The server answers, and sends again whenever its state changes: "PLAYERS," with a
''' &lt;players&gt; element (one &lt;player number reference title playing&gt; each), "LOG," with a
''' &lt;log&gt; element (one &lt;item reference type title artist duration&gt; each) and
''' "QAEMODE mode".
''' </summary>
Public Class Myriad4RemoteConnection
    Implements INotifyPropertyChanged

    Private Const LOG_PREFIX As String = "LOG,"
    Private Const PLAYERS_PREFIX As String = "PLAYERS,"
    Private Const QAEMODE_PREFIX As String = "QAEMODE "

    Private WithEvents _Connection As TCPConnection = NewLink()

    ''' <summary>
    ''' Each link gets a TCPConnection of its own: one that is still closing could otherwise act on
    ''' the link that follows it.
    ''' </summary>
    Private Shared Function NewLink() As TCPConnection
        Dim link As New TCPConnection(DebugMode)
        link.SpecialHandlingXMLPrefixes.Add(LOG_PREFIX)
        link.SpecialHandlingXMLPrefixes.Add(PLAYERS_PREFIX)
        Return link
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event ConnectionStatusChanged(sender As Myriad4RemoteConnection, e As EventArgs)
    Public Event LogItemsUpdated(sender As Myriad4RemoteConnection, e As EventArgs)
    Public Event PlayersCountUpdated(sender As Myriad4RemoteConnection, e As EventArgs)

    Public Property ConnectionAddress As String = ""
    Public Property ConnectionPort As Integer

    Public ReadOnly Property ConnectionStatus As TCPConnection.StatusEnum
        Get
            Return _Connection.Status
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _Connection.Status = TCPConnection.StatusEnum.Connected
        End Get
    End Property

    Private _RemoteStationInformation As StationInfo
    Public ReadOnly Property RemoteStationInformation As StationInfo
        Get
            Return _RemoteStationInformation
        End Get
    End Property

    Private _QaeMode As DbCoreShared.QaeModeEnum
    Public ReadOnly Property QaeMode As DbCoreShared.QaeModeEnum
        Get
            Return _QaeMode
        End Get
    End Property

    ''' <summary>The server's log as it last sent it; Nothing until it has.</summary>
    Public ReadOnly Property LogItems As List(Of LogItem)

    ''' <summary>Updated in place; a new instance only when the number of players changes.</summary>
    Public ReadOnly Property MediaPlayers As New MediaPlayers

    Private _LogNumberDisplayLines As Integer = 5
    Public Property LogNumberDisplayLines As Integer
        Get
            Return _LogNumberDisplayLines
        End Get
        Set(value As Integer)
            If _LogNumberDisplayLines = value Then Return
            _LogNumberDisplayLines = value
            If IsConnected Then _Connection.SendMessage("LOG " & value.ToInvariantString(), True)
        End Set
    End Property

    Public Sub Connect(silentMode As Boolean)
        _Connection.StopConnection()
        _Connection = NewLink()
        _Connection.StartConnectionAsync(ConnectionAddress, ConnectionPort, silentMode)
    End Sub

    Public Sub Disconnect()
        _Connection.StopConnection()
    End Sub

    Public Function GetXml() As XElement
        Return New XElement("myriad4Connection", ConnectionAddress.ToXElement("address"), ConnectionPort.ToXElement("port"))
    End Function

    Public Function SetXML(x As XElement) As Boolean
        If x Is Nothing Then Return False
        ConnectionAddress = ReadSettingFromXml(x, "address", ConnectionAddress)
        ConnectionPort = ReadSettingFromXml(x, "port", ConnectionPort)
        Return True
    End Function

    Private Sub _Connection_StatusChanged(sender As TCPConnection, e As EventArgs) Handles _Connection.StatusChanged
        RaiseEvent ConnectionStatusChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub _Connection_ServerInformationRecieved(sender As TCPConnection, e As EventArgs) Handles _Connection.ServerInformationRecieved
        _RemoteStationInformation = New StationInfo With {.StationName = sender.ServerInformation}
        NotifyPropertyChanged(NameOf(RemoteStationInformation))
        ' Players first, so that the log that follows finds the players that hold its lines.
        sender.SendMessage("PLAYERS", True)
        sender.SendMessage("LOG " & LogNumberDisplayLines.ToInvariantString(), True)
    End Sub

    Private Sub _Connection_MessageReceived(sender As Object, e As TCPConnection.MessageEventArgs) Handles _Connection.MessageReceived
        Dim message = e.MessageText
        If message.StartsWith(LOG_PREFIX, StringComparison.OrdinalIgnoreCase) Then
            ReadLog(XElement.Parse(message.Substring(LOG_PREFIX.Length)))
        ElseIf message.StartsWith(PLAYERS_PREFIX, StringComparison.OrdinalIgnoreCase) Then
            ReadPlayers(XElement.Parse(message.Substring(PLAYERS_PREFIX.Length)))
        ElseIf message.StartsWith(QAEMODE_PREFIX, StringComparison.OrdinalIgnoreCase) Then
            [Enum].TryParse(message.Substring(QAEMODE_PREFIX.Length).Trim(), True, _QaeMode)
            NotifyPropertyChanged(NameOf(QaeMode))
        End If
    End Sub

    Private Sub ReadLog(log As XElement)
        Dim items As New List(Of LogItem)
        For Each item In log.Elements("item")
            Dim itemType As MyriadItemTypes
            Dim duration As TimeSpan
            [Enum].TryParse(item.@type, True, itemType)
            TimeSpan.TryParse(item.@duration, CultureInfo.InvariantCulture, duration)
            items.Add(New LogItem With {
                .LegacyReference = item.@reference,
                .ItemType = itemType,
                .MediaItem = New MediaItem With {.Title = item.@title, .Artist = item.@artist, .Duration = duration}})
        Next
        _LogItems = items
        RaiseEvent LogItemsUpdated(Me, EventArgs.Empty)
    End Sub

    Private Sub ReadPlayers(players As XElement)
        Dim elements = players.Elements("player").ToList()
        Dim current = MediaPlayers
        Dim countChanged = current.Players.Count <> elements.Count
        If countChanged Then current = New MediaPlayers

        For Each element In elements
            Dim player As MediaPlayerBase = Nothing
            Dim number = CInt(element.@number)
            If Not current.Players.TryGetValue(number, player) Then
                player = New MediaPlayerBase
                current.Players(number) = player
            End If
            ' A player holding nothing has no log reference.
            Dim reference = element.@reference
            Dim holdsItem = Not String.IsNullOrEmpty(reference)
            player.ExtSchedulerReference = If(holdsItem, reference, Nothing)
            player.State.MediaItem = If(holdsItem, New MediaItem With {.Title = element.@title}, Nothing)
            player.State.IsPlaying = holdsItem AndAlso element.@playing = "true"
        Next

        If countChanged Then
            _MediaPlayers = current
            RaiseEvent PlayersCountUpdated(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
End Class
End Namespace
