' Stand-in for the NetSparkle update library (not served here). The update service is not
' rebuilt: no feed is read and no update is offered, so neither event is ever raised.
Imports System.ComponentModel
Imports System.Drawing

Namespace Global.NetSparkle.Enums
    Public Enum SecurityMode
        Strict
    End Enum
End Namespace

Namespace Global.NetSparkle
    Public Class Sparkle
        Implements IDisposable

        Public Sub New(appcastUrl As String, applicationIcon As Icon, securityMode As Enums.SecurityMode)
        End Sub

        Public Property Configuration As RegistryConfiguration

        Public Event AboutToExitForInstallerRun As CancelEventHandler
        Public Event CloseApplication()

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Where the update settings would be kept; nothing is read or written.</summary>
    Public Class RegistryConfiguration
        Public Sub New(referenceAssembly As String)
        End Sub

        Public Overridable Function BuildRegistryPath() As String
            Return ""
        End Function
    End Class
End Namespace
