' Stand-in for Prism.Core's DelegateCommand (the Prism package is not served here).
' Own code written from this program's calls: Execute, CanExecute, CanExecuteChanged and
' RaiseCanExecuteChanged.
Imports System.Threading
Imports System.Windows.Input

Namespace Global.Prism.Commands
    Public Class DelegateCommand
        Implements ICommand

        Private ReadOnly _Execute As Action
        Private ReadOnly _CanExecute As Func(Of Boolean)
        ' Listeners are told on the thread the command was made on (the UI thread in the program).
        Private ReadOnly _Context As SynchronizationContext = SynchronizationContext.Current

        Public Sub New(execute As Action)
            Me.New(execute, Function() True)
        End Sub

        Public Sub New(execute As Action, canExecute As Func(Of Boolean))
            _Execute = execute
            _CanExecute = canExecute
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute()
            _Execute()
        End Sub

        Public Function CanExecute() As Boolean
            Return _CanExecute()
        End Function

        Public Sub RaiseCanExecuteChanged()
            If _Context Is Nothing OrElse _Context Is SynchronizationContext.Current Then
                RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
            Else
                _Context.Post(Sub(state) RaiseEvent CanExecuteChanged(Me, EventArgs.Empty), Nothing)
            End If
        End Sub

        Private Sub ExecuteCommand(parameter As Object) Implements ICommand.Execute
            Execute()
        End Sub

        Private Function CanExecuteCommand(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return CanExecute()
        End Function
    End Class
End Namespace
