' Base class for view models. It supplies property-change notification through
' RaisePropertyChanged and forwards ICommandSink calls to a replaceable CommandSink instance.
' Subclasses pass property names as strings, and only DEBUG builds can check those names.
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.Windows.Input

Public MustInherit Class ViewModelBase : Implements ICommandSink, INotifyPropertyChanged

    Private mCommandSink As CommandSink = New CommandSink()
    Public Property CommandSink As CommandSink
        Get
            Return mCommandSink
        End Get
        Set(ByVal value As CommandSink)
            ' Replacing the sink changes which object receives all later CanExecuteCommand and
            ' ExecuteCommand calls.
            mCommandSink = value
        End Set
    End Property

#Region " INotifyPropertyChanged Members "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        ' PropertyChangedEvent is the event's hidden backing field. When no handler is attached,
        ' nothing is raised and no event arguments are created.
        If Not PropertyChangedEvent Is Nothing Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
        End If
    End Sub

#End Region

#Region " ICommandSink Members "

    Public Function CanExecuteCommand(ByVal command As System.Windows.Input.ICommand, ByVal parameter As Object, ByRef handled As Boolean) As Boolean Implements ICommandSink.CanExecuteCommand
        Return Me.mCommandSink.CanExecuteCommand(command, parameter, handled)
    End Function

    Public Sub ExecuteCommand(ByVal command As System.Windows.Input.ICommand, ByVal parameter As Object, ByRef handled As Boolean) Implements ICommandSink.ExecuteCommand
        Me.mCommandSink.ExecuteCommand(command, parameter, handled)
    End Sub

#End Region


    ''' <summary>
    ''' Conditional("DEBUG") drops calls to this method from builds without DEBUG defined. The name
    ''' is checked against the properties TypeDescriptor reports for this instance.
    ''' </summary>
    <Conditional("DEBUG"), DebuggerStepThrough()> _
    Public Sub VerifyPropertyName(ByVal propertyName As String)
        ' Verify that the property name exists.                               
        If TypeDescriptor.GetProperties(Me)(propertyName) Is Nothing Then
            Dim msg As String = "Invalid property name: " & propertyName
            Debug.Fail(msg)
        End If
    End Sub


End Class
