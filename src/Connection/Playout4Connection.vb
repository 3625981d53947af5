' Adapts a legacy Myriad 4 remote TCP connection to the RemoteConnectionBase contract used by the
' rest of the application. The constructor copies display flags from Settings and forces the
' dashboard, clock, smart info and favourites off. Events from the wrapped _RemoteConnection are
' relayed outward: the player count updates MediaPlayers, property changes are re-raised under
' this class's names, and status changes refresh commands and the connection properties. Starting
' a connection first closes the current one, then sets the address and port on a background thread
' before connecting. Several base hooks are left empty, and the station settings properties return
' Nothing.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Time
Imports GaldeLio.MyriadPlayoutRemote5.MyriadLegacy


Namespace Connection
Public Class Playout4Connection
    Inherits RemoteConnectionBase


    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Settings may be Nothing; the show flags then keep whatever the parameterless constructor
    ''' left, and MediaPlayersAllowed returns False.
    ''' </summary>
    Public Sub New(newSettings As Settings)
        Me.New()
        Me.Settings = newSettings
        If Me.Settings IsNot Nothing Then
            With Me.Settings
                ___BRDebug.Append($"Playout4Connection to '{ .ComputerAddress }', { .MyriadPlayoutMode } { .DisplayId }", DebugMode.Normal, DebugIndent.None)
                Me.ShowDashboard = False
                Me.ShowClock = False
                Me.ShowLog = .ShowLog
                Me.ShowMediaPlayers = .ShowMediaPlayers
                Me.ShowSmartInfo = False
                Me.ShowFavourites = False
                Me.ShowVuMeters = .ShowVuMeters
            End With
        End If
    End Sub

    Protected Overrides Sub ShowLogChanged(newValue As Boolean)

        ' Nothing for this base class

    End Sub


    Protected Overrides Sub ShowDashboardChanged(newValue As Boolean)

        ' Nothing for this base class

    End Sub

    Protected Overrides Sub QaeGo()

        ' Nothing for this base class

    End Sub

    Protected Overrides Sub ShowMediaPlayersChanged(newValue As Boolean)

        ' Nothing for this base class

    End Sub

    Public Overrides ReadOnly Property MediaPlayersAllowed As Boolean
        Get
            If Me.Settings Is Nothing Then Return False
            ' Only NetworkSE mode allows media players; any other mode gives False.
            If Me.Settings?.MyriadPlayoutMode = Settings.MyriadPlayoutModeEnum.NetworkSE Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteStationSettings As MyriadDatabaseCore5.StationSettings
        Get
            Return Nothing  ' N/A
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteStationEnablerCodeInformation As MyriadDatabaseCore5.Stations.StationEnablerCodeInfo
        Get
            Return Nothing  ' N/A
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteStationInformation As MyriadDatabaseCore5.StationInfo
        Get
            ' Unlike the other station properties, this one passes through the wrapped
            ' connection's value, and its changes are relayed by the PropertyChanged handler
            ' below.
            Return Me._RemoteConnection.RemoteStationInformation
        End Get
    End Property

    ''' <summary>
    ''' Created with each instance; WithEvents attaches the Handles methods below to this object.
    ''' </summary>
    Private WithEvents _RemoteConnection As New GaldeLio.MyriadPlayoutRemote5.MyriadLegacy.Myriad4RemoteConnection
    Public ReadOnly Property RemoteConnection As Myriad4RemoteConnection
        Get
            Return Me._RemoteConnection
        End Get
    End Property

    Private Sub _RemoteConnection_LogItemsUpdated(sender As Myriad4RemoteConnection, e As EventArgs) Handles _RemoteConnection.LogItemsUpdated

    End Sub

    ''' <summary>
    ''' Each time the remote player count changes, the sender's MediaPlayers is assigned to this
    ''' connection's MediaPlayers.
    ''' </summary>
    Private Sub _RemoteConnection_PlayersCountUpdated(sender As Myriad4RemoteConnection, e As EventArgs) Handles _RemoteConnection.PlayersCountUpdated
        Me.MediaPlayers = sender.MediaPlayers
    End Sub

    ''' <summary>
    ''' A RemoteStationInformation change also raises Caption, while QaeMode is pushed into
    ''' RemoteQae's state; other property names are ignored.
    ''' </summary>
    Private Sub _RemoteConnection_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _RemoteConnection.PropertyChanged
        Select Case e.PropertyName
            Case "RemoteStationInformation"
                MyBase.NotifyPropertyChanged(NameOf(Me.RemoteStationInformation))
                MyBase.NotifyPropertyChanged(NameOf(Caption))
            Case "QaeMode"
                Me.RemoteQae.QaeState.Mode = Me._RemoteConnection.QaeMode
        End Select
    End Sub

    ''' <summary>
    ''' CanExecute is re-evaluated first so that command-bound controls update, then IsConnected and
    ''' ConnectionState are notified, since both read the wrapped connection's status.
    ''' </summary>
    Private Sub _RemoteConnection_StatusChanged(sender As Myriad4RemoteConnection, e As EventArgs) Handles _RemoteConnection.ConnectionStatusChanged

        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        MyBase.NotifyPropertyChanged(NameOf(IsConnected))
        MyBase.NotifyPropertyChanged(NameOf(ConnectionState))
    End Sub

    ''' <summary>
    ''' QAE go is never allowed here, which matches the empty QaeGo.
    ''' </summary>
    Protected Overrides Function CanQaeGo() As Boolean

        Return False

    End Function

    Protected Overrides Sub ToggleDucking()

    End Sub
    Public Overrides ReadOnly Property ConnectionState As MyriadCore5.Connections.Responses.ConnectionStateEnum
        Get
            ' Maps the TCP status onto the shared connection state enum.
            Select Case Me._RemoteConnection.ConnectionStatus
                Case TCPConnection.StatusEnum.Connected : Return MyriadCore5.Connections.Responses.ConnectionStateEnum.[Connected]
                Case TCPConnection.StatusEnum.Connecting : Return MyriadCore5.Connections.Responses.ConnectionStateEnum.Connecting
                Case TCPConnection.StatusEnum.Disconnected : Return MyriadCore5.Connections.Responses.ConnectionStateEnum.Disconnected
                ' Disconnected stays Disconnected, so ConnectCommand and ToggleConnectCommand can
                ' connect again. Any other status is shown as Closed.
                Case Else : Return MyriadCore5.Connections.Responses.ConnectionStateEnum.Closed
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property IsConnected As Boolean
        Get
            Return Me._RemoteConnection.IsConnected
        End Get
    End Property


    Public Overrides ReadOnly Property RemoteSettings As MyriadPlayoutCore5.Connections.SignalR.IPlayoutManager.Settings
        Get
            Return Nothing
        End Get
    End Property

    Protected Overrides Async Function DoStartConnectionWorkAsync(silentMode As Boolean) As Task(Of Boolean)

        ' Closing first drops any previous connection before the address and port are changed.
        ' Settings must be set by now, because the task reads it without a check.
        Await Me.DoCloseConnectionWorkAsync()
        Await Task.Run(
            Sub()
                With Me._RemoteConnection
                    .ConnectionAddress = Me.Settings.ComputerAddress
                    ' NetworkSE adds SplitId to the base port, so SplitId 3 connects on 6953;
                    ' every other mode uses 6950.
                    Select Case Me.Settings.MyriadPlayoutMode
                        Case Settings.MyriadPlayoutModeEnum.NetworkSE
                            .ConnectionPort = 6950 + Me.Settings.SplitId
                        Case Else
                            .ConnectionPort = 6950
                    End Select
                    .Connect(True)
                End With
            End Sub
        )
        ' Returns True regardless of whether Connect succeeds; the outcome arrives through
        ' ConnectionStatusChanged.
        Return True
    End Function

    Public Overrides Async Function DoCloseConnectionWorkAsync() As Task

        Me._RemoteConnection.Disconnect()
        ' Disconnect runs synchronously; awaiting a completed task only satisfies the Async
        ' signature.
        Await Task.CompletedTask

    End Function

End Class
End Namespace
