' Collects the settings for a trend test on station data files, runs an R script through
' Rscript.exe and shows the script's log text. The bound properties hold the folders, file paths,
' column separator and test options, and the constructor fills the choice lists and sets their
' defaults. The TrendAnalysis command marks a run as in progress by clearing mIsNotCreating, then
' starts two background tasks. TrendAnalysisTimeSeries validates the settings, writes the R files
' and a settings file to the temp folder, runs Rscript and waits for it. ReadFileInTime copies the
' log into ResultsString once a second until the flag is set again. Close kills the running
' process and sets mkillProcess to stop the polling.
Imports System.ComponentModel
Imports System.Threading
Imports System.Threading.Tasks
Imports System.IO
Imports System.Windows

Public Class TrendAnalysisViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Only its AreRLibraries flag is read, in CanTrendAnalysis, to decide whether a run may start.
    ''' </summary>
    Private mR2M As TeREsAViewModel

    Public Sub New(r2m As TeREsAViewModel)

        mR2M = r2m

        'Commands fpr testing functions
        mOpenInputCommand = New RelayCommand(Of Object)(AddressOf OpenInput, AddressOf CanOpenInput)
        mOpenOutputCommand = New RelayCommand(Of Object)(AddressOf OpenOutput, AddressOf CanOpenOutput)
        mOpenCOORDFILECommand = New RelayCommand(Of Object)(AddressOf OpenCOORDFILE, AddressOf CanOpenCOORDFILE)
        mOpenSHAPEFILECommand = New RelayCommand(Of Object)(AddressOf OpenSHAPEFILE, AddressOf CanOpenSHAPEFILE)
        ' CanTrendAnalysis is the only predicate that can return False, so every other command
        ' stays enabled, even during a run.
        mTrendAnalysisCommand = New RelayCommand(Of Object)(AddressOf TrendAnalysis, AddressOf CanTrendAnalysis)
        mHelpCommand = New RelayCommand(Of Object)(AddressOf HelpImageComm, AddressOf CanHelp)

        'Initiate enumerates
        mType_Method_Enum = New List(Of String)
        mType_Method_Enum.Add("Mann-Kendall")
        mType_Method_Enum.Add("Spearman's")
        mType_Method_Enum.Add("Cox-Stuart")
        mType_Method_Enum.Add("Pettitt")
        mType_Method_Enum.Add("Linear Regression")

        ' Index 0 makes "Mann-Kendall" the starting method. The order of the Add calls above
        ' decides what each index selects.
        mType_Method = mType_Method_Enum(0)

        mType_Data_Enum = New List(Of String)
        mType_Data_Enum.Add("Discharge")
        mType_Data_Enum.Add("Precipitation")
        mType_Data_Enum.Add("Temperature")
        mType_Data_Enum.Add("Other")

        ' Index 1 is "Precipitation", which matches the default Column_Data "Precipitation" and
        ' Unit_Data "mm/day".
        mType_Data = mType_Data_Enum(1)

        mTime_Interval_Enum = New List(Of String)
        mTime_Interval_Enum.Add("Yearly")
        mTime_Interval_Enum.Add("Monthly")
        mTime_Interval_Enum.Add("Daily")
        mTime_Interval_Enum.Add("Hourly")

        ' Index 2 selects "Daily" from the four intervals above.
        mTime_Interval = mTime_Interval_Enum(2)

        mNorth_South_Enum = New List(Of String)
        mNorth_South_Enum.Add("North")
        mNorth_South_Enum.Add("South")

        ' North_South starts at "North", index 0 of its two choices.
        mNorth_South = mNorth_South_Enum(0)

    End Sub
    'End of New()

    Public Function Close() As Boolean
        Try
            ' This ends newProc, the run this screen started. A Kill that fails, for example
            ' because the process has already exited, is swallowed so mkillProcess is still set.

            Try
                newProc.Kill()
            Catch ex As Exception

            End Try

            mkillProcess = True
        Catch ex As Exception

        End Try

        ' Both Catch blocks swallow failures, including Kill when no run was ever started and
        ' newProc is Nothing, so the result is always True.
        Return True
    End Function

    ''' <summary>
    ''' Holds the message of the first failed check from Validations, or is empty. It is cleared at
    ''' the start of each run.
    ''' </summary>
    Private mValidationMessage As String = String.Empty

    Public Property ValidationMessage() As String
        Get
            Return mValidationMessage
        End Get
        Set(value As String)
            mValidationMessage = value
            RaisePropertyChanged("ValidationMessage")
        End Set
    End Property

    ''' <summary>
    ''' Set only by Close. Once it is True, ReadFileInTime leaves its loop on its next pass.
    ''' </summary>
    Private mkillProcess As Boolean = False

    ''' <summary>
    ''' True while idle. TrendAnalysis clears it before starting the tasks. TrendAnalysisTimeSeries
    ''' sets it back on every way out: a failed check, a normal end, or a caught exception.
    ''' CanTrendAnalysis, ReadFileInTime and IsCreating read it.
    ''' </summary>
    Private mIsNotCreating As Boolean = True

    ''' <summary>
    ''' Log text of the current run. Both the polling task and the run task write it, and any error
    ''' text is appended after it.
    ''' </summary>
    Private mResults As String = String.Empty

    Public Property ResultsString() As String
        Get
            Return mResults
        End Get
        Set(value As String)
            mResults = value
            RaisePropertyChanged("ResultsString")
        End Set
    End Property

    Private mHelpImage As System.Windows.Media.ImageSource

    Public Property HelpImage() As System.Windows.Media.ImageSource
        Get
            Return mHelpImage
        End Get
        Set(ByVal value As System.Windows.Media.ImageSource)
            mHelpImage = value
            RaisePropertyChanged("HelpImage")
        End Set
    End Property

    'Command to load image help in the view
    Private mHelpCommand As System.Windows.Input.ICommand

    Private Function CanHelp(param As Object) As Boolean
        Return True
    End Function

    ReadOnly Property HelpCommand() As System.Windows.Input.ICommand
        Get
            Return mHelpCommand
        End Get
    End Property

    Private Sub HelpImageComm(param As Object)
        ' param is a resource key, normally one of the Help_TA_* strings. If the key is missing or
        ' its resource is not an ImageSource, the result is Nothing and the shown image is
        ' cleared.
        HelpImage = TryCast((System.Windows.Application.Current.Resources(param.ToString())), System.Windows.Media.ImageSource)
    End Sub

    Private mINPUTPATH As String = ""

    Public Property INPUTPATH() As String
        Get
            Return mINPUTPATH
        End Get
        Set(ByVal value As String)
            ' Trailing backslashes are removed, so "C:\in\" is stored, and later written to the
            ' settings file, as "C:\in".
            mINPUTPATH = value.TrimEnd(New Char() {"\"c})
            RaisePropertyChanged("INPUTPATH")
        End Set
    End Property

    Private mOUTPUTPATH As String = ""

    Public Property OUTPUTPATH() As String
        Get
            Return mOUTPUTPATH
        End Get
        Set(ByVal value As String)
            ' The trim matters here because the log path is OUTPUTPATH & "\Trend_Analysis.log".
            ' For example, "C:\out\" becomes "C:\out", which gives "C:\out\Trend_Analysis.log"
            ' without a doubled separator.
            mOUTPUTPATH = value.TrimEnd(New Char() {"\"c})
            RaisePropertyChanged("OUTPUTPATH")
        End Set
    End Property

    'Column separator for data
    Private mCSV_SEP_DATA As String = ","

    Public Property CSV_SEP_DATA() As String
        Get
            Return mCSV_SEP_DATA
        End Get
        Set(ByVal value As String)
            ' Written verbatim inside quotes to the settings file. Validations only rejects an
            ' empty value.
            mCSV_SEP_DATA = value
            RaisePropertyChanged("CSV_SEP_DATA")
        End Set
    End Property

    Private mCOORDFILE As String = ""

    Public Property COORDFILE() As String
        Get
            Return mCOORDFILE
        End Get
        Set(ByVal value As String)
            mCOORDFILE = value
            RaisePropertyChanged("COORDFILE")
        End Set
    End Property

    Private mSHAPEFILE As String = ""

    Public Property SHAPEFILE() As String
        Get
            Return mSHAPEFILE
        End Get
        Set(ByVal value As String)
            mSHAPEFILE = value
            RaisePropertyChanged("SHAPEFILE")
        End Set
    End Property

    ''' <summary>
    ''' The default "all" is passed to the R script unchanged. Nothing in this class interprets it.
    ''' </summary>
    Private mStationName As String = "all"

    Public Property StationName() As String
        Get
            Return mStationName
        End Get
        Set(ByVal value As String)
            mStationName = value
            RaisePropertyChanged("StationName")
        End Set
    End Property

    Private mPattern As String = ""

    Public Property Pattern() As String
        Get
            Return mPattern
        End Get
        Set(ByVal value As String)
            mPattern = value
            RaisePropertyChanged("Pattern")
        End Set
    End Property

    Private mType_Method As String = ""

    ''' <summary>
    ''' Kept as text and written as typed. Validations only requires it to be non-empty, and does
    ''' not even check that for "Linear Regression".
    ''' </summary>
    Private mSignificance_Level As String = "0.05"

    Public Property Significance_Level() As String
        Get
            Return mSignificance_Level
        End Get
        Set(ByVal value As String)
            mSignificance_Level = value
            RaisePropertyChanged("Significance_Level")
        End Set
    End Property

    Private mColumn_Data As String = "Precipitation"

    Public Property Column_Data() As String
        Get
            Return mColumn_Data
        End Get
        Set(ByVal value As String)
            mColumn_Data = value
            RaisePropertyChanged("Column_Data")
        End Set
    End Property

    Private mUnit_Data As String = "mm/day"

    Public Property Unit_Data() As String
        Get
            Return mUnit_Data
        End Get
        Set(ByVal value As String)
            mUnit_Data = value
            RaisePropertyChanged("Unit_Data")
        End Set
    End Property

    Public Property Type_Method() As String
        Get
            Return mType_Method
        End Get
        Set(ByVal value As String)
            mType_Method = value
            RaisePropertyChanged("Type_Method")
        End Set
    End Property

    Private mType_Method_Enum As List(Of String)

    Public Property Type_Method_Enum() As List(Of String)
        Get
            Return mType_Method_Enum
        End Get
        Set(ByVal value As List(Of String))
            mType_Method_Enum = value
            RaisePropertyChanged("Type_Method_Enum")
        End Set
    End Property

    Private mType_Data As String = ""

    Public Property Type_Data() As String
        Get
            Return mType_Data
        End Get
        Set(ByVal value As String)
            mType_Data = value
            RaisePropertyChanged("Type_Data")
        End Set
    End Property

    Private mType_Data_Enum As List(Of String)

    Public Property Type_Data_Enum() As List(Of String)
        Get
            Return mType_Data_Enum
        End Get
        Set(ByVal value As List(Of String))
            mType_Data_Enum = value
            RaisePropertyChanged("Type_Data_Enum")
        End Set
    End Property
    Private mTime_Interval As String = ""

    Public Property Time_Interval() As String
        Get
            Return mTime_Interval
        End Get
        Set(ByVal value As String)
            mTime_Interval = value
            RaisePropertyChanged("Time_Interval")
        End Set
    End Property
    Private mTime_Interval_Enum As List(Of String)

    Public Property Time_Interval_Enum() As List(Of String)
        Get
            Return mTime_Interval_Enum
        End Get
        Set(ByVal value As List(Of String))
            mTime_Interval_Enum = value
            RaisePropertyChanged("Time_Interval_Enum")
        End Set
    End Property
    Private mNorth_South As String = ""

    Public Property North_South() As String
        Get
            Return mNorth_South
        End Get
        Set(ByVal value As String)
            mNorth_South = value
            RaisePropertyChanged("North_South")
        End Set
    End Property
    Private mNorth_South_Enum As List(Of String)

    Public Property North_South_Enum() As List(Of String)
        Get
            Return mNorth_South_Enum
        End Get
        Set(ByVal value As List(Of String))
            mNorth_South_Enum = value
            RaisePropertyChanged("North_South_Enum")
        End Set
    End Property

    'Help variables for call help commands
    ReadOnly Property Help_TA_Input() As String
        Get
            ' Each Help_TA_* property returns its own name, which HelpImageComm uses as the
            ' application resource key of the help image.
            Return "Help_TA_Input"
        End Get
    End Property

    ReadOnly Property Help_TA_Stations() As String
        Get
            Return "Help_TA_Stations"
        End Get
    End Property

    ReadOnly Property Help_TA_Pattern() As String
        Get
            Return "Help_TA_Pattern"
        End Get
    End Property

    ReadOnly Property Help_TA_Coordinates() As String
        Get
            Return "Help_TA_Coordinates"
        End Get
    End Property

    ReadOnly Property Help_TA_Shapefile() As String
        Get
            Return "Help_TA_Shapefile"
        End Get
    End Property

    ReadOnly Property Help_TA_Method() As String
        Get
            Return "Help_TA_Method"
        End Get
    End Property

    ReadOnly Property Help_TA_Significance() As String
        Get
            Return "Help_TA_Significance"
        End Get
    End Property

    ReadOnly Property Help_TA_Create() As String
        Get
            Return "Help_TA_Create"
        End Get
    End Property

    ReadOnly Property Help_TA_Column() As String
        Get
            Return "Help_TA_Column"
        End Get
    End Property

    ReadOnly Property Help_TA_NorthSouth() As String
        Get
            Return "Help_TA_NorthSouth"
        End Get
    End Property

    ReadOnly Property Help_TA_Separator() As String
        Get
            Return "Help_TA_Separator"
        End Get
    End Property

    ReadOnly Property Help_TA_Units() As String
        Get
            Return "Help_TA_Units"
        End Get
    End Property

    ''' ----------------------------------------------------------------------------
    ''' Open Directory function - Start
    ''' ----------------------------------------------------------------------------

    Private mOpenInputCommand As Windows.Input.ICommand

    'Function to be called when viewModel executes the command.
    Private Function CanOpenInput(param As Object) As Boolean
        ' Always True, so the input folder can be changed even while a run is in progress.
        Return True
    End Function

    'Command for form or other expressions.
    'This calls the import/export module and sets the origin file path once the user has returned
    Private Sub OpenInput(param As Object)
        Dim iE As New ImportExport
        ' The current path is passed in, and the returned value goes through the INPUTPATH setter,
        ' which trims trailing backslashes.
        INPUTPATH = iE.OpenDirectory(INPUTPATH)
    End Sub

    'Getter to the OpenFileCommand
    ReadOnly Property OpenInputCommand() As Windows.Input.ICommand
        Get
            Return mOpenInputCommand
        End Get
    End Property

    Private mOpenOutputCommand As Windows.Input.ICommand

    'Function to be called when viewModel executes the command.
    Private Function CanOpenOutput(param As Object) As Boolean
        Return True
    End Function

    'Command for form or other expressions.
    'This calls the import/export module and sets the origin file path once the user has returned
    Private Sub OpenOutput(param As Object)
        Dim iE As New ImportExport
        ' The result is stored through the OUTPUTPATH setter, so a trailing backslash never
        ' reaches the log path.
        OUTPUTPATH = iE.OpenDirectory(OUTPUTPATH)
    End Sub

    'Getter to the OpenFileCommand
    ReadOnly Property OpenOutputCommand() As Windows.Input.ICommand
        Get
            Return mOpenOutputCommand
        End Get
    End Property

    Private mOpenCOORDFILECommand As Windows.Input.ICommand

    'Function to be called when viewModel executes the command.
    Private Function CanOpenCOORDFILE(param As Object) As Boolean
        Return True
    End Function

    'Command for form or other expressions.
    'This opens a file dialog and sets the file path once the user has returned
    Private Sub OpenCOORDFILE(param As Object)
        Dim file As String = OpenFile_csv(COORDFILE)
        ' OpenFile_csv returns the old path on cancel, so this comparison avoids raising a change
        ' notice when nothing changed.
        If COORDFILE <> file Then
            COORDFILE = file
        End If
    End Sub

    'Getter to the OpenCOORDFILECommand
    ReadOnly Property OpenCOORDFILECommand() As Windows.Input.ICommand
        Get
            Return mOpenCOORDFILECommand
        End Get
    End Property

    Private mOpenSHAPEFILECommand As Windows.Input.ICommand

    'Function to be called when viewModel executes the command.
    Private Function CanOpenSHAPEFILE(param As Object) As Boolean
        Return True
    End Function

    'Command for form or other expressions.
    'This opens a file dialog and sets the file path once the user has returned
    Private Sub OpenSHAPEFILE(param As Object)
        Dim file As String = OpenFile_shp(SHAPEFILE)
        ' Same pattern as OpenCOORDFILE, but uses the shapefile dialog.
        If SHAPEFILE <> file Then
            SHAPEFILE = file
        End If
    End Sub

    'Getter to the OpenSHAPEFILECommand
    ReadOnly Property OpenSHAPEFILECommand() As Windows.Input.ICommand
        Get
            Return mOpenSHAPEFILECommand
        End Get
    End Property

    ''' ----------------------------------------------------------------------------
    ''' Open Directory function - End
    ''' ----------------------------------------------------------------------------


    ''' ----------------------------------------------------------------------------
    ''' Time Series function - Start
    ''' ----------------------------------------------------------------------------

    Private mTrendAnalysisCommand As Windows.Input.ICommand

    ReadOnly Property TrendAnalysisCommand() As Windows.Input.ICommand
        Get
            Return mTrendAnalysisCommand
        End Get
    End Property

    'Function to be called when viewModel executes the command.
    Private Function CanTrendAnalysis(param As Object) As Boolean
        ' A run is allowed only when mR2M reports the R libraries available and no run is in
        ' progress, that is, mIsNotCreating is True.
        If mR2M.AreRLibraries Then
            If mIsNotCreating Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    'Command that invoke a Sub and Function that runs Rscript.exe and generates output files for R in a WK file
    Private Sub TrendAnalysis(param As Object)

        ValidationMessage = String.Empty

        ' The flag must be cleared before either task starts. ReadFileInTime loops only while it
        ' is False, so otherwise it would exit at once.
        mIsNotCreating = False
        ' IsCreating is computed from the flag, so its change notice is raised by hand here.
        RaisePropertyChanged("IsCreating")


        ' Both tasks run at the same time on pool threads and share mIsNotCreating, mkillProcess
        ' and ResultsString. Neither is awaited, so this method returns immediately.
        Task.Factory.StartNew(AddressOf ReadFileInTime)

        Task.Factory.StartNew(AddressOf TrendAnalysisTimeSeries)

    End Sub


    ''' <summary>
    ''' The Rscript process of the current run. It is a field rather than a local so that Close can
    ''' kill it while the run task is waiting.
    ''' </summary>
    Private newProc As Process

    Public Sub TrendAnalysisTimeSeries()
        ' Cleared before validation, so a failed check leaves no output from the previous run on
        ' screen.
        ResultsString = ""
        Dim outputLogFile As String

        '       Check on mandatory fields before running anything
        Dim validation As String = Validations()
        ' On a failed check, no files are written and no process starts. Setting the flag back
        ' also ends ReadFileInTime.
        If validation <> String.Empty Then
            ValidationMessage = validation

            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
            Return
        End If

        ' GetTempPath ends with a directory separator, so file names are appended to it directly.
        Dim tempPath As String = Path.GetTempPath()
        ' Saved so the working directory can be restored after Rscript runs from the temp folder.
        Dim originalPath As String = Directory.GetCurrentDirectory()
        Try

            ' The three embedded R files are written to the temp folder on every run. Because
            ' append is False, older copies are replaced.
            My.Computer.FileSystem.WriteAllBytes(tempPath & "MELRARIO_Lib.r", My.Resources.MELRARIO_Lib, False)
            My.Computer.FileSystem.WriteAllBytes(tempPath & "Trend_Lib.r", My.Resources.Trend_Lib, False)
            My.Computer.FileSystem.WriteAllBytes(tempPath & "Trend_Analysis_script.r", My.Resources.Trend_Analysis_script, False)

            '       Dump the contents into the Trend_Analysisi.Renviron file
            Using sw As New StreamWriter(tempPath & "Trend_Analysisi.Renviron", False)

                ' Each line has the form key = "value", with the value inserted as is. For
                ' example, a separator of ";" gives sep.data = ";". The file goes into the same
                ' temp folder that becomes the working directory for Rscript.
                sw.WriteLine("inputDir = """ & INPUTPATH & """")
                sw.WriteLine("outputDir = """ & OUTPUTPATH & """")

                sw.WriteLine("sep.data = """ & CSV_SEP_DATA & """")
                sw.WriteLine("coord_file = """ & COORDFILE & """")
                sw.WriteLine("shape_file = """ & SHAPEFILE & """")
                sw.WriteLine("StationName = """ & StationName & """")
                sw.WriteLine("Pattern = """ & Pattern & """")

                sw.WriteLine("Type_Method = """ & Type_Method & """")


                sw.WriteLine("Significance_Level = """ & Significance_Level & """")
                sw.WriteLine("Type_Data = """ & Type_Data & """")
                sw.WriteLine("Column_Data = """ & Column_Data & """")
                sw.WriteLine("Unit_Data = """ & Unit_Data & """")
                sw.WriteLine("Time_Interval = """ & Time_Interval & """")
                sw.WriteLine("North_South= """ & North_South & """")

            End Using

            ' The log lives in the output folder. Deleting an old log keeps the poller and the
            ' final read from showing the previous run's text.
            outputLogFile = OUTPUTPATH & "\Trend_Analysis.log"
            If File.Exists(outputLogFile) Then
                Try
                    File.Delete(outputLogFile)
                Catch ex As Exception
                    ' do nothing here . If the file colule'nt be deleted t, it will be overwritten.
                End Try
            End If

            ' Run r scrpt

            'Check for Rcript.exe
            Dim files As String() = Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", SearchOption.AllDirectories)
            Dim exitcode As Integer

            ' files holds every Rscript.exe found in any subfolder of My.Settings.RFolder.
            ' files(0) is used, and GetFiles guarantees no order when there are several matches.
            If files.Length > 0 Then

                ' The current directory is process-wide. It is restored after Rscript exits, or by
                ' the Catch below when the run fails.
                Directory.SetCurrentDirectory(tempPath)

                newProc = New Process()
                newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden

                newProc.StartInfo.FileName = files(0)
                ' The script path is quoted so that a temp folder with spaces stays one argument.
                ' --vanilla is passed to Rscript after it.
                newProc.StartInfo.Arguments = """" & tempPath & "Trend_Analysis_script.r"" --vanilla"
                newProc.Start()
                ' WaitForExit blocks this pool thread, not the UI, until R finishes or Close kills
                ' the process. A killed process gives a nonzero exit code.
                newProc.WaitForExit()
                ' The exit code is copied before Dispose releases the process object.
                exitcode = newProc.ExitCode
                newProc.Dispose()

                ' This final read after exit picks up any log lines written after the last poll.
                If File.Exists(outputLogFile) Then
                    ResultsString = File.ReadAllText(outputLogFile)

                End If
                If exitcode <> 0 Then
                    ' A nonzero exit code is appended after the log text, also when no log file
                    ' exists.
                    ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & exitcode
                End If

                ' Restored here on the success path. The Else branch never changed the working
                ' directory.
                Directory.SetCurrentDirectory(originalPath)
            Else
                ' No process runs when the search finds nothing. Only this message is shown.
                ResultsString = vbCrLf & My.Settings.RFolder & "\bin\Rscript.exenot found. Something is wrong. Please update R folder."
            End If

        Catch ex As Exception
            ' A missing R folder, a failed write or start ends the run with its message.
            Directory.SetCurrentDirectory(originalPath)
            ' The error is appended to any log text already read, so partial output stays visible
            ' above it.
            ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
        End Try

        ' Reached after success or a caught error. Setting the flag ends ReadFileInTime and lets
        ' CanTrendAnalysis allow another run.
        mIsNotCreating = True
        RaisePropertyChanged("IsCreating")
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order, and only the first failure is returned, so one message
    ''' shows at a time. An empty string means every check passed. COORDFILE, SHAPEFILE, StationName
    ''' and Pattern are not checked and may be empty. For example, "Linear Regression" with an empty
    ''' Significance_Level passes, while "Pettitt" with it empty fails.
    ''' </summary>
    Private Function Validations() As String
        Dim validation As String = String.Empty

        If INPUTPATH = "" Then
            validation = "You need to indicate a input folder."
            Return validation
        End If

        If OUTPUTPATH = "" Then
            validation = "You need to indicate a output folder."
            Return validation
        End If


        If CSV_SEP_DATA = "" Then
            validation = "You need to indicate a column separating character for the data."
            Return validation
        End If

        If Type_Method <> "Linear Regression" Then
            If Significance_Level = "" Then
                validation = "You need to indicate the significance level of the test."
                Return validation
            End If
        End If

        If Column_Data = "" Then
            validation = "You need to indicate the column containing the data."
            Return validation
        End If

        If Unit_Data = "" Then
            validation = "You need to indicate the units of the variable."
            Return validation
        End If


        ' All check pass, so return empty string
        Return validation
    End Function

    ''' ----------------------------------------------------------------------------
    ''' Open File function - Start
    ''' ----------------------------------------------------------------------------

    'Allows to read files within paths usign OpenFile Interface
    Function OpenFile_csv(defaultfile As String) As String
        ' Uses the Windows Forms dialog. On OK it returns the chosen path; on any other result,
        ' defaultfile comes back unchanged.
        Dim openDialog As New Forms.OpenFileDialog

        openDialog.AddExtension = True
        openDialog.Filter = "CSV file |*.csv|Data file |*.dat|All Files (*.*) |*.*"
        openDialog.FilterIndex = 0
        openDialog.Title = "Open Coordinates File"

        'Return  choice
        If openDialog.ShowDialog = Forms.DialogResult.OK Then
            Return openDialog.FileName
        End If

        Return defaultfile
    End Function

    ''' <summary>
    ''' Same behaviour as OpenFile_csv, but the filter lists shapefile parts and the title names a
    ''' shapefile.
    ''' </summary>
    Function OpenFile_shp(defaultfile As String) As String
        Dim openDialog As New Forms.OpenFileDialog

        openDialog.AddExtension = True
        openDialog.Filter = "Shape format |*.shp|Index format |*.shx|Attribute format |*.dbf|All Files (*.*) |*.*"
        openDialog.FilterIndex = 0
        openDialog.Title = "Open ShapeFile"

        'Return  choice
        If openDialog.ShowDialog = Forms.DialogResult.OK Then
            Return openDialog.FileName
        End If

        Return defaultfile
    End Function

    ''' <summary>
    ''' Copies the log into ResultsString once a second while a run is in progress, so the view
    ''' shows output while R is still writing.
    ''' </summary>
    Public Sub ReadFileInTime()

        Dim timeToReadFiles As DateTime = Date.Now()
        Dim outputLogFile As String

        ' The first read is due one second after the start. Each later deadline is the previous
        ' one plus one second, so with a start time t, reads happen after t+1, t+2 and t+3
        ' seconds.
        timeToReadFiles = timeToReadFiles.AddSeconds(1)
        ' The clock is checked on every pass with no pause between deadlines. The loop ends when
        ' the run sets mIsNotCreating back to True or Close sets mkillProcess.
        While mIsNotCreating = False

            If mkillProcess = True Then
                Exit While
            End If

            If Date.Compare(Date.Now, timeToReadFiles) > 0 Then
                ' The path is rebuilt from OUTPUTPATH each time, matching the file that
                ' TrendAnalysisTimeSeries deletes and reads again.
                outputLogFile = OUTPUTPATH & "\Trend_Analysis.log"
                If File.Exists(outputLogFile) Then
                    Try
                        ResultsString = File.ReadAllText(outputLogFile)
                    Catch ex As Exception
                        ' if the file is locked when trying to read it, just skip reading the file this time e
                    End Try
                End If
                timeToReadFiles = timeToReadFiles.AddSeconds(1)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Returns mIsNotCreating unchanged, so it is True while idle and False during a run.
    ''' TrendAnalysis and TrendAnalysisTimeSeries raise its change notice whenever the flag changes.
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

End Class
