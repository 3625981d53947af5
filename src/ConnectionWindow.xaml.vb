' Hosts a remote connection object in a WPF window and raises PropertyChanged whenever it is
' replaced, so bindings on the window refresh. When the window loads, its XAML language is taken
' from the current thread's culture.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common5

Partial Public Class ConnectionWindow
  Inherits Window
  Implements INotifyPropertyChanged

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Raises PropertyChanged with the given name. The RemoteConnection setter passes NameOf, so a
  ''' rename keeps the notified name in step.
  ''' </summary>
  Protected Friend Shadows Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  Private Sub ConnectionWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ___BRDebug.EnterMethod2(DebugMode.Normal, "")
    ' This helps to force the language of the localization resource
    Language = Markup.XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
    ___BRDebug.ExitMethod2(DebugMode.Normal, "")
  End Sub

  Private _RemoteConnection As Connection.RemoteConnectionBase
  Public Property RemoteConnection As Connection.RemoteConnectionBase
    Get
      Return _RemoteConnection
    End Get
    Set(value As Connection.RemoteConnectionBase)
      ' A value equal to the current one returns without notifying. While the field is Nothing,
      ' the check is skipped, so assigning Nothing again still notifies.
      If _RemoteConnection IsNot Nothing AndAlso _RemoteConnection.Equals(value) Then Return
      _RemoteConnection = value
      NotifyPropertyChanged(NameOf(RemoteConnection))
    End Set
  End Property

End Class
