' Holds the shared state and commands for a connection to a remote playout station; subclasses
' supply the actual connect and close work, the connection state and the remote station data. View
' toggles raise PropertyChanged and copy their new value into Settings, so Settings must be
' assigned before any of them is set. StartConnectionAsync creates an audio monitor from Settings,
' runs it alongside the subclass's DoStartConnectionWorkAsync and raises ConnectionStarted.
' Closing shuts the monitor down, awaits DoCloseConnectionWorkAsync and raises ConnectionClosed.
' The volume and ducking commands act on MediaPlayersViewModel, and replacing that view model
' refreshes whether those commands can run.
Imports System.ComponentModel
Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections.SignalR
Imports Prism.Commands

Namespace Connection
''' <summary>
''' Every command below is created by a field initializer, so it exists before any constructor body
''' runs and before Settings has a value.
''' </summary>
Public MustInherit Class RemoteConnectionBase
    Implements INotifyPropertyChanged

#Region "Constructor"
    Public Sub New()
    End Sub

    Public Sub New(newSettings As Settings)
    End Sub
#End Region

#Region "Properties     - from Settings"

    Public Property Settings As Settings

    ''' <summary>
    ''' Caption is rebuilt on every read and raises no change notification of its own. A caption
    ''' override wins outright; otherwise it combines the remote station name with the part
    ''' ParseLine takes from the computer address.
    ''' </summary>
    Public ReadOnly Property Caption As String
        Get
            If Settings Is Nothing Then
                Return ""
            End If

            If Settings.UseCaptionOverride Then
                Return Settings.CaptionOverride
            End If

            Dim computerAddress As String = ParseLine(Settings.ComputerAddress, 0, ":", 0, True)
            ' The null-conditional gives Nothing when no station information has arrived yet, and
            ' the next check turns that into "Unknown".
            Dim stationName As String = RemoteStationInformation?.StationName
            If stationName Is Nothing Then
                stationName = "Unknown"
            End If

            Return $"{stationName} on {computerAddress}"
        End Get
    End Property

#End Region

#Region "Properties     - Local"

    Private _ShowClock As Boolean

    ''' <summary>
    ''' The backing field starts False and is not loaded from Settings here. Only a real change
    ''' notifies and writes back to Settings, which throws if Settings is still Nothing.
    ''' </summary>
    Public Property ShowClock As Boolean
        Get
            Return _ShowClock
        End Get
        Set(value As Boolean)
            If _ShowClock.Equals(value) Then
                Return
            End If
            _ShowClock = value

            NotifyPropertyChanged(NameOf(ShowClock))
            Settings.ShowClock = value
        End Set
    End Property

    Private _SmartInfo As SmartInfo.SmartInfoItem

    Public Property SmartInfo As SmartInfo.SmartInfoItem
        Get
            Return _SmartInfo
        End Get
        Set(value As SmartInfo.SmartInfoItem)
            ' The guard skips only when the current value is non-null and equal to the new one, so
            ' assigning Nothing while the field is already Nothing still raises a notification.
            If _SmartInfo IsNot Nothing AndAlso _SmartInfo.Equals(value) Then
                Return
            End If
            _SmartInfo = value

            NotifyPropertyChanged(NameOf(SmartInfo))
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, unlike the other view toggles, which start False.
    ''' </summary>
    Private _ShowSmartInfo As Boolean = True

    Public Property ShowSmartInfo As Boolean
        Get
            Return _ShowSmartInfo
        End Get
        Set(value As Boolean)
            If _ShowSmartInfo.Equals(value) Then
                Return
            End If
            _ShowSmartInfo = value

            NotifyPropertyChanged(NameOf(ShowSmartInfo))
            Settings.ShowSmartInfo = value
        End Set
    End Property

    Private _ShowFavourites As Boolean = True


    Public Property ShowFavourites As Boolean
        Get
            Return _ShowFavourites
        End Get
        Set(value As Boolean)
            If _ShowFavourites.Equals(value) Then
                Return
            End If
            _ShowFavourites = value

            NotifyPropertyChanged(NameOf(ShowFavourites))
            Settings.ShowFavourites = value
        End Set
    End Property

    ''' <summary>
    ''' Protected, so a subclass can write the field directly; doing so bypasses the equality guard
    ''' and raises no notification.
    ''' </summary>
    Protected _RemoteFavouritesModel As RemoteFavouritesModel

    Public Property RemoteFavouritesModel As RemoteFavouritesModel
        Get
            Return _RemoteFavouritesModel
        End Get
        Set(value As RemoteFavouritesModel)
            If _RemoteFavouritesModel IsNot Nothing AndAlso _RemoteFavouritesModel.Equals(value) Then
                Return
            End If
            _RemoteFavouritesModel = value
            NotifyPropertyChanged(NameOf(RemoteFavouritesModel))
        End Set
    End Property

    ''' <summary>
    ''' Starts as a fresh instance so bindings have an object before anything is assigned; the same
    ''' holds for the tile preferences below.
    ''' </summary>
    Private _PlayerPreference As New PlayerPreferences

    Public Property PlayerPreference As PlayerPreferences
        Get
            Return _PlayerPreference
        End Get
        Set(value As PlayerPreferences)
            If _PlayerPreference IsNot Nothing AndAlso _PlayerPreference.Equals(value) Then
                Return
            End If
            _PlayerPreference = value

            NotifyPropertyChanged(NameOf(PlayerPreference))
        End Set
    End Property

    Private _FavouritesTilePreferences As New FavouritesTilePreferences

    Public Property FavouritesTilePreferences As FavouritesTilePreferences
        Get
            Return _FavouritesTilePreferences
        End Get
        Set(value As FavouritesTilePreferences)
            If _FavouritesTilePreferences IsNot Nothing AndAlso _FavouritesTilePreferences.Equals(value) Then
                Return
            End If

            _FavouritesTilePreferences = value
            NotifyPropertyChanged(NameOf(FavouritesTilePreferences))
        End Set
    End Property

    Private _ShowLog As Boolean

    Public Property ShowLog As Boolean
        Get
            Return _ShowLog
        End Get
        Set(value As Boolean)
            If _ShowLog.Equals(value) Then
                Return
            End If
            _ShowLog = value

            NotifyPropertyChanged(NameOf(ShowLog))
            ' The notification goes out first, then the subclass hook runs with the value already
            ' stored, and Settings is written last.
            ShowLogChanged(_ShowLog)
            Settings.ShowLog = value
        End Set
    End Property

    ''' <summary>
    ''' Called only when ShowLog actually changes value, never for a repeated assignment of the same
    ''' value.
    ''' </summary>
    Protected MustOverride Sub ShowLogChanged(newValue As Boolean)

    Private _ShowDashboard As Boolean

    Public Property ShowDashboard As Boolean
        Get
            Return _ShowDashboard
        End Get
        Set(value As Boolean)
            If _ShowDashboard.Equals(value) Then
                Return
            End If
            _ShowDashboard = value

            NotifyPropertyChanged(NameOf(ShowDashboard))
            ShowDashboardChanged(_ShowDashboard)
            Settings.ShowDashboard = value
        End Set
    End Property

    Protected MustOverride Sub ShowDashboardChanged(newValue As Boolean)

