' Wraps a PlayoutManagerClient as a RemoteConnectionBase so the UI can drive a remote playout
' system. It relays the client's property and state changes under this class's own property names,
' feeds QAE items to the dashboard, and attaches media players to QAE items and favourites as
' playback starts. The Settings constructor picks an initial connection type.
' DoStartConnectionWorkAsync then sets the type again for each mode and connects on a pool thread.
' DoCloseConnectionWorkAsync disconnects but keeps the same client instance for the next attempt.
' Ducking state lives in IsDuckingActive: ToggleDucking ramps player volumes, and players loaded
' while it is set start at the ducked volume.
Imports GaldeLio.MyriadPlayoutCore5.Connections.SignalR
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.SmoothStream5
Imports GaldeLio.MyriadMediaEngineCore5.MediaEngCoreShared

Namespace Connection

    Public Class Playout5Connection
        Inherits RemoteConnectionBase

#Region "Connectivity"

        ''' <summary>
        ''' One client instance is created in the constructor and reused for every connect and
        ''' disconnect. RemoteQae and the favourites model hold references to this same instance.
        ''' </summary>
        Private WithEvents _PlayoutClientConnection As PlayoutManagerClient

        Public ReadOnly Property PlayoutClientConnection As PlayoutManagerClient
            Get
                Return _PlayoutClientConnection
            End Get
        End Property

        ''' <summary>
        ''' Maps the client's property names onto the names this class exposes. For example, the
        ''' client's MyriadStationSettings is surfaced here as RemoteStationSettings. Bindings on
        ''' the wrapper properties only refresh when the matching name is raised here. Enabler-code
        ''' and media-engine changes also raise MediaPlayersAllowed, because that property reads the
        ''' enabler information.
        ''' </summary>
        Private Sub _PlayoutClientConnection_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _PlayoutClientConnection.PropertyChanged
            Select Case e.PropertyName
                Case "RemoteStationInformation"
                    NotifyPropertyChanged("RemoteStationInformation")
                    NotifyPropertyChanged("Caption")

                Case "MyriadStationSettings"
                    NotifyPropertyChanged("RemoteStationSettings")

                Case "RemoteStationEnablerCodeInformation"
                    NotifyPropertyChanged("RemoteStationEnablerCodeInformation")
                    NotifyPropertyChanged("MediaPlayersAllowed")

                Case "MediaEngineRemote"
                    NotifyPropertyChanged("MediaPlayersAllowed")

            End Select
        End Sub

        ''' <summary>
        ''' Re-queries every command's CanExecute here because CanQaeGo depends on ConnectionState,
        ''' so buttons enable or disable as the client moves between states.
        ''' </summary>
        Private Sub _PlayoutClientConnection_ConnectionStateChanged(sender As PlayoutManagerClient, e As EventArgs) Handles _PlayoutClientConnection.ConnectionStateChanged
            HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
            NotifyPropertyChanged("IsConnected")
            NotifyPropertyChanged("ConnectionState")
            NotifyPropertyChanged("RemoteSettings")
        End Sub

        ''' <summary>
        ''' As an Async Sub, this handler is not awaited by whatever raises ConnectedEvent. A split
        ''' station asks only for split-player events. Any other station asks for QAE events, and
        ''' only while the dashboard or the log is shown. Favourite sets are loaded before the media
        ''' players are fetched and shared.
        ''' </summary>
        Private Async Sub _PlayoutClientConnection_ConnectedEvent(sender As PlayoutManagerClient, e As EventArgs) Handles _PlayoutClientConnection.ConnectedEvent
            _DashboardViewModel.MyriadItemTypeDetailsDictionary = sender.MyriadItemTypeDetailsDictionary

            If Settings.IsSplitStation Then
                sender.RequestSplitPlayerEvents = True
            Else
                sender.RequestQaeEvents = (ShowDashboard Or ShowLog)
            End If

            NotifyPropertyChanged("Caption")

            If _RemoteFavouritesModel IsNot Nothing Then
                Await _RemoteFavouritesModel.LoadAllSetsAsync()
            End If

            ' MediaPlayers is assigned on the dispatcher thread, since bound UI reads it. The
            ' favourites model is given the same collection so favourites and this class point at
            ' the same players.
            Await DispatchService.InvokeAsyncFn(
                Sub()
                    MediaPlayers = _PlayoutClientConnection?.MediaEngineRemote?.RemoteMediaPlayers
                    RemoteFavouritesModel.MediaPlayers = MediaPlayers
                End Sub)
        End Sub

        Private Sub _PlayoutClientConnection_DisconnectedEvent(sender As PlayoutManagerClient, e As EventArgs) Handles _PlayoutClientConnection.DisconnectedEvent
        End Sub

        ''' <summary>
        ''' Only modeChanged is handled. Both flags are recomputed from the one mode value, so at
        ''' most one is True. For example, autofade gives AutoFade True and Live False, and any
        ''' other mode clears both.
        ''' </summary>
        Private Sub _PlayoutClientConnection_QaeEvent(sender As PlayoutManagerClient, params As IPlayoutManagerCallback.QaeCallbackParams) Handles _PlayoutClientConnection.QaeEvent
            Select Case params.CallbackType
                Case IPlayoutManagerCallback.QaeCallbackParams.CallbackTypeEnum.modeChanged
                    IsQaeAutoFadeMode = (params.QaeMode = DbCoreShared.QaeModeEnum.autofade)
                    IsQaeLiveMode = (params.QaeMode = DbCoreShared.QaeModeEnum.live)

            End Select
        End Sub

        ''' <summary>
        ''' This and the following overrides fall back to a disconnected or empty value while no
        ''' client exists, so callers never need a null check on the client.
        ''' </summary>
        Public Overrides ReadOnly Property IsConnected As Boolean
            Get
                Return If(_PlayoutClientConnection Is Nothing, False, _PlayoutClientConnection.IsConnected)
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteStationInformation As StationInfo
            Get
                Return If(_PlayoutClientConnection Is Nothing, Nothing, _PlayoutClientConnection.RemoteStationInformation)

            End Get
        End Property

        Public Overrides ReadOnly Property RemoteSettings As IPlayoutManager.Settings
            Get
                Return If(_PlayoutClientConnection Is Nothing, Nothing, _PlayoutClientConnection.RemoteSettings)
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteStationEnablerCodeInformation As MyriadDatabaseCore5.Stations.StationEnablerCodeInfo
            Get
                Return _PlayoutClientConnection?.RemoteStationEnablerCodeInformation
            End Get
        End Property

        Public Overrides ReadOnly Property ConnectionState As ConnectionStateEnum
            Get
                Return If(_PlayoutClientConnection Is Nothing, ConnectionStateEnum.disconnected, _PlayoutClientConnection.ConnectionState)
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteStationSettings As StationSettings
            Get
                Return _PlayoutClientConnection?.MyriadStationSettings
            End Get
        End Property

