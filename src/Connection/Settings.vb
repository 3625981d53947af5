Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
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
Imports Xceed.Wpf.Toolkit
Imports System.Xml.Linq

Namespace Connection
''' <summary>
''' Observable connection settings. Each setter stores and raises its own name only when the value
''' differs. Setters that feed the computed DisplayId or ShowSummary text also raise those names, so
''' bound labels follow the change.
''' </summary>
Public Class Settings
    Implements INotifyPropertyChanged

#Region "Property Changed"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region


    ''' <summary>
    ''' Defaults to the local machine. OkButton_Click rejects blank values and any value containing
    ''' a space.
    ''' </summary>
    Private _ComputerAddress As String = "localhost"
    Public Property ComputerAddress() As String
        Get
            Return _ComputerAddress
        End Get
        Set(ByVal value As String)
            ' String setters share this rule: when the field is Nothing, any value is stored and
            ' announced. Otherwise String.Equals must report a difference.
            If _ComputerAddress Is Nothing OrElse Not _ComputerAddress.Equals(value) Then
                _ComputerAddress = value
                NotifyPropertyChanged("ComputerAddress")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Connection modes. JSON stores them by name through StringEnumConverter, so renaming a member
    ''' breaks previously saved files. The underlying numbers follow declaration order.
    ''' </summary>
    Public Enum MyriadPlayoutModeEnum
        SingleStation
        MultiStation
        SingleStationEngine
        MultiStationEngine
        Playout5ViaRES
        Playout4
        NetworkSE
        Elevate
        Scheduler
    End Enum

    Private _MyriadPlayoutMode As MyriadPlayoutModeEnum = MyriadPlayoutModeEnum.SingleStation
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))> _
    Public Property MyriadPlayoutMode() As MyriadPlayoutModeEnum
        Get
            Return _MyriadPlayoutMode
        End Get
        Set(ByVal value As MyriadPlayoutModeEnum)
            ' A mode change also raises DisplayId and ShowSummary, because both select their text
            ' by mode.
            If Not _MyriadPlayoutMode.Equals(value) Then
                _MyriadPlayoutMode = value
                NotifyPropertyChanged("MyriadPlayoutMode")
                NotifyPropertyChanged("DisplayId")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property


    Private _UseCaptionOverride As Boolean
    Public Property UseCaptionOverride() As Boolean
        Get
            Return _UseCaptionOverride
        End Get
        Set(ByVal value As Boolean)
            If Not _UseCaptionOverride.Equals(value) Then
                _UseCaptionOverride = value
                NotifyPropertyChanged("UseCaptionOverride")
            End If
        End Set
    End Property


    Private _CaptionOverride As String = ""
    Public Property CaptionOverride() As String
        Get
            Return _CaptionOverride
        End Get
        Set(ByVal value As String)
            If _CaptionOverride Is Nothing OrElse Not _CaptionOverride.Equals(value) Then
                _CaptionOverride = value
                NotifyPropertyChanged("CaptionOverride")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns CaptionOverride when the override is on, even if it is empty. Otherwise it takes
    ''' field 0 of ComputerAddress, split on ":", through ParseLine.
    ''' </summary>
    Public ReadOnly Property SimpleCaption() As String
        Get
            If UseCaptionOverride Then
                Return CaptionOverride
            Else
                Return ParseLine(ComputerAddress, 0, ":", 0, True, True)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Keeps every field default, for example localhost, SingleStation and SplitId 1.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds a copy through CopySettingsFrom; a Nothing argument yields the defaults.
    ''' </summary>
    Public Sub New(settings As Settings)
        CopySettingsFrom(settings)
    End Sub
    ''' <summary>
    ''' Only the address differs from the defaults.
    ''' </summary>
    Public Sub New(address As String)

        ComputerAddress = address
    End Sub

    ''' <summary>
    ''' Station id for MultiStation mode. OkButton_Click treats a negative value as no station
    ''' chosen.
    ''' </summary>
    Private _StationId As Integer = 0
    Public Property StationId() As Integer
        Get
            Return _StationId
        End Get
        Set(ByVal value As Integer)
            If Not _StationId.Equals(value) Then
                _StationId = value
                NotifyPropertyChanged("StationId")
                NotifyPropertyChanged("DisplayId")
            End If
        End Set
    End Property

    Private _IsSplitStation As Boolean
    ''' <summary>
    ''' Adds " (Split Station)" to DisplayId in the multi-station modes. In OkButton_Click it also
    ''' turns off the clock, dashboard and smart info panels.
    ''' </summary>
    Public Property IsSplitStation() As Boolean
        Get
            Return _IsSplitStation
        End Get
        Set(ByVal value As Boolean)
            If Not _IsSplitStation.Equals(value) Then
                _IsSplitStation = value
                NotifyPropertyChanged("IsSplitStation")
                NotifyPropertyChanged("DisplayId")
            End If
        End Set
    End Property

    Private _StationIdViaRes As Integer
    ''' <summary>
    ''' Station id used only in Playout5ViaRES mode. It is kept separate from StationId, so
    ''' switching modes preserves both.
    ''' </summary>
    Public Property StationIdViaRes() As Integer
        Get
            Return _StationIdViaRes
        End Get
        Set(ByVal value As Integer)
            If Not _StationIdViaRes.Equals(value) Then
                _StationIdViaRes = value
                NotifyPropertyChanged("StationIdViaRes")
                NotifyPropertyChanged("DisplayId")
            End If
        End Set
    End Property

    Private _PlayoutEngineReference As String
    Public Property PlayoutEngineReference() As String
        Get
            Return _PlayoutEngineReference
        End Get
        Set(ByVal value As String)
            If _PlayoutEngineReference Is Nothing OrElse Not _PlayoutEngineReference.Equals(value) Then
                _PlayoutEngineReference = value
                NotifyPropertyChanged("PlayoutEngineReference")
                NotifyPropertyChanged("DisplayId")
            End If
        End Set
    End Property


    Private _Username As String = ""
    ''' <summary>
    ''' Shown in DisplayId only for Playout5ViaRES, as in "ops, Station: 2".
    ''' </summary>
    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            If _Username Is Nothing OrElse Not _Username.Equals(value) Then
                _Username = value
                NotifyPropertyChanged("Username")
                NotifyPropertyChanged("DisplayId")
            End If
        End Set
    End Property

    Private _PasswordPlain As String
    ''' <summary>
    ''' Excluded from Newtonsoft JSON, so the plain password is never written out.
    ''' RememberedPassword carries the encrypted form instead.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property PasswordPlain() As String
        Get
            Return _PasswordPlain
        End Get
        Set(ByVal value As String)
            If _PasswordPlain Is Nothing OrElse Not _PasswordPlain.Equals(value) Then
                _PasswordPlain = value
                NotifyPropertyChanged("PasswordPlain")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Defaults to True. When False, RememberedPassword returns Nothing, so no password is kept.
    ''' </summary>
    Private _RememberPassword As Boolean = True
    Public Property RememberPassword() As Boolean
        Get
            Return _RememberPassword
        End Get
        Set(ByVal value As Boolean)
            If Not _RememberPassword.Equals(value) Then
                _RememberPassword = value
                NotifyPropertyChanged("RememberPassword")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter encrypts PasswordPlain with CryptoAES on every read. The setter decrypts the
    ''' stored text back into PasswordPlain. Any exception from decryption is discarded, leaving
    ''' PasswordPlain as it was.
    ''' </summary>
    Public Property RememberedPassword() As String
        Get
            If RememberPassword Then
                Return CryptoAES.Encrypt(PasswordPlain, "YOUR-ENCRYPTION-PASSPHRASE", "YOUR-SALT", "YOUR-IV-16-CHARS")
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            Try
                PasswordPlain = CryptoAES.Decrypt(value, "YOUR-ENCRYPTION-PASSPHRASE", "YOUR-SALT", "YOUR-IV-16-CHARS")
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Split number shown as DisplayId in NetworkSE mode. It defaults to 1.
    ''' </summary>
    Private _SplitId As Integer = 1
    Public Property SplitId() As Integer
        Get
            Return _SplitId
        End Get
        Set(ByVal value As Integer)
            If Not _SplitId.Equals(value) Then
                _SplitId = value
                NotifyPropertyChanged("SplitId")
                NotifyPropertyChanged("DisplayId")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Short id text per mode. For example, MultiStation with StationId 3 and IsSplitStation True
    ''' gives "Station: 3 (Split Station)", and NetworkSE with SplitId 1 gives "1". Elevate and
    ''' Scheduler match no case and return Nothing.
    ''' </summary>
    Public ReadOnly Property DisplayId() As String
        Get
            Select Case MyriadPlayoutMode
                Case MyriadPlayoutModeEnum.SingleStation, MyriadPlayoutModeEnum.SingleStationEngine
                    Return "n/a"
                Case MyriadPlayoutModeEnum.MultiStation, MyriadPlayoutModeEnum.MultiStationEngine
                    Return "Station: " & ToInvariantString(StationId) & If(IsSplitStation, " (Split Station)", "")
                Case MyriadPlayoutModeEnum.Playout5ViaRES
                    Return Username & ", Station: " & ToInvariantString(StationIdViaRes)
                Case MyriadPlayoutModeEnum.Playout4
                    Return "n/a"
                Case MyriadPlayoutModeEnum.NetworkSE
                    Return ToInvariantString(SplitId)
            End Select
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Copies every field from another Settings through the setters, so each changed value raises
    ''' its notification. A Nothing source is ignored.
    ''' </summary>
    Public Sub CopySettingsFrom(settings As Settings)
        'To make a copy of another connection
        If settings Is Nothing Then Exit Sub

        With settings
            ComputerAddress = .ComputerAddress
            MyriadPlayoutMode = .MyriadPlayoutMode
            StationId = .StationId
            IsSplitStation = .IsSplitStation
            StationIdViaRes = .StationIdViaRes
            PlayoutEngineReference = .PlayoutEngineReference
            SplitId = .SplitId
            Username = .Username
            PasswordPlain = .PasswordPlain
            RememberPassword = .RememberPassword
            UseCaptionOverride = .UseCaptionOverride
            CaptionOverride = .CaptionOverride
            VuMetersEnabled = .VuMetersEnabled
            ' The source's audio settings are loaded into this instance's own AudioMonitorSettings
            ' object by XML round trip. The reference is never assigned, so the two Settings do
            ' not end up holding the same object.
            AudioMonitorSettings.SetXml(.AudioMonitorSettings.GetXml(False))
            ShowMediaPlayers = .ShowMediaPlayers
            ShowMediaPlayerVolume = .ShowMediaPlayerVolume
            ShowLargeMediaPlayerVolume = .ShowLargeMediaPlayerVolume
            ShowDashboard = .ShowDashboard
            ShowClock = .ShowClock
            ShowFavourites = .ShowFavourites
            ShowLog = .ShowLog
            ShowSmartInfo = .ShowSmartInfo
            ShowVuMeters = .ShowVuMeters

            ' Setters notify only on change, so this guarantees listeners refresh DisplayId once,
            ' even when every copied value was already equal.
            NotifyPropertyChanged("DisplayId")
        End With

    End Sub


    Private _VuMetersEnabled As Boolean
    ''' <summary>
    ''' Separate from ShowVuMeters, which is the flag that feeds ShowSummary; this one raises no
    ''' derived names.
    ''' </summary>
    Public Property VuMetersEnabled() As Boolean
        Get
            Return _VuMetersEnabled
        End Get
        Set(ByVal value As Boolean)
            If Not _VuMetersEnabled.Equals(value) Then
                _VuMetersEnabled = value
                NotifyPropertyChanged("VuMetersEnabled")
            End If
        End Set
    End Property

    Private _AudioMonitorSettings As New AudioMonitorSettings
    ''' <summary>
    ''' The getter never returns Nothing. If the property was set to Nothing, a fresh default
    ''' AudioMonitorSettings is created on the next read.
    ''' </summary>
    Public Property AudioMonitorSettings() As AudioMonitorSettings
        Get
            If _AudioMonitorSettings Is Nothing Then _AudioMonitorSettings = New AudioMonitorSettings
            Return _AudioMonitorSettings
        End Get
        Set(ByVal value As AudioMonitorSettings)
            If _AudioMonitorSettings Is Nothing OrElse Not _AudioMonitorSettings.Equals(value) Then
                _AudioMonitorSettings = value
                NotifyPropertyChanged("AudioMonitorSettings")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The panel flags below default to on for Dashboard, Clock, Log, MediaPlayers and
    ''' MediaPlayerVolume, and to off for the rest.
    ''' </summary>
    Private _ShowDashboard As Boolean = True
    Public Property ShowDashboard() As Boolean
        Get
            Return _ShowDashboard
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowDashboard.Equals(value) Then
                _ShowDashboard = value
                NotifyPropertyChanged("ShowDashboard")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _ShowClock As Boolean = True
    Public Property ShowClock() As Boolean
        Get
            Return _ShowClock
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowClock.Equals(value) Then
                _ShowClock = value
                NotifyPropertyChanged("ShowClock")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _ShowLog As Boolean = True
    Public Property ShowLog() As Boolean
        Get
            Return _ShowLog
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowLog.Equals(value) Then
                _ShowLog = value
                NotifyPropertyChanged("ShowLog")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _ShowMediaPlayers As Boolean = True
    Public Property ShowMediaPlayers() As Boolean
        Get
            Return _ShowMediaPlayers
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowMediaPlayers.Equals(value) Then
                _ShowMediaPlayers = value
                NotifyPropertyChanged("ShowMediaPlayers")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _ShowMediaPlayerVolume As Boolean = True
    ''' <summary>
    ''' Not part of ShowSummary, so only its own name is raised; ShowLargeMediaPlayerVolume is the
    ''' same.
    ''' </summary>
    Public Property ShowMediaPlayerVolume() As Boolean
        Get
            Return _ShowMediaPlayerVolume
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowMediaPlayerVolume.Equals(value) Then
                _ShowMediaPlayerVolume = value
                NotifyPropertyChanged("ShowMediaPlayerVolume")
            End If
        End Set
    End Property

    Private _ShowLargeMediaPlayerVolume As Boolean
    Public Property ShowLargeMediaPlayerVolume() As Boolean
        Get
            Return _ShowLargeMediaPlayerVolume
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowLargeMediaPlayerVolume.Equals(value) Then
                _ShowLargeMediaPlayerVolume = value
                NotifyPropertyChanged("ShowLargeMediaPlayerVolume")
            End If
        End Set
    End Property

    Private _ShowSmartInfo As Boolean
    Public Property ShowSmartInfo() As Boolean
        Get
            Return _ShowSmartInfo
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowSmartInfo.Equals(value) Then
                _ShowSmartInfo = value
                NotifyPropertyChanged("ShowSmartInfo")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _ShowFavourites As Boolean
    Public Property ShowFavourites() As Boolean
        Get
            Return _ShowFavourites
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowFavourites.Equals(value) Then
                _ShowFavourites = value
                NotifyPropertyChanged("ShowFavourites")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    Private _ShowVuMeters As Boolean
    Public Property ShowVuMeters() As Boolean
        Get
            Return _ShowVuMeters
        End Get
        Set(ByVal value As Boolean)
            If Not _ShowVuMeters.Equals(value) Then
                _ShowVuMeters = value
                NotifyPropertyChanged("ShowVuMeters")
                NotifyPropertyChanged("ShowSummary")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds letter codes for the panels shown. The five Myriad Playout v5 modes list P, D, C, L,
    ''' S and F. C counts only while the dashboard is on. NetworkSE lists only P, and every mode may
    ''' add V. The defaults in SingleStation give "P,D,C,L". Playout4, Elevate and Scheduler can
    ''' only produce "V" or "".
    ''' </summary>
    Public ReadOnly Property ShowSummary As String
        Get
            Dim summary As String = ""

            Select Case MyriadPlayoutMode
                Case Settings.MyriadPlayoutModeEnum.SingleStation, Settings.MyriadPlayoutModeEnum.SingleStationEngine, Settings.MyriadPlayoutModeEnum.MultiStation, Settings.MyriadPlayoutModeEnum.MultiStationEngine, Settings.MyriadPlayoutModeEnum.Playout5ViaRES
                    If ShowMediaPlayers Then summary += "P,"
                    If ShowDashboard Then
                        summary += "D,"
                        If ShowClock Then summary += "C,"
                    End If
                    If ShowLog Then summary += "L,"
                    If ShowSmartInfo Then summary += "S,"
                    If ShowFavourites Then summary += "F,"
                Case Settings.MyriadPlayoutModeEnum.NetworkSE
                    If ShowMediaPlayers Then summary += "P,"
            End Select

            If ShowVuMeters Then summary += "V,"

            ' Drops the trailing comma left by the last code. With no flags set, the result is an
            ' empty string.
            If summary.EndsWith(",") Then summary = summary.Remove(summary.Length - 1)
            Return summary
        End Get
    End Property
End Class
End Namespace
