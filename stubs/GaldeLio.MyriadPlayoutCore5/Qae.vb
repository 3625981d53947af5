' Stand-in for the maker's QAE (the station's play queue), dashboard and favourites models
' (GaldeLio.MyriadPlayoutCore5): classes with the members that this program sets and reads. The
' items come only from the Playout 5 client's pushes.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections.SignalR

Namespace Global.GaldeLio.MyriadPlayoutCore5
    Public Enum QaeBaseItemStates
        Waiting
        Playing
    End Enum

    Public Class QaeState
        Public Property Mode As DbCoreShared.QaeModeEnum
    End Class

    Public Class QaeItems
        Public ReadOnly Property QaeItems As New List(Of QaeBaseItem)
    End Class

    Public Class QaeBaseItem
        Public Property LogItem As LogItem

        Public Overridable ReadOnly Property State As QaeBaseItemStates
            Get
                Return QaeBaseItemStates.Waiting
            End Get
        End Property
    End Class

    Public Class QaeMediaItem
        Inherits QaeBaseItem

        Public Sub New(logItem As LogItem, stationSettings As StationSettings)
            Me.LogItem = logItem
        End Sub

        Public Property CueLevel As Integer
        Public Property IsNextItemCued As Boolean
        Public Property IsNextItemPreCued As Boolean
        Public Property IsNextItemStarted As Boolean
        Public ReadOnly Property Player As MediaPlayerBase

        Public Function AdoptPlayerAsync(player As MediaPlayerBase) As Task
            _Player = player
            Return Task.CompletedTask
        End Function

        Public Overrides ReadOnly Property State As QaeBaseItemStates
            Get
                Return If(Player IsNot Nothing AndAlso Player.State.IsPlaying, QaeBaseItemStates.Playing, QaeBaseItemStates.Waiting)
            End Get
        End Property
    End Class

    ''' <summary>The station's QAE as the client last sent it.</summary>
    Public Class RemoteQae
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property Connection As PlayoutManagerClient
            Get
                Return _Connection
            End Get
            Set(value As PlayoutManagerClient)
                _Connection = value
            End Set
        End Property
        Private WithEvents _Connection As PlayoutManagerClient

        Public ReadOnly Property QaeState As New QaeState
        Public ReadOnly Property QaeItems As QaeItems

        Public Function GetQaeItem(logReference As Integer) As QaeBaseItem
            Return QaeItems?.QaeItems.FirstOrDefault(Function(i) i.LogItem IsNot Nothing AndAlso i.LogItem.LogReference = logReference)
        End Function

        Private Sub _Connection_QaeItemsUpdated(sender As PlayoutManagerClient, items As QaeItems) Handles _Connection.QaeItemsUpdated
            _QaeItems = items
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(QaeItems)))
        End Sub
    End Class

    ''' <summary>One line of a log display: a log item, and the QAE item that plays it, if any.</summary>
    Public Class QaeLogItemViewModel
        Implements INotifyPropertyChanged

        Private ReadOnly _ItemTypeDetails As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass)
        Private _LogItem As LogItem
        Private _QaeItem As QaeBaseItem

        Public Sub New(itemTypeDetails As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass))
            _ItemTypeDetails = itemTypeDetails
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property LogItem As LogItem
            Get
                Return _LogItem
            End Get
            Set(value As LogItem)
                _LogItem = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
            End Set
        End Property

        Public Property QaeItem As QaeBaseItem
            Get
                Return _QaeItem
            End Get
            Set(value As QaeBaseItem)
                _QaeItem = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
            End Set
        End Property

        Public Sub SetQaeAndLogItem(item As QaeBaseItem)
            QaeItem = item
            LogItem = item?.LogItem
        End Sub

        Public ReadOnly Property MediaItem As MediaItem
            Get
                Return LogItem?.MediaItem
            End Get
        End Property

        Public ReadOnly Property ItemType As MyriadItemTypeDetailsClass
            Get
                Dim details As MyriadItemTypeDetailsClass = Nothing
                If LogItem IsNot Nothing Then _ItemTypeDetails?.TryGetValue(LogItem.ItemType, details)
                Return details
            End Get
        End Property

        Public ReadOnly Property ItemTypeCued As MyriadItemTypeDetailsClass
            Get
                Return ItemType
            End Get
        End Property

        Public ReadOnly Property State As QaeBaseItemStates
            Get
                Return If(QaeItem?.State, QaeBaseItemStates.Waiting)
            End Get
        End Property

        ''' <summary>Loaded in a player and not yet playing.</summary>
        Public ReadOnly Property IsCued As Boolean
            Get
                Return QaeItem IsNot Nothing AndAlso State = QaeBaseItemStates.Waiting
            End Get
        End Property
    End Class

    Public Class LogViewItems
        Inherits ObservableCollection(Of QaeLogItemViewModel)
    End Class

    Public Class DashboardViewModel
        Public Sub New(qae As RemoteQae)
        End Sub

        Public Property MyriadItemTypeDetailsDictionary As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass)
        Public ReadOnly Property QaeItems As QaeItems

        Public Sub PopulateWithQaeItems(items As QaeItems, count As Integer)
            _QaeItems = items
        End Sub
    End Class

    ''' <summary>The favourite sets would come from the server: none arrive here, so CurrentSet stays Nothing.</summary>
    Public Class RemoteFavouritesModel
        Public Property Connection As PlayoutManagerClient
        Public Property MediaPlayers As MediaPlayers
        Public Property CurrentSet As FavouritesSet

        Public Function LoadAllSetsAsync() As Task
            Return Task.CompletedTask
        End Function
    End Class

    Public Class FavouritesSet
        Public ReadOnly Property FavouritesList As New List(Of FavouriteItemViewModel)
    End Class

    Public Class MediaItemViewModel
        Public Property MediaId As Integer
    End Class

    Public Class FavouriteItemViewModel
        Inherits MediaItemViewModel

        Public Property MediaPlayer As MediaPlayerBase
    End Class

    Public Class SmartInfoTilePreferences
        Inherits PreferencesBase
    End Class

    Public Class FavouritesTilePreferences
        Inherits PreferencesBase
    End Class
End Namespace
