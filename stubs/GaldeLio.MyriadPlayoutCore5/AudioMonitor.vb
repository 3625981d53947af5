' Stand-in for the maker's audio monitor library (GaldeLio.AudioMonitorCore5). The VU settings are
' kept for real in the profile file (GetXml and SetXml); a monitor starts and shuts down but hears
' no audio, and there is no settings dialog.
Imports System.Xml.Linq

Namespace Global.GaldeLio.AudioMonitorCore5
    Public Class AudioMonitorSource
        Public Enum SourceTypeEnum
            LineIn
            RemoteTCP
            SmoothStream
        End Enum

        Public Property SourceType As SourceTypeEnum
    End Class

    Public Class AudioMonitorSettings
        Private Shared ReadOnly SettingsNamespace As XNamespace = "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings"

        Public Property Source As New AudioMonitorSource

        ''' <summary>The settings as the profile keeps them; the stand-in writes the same whatever forExport says.</summary>
        Public Function GetXml(forExport As Boolean) As XElement
            Return New XElement(SettingsNamespace + "audioMonitorSettings",
                                New XElement(SettingsNamespace + "source", New XAttribute("type", Source.SourceType)))
        End Function

        ''' <summary>Reads what GetXml wrote; a missing part keeps its current value.</summary>
        Public Sub SetXml(settings As XElement)
            Dim sourceType = settings?.Element(SettingsNamespace + "source")?.Attribute("type")?.Value
            If sourceType IsNot Nothing Then Source.SourceType = DirectCast([Enum].Parse(GetType(AudioMonitorSource.SourceTypeEnum), sourceType, True), AudioMonitorSource.SourceTypeEnum)
        End Sub

        ''' <summary>There is no settings dialog here: nothing is edited.</summary>
        Public Shared Function ShowSettings(owner As Object, settings As XElement, forExport As Boolean) As XElement
            Return Nothing
        End Function
    End Class

    Public MustInherit Class AudioMonitorBase
        Protected Sub New(settings As AudioMonitorSettings)
        End Sub

        Public ReadOnly Property IsRunning As Boolean

        Public Function StartupAsync() As Task(Of Boolean)
            _IsRunning = True
            Return Task.FromResult(True)
        End Function

        Public Sub Shutdown()
            _IsRunning = False
        End Sub
    End Class

    Public Class AudioMonitorLineIn
        Inherits AudioMonitorBase

        Public Sub New(settings As AudioMonitorSettings)
            MyBase.New(settings)
        End Sub
    End Class

    Public Class AudioMonitorRemoteTCP
        Inherits AudioMonitorBase

        Public Sub New(settings As AudioMonitorSettings)
            MyBase.New(settings)
        End Sub
    End Class
End Namespace
