Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections.SignalR
Imports ClientType = GaldeLio.MyriadPlayoutCore5.Connections.SignalR.PlayoutManagerClient.ClientConnectionTypeEnum
Imports Mode = GaldeLio.MyriadPlayoutRemote5.Connection.Settings.MyriadPlayoutModeEnum

''' <summary>The test plays the Playout 5 server through the client stand-in's data and pushes.</summary>
Public Class Playout5ConnectionTests
    ''' <summary>
    ''' Players put on the client's media engine before StartConnectionAsync are the server's
    ''' players as the connection first sees them. The tests then change these same objects to watch
    ''' what the connection does to them.
    ''' </summary>
    Private Shared Function Connect(settings As Settings, Optional serverPlayers As MediaPlayers = Nothing) As Playout5Connection
        Dim connection As New Playout5Connection(settings)
        If serverPlayers IsNot Nothing Then connection.PlayoutClientConnection.MediaEngineRemote = New MediaEngineRemote With {.RemoteMediaPlayers = serverPlayers}
        connection.StartConnectionAsync(True).Wait()
        Return connection
    End Function

    ''' <summary>
    ''' Each player gets a media item titled Song. fadeOutClosing marks a player that the volume
    ''' commands in these tests leave alone.
    ''' </summary>
    Private Shared Function Player(volume As Single, Optional playing As Boolean = False, Optional fadeOutClosing As Boolean = False) As MediaPlayerBase
        Dim p As New MediaPlayerBase With {.CurrentVolume = volume, .IsFadeOutClosing = fadeOutClosing}
        p.State.MediaItem = New MediaItem With {.Title = "Song"}
        p.State.IsPlaying = playing
        Return p
    End Function

    ''' <summary>
    ''' Keys run from 1 in list order, so the third player is number 3 and a later one can be added
    ''' as 4.
    ''' </summary>
    Private Shared Function Players(ParamArray list As MediaPlayerBase()) As MediaPlayers
        Dim result As New MediaPlayers
        For i = 0 To list.Length - 1
            result.Players.Add(i + 1, list(i))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The settings carry every value at once, so each row shows which values its mode passes on.
    ''' The station modes use StationId 12, and the RES mode uses StationIdViaRes 34. The engine
    ''' modes send ENGINE2 as a single-station client, and only the RES mode sends a user and a
    ''' password digest.
    ''' </summary>
    <Theory>
    <InlineData(Mode.SingleStation, ClientType.multiStation, Nothing, Nothing, Nothing)>
    <InlineData(Mode.SingleStationEngine, ClientType.singleStation, "ENGINE2", Nothing, Nothing)>
    <InlineData(Mode.MultiStation, ClientType.multiStation, Nothing, 12, Nothing)>
    <InlineData(Mode.MultiStationEngine, ClientType.singleStation, "ENGINE2", 12, Nothing)>
    <InlineData(Mode.Playout5ViaRES, ClientType.playoutViaRes, Nothing, 34, "presenter")>
    Public Sub EachModeConnectsAsItAsks(playoutMode As Mode, clientType As ClientType, engine As String, stationId As Integer?, user As String)
        Dim connection = Connect(New Settings("studio-pc") With {
            .MyriadPlayoutMode = playoutMode, .PlayoutEngineReference = "ENGINE2", .StationId = 12, .StationIdViaRes = 34,
            .Username = "presenter", .PasswordPlain = "s3cret!"})
        Dim client = connection.PlayoutClientConnection

        Assert.Equal("studio-pc", client.ServerAddress)
        Assert.Equal(clientType, client.ClientConnectionType)
        Assert.Equal(engine, client.EngineReference)
        Assert.Equal(stationId, client.StationId)
        Assert.Equal(user, client.AuthenticationUsername)
        ' The client receives a fixed MD5 value in place of s3cret!, and nothing at all in modes
        ' that send no user.
        Assert.Equal(If(user Is Nothing, Nothing, "ca6f81511434e0ee95e8aecd9221cfbb"), client.AuthenticationPasswordMd5)
        Assert.Equal(playoutMode = Mode.Playout5ViaRES, client.ConnectingViaRESProxy)
    End Sub

    <Fact>
    Public Sub ConnectionFollowsTheServerAndClosesOnCommand()
        Dim settings As New Settings("studio-pc")
        Dim connection As New Playout5Connection(settings)
        Dim client = connection.PlayoutClientConnection
        ' Before the connection starts, the QAE go command is refused and nothing reaches the
        ' client.
        connection.QaeGoCommand.Execute()
        Assert.Equal(0, client.QaeGoCount)
        Assert.False(connection.QaeGoCommand.CanExecute())

        connection.StartConnectionAsync(True).Wait()
        Assert.Equal(ConnectionStateEnum.Connected, connection.ConnectionState)
        Assert.True(connection.IsConnected)
        ' Without station information the caption reads Unknown. It follows
        ' RemoteStationInformation as soon as that changes, and an enabled override replaces the
        ' whole caption.
        Assert.Equal("Unknown on studio-pc", connection.Caption)
        client.RemoteStationInformation = New StationInfo With {.StationName = "Studio A"}
        Assert.Equal("Studio A on studio-pc", connection.Caption)
        settings.UseCaptionOverride = True
        settings.CaptionOverride = "Breakfast"
        Assert.Equal("Breakfast", connection.Caption)
        Assert.True(connection.QaeGoCommand.CanExecute())
        connection.QaeGoCommand.Execute()
        Assert.Equal(1, client.QaeGoCount)

        connection.CloseCommand.Execute()
        Assert.Equal(ConnectionStateEnum.Disconnected, connection.ConnectionState)
        Assert.False(connection.IsConnected)
    End Sub

    <Fact>
    Public Sub QaePushesReachTheModeFlagsAndTheDashboard()
        Dim connection = Connect(New Settings("studio-pc"))
        Dim client = connection.PlayoutClientConnection
        Dim modeChanged = IPlayoutManagerCallback.QaeCallbackParams.CallbackTypeEnum.modeChanged

        ' Each modeChanged push sets one mode flag and clears the other: first autofade, then
        ' live.
        client.PushQaeEvent(New IPlayoutManagerCallback.QaeCallbackParams With {.CallbackType = modeChanged, .QaeMode = DbCoreShared.QaeModeEnum.autofade})
        Assert.True(connection.IsQaeAutoFadeMode)
        Assert.False(connection.IsQaeLiveMode)
        client.PushQaeEvent(New IPlayoutManagerCallback.QaeCallbackParams With {.CallbackType = modeChanged, .QaeMode = DbCoreShared.QaeModeEnum.live})
        Assert.False(connection.IsQaeAutoFadeMode)
        Assert.True(connection.IsQaeLiveMode)

        Dim items As New QaeItems
        items.QaeItems.Add(New QaeBaseItem)
        client.PushQaeItems(items)
        ' The dashboard takes the pushed QaeItems object itself, not a copy.
        Assert.Same(items, connection.DashboardViewModel.QaeItems)
    End Sub

    <Fact>
    Public Sub DuckingTakesPlayersToTheDuckedVolumeAndBack()
        Dim idle = Player(90), playing = Player(90, playing:=True), closing = Player(90, fadeOutClosing:=True), loadedLater = Player(90)
        Dim serverPlayers = Players(idle, playing, closing)
        ' With GeneralVolume 90 and DuckedVolume 30, ducking moves players to 30 and unducking
        ' moves them back to 90.
        Dim connection = Connect(New Settings("studio-pc"), serverPlayers)
        connection.PlayoutClientConnection.MyriadDatabaseSettings = New DatabaseSettings With {
            .PlayerVolumes = New PlayerVolumeSettings With {.GeneralVolume = 90, .DuckedVolume = 30}}

        connection.ToggleDuckingCommand.Execute()
        Assert.True(connection.IsDuckingActive)
        ' The idle player's volume is set at once, and the playing one gets a single volume change
        ' marked ducked. The fade-out-closing player stays at 90 with no change at all.
        Assert.Equal(30, idle.CurrentVolume)
        Dim duck = Assert.Single(playing.VolumeChanges)
        Assert.Equal(MediaPlayerState.VolumeChangeReasonEnum.ducked, duck.Reason)
        Assert.Equal(30, duck.ToVolume)
        Assert.Equal(90, closing.CurrentVolume)
        Assert.Empty(closing.VolumeChanges)

        ' Unducking mirrors this. The idle player goes straight back to 90, and the playing one
        ' gets a single new change marked unducked, with the earlier change no longer listed.
        connection.ToggleDuckingCommand.Execute()
        Assert.False(connection.IsDuckingActive)
        Assert.Equal(90, idle.CurrentVolume)
        Dim unduck = Assert.Single(playing.VolumeChanges)
        Assert.Equal(MediaPlayerState.VolumeChangeReasonEnum.unducked, unduck.Reason)
        Assert.Equal(90, unduck.ToVolume)

        ' Ducking is on again here, so a player loaded afterwards is brought to the ducked volume
        ' when its playerLoaded action is pushed.
        connection.ToggleDuckingCommand.Execute()
        serverPlayers.Players.Add(4, loadedLater)
        connection.PlayoutClientConnection.PushMediaEngineAction(4, New MediaPlayerState.PlayerEventArgs With {.Action = MediaPlayerState.PlayerEventArgs.ActionEnum.playerLoaded})
        Assert.Equal(30, loadedLater.CurrentVolume)
    End Sub

    <Fact>
    Public Sub IncreaseVolumeRaisesEachPlayerUpToTheTop()
        Dim quiet = Player(50), loud = Player(90, playing:=True), closing = Player(50, fadeOutClosing:=True)
        Dim connection = Connect(New Settings("studio-pc"), Players(quiet, loud, closing))

        ' One press raises each player by 20 and stops at 100. Quiet goes from 50 to 70, loud from
        ' 90 to 100 rather than 110, and the closing player stays at 50.
        connection.IncreaseVolumeCommand.Execute()
        Assert.Equal(70, quiet.CurrentVolume)
        Assert.Equal(100, loud.CurrentVolume)
        Assert.Equal(50, closing.CurrentVolume)
    End Sub

    <Fact>
    Public Sub DecreaseVolumeLevelsToTheQuietestThenLowers()
        Dim quiet = Player(50), loud = Player(80, playing:=True), closing = Player(70, fadeOutClosing:=True)
        Dim connection = Connect(New Settings("studio-pc"), Players(quiet, loud, closing))

        ' The first press brings louder players down to the quietest level, so 80 becomes 50. The
        ' second press lowers them all by 20, so 50 becomes 30. The closing player keeps 70
        ' throughout.
        connection.DecreaseVolumeCommand.Execute()
        Assert.Equal(50, quiet.CurrentVolume)
        Assert.Equal(50, loud.CurrentVolume)
        connection.DecreaseVolumeCommand.Execute()
        Assert.Equal(30, quiet.CurrentVolume)
        Assert.Equal(30, loud.CurrentVolume)
        Assert.Equal(70, closing.CurrentVolume)
    End Sub

    <Fact>
    Public Sub VuMetersStartWithTheConnectionAndStopWhenItCloses()
        Dim settings As New Settings("studio-pc") With {.VuMetersEnabled = True}
        settings.AudioMonitorSettings.Source.SourceType = AudioMonitorSource.SourceTypeEnum.LineIn
        Dim connection = Connect(settings)
        ' A LineIn source gives an AudioMonitorLineIn that is already running once the connection
        ' has started.
        Dim monitor = Assert.IsType(Of AudioMonitorLineIn)(connection.AudioMonitor)
        Assert.True(monitor.IsRunning)

        connection.CloseCommand.Execute()
        ' Closing stops the monitor and drops the connection's reference to it.
        Assert.False(monitor.IsRunning)
        Assert.Null(connection.AudioMonitor)
    End Sub

    <Fact>
    Public Sub MediaPlayersNeedAProEnablerCodeThatHasNotExpired()
        Dim connection = Connect(New Settings("studio-pc"))
        Dim client = connection.PlayoutClientConnection
        ' With no enabler information the media players are off. They need PlayoutRemotePro set
        ' and HasExpired clear.
        Assert.False(connection.MediaPlayersAllowed)
        client.RemoteStationEnablerCodeInformation = New StationEnablerCodeInfo With {.PlayoutRemotePro = True, .HasExpired = True}
        Assert.False(connection.MediaPlayersAllowed)
        client.RemoteStationEnablerCodeInformation = New StationEnablerCodeInfo With {.PlayoutRemotePro = False}
        Assert.False(connection.MediaPlayersAllowed)
        client.RemoteStationEnablerCodeInformation = New StationEnablerCodeInfo With {.PlayoutRemotePro = True}
        Assert.True(connection.MediaPlayersAllowed)
    End Sub
End Class
