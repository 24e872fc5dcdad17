' After the plot toolbar loads, this collapses the overflow grid in its template and removes the
' margin around the main panel border.
Imports System.Windows
Imports System.Windows.Controls

Public Class DataAggregationView

    Private Sub RSPlotToolbar_Loaded(sender As Object, e As RoutedEventArgs) Handles RSPlotToolbar.Loaded
        Dim tb As ToolBar = TryCast(sender, ToolBar)
        ' FindName searches the toolbar's applied template. When a named part is absent, TryCast
        ' gives Nothing and that step is skipped.
        Dim overflowGrid As FrameworkElement = TryCast(tb.Template.FindName("OverflowGrid", tb), FrameworkElement)
        If overflowGrid IsNot Nothing Then
            overflowGrid.Visibility = Visibility.Collapsed
        End If

        Dim mainPanelBorder As FrameworkElement = TryCast(tb.Template.FindName("MainPanelBorder", tb), FrameworkElement)
        If mainPanelBorder IsNot Nothing Then
            mainPanelBorder.Margin = New Thickness(0)
        End If
    End Sub

End Class
