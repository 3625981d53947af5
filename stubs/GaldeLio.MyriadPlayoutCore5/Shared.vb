' Stand-in for the shared settings classes of the maker's media engine, database and playout
' libraries. They share the one debug log of the GaldeLio.Common5 stand-in.
Imports System.IO
Imports GaldeLio.Common5

Namespace Global.GaldeLio.MyriadMediaEngineCore5
    Public Class MediaEngCoreShared
        Inherits CommonShared

        Public Enum PlayMediaSourceEnum
            Database
            iQube
        End Enum

        ''' <summary>The folder that holds a profile's local files, PlayoutRemoteSettings.xml among them.</summary>
        Public Shared Function GetMyriadLocalFilesDirectory(profileName As String) As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldeLio", "Profiles", profileName, "Myriad v5")
        End Function
    End Class
End Namespace

Namespace Global.GaldeLio.MyriadDatabaseCore5
    Public Class DbCoreShared
        Inherits CommonShared

        Public Enum QaeModeEnum
            manual
            autofade
            live
        End Enum
    End Class
End Namespace

Namespace Global.GaldeLio.MyriadPlayoutCore5
    Public Class PlayoutCoreShared
        Inherits CommonShared
    End Class
End Namespace
