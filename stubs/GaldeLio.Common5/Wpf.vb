' Stand-in for the maker's WPF helpers (GaldeLio.Common5): command refreshes, the application
' dispatcher, and the converters that this program's XAML names.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports Prism.Commands

Namespace Global.GaldeLio.Common5
    Public NotInheritable Class HelperWpf
        ''' <summary>Re-queries CanExecute of every public DelegateCommand property of owner.</summary>
        Public Shared Sub RaiseAllDelegateCommandCanExecutes(owner As Object)
            For Each prop In owner.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If GetType(DelegateCommand).IsAssignableFrom(prop.PropertyType) AndAlso prop.GetIndexParameters().Length = 0 Then
                    DirectCast(prop.GetValue(owner), DelegateCommand)?.RaiseCanExecuteChanged()
                End If
            Next
        End Sub
    End Class

    ''' <summary>Runs work on WPF's application dispatcher where there is one, else at once.</summary>
    Public NotInheritable Class DispatchService
        Public Shared Sub Invoke(action As Action)
            Dim dispatcher = ApplicationDispatcher()
            If dispatcher Is Nothing OrElse dispatcher.CheckAccess() Then
                action()
            Else
                dispatcher.Invoke(action)
            End If
        End Sub

        ''' <summary>Hands the action on and returns without waiting for it.</summary>
        Public Shared Sub InvokeAsync(action As Action)
            InvokeAsyncFn(action)
        End Sub

        ''' <summary>The task ends once the action has run.</summary>
        Public Shared Function InvokeAsyncFn(action As Action) As Task
            Dim dispatcher = ApplicationDispatcher()
            If dispatcher Is Nothing OrElse dispatcher.CheckAccess() Then
                action()
                Return Task.CompletedTask
            End If
            Return dispatcher.InvokeAsync(action).Task
        End Function

        ''' <summary>Nothing where WPF is not loaded (under Mono), without touching a WPF type there.</summary>
        Private Shared Function ApplicationDispatcher() As Dispatcher
            If Not AppDomain.CurrentDomain.GetAssemblies().Any(Function(a) a.GetName().Name = "PresentationFramework") Then Return Nothing
            Return WpfApplicationDispatcher()
        End Function

        <MethodImpl(MethodImplOptions.NoInlining)>
        Private Shared Function WpfApplicationDispatcher() As Dispatcher
            Return Application.Current?.Dispatcher
        End Function
    End Class
End Namespace

Namespace Global.GaldeLio.Common5.Converters
    ''' <summary>And (all True) or Or (any True) of the bound values; a value that is not a Boolean counts as False.</summary>
    Public Class AndOrValueConverter
        Implements IMultiValueConverter

        Public Property AndOr As String = "And"

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim flags = values.Select(Function(v) TypeOf v Is Boolean AndAlso CBool(v))
            Return If(AndOr.Equals("Or", StringComparison.OrdinalIgnoreCase), flags.Any(Function(f) f), flags.All(Function(f) f))
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>Plain stand-in for the maker's theme lookup: the application resource of that key, if any.</summary>
    Public Class ThemedResource
        Inherits MarkupExtension

        Private ReadOnly _Key As String

        Public Sub New(key As String)
            _Key = key
        End Sub

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Application.Current?.TryFindResource(_Key)
        End Function
    End Class
End Namespace
