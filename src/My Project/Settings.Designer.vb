' My.Settings: the user settings of Settings.settings, which Application_Startup reads, upgrades
' and saves.
Imports System.Configuration

Namespace My
    Partial Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        <UserScopedSetting(), DefaultSettingValue("True")>
        Public Property UpgradeRequired As Boolean
            Get
                Return CType(Me("UpgradeRequired"), Boolean)
            End Get
            Set(value As Boolean)
                Me("UpgradeRequired") = value
            End Set
        End Property

        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property LastProfile As String
            Get
                Return CType(Me("LastProfile"), String)
            End Get
            Set(value As String)
                Me("LastProfile") = value
            End Set
        End Property
    End Class

    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
