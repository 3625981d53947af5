Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.Common5
Imports GaldeLio.Common5.FileDBFormat5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MyriadCore5.FileFormats
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5.Connections
Imports GaldeLio.MyriadPlayoutCore5.Data
Imports GaldeLio.MyriadPlayoutCore5.Jobs
Imports GaldeLio.MyriadPlayoutCore5.Log.Classes
Imports GaldeLio.MyriadPlayoutCore5.Plugin
Imports NetSparkle.Enums
Imports System.Xml.Linq

Namespace Connection
Partial Public Class SettingsWindow
    Implements INotifyPropertyChanged

#Region "Property Changed"

    ''' <summary>
    ''' Raised through NotifyPropertyChanged so that WPF bindings on this window refresh
    ''' AvailableStations, ConnectionSettings and SelectedStation.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

    ''' <summary>
    ''' Receives the OK and Cancel clicks from the handlers below, and is constructed with this
    ''' window as its argument.
    ''' </summary>
    Private ReadOnly _WindowWatcher As New WindowWatcher(Me)

    ''' <summary>
    ''' Station list for the window. The setter stores and announces a new list only when it is not
    ''' Equal to the current one. When the field is Nothing, any value is stored, even Nothing.
    ''' </summary>
    Private _AvailableStations As List(Of StationInfo)
    Public Property AvailableStations() As List(Of StationInfo)
        Get
            Return _AvailableStations
        End Get
        Set(ByVal value As List(Of StationInfo))
            If _AvailableStations Is Nothing OrElse Not _AvailableStations.Equals(value) Then
                _AvailableStations = value
                NotifyPropertyChanged("AvailableStations")
            End If
        End Set
    End Property

    Private _ConnectionSettings As Settings
    ''' <summary>
    ''' The getter creates an empty Settings on first read. As a result, OkButton_Click and
    ''' EditVuSettingsButton_OnClick never work on Nothing.
    ''' </summary>
    Public Property ConnectionSettings() As Settings
        Get
            If _ConnectionSettings Is Nothing Then
                _ConnectionSettings = New Settings()
            End If
            Return _ConnectionSettings
        End Get
        Set(ByVal value As Settings)
            ' Assigning Nothing over a held value is accepted, because Equals(Nothing) is false.
            ' The password box then keeps its old text, and the next read of the getter creates a
            ' fresh Settings.
            If _ConnectionSettings Is Nothing OrElse Not _ConnectionSettings.Equals(value) Then
                _ConnectionSettings = value

                If _ConnectionSettings IsNot Nothing Then
                    ' WPF's PasswordBox.Password is not a dependency property and cannot be bound.
                    ' So the stored plain password is pushed into the box here and read back in
                    ' OkButton_Click.
                    PlayoutViaRESPasswordBox.Password = _ConnectionSettings.PasswordPlain
                End If

                NotifyPropertyChanged("ConnectionSettings")


            End If
        End Set
    End Property

    Private _SelectedStation As StationInfo
    Public Property SelectedStation() As StationInfo
        Get
            Return _SelectedStation
        End Get
        Set(ByVal value As StationInfo)
            ' This uses the same store-and-notify rule as AvailableStations, with
            ' StationInfo.Equals deciding whether anything changed.
            If _SelectedStation Is Nothing OrElse Not _SelectedStation.Equals(value) Then
                _SelectedStation = value
                NotifyPropertyChanged("SelectedStation")


            End If
        End Set
    End Property

    Public Sub GetStations()

    End Sub

    
    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' WPF formats bound numbers and dates as en-US unless Language is set. This applies the
        ' current thread culture to the whole window.
        Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        ' Passes the cancel click to the WindowWatcher, which was constructed with this window;
        ' nothing is validated or saved here.
        _WindowWatcher.UserClickedCancel()
    End Sub
    ''' <summary>
    ''' Validates ConnectionSettings in this order: address, port rules per mode, caption override,
    ''' then station choice. Any failure shows a message and returns with the dialog still open.
    ''' Only a full pass reaches DialogResult.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        _WindowWatcher.UserClickedOk()

        With ConnectionSettings
            ' Select Case True runs only the first case whose condition is True, so later cases
            ' are skipped once one matches.
            Select Case True
                Case String.IsNullOrWhiteSpace(.ComputerAddress)
                    MessageBox.Show("You must enter a valid address with no spaces", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                ' For example, "studio 1" fails here; blank and whitespace-only addresses were
                ' already caught by the case above.
                Case .ComputerAddress.Contains(" ")
                    MessageBox.Show("You must enter a valid address with no spaces", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                ' This is an empty case. In Playout5ViaRES mode, an address such as "host:1234"
                ' (colon at index 4) matches here and so never reaches the port rejection below.
                ' IndexOf > 0 means a colon at index 0 is not treated as a port.
                Case .MyriadPlayoutMode = Settings.MyriadPlayoutModeEnum.Playout5ViaRES AndAlso .ComputerAddress.IndexOf(":", StringComparison.CurrentCultureIgnoreCase) > 0

                ' For these four modes, a colon after the first character counts as a port and the
                ' address is refused.
                Case .MyriadPlayoutMode = Settings.MyriadPlayoutModeEnum.MultiStation OrElse .MyriadPlayoutMode = Settings.MyriadPlayoutModeEnum.SingleStation OrElse .MyriadPlayoutMode = Settings.MyriadPlayoutModeEnum.MultiStationEngine OrElse .MyriadPlayoutMode = Settings.MyriadPlayoutModeEnum.SingleStationEngine
                    If .ComputerAddress.IndexOf(":", StringComparison.CurrentCultureIgnoreCase) > 0 Then
                        MessageBox.Show("You cannot specify a port for connections to Myriad Playout v5", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    End If

            End Select

            ' The override needs non-blank text when ticked, since SimpleCaption returns
            ' CaptionOverride unchanged in that case.
            If .UseCaptionOverride AndAlso String.IsNullOrWhiteSpace(.CaptionOverride) Then
                MessageBox.Show("You have not entered a valid 'Override Station Name'", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            ' The station choice is checked only for MultiStation and Playout5ViaRES. Each mode
            ' keeps its own id property, and a negative id means no station was chosen.
            Select Case .MyriadPlayoutMode
                Case Settings.MyriadPlayoutModeEnum.MultiStation
                    If .StationId < 0 Then
                        MessageBox.Show("You must select a station to connect to!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    End If
                    ' Split stations have the clock, dashboard and smart info panels forced off
                    ' before saving. Those setters also raise ShowSummary.
                    If ConnectionSettings.IsSplitStation Then
                        .ShowClock = False
                        .ShowDashboard = False
                        .ShowSmartInfo = False
                    End If

                Case Settings.MyriadPlayoutModeEnum.Playout5ViaRES
                    If .StationIdViaRes < 0 Then
                        MessageBox.Show("You must select a station to connect to!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    End If
                    If ConnectionSettings.IsSplitStation Then
                        .ShowClock = False
                        .ShowDashboard = False
                        .ShowSmartInfo = False
                    End If
            End Select
            ' Copies the unbound PasswordBox text back into the settings. This is reached only
            ' after every check has passed.
            .PasswordPlain = PlayoutViaRESPasswordBox.Password
        End With

        ' Setting DialogResult closes a window opened with ShowDialog and makes that call return
        ' True.
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Opens the audio monitor editor on the XML of the current AudioMonitorSettings. A Nothing
    ''' result leaves them untouched. Otherwise a new AudioMonitorSettings is loaded from the
    ''' returned XML and assigned through the setter, instead of editing the existing object in
    ''' place.
    ''' </summary>
    Private Sub EditVuSettingsButton_OnClick(sender As Object, e As RoutedEventArgs)
        With ConnectionSettings
            Dim xmlSettings As XElement = AudioMonitorSettings.ShowSettings(Me, .AudioMonitorSettings.GetXml(False), False)
            If xmlSettings IsNot Nothing Then
                Dim newSettings As New AudioMonitorSettings
                newSettings.SetXml(xmlSettings)
                .AudioMonitorSettings = newSettings
            End If
        End With
    End Sub

End Class


End Namespace
