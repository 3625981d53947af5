' Plain stand-in for the maker's Playout 5 client (GaldeLio.MyriadPlayoutCore5.Connections): the
' Playout 5 server is a host program and is not rebuilt. The client records what the connection
' sets and asks, moves its state and raises the state, connected and disconnected events. It
' invents no station data: what the server would send stays Nothing until a test, playing the
' server, sets it or raises a push through one of the Push members.
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.AdvertBreaks
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Traffic
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather

Namespace Global.GaldeLio.MyriadCore5.Connections.Responses
    Public Enum ConnectionStateEnum
        Disconnected
        Connecting
        Connected
        Closed
    End Enum

    Public Enum ConnectResultEnum
        success
    End Enum

    Public Class ObjectResult(Of T)
        Public Property Result As T
    End Class
End Namespace

Namespace Global.GaldeLio.MyriadPlayoutCore5.SmartInfo
    Public Class SmartInfoItem
    End Class
End Namespace

Namespace Global.GaldeLio.MyriadPlayoutCore5.SmartInfo.Traffic
    Public Class TrafficReport
    End Class
End Namespace

Namespace Global.GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather
    Public Class WeatherReport
    End Class
End Namespace

Namespace Global.GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork
    Public Interface ISplitManager
        Enum NotificationTypeEnum
            AdvertBreakCollectionUpdated
            AdvertBreakCreated
            AdvertBreakUpdated
            AdvertBreakDeleted
            AdvertBreakDeletedWithInvalidStatus
            SplitBreakRemoved
        End Enum
    End Interface

    Public Class SplitBreakNotificationEventArgs
        Inherits EventArgs

        Public Property NotificationType As ISplitManager.NotificationTypeEnum
        Public Property BreakDateUtc As Date
        Public Property Reference As Integer
    End Class
End Namespace

Namespace Global.GaldeLio.MyriadPlayoutCore5.Connections.SignalR
    Public Interface IPlayoutManager
        Enum ClientApplicationTypeEnum
            standard
        End Enum

        Class Settings
        End Class
    End Interface

    Public Interface IPlayoutManagerCallback
        Class QaeCallbackParams
            Enum CallbackTypeEnum
                modeChanged
            End Enum

            Public Property CallbackType As CallbackTypeEnum
            Public Property QaeMode As DbCoreShared.QaeModeEnum
        End Class
    End Interface

    Public Class PlayoutManagerClient
        Implements INotifyPropertyChanged

        Public Enum ClientConnectionTypeEnum
            multiStation
            singleStation
            playoutViaRes
        End Enum

        Public Class StateChangeEventArgs
            Inherits EventArgs

            Public Property ConnectionState As ConnectionStateEnum
        End Class

        Public Sub New(applicationType As IPlayoutManager.ClientApplicationTypeEnum)
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event ConnectionStateChanged(sender As PlayoutManagerClient, e As StateChangeEventArgs)
        Public Event ConnectedEvent(sender As PlayoutManagerClient, e As EventArgs)
        Public Event DisconnectedEvent(sender As PlayoutManagerClient, e As EventArgs)
        Public Event ActiveStationChanged(sender As PlayoutManagerClient, station As StationInfo, previousStationInfo As StationInfo)
        Public Event QaeEvent(sender As PlayoutManagerClient, params As IPlayoutManagerCallback.QaeCallbackParams)
        Public Event QaeItemsUpdated(sender As PlayoutManagerClient, items As QaeItems)
        Public Event MediaEngineActionNotificationEvent(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs)
        Public Event SmartInformationReceived(sender As PlayoutManagerClient, info As SmartInfoItem)
        Public Event SmartInformationWeatherReceived(sender As PlayoutManagerClient, info As WeatherReport)
        Public Event SmartInformationTrafficReceived(sender As PlayoutManagerClient, info As TrafficReport)
        Public Event SplitPlayerBreakNotificationReceived(sender As PlayoutManagerClient, e As SplitBreakNotificationEventArgs)

