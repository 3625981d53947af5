' Stand-in for the maker's application services (GaldeLio.Common5): the single-instance check,
' and plain stand-ins for analytics (Metrics: nothing leaves the machine), the native runtime
' check (the stand-ins need none) and the multi-profile store (there is none here).
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Media

Namespace Global.GaldeLio.Common5
    Public Module ApplicationFunctions
        Private _InstanceMutex As Mutex

        ''' <summary>True when another copy of this program already runs on this machine.</summary>
        Public Function IsApplicationAlreadyRunning(silentMode As Boolean) As Boolean
            Dim createdNew As Boolean
            _InstanceMutex = New Mutex(True, "Global\" & Assembly.GetEntryAssembly().GetName().Name, createdNew)
            Return Not createdNew
        End Function

        Public Function CheckAndPromptForVS2015Runtimes(component As String) As Boolean
            Return True
        End Function

        Public Function GetApplicationTitle() As String
            Return Assembly.GetEntryAssembly().GetName().Name
        End Function
    End Module

    Public Class Metrics
        Public Sub New(application As Object, enabled As Boolean)
        End Sub

        Public Sub InitializeApplication(appCenterId As String, appInsightsId As String)
        End Sub

        Public Shared Sub SetUserId(userId As String)
        End Sub

        Public Sub ApplicationStartupFinished()
        End Sub

        Public Sub TrackEvent(name As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional measures As Dictionary(Of String, Double) = Nothing)
        End Sub

        Public Shared Sub AppCenterTrackEvent(name As String, properties As Dictionary(Of String, String))
        End Sub

        Public Class ViewWatcher
            Public Sub New(view As Object)
            End Sub
        End Class

        Public Class WindowWatcher
            Public Sub New(window As Object)
            End Sub

            Public Sub UserClickedOk()
            End Sub

            Public Sub UserClickedCancel()
            End Sub
        End Class
    End Class

    Public NotInheritable Class Profiles
        Public Shared ReadOnly Property IsMultiProfilesEnabled As Boolean = False
    End Class

    Public Class ProfileDescription
        <Flags>
        Public Enum LocationTypeFlags
            Local = 1
        End Enum
    End Class

    Public Class SelectProfileParams
        Public Property SelectedProfileName As String
        Public Property Background As Brush
    End Class

    Public NotInheritable Class SelectProfileWindow
        ''' <summary>With no profile store, the profile last used is the only one to offer.</summary>
        Public Shared Function Show(locations As ProfileDescription.LocationTypeFlags, title As String, params As SelectProfileParams) As String
            Return params.SelectedProfileName
        End Function
    End Class

    ''' <summary>Plain stand-in: a dictionary; nothing here watches its changes.</summary>
    Public Class ObservableDictionary(Of TKey, TValue)
        Inherits Dictionary(Of TKey, TValue)
    End Class
End Namespace
