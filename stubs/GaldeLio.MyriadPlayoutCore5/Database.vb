' Stand-in for the maker's database library (GaldeLio.MyriadDatabaseCore5): the data classes with
' the members that this program reads and writes, and the tile interfaces its views implement.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Global.GaldeLio.MyriadDatabaseCore5
    Public Class StationInfo
        Public Property StationName As String
    End Class

    Public Class StationSettings
        Public Property SplitAdvertBackColor As String

        Private Shared ReadOnly ItemTypeColours As New Dictionary(Of MyriadItemTypes, String) From {
            {MyriadItemTypes.Unknown, "#FFFFFF"}, {MyriadItemTypes.Song, "#DCEBFA"}, {MyriadItemTypes.Jingle, "#FAF0C8"},
            {MyriadItemTypes.Advert, "#FADCDC"}, {MyriadItemTypes.Link, "#E6E6E6"}, {MyriadItemTypes.VoiceTrack, "#DCF5DC"}}

        ''' <summary>One entry per item type, each with its default colour.</summary>
        Public Shared Function GetNewMyriadItemTypeDetails() As List(Of MyriadItemTypeDetailsClass)
            Return ItemTypeColours.Select(Function(t) New MyriadItemTypeDetailsClass With {.ItemType = t.Key, .Colour = t.Value}).ToList()
        End Function
    End Class

    Public Class MyriadItemTypeDetailsClass
        Public Property ItemType As MyriadItemTypes
        ''' <summary>The background of a log line of this type, as #RRGGBB.</summary>
        Public Property Colour As String
    End Class

    Public Class LogItem
        Public Property LogReference As Integer
        Public Property LegacyReference As String
        Public Property ItemType As MyriadItemTypes
        Public Property MediaItem As MediaItem
    End Class

    Public Class DatabaseSettings
        Public Property PlayerVolumes As PlayerVolumeSettings
    End Class

    Public Class PlayerVolumeSettings
        Public Property GeneralVolume As Single
        Public Property DuckedVolume As Single
    End Class

    Public Class MyriadUser
        Public Property Preferences As Preferences
    End Class

    Public Class PreferencesBase
    End Class

    Public Class Preferences
        Public Property Players As New PlayerPreferences
    End Class

    Public Class PlayerPreferences
        Public Property ShowWaveForm As Boolean
        Public Property ShowCurrentVolumeMiniPlayers As Boolean
        Public Property ShowLargeCurrentVolumeMiniPlayers As Boolean
    End Class

    Public Class SharedSettings
    End Class

    Public Interface ViewTileWithContent
        Property CurrentUser As MyriadUser
        Sub ProcessUserLoggingOut()
        Sub StartTile()
        Sub RestartTile()
        Sub StopTile(unloading As Boolean)
        Function SetXml(x As XElement, layoutBasePath As String) As Boolean
        Function GetXml() As XElement
    End Interface

    Public Interface IViewTile
        Inherits ViewTileWithContent
        ReadOnly Property HasRibbon As Boolean
        Property IsRibbonMinimised As Boolean
        Property LayoutEditingActive As Boolean
        ReadOnly Property TileTitle As String
        Property SharedSettings As SharedSettings
    End Interface
End Namespace

Namespace Global.GaldeLio.MyriadDatabaseCore5.Stations
    ''' <summary>What the station's enabler code allows; only the Playout 5 server hands one out.</summary>
    Public Class StationEnablerCodeInfo
        Public Property HasExpired As Boolean
        Public Property PlayoutRemotePro As Boolean
    End Class
End Namespace

Namespace Global.GaldeLio.MyriadDatabaseCore5.AdvertBreaks
    Public Enum CurrencyEnum
        Gbp
    End Enum

    Public Class AdvertBreak
        Public Property ParentLogReference As Integer
        Public Property ReferenceDateTimeUtc As Date
    End Class
End Namespace
