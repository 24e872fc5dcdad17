' When RSPlotToolbar finishes loading, collapses its template's overflow grid and sets the main
' panel border's margin to zero, removing the overflow button and the surrounding gap.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class FrequencyAnalysisView
    Inherits UserControl
    Private Sub RSPlotToolbar_Loaded(sender As Object, e As RoutedEventArgs) Handles RSPlotToolbar.Loaded
        Dim toolBar As ToolBar = DirectCast(sender, ToolBar)

        Dim overflowGrid As FrameworkElement = DirectCast(toolBar.Template.FindName("OverflowGrid", toolBar), FrameworkElement)
        ' Collapsed, unlike Hidden, also frees the grid's layout space.
        If overflowGrid IsNot Nothing Then overflowGrid.Visibility = Visibility.Collapsed
        Dim mainPanelBorder As FrameworkElement = DirectCast(toolBar.Template.FindName("MainPanelBorder", toolBar), FrameworkElement)
        If mainPanelBorder IsNot Nothing Then mainPanelBorder.Margin = New Thickness(0)
    End Sub
End Class
