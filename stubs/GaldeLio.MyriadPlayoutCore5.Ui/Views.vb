' Plain stand-ins for the maker's WPF views and view models (GaldeLio.MyriadPlayoutCore5.Ui):
' controls and classes with the members that this program sets, drawing nothing of their own.
Imports System.Windows.Controls
Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.AdvertBreaks
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Traffic
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Weather

Namespace Global.GaldeLio.MyriadPlayoutCore5.Ui
    Public Class PlayoutCoreUiShared
        Inherits CommonShared
    End Class

    Public Class ClockView
        Inherits UserControl

        Public Sub StartTile()
        End Sub
    End Class

    Public Class AudioMonitorView
        Inherits UserControl

        Public Property AudioMonitor As AudioMonitorBase
        Public Property ViewModel As AudioMonitorViewModel
    End Class
End Namespace

Namespace Global.GaldeLio.MyriadPlayoutCore5.Ui.SmartInfo
    Public Class SmartInfoView
        Inherits UserControl

        Public Property TilePreferences As PreferencesBase
        Public Property CurrentUser As MyriadUser
        Public Property SmartInfo As SmartInfoItem
        Public Property SmartInfoWeatherReport As WeatherReport
        Public Property SmartInfoTrafficReport As TrafficReport
    End Class
End Namespace

Namespace Global.GaldeLio.MyriadPlayoutCore5.Ui.Splits
    Public Class AdvertBreakViewModel
        Public Sub New(advertBreak As AdvertBreak, backColour As String)
            Me.AdvertBreak = advertBreak
        End Sub

        Public ReadOnly Property AdvertBreak As AdvertBreak
        Public Property MediaPlayer As MediaPlayerBase
    End Class
End Namespace

Namespace Global.GaldeLio.AudioMonitorCore5
    Public Class AudioMonitorViewModel
        Public Sub New(monitor As AudioMonitorBase)
            AudioMonitor = monitor
        End Sub

        Public ReadOnly Property AudioMonitor As AudioMonitorBase
    End Class
End Namespace

Namespace Global.GaldeLio.MyriadMediaEngineCore5.Ui
    Public Class MediaEngCoreUiShared
        Inherits CommonShared
    End Class
End Namespace

Namespace Global.GaldeLio.MyriadDatabaseCore5.Ui
    Public Class DbCoreUiShared
        Inherits CommonShared
    End Class
End Namespace
