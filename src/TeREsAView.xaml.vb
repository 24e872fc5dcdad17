' A WPF dialog window that makes its own TeREsAViewModel as data context and satisfies IDialogView
' by forwarding each member to the matching Window member. Closing the window, by any path, runs
' the view model's CloseExportWindowCommand.
Imports System.Windows
Imports System.Windows.Controls
''' <summary>
''' Interaction logic for TeREsAView.xaml
''' </summary>
Partial Public Class TeREsAView
    Inherits Window
    Implements IDialogView


    Private Sub TeREsAView_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown

    End Sub

    Private Sub TeREsAView_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        ' This runs on every close, including one started through IDialogView.Close, so
        ' DataContext must still hold a TeREsAViewModel at that point.
        CType(Me.DataContext, TeREsAViewModel).CloseExportWindowCommand.Execute(Nothing)
    End Sub

    Public Sub New()

        InitializeComponent()

        Me.DataContext = New TeREsAViewModel()

    End Sub
    ''' <summary>
    ''' Shadows hides the Window members only for calls made through this class or the interface;
    ''' calls made through a Window reference go straight to the base.
    ''' </summary>
    Public Shadows Sub Close() Implements IDialogView.Close
        MyBase.Close()
    End Sub
    Public Shadows Sub ShowDialog() Implements IDialogView.ShowDialog
        MyBase.ShowDialog()
    End Sub
    Public Shadows Property DataContext() As Object Implements IDialogView.DataContext
        Get
            Return MyBase.DataContext
        End Get
        Set(value As Object)
            MyBase.DataContext = value
        End Set
    End Property
    Public Shadows Property DialogResult() As Object Implements IDialogView.DialogResult
        Get
            Return MyBase.DialogResult
        End Get
        Set(value As Object)
            MyBase.DialogResult = value
        End Set
    End Property

End Class