#End Region

#Region "Properties     - Qae Page"
    ''' <summary>
    ''' Created once with the instance and exposed read-only, so every binding to RemoteQae sees the
    ''' same object for the whole life of the connection.
    ''' </summary>
    Private WithEvents _RemoteQae As New RemoteQae

    Public ReadOnly Property RemoteQae As RemoteQae
        Get
            Return _RemoteQae
        End Get
    End Property

    Private _IsQaeAutoFadeMode As Boolean

    Public Property IsQaeAutoFadeMode As Boolean
        Get
            Return _IsQaeAutoFadeMode
        End Get
        Set(value As Boolean)
            If _IsQaeAutoFadeMode.Equals(value) Then
                Return
            End If
            _IsQaeAutoFadeMode = value
            NotifyPropertyChanged(NameOf(IsQaeAutoFadeMode))
        End Set
    End Property

    Private _IsQaeLiveMode As Boolean

    Public Property IsQaeLiveMode As Boolean
        Get
            Return _IsQaeLiveMode
        End Get
        Set(value As Boolean)
            If _IsQaeLiveMode.Equals(value) Then
                Return
            End If
            _IsQaeLiveMode = value
            NotifyPropertyChanged(NameOf(IsQaeLiveMode))
        End Set
    End Property

    ''' <summary>
    ''' DelegateCommand asks CanQaeGo whenever CanExecute is queried, but bound controls re-query it
    ''' only after RaiseCanExecuteChanged is called on this command.
    ''' </summary>
    Private _QaeGoCommand As New DelegateCommand(AddressOf QaeGo, AddressOf CanQaeGo)

    Public ReadOnly Property QaeGoCommand As DelegateCommand
        Get
            Return _QaeGoCommand
        End Get
    End Property

    Protected MustOverride Function CanQaeGo() As Boolean
    Protected MustOverride Sub QaeGo()

