' Hides the overflow area and clears the main panel margin inside RSPlotToolbar's template when it
' loads, so the toolbar shows only its items without edge spacing.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class EBCView
    Inherits UserControl
    Private Sub RSPlotToolbar_Loaded(sender As Object, e As RoutedEventArgs) Handles RSPlotToolbar.Loaded
        ' DirectCast throws if this handler is wired to anything other than a ToolBar.
        Dim toolBar As ToolBar = DirectCast(sender, ToolBar)

        Dim overflowGrid As FrameworkElement = DirectCast(toolBar.Template.FindName("OverflowGrid", toolBar), FrameworkElement)
        If overflowGrid IsNot Nothing Then overflowGrid.Visibility = Visibility.Collapsed
        Dim mainPanelBorder As FrameworkElement = DirectCast(toolBar.Template.FindName("MainPanelBorder", toolBar), FrameworkElement)
        If mainPanelBorder IsNot Nothing Then mainPanelBorder.Margin = New Thickness(0)
    End Sub
End Class
