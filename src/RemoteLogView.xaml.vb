Imports System.ComponentModel
Imports System.Windows.Controls
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections.SignalR

''' <summary>
''' Shows the QAE log that its Qae holds, one line per item, and tells which line the user selects.
''' </summary>
Public Class RemoteLogView

    Public Event HighlitItemChangedEvent(qaeLogItemViewModel As QaeLogItemViewModel)

    Public ReadOnly Property LogViewItems As New LogViewItems

    ''' <summary>The client whose item type details colour the lines.</summary>
    Public Property Connection As PlayoutManagerClient

    Private WithEvents _Qae As RemoteQae
    Public Property Qae As RemoteQae
        Get
            Return _Qae
        End Get
        Set(value As RemoteQae)
            _Qae = value
            ShowQaeItems()
        End Set
    End Property

    ' The client's pushes arrive on its own thread.
    Private Sub _Qae_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _Qae.PropertyChanged
        If e.PropertyName = NameOf(RemoteQae.QaeItems) Then Dispatcher.InvokeAsync(AddressOf ShowQaeItems)
    End Sub

    Private Sub ShowQaeItems()
        LogViewItems.Clear()
        If _Qae?.QaeItems Is Nothing Then Return
        For Each item In _Qae.QaeItems.QaeItems
            Dim line As New QaeLogItemViewModel(Connection?.MyriadItemTypeDetailsDictionary)
            line.SetQaeAndLogItem(item)
            LogViewItems.Add(line)
        Next
    End Sub

    Private Sub LogItemsListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LogItemsListBox.SelectionChanged
        RaiseEvent HighlitItemChangedEvent(TryCast(LogItemsListBox.SelectedItem, QaeLogItemViewModel))
    End Sub
End Class
