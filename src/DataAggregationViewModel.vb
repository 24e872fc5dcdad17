Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Data
Imports System.IO
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Globalization.CultureInfo
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class DataAggregationViewModel
    Inherits ViewModelBase

#Region "Attributes"

    Private mAggregationCommand As ICommand
    Private mOpenTSFILECommand As ICommand
    Private mOpenOUTPUTPATHCommand As ICommand
    ''' <summary>
    ''' Holds the method names offered to the view; the chosen one is passed to R as text.
    ''' </summary>
    Private mAggreg_Method_Enum As List(Of String)
    Private mTSFILE As String
    Private mOUTPUTPATH As String
    Private mCSV_SEP_DATA As String = ","
    ''' <summary>
    ''' Kept as text because it is written into the R settings file as a quoted string.
    ''' </summary>
    Private mTIME_STEP As String = "6"
    Private mAggreg_Method As String
    Private mValidationMessage As String = String.Empty
    ''' <summary>
    ''' True while no run is active; it gates CanAggregation and keeps the ReadFileInTime loop
    ''' running while False.
    ''' </summary>
    Private mIsNotCreating As Boolean = True
    ''' <summary>
    ''' Set only by Close; it makes ReadFileInTime leave its loop even if the run never finishes.
    ''' </summary>
    Private mkillProcess As Boolean = False
    Private mResults As String = String.Empty
    Private mHelpImage As ImageSource
    Private mHelpCommand As ICommand
    ''' <summary>
    ''' Supplies AreRLibraries, which must be True before the aggregation command can run.
    ''' </summary>
    Private mR2M As TeREsAViewModel
    ''' <summary>
    ''' Shared between AggregateTimeSeries, which starts and disposes it, and Close, which kills it.
    ''' </summary>
    Dim newProc As Process
#End Region

#Region "Constructors"
    Public Sub New(r2m As TeREsAViewModel)

        mR2M = r2m

        ' The second delegate decides whether the command may run; CanAggregation blocks it during
        ' a run.
        mAggregationCommand = New RelayCommand(Of Object)(AddressOf Aggregation, AddressOf CanAggregation)

        mOpenTSFILECommand = New RelayCommand(Of Object)(AddressOf OpenTSFILE, AddressOf CanOpenTSFILE)

        mOpenOUTPUTPATHCommand = New RelayCommand(Of Object)(AddressOf OpenOUTPUTPATH, AddressOf CanOpenOUTPUTPATH)
        mkillProcess = False
        ResultsString = String.Empty

        mAggreg_Method_Enum = New List(Of String)
        mAggreg_Method_Enum.Add("Mean")
        mAggreg_Method_Enum.Add("Median")
        mAggreg_Method_Enum.Add("StandardDeviation")
        mAggreg_Method_Enum.Add("Maximum")
        mAggreg_Method_Enum.Add("Minimum")
        mAggreg_Method_Enum.Add("Sum")

        ' Index 1 of the list built above is "Median", so Median is the default method.
        mAggreg_Method = mAggreg_Method_Enum.Item(1)

        mHelpCommand = New RelayCommand(Of Object)(AddressOf HelpImageComm, AddressOf CanHelp)

    End Sub
#End Region

#Region "Util"
    'Closing event
    Public Function Close() As Boolean
        ' Kills newProc, the run this screen started. A failure is ignored. Setting mkillProcess
        ' ends the progress loop in ReadFileInTime.
        Try
            'Killing it
            Try
                newProc.Kill()
            Catch ex As Exception

            End Try

            mkillProcess = True
        Catch ex2 As Exception

        End Try

        Return True
    End Function
    Public Property ValidationMessage As String
        Get
            Return mValidationMessage
        End Get
        Set(value As String)

            mValidationMessage = value
            RaisePropertyChanged("ValidationMessage")

        End Set
    End Property


    ''' <summary>
    ''' Written from both background tasks: the poller overwrites it with the whole log each second,
    ''' and the run result replaces or extends it at the end.
    ''' </summary>
    Public Property ResultsString As String
        Get
            Return mResults
        End Get
        Set(value As String)

            mResults = value
            RaisePropertyChanged("ResultsString")

        End Set
    End Property

#End Region

#Region "Help"
    Public Property HelpImage As ImageSource
        Get
            Return mHelpImage
        End Get
        Set(value As ImageSource)
            mHelpImage = value
            Me.RaisePropertyChanged("HelpImage")
        End Set
    End Property

    Private Function CanHelp(param As Object) As Boolean
        Return True
    End Function

    Public ReadOnly Property HelpCommand As ICommand
        Get
            Return mHelpCommand
        End Get
    End Property

    Private Sub HelpImageComm(param As Object)
        ' The parameter is a resource key such as the Help_DA_Input value; the result is Nothing
        ' when the resource is not an ImageSource.
        HelpImage = TryCast(Application.Current.Resources.Item(param.ToString), ImageSource)
    End Sub

    ''' <summary>
    ''' These properties return the resource key names that the view passes to HelpCommand.
    ''' </summary>
    Public ReadOnly Property Help_DA_Input As String
        Get
            Return "Help_DA_Input"
        End Get
    End Property

    Public ReadOnly Property Help_DA_Output As String
        Get
            Return "Help_DA_Output"
        End Get
    End Property

    Public ReadOnly Property Help_DA_AggregTime As String
        Get
            Return "Help_DA_AggregTime"
        End Get
    End Property

    Public ReadOnly Property Help_DA_Create As String
        Get
            Return "Help_DA_Create"
        End Get
    End Property