#End Region

#Region "Properties     - Audio System Page"

    Private _ShowVuMeters As Boolean

    Public Property ShowVuMeters As Boolean
        Get
            Return _ShowVuMeters
        End Get
        Set(value As Boolean)
            If _ShowVuMeters.Equals(value) Then
                Return
            End If
            _ShowVuMeters = value

            NotifyPropertyChanged(NameOf(ShowVuMeters))
        End Set
    End Property

    Private _AudioMonitor As AudioMonitorBase

    Public Property AudioMonitor As AudioMonitorBase
        Get
            Return _AudioMonitor
        End Get
        Set(value As AudioMonitorBase)
            If _AudioMonitor IsNot Nothing AndAlso _AudioMonitor.Equals(value) Then
                Return
            End If
            _AudioMonitor = value
            NotifyPropertyChanged(NameOf(AudioMonitor))
        End Set
    End Property

    Private _ShowMediaPlayers As Boolean

    Public Property ShowMediaPlayers As Boolean
        Get
            Return _ShowMediaPlayers
        End Get
        Set(value As Boolean)
            If _ShowMediaPlayers.Equals(value) Then
                Return
            End If
            _ShowMediaPlayers = value

            ' The subclass hook runs before Settings is written and before any notification.
            ' MediaPlayersAllowed is notified as well, because its value is treated as depending
            ' on this flag.
            ShowMediaPlayersChanged(_ShowMediaPlayers)
            Settings.ShowMediaPlayers = value
            NotifyPropertyChanged(NameOf(ShowMediaPlayers))
            NotifyPropertyChanged(NameOf(MediaPlayersAllowed))
        End Set
    End Property

    Public MustOverride ReadOnly Property MediaPlayersAllowed As Boolean
    Protected MustOverride Sub ShowMediaPlayersChanged(newValue As Boolean)

    Private _MediaPlayers As New MediaPlayers

    Public Property MediaPlayers As MediaPlayers
        Get
            Return _MediaPlayers
        End Get
        Set(value As MediaPlayers)
            If _MediaPlayers IsNot Nothing AndAlso _MediaPlayers.Equals(value) Then
                Return
            End If
            ' After the field is replaced, a new view model is built from the players; the
            ' equality guard means reassigning the same collection does not rebuild it.
            _MediaPlayers = value

            'manually add them to a new MPs() list
            Dim mpsVm As New MediaPlayersViewModel
            ' Assigning Nothing still produces an empty view model rather than Nothing, so the
            ' volume commands see zero players and turn themselves off.
            If _MediaPlayers IsNot Nothing Then
                ' ToList takes a snapshot of the dictionary values, and each player gets its own
                ' view model with Nothing as the second argument. For example, three players yield
                ' three entries in the order the dictionary enumerates them.
                For Each player As MediaPlayerBase In _MediaPlayers.Players.Values.ToList
                    mpsVm.Players.Add(New MediaPlayerViewModel(player, Nothing))
                Next
            End If

            MediaPlayersViewModel = mpsVm

            NotifyPropertyChanged(NameOf(MediaPlayers))
        End Set
    End Property

    Private _MediaPlayersViewModel As MediaPlayersViewModel

    Public Property MediaPlayersViewModel As MediaPlayersViewModel
        Get
            Return _MediaPlayersViewModel
        End Get
        Set(value As MediaPlayersViewModel)
            If _MediaPlayersViewModel IsNot Nothing AndAlso _MediaPlayersViewModel.Equals(value) Then
                Return
            End If
            _MediaPlayersViewModel = value
            NotifyPropertyChanged(NameOf(MediaPlayersViewModel))

            ' The volume and ducking predicates read this view model's player count, so bound
            ' controls must be told to re-query them each time it is replaced.
            IncreaseVolumeCommand.RaiseCanExecuteChanged()
            DecreaseVolumeCommand.RaiseCanExecuteChanged()
            ToggleDuckingCommand.RaiseCanExecuteChanged()
        End Set
    End Property

