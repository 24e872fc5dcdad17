''' <summary>
''' Handled is reported apart from the result, so a sink can answer False and still claim the
''' command.
''' </summary>
Public Interface ICommandSink

    ''' <summary>See if a command is available</summary>
    ''' <param name="command">The command to inspect</param>
    ''' <param name="parameter">The parameter to be used with the command</param>
    ''' <param name="handled">Set to TRUE to declare the command handled</param>
    ''' <returns>TRUE if the command can be executed at this time</returns>
    Function CanExecuteCommand(command As System.Windows.Input.ICommand, parameter As Object, ByRef handled As Boolean) As Boolean

    ''' <summary>Execute a command</summary>
    ''' <param name="command">The command to execute</param>
    ''' <param name="parameter">The parameter to be used with the command</param>
    ''' <param name="handled">Set to TRUE to declare the command handled</param>
    Sub ExecuteCommand(command As System.Windows.Input.ICommand, parameter As Object, ByRef handled As Boolean)

End Interface

''' <summary>Base interface for views</summary>
Public Interface IView

End Interface

''' <summary>Interface for a simple view that uses ShowDialog</summary>
Public Interface IDialogView
    Inherits IView


    ''' <summary>
    ''' Closes a Window.
    ''' </summary>
    Sub Close()
    ''' <summary>
    ''' Blocks until the window closes; read the outcome from DialogResult afterwards.
    ''' </summary>
    Sub ShowDialog()

    ''' <summary>
    ''' Gets or sets the Window dialog result value.
    ''' </summary>
    Property DialogResult() As Object

    ''' <summary>
    ''' Typed as Object so any view model fits without this interface depending on it.
    ''' </summary>
    Property DataContext() As Object

End Interface