#End Region

#Region "Dashboard"
        Private _DashboardViewModel As DashboardViewModel

        ''' <summary>
        ''' Assigning an equal view model does not raise a notification. A Nothing field is always
        ''' replaced.
        ''' </summary>
        Public Property DashboardViewModel As DashboardViewModel
            Get
                Return _DashboardViewModel
            End Get
            Set(value As DashboardViewModel)
                If _DashboardViewModel Is Nothing OrElse Not _DashboardViewModel.Equals(value) Then
                    _DashboardViewModel = value
                    NotifyPropertyChanged("DashboardViewModel")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The count argument is the number of QAE items, for example 5 for a set of five. When
        ''' items is Nothing, the count is 1.
        ''' </summary>
        Private Sub _PlayoutClientConnection_QaeItemsUpdated(sender As PlayoutManagerClient, items As GaldeLio.MyriadPlayoutCore5.QaeItems) Handles _PlayoutClientConnection.QaeItemsUpdated
            If _DashboardViewModel IsNot Nothing Then
                _DashboardViewModel.PopulateWithQaeItems(items, If(items Is Nothing, 1, items.QaeItems.Count))
            End If
        End Sub

#End Region

#Region "Connection Commands"

        'handle logic about a "connection" being possible now
        Protected Overrides Function CanQaeGo() As Boolean
            Return If(_PlayoutClientConnection Is Nothing, False, _PlayoutClientConnection.ConnectionState <> ConnectionStateEnum.disconnected)
        End Function

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Wires the single client into RemoteQae and the favourites model before the dashboard is
        ''' built on RemoteQae. This lets every part observe the same connection.
        ''' </summary>
        Public Sub New()
            MyBase.New
            _PlayoutClientConnection = New PlayoutManagerClient(IPlayoutManager.ClientApplicationTypeEnum.standard)
            RemoteQae.Connection = _PlayoutClientConnection
            Me.RemoteFavouritesModel = New RemoteFavouritesModel() With {.Connection = _PlayoutClientConnection}
            DashboardViewModel = New DashboardViewModel(RemoteQae)
        End Sub

        Public Sub New(newSettings As Settings)
            ' Chaining to the parameterless constructor guarantees the client exists before the
            ' mode-specific flags below are set on it.
            Me.New
            Me.Settings = newSettings
            If Me.Settings IsNot Nothing Then

                Select Case Me.Settings.MyriadPlayoutMode
                    Case Connection.Settings.MyriadPlayoutModeEnum.SingleStation, Connection.Settings.MyriadPlayoutModeEnum.SingleStationEngine
                        _PlayoutClientConnection.ClientConnectionType = PlayoutManagerClient.ClientConnectionTypeEnum.singleStation

                    Case Connection.Settings.MyriadPlayoutModeEnum.Playout5ViaRES
                        _PlayoutClientConnection.ConnectingViaRESProxy = True

                End Select

                ___BRDebug.Append($"Playout5Connection to '{Me.Settings.ComputerAddress}', {Me.Settings.MyriadPlayoutMode} {Me.Settings.DisplayId}", DebugMode.Normal, DebugIndent.None)

                ' The Settings values are copied into the Show* properties. RequestQaeEvents
                ' depends on ShowDashboard and ShowLog, so those two values decide which QAE
                ' events are asked for on connect.
                Me.ShowMediaPlayers = Me.Settings.ShowMediaPlayers
                Me.ShowDashboard = Me.Settings.ShowDashboard
                Me.ShowClock = Me.Settings.ShowClock
                Me.ShowLog = Me.Settings.ShowLog
                Me.ShowSmartInfo = Me.Settings.ShowSmartInfo
                Me.ShowFavourites = Me.Settings.ShowFavourites
                Me.ShowVuMeters = Me.Settings.ShowVuMeters

            End If
        End Sub

