Imports System.IO
Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports Mode = GaldeLio.MyriadPlayoutRemote5.Connection.Settings.MyriadPlayoutModeEnum

Public Class SettingsTests
    ''' <summary>
    ''' Every row holds the same values, so each shows what its mode picks. MultiStationEngine adds
    ''' a split marker when IsSplitStation is set, and the RES mode names the user and
    ''' StationIdViaRes. NetworkSE shows only SplitId, while the single-station and Playout 4 modes
    ''' show n/a.
    ''' </summary>
    <Theory>
    <InlineData(Mode.SingleStation, False, "n/a")>
    <InlineData(Mode.SingleStationEngine, False, "n/a")>
    <InlineData(Mode.MultiStation, False, "Station: 12")>
    <InlineData(Mode.MultiStationEngine, True, "Station: 12 (Split Station)")>
    <InlineData(Mode.Playout5ViaRES, False, "jo, Station: 34")>
    <InlineData(Mode.Playout4, False, "n/a")>
    <InlineData(Mode.NetworkSE, False, "3")>
    Public Sub DisplayIdNamesWhatTheModeConnectsTo(playoutMode As Mode, isSplitStation As Boolean, expected As String)
        Dim s As New Settings With {.MyriadPlayoutMode = playoutMode, .StationId = 12, .StationIdViaRes = 34,
                                    .SplitId = 3, .Username = "jo", .IsSplitStation = isSplitStation}
        Assert.Equal(expected, s.DisplayId)
    End Sub

    <Fact>
    Public Sub ShowSummaryListsThePartsTheModeCanShow()
        Dim s As New Settings With {.ShowSmartInfo = True, .ShowFavourites = True, .ShowVuMeters = True}
        ' With every part shown there are seven letters. Turning the dashboard off removes two of
        ' them, D and C.
        Assert.Equal("P,D,C,L,S,F,V", s.ShowSummary)
        s.ShowDashboard = False
        Assert.Equal("P,L,S,F,V", s.ShowSummary)
        ' The mode limits the list whatever is switched on: NetworkSE keeps only P and V, and
        ' Playout 4 keeps only V.
        s.MyriadPlayoutMode = Mode.NetworkSE
        Assert.Equal("P,V", s.ShowSummary)
        s.MyriadPlayoutMode = Mode.Playout4
        Assert.Equal("V", s.ShowSummary)
    End Sub

    <Fact>
    Public Sub SimpleCaptionIsTheHostUnlessOverridden()
        ' The port after the colon is left out of the caption.
        Dim s As New Settings("studio-pc:6950")
        Assert.Equal("studio-pc", s.SimpleCaption)
        s.UseCaptionOverride = True
        s.CaptionOverride = "Breakfast"
        Assert.Equal("Breakfast", s.SimpleCaption)
    End Sub

    ''' <summary>
    ''' Fills in the connection properties and a RemoteTCP monitor source, so that copying and
    ''' reloading have something to keep in each one.
    ''' </summary>
    Private Shared Function FullSettings(address As String, playoutMode As Mode) As Settings
        Dim s As New Settings(address) With {
            .MyriadPlayoutMode = playoutMode, .StationId = 4, .IsSplitStation = True, .StationIdViaRes = 9,
            .PlayoutEngineReference = "ENGINE2", .SplitId = 2, .Username = "presenter", .PasswordPlain = "s3cret!",
            .UseCaptionOverride = True, .CaptionOverride = "Studio B", .VuMetersEnabled = True,
            .ShowMediaPlayers = False, .ShowMediaPlayerVolume = False, .ShowLargeMediaPlayerVolume = True,
            .ShowDashboard = False, .ShowClock = False, .ShowLog = False, .ShowSmartInfo = True,
            .ShowFavourites = True, .ShowVuMeters = True}
        s.AudioMonitorSettings.Source.SourceType = AudioMonitorSource.SourceTypeEnum.RemoteTCP
        Return s
    End Function

    Private Shared Sub AssertSameSettings(expected As Settings, actual As Settings)
        ' Reflection checks each public property, so a property added to Settings is covered
        ' without changing the test. The monitor settings are an object and are compared by their
        ' source type, and RememberedPassword is not compared.
        For Each prop In GetType(Settings).GetProperties().Where(Function(p) p.Name <> "AudioMonitorSettings" AndAlso p.Name <> "RememberedPassword")
            Assert.True(Equals(prop.GetValue(expected), prop.GetValue(actual)), prop.Name)
        Next
        Assert.Equal(expected.AudioMonitorSettings.Source.SourceType, actual.AudioMonitorSettings.Source.SourceType)
    End Sub

    <Fact>
    Public Sub CopySettingsFromCopiesEveryField()
        Dim original = FullSettings("studio-pc", Mode.MultiStationEngine)
        AssertSameSettings(original, New Settings(original))
    End Sub

    <Fact>
    Public Sub AProfileWithoutAFileGivesOneLocalhostConnection()
        ' A new GUID name means no profile file exists yet.
        Dim profileName = "Test-" & Guid.NewGuid().ToString("N")
        Try
            Dim profile As New PlayoutRemoteSettings
            ' LoadProfile reports False when there is no file, and still leaves one connection, to
            ' localhost.
            Assert.False(profile.LoadProfile(profileName, True))
            Assert.Equal("localhost", Assert.Single(profile.Connections).ComputerAddress)
        Finally
            ' GetMyriadLocalFilesDirectory ends in the Myriad v5 folder, so its parent is the
            ' profile's own folder, which is removed with everything in it.
            Directory.Delete(Path.GetDirectoryName(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName)), True)
        End Try
    End Sub

    <Fact>
    Public Sub AProfileKeepsItsConnectionsAcrossSaveAndLoad()
        Dim profileName = "Test-" & Guid.NewGuid().ToString("N")
        Try
            Dim saved As New PlayoutRemoteSettings With {.SingleConnectionMode = False, .NumberRows = 2, .NumberColumns = 3}
            ' Loading first gives the object its profile name for SaveProfile. The connection it
            ' leaves is cleared before the two connections are added.
            saved.LoadProfile(profileName, True)
            saved.Connections.Clear()
            saved.Connections.Add(FullSettings("studio-pc", Mode.Playout5ViaRES))
            saved.Connections.Add(FullSettings("other-pc:8080", Mode.MultiStation))
            Assert.True(saved.SaveProfile())
            Dim file = Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName), "PlayoutRemoteSettings.xml")
            ' The saved file holds no trace of the plain password.
            Assert.DoesNotContain("s3cret!", IO.File.ReadAllText(file))

            Dim loaded As New PlayoutRemoteSettings
            Assert.True(loaded.LoadProfile(profileName, True))
            Assert.False(loaded.SingleConnectionMode)
            Assert.Equal(2, loaded.NumberRows)
            Assert.Equal(3, loaded.NumberColumns)
            Assert.Equal(2, loaded.Connections.Count)
            ' The first connection, a RES one, must come back with its address unchanged.
            AssertSameSettings(saved.Connections(0), loaded.Connections(0))
            ' A Playout 5 address takes no port: it comes back without it.
            saved.Connections(1).ComputerAddress = "other-pc"
            AssertSameSettings(saved.Connections(1), loaded.Connections(1))
        Finally
            Directory.Delete(Path.GetDirectoryName(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName)), True)
        End Try
    End Sub
End Class
