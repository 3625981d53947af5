Imports GaldeLio.Common5
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.Ui
Imports GaldeLio.MyriadPlayoutCore5
Imports GaldeLio.MyriadPlayoutCore5.Ui
Imports Microsoft.Win32
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui
Imports NetSparkle
Imports NetSparkle.Enums
Imports System.Drawing
Imports Xceed.Wpf.Toolkit

Public Class Application
    ''' <summary>
    ''' Created with Me as the owner and False as a flag, before any startup code runs;
    ''' InitializeApplication later supplies the telemetry keys and ApplicationStartupFinished marks
    ''' the end of startup.
    ''' </summary>
    Public ReadOnly AppMetrics As New Metrics(Me, False)
    ''' <summary>
    ''' Assigned once in Application_Startup, after the chosen profile has been loaded; the
    ''' statistics code reads its layout and connection values.
    ''' </summary>
    Friend Property Settings As PlayoutRemoteSettings
    Private _ExitInProgress As Boolean
    ''' <summary>
    ''' Set to True when the updater asks the application to close, so other code can tell an
    ''' update-driven exit from a normal one; the setter returns early when the value does not
    ''' change.
    ''' </summary>
    Public Property ExitInProgress As Boolean
        Get
            Return _ExitInProgress
        End Get
        Friend Set(value As Boolean)
            If _ExitInProgress.Equals(value) Then Return
            _ExitInProgress = value
        End Set
    End Property
    Private Const MYRIADPLAYOUTREMOTE_APPCENTER_APPID As String = "YOUR-APPCENTER-APP-ID"
    Private Const MYRIADPLAYOUTREMOTE_APPINSIGHTS_APPID As String = "YOUR-APPINSIGHTS-APP-ID"

    ''' <summary>
    ''' Startup runs in a fixed order: log paths, debug setup, runtime check, single-instance check,
    ''' telemetry, settings upgrade, profile choice, settings load, then the main window and its
    ''' connections. Each early exit uses its own exit code: 96 for missing runtimes, 99 for a
    ''' second instance and 1 when no profile is picked.
    ''' </summary>
    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Licenser.LicenseKey = "YOUR-XCEED-LICENSE-KEY"

        ' Every library gets the same log path before InitDebug runs, so all their output goes to
        ' one file from the start.
        Dim DebugLogFile As String = BuildDebugLogFilePath()

        CommonShared.DebugLogFilePath = DebugLogFile
        MediaEngCoreShared.DebugLogFilePath = DebugLogFile
        MediaEngCoreUiShared.DebugLogFilePath = DebugLogFile
        DbCoreShared.DebugLogFilePath = DebugLogFile
        DbCoreUiShared.DebugLogFilePath = DebugLogFile
        PlayoutCoreShared.DebugLogFilePath = DebugLogFile
        PlayoutCoreUiShared.DebugLogFilePath = DebugLogFile

        Dim cmdArgs = Environment.GetCommandLineArgs().ToList()
        InitDebug(cmdArgs)
        EnterMethod()

        If Not CheckAndPromptForVS2015Runtimes("PSSStream4WAS") Then
            ExitMethod("VS2015 Runtimes not found")
            Shutdown(96)
            Return
        End If

        Append("Setting library debug modes", DebugMode.Normal, DebugIndent.None)
        ' Each library gets the debug mode chosen by InitDebug from the command line, so its
        ' logging detail matches the application's.
        CommonShared.SetDebugMode("", DebugMode)

        MediaEngCoreShared.SetDebugMode("", DebugMode)
        MediaEngCoreUiShared.SetDebugMode("", DebugMode)
        DbCoreShared.SetDebugMode("", DebugMode)
        DbCoreUiShared.SetDebugMode("", DebugMode)
        PlayoutCoreShared.SetDebugMode("", DebugMode)
        PlayoutCoreUiShared.SetDebugMode("", DebugMode)

        'Double run check
        If IsApplicationAlreadyRunning(False) Then
            Shutdown(99)
            Return
        End If

        AppMetrics.InitializeApplication(MYRIADPLAYOUTREMOTE_APPCENTER_APPID, MYRIADPLAYOUTREMOTE_APPINSIGHTS_APPID)
        Metrics.SetUserId(My.Computer.Name)

        'Upgrade settings
        If My.Settings.UpgradeRequired Then
            Try
                My.Settings.Upgrade()
                My.Settings.UpgradeRequired = False
                My.Settings.Save()
            Catch ex As Exception

            End Try
        End If

        ' The raw command line is searched for a /Profile value; when none is given, the single
        ' default profile is used, or the user picks one.
        Dim strProfile As String = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
        If strProfile = "" Then
            If Not Profiles.IsMultiProfilesEnabled Then
                strProfile = "Profile1"
            Else
                Dim spp = New SelectProfileParams() With {
                    .SelectedProfileName = My.Settings.LastProfile,
                    .Background = DirectCast(FindResource("DarkBlueBackground"), Media.Brush)
                }
                ' An empty return means the dialog was dismissed, which ends the application with
                ' exit code 1; otherwise the name is read back from spp.SelectedProfileName rather
                ' than taken from the return value.
                strProfile = SelectProfileWindow.Show(ProfileDescription.LocationTypeFlags.Local, "Select profile", spp)
                If strProfile = "" Then
                    ExitMethod("No profile selected")
                    Shutdown(1)
                    Return
                Else
                    strProfile = spp.SelectedProfileName
                End If
            End If
        End If

        ' The profile is remembered even when it came from the command line, so the picker
        ' preselects it next time.
        My.Settings.LastProfile = strProfile

        Try
            My.Settings.Save()
        Catch ex As Exception

        End Try

        Dim s As New PlayoutRemoteSettings
        ' When the profile cannot be loaded, SaveProfile is called on the new object so the
        ' profile is saved for later runs.
        If Not s.LoadProfile(strProfile, False) Then
            s.SaveProfile()
        End If
        Settings = s

        Dim Wnd As New MainWindow
        ' MainWindow is assigned before Show so the updater's close handler and
        ' ShutdownApplication can reach this window.
        MainWindow = Wnd
        Wnd.Show()
        Await Wnd.LoadConnectionsAsync()
        ' The connections are loaded first, then after a half-second pause they are started with
        ' True.
        Await Task.Delay(500)
        Await Wnd.StartConnectionsAsync(True)

        AppMetrics.ApplicationStartupFinished()

        ' Create timer
        _AppTimer = New Timers.Timer(30000) With {.AutoReset = False}
        ' AutoReset is False, so the timer fires once and the Elapsed handler restarts it; the
        ' handler runs about 30 seconds after the previous one finishes, and two runs never
        ' overlap.
        _AppTimer.Start()

        SetupUpdateHandler()

        ExitMethod()
    End Sub

    Private WithEvents _AppTimer As Timers.Timer
    ''' <summary>
    ''' Runs every 30 seconds. The first run sends statistics tagged "firstRun", because the
    ''' stopwatch does not exist yet. Later runs send "periodic" statistics once more than an hour
    ''' has passed since the last send.
    ''' </summary>
    Private Async Sub _AppTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _AppTimer.Elapsed
        If _TimeSinceLastStatisticsStopwatch Is Nothing OrElse
            _TimeSinceLastStatisticsStopwatch.Elapsed > STATS_INTERVAL Then
            Dim sharedProps As New Dictionary(Of String, String)
            If _TimeSinceLastStatisticsStopwatch Is Nothing Then
                sharedProps.Add("reason", "firstRun")
            Else
                sharedProps.Add("reason", "periodic")
            End If
            SendApplicationMetricsStatistics(sharedProps)
        End If

        ' Debug cleanup runs at most once per UTC day, only while debugging is enabled and only
        ' when the minute is past 12. For example, a tick at 00:05 UTC waits; a tick at 00:13 runs
        ' it and records today's date, so later ticks that day skip it.
        If DebugEnabled And (_LastDebugCleanupDateUtc = DateTime.MinValue Or DateTime.UtcNow.Date > _LastDebugCleanupDateUtc) Then
            If Date.UtcNow.Minute > 12 Then
                'Start the debug cleanup at 12 minute past the hour
                _LastDebugCleanupDateUtc = DateTime.UtcNow.Date
                Await CleanupAsync()
            End If
        End If

        ' The timer is restarted only after the awaited cleanup has completed, which keeps runs
        ' from overlapping.
        _AppTimer.Start()
    End Sub

    ''' <summary>
    ''' When the window is closed with the title-bar button, ShutdownApplication has not run yet, so
    ''' it is called here.
    ''' </summary>
    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        EnterMethod2(DebugMode.Normal, $"Exit Code: {e.ApplicationExitCode}")
        If (_IsShutdown = False) Then
            ' This is the case of the main window being closed via the control box.
            ShutdownApplication()
        End If
        ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' The _IsShutdown flag makes this safe to call more than once: the Exit handler and the
    ''' updater's close handler can both reach it, and only the first call stops the timer, saves
    ''' the settings and clears MainWindow.
    ''' </summary>
    Friend Function ShutdownApplication() As Boolean
        EnterMethod2(DebugMode.Normal, "")
        If (_IsShutdown = True) Then
            ' Ignore
            ExitMethod2(DebugMode.Normal, "Already shutdown")
            Return True
        End If
        _IsShutdown = True

        'Application timer
        If _AppTimer IsNot Nothing Then
            _AppTimer.Stop()
        End If

        'Settings
        Try
            My.Settings.Save()
        Catch ex As Exception
            'Ignore
        End Try

        MainWindow = Nothing
        ExitMethod2(DebugMode.Normal, "")
        Return True
    End Function
    Private _IsShutdown As Boolean
    Private _TimeSinceLastStatisticsStopwatch As Stopwatch
    Private ReadOnly STATS_INTERVAL As TimeSpan = TimeSpan.FromHours(1)
    Private _SendStatsInProgress As Boolean = False

    Private _LastDebugCleanupDateUtc As DateTime
    ''' <summary>
    ''' Reports the layout as string properties, and the counts also as numeric measures. Only the
    ''' first connection's display flags are reported. The in-progress flag drops any call made
    ''' while a send is already running.
    ''' </summary>
    Private Sub SendApplicationMetricsStatistics(sharedProps As Dictionary(Of String, String))
        If _SendStatsInProgress = True Then Exit Sub
        _SendStatsInProgress = True

        ' The stopwatch is paused during the send and restarted afterwards, so the one-hour
        ' interval counts from the end of the last send.
        If _TimeSinceLastStatisticsStopwatch IsNot Nothing Then _TimeSinceLastStatisticsStopwatch.Stop()

        ' A copy is made so that adding layout keys does not change the caller's dictionary.
        Dim targetSharedProps = New Dictionary(Of String, String)(sharedProps)

        Dim targetMeasures = New Dictionary(Of String, Double)()

        With Settings
            'Capture layout info:
            targetSharedProps("singleConnectionMode") = CStr(.SingleConnectionMode)
            targetSharedProps("numberConnections") = CStr(.Connections.Count)
            targetMeasures("numberConnections") = .Connections.Count
            targetMeasures("numberRows") = .NumberRows
            targetMeasures("numberColumns") = .NumberColumns
            targetSharedProps("numberRows") = CStr(.NumberRows)
            targetSharedProps("numberColumns") = CStr(.NumberColumns)
            If .Connections.Count > 0 Then
                With .Connections.First
                    targetSharedProps("showFavourites") = CStr(.ShowFavourites)
                    targetSharedProps("showSmartInfo") = CStr(.ShowSmartInfo)
                    targetSharedProps("showMediaPlayers") = CStr(.ShowMediaPlayers)
                    targetSharedProps("showMediaPlayerVolume") = CStr(.ShowMediaPlayerVolume)
                    targetSharedProps("ShowLargeMediaPlayerVolume") = CStr(.ShowLargeMediaPlayerVolume)
                    targetSharedProps("showLog") = CStr(.ShowLog)
                    targetSharedProps("showDashboard") = CStr(.ShowDashboard)
                    targetSharedProps("showClock") = CStr(.ShowClock)
                    targetSharedProps("showVuMeters") = CStr(.ShowVuMeters)
                End With
            End If
        End With

        AppMetrics.TrackEvent("App.Settings", targetSharedProps, targetMeasures)
        Metrics.AppCenterTrackEvent("App.Settings", targetSharedProps)

        If _TimeSinceLastStatisticsStopwatch Is Nothing Then
            _TimeSinceLastStatisticsStopwatch = Stopwatch.StartNew
        Else
            _TimeSinceLastStatisticsStopwatch.Restart()
        End If

        _SendStatsInProgress = False
    End Sub

    Friend WithEvents SparkleHandler As Sparkle
    ''' <summary>
    ''' Any existing updater is disposed first, so calling this again does not leave two instances
    ''' watching for updates.
    ''' </summary>
    Friend Sub SetupUpdateHandler()
        If SparkleHandler IsNot Nothing Then
            SparkleHandler.Dispose()
            SparkleHandler = Nothing
        End If

        Dim updateLogo As Drawing.Icon
        ' The Using block closes the resource stream after the icon has been built from it.
        Using iconStream As Stream = GetResourceStream(New Uri("pack://application:,,,/Resources/GreenWhiteConnectedForUpdates32.ico")).Stream
            updateLogo = New Icon(iconStream)
        End Using

        'App Centre SparkleLib
        Dim updateFeedUrlAppCentre As String = "https://api.appcenter.ms/v0.1/public/sparkle/apps/" & MYRIADPLAYOUTREMOTE_APPCENTER_APPID

        ' Strict: an update is installed only when its signature checks out.
        Try
            ' The feed address is built from the same App Center id used for telemetry, and the
            ' updater keeps its state under the registry path given by the nested configuration
            ' class.
            SparkleHandler = New Sparkle(updateFeedUrlAppCentre, updateLogo, SecurityMode.Strict) With {
                .Configuration = New SparkleBRRegistryConfiguration(Nothing)
            }
        Catch ex As Exception
            ReportError($"checking the Updates server for any updates for {My.Application.Info.ProductName}", ex, False)
        End Try
    End Sub

    Private Sub SparkleHandler_AboutToExitForInstallerRun(sender As Object, e As CancelEventArgs) Handles SparkleHandler.AboutToExitForInstallerRun
        AppMetrics.TrackEvent("ExitForAutomaticUpdate")
    End Sub

    ''' <summary>
    ''' Called by the updater before the installer runs. The main window is closed synchronously on
    ''' the dispatcher, then ShutdownApplication runs. Shutdown is queued in Finally, so the
    ''' application still exits if closing the window throws.
    ''' </summary>
    Private Sub SparkleHandler_CloseApplication() Handles SparkleHandler.CloseApplication
        ExitInProgress = True

        Try
            DispatchService.Invoke(Sub()
                                       'This is to handle the update process cleanly
                                       'Call [close] on the main window.
                                       MainWindow.Close()
                                   End Sub
                                  )
            ShutdownApplication()
        Catch ex As Exception

        Finally
            Dispatcher.InvokeAsync(Sub()
                                       'Call [shutdown] at this scope
                                       Shutdown()
                                   End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the updater's registry settings to an AutoUpdate subkey under the shared per-user key
    ''' from PlayoutRemoteSettings; Nothing is passed on as the reference assembly.
    ''' </summary>
    Private Class SparkleBRRegistryConfiguration
        Inherits RegistryConfiguration
        Public Sub New(referenceAssembly As String)
            MyBase.New(referenceAssembly)
        End Sub
        Public Overrides Function BuildRegistryPath() As String
            Return PlayoutRemoteSettings.SharedHkcuRegistryKey & "\AutoUpdate"
        End Function
    End Class
End Class

''' <summary>
''' A Binding whose source is always My.Settings in two-way mode, so XAML can bind a control to a
''' setting by path alone; both constructors call Initialize.
''' </summary>
Public Class SettingBindingExtension
    Inherits Binding
    Public Sub New()
        Initialize()
    End Sub

    Public Sub New(ByVal path As String)
        MyBase.New(path)
        Initialize()
    End Sub

    Private Sub Initialize()
        Source = My.Settings
        Mode = BindingMode.TwoWay
    End Sub
End Class