#Region "What the connection sets and asks"
        Public Property ClientConnectionType As ClientConnectionTypeEnum
        Public Property ConnectingViaRESProxy As Boolean
        Public Property EngineReference As String
        Public Property AuthenticationUsername As String
        Public Property AuthenticationPasswordMd5 As String
        Public Property RequestQaeEvents As Boolean
        Public Property RequestSplitPlayerEvents As Boolean
        Public ReadOnly Property ServerAddress As String
        ''' <summary>The station asked for on connecting; Nothing when the connect named none.</summary>
        Public ReadOnly Property StationId As Integer?
        Public ReadOnly Property QaeGoCount As Integer
#End Region

#Region "What the server would send"
        Private _RemoteStationInformation As StationInfo
        Public Property RemoteStationInformation As StationInfo
            Get
                Return _RemoteStationInformation
            End Get
            Set(value As StationInfo)
                _RemoteStationInformation = value
                NotifyPropertyChanged(NameOf(RemoteStationInformation))
            End Set
        End Property

        Private _RemoteStationEnablerCodeInformation As StationEnablerCodeInfo
        Public Property RemoteStationEnablerCodeInformation As StationEnablerCodeInfo
            Get
                Return _RemoteStationEnablerCodeInformation
            End Get
            Set(value As StationEnablerCodeInfo)
                _RemoteStationEnablerCodeInformation = value
                NotifyPropertyChanged(NameOf(RemoteStationEnablerCodeInformation))
            End Set
        End Property

        Private _MyriadStationSettings As StationSettings
        Public Property MyriadStationSettings As StationSettings
            Get
                Return _MyriadStationSettings
            End Get
            Set(value As StationSettings)
                _MyriadStationSettings = value
                NotifyPropertyChanged(NameOf(MyriadStationSettings))
            End Set
        End Property

        Private _MediaEngineRemote As MediaEngineRemote
        Public Property MediaEngineRemote As MediaEngineRemote
            Get
                Return _MediaEngineRemote
            End Get
            Set(value As MediaEngineRemote)
                _MediaEngineRemote = value
                NotifyPropertyChanged(NameOf(MediaEngineRemote))
            End Set
        End Property

        Public Property MyriadDatabaseSettings As DatabaseSettings
        Public Property RemoteSettings As IPlayoutManager.Settings
        Public Property MyriadItemTypeDetailsDictionary As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass)
        Public Property CurrentSplitPlayerBreaks As List(Of AdvertBreak)
#End Region

        Public ReadOnly Property ConnectionState As ConnectionStateEnum

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return ConnectionState = ConnectionStateEnum.Connected
            End Get
        End Property

        Public Function ConnectAsync(address As String, silentMode As Boolean) As Task(Of ConnectResultEnum)
            _StationId = Nothing
            Return ConnectToAsync(address)
        End Function

        Public Function ConnectAsync(address As String, stationId As Integer, silentMode As Boolean) As Task(Of ConnectResultEnum)
            _StationId = stationId
            Return ConnectToAsync(address)
        End Function

        ''' <summary>
        ''' No server is reached. Whatever the address, the state passes straight through Connecting
        ''' to Connected and the result is always success, where the real client must reach the
        ''' server at that address before it reports Connected.
        ''' </summary>
        Private Function ConnectToAsync(address As String) As Task(Of ConnectResultEnum)
            _ServerAddress = address
            SetState(ConnectionStateEnum.Connecting)
            SetState(ConnectionStateEnum.Connected)
            RaiseEvent ConnectedEvent(Me, EventArgs.Empty)
            Return Task.FromResult(ConnectResultEnum.success)
        End Function

        Public Function DisconnectAsync() As Task
            SetState(ConnectionStateEnum.Disconnected)
            RaiseEvent DisconnectedEvent(Me, EventArgs.Empty)
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Only counts the call, for a test to read through QaeGoCount; nothing is sent to a server
        ''' as the real client would.
        ''' </summary>
        Public Function QaeGoAsync() As Task
            _QaeGoCount += 1
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Hands back whatever CurrentSplitPlayerBreaks holds, Nothing until a test sets it,
        ''' instead of asking the server.
        ''' </summary>
        Public Function ReadCurrentSplitPlayerBreaksAsync() As Task(Of ObjectResult(Of List(Of AdvertBreak)))
            Return Task.FromResult(New ObjectResult(Of List(Of AdvertBreak)) With {.Result = CurrentSplitPlayerBreaks})
        End Function

#Region "Pushes from the server, raised by whoever plays it"
        Public Sub PushQaeEvent(params As IPlayoutManagerCallback.QaeCallbackParams)
            RaiseEvent QaeEvent(Me, params)
        End Sub

        Public Sub PushQaeItems(items As QaeItems)
            RaiseEvent QaeItemsUpdated(Me, items)
        End Sub

        Public Sub PushMediaEngineAction(playerReference As Integer, e As MediaPlayerState.PlayerEventArgs)
            RaiseEvent MediaEngineActionNotificationEvent(playerReference, e)
        End Sub
#End Region

        Private Sub SetState(state As ConnectionStateEnum)
            _ConnectionState = state
            RaiseEvent ConnectionStateChanged(Me, New StateChangeEventArgs With {.ConnectionState = state})
        End Sub

        Private Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
    End Class
End Namespace