#End Region

#Region "Connect and Close"
    Private _ToggleConnectCommand As New DelegateCommand(AddressOf ExecuteToggleConnect)

    Public ReadOnly Property ToggleConnectCommand As DelegateCommand
        Get
            Return _ToggleConnectCommand
        End Get
    End Property

    ''' <summary>
    ''' Any state other than Disconnected counts as connected here, so a toggle pressed while a
    ''' connection is still in progress closes it.
    ''' </summary>
    Protected Sub ExecuteToggleConnect()
        If ConnectionState <> ConnectionStateEnum.Disconnected Then
            CloseCommand.Execute()
        Else
            ConnectCommand.Execute()
        End If
    End Sub

    Private _ConnectCommand As New DelegateCommand(AddressOf StartConnection, AddressOf CanConnect)

    Public ReadOnly Property ConnectCommand As DelegateCommand
        Get
            Return _ConnectCommand
        End Get
    End Property

    Private Function CanConnect() As Boolean
        Return ConnectionState = ConnectionStateEnum.Disconnected
    End Function

    ''' <summary>
    ''' Async Sub is used because DelegateCommand needs a Sub; it returns at its first Await.
    ''' </summary>
    Friend Async Sub StartConnection()
        ' The command returns at once while connecting carries on. A failure is reported.
        Try
            Await StartConnectionAsync(False)
        Catch ex As Exception
            ReportError("starting the connection", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' silentMode is handed unchanged to the subclass. The function returns False when the
    ''' connection work reports failure, and it throws if either the monitor task or the connection
    ''' work throws, because Task.WhenAll rethrows.
    ''' </summary>
    Friend Async Function StartConnectionAsync(silentMode As Boolean) As Task(Of Boolean)
        Dim tasks As New List(Of Task)

        ' With VU meters enabled, each start creates a new monitor for a line-in or remote TCP
        ' source and replaces the current one through the property, which notifies bindings.
        If Settings.VuMetersEnabled Then
            With Settings
                Select Case .AudioMonitorSettings.Source.SourceType
                    Case AudioMonitorSource.SourceTypeEnum.LineIn
                        AudioMonitor = New AudioMonitorLineIn(.AudioMonitorSettings)
                    Case AudioMonitorSource.SourceTypeEnum.RemoteTCP
                        AudioMonitor = New AudioMonitorRemoteTCP(.AudioMonitorSettings)
                    Case AudioMonitorSource.SourceTypeEnum.SmoothStream
                End Select
            End With

            If AudioMonitor IsNot Nothing Then
                ' The monitor starts 500 ms after the connection work begins, and both run in
                ' parallel. The field is read after the delay, so whichever monitor is assigned at
                ' that moment is started, and none when a close has cleared it.
                tasks.Add(Task.Run(Async Function()
                                       Await Task.Delay(500)
                                       Dim monitor = _AudioMonitor
                                       Return monitor IsNot Nothing AndAlso Await monitor.StartupAsync()
                                   End Function))
            End If
        End If

        ' The connection work is started only after the monitor task has been queued, and the two
        ' are not ordered against each other beyond the monitor's 500 ms delay.
        Dim connectionWork As Task(Of Boolean) = DoStartConnectionWorkAsync(silentMode)
        tasks.Add(connectionWork)
        ' ConnectionStarted fires only after both the monitor startup and the connection work have
        ' finished, and only when the connection work succeeded.
        Await Task.WhenAll(tasks)
        ' Reading Result here does not block, because WhenAll has already completed; a False
        ' result skips the ConnectionStarted event.
        If Not connectionWork.Result Then Return False

        RaiseEvent ConnectionStarted(Me, New EventArgs)
        Return True
    End Function

    Public Event ConnectionStarted(sender As RemoteConnectionBase, e As EventArgs)
    Public Event ConnectionClosed(sender As RemoteConnectionBase, e As EventArgs)
#End Region

