Imports GaldeLio.BRCommon5
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Windows.Threading
Imports System.Xml
Imports System.Xml.Linq
Imports System.Runtime.Remoting.Contexts
Imports GaldeLio.MyriadPlayoutRemote5.Connection
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadCore5
Imports System.IO.IsolatedStorage
Imports System.Windows


''' <summary>
''' Loads and saves one named profile's playout remote settings as an XML file in that profile's
''' local files directory, and exposes the layout and startup values with change notification so
''' bound views update. LoadProfile must run before SaveProfile, because it sets the private file
''' path; until then SaveProfile returns False. LoadProfile fills the shared Connections list from
''' the connection elements and the layout and startup properties from their own elements.
''' SaveProfile writes the same values back into the existing document, so other children of the
''' root survive a save.
''' </summary>
Public Class PlayoutRemoteSettings

    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Replaced by LoadProfile with the requested name, or with "Profile1" when none is given.
    ''' </summary>
    Public ProfileName As String = "Profile1"

    Public Const RES5_UPDATE_LOCATION = "https://api.appcenter.ms/v0.1/public/sparkle/apps/YOUR_APP_ID"

    ''' <summary>
    ''' Stays empty until LoadProfile has made sure the profile directory exists, and SaveProfile
    ''' refuses to write while it is empty.
    ''' </summary>
    Private _SettingsFileName As String = ""

    ''' <summary>
    ''' The list reference never changes, so holders of it see the contents that LoadProfile clears
    ''' and refills.
    ''' </summary>
    Public ReadOnly Connections As New List(Of Settings)

    ''' <summary>
    ''' Called by each property setter only when the value really changes.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Returns True only when an existing settings file was read and parsed. A missing file gives
    ''' False with whatever connections were already held, plus a localhost entry if there were
    ''' none. A failure creating the directory or reading the file is reported through the debug
    ''' helper, and silentMode is passed on to it.
    ''' </summary>
    Public Function LoadProfile(requestedProfileName As String, silentMode As Boolean) As Boolean
        ___BRDebug.EnterMethod($"ProfileName:{requestedProfileName}")

        If String.IsNullOrEmpty(requestedProfileName) OrElse requestedProfileName = "" Then
            requestedProfileName = "Profile1"
        End If
        ProfileName = requestedProfileName

        Dim localFileLocation = MediaEngCoreShared.GetMyriadLocalFilesDirectory(requestedProfileName)
        Try
            If Not System.IO.Directory.Exists(localFileLocation) Then
                ___BRDebug.Append("Creating " & localFileLocation, DebugMode.Normal, DebugIndent.None)
                System.IO.Directory.CreateDirectory(localFileLocation)
            End If
        Catch ex As Exception
            ___BRDebug.ReportError($"creating the file location '{localFileLocation}'", ex, silentMode)
            ___BRDebug.ExitMethod()
            Return False
        End Try

        ' Setting the path here, even when the file does not exist yet, lets a later SaveProfile
        ' create the file for a new profile.
        _SettingsFileName = IO.Path.Combine(localFileLocation, "PlayoutRemoteSettings.xml")

        If File.Exists(_SettingsFileName) Then
            Dim xml As XDocument
            Try
                ' The share flags let the file be opened while another handle has it open for
                ' writing or deleting.
                Using fs = IO.File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    xml = XDocument.Load(fs)
                End Using
            Catch ex As Exception
                ___BRDebug.ReportError($"reading the settings from {_SettingsFileName}", ex, silentMode)
                ___BRDebug.ExitMethod()
                Return False

            End Try

            If xml IsNot Nothing Then

                ' If the startup or layout element is missing, the matching properties keep their
                ' current values.
                Dim elStartup = xml.Root.Elements("startup").FirstOrDefault
                If elStartup IsNot Nothing Then
                    SingleConnectionMode = ReadSettingFromXml(elStartup, "singleConnectionMode", True)
                End If

                Dim elLayout = xml.Root.Elements("layout").FirstOrDefault
                If elLayout IsNot Nothing Then
                    NumberRows = ReadSettingFromXml(elLayout, "numberRows", 1)
                    NumberColumns = ReadSettingFromXml(elLayout, "numberColumns", 1)
                End If

                ' Cleared only after a successful parse, so a failed read keeps the previous
                ' connections.
                Connections.Clear()

                Dim elConnections = xml.Root.Elements("connections").Elements("connection").ToList
                If elConnections IsNot Nothing Then
                    For Each elConnection In elConnections
                        Dim c As New Settings
                        With c
                            .ComputerAddress = ReadSettingFromXml(elConnection, "address", "")
                            .MyriadPlayoutMode = ReadSettingFromXml(elConnection, "mode", Settings.MyriadPlayoutModeEnum.SingleStation)
                            .StationId = ReadSettingFromXml(elConnection, "stationId", 0)
                            .IsSplitStation = ReadSettingFromXml(elConnection, "isSplitStation", False)
                            .SplitId = ReadSettingFromXml(elConnection, "splitId", 1)
                            .StationIdViaRes = ReadSettingFromXml(elConnection, "stationIdViaRes", 0)
                            .PlayoutEngineReference = ReadSettingFromXml(elConnection, "playoutEngineReference", "")

                            .Username = ReadSettingFromXml(elConnection, "username", "")
                            .RememberPassword = ReadSettingFromXml(elConnection, "rememberPassword", True)
                            .RememberPassword = True
                            .RememberedPassword = ReadSettingFromXml(elConnection, "password", "")

                            ' Only the four direct playout modes get address cleanup;
                            ' Playout5ViaRES leaves the address as stored.
                            Select Case .MyriadPlayoutMode
                                Case Settings.MyriadPlayoutModeEnum.SingleStation, Settings.MyriadPlayoutModeEnum.MultiStation, Settings.MyriadPlayoutModeEnum.SingleStationEngine, Settings.MyriadPlayoutModeEnum.MultiStationEngine
                                    ' The check needs the colon after the first character:
                                    ' "studio1:6950" has it at index 7 and goes through ParseLine,
                                    ' "studio1" gives -1 and a leading colon gives 0, and both are
                                    ' kept as they are.
                                    If .ComputerAddress.IndexOf(":", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                                        'fix upgrade issue :/
                                        .ComputerAddress = ParseLine(.ComputerAddress, 0, ":", 0, True, True)
                                    End If

                                Case Settings.MyriadPlayoutModeEnum.Playout5ViaRES
                            End Select

                            .UseCaptionOverride = ReadSettingFromXml(elConnection, "useCaptionOverride", False)
                            .CaptionOverride = ReadSettingFromXml(elConnection, "captionOverride", "")
                            .ShowMediaPlayers = ReadSettingFromXml(elConnection, "showMediaPlayers", True)
                            .ShowMediaPlayerVolume = ReadSettingFromXml(elConnection, "showMediaPlayerVolume", True)
                            .ShowLargeMediaPlayerVolume = ReadSettingFromXml(elConnection, "showLargeMediaPlayerVolume", False)
                            .ShowDashboard = ReadSettingFromXml(elConnection, "showDashboard", True)
                            .ShowClock = ReadSettingFromXml(elConnection, "showClock", True)
                            .ShowLog = ReadSettingFromXml(elConnection, "showLog", True)
                            .ShowSmartInfo = ReadSettingFromXml(elConnection, "showSmartInfo", False)
                            .ShowFavourites = ReadSettingFromXml(elConnection, "showFavourites", False)
                            .ShowVuMeters = ReadSettingFromXml(elConnection, "showVuMeters", False)
                            .VuMetersEnabled = ReadSettingFromXml(elConnection, "vuMetersEnabled", False)

                            Dim elVuMeters = elConnection.Elements("vuMeters").FirstOrDefault
                            If elVuMeters IsNot Nothing Then

                                ' The audio monitor settings sit one level down, in a namespaced
                                ' child of vuMeters. FirstOrDefault hands Nothing to SetXml when
                                ' that child is absent.
                                .AudioMonitorSettings.SetXml(elVuMeters.Elements(XName.Get("audioMonitorSettings", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault)

                            End If

                        End With
                        Connections.Add(c)
                    Next
                End If

                ' An empty connections element still produces one localhost connection, so callers
                ' always get at least one entry after a successful load.
                If Connections.Count = 0 Then
                    Connections.Add(New Settings("localhost"))
                End If

                ___BRDebug.ExitMethod("result:" & True.ToString)
                Return True
            End If
        End If

        ' Reached when there is no settings file; existing connections are kept and localhost is
        ' added only to an empty list.
        If Connections.Count = 0 Then
            Connections.Add(New Settings("localhost"))
        End If

        ___BRDebug.ExitMethod("no settings found")
        Return False
    End Function

    ''' <summary>
    ''' Returns False when no profile path is known or when writing fails, and the write failure is
    ''' reported without silent mode.
    ''' </summary>
    Public Function SaveProfile() As Boolean
        ___BRDebug.EnterMethod()
        If _SettingsFileName = "" Then
            Return False
        End If

        ' The existing file is reloaded so that elements this class does not manage are written
        ' back unchanged. A read error is ignored and a fresh document is used instead.
        Dim xml As XDocument = Nothing
        If File.Exists(_SettingsFileName) Then
            Try
                Using fs = IO.File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    xml = XDocument.Load(fs)
                End Using
            Catch ex As Exception

            End Try
        End If
        If xml Is Nothing Then
            xml = New XDocument
            ' A new document gets a playoutRemoteSettings root for the managed elements below.
            xml.Add(New XElement("playoutRemoteSettings", ""))
        End If


        Dim elSettings = xml.Root

        With elSettings.GetOrCreateElement("startup")
            ' RemoveAll drops old children and attributes, so values no longer written do not
            ' linger from an earlier save.
            .RemoveAll()
            .Add(SingleConnectionMode.ToXElement("singleConnectionMode"))
        End With

        With elSettings.GetOrCreateElement("layout")
            .RemoveAll()
            .Add(NumberRows.ToXElement("numberRows"))
            .Add(NumberColumns.ToXElement("numberColumns"))
        End With


        Dim elConnections = elSettings.GetOrCreateElement("connections")
        ' Each save rebuilds every connection element, one per entry, in the list's current order.
        elConnections.RemoveAll()

        For Each connectionElement In (From c As Settings In Connections
                                Select New XElement("connection",
                                                        {
                                                            c.ComputerAddress.ToXElement("address"),
                                                            c.MyriadPlayoutMode.ToXElement("mode"),
                                                            c.StationId.ToXElement("stationId"),
                                                            c.IsSplitStation.ToXElement("isSplitStation"),
                                                            c.StationIdViaRes.ToXElement("stationIdViaRes"),
                                                            c.PlayoutEngineReference.ToXElement("playoutEngineReference"),
                                                            c.SplitId.ToXElement("splitId"),
                                                            c.Username.ToXElement("username"),
                                                            c.RememberPassword.ToXElement("rememberPassword"),
                                                            c.RememberedPassword.ToXElement("password"),
                                                            c.UseCaptionOverride.ToXElement("useCaptionOverride"),
                                                            c.CaptionOverride.ToXElement("captionOverride"),
                                                            c.ShowMediaPlayers.ToXElement("showMediaPlayers"),
                                                            c.ShowMediaPlayerVolume.ToXElement("showMediaPlayerVolume"),
                                                            c.ShowLargeMediaPlayerVolume.ToXElement("showLargeMediaPlayerVolume"),
                                                            c.ShowDashboard.ToXElement("showDashboard"),
                                                            c.ShowClock.ToXElement("showClock"),
                                                            c.ShowLog.ToXElement("showLog"),
                                                            c.ShowSmartInfo.ToXElement("showSmartInfo"),
                                                            c.ShowFavourites.ToXElement("showFavourites"),
                                                            c.ShowVuMeters.ToXElement("showVuMeters"),
                                                            c.VuMetersEnabled.ToXElement("vuMetersEnabled"),
                                                         New XElement("vuMeters", c.AudioMonitorSettings.GetXml(False))
                                                         }
                                                        )
                                ).ToList

            elConnections.Add(connectionElement)
        Next


        Try
            ' The root element is written to the settings path, replacing the file's previous
            ' contents.
            elSettings.Save(_SettingsFileName)
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"saving the settings to '{_SettingsFileName}'", ex, False)
            ___BRDebug.ExitMethod("Failed")
            Return False
        End Try

    End Function

    Private _NumberRows As Integer = 1
    Public Property NumberRows As Integer
        Get
            Return _NumberRows
        End Get
        Set(value As Integer)
            ' Assigning the current value raises no event, so a reload that changes nothing stays
            ' quiet.
            If Not _NumberRows.Equals(value) Then

                _NumberRows = value
                NotifyPropertyChanged("NumberRows")
            End If
        End Set
    End Property


    Private _NumberColumns As Integer = 1
    Public Property NumberColumns As Integer
        Get
            Return _NumberColumns
        End Get
        Set(value As Integer)
            ' Same change guard as NumberRows; the default of 1 applies until a profile sets it.
            If Not _NumberColumns.Equals(value) Then

                _NumberColumns = value
                NotifyPropertyChanged("NumberColumns")
            End If
        End Set
    End Property


    Private _SingleConnectionMode As Boolean = True
    Public Property SingleConnectionMode As Boolean
        Get
            Return _SingleConnectionMode
        End Get
        Set(value As Boolean)
            ' Starts as True, and LoadProfile only changes it when a startup element exists.
            If Not _SingleConnectionMode.Equals(value) Then

                _SingleConnectionMode = value
                NotifyPropertyChanged("SingleConnectionMode")
            End If
        End Set
    End Property

    Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v5\PlayoutRemote"

End Class
