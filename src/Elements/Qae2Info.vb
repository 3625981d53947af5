Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadPlayoutCore5

Namespace Elements
    ''' <summary>What a log line's info shows: its fixed details, or its status.</summary>
    Public Enum InfoType
        ''' <summary>
        ''' Fixed is the converter's default mode, in which the background comes from the line's
        ''' item type details.
        ''' </summary>
        Fixed
        Status
    End Enum

    ''' <summary>What a Qae2InfoControl shows of its log line. One instance serves every line.</summary>
    Public MustInherit Class Qae2InfoTemplate
        ''' <summary>
        ''' Qae2BackgroundInfoConverter, set to Status, paints the status background only when the
        ''' value it receives equals InfoType.Status, so a template's value here decides whether its
        ''' control gets that background.
        ''' </summary>
        Public MustOverride ReadOnly Property ItemToDisplay As InfoType
        ''' <summary>
        ''' Qae2InfoControl passes its LogItem even when that is Nothing, so an override must accept
        ''' Nothing; both overrides below return "" for it.
        ''' </summary>
        Public MustOverride Function GetText(line As QaeLogItemViewModel) As String
    End Class

    ''' <summary>The line's title and artist.</summary>
    Public Class Qae2PrimaryInfoTemplate
        Inherits Qae2InfoTemplate

        Public Overrides ReadOnly Property ItemToDisplay As InfoType = InfoType.Fixed

        Public Overrides Function GetText(line As QaeLogItemViewModel) As String
            Dim media = line?.MediaItem
            If media Is Nothing Then Return ""
            ' Title "Song" with Artist "Band" gives "Song - Band"; an empty or missing artist
            ' gives the title alone, with no dangling separator.
            Return If(String.IsNullOrEmpty(media.Artist), media.Title, $"{media.Title} - {media.Artist}")
        End Function
    End Class

    ''' <summary>The line's state and duration.</summary>
    Public Class Qae2StatusInfoTemplate
        Inherits Qae2InfoTemplate

        Public Overrides ReadOnly Property ItemToDisplay As InfoType = InfoType.Status

        Public Overrides Function GetText(line As QaeLogItemViewModel) As String
            ' A line without a LogItem shows nothing, even if it has a MediaItem.
            If line?.LogItem Is Nothing Then Return ""
            ' m\:ss shows only the minutes part of the duration, so 3 min 5 s gives "3:05" and 1 h
            ' 2 min 3 s gives "2:03". A line with no media item shows "0:00" after its state.
            Return $"{line.State} {If(line.MediaItem?.Duration, TimeSpan.Zero):m\:ss}"
        End Function
    End Class

    ''' <summary>Shows the text that its Info takes from its LogItem, and follows the line's changes.</summary>
    Public Class Qae2InfoControl
        Inherits TextBlock

        ''' <summary>
        ''' The callback moves the PropertyChanged subscription from the old line to the new one.
        ''' </summary>
        Public Shared ReadOnly LogItemProperty As DependencyProperty =
            DependencyProperty.Register("LogItem", GetType(QaeLogItemViewModel), GetType(Qae2InfoControl), New PropertyMetadata(Nothing, AddressOf LogItemChanged))
        Public Shared ReadOnly InfoProperty As DependencyProperty =
            DependencyProperty.Register("Info", GetType(Qae2InfoTemplate), GetType(Qae2InfoControl), New PropertyMetadata(Nothing, AddressOf InfoChanged))

        Public Property LogItem As QaeLogItemViewModel
            Get
                Return GetValue(LogItemProperty)
            End Get
            Set(value As QaeLogItemViewModel)
                SetValue(LogItemProperty, value)
            End Set
        End Property

        Public Property Info As Qae2InfoTemplate
            Get
                Return GetValue(InfoProperty)
            End Get
            Set(value As Qae2InfoTemplate)
                SetValue(InfoProperty, value)
            End Set
        End Property

        Private Shared Sub LogItemChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim control = DirectCast(d, Qae2InfoControl)
            ' Without this, a line that has been replaced would still hold a handler that points
            ' at this control, and each of its changes would queue a redraw.
            If e.OldValue IsNot Nothing Then RemoveHandler DirectCast(e.OldValue, QaeLogItemViewModel).PropertyChanged, AddressOf control.LogItem_PropertyChanged
            If e.NewValue IsNot Nothing Then AddHandler DirectCast(e.NewValue, QaeLogItemViewModel).PropertyChanged, AddressOf control.LogItem_PropertyChanged
            ' The new line may already carry values, so the text is set now rather than waiting
            ' for its next change.
            control.ShowInfo()
        End Sub

        Private Shared Sub InfoChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, Qae2InfoControl).ShowInfo()
        End Sub

        ' A line changes on the connection's thread.
        Private Sub LogItem_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Text may only be set on the control's dispatcher thread, so the redraw is queued
            ' there. ShowInfo reads the current values, so queued calls that run in any order end
            ' with the same text.
            Dispatcher.InvokeAsync(AddressOf ShowInfo)
        End Sub

        Private Sub ShowInfo()
            ' The text is empty until both Info and LogItem are set, and also when GetText returns
            ' Nothing.
            Text = If(Info?.GetText(LogItem), "")
        End Sub
    End Class

    ''' <summary>
    ''' Fixed: the background of the item type (a MyriadItemTypeDetailsClass). Status: the
    ''' background of the status column, for the info a template shows (its ItemToDisplay).
    ''' </summary>
    Public Class Qae2BackgroundInfoConverter
        Implements IValueConverter

        Private Shared ReadOnly StatusBackground As Brush = Brushes.Gainsboro

        Public Property InfoItem As InfoType

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If InfoItem = InfoType.Status Then
                ' A boxed InfoType equals InfoType.Status by value; any other value, or Nothing,
                ' gives Transparent.
                Return If(InfoType.Status.Equals(value), StatusBackground, Brushes.Transparent)
            End If
            Dim colour = TryCast(value, MyriadItemTypeDetailsClass)?.Colour
            ' Colour is parsed as WPF brush text, such as "#FF3366" or "Red". A value that is not
            ' a MyriadItemTypeDetailsClass, or a Colour of Nothing, gives Transparent.
            Return If(colour Is Nothing, Brushes.Transparent, New BrushConverter().ConvertFromInvariantString(colour))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' The converter is one-way, so a binding that writes back through it fails.
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
