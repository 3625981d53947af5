' Shows the split advert breaks currently held by a playout manager connection as a bound list of
' view models and keeps that list in step with the connection. Setting the connection, connecting,
' changing the active station, pressing refresh and most split break notifications all call
' ReadUpdateDisplayAsync. That method queues behind any refresh still running, reads the breaks
' into _AdvertBreaks, then rebuilds VisibleBreaks on the UI thread. Closing, disconnecting, losing
' the station or a failed read clear the list through ClearLogDisplay.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Markup
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.AdvertBreaks
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore5.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore5.Ui.Splits

Public Class RemoteSplitLogView
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Defaults to Gbp until set or bound.
    ''' </summary>
    Public Shared ReadOnly CurrencySymbolProperty As DependencyProperty = DependencyProperty.Register("CurrencySymbol", GetType(CurrencyEnum), GetType(RemoteSplitLogView), New PropertyMetadata(CurrencyEnum.Gbp))

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Property CurrencySymbol As CurrencyEnum
        Get
            Return GetValue(CurrencySymbolProperty)
        End Get
        Set(ByVal value As CurrencyEnum)
            ' XAML bindings call SetValue directly, so this equality check applies only to
            ' assignments made through this property in code.
            If Not CurrencySymbol.Equals(value) Then
                SetValue(CurrencySymbolProperty, value)
            End If
        End Set
    End Property

#Region "Connections"

    Private WithEvents _Connection As PlayoutManagerClient
    Public Property Connection As PlayoutManagerClient
        Get
            Return _Connection
        End Get
        Set(ByVal Value As PlayoutManagerClient)
            ' While no connection is held, even assigning Nothing counts as a change: it notifies
            ' and starts a refresh, which returns at once for lack of a connection.
            If _Connection Is Nothing OrElse Not _Connection.Equals(Value) Then
                _Connection = Value
                NotifyPropertyChanged(NameOf(Connection))
                ' The refresh is started but not awaited, so the setter returns before the breaks
                ' are read.
                ReadUpdateDisplayAsync()
                HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
            End If
        End Set
    End Property

    Private Sub _Connection_ConnectionStateChanged(sender As PlayoutManagerClient, e As PlayoutManagerClient.StateChangeEventArgs) Handles _Connection.ConnectionStateChanged
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        ' Commands are re-evaluated even when no state arguments arrive; only Closed and
        ' Disconnected clear the list, and every other state keeps it.
        If e Is Nothing Then Return
        Select Case e.ConnectionState
            Case MyriadCore5.Connections.Responses.ConnectionStateEnum.Closed, MyriadCore5.Connections.Responses.ConnectionStateEnum.Disconnected
                ClearLogDisplay()
        End Select
    End Sub

    Private Sub _Connection_DisconnectedEvent(sender As PlayoutManagerClient, e As EventArgs) Handles _Connection.DisconnectedEvent
        ClearLogDisplay()
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Raw breaks from the last read; Nothing means there has been no read yet, the read returned
    ''' no result, or the display was cleared.
    ''' </summary>
    Private _AdvertBreaks As List(Of AdvertBreak)

    Private _VisibleBreaks As ObservableCollection(Of AdvertBreakViewModel)
    Public Property VisibleBreaks As ObservableCollection(Of AdvertBreakViewModel)
        Get
            Return _VisibleBreaks
        End Get
        Set(ByVal value As ObservableCollection(Of AdvertBreakViewModel))
            If _VisibleBreaks Is Nothing OrElse Not _VisibleBreaks.Equals(value) Then
                _VisibleBreaks = value
                NotifyPropertyChanged(NameOf(VisibleBreaks))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs on the UI thread, reached only through SetLogViewItemsAsync, because it changes the
    ''' bound collection.
    ''' </summary>
    Private Sub SetLogViewItemsInvoked()
        DebugMode.Maximum.EnterMethod2("")
        If _AdvertBreaks Is Nothing Then
            ' Dropping the collection empties the view; the next fill creates a fresh one.
            VisibleBreaks = Nothing
            DebugMode.Maximum.ExitMethod2("No Advert breaks")
            Return
        End If

        ' The existing collection is reused so that bound controls see Clear and Add changes on
        ' the same instance instead of a replaced reference.
        Dim myBreaks = _VisibleBreaks
        If myBreaks Is Nothing Then myBreaks = New ObservableCollection(Of AdvertBreakViewModel)
        ' The station's split advert colour is passed when connection and settings exist,
        ' otherwise Nothing.
        Dim advertBreakViewModels = _AdvertBreaks.Select(Function(b) New AdvertBreakViewModel(b, _Connection?.MyriadStationSettings?.SplitAdvertBackColor)).ToList

        If Connection?.MediaEngineRemote?.RemoteMediaPlayers?.Players?.Values IsNot Nothing Then
            For Each breakViewModel In advertBreakViewModels
                Dim matchingPlayers = Connection?.MediaEngineRemote?.RemoteMediaPlayers?.Players?.Values.
                        Where(Function(p)
                                  ' The positive-reference test stops players without a log
                                  ' reference from matching breaks whose parent reference is also
                                  ' 0; when several players match, the first is taken.
                                  Return p.LogReference > 0 AndAlso p.LogReference.Equals(breakViewModel.AdvertBreak.ParentLogReference)
                              End Function)
                Dim matchingPlayer As MediaPlayerBase = matchingPlayers.FirstOrDefault
                If matchingPlayer IsNot Nothing Then breakViewModel.MediaPlayer = matchingPlayer
            Next
        End If


        myBreaks.Clear()
        myBreaks.AddRange(advertBreakViewModels)
        If VisibleBreaks Is Nothing Then VisibleBreaks = myBreaks
        DebugMode.Maximum.ExitMethod2("")
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Without this WPF formats bound dates and numbers as en-US; here it follows the current
        ' thread culture.
        Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub

#End Region

#Region "MedialPlayers"
    Private Async Sub _Connection_ConnectedEvent(sender As PlayoutManagerClient, e As EventArgs) Handles _Connection.ConnectedEvent
        Await ReadUpdateDisplayAsync()
    End Sub

    Private Async Sub _Connection_SplitPlayerBreakNotificationReceived(sender As PlayoutManagerClient, e As SplitBreakNotificationEventArgs) Handles _Connection.SplitPlayerBreakNotificationReceived
        DebugMode.Normal.EnterMethod2("")
        If sender Is Nothing Then
            DebugMode.Normal.ExitMethod2("No Sender")
            Return
        End If
        Append($"Type: '{e.NotificationType}: Date: {e.BreakDateUtc}'", DebugMode.Normal, DebugIndent.None)
        Try
            Select Case e.NotificationType
                Case ISplitManager.NotificationTypeEnum.AdvertBreakCollectionUpdated
                    Await ReadUpdateDisplayAsync()
                Case Else
                    ' No breaks shown yet means the notification is ignored, including a created
                    ' break.
                    If VisibleBreaks Is Nothing Then Return
                    ' A notification is tied to a shown break only by an exact match between its
                    ' UTC break date and the break's reference date.
                    Dim advertBreak = VisibleBreaks.ToList().Where(Function(b) b.AdvertBreak.ReferenceDateTimeUtc.Equals(e.BreakDateUtc)).FirstOrDefault()

                    If advertBreak Is Nothing Then
                        ' An update or deletion for a break that is not shown is ignored; only a
                        ' newly created one forces a reread.
                        If e.NotificationType = ISplitManager.NotificationTypeEnum.AdvertBreakCreated Then Await ReadUpdateDisplayAsync()
                    Else
                        Select Case e.NotificationType
                            Case ISplitManager.NotificationTypeEnum.AdvertBreakCreated, ISplitManager.NotificationTypeEnum.AdvertBreakUpdated
                                ' Unlike the full rebuild, this match uses the notification's
                                ' reference without the positive-reference test; the reread that
                                ' follows rebuilds the view models and matches players again.
                                Dim matchingPlayers = Connection?.MediaEngineRemote?.RemoteMediaPlayers?.Players?.Values.Where(Function(p) p.LogReference.Equals(e.Reference))
                                Dim matchingPlayer As MediaPlayerBase = matchingPlayers?.FirstOrDefault()
                                If matchingPlayer IsNot Nothing Then advertBreak.MediaPlayer = matchingPlayer
                                Await ReadUpdateDisplayAsync()
                            Case ISplitManager.NotificationTypeEnum.AdvertBreakDeleted, ISplitManager.NotificationTypeEnum.AdvertBreakDeletedWithInvalidStatus, ISplitManager.NotificationTypeEnum.SplitBreakRemoved
                                advertBreak.MediaPlayer = Nothing
                                Await ReadUpdateDisplayAsync()
                        End Select
                    End If

            End Select
        Catch ex As Exception
            ReportError("handling a split break notification", ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Marshals the rebuild onto the dispatcher when called from another thread; any exception
    ''' reaches the caller, which reports it.
    ''' </summary>
    Private Async Function SetLogViewItemsAsync() As Task
        Try
            If Dispatcher.CheckAccess() Then
                SetLogViewItemsInvoked()
            Else
                Await Dispatcher.InvokeAsync(AddressOf SetLogViewItemsInvoked)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    Private Async Sub RefreshLogDisplayButton_Click(sender As Object, e As RoutedEventArgs) Handles RefreshLogDisplayButton.Click
        Await ReadUpdateDisplayAsync()
    End Sub

    Private _DisplayTask As System.Threading.Tasks.Task

    Private Async Function ReadUpdateDisplayAsync() As Task
        DebugMode.Normal.EnterMethod2("")
        ' A refresh that starts while another is still running waits until none is running, so
        ' reads started here do not overlap an earlier one, even when several refreshes wait.
        Do While _DisplayTask IsNot Nothing AndAlso Not _DisplayTask.IsCompleted : Await _DisplayTask : Loop
        ' Stored before awaiting so that refreshes arriving meanwhile find this read and wait on
        ' it.
        _DisplayTask = ReadSplitBreakItemsAsync()
        Await _DisplayTask
        DebugMode.Normal.ExitMethod2("")
    End Function

    Private Async Function ReadSplitBreakItemsAsync() As Task
        DebugMode.Maximum.EnterMethod2("")
        ' Without a connection the current display is left as it is.
        If _Connection Is Nothing Then
            DebugMode.Maximum.ExitMethod2("No connection")
            Return
        End If
        Try
            ' Cleared first, so a null response leaves _AdvertBreaks as Nothing and the rebuild
            ' removes the list.
            _AdvertBreaks = Nothing
            Dim split As ObjectResult(Of List(Of AdvertBreak)) = Await _Connection.ReadCurrentSplitPlayerBreaksAsync()
            _AdvertBreaks = split?.Result
        Catch ex As Exception
            ReportError("reading split breaks from the connection", ex, True)
            ' A failed read clears the list instead of leaving older breaks on screen.
            ClearLogDisplay()
            DebugMode.Maximum.ExitMethod2("Failed")
            Return
        End Try
        Try
            ' Kept in its own Try so that failures while displaying are reported apart from
            ' failures while reading.
            Await SetLogViewItemsAsync()
        Catch ex As Exception
            ReportError("setting the recieved break information into the Log View", ex, True)
        End Try
        DebugMode.Maximum.ExitMethod2("")
    End Function
    Private Async Sub _Connection_ActiveStationChanged(sender As PlayoutManagerClient, station As MyriadDatabaseCore5.StationInfo, previousStationInfo As MyriadDatabaseCore5.StationInfo) Handles _Connection.ActiveStationChanged
        ' Losing the active station clears the list; any other station change reads that station's
        ' breaks.
        If station Is Nothing Then ClearLogDisplay() : Return
        Await ReadUpdateDisplayAsync()
    End Sub

    Private Sub ClearLogDisplay()
        ' The lambda is an Async Sub, so the caller cannot await the update, and this clearing
        ' does not wait behind _DisplayTask.
        DispatchService.Invoke(Async Sub()
                                   _AdvertBreaks = Nothing
                                   Await SetLogViewItemsAsync()
                               End Sub)
    End Sub

End Class