#End Region

#Region "Properties"
    Public Property TSFILE As String
        Get
            Return mTSFILE
        End Get
        Set(value As String)
            mTSFILE = value
            RaisePropertyChanged("TSFILE")
        End Set
    End Property
    Public Property OUTPUTPATH As String
        Get
            Return mOUTPUTPATH
        End Get
        Set(value As String)
            mOUTPUTPATH = value
            RaisePropertyChanged("OUTPUTPATH")
        End Set
    End Property
    Public Property CSV_SEP_DATA As String
        Get
            Return mCSV_SEP_DATA
        End Get
        Set(value As String)
            mCSV_SEP_DATA = value
            RaisePropertyChanged("CSV_SEP_DATA")
        End Set
    End Property
    Public Property TIME_STEP As String
        Get
            Return mTIME_STEP
        End Get
        Set(value As String)
            mTIME_STEP = value
            RaisePropertyChanged("TIME_STEP")
        End Set
    End Property
    Public Property Aggreg_Method As String
        Get
            Return mAggreg_Method
        End Get
        Set(value As String)
            mAggreg_Method = value
            Me.RaisePropertyChanged("Aggreg_Method")
        End Set
    End Property
    Public Property Aggreg_Method_Enum As List(Of String)
        Get
            Return mAggreg_Method_Enum
        End Get
        Set(value As List(Of String))
            mAggreg_Method_Enum = value
            Me.RaisePropertyChanged("Aggreg_Method_Enum")
        End Set
    End Property


#End Region

