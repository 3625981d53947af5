Imports System.IO
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5
Imports Myriad4Server

''' <summary>
''' Playout4Server is started on this port. The link only meets it if NetworkSE mode connects to
''' 6950 plus SplitId. For example, a free port of 51000 gives a SplitId of 44050.
''' </summary>
Public Class Playout4ConnectionTests
    Private Const STATION_FILE As String =
        "<station name=""Studio A"" qaeMode=""autofade"">
           <log>
             <item reference=""101"" type=""Song"" title=""First"" artist=""Band"" duration=""00:03:25""/>
             <item reference=""102"" type=""Jingle"" title=""Ident"" artist="""" duration=""00:00:05""/>
           </log>
           <players>
             <player number=""1"" reference=""102"" title=""Ident"" playing=""true""/>
             <player number=""2"" reference="""" title="""" playing=""false""/>
           </players>
         </station>"

    <Fact>
    Public Sub NetworkSEConnectionConnectsToTheSplitsPortAndMirrorsTheStation()
        ' The server reads this file for every answer and resends everything when the file's write
        ' time changes, so the file must exist before Start.
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, STATION_FILE)
        Dim port = FreePort()
        Dim server As New Playout4Server(port, file)
        server.Start()
        Dim connection As New Playout4Connection(New Settings("localhost") With {
            .MyriadPlayoutMode = Settings.MyriadPlayoutModeEnum.NetworkSE, .SplitId = port - 6950})
        Dim logUpdates = 0
        ' The count is increased atomically, whichever thread raises the event.
        AddHandler connection.RemoteConnection.LogItemsUpdated, Sub(sender, e) Threading.Interlocked.Increment(logUpdates)
        Try
            connection.StartConnectionAsync(True).Wait()
            ' The server sends the log and the players only in answer to LOG and PLAYERS requests,
            ' so both can arrive after the connect task has ended.
            WaitUntil(Function() connection.RemoteConnection.LogItems IsNot Nothing AndAlso connection.MediaPlayers.Players.Count = 2)

            Assert.Equal(ConnectionStateEnum.Connected, connection.ConnectionState)
            Assert.Equal("Studio A on localhost", connection.Caption)
            Assert.Equal({"101", "102"}, connection.RemoteConnection.LogItems.Select(Function(i) i.LegacyReference))
            Assert.Equal("Band", connection.RemoteConnection.LogItems(0).MediaItem.Artist)
            Dim ident = connection.RemoteConnection.LogItems(1)
            Dim player = connection.MediaPlayers.Players(1)
            ' Player 1 in the file holds reference 102, the ident's reference, so the player must
            ' match the second log item by that reference.
            Assert.Equal(ident.LegacyReference, player.ExtSchedulerReference)
            Assert.True(player.State.IsPlaying)
            Assert.Null(connection.MediaPlayers.Players(2).ExtSchedulerReference)
            WaitUntil(Function() connection.RemoteQae.QaeState.Mode = DbCoreShared.QaeModeEnum.autofade)

            connection.CloseCommand.Execute()
            Assert.Equal(ConnectionStateEnum.Disconnected, connection.ConnectionState)
            Assert.False(connection.IsConnected)

            Dim updatesBefore = logUpdates
            ' A fresh log update shows that the reopened link asked for the log and got it again,
            ' which IsConnected alone would not show.
            connection.ToggleConnectCommand.Execute()
            WaitUntil(Function() connection.IsConnected AndAlso logUpdates > updatesBefore)
        Finally
            ' Closed first: a link that loses its server tries again at once, without end.
            connection.CloseCommand.Execute()
            server.Stop()
            IO.File.Delete(file)
        End Try
    End Sub
End Class
