' Once RSPlotToolbar loads, collapses the overflow grid in its control template and removes the
' main panel border's margin, so no overflow chevron or gap shows.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class DroughtAnalysisView
    Inherits UserControl
    Private Sub RSPlotToolbar_Loaded(sender As Object, e As RoutedEventArgs) Handles RSPlotToolbar.Loaded
        Dim toolBar As ToolBar = DirectCast(sender, ToolBar)

        ' Named template parts can be reached here because Loaded follows template application.
        Dim overflowGrid As FrameworkElement = DirectCast(toolBar.Template.FindName("OverflowGrid", toolBar), FrameworkElement)
        If overflowGrid IsNot Nothing Then overflowGrid.Visibility = Visibility.Collapsed
        Dim mainPanelBorder As FrameworkElement = DirectCast(toolBar.Template.FindName("MainPanelBorder", toolBar), FrameworkElement)
        If mainPanelBorder IsNot Nothing Then mainPanelBorder.Margin = New Thickness(0)
    End Sub
End Class
