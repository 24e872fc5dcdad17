' Holds the settings for a statistical analysis of time-series files and runs it as an external
' Rscript process. The page binds to the properties and commands. StatisticalAnalysis starts two
' background tasks together: StatisticalAnalysisTimeSeries runs the job, and ReadFileInTime polls
' the job's log into ResultsString once a second. mIsNotCreating is shared by both tasks. The run
' sets it back to True when it finishes, and that ends the poller's loop. Close stops a running
' process through the shared newProc field and sets mkillProcess so the poller stops as well.
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Threading.Tasks
Imports System.IO


Public Class StatisticalAnalysisViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Owner view model. It is read only in CanStatisticalAnalysis, where AreRLibraries must be
    ''' True before an analysis can start.
    ''' </summary>
    Private mR2M As TeREsAViewModel

    Private mStatisticalAnalysisCommand As ICommand
    Private mOpenInputCommand As ICommand
    Private mOpenOutputCommand As ICommand
    Private mOpenCOORDFILECommand As ICommand
    Private mOpenSHAPEFILECommand As ICommand

    Private mINPUTPATH As String = ""
    Private mOUTPUTPATH As String = ""
    Private mCSV_SEP_DATA As String = ","
    Private mCOORDFILE As String = ""
    Private mSHAPEFILE As String = ""
    Private mStationName As String = "all"
    Private mPattern As String = ""
    ''' <summary>
    ''' Choice lists for the combo boxes. The constructor fills them and picks the default selection
    ''' from each one by index.
    ''' </summary>
    Private mType_Data_Enum As List(Of String)
    Private mType_Data As String = ""
    Private mColumn_Data As String = "Precipitation"
    Private mUnit_Data As String = "mm/day"
    Private mTime_Interval_Enum As List(Of String)
    Private mTime_Interval As String = ""
    Private mNorth_South_Enum As List(Of String)
    Private mNorth_South As String = ""


    Private mValidationMessage As String = String.Empty
    ''' <summary>
    ''' Set by Close to end ReadFileInTime's loop. No shown code sets it back to False.
    ''' </summary>
    Private mkillProcess As Boolean = False

    ''' <summary>
    ''' True while no analysis is running. StatisticalAnalysis clears it before starting the tasks,
    ''' and StatisticalAnalysisTimeSeries sets it again on every exit path.
    ''' </summary>
    Private mIsNotCreating As Boolean = True

    Private mResults As String = String.Empty


    Public Sub New(ByVal r2m As TeREsAViewModel)

        mR2M = r2m

        mOpenInputCommand = New RelayCommand(Of Object)(AddressOf OpenInput, AddressOf CanOpenInput)
        mOpenOutputCommand = New RelayCommand(Of Object)(AddressOf OpenOutput, AddressOf CanOpenOutput)
        mOpenCOORDFILECommand = New RelayCommand(Of Object)(AddressOf OpenCOORDFILE, AddressOf CanOpenCOORDFILE)
        mOpenSHAPEFILECommand = New RelayCommand(Of Object)(AddressOf OpenSHAPEFILE, AddressOf CanOpenSHAPEFILE)
        mStatisticalAnalysisCommand = New RelayCommand(Of Object)(AddressOf StatisticalAnalysis, AddressOf CanStatisticalAnalysis)

        mHelpCommand = New RelayCommand(Of Object)(AddressOf HelpImageComm, AddressOf CanHelp)

        mType_Data_Enum = New List(Of String)
        mType_Data_Enum.Add("Discharge")
        mType_Data_Enum.Add("Precipitation")
        mType_Data_Enum.Add("Temperature")
        mType_Data_Enum.Add("Other")
        ' Index 1 selects "Precipitation", which matches the default Column_Data.
        mType_Data = mType_Data_Enum(1)

        mTime_Interval_Enum = New List(Of String)
        mTime_Interval_Enum.Add("Yearly")
        mTime_Interval_Enum.Add("Monthly")
        mTime_Interval_Enum.Add("Daily")
        mTime_Interval_Enum.Add("Hourly")
        ' Index 2 selects "Daily".
        mTime_Interval = mTime_Interval_Enum(2)

        mNorth_South_Enum = New List(Of String)
        mNorth_South_Enum.Add("North")
        mNorth_South_Enum.Add("South")
        ' Index 0 selects "North".
        mNorth_South = mNorth_South_Enum(0)

    End Sub

    ''' <summary>
    ''' Kills newProc, the run started by this page. It always returns True, even if killing fails.
    ''' </summary>
    Public Function Close() As Boolean

        ' The outer Try guarantees that True is returned, whatever happens inside.
        Try


            ' The kill has its own Try, so a process that has already exited or refuses to
            ' die does not skip setting mkillProcess.
            Try
                ' Before any run, newProc is Nothing, so this throws and the inner Catch swallows
                ' it. After a run ends, the Kill acts on a process that has already been disposed,
                ' and that exception is also swallowed.
                newProc.Kill()
            Catch ex As Exception

            End Try

            mkillProcess = True
        Catch ex As Exception
        End Try

        Return True


    End Function

    ' Validation Message
    Public Property ValidationMessage() As String
        Get
            Return mValidationMessage
        End Get
        Set(value As String)
            mValidationMessage = value
            RaisePropertyChanged("ValidationMessage")
        End Set
    End Property

    ' Result of statistical Analysis as sting
    Public Property ResultsString() As String
        Get
            Return mResults
        End Get
        Set(value As String)
            mResults = value
            RaisePropertyChanged("ResultsString")
        End Set
    End Property

