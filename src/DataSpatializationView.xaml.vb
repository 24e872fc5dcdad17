' On RSPlotToolbar's Loaded event, hides the toolbar template's overflow grid and zeroes its main
' panel border margin, leaving the buttons flush with no overflow chevron.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class DataSpatializationView
    Inherits UserControl
    Private Sub RSPlotToolbar_Loaded(sender As Object, e As RoutedEventArgs) Handles RSPlotToolbar.Loaded
        Dim toolBar As ToolBar = DirectCast(sender, ToolBar)

        ' FindName returns Nothing when a template lacks this part, and the check below then skips
        ' it.
        Dim overflowGrid As FrameworkElement = DirectCast(toolBar.Template.FindName("OverflowGrid", toolBar), FrameworkElement)
        If overflowGrid IsNot Nothing Then overflowGrid.Visibility = Visibility.Collapsed
        Dim mainPanelBorder As FrameworkElement = DirectCast(toolBar.Template.FindName("MainPanelBorder", toolBar), FrameworkElement)
        If mainPanelBorder IsNot Nothing Then mainPanelBorder.Margin = New Thickness(0)
    End Sub
End Class
