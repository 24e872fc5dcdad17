' Two ICommand implementations forward Execute and CanExecute to delegates given at construction.
' The generic version first converts the parameter to T with CType. Neither class raises
' CanExecuteChanged itself; subscribers are attached to CommandManager.RequerySuggested, so
' CanExecute is re-evaluated when WPF re-queries commands.
Imports System.Windows.Input

Public Class RelayCommand
    Implements ICommand
    Private ReadOnly _execute As Action(Of Object)
    Private ReadOnly _canExecute As Predicate(Of Object)

    Public Sub New(execute As Action(Of Object))
        Me.New(execute, Nothing)
    End Sub

    Public Sub New(execute As Action(Of Object), canExecute As Predicate(Of Object))
        ' A missing execute delegate is rejected at construction, so Execute never calls Nothing.
        If execute Is Nothing Then
            Throw New ArgumentNullException("execute")
        End If

        _execute = execute
        _canExecute = canExecute
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' With no canExecute delegate the command is always executable.
        Return _canExecute Is Nothing OrElse _canExecute(parameter)
    End Function

    ''' <summary>
    ''' The RaiseEvent block is empty, so change notices come only from
    ''' CommandManager.RequerySuggested.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.EventArgs)
        End RaiseEvent
    End Event

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        _execute(parameter)
    End Sub
End Class

''' <summary>
''' A command whose sole purpose is to relay its functionality to other
''' objects by invoking delegates. The default return value for the CanExecute
''' method is 'true'.
''' </summary>
''' <typeparam name="T"></typeparam>
Public Class RelayCommand(Of T)
    Implements ICommand
    Private ReadOnly _execute As Action(Of T)
    Private ReadOnly _canExecute As Predicate(Of T)

    Public Sub New(execute As Action(Of T))
        Me.New(execute, Nothing)
    End Sub

    Public Sub New(execute As Action(Of T), canExecute As Predicate(Of T))
        If execute Is Nothing Then
            Throw New ArgumentNullException("execute")
        End If

        _execute = execute
        _canExecute = canExecute
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' CType converts the parameter before the predicate sees it. A Nothing parameter becomes
        ' T's default, for example 0 for Integer. An incompatible object throws
        ' InvalidCastException.
        Return _canExecute Is Nothing OrElse _canExecute(CType(parameter, T))
    End Function

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.EventArgs)
        End RaiseEvent
    End Event

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' The parameter goes through the same CType conversion as in CanExecute before execute
        ' receives it.
        _execute(CType(parameter, T))
    End Sub
End Class
