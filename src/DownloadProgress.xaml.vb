Imports System.IO
Imports System.Net
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

''' <summary>
''' Lógica de interacción para DownloadProgress.xaml
''' </summary>
Partial Public Class DownloadProgress

    ''' <summary>
    ''' The worker is started from the constructor, so the download begins as soon as the window is
    ''' created. DoWork runs off the UI thread, so every control update goes through
    ''' Dispatcher.Invoke.
    ''' </summary>
    WithEvents bgworker As New BackgroundWorker
    
    Private mFile As String
    Private mDestination As String
    ''' <summary>
    ''' mFinish and mCancelled are set by the worker just before it closes the window, so
    ''' Window_Closing can tell its own close from a user close. mCancelDownload is the user's
    ''' cancel request, which the download loop polls.
    ''' </summary>
    Private mFinish As Boolean
    Private mCancelDownload As Boolean
    Private mCancelled As Boolean

    Public Sub New(ByVal downloadfile As String, ByVal destination As String)
        InitializeComponent()

        mFile = downloadfile
        mDestination = destination

        bgworker.RunWorkerAsync()
    End Sub

    Public Delegate Sub ChangeTextsSafe(ByVal length As Long, ByVal position As Integer, ByVal percent As Integer, ByVal speed As Double)
    Public Sub ChangeTexts(ByVal length As Long, ByVal position As Integer, ByVal percent As Integer, ByVal speed As Double)

        ' Byte counts are shown in KB with two decimals, e.g. 10240 of 81920 bytes gives "10 KB of
        ' 80KB".
        xLeng.Text = Math.Round(position / 1024, 2) & " KB of " & Math.Round(length / 1024, 2) & "KB"
        xPercen.Text = percent & " %"
        ' The first call passes speed 0, so "Calculating..." shows until five chunks have been
        ' timed.
        If speed = 0 Then
            xVelocity.Text = "Calculating..."
        Else
            xVelocity.Text = Math.Round(speed / 1024, 2) & " KB/s"
        End If
        xProgressBar.Value = percent

    End Sub

    Public Delegate Sub DownloadCompleteSafe(ByVal cancelled As Boolean)
    Private Sub DownloadComplete(ByVal cancelled As Boolean)
    End Sub

    Private Sub bgworker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgworker.DoWork


        Dim wRemote As HttpWebRequest
        Dim wResp As HttpWebResponse
        Dim wLength As Long
        Try 'Recopila informacion del archivo a descargar
            wRemote = CType(WebRequest.Create(mFile), HttpWebRequest)
            wResp = CType(wRemote.GetResponse, HttpWebResponse)
        Catch ex As Exception
            MessageBox.Show("An error occurred while downloading file. Possibe causes:" & ControlChars.NewLine & "1) File doesn't exist" & ControlChars.NewLine & "2) Remote server error", "TeREsA", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Dim compDelegate As New DownloadCompleteSafe(AddressOf DownloadComplete)

            Me.Dispatcher.Invoke(compDelegate, True)
            ' This is set before Close so that Window_Closing accepts the close with DialogResult
            ' False instead of cancelling it.
            mCancelled = True

            System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf Close))
            Exit Sub
        End Try

        ' HttpWebResponse reports -1 here when the server sends no length.
        wLength = wResp.ContentLength

        Dim changeTextDelegate As New ChangeTextsSafe(AddressOf ChangeTexts)

        Me.Dispatcher.Invoke(changeTextDelegate, wLength, 0, 0, 0)

        'Stream para manejar archivo local donde se escribirán los datos recibidos
        Dim wLocal As FileStream = Nothing

        Dim position As Integer
        Dim timer As New Stopwatch
        Dim speed As Double = 0
        Dim timedChunks As Integer = 0

        Try
            wLocal = New FileStream(mDestination, FileMode.Create)
            Do While True

                ' This is checked once per chunk, so a cancel takes effect only after the current Read
                ' returns.
                If mCancelDownload Then
                    Exit Do
                End If

                'Un bool "Cancel" es puesto en true cuando se
                'da click en el boton de cancelar.
                timer.Start()

                'Lee de 4096 en 4096
                Dim Buffer(4095) As Byte
                Dim intBytesRead As Integer
                intBytesRead = wResp.GetResponseStream.Read(Buffer, 0, Buffer.Length)

                Dim percent As Int16

                position = position + intBytesRead
                ' For example, 20480 of 81920 bytes gives 25. Without a known length it stays 0.
                percent = If(wLength > 0, (position / wLength) * 100, 0)
                'Safe Threads
                Me.Dispatcher.Invoke(changeTextDelegate, wLength, position, percent, speed)

                'Sail de ciclo al llegar al final del archivo
                If intBytesRead = 0 Then
                    ' A read of 0 bytes marks the end of the stream. The progress update above has
                    ' already run once with the final position.
                    Exit Do
                End If

                wLocal.Write(Buffer, 0, intBytesRead)

                timer.Stop()

                timedChunks = timedChunks + 1

                'Tasa de Transferencia
                If timedChunks >= 5 Then
                    ' The stopwatch only accumulates read and write time across the five chunks, and
                    ' each chunk is counted as 4096 bytes. For example, 20480 bytes in 0.5 s gives
                    ' 40960 B/s, shown as 40 KB/s. Under a millisecond counts as one.
                    speed = (5 * Buffer.Length) / (Math.Max(timer.ElapsedMilliseconds, 1) / 1000)
                    timer.Reset()
                    timedChunks = 0
                End If

            Loop
        Catch ex As Exception
            ' A failed read or write ends the download like a cancel: the partial file is deleted
            ' and the window closes.
            MessageBox.Show("An error occurred while downloading file: " & ex.Message, "TeREsA", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            mCancelDownload = True
        Finally
            wResp.GetResponseStream.Close()
            If wLocal IsNot Nothing Then wLocal.Close()
        End Try

        If mCancelDownload = True Then
            ' A cancelled download leaves no partial file behind.
            File.Delete(mDestination)

            Dim compDelegate As New DownloadCompleteSafe(AddressOf DownloadComplete)

            Me.Dispatcher.Invoke(compDelegate, True)
            mCancelled = True

            System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf Close))
        Else
            Dim compDelegate As New DownloadCompleteSafe(AddressOf DownloadComplete)

            Me.Dispatcher.Invoke(compDelegate, False)
            ' This is set before Close so that Window_Closing lets the close through with
            ' DialogResult True.
            mFinish = True

            System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf Close))
        End If

    End Sub

    ''' <summary>
    ''' A close the worker did not ask for is refused and turned into a cancel request. The worker
    ''' then deletes the partial file and closes the window itself.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)

        If mFinish Then
            Me.DialogResult = True
        ElseIf mCancelled Then
            Me.DialogResult = False
        Else
            mCancelDownload = True
            e.Cancel = True
        End If

    End Sub



End Class