#End Region

        ''' <summary>
        ''' Each check must pass in turn: Settings present, enabler info present, and the code not
        ''' expired. Only then does the PlayoutRemotePro flag decide the result.
        ''' </summary>
        Public Overrides ReadOnly Property MediaPlayersAllowed As Boolean
            Get
                If Me.Settings Is Nothing Then
                    Return False
                ElseIf RemoteStationEnablerCodeInformation Is Nothing Then
                    Return False
                ElseIf RemoteStationEnablerCodeInformation.HasExpired Then
                    Return False
                Else
                    Return RemoteStationEnablerCodeInformation.PlayoutRemotePro
                End If
            End Get
        End Property

#Region "Control Properties"
        Protected Overrides Sub ShowMediaPlayersChanged(newValue As Boolean)
            If _PlayoutClientConnection IsNot Nothing Then
            End If
        End Sub

        Protected Overrides Sub ShowLogChanged(newValue As Boolean)
            If _PlayoutClientConnection IsNot Nothing Then
                _PlayoutClientConnection.RequestQaeEvents = (ShowDashboard Or ShowLog)
            End If
        End Sub

        Protected Overrides Sub ShowDashboardChanged(newValue As Boolean)
            If _PlayoutClientConnection IsNot Nothing Then
                _PlayoutClientConnection.RequestQaeEvents = (ShowDashboard Or ShowLog)
            End If
        End Sub