#Region "Close Connection"
    ''' <summary>
    ''' CloseConnectionAsync is an Async Sub, so executing the command returns at its first Await
    ''' while the close work carries on.
    ''' </summary>
    Private _CloseCommand As New DelegateCommand(AddressOf CloseConnectionAsync, AddressOf CanCloseConnection)

    Public ReadOnly Property CloseCommand As DelegateCommand
        Get
            Return _CloseCommand
        End Get
    End Property

    Private Function CanCloseConnection() As Boolean
        Return (ConnectionState <> ConnectionStateEnum.Disconnected)
    End Function

    Private Async Sub CloseConnectionAsync()
        ' The monitor is stopped only when VU meters are enabled. It is cleared through the
        ' property so bindings are notified, and this happens before the subclass close work
        ' starts.
        If Settings.VuMetersEnabled AndAlso _AudioMonitor IsNot Nothing Then
            _AudioMonitor?.Shutdown()
            AudioMonitor = Nothing
        End If

        Await DoCloseConnectionWorkAsync()

        ' ConnectionClosed is raised only after the subclass close work has finished.
        RaiseEvent ConnectionClosed(Me, New EventArgs)
    End Sub

#End Region

#Region "Audio Volume Nudges"

    ''' <summary>
    ''' Volumes are on a 0 to 100 scale, so each nudge moves a player by 20 points, and fades
    ''' triggered by a nudge last 150 ms.
    ''' </summary>
    Protected Const VOLUME_NUDGE_PERCENT As Double = 20
    Protected VolumeNudgeDuration As New System.TimeSpan(0, 0, 0, 0, 150)

    Private _IncreaseVolumeCommand As New DelegateCommand(AddressOf IncreaseVolume, AddressOf CanIncreaseVolume)

    Public ReadOnly Property IncreaseVolumeCommand As DelegateCommand
        Get
            Return _IncreaseVolumeCommand
        End Get
    End Property

    ''' <summary>
    ''' Same rule as CanDecreaseVolume: there must be a view model with at least one player. The
    ''' result reaches controls only through RaiseCanExecuteChanged in the MediaPlayersViewModel
    ''' setter.
    ''' </summary>
    Private Function CanIncreaseVolume() As Boolean
        Return (MediaPlayersViewModel?.Players IsNot Nothing) AndAlso (MediaPlayersViewModel.Players.Count > 0)
    End Function

    ''' <summary>
    ''' Each player is raised by 20 from its own current volume, passed through ToRange with bounds
    ''' 0 and 100, so players keep their relative differences. Players that are fading out to close
    ''' are left alone.
    ''' </summary>
    Private Sub IncreaseVolume()
        With MediaPlayersViewModel
            For Each mp As MediaPlayerBase In .Players.Select(Function(p) p.MediaPlayer)
                If mp.IsFadeOutClosing Then
                    Continue For
                End If

                Dim newVol As Double = ToRange(mp.CurrentVolume + VOLUME_NUDGE_PERCENT, 0, 100)
                If newVol.Equals(mp.CurrentVolume) Then
                    Continue For
                End If

                ' A playing player fades to the new level over VolumeNudgeDuration, starting from
                ' its actual played position; a player that is not playing has its volume set at
                ' once.
                If mp.State.IsPlaying Then
                    mp.FadeToAsync(mp.State.PlayedTimeActual, VolumeNudgeDuration, newVol, MediaPlayerState.VolumeChangeReasonEnum.None)
                Else
                    mp.CurrentVolume = newVol
                End If
            Next
        End With
    End Sub

    Private _DecreaseVolumeCommand As New DelegateCommand(AddressOf DecreaseVolume, AddressOf CanDecreaseVolume)

    Public ReadOnly Property DecreaseVolumeCommand As DelegateCommand
        Get
            Return _DecreaseVolumeCommand
        End Get
    End Property

    Private Function CanDecreaseVolume() As Boolean
        Return (MediaPlayersViewModel?.Players IsNot Nothing) AndAlso (MediaPlayersViewModel.Players.Count > 0)
    End Function

    ''' <summary>
    ''' Unlike IncreaseVolume, this first brings every player down to the quietest player that has
    ''' content, and only lowers all of them by 20 once they already match.
    ''' </summary>
    Private Sub DecreaseVolume()
        With MediaPlayersViewModel
            ' minVol starts at 100. If no player has content, it stays 100, no player can differ
            ' from it, and the target becomes ToRange(80, 0, 100).
            Dim minVol As Single = 100
            For Each mpl As MediaPlayerBase In .Players.Select(Function(p) p.MediaPlayer)
                If mpl.State.HasContent And Not mpl.IsFadeOutClosing Then
                    If mpl.CurrentVolume < minVol Then
                        minVol = mpl.CurrentVolume
                    End If
                End If
            Next

            Dim newVol As Single

            ' Example: content players at 80 and 50 give minVol 50. Because 80 differs from 50,
            ' the target is 50, so the first press moves the louder player down to 50. The next
            ' press finds every content player at 50 and targets ToRange(30, 0, 100).
            If .Players.Where(Function(p) (p.MediaPlayer.State.HasContent AndAlso Not p.MediaPlayer.IsFadeOutClosing) And Not p.MediaPlayer.CurrentVolume.Equals(minVol)).Count > 0 Then
                newVol = minVol
            Else
                newVol = ToRange(minVol - VOLUME_NUDGE_PERCENT, 0, 100)
            End If

            ' Every player that is not fading out to close, including those without content, is
            ' moved to the shared target. Players already at that value are skipped.
            For Each mp As MediaPlayerBase In .Players.Select(Function(p) p.MediaPlayer)
                If mp.IsFadeOutClosing Then
                    Continue For
                End If
                If newVol.Equals(mp.CurrentVolume) Then
                    Continue For
                End If

                If mp.State.IsPlaying Then
                    mp.FadeToAsync(mp.State.PlayedTimeActual, VolumeNudgeDuration, newVol, MediaPlayerState.VolumeChangeReasonEnum.None)
                Else
                    mp.CurrentVolume = newVol
                End If
            Next
        End With
    End Sub

