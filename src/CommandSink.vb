Imports System.Windows.Input

''' <summary>
''' The default sink: it answers for the command itself and declares every command handled.
''' </summary>
Public Class CommandSink
    Implements ICommandSink

    Public Function CanExecuteCommand(ByVal command As ICommand, ByVal parameter As Object, ByRef handled As Boolean) As Boolean Implements ICommandSink.CanExecuteCommand
        handled = True
        Return command.CanExecute(parameter)
    End Function

    Public Sub ExecuteCommand(ByVal command As ICommand, ByVal parameter As Object, ByRef handled As Boolean) Implements ICommandSink.ExecuteCommand
        handled = True
        command.Execute(parameter)
    End Sub

End Class
