Imports System.Windows
Imports System.Windows.Controls
''' <summary>
''' Interaction logic for TrendAnalysisView.xaml
''' </summary>
Partial Public Class TrendAnalysisView
    Inherits UserControl

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Template parts exist only once the template is applied; a custom template may lack them,
    ''' hence the Nothing checks.
    ''' </summary>
    Private Sub RSPlotToolbar_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles RSPlotToolbar.Loaded

        Dim toolBar As ToolBar = DirectCast(sender, ToolBar)

        Dim overflowGrid As FrameworkElement = DirectCast(toolBar.Template.FindName("OverflowGrid", toolBar), FrameworkElement)
        If overflowGrid IsNot Nothing Then

            overflowGrid.Visibility = Windows.Visibility.Collapsed

        End If

        Dim mainPanelBorder As FrameworkElement = DirectCast(toolBar.Template.FindName("MainPanelBorder", toolBar), FrameworkElement)
        If mainPanelBorder IsNot Nothing Then

            ' Removes the space still reserved beside the collapsed overflow area.
            mainPanelBorder.Margin = New Thickness(0)

        End If

    End Sub
End Class