#End Region

    Private _IsDuckingActive As Boolean

    Public Property IsDuckingActive As Boolean
        Get
            Return _IsDuckingActive
        End Get
        Set(value As Boolean)
            If _IsDuckingActive.Equals(value) Then
                Return
            End If
            _IsDuckingActive = value
            NotifyPropertyChanged(NameOf(IsDuckingActive))
        End Set
    End Property

    Private _ToggleDuckingCommand As New DelegateCommand(AddressOf ToggleDucking, AddressOf CanToggleDucking)

    Public ReadOnly Property ToggleDuckingCommand As DelegateCommand
        Get
            Return _ToggleDuckingCommand
        End Get
    End Property

    ''' <summary>
    ''' Ducking is offered only when this instance is a Playout5Connection that has at least one
    ''' player; for any other subclass the command stays disabled.
    ''' </summary>
    Private Function CanToggleDucking() As Boolean
        If (TypeOf Me Is Playout5Connection) Then
            Return (MediaPlayersViewModel?.Players IsNot Nothing) AndAlso (MediaPlayersViewModel.Players.Count > 0)
        Else
            Return False
        End If
    End Function

    Protected MustOverride Sub ToggleDucking()
#Region "Connection Status"

    Public MustOverride ReadOnly Property IsConnected As Boolean
    Public MustOverride ReadOnly Property RemoteSettings As IPlayoutManager.Settings
    Public MustOverride ReadOnly Property RemoteStationInformation As StationInfo
    Public MustOverride ReadOnly Property RemoteStationEnablerCodeInformation As StationEnablerCodeInfo
    Public MustOverride ReadOnly Property RemoteStationSettings As StationSettings

    ''' <summary>
    ''' Returns whether connecting succeeded. StartConnectionAsync raises ConnectionStarted only on
    ''' True, and only after the monitor startup task has also finished.
    ''' </summary>
    Protected MustOverride Function DoStartConnectionWorkAsync(silentMode As Boolean) As Task(Of Boolean)

    Public MustOverride Function DoCloseConnectionWorkAsync() As Task

    ''' <summary>
    ''' CanConnect, CanCloseConnection and ExecuteToggleConnect all branch only on whether this
    ''' value equals Disconnected.
    ''' </summary>
    Public MustOverride ReadOnly Property ConnectionState As ConnectionStateEnum

#End Region

#Region "General"
#Region "INotifyPropertyChanged implementation"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected Friend, so subclasses and other code in the same assembly can raise notifications
    ''' for properties this base class does not set itself. Handlers run synchronously on the
    ''' calling thread.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#End Region

End Class
End Namespace