#Region "Images"
    Private mHelpImage As System.Windows.Media.ImageSource
    Public Property HelpImage() As System.Windows.Media.ImageSource
        Get
            Return mHelpImage
        End Get
        Set(value As System.Windows.Media.ImageSource)
            mHelpImage = value
            RaisePropertyChanged("HelpImage")
        End Set
    End Property

    Private mHelpCommand As ICommand
    Private Function CanHelp(ByVal param As Object) As Boolean
        Return True
    End Function

    Public ReadOnly Property HelpCommand() As ICommand
        Get
            Return mHelpCommand
        End Get
    End Property

    ''' <summary>
    ''' param is used as the key of an application resource. The Help_SA_* properties return their
    ''' own names for this purpose. TryCast leaves HelpImage as Nothing when the resource is missing
    ''' or is not an ImageSource.
    ''' </summary>
    Private Sub HelpImageComm(ByVal param As Object)
        HelpImage = TryCast(System.Windows.Application.Current.Resources(param.ToString), System.Windows.Media.ImageSource)
    End Sub

#End Region

#Region "Page Properties"

    ''' <summary>
    ''' The setter trims trailing backslashes, so "C:\data\" is stored as "C:\data". Later code
    ''' joins paths as OUTPUTPATH &amp; "\name", and the trim keeps that to a single separator.
    ''' </summary>
    Public Property INPUTPATH() As String
        Get
            Return mINPUTPATH
        End Get
        Set(value As String)
            mINPUTPATH = value.TrimEnd("\")
            RaisePropertyChanged("INPUTPATH")
        End Set
    End Property

    Public Property OUTPUTPATH() As String
        Get
            Return mOUTPUTPATH
        End Get
        Set(value As String)
            mOUTPUTPATH = value.TrimEnd("\")
            RaisePropertyChanged("OUTPUTPATH")
        End Set
    End Property

    Public Property CSV_SEP_DATA() As String
        Get
            Return mCSV_SEP_DATA
        End Get
        Set(value As String)
            mCSV_SEP_DATA = value
            RaisePropertyChanged("CSV_SEP_DATA")
        End Set
    End Property

    Public Property COORDFILE() As String
        Get
            Return mCOORDFILE
        End Get
        Set(value As String)
            mCOORDFILE = value
            RaisePropertyChanged("COORDFILE")
        End Set
    End Property

    Public Property SHAPEFILE() As String
        Get
            Return mSHAPEFILE
        End Get
        Set(value As String)
            mSHAPEFILE = value
            RaisePropertyChanged("SHAPEFILE")
        End Set
    End Property

    Public Property StationName() As String
        Get
            Return mStationName
        End Get
        Set(value As String)
            mStationName = value
            RaisePropertyChanged("StationName")
        End Set
    End Property

    Public Property Pattern() As String
        Get
            Return mPattern
        End Get
        Set(value As String)
            mPattern = value
            RaisePropertyChanged("Pattern")
        End Set
    End Property

    Public Property Column_Data() As String
        Get
            Return mColumn_Data
        End Get
        Set(value As String)
            mColumn_Data = value
            RaisePropertyChanged("Column_Data")
        End Set
    End Property

    Public Property Unit_Data() As String
        Get
            Return mUnit_Data
        End Get
        Set(value As String)
            mUnit_Data = value
            RaisePropertyChanged("Unit_Data")
        End Set
    End Property

    ''' <summary>
    ''' Each Help_SA_* property returns its own name. The value serves as a resource key for
    ''' HelpImageComm.
    ''' </summary>
    Public ReadOnly Property Help_SA_Input() As String
        Get
            Return "Help_SA_Input"
        End Get
    End Property

    Public ReadOnly Property Help_SA_Stations() As String
        Get
            Return "Help_SA_Stations"
        End Get
    End Property

    Public ReadOnly Property Help_SA_Pattern() As String
        Get
            Return "Help_SA_Pattern"
        End Get
    End Property

    Public ReadOnly Property Help_SA_Shapefile() As String
        Get
            Return "Help_SA_Shapefile"
        End Get
    End Property

    Public ReadOnly Property Help_SA_Coordinates() As String
        Get
            Return "Help_SA_Coordinates"
        End Get
    End Property

    Public ReadOnly Property Help_SA_Create() As String
        Get
            Return "Help_SA_Create"
        End Get
    End Property

    Public ReadOnly Property Help_SA_Column() As String
        Get
            Return "Help_SA_Column"
        End Get
    End Property

    Public ReadOnly Property Help_SA_NorthSouth() As String
        Get
            Return "Help_SA_NorthSouth"
        End Get
    End Property

    Public ReadOnly Property Help_SA_Separator() As String
        Get
            Return "Help_SA_Separator"
        End Get
    End Property

    Public ReadOnly Property Help_SA_Units() As String
        Get
            Return "Help_SA_Units"
        End Get
    End Property

    Public Property Type_Data() As String
        Get
            Return mType_Data
        End Get
        Set(value As String)
            mType_Data = value
            RaisePropertyChanged("Type_Data")
        End Set
    End Property

    Public Property Type_Data_Enum() As List(Of String)
        Get
            Return mType_Data_Enum
        End Get
        Set(value As List(Of String))
            mType_Data_Enum = value
            RaisePropertyChanged("Type_Data_Enum")
        End Set
    End Property

    Public Property Time_Interval() As String
        Get
            Return mTime_Interval
        End Get
        Set(value As String)
            mTime_Interval = value
            RaisePropertyChanged("Time_Interval")
        End Set
    End Property

    Public Property Time_Interval_Enum() As List(Of String)
        Get
            Return mTime_Interval_Enum
        End Get
        Set(value As List(Of String))
            mTime_Interval_Enum = value
            RaisePropertyChanged("Time_Interval_Enum")
        End Set
    End Property

    Public Property North_South() As String
        Get
            Return mNorth_South
        End Get
        Set(value As String)
            mNorth_South = value
            RaisePropertyChanged("North_South")
        End Set
    End Property

    Public Property North_South_Enum() As List(Of String)
        Get
            Return mNorth_South_Enum
        End Get
        Set(value As List(Of String))
            mNorth_South_Enum = value
            RaisePropertyChanged("North_South_Enum")
        End Set
    End Property

#End Region

#Region "Commands"

    Public ReadOnly Property OpenInputCommand() As ICommand
        Get
            Return mOpenInputCommand
        End Get
    End Property

    Private Function CanOpenInput(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenInput(ByVal param As Object)
        ' OpenDirectory receives the current path, and its result replaces INPUTPATH. The setter
        ' then trims any trailing backslash.
        Dim importExport As New ImportExport
        INPUTPATH = importExport.OpenDirectory(INPUTPATH)
    End Sub


    Public ReadOnly Property OpenOutputCommand() As ICommand
        Get
            Return mOpenOutputCommand
        End Get
    End Property

    Private Function CanOpenOutput(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenOutput(ByVal param As Object)
        Dim importExport As New ImportExport
        OUTPUTPATH = importExport.OpenDirectory(OUTPUTPATH)
    End Sub

    Public ReadOnly Property OpenCOORDFILECommand() As ICommand
        Get
            Return mOpenCOORDFILECommand
        End Get
    End Property

    Private Function CanOpenCOORDFILE(ByVal param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The property is assigned only when the dialog returned a different name. A cancelled dialog
    ''' returns the old value, so no PropertyChanged event is raised.
    ''' </summary>
    Private Sub OpenCOORDFILE(ByVal param As Object)
        Dim coord_file As String = OpenFile_csv(COORDFILE)
        If Not COORDFILE = coord_file Then
            COORDFILE = coord_file
        End If
    End Sub

    Public ReadOnly Property OpenSHAPEFILECommand() As ICommand
        Get
            Return mOpenSHAPEFILECommand
        End Get
    End Property

    Private Function CanOpenSHAPEFILE(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenSHAPEFILE(ByVal param As Object)
        Dim shp_file As String = OpenFile_shp(SHAPEFILE)
        If Not SHAPEFILE = shp_file Then
            SHAPEFILE = shp_file
        End If
    End Sub

    Public ReadOnly Property StatisticalAnalysisCommand() As ICommand
        Get
            Return mStatisticalAnalysisCommand
        End Get
    End Property

    ''' <summary>
    ''' Enabled only when R libraries are reported available and no run is in progress, so a second
    ''' click during a run is blocked.
    ''' </summary>
    Private Function CanStatisticalAnalysis(ByVal param As Object) As Boolean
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

    Private Sub StatisticalAnalysis(ByVal param As Object)

        ValidationMessage = String.Empty

        ' The flag is cleared before either task starts. ReadFileInTime loops only while the flag
        ' is False, so starting it first would make it exit at once.
        mIsNotCreating = False
        RaisePropertyChanged("IsCreating")

        ' The two tasks run concurrently and are not awaited. This handler returns to the UI at
        ' once.
        Task.Factory.StartNew(Sub() ReadFileInTime())

        Task.Factory.StartNew(Sub() StatisticalAnalysisTimeSeries())

    End Sub

    ''' <summary>
    ''' Runs on a background task. It validates the inputs, writes the R library, the script and a
    ''' settings file to the temp folder, and runs Rscript on the script until it exits. It then
    ''' shows the log and any failure. Every path ends with mIsNotCreating set to True, which also
    ''' stops the poller.
    ''' </summary>
    Public Sub StatisticalAnalysisTimeSeries()
        ResultsString = ""

        Dim logFile As String


        ' If validation fails, the run ends here without starting R. The flag is reset so the
        ' command can be used again.
        Dim ValidationString As String = Validations()
        If Not ValidationString = String.Empty Then
            ValidationMessage = ValidationString
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
            Exit Sub
        End If

        ' GetTempPath ends with a separator, so the file names below can be appended directly. The
        ' current directory is saved so it can be restored after the run.
        Dim tempPath As String = System.IO.Path.GetTempPath()
        Dim CurrentDirectory As String = System.IO.Directory.GetCurrentDirectory()
        Try
            Dim lib_MELRARIO_file As String = tempPath & "MELRARIO_Lib.r"
            Dim code_file As String = tempPath & "Statistical_Analysis_script.r"
            Dim renviron_file As String = tempPath & "Statistical_Analysisi.Renviron"


            ' The embedded resources are written to the temp folder on every run and overwrite any
            ' earlier copies.
            My.Computer.FileSystem.WriteAllBytes(lib_MELRARIO_file, My.Resources.MELRARIO_Lib, False)


            My.Computer.FileSystem.WriteAllBytes(code_file, My.Resources.Statistical_Analysis_script, False)

            ' Each setting is written as name = "value" on its own line. The values are inserted
            ' exactly as entered, between double quotes.
            Using sw As StreamWriter = New StreamWriter(renviron_file, False)
                sw.WriteLine("inputDir = """ & INPUTPATH & """")
                sw.WriteLine("outputDir = """ & OUTPUTPATH & """")
                sw.WriteLine("sep.data = """ & CSV_SEP_DATA & """")
                sw.WriteLine("coord_file = """ & COORDFILE & """")
                sw.WriteLine("shape_file = """ & SHAPEFILE & """")
                sw.WriteLine("StationName = """ & StationName & """")
                sw.WriteLine("Pattern = """ & Pattern & """")
                sw.WriteLine("Type_Data = """ & Type_Data & """")
                sw.WriteLine("Column_Data = """ & Column_Data & """")
                sw.WriteLine("Unit_Data = """ & Unit_Data & """")
                sw.WriteLine("Time_Interval = """ & Time_Interval & """")
                sw.WriteLine("North_South= """ & North_South & """")
            End Using

            logFile = OUTPUTPATH & "\Statistical_Analysis.log"

            ' The previous run's log is removed first, so the poller cannot show stale text. A
            ' failed delete is ignored, and the old log may then be shown until R overwrites it.
            If System.IO.File.Exists(logFile) Then
                Try
                    System.IO.File.Delete(logFile)
                Catch ex As Exception

                End Try
            End If


            ' Searches the whole tree under the configured R folder and uses the first Rscript.exe
            ' found. A missing folder throws, and the Catch below reports it.
            Dim listOfRfiles() As String = Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", SearchOption.AllDirectories)
            If listOfRfiles.Length > 0 Then

                ' The current directory is process-wide. It is changed here so that the child
                ' process starts in the temp folder, and it is restored after the run and in the
                ' Catch.
                System.IO.Directory.SetCurrentDirectory(tempPath)

                newProc = New System.Diagnostics.Process

                newProc.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
                newProc.StartInfo.FileName = listOfRfiles(0)
                ' The quoted full path survives spaces in the temp path. --vanilla is passed to
                ' Rscript after the script path.
                newProc.StartInfo.Arguments = """" & tempPath & "Statistical_Analysis_script.r"" --vanilla"

                newProc.Start()
                ' Blocks this background task until R exits. Close can end the wait by killing the
                ' process.
                newProc.WaitForExit()
                ' The exit code is read before Dispose, because it is not available afterwards.
                Dim ExitCode As Integer = newProc.ExitCode
                newProc.Dispose()

                ' The log is read once more after exit, so the final text replaces whatever the poller
                ' last showed. The exit code is appended also when no log exists.
                If System.IO.File.Exists(logFile) Then
                    ResultsString = System.IO.File.ReadAllText(logFile)
                End If
                If ExitCode <> 0 Then
                    ResultsString = ResultsString + "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & ExitCode

                End If

                System.IO.Directory.SetCurrentDirectory(CurrentDirectory)

            Else
                ResultsString = vbCrLf & My.Settings.RFolder & "\bin\Rscript.exe" & " not found. Something is wrong. Please update " & "R folder."
            End If

        Catch ex As Exception
            ' A missing R folder, a failed write or start ends the run with its message.
            System.IO.Directory.SetCurrentDirectory(CurrentDirectory)
            ' Any text already shown is kept, and the exception message is appended to it.
            ResultsString = ResultsString + "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
        End Try

        mIsNotCreating = True
        RaisePropertyChanged("IsCreating")

    End Sub

    'Return the string with the errors in the inputs. If no erros zero length string
    Private Function Validations() As String

        ' Checks run in a fixed order, and only the first failing check's message is returned. For
        ' example, with both folders empty, only the input-folder message is shown. An empty
        ' string means every check passed.
        Dim message As String = String.Empty

        ' The folder paths start empty, so a new page fails here until a folder is chosen. The
        ' separator, column and unit fields start filled and pass unless they are cleared.
        If INPUTPATH = "" Then
            message = "You need to indicate a input folder."
            Return message
        End If

        If OUTPUTPATH = "" Then
            message = "You need to indicate a output folder."
            Return message
        End If

        If CSV_SEP_DATA = "" Then
            message = "You need to indicate a column separating character for the data."
            Return message
        End If

        If Column_Data = "" Then
            message = "You need to indicate the column containing the data."
            Return message
        End If

        If Unit_Data = "" Then
            message = "You need to indicate the units of the variable."
            Return message
        End If

        Return message

    End Function

    ' Opens dialog and returns a file name with csv extension

    Public Function OpenFile_csv(ByVal defaultfile As String) As String

        ' If the dialog is cancelled, the caller's default file name is returned unchanged.
        Dim defaultFN As String = defaultfile

        Dim oDialog As New System.Windows.Forms.OpenFileDialog
        oDialog.AddExtension = True
        ' The filter alternates description and pattern, giving three entries: csv, dat and all
        ' files.
        oDialog.Filter = "CSV file |*.csv|Data file |*.dat|All Files (*.*) |*.*"
        oDialog.FilterIndex = 0
        oDialog.Title = "Open Coordinates File"


        If oDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            defaultFN = oDialog.FileName
        End If
        Return (defaultFN)

    End Function

    ' Opens dialog and returns a shapefile name

    Public Function OpenFile_shp(ByVal defaultfile As String) As String

        ' As in OpenFile_csv, cancelling the dialog returns the name passed in.
        Dim defaultFN As String = defaultfile

        Dim oDialog As New System.Windows.Forms.OpenFileDialog
        oDialog.AddExtension = True
        ' Offers the .shp, .shx and .dbf parts of a shapefile, plus an all-files entry.
        oDialog.Filter = "Shape format |*.shp|Index format |*.shx|Attribute format |*.dbf|All Files (*.*) |*.*"
        oDialog.FilterIndex = 0
        oDialog.Title = "Open ShapeFile"

        If oDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            defaultFN = oDialog.FileName
        End If

        Return (defaultFN)

    End Function

    ''' <summary>
    ''' Shared between the run task, which creates, starts and disposes it, and Close, which kills
    ''' it from another thread.
    ''' </summary>
    Private newProc As Process

    ''' <summary>
    ''' Polls the run's log while a run is in progress and copies it into ResultsString. It stops
    ''' when mIsNotCreating becomes True or Close sets mkillProcess.
    ''' </summary>
    Public Sub ReadFileInTime()
        Dim logFile As String
        ' The first read happens one second after start.
        Dim NextTime As DateTime = DateTime.Now
        NextTime = NextTime.AddSeconds(1.0)

        ' The loop spins without sleeping and checks the clock on each pass. It occupies a thread
        ' until the run ends.
        While Not mIsNotCreating
            If mkillProcess Then Exit While

            If Date.Now > NextTime Then
                ' The log name differs in case from the one the run deletes. On Windows file names
                ' are case-insensitive, so both refer to the same file.
                logFile = OUTPUTPATH _
                                             + "\statistical_analysis.log"

                If System.IO.File.Exists(logFile) Then
                    Try
                        ' The read can fail while R is writing the file. The failure is ignored,
                        ' and the next tick tries again.
                        ResultsString = System.IO.File.ReadAllText(logFile)

                    Catch ex As Exception

                    End Try
                End If

                ' Each deadline is one second after the previous deadline, not after the current
                ' time. For example, ticks at t0 plus 1, 2, 3 seconds, and so on, so a slow read
                ' makes the next tick come due at once.
                NextTime = NextTime.AddSeconds(1.0)
            End If

        End While

    End Sub

    ''' <summary>
    ''' Returns mIsNotCreating as is. It is True when no run is in progress and False during a run.
    ''' </summary>
    Public ReadOnly Property IsCreating() As Boolean
        Get
            If mIsNotCreating Then Return True
            Return False
        End Get
    End Property

#End Region

End Class
