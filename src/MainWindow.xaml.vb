Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.MyriadPlayoutRemote5.Connection

''' <summary>
''' Shows the profile's connections, each in a ConnectionView: the first alone in single connection
''' mode, otherwise as many as fit a grid of NumberRows by NumberColumns.
''' </summary>
Public Class MainWindow

    Private ReadOnly Property ProfileSettings As PlayoutRemoteSettings
        Get
            Return DirectCast(Application.Current, Application).Settings
        End Get
    End Property

    Public Function LoadConnectionsAsync() As Task
        Dim profile = ProfileSettings
        ConnectionsGrid.Children.Clear()
        ConnectionsGrid.Rows = If(profile.SingleConnectionMode, 1, profile.NumberRows)
        ConnectionsGrid.Columns = If(profile.SingleConnectionMode, 1, profile.NumberColumns)
        For Each connectionSettings In profile.Connections.Take(ConnectionsGrid.Rows * ConnectionsGrid.Columns)
            ConnectionsGrid.Children.Add(CreateView(connectionSettings))
        Next
        Return Task.CompletedTask
    End Function

    Public Function StartConnectionsAsync(silentMode As Boolean) As Task
        Return Task.WhenAll(ConnectionsGrid.Children.OfType(Of ConnectionView).Select(Function(v) v.RemoteConnection.StartConnectionAsync(silentMode)))
    End Function

    Private Function CreateView(connectionSettings As Settings) As ConnectionView
        Dim view As New ConnectionView With {.RemoteConnection = CreateConnection(connectionSettings)}
        AddHandler view.OpenInNewWindow, AddressOf ConnectionView_OpenInNewWindow

        Dim editSettingsItem As New MenuItem With {.Header = "Connection Settings..."}
        AddHandler editSettingsItem.Click, Sub() EditSettings(view)
        view.ContextMenu = New ContextMenu
        view.ContextMenu.Items.Add(editSettingsItem)
        Return view
    End Function

    Private Shared Function CreateConnection(connectionSettings As Settings) As RemoteConnectionBase
        Select Case connectionSettings.MyriadPlayoutMode
            Case Settings.MyriadPlayoutModeEnum.Playout4, Settings.MyriadPlayoutModeEnum.NetworkSE
                Return New Playout4Connection(connectionSettings)
            Case Else
                Return New Playout5Connection(connectionSettings)
        End Select
    End Function

    Private Sub ConnectionView_OpenInNewWindow(sender As Object, e As RoutedEventArgs)
        Dim newWindow As New ConnectionWindow With {.RemoteConnection = DirectCast(sender, ConnectionView).RemoteConnection}
        newWindow.Show()
    End Sub

    ''' <summary>
    ''' Edits a copy of the connection's settings. On OK they go back into the profile, which is
    ''' saved, and the connection is made again from them, since the mode may have changed its kind.
    ''' </summary>
    Private Async Sub EditSettings(view As ConnectionView)
        Dim oldConnection = view.RemoteConnection
        Dim dialog As New SettingsWindow With {.Owner = Me, .ConnectionSettings = New Settings(oldConnection.Settings)}
        If Not dialog.ShowDialog().GetValueOrDefault() Then Return

        oldConnection.CloseCommand.Execute()
        oldConnection.Settings.CopySettingsFrom(dialog.ConnectionSettings)
        ProfileSettings.SaveProfile()
        view.RemoteConnection = CreateConnection(oldConnection.Settings)
        Await view.RemoteConnection.StartConnectionAsync(False)
    End Sub
End Class
