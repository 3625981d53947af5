Imports System.Windows
Imports GaldeLio.MyriadMediaEngineCore5

Namespace MyriadLegacy
Public Class Myriad4ConnectionView

    Implements ComponentModel.INotifyPropertyChanged
    Implements MyriadDatabaseCore5.IViewTile

#Region "INotifyPropertyChanged"

    Public Shadows Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

#End Region

    Public Property CurrentUser As MyriadDatabaseCore5.MyriadUser Implements MyriadDatabaseCore5.ViewTileWithContent.CurrentUser
        Set(Value As MyriadDatabaseCore5.MyriadUser)
            ' A Nothing field always accepts the new value. Otherwise a notification is raised
            ' only on a real change.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(Value) Then
                _CurrentUser = Value
                NotifyPropertyChanged(NameOf(CurrentUser))
            End If
        End Set
        Get
            Return _CurrentUser
        End Get
    End Property

    Private _CurrentUser As MyriadDatabaseCore5.MyriadUser

    Public ReadOnly Property HasRibbon As Boolean = False Implements MyriadDatabaseCore5.IViewTile.HasRibbon

    Public Property IsRibbonMinimised As Boolean Implements MyriadDatabaseCore5.IViewTile.IsRibbonMinimised

    Public Property LayoutEditingActive As Boolean Implements MyriadDatabaseCore5.IViewTile.LayoutEditingActive
        Set(Value As Boolean)
            If Not _LayoutEditingActive.Equals(Value) Then
                _LayoutEditingActive = Value
                NotifyPropertyChanged(NameOf(LayoutEditingActive))
            End If
        End Set
        Get
            Return _LayoutEditingActive
        End Get
    End Property

    Private _LayoutEditingActive As Boolean

    Public ReadOnly Property TileTitle As String = "Remote Connection" Implements MyriadDatabaseCore5.IViewTile.TileTitle


    Public Property SharedSettings As MyriadDatabaseCore5.SharedSettings Implements MyriadDatabaseCore5.IViewTile.SharedSettings

    Public ReadOnly Property MetricsWatcher As Common5.Metrics.ViewWatcher = New Common5.Metrics.ViewWatcher(Me)

    Private ReadOnly _MyriadItemTypeDetailsDictionary As New Common5.ObservableDictionary(Of MyriadMediaEngineCore5.MyriadItemTypes, MyriadDatabaseCore5.MyriadItemTypeDetailsClass)

    Public Sub ProcessUserLoggingOut() Implements MyriadDatabaseCore5.ViewTileWithContent.ProcessUserLoggingOut

    End Sub

    Public Sub StartTile() Implements MyriadDatabaseCore5.ViewTileWithContent.StartTile
        _Myriad4RemoteConnection.Connect(False)
    End Sub

    Public Sub RestartTile() Implements MyriadDatabaseCore5.ViewTileWithContent.RestartTile
        _Myriad4RemoteConnection.Connect(False)
    End Sub

    Public Sub StopTile(unloading As Boolean) Implements MyriadDatabaseCore5.ViewTileWithContent.StopTile
        _Myriad4RemoteConnection.Disconnect()
    End Sub

    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements MyriadDatabaseCore5.ViewTileWithContent.SetXml
        Return _Myriad4RemoteConnection.SetXML(x)
    End Function

    Public Function GetXml() As XElement Implements MyriadDatabaseCore5.ViewTileWithContent.GetXml
        Return _Myriad4RemoteConnection.GetXml()
    End Function

    Public Property LogViewModel As MyriadPlayoutCore5.LogViewItems
        Set(Value As MyriadPlayoutCore5.LogViewItems)
            If _LogViewModel Is Nothing OrElse Not _LogViewModel.Equals(Value) Then
                _LogViewModel = Value
                NotifyPropertyChanged(NameOf(LogViewModel))
            End If
        End Set
        Get
            Return _LogViewModel
        End Get
    End Property

    Private _LogViewModel As MyriadPlayoutCore5.LogViewItems

    Public Property Playout4Connection As Connection.Playout4Connection
        Set(value As Connection.Playout4Connection)
            If _Playout4Connection Is Nothing OrElse Not _Playout4Connection.Equals(value) Then
                _Playout4Connection = value
                'Kick off the QAE connection
                Me.Myriad4RemoteConnection = value?.RemoteConnection
                NotifyPropertyChanged(NameOf(Playout4Connection))
            End If
        End Set
        Get
            Return _Playout4Connection
        End Get
    End Property

    Private _Playout4Connection As Connection.Playout4Connection

    ''' <summary>
    ''' WithEvents moves the LogItemsUpdated handler to whichever connection is assigned, so
    ''' replacing it stops updates from the old one.
    ''' </summary>
    Private WithEvents _Myriad4RemoteConnection As Myriad4RemoteConnection


    Public Property Myriad4RemoteConnection As Myriad4RemoteConnection
        Private Set(value As Myriad4RemoteConnection)
            If Me._Myriad4RemoteConnection Is Nothing OrElse Not _Myriad4RemoteConnection.Equals(value) Then
                Me._Myriad4RemoteConnection = value
                If Me._Myriad4RemoteConnection IsNot Nothing Then
                    'Update my view in case we're here post-event
                    _Myriad4RemoteConnection_LogItemsUpdated(_Myriad4RemoteConnection, Nothing)
                End If
                NotifyPropertyChanged(NameOf(Myriad4RemoteConnection))
            End If
        End Set
        Get
            Return _Myriad4RemoteConnection
        End Get
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        'Get the item type details for the box which say which colour to display the different types of item in
        Dim types As List(Of MyriadDatabaseCore5.MyriadItemTypeDetailsClass) = MyriadDatabaseCore5.StationSettings.GetNewMyriadItemTypeDetails()
        ' Every enum value gets an entry. Types with no details map to Nothing.
        _MyriadItemTypeDetailsDictionary.Clear()

        For Each value As Integer In [Enum].GetValues(GetType(MyriadItemTypes))
            Me._MyriadItemTypeDetailsDictionary.Add(CType(value, MyriadItemTypes), (From t In types Where t.ItemType = CType(value, MyriadItemTypes) Select t).FirstOrDefault)
        Next

    End Sub


    Private Sub LogItemsScrollViewer_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles LogItemsScrollViewer.SizeChanged
        If e.HeightChanged AndAlso Me.Myriad4RemoteConnection IsNot Nothing Then
            ' One display line per 25 pixels of height, never fewer than 5. For example, 300 px
            ' gives 12 lines and 100 px gives 5.
            Me.Myriad4RemoteConnection.LogNumberDisplayLines = Max(e.NewSize.Height / 25, 5)
        End If
    End Sub

    Private ReadOnly _UpdateInProgress As System.Threading.SemaphoreSlim = New System.Threading.SemaphoreSlim(1)

    ''' <summary>
    ''' Runs on a background thread. The semaphore lets only one update run at a time, so a slow
    ''' player adoption cannot overlap the next refresh of the same view items.
    ''' </summary>
    Private Async Sub _Myriad4RemoteConnection_LogItemsUpdated(sender As Myriad4RemoteConnection, e As EventArgs) Handles _Myriad4RemoteConnection.LogItemsUpdated
        'This method is called from a background thread so we need to
        'dispatch all operations to the UI thread

        '_LogViewModel is cached locally so the UI thread invocation
        'updates this object only
        Dim ThisLogView As MyriadPlayoutCore5.LogViewItems = _LogViewModel

        'This method contains a slow async operation - specifically, creating new
        'QAEItems. While this is going on, we want to stop it from being called.
        Await _UpdateInProgress.WaitAsync()
        Try
            Try
                Dim QaeItemCount As Integer
                ' A connection with no log clears the whole view rather than showing stale
                ' entries.
                If sender.LogItems Is Nothing Then
                    LogViewModel = Nothing
                Else
                    ' An update that waited behind the one that created the view takes that view.
                    If ThisLogView Is Nothing Then ThisLogView = If(_LogViewModel, New MyriadPlayoutCore5.LogViewItems())

                    QaeItemCount = sender.LogItems.Count

                    'Update the log UI.  It's essential that we await the result of this action
                    'and ensure that promotion to LogViewModel is conditional on this code
                    'completing without error
                    Await Me.Dispatcher.InvokeAsync(
                        Sub()
                            ' The pool of view items is grown or shrunk on the UI thread to match
                            ' the log count. Existing items are reused and filled in below.
                            While ThisLogView.Count < QaeItemCount
                                'Add a new item to the log display
                                Dim LogItem As New GaldeLio.MyriadPlayoutCore5.QaeLogItemViewModel(_MyriadItemTypeDetailsDictionary)

                                'And add it to this log view's pool of possible log entries
                                ThisLogView.Add(LogItem)
                            End While

                            While ThisLogView.Count > QaeItemCount
                                ThisLogView.RemoveAt(ThisLogView.Count - 1)
                            End While
                        End Sub)

                    'Create fake QaeItems from the logitems that have items with a media item linked to a player
                    'Ensure we only copy the ones that need to be copied, otherwise we'll run in to thread safety problems
                    'as the original player is being shared by both the QaeItem and the PlayerWrapper.
                    'NOTE: This shares players across connections in the same way that smooth does

                    Dim QaeViewItemList As List(Of MyriadPlayoutCore5.QaeLogItemViewModel) = ThisLogView.ToList()
                    Dim LogIndex As Integer = 0
                    For i = 0 To QaeItemCount - 1
                        If LogIndex >= QaeViewItemList.Count Then
                            QaeViewItemList(i).SetQaeAndLogItem(Nothing)
                        Else
                            Dim LogItem As MyriadDatabaseCore5.LogItem = sender.LogItems(LogIndex)
                            ' A log item is linked to a player only when the player's
                            ' ExtSchedulerReference equals its LegacyReference. The first match
                            ' wins.
                            Dim Player As MediaPlayerBase = (From p In _Playout4Connection.MediaPlayers.Players Where p.Value.ExtSchedulerReference IsNot Nothing AndAlso p.Value.ExtSchedulerReference.Equals(LogItem.LegacyReference) Select p.Value).FirstOrDefault
                            If Player IsNot Nothing Then
                                ' The log item takes the player's current media item, so the view
                                ' shows what the player actually holds.
                                LogItem.MediaItem = Player.State.MediaItem
                                Dim QaeItem As New MyriadPlayoutCore5.QaeMediaItem(LogItem, Nothing)
                                ' The wrapper stands for a player that already has the item
                                ' loaded, so it is marked fully cued, pre-cued and started.
                                QaeItem.CueLevel = 255
                                QaeItem.IsNextItemCued = True
                                QaeItem.IsNextItemPreCued = True
                                QaeItem.IsNextItemStarted = True

                                ' Adoption is awaited before the item is bound, so the view never
                                ' shows a QaeItem without its player.
                                Await QaeItem.AdoptPlayerAsync(Player)

                                QaeViewItemList(i).SetQaeAndLogItem(QaeItem)
                            Else
                                ' Without a matching player, any earlier QaeItem is cleared so
                                ' that a stale player state is not shown.
                                QaeViewItemList(i).LogItem = LogItem
                                QaeViewItemList(i).QaeItem = Nothing
                            End If
                        End If
                        LogIndex += 1
                    Next

                    'LogViewModel is only set once with the current logview object
                    If LogViewModel Is Nothing Then LogViewModel = ThisLogView
                End If
            Catch ex As Exception
                ReportError("updating the log view", ex, True)
            End Try
        Finally
            _UpdateInProgress.Release()
        End Try

    End Sub

End Class
End Namespace
