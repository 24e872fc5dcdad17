' When the toolbar loads, this hides the overflow grid in its template and sets the main panel
' border's margin to zero. The toolbar then shows no overflow toggle and no inset from the
' template.
Imports System.Windows
Imports System.Windows.Controls
Public Class CSVImportView
    Private Sub RSPlotToolbar_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RSPlotToolbar.Loaded
        Dim toolBar As ToolBar = CType(sender, ToolBar)
        ' FindName searches the applied template; if a template lacks the named part, the result
        ' is Nothing and the check skips it.
        Dim overflowGrid As FrameworkElement = CType(toolBar.Template.FindName("OverflowGrid", toolBar), FrameworkElement)
        If overflowGrid IsNot Nothing Then
            overflowGrid.Visibility = Windows.Visibility.Collapsed
        End If

        Dim mainPanelBorder As FrameworkElement = CType(toolBar.Template.FindName("MainPanelBorder", toolBar), FrameworkElement)
        If mainPanelBorder IsNot Nothing Then
            mainPanelBorder.Margin = New Thickness(0)
        End If
    End Sub

End Class
