' Hosts a remote playout connection's panels (media players, smart info, favourites, dashboard,
' clock, audio monitor and one of three log views) and wires them to whichever connection is
' assigned. Assigning the RemoteConnection dependency property runs a callback into
' SetPlayoutClient. It builds a throwaway user whose player preferences come from the connection
' settings, picks the visible log view, and hands the connection's objects to the matching
' controls. For a Playout5 connection the playout client is kept in a WithEvents field, so its
' connection-state and smart-information events reach this view and are marshalled onto the UI
' thread through the Dispatcher. The audio monitor view model is rebuilt on assignment and again
' whenever the connection reports an AudioMonitor change.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.Common5
Imports GaldeLio.MyriadPlayoutCore5.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Traffic
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather
Imports GaldeLio.MyriadPlayoutRemote5.Connection
Imports GaldeLio.MyriadPlayoutRemote5.Connection.Settings

''' <summary>
''' Implements INotifyPropertyChanged because AudioMonitorViewModel is a plain CLR property, not a
''' dependency property, so bindings need the event to see it change.
''' </summary>
Public Class ConnectionView
    Implements INotifyPropertyChanged

#Region "Property Stuff"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region


#Region "Fields and Dependency Properties"

    ''' <summary>
    ''' Registered with a change callback because WPF bindings call SetValue directly and skip the
    ''' CLR setter. Putting the setup in the callback means a bound connection is wired up just like
    ''' one assigned in code.
    ''' </summary>
    Public Shared ReadOnly RemoteConnectionProperty As DependencyProperty =
                               DependencyProperty.Register("RemoteConnection",
                                                           GetType(RemoteConnectionBase),
                                                           GetType(ConnectionView),
                                                           New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf RemoteConnectionChangedCallback)))
    ''' <summary>
    ''' Defaults to True when the host never sets it.
    ''' </summary>
    Public Shared ReadOnly ShowOpenInWindowButtonProperty As DependencyProperty _
                               = DependencyProperty.Register("ShowOpenInWindowButton",
                                                             GetType(Boolean),
                                                             GetType(ConnectionView),
                                                             New PropertyMetadata(True))

    ''' <summary>
    ''' As a WithEvents field, assigning a new connection detaches the PropertyChanged handler from
    ''' the old object and attaches it to the new one.
    ''' </summary>
    Private WithEvents _RemoteConnection As RemoteConnectionBase
    ''' <summary>
    ''' Assigned only in the Playout5 branch of SetPlayoutClient. Its events drive command refresh
    ''' and the smart info tile.
    ''' </summary>
    Private WithEvents _PlayoutServiceConnection As PlayoutManagerClient

    ''' <summary>
    ''' Forwarded from the open-in-window button so the hosting code decides how to open the new
    ''' window.
    ''' </summary>
    Public Event OpenInNewWindow(ByVal sender As Object, e As RoutedEventArgs)

#End Region

#Region "Constructor"


    Public Sub New()
        InitializeComponent()
    End Sub

#End Region


#Region "Properties"
    Public Property RemoteConnection As RemoteConnectionBase
        Get
            Return GetValue(ConnectionView.RemoteConnectionProperty)
        End Get
        Set(ByVal value As RemoteConnectionBase)
            SetValue(ConnectionView.RemoteConnectionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' By the time this runs, GetValue already returns e.NewValue. That is why SetPlayoutClient can
    ''' read Me.RemoteConnection and get the same object as its argument. NewValue is Nothing when
    ''' the property is cleared.
    ''' </summary>
    Private Shared Sub RemoteConnectionChangedCallback(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim cv As ConnectionView = CType(d, ConnectionView)
        If Not cv Is Nothing Then
            cv.SetPlayoutClient(CType(e.NewValue, RemoteConnectionBase))
        End If
    End Sub

    Private Sub SetPlayoutClient(value As RemoteConnectionBase)
        ' Re-assigning the same connection is ignored, so controls and the audio monitor view
        ' model are not rebuilt needlessly. A cleared connection is only stored.
        If Me._RemoteConnection Is Nothing OrElse Not Me._RemoteConnection.Equals(value) Then
            Me._RemoteConnection = value
            If value Is Nothing Then Return

            ' A fresh user carries only the player preferences these controls read. Waveforms are
            ' forced off, and the two volume displays follow the connection settings.
            Dim tmpUser = New MyriadDatabaseCore5.MyriadUser With {.Preferences = New MyriadDatabaseCore5.Preferences}
            With tmpUser.Preferences.Players
                .ShowWaveForm = False
                .ShowCurrentVolumeMiniPlayers = Me.RemoteConnection.Settings.ShowMediaPlayerVolume
                .ShowLargeCurrentVolumeMiniPlayers = Me.RemoteConnection.Settings.ShowLargeMediaPlayerVolume
            End With
            ' Set the current user to ensure media player preferences are correct.
            MediaPlayersControl.CurrentUser = tmpUser

            ' Each new connection starts the smart info tile from new default tile preferences
            ' rather than from the previous connection's.
            SmartInfoControl.TilePreferences = New MyriadPlayoutCore5.SmartInfoTilePreferences
            SmartInfoControl.CurrentUser = tmpUser

            FavouritesControl.TilePreferences = Me.RemoteConnection.FavouritesTilePreferences

            ' Only the log view for the connection's kind shows: the legacy view for a Playout4
            ' connection, the split view for a split station, and the QAE log otherwise.
            Dim logView As UIElement = If(TypeOf value Is Playout4Connection, Myriad4RemoteViewControl, If(value.Settings.IsSplitStation, RemoteSplitLogViewControl, RemoteLogViewControl))
            For Each view As UIElement In LogViewsGrid.Children
                view.Visibility = If(view Is logView, Visibility.Visible, Visibility.Collapsed)
            Next

            ' The null-conditional accesses below never see Nothing here, because value was
            ' checked above and the TypeOf test passed.
            If TypeOf value Is Playout5Connection Then
                Dim p5 = CType(value, Playout5Connection)
                Me._PlayoutServiceConnection = p5?.PlayoutClientConnection
                With DashboardControl
                    .ViewModel = p5?.DashboardViewModel
                    .ShowPictures = False
                    .StationId = 0
                End With

                With FavouritesControl
                    .ViewModel = value?.RemoteFavouritesModel
                    .StationId = 0
                End With

                ' Only the log view made visible above receives the connection. The split view
                ' gets just the playout client, while the normal view also gets the QAE.
                If value.Settings.IsSplitStation Then
                    RemoteSplitLogViewControl.Connection = _PlayoutServiceConnection
                Else
                    With RemoteLogViewControl
                        .Connection = _PlayoutServiceConnection
                        .Qae = value?.RemoteQae
                    End With
                End If
            ElseIf TypeOf value Is Playout4Connection Then
                Me.Myriad4RemoteViewControl.Playout4Connection = TryCast(value, Playout4Connection)
            End If

            ' Covers connections that have no audio monitor yet. Later arrivals are handled by the
            ' AudioMonitor property-change handler.
            If Me._RemoteConnection?.AudioMonitor IsNot Nothing Then
                Me.AudioMonitorViewModel = New AudioMonitorViewModel(Me._RemoteConnection.AudioMonitor)
            Else
                Me.AudioMonitorViewModel = Nothing
            End If
        End If
    End Sub

    Public Property ShowOpenInWindowButton As Boolean
        Get
            Return GetValue(ConnectionView.ShowOpenInWindowButtonProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ConnectionView.ShowOpenInWindowButtonProperty, value)
        End Set
    End Property

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Refreshes CanExecute on delegate commands first, so buttons enable or disable with the
    ''' connection state. On a disconnect, stale smart info is cleared through Dispatcher.Invoke
    ''' because this event need not arrive on the UI thread. Skipping that step once dispatcher
    ''' shutdown has started avoids queuing work that will no longer run.
    ''' </summary>
    Private Sub _PlayoutServiceConnection_ConnectionStateChanged(sender As PlayoutManagerClient, e As EventArgs) Handles _PlayoutServiceConnection.ConnectionStateChanged

        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        If Not sender.IsConnected Then
            If Not Me.Dispatcher.HasShutdownStarted Then
                Me.Dispatcher.Invoke(
                    Sub()
                        SmartInfoControl.SmartInfo = Nothing
                    End Sub)
            End If
        End If
    End Sub

    Private Sub ConnectionView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        ' WPF formats dates and numbers by FrameworkElement.Language, not by the thread culture.
        ' Copying the culture name here makes this view and its children format with the user's
        ' culture.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        ClockControl.StartTile()
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    Private Sub OpenInNewWindowButton_Click(sender As Object, e As RoutedEventArgs) Handles OpenInNewWindowButton.Click
        RaiseEvent OpenInNewWindow(Me, e)
    End Sub

#End Region

#Region "Connections Events"

    ''' <summary>
    ''' Only AudioMonitor changes matter. The work is posted through DispatchService because the
    ''' setter updates a control, and the event may be raised off the UI thread.
    ''' </summary>
    Private Sub _RemoteConnection_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _RemoteConnection.PropertyChanged
        Select Case e.PropertyName
            Case NameOf(Connection.RemoteConnectionBase.AudioMonitor)
                DispatchService.InvokeAsync(
                    Sub()
                        If Me._RemoteConnection.AudioMonitor IsNot Nothing Then
                            ' If the connection raises AudioMonitor again with the same monitor
                            ' instance, the existing view model is kept, so no rebuild happens and
                            ' no PropertyChanged is raised.
                            If Me.AudioMonitorViewModel Is Nothing OrElse
                                    Me.AudioMonitorViewModel.AudioMonitor IsNot _RemoteConnection.AudioMonitor Then
                                Me.AudioMonitorViewModel = New AudioMonitorViewModel(Me._RemoteConnection.AudioMonitor)
                            End If
                        Else
                            Me.AudioMonitorViewModel = Nothing
                        End If
                    End Sub)

        End Select
    End Sub

    Private Sub RemoteLogViewControl_HighlitItemChangedEvent(ByVal qaeLogItemViewModel As MyriadPlayoutCore5.QaeLogItemViewModel) Handles RemoteLogViewControl.HighlitItemChangedEvent
        Dim playoutMode = Me.RemoteConnection?.Settings?.MyriadPlayoutMode
        ' Because the mode is read through null-conditionals, a missing connection or settings
        ' yields Nothing. Neither comparison is then True, so the body is skipped.
        If playoutMode = MyriadPlayoutModeEnum.Elevate OrElse playoutMode = MyriadPlayoutModeEnum.Scheduler Then
            If CType(Me.RemoteConnection, Connection.Playout5Connection).ShowSmartInfo Then

            End If
        End If
    End Sub

    Private _AudioMonitorViewModel As AudioMonitorViewModel

    Public Property AudioMonitorViewModel As AudioMonitorViewModel
        Get
            Return Me._AudioMonitorViewModel
        End Get
        Set(value As AudioMonitorViewModel)
            ' While the current model is Nothing, the setter always assigns and notifies, even
            ' when the new value is also Nothing. Otherwise it does so only for a value that is
            ' not Equal to the current one.
            If Me._AudioMonitorViewModel Is Nothing OrElse Not Me._AudioMonitorViewModel.Equals(value) Then
                Me._AudioMonitorViewModel = value
                ' The control gets the monitor before the view model, and the notification follows
                ' both updates.
                Me.AudioMonitorView.AudioMonitor = Me._AudioMonitorViewModel?.AudioMonitor
                Me.AudioMonitorView.ViewModel = Me._AudioMonitorViewModel
                Me.NotifyPropertyChanged(NameOf(Me.AudioMonitorViewModel))
            End If
        End Set
    End Property


#End Region

#Region "Smart Info Handlers"
    ''' <summary>
    ''' The handler is an Async Sub because it is an event handler. Awaiting Dispatcher.InvokeAsync
    ''' runs the assignment on the UI thread, and the lambda returns True only so it has a result
    ''' type.
    ''' </summary>
    Private Async Sub _PlayoutServiceConnection_SmartInformationInfo(sender As PlayoutManagerClient, info As SmartInfoItem) Handles _PlayoutServiceConnection.SmartInformationReceived
        Await Me.Dispatcher.InvokeAsync(Function() As Boolean
                                            Me.SmartInfoControl.SmartInfo = info
                                            Return True
                                        End Function)
    End Sub

    ''' <summary>
    ''' Same pattern as the general smart info handler, applied to the weather report.
    ''' </summary>
    Private Async Sub _PlayoutServiceConnection_SmartInformationWeatherReceived(sender As PlayoutManagerClient, info As WeatherReport) Handles _PlayoutServiceConnection.SmartInformationWeatherReceived
        Await Me.Dispatcher.InvokeAsync(Function() As Boolean
                                            Me.SmartInfoControl.SmartInfoWeatherReport = info
                                            Return True
                                        End Function)
    End Sub

    ''' <summary>
    ''' Same pattern again, applied to the traffic report.
    ''' </summary>
    Private Async Sub _PlayoutServiceConnection_SmartInformationTrafficReceived(sender As PlayoutManagerClient, info As TrafficReport) Handles _PlayoutServiceConnection.SmartInformationTrafficReceived
        Await Me.Dispatcher.InvokeAsync(Function() As Boolean
                                            Me.SmartInfoControl.SmartInfoTrafficReport = info
                                            Return True
                                        End Function)
    End Sub


#End Region


End Class
