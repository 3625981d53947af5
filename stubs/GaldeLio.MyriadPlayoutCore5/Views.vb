' Plain stand-ins for the maker's WPF views (GaldeLio.MyriadPlayoutCore5): controls with the
' members that this program sets, drawing nothing of their own.
Imports System.Windows.Controls
Imports GaldeLio.MyriadDatabaseCore5

Namespace Global.GaldeLio.MyriadPlayoutCore5
    Public Class DashboardView
        Inherits UserControl

        Public Property ViewModel As DashboardViewModel
        Public Property ShowPictures As Boolean
        Public Property StationId As Integer
    End Class

    Public Class FavouritesSetView
        Inherits UserControl

        Public Property ViewModel As RemoteFavouritesModel
        Public Property TilePreferences As PreferencesBase
        Public Property StationId As Integer
    End Class

    Public Class MiniMediaPlayersView
        Inherits UserControl

        Public Property CurrentUser As MyriadUser
    End Class
End Namespace
