' Stand-in for the maker's media engine library (GaldeLio.MyriadMediaEngineCore5). A media player
' here plays no audio: it holds its volume, its state and its pending volume changes, and a fade
' lands on its target volume at once.
Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadDatabaseCore5

Namespace Global.GaldeLio.MyriadMediaEngineCore5
    Public Enum MyriadItemTypes
        Unknown
        Song
        Jingle
        Advert
        Link
        VoiceTrack
    End Enum

    Public Class MediaItem
        Public Property MediaId As Integer
        Public Property Title As String
        Public Property Artist As String
        Public Property Duration As TimeSpan
        Public Property IsSingleTrack As Boolean
    End Class

    Public Class MediaEngineRemote
        Public Property RemoteMediaPlayers As MediaPlayers
    End Class

    Public Class MediaPlayers
        Public ReadOnly Property Players As New Dictionary(Of Integer, MediaPlayerBase)
    End Class

    Public Class MediaPlayerState
        Public Enum VolumeChangeReasonEnum
            None
            ducked
            unducked
        End Enum

        Public Class PlayerEventArgs
            Inherits EventArgs

            Public Enum ActionEnum
                playerLoaded
                playbackStarted
            End Enum

            Public Property Action As ActionEnum
            Public Property LogReference As Long
            Public Property MediaItem As MediaItem
            Public Property PlayMediaSource As MediaEngCoreShared.PlayMediaSourceEnum
        End Class

        Public Property MediaItem As MediaItem
        Public Property IsPlaying As Boolean
        Public Property PlayedTimeActual As TimeSpan

        Public ReadOnly Property HasContent As Boolean
            Get
                Return MediaItem IsNot Nothing
            End Get
        End Property
    End Class

    ''' <summary>A pending ramp; with no audio, only its reason and target volume matter.</summary>
    Public Class VolumeChange
        Public Sub New(reason As MediaPlayerState.VolumeChangeReasonEnum, startPosition As TimeSpan, duration As TimeSpan, fromVolume As Single, toVolume As Single)
            Me.Reason = reason
            Me.ToVolume = toVolume
        End Sub

        Public ReadOnly Property Reason As MediaPlayerState.VolumeChangeReasonEnum
        Public ReadOnly Property ToVolume As Single
    End Class

    Public Class MediaPlayerBase
        Public Property State As New MediaPlayerState
        Public Property CurrentVolume As Single = 100
        Public Property IsFadeOutClosing As Boolean
        Public Property LogReference As Integer
        Public Property ExtSchedulerReference As String
        Public ReadOnly Property VolumeChanges As New List(Of VolumeChange)

        ''' <summary>
        ''' Only sets CurrentVolume, and leaves VolumeChanges as it is. Position, duration and
        ''' reason are ignored, where the real player ramps its audio over the given duration.
        ''' </summary>
        Public Function FadeToAsync(position As TimeSpan, duration As TimeSpan, volume As Double, reason As MediaPlayerState.VolumeChangeReasonEnum) As Task
            CurrentVolume = CSng(volume)
            Return Task.CompletedTask
        End Function

        Public Function RemoveVolumeChangeAsync(reason As MediaPlayerState.VolumeChangeReasonEnum) As Task
            VolumeChanges.RemoveAll(Function(c) c.Reason = reason)
            Return Task.CompletedTask
        End Function

        ''' <summary>A change replaces any pending change of the same reason.</summary>
        Public Function AddOrUpdateVolumeChangeAsync(change As VolumeChange) As Task
            VolumeChanges.RemoveAll(Function(c) c.Reason = change.Reason)
            VolumeChanges.Add(change)
            Return Task.CompletedTask
        End Function
    End Class

    Public Class MediaPlayersViewModel
        Public ReadOnly Property Players As New ObservableCollection(Of MediaPlayerViewModel)
    End Class

    Public Class MediaPlayerViewModel
        Public Sub New(player As MediaPlayerBase, preferences As PlayerPreferences)
            MediaPlayer = player
        End Sub

        Public ReadOnly Property MediaPlayer As MediaPlayerBase
    End Class
End Namespace