#Region "Commands"
    Public ReadOnly Property OpenTSFILECommand As ICommand
        Get
            Return mOpenTSFILECommand
        End Get
    End Property

    Private Function CanOpenTSFILE(param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenTSFILE(param As Object)
        Dim newFile As String = Me.OpenFile_csv(Me.TSFILE)
        ' A cancelled dialog returns the current file, so the comparison avoids a needless change
        ' notification.
        If Me.TSFILE <> newFile Then
            Me.TSFILE = newFile
        End If
    End Sub

    Public ReadOnly Property OpenOUTPUTPATHCommand As ICommand
        Get
            Return mOpenOUTPUTPATHCommand
        End Get
    End Property

    Private Function CanOpenOUTPUTPATH(param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenOUTPUTPATH(param As Object)
        ' A cancelled dialog returns the old path, so the value is unchanged.
        OUTPUTPATH = SaveAs(OUTPUTPATH)
    End Sub


    Public ReadOnly Property AggregationCommand As ICommand
        Get
            Return mAggregationCommand
        End Get
    End Property

    Private Function CanAggregation(param As Object) As Boolean
        ' Both conditions must hold: R libraries are available and no run is active.
        If mR2M.AreRLibraries = True Then
            If mIsNotCreating = True Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    Private Sub Aggregation(param As Object)
        ValidationMessage = String.Empty
        ' Must be False before the tasks start, otherwise ReadFileInTime would find its loop
        ' condition false and return at once.
        mIsNotCreating = False
        RaisePropertyChanged("IsCreating")


        ' The two tasks run concurrently; the poller stops once AggregateTimeSeries sets
        ' mIsNotCreating back to True.
        Task.Factory.StartNew(AddressOf ReadFileInTime)

        Task.Factory.StartNew(AddressOf AggregateTimeSeries)



    End Sub

    Public Sub AggregateTimeSeries()
        ResultsString = ""
        Dim logFile As String
        ' A non-empty message aborts the run and resets the flag, which also ends the polling
        ' task.
        Dim m_Validations As String = Validations()
        If Not m_Validations = String.Empty Then
            ValidationMessage = m_Validations
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
            Exit Sub
        End If


        Dim temp As String = System.IO.Path.GetTempPath()
        Dim tempCurrentDirectory As String = System.IO.Directory.GetCurrentDirectory()
        Try
            ' The embedded script is written to the temp folder each run, overwriting any earlier
            ' copy.
            My.Computer.FileSystem.WriteAllBytes(temp + "Aggregation_Data.r", My.Resources.Aggregation_Data_module_script, False)

            ' Each line has the form key = "value". All values are quoted, so the time step is
            ' passed as text too.
            Using sw As StreamWriter = New StreamWriter(temp & "aggregationi.Renviron", False)
                sw.WriteLine("fName.data = " + Chr(34) + TSFILE + Chr(34))
                sw.WriteLine("time.step = " + Chr(34) + TIME_STEP + Chr(34))
                sw.WriteLine("aggregation.method = " + Chr(34) + Aggreg_Method + Chr(34))
                sw.WriteLine("sep.data = " + Chr(34) + CSV_SEP_DATA + Chr(34))
                ' The output path is split into folder and name; for C:\out\result.csv, outputDir
                ' is C:\out and outputName is result.csv.
                sw.WriteLine("outputDir = " + Chr(34) + Path.GetDirectoryName(OUTPUTPATH) + Chr(34))
                sw.WriteLine("outputName = " + Chr(34) + Path.GetFileName(OUTPUTPATH) + Chr(34))

            End Using

            ' For the same example the log is C:\out\aggregation.log, which is the same path
            ' ReadFileInTime polls.
            logFile = System.IO.Path.GetDirectoryName(OUTPUTPATH) & "\aggregation.log"
            If System.IO.File.Exists(logFile) Then
                Try
                    ' Removing the old log keeps the poller from showing results of a previous
                    ' run; a failed delete is ignored.
                    System.IO.File.Delete(logFile)
                Catch ex As Exception
                End Try

            End If

            ' Searches RFolder and every subfolder and takes the first Rscript.exe found.
            Dim files As String() = System.IO.Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", SearchOption.AllDirectories)

            If files.Length > 0 Then
                ' The working directory becomes the temp folder where the script and settings file
                ' were written. It is restored afterwards on both the normal and the exception
                ' path.
                Directory.SetCurrentDirectory(temp)
                newProc = New Process()
                newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                newProc.StartInfo.FileName = files(0)
                ' The script path is wrapped in quotes so a temp path containing spaces stays one
                ' argument.
                newProc.StartInfo.Arguments = """" + temp + "Aggregation_Data.r"" --vanilla"

                newProc.Start()
                ' Blocks this background task until R exits or Close kills the process.
                newProc.WaitForExit()
                Dim myExitCode As Integer = newProc.ExitCode
                newProc.Dispose()
                ' With no log, ResultsString stays as last set, either empty or the last progress
                ' text, and the exit code is reported after it.
                If System.IO.File.Exists(logFile) Then
                    ResultsString = System.IO.File.ReadAllText(logFile)
                End If
                ' Any nonzero exit code, including the one left by a kill, appends an error line
                ' after the log text.
                If Not myExitCode = 0 Then
                    ResultsString = ResultsString + "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & myExitCode

                End If
                System.IO.Directory.SetCurrentDirectory(tempCurrentDirectory)
            Else
                ' The message always names RFolder\bin\Rscript.exe, even though the search above
                ' covers all subfolders.
                ResultsString = vbNewLine + My.Settings.RFolder + "\bin\Rscript.exe" + " not found. Something is wrong. Please update R folder."
            End If
        Catch ex As Exception
            ' A missing R folder, a failed write or start ends the run with its message.
            System.IO.Directory.SetCurrentDirectory(tempCurrentDirectory)
            ResultsString = ResultsString + "SOME ERROR OCURRED - PROCESS STOPPED - " + ex.Message
        End Try

        ' Re-enables the command and, because the flag is now True, ends the ReadFileInTime loop.
        mIsNotCreating = True
        RaisePropertyChanged("IsCreating")


    End Sub

    Private Function Validations() As String
        ' Returns the first failing check's message in the fixed order of file, output path,
        ' separator and time step, or an empty string when all pass.
        Dim result As String = String.Empty

        If System.IO.File.Exists(TSFILE) = False Then
            result = "TimeSeries File is not correct."
            Return result
        End If
        If OUTPUTPATH = "" Then
            result = "You need to indicate a output folder."
            Return result
        End If

        If CSV_SEP_DATA = "" Then
            result = "You need to indicate a column separating character for the data."
            Return result
        End If

        If TIME_STEP = "" Then
            result = "You need to indicate a Time Step"
            Return result
        End If

        If TIME_STEP = "" Then
            result = "You need to indicate a Time Step greater than 1"
            Return result
        End If

        Return result
    End Function


    ''' <summary>
    ''' Polls about once a second while a run is active and shows aggregation.log from the output
    ''' folder as progress.
    ''' </summary>
    Public Sub ReadFileInTime()
        Dim logFile As String
        Dim nextRead As DateTime = DateTime.Now
        nextRead = nextRead.AddSeconds(1)
        ' Spins without sleeping; only the time check below limits how often the log is read.
        While mIsNotCreating = False
            If mkillProcess = True Then
                Exit While
            End If
            If DateTime.Now > nextRead Then
                logFile = System.IO.Path.GetDirectoryName(OUTPUTPATH) + "\aggregation.log"
                If System.IO.File.Exists(logFile) Then
                    Try
                        ' A read can fail while R holds the log open; the error is swallowed and
                        ' the next tick tries again.
                        ResultsString = System.IO.File.ReadAllText(logFile)
                    Catch ex As Exception
                    End Try

                End If
                ' Advances from the last scheduled time rather than from now, so reads stay on a
                ' one-second grid.
                nextRead = nextRead.AddSeconds(1)
            End If

        End While

    End Sub


    ''' <summary>
    ''' Returns the chosen file, or the given default when the dialog is cancelled, so callers keep
    ''' their value.
    ''' </summary>
    Public Function OpenFile_csv(ByVal defaultfile As String) As String
        Dim dialog As New System.Windows.Forms.OpenFileDialog()
        dialog.AddExtension = True
        dialog.Filter = "CSV file |*.csv|All Files (*.*)|*.*"
        dialog.FilterIndex = 0
        dialog.Title = "RS GIS - Open File"
        Dim result As System.Windows.Forms.DialogResult = dialog.ShowDialog()


        If result = System.Windows.Forms.DialogResult.OK Then
            Return dialog.FileName
        Else
            Return defaultfile
        End If
    End Function

    ''' <summary>
    ''' AddExtension with DefaultExt appends .csv when the user types a name without an extension;
    ''' cancel returns the given path.
    ''' </summary>
    Public Function SaveAs(ByVal defaultpath As String) As String
        Dim dialog As New System.Windows.Forms.SaveFileDialog()
        dialog.AddExtension = True
        dialog.DefaultExt = "csv"
        dialog.Filter = "CSV File (*.csv)|*.csv"
        dialog.FilterIndex = 0
        dialog.Title = "Save dataset as"
        Dim result As System.Windows.Forms.DialogResult = dialog.ShowDialog()


        If result = System.Windows.Forms.DialogResult.OK Then
            Return dialog.FileName
        Else
            Return defaultpath
        End If

    End Function

    ''' <summary>
    ''' Returns the value of mIsNotCreating, so it is True while no run is active and False during a
    ''' run.
    ''' </summary>
    Public ReadOnly Property IsCreating As Boolean
        Get
            If mIsNotCreating Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#End Region

End Class