#End Region

#Region "Media Players"
        ''' <summary>
        ''' playerReference indexes the Players collection of the remote media engine. On
        ''' playbackStarted, the QAE item whose log reference matches receives that player, provided
        ''' it is a media item with a LogItem.
        ''' </summary>
        Private Async Sub _PlayoutClientConnection_MediaEngineActionNotificationEvent(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs) Handles _PlayoutClientConnection.MediaEngineActionNotificationEvent

            Select Case e.Action
                Case MediaPlayerState.PlayerEventArgs.ActionEnum.playbackStarted
                    'Update QaeItem with this player
                    If e.LogReference > 0 Then
                        Dim qaeItem As QaeBaseItem = RemoteQae.GetQaeItem(CInt(e.LogReference))
                        If qaeItem IsNot Nothing AndAlso TypeOf (qaeItem) Is QaeMediaItem AndAlso qaeItem.LogItem IsNot Nothing Then
                            Await CType(qaeItem, QaeMediaItem).AdoptPlayerAsync(_PlayoutClientConnection.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference))
                        End If
                    End If

                    'If _Dashboard has a temp media item, then discard it now - IMPLEMENTED AT A VIEW LEVEL for DashboardNowNextViewModel

                    If e.MediaItem IsNot Nothing AndAlso e.MediaItem.MediaId > 0 AndAlso (e.PlayMediaSource = PlayMediaSourceEnum.Database OrElse e.PlayMediaSource = PlayMediaSourceEnum.iQube) Then
                        If RemoteFavouritesModel?.CurrentSet IsNot Nothing Then
                            For Each favourite As FavouriteItemViewModel In RemoteFavouritesModel.CurrentSet.FavouritesList.Where(Function(f) f IsNot Nothing AndAlso CType(f, MediaItemViewModel).MediaId.Equals(e.MediaItem.MediaId)).ToList '#825
                                favourite.MediaPlayer = _PlayoutClientConnection.MediaEngineRemote.RemoteMediaPlayers.Players(playerReference)
                            Next
                        End If
                    End If

                Case MediaPlayerState.PlayerEventArgs.ActionEnum.playerLoaded
                    ' A player loaded while ducking is active skips the ramp and starts directly
                    ' at DuckedVolume. Any leftover ducked or unducked segments are removed first.
                    ' Failures are swallowed so one player cannot break the handler.
                    If IsDuckingActive AndAlso PlayoutClientConnection?.MyriadDatabaseSettings?.PlayerVolumes IsNot Nothing Then
                        Try
                            Dim player As MediaPlayerBase = MediaPlayers.Players(playerReference)
                            Await player.RemoveVolumeChangeAsync(MediaPlayerState.VolumeChangeReasonEnum.ducked)
                            Await player.RemoveVolumeChangeAsync(MediaPlayerState.VolumeChangeReasonEnum.unducked)
                            player.CurrentVolume = PlayoutClientConnection.MyriadDatabaseSettings.PlayerVolumes.DuckedVolume '#867
                        Catch ex As Exception
                            'do nothing
                        End Try
                    End If

            End Select

        End Sub

#End Region

#Region "ConnectionMethods"

        ''' <summary>
        ''' An open or pending connection is closed first, so each attempt starts from the
        ''' disconnected state. The connect work runs inside Task.Run, off the calling thread. True
        ''' is returned whatever ConnectAsync reports, so callers read the outcome from
        ''' ConnectionState.
        ''' </summary>
        Protected Overrides Async Function DoStartConnectionWorkAsync(silentMode As Boolean) As Task(Of Boolean)
            'start a connection attempt

            If ConnectionState <> MyriadCore5.Connections.Responses.ConnectionStateEnum.disconnected Then Await DoCloseConnectionWorkAsync()

            Await Task.Run(
                Async Function()
                    Dim computerAddress As String = Settings.ComputerAddress
                    Dim cnx As PlayoutManagerClient = _PlayoutClientConnection

                    ' ClientConnectionType is set again here for every mode, so the value chosen
                    ' in the constructor only lasts until a connection starts. Engine modes also
                    ' pass EngineReference. RES mode passes the user name, the password's MD5 hash
                    ' and StationIdViaRes. Multi-station modes pass StationId.
                    Select Case Settings.MyriadPlayoutMode

                        Case Connection.Settings.MyriadPlayoutModeEnum.SingleStation
                            cnx.ClientConnectionType = PlayoutManagerClient.ClientConnectionTypeEnum.multiStation
                            If Await cnx.ConnectAsync(computerAddress, silentMode) = ConnectResultEnum.success Then
                            End If

                        Case Connection.Settings.MyriadPlayoutModeEnum.SingleStationEngine
                            cnx.ClientConnectionType = PlayoutManagerClient.ClientConnectionTypeEnum.singleStation
                            cnx.EngineReference = Settings.PlayoutEngineReference
                            If Await cnx.ConnectAsync(computerAddress, silentMode) = ConnectResultEnum.success Then
                            End If

                        Case Connection.Settings.MyriadPlayoutModeEnum.Playout5ViaRES
                            cnx.ClientConnectionType = PlayoutManagerClient.ClientConnectionTypeEnum.playoutViaRes
                            cnx.AuthenticationUsername = Settings.Username
                            ' The password is MD5-hashed from its UTF-8 bytes and written as
                            ' lowercase two-digit hex per byte, giving 32 characters. A Nothing
                            ' password is hashed as an empty string.
                            cnx.AuthenticationPasswordMd5 = String.Concat(Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(If(Settings.PasswordPlain, ""))).Select(Function(b) b.ToString("x2")))
                            If Await cnx.ConnectAsync(computerAddress, Settings.StationIdViaRes, silentMode) = ConnectResultEnum.success Then
                            End If

                        Case Connection.Settings.MyriadPlayoutModeEnum.MultiStation

                            cnx.ClientConnectionType = PlayoutManagerClient.ClientConnectionTypeEnum.multiStation
                            If Await cnx.ConnectAsync(computerAddress, Settings.StationId, silentMode) = ConnectResultEnum.success Then
                            End If

                        Case Connection.Settings.MyriadPlayoutModeEnum.MultiStationEngine
                            cnx.ClientConnectionType = PlayoutManagerClient.ClientConnectionTypeEnum.singleStation
                            cnx.EngineReference = Settings.PlayoutEngineReference
                            If Await cnx.ConnectAsync(computerAddress, Settings.StationId, silentMode) = ConnectResultEnum.success Then
                            End If

                    End Select

                    cnx = Nothing
                End Function
            )

            Return True
        End Function

        ''' <summary>
        ''' Only a non-disconnected client is told to disconnect. The field keeps the instance, so
        ''' the next DoStartConnectionWorkAsync reconnects the same client. Setting cnx to Nothing
        ''' only clears the local variable.
        ''' </summary>
        Public Overrides Async Function DoCloseConnectionWorkAsync() As Task
            'close the connection attempt because the user decided to 'cancel' while in the 'connecting' state

            Dim cnx As PlayoutManagerClient = _PlayoutClientConnection
            Select Case cnx.ConnectionState

                Case ConnectionStateEnum.disconnected
                    'nothing to close

                Case Else
                    'close and discard the connection
                    Await cnx.DisconnectAsync()
                    cnx = Nothing

            End Select

        End Function

        ''' <summary>
        ''' Does nothing unless the client reports IsConnected, even though CanQaeGo also allows the
        ''' connecting state.
        ''' </summary>
        Protected Overrides Async Sub QaeGo()
            If _PlayoutClientConnection IsNot Nothing AndAlso _PlayoutClientConnection.IsConnected Then
                Await _PlayoutClientConnection.QaeGoAsync
            End If
        End Sub

        ''' <summary>
        ''' The flag is flipped before branching, so each branch applies the new state. When
        ''' PlayerVolumes or MediaPlayers is unavailable nothing changes, not even the flag.
        ''' </summary>
        Protected Overrides Async Sub ToggleDucking()
            If PlayoutClientConnection?.MyriadDatabaseSettings?.PlayerVolumes IsNot Nothing AndAlso MediaPlayers IsNot Nothing Then '#134
                IsDuckingActive = Not IsDuckingActive
                ' A local reference keeps both loops on one collection even if MediaPlayers is
                ' reassigned during the awaits.
                Dim mediaPlayersCopy As MediaPlayers = MediaPlayers

                If IsDuckingActive Then
                    Dim duckingVolume As Single = PlayoutClientConnection.MyriadDatabaseSettings.PlayerVolumes.DuckedVolume '#867

                    For Each player As MediaPlayerBase In mediaPlayersCopy.Players.Values
                        ' Players that are fading out to close are left alone. Clearing both
                        ' ducked and unducked segments first means each player carries at most the
                        ' one ramp added below.
                        If Not player.IsFadeOutClosing Then

                            '#827
                            Await player.RemoveVolumeChangeAsync(MediaPlayerState.VolumeChangeReasonEnum.ducked) '#827
                            Await player.RemoveVolumeChangeAsync(MediaPlayerState.VolumeChangeReasonEnum.unducked) '#827
                            ' A stopped player jumps straight to the target volume. A playing
                            ' player gets a ramp starting at its current played time and lasting
                            ' VolumeNudgeDuration. For example, with current volume 1.0 and
                            ' DuckedVolume 0.3, it fades from 1.0 to 0.3.
                            If Not player.State.IsPlaying Then
                                player.CurrentVolume = duckingVolume '#863
                            Else
                                Dim segment As New VolumeChange(MediaPlayerState.VolumeChangeReasonEnum.ducked, player.State.PlayedTimeActual, VolumeNudgeDuration, player.CurrentVolume, duckingVolume) '#827
                                Await player.AddOrUpdateVolumeChangeAsync(segment) '#827
                            End If

                        End If

                    Next player

                Else
                    '#807 Next deallt with the 'unducking'

                    Dim originalVolume As Single = PlayoutClientConnection.MyriadDatabaseSettings.PlayerVolumes.GeneralVolume '#863

                    For Each player As MediaPlayerBase In mediaPlayersCopy.Players.Values
                        If Not player.IsFadeOutClosing Then

                            '#827
                            Await player.RemoveVolumeChangeAsync(MediaPlayerState.VolumeChangeReasonEnum.ducked) '#827
                            Await player.RemoveVolumeChangeAsync(MediaPlayerState.VolumeChangeReasonEnum.unducked) '#827
                            ' Same split as when ducking: stopped players are set immediately, and
                            ' playing ones ramp from their current volume to GeneralVolume over
                            ' VolumeNudgeDuration.
                            If Not player.State.IsPlaying Then
                                player.CurrentVolume = originalVolume '#863
                            Else
                                Dim segment As New VolumeChange(MediaPlayerState.VolumeChangeReasonEnum.unducked, player.State.PlayedTimeActual, VolumeNudgeDuration, player.CurrentVolume, originalVolume) '#827
                                Await player.AddOrUpdateVolumeChangeAsync(segment) '#827
                            End If

                        End If

                    Next player

                End If

            End If

        End Sub

#End Region

    End Class


End Namespace
