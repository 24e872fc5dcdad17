''' <summary>
''' File system dialogs shared by the screens.
''' </summary>
Public Class ImportExport

    ''' <summary>
    ''' Shows a folder browser and returns the chosen folder, or defaultPath when cancelled.
    ''' </summary>
    Public Function OpenDirectory(ByVal defaultPath As String) As String
        Dim dlg As New Forms.FolderBrowserDialog()
        dlg.Description = "Choose Directory"
        If dlg.ShowDialog() = Forms.DialogResult.OK Then
            Return dlg.SelectedPath
        End If
        Return defaultPath
    End Function

End Class
