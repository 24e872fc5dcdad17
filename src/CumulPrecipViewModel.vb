' Collects the settings for a cumulative precipitation run from bound properties, writes them with
' two embedded R scripts into the temp folder, and runs Rscript.exe on them in a hidden process.
' The CumulPrecip command clears mIsNotCreating and then starts two tasks. CreateCumulPrecip
' validates, writes the files, runs the script and copies its log into ResultsString.
' ReadFileInTime polls the same log while mIsNotCreating stays False. The tasks share
' mIsNotCreating, mkillProcess and ResultsString. CreateCumulPrecip sets mIsNotCreating back to
' True when it finishes, and Close kills newProc and sets mkillProcess.
Imports System.IO
Imports System.Windows.Input
Imports System.Threading.Tasks
Imports System.Threading
Imports System.Windows.Forms
Imports System.Windows.Media


Public Class CumulPrecipViewModel : Inherits ViewModelBase

#Region "Commands"
    Private mOpenINPUTFOLDERCommand As ICommand
    Private mOpenOUTPUTPATHCommand As ICommand
    Private mCumulPrecipCommand As ICommand
#End Region

#Region "Fields"
    Private mINPUTFOLDERNAME As String = ""
    Private mOUTPUTPATH As String = ""
    ''' <summary>
    ''' The default "all" is written unchanged as the StationName setting when the user does not
    ''' change it.
    ''' </summary>
    Private mStationName As String = "all"
    Private mPattern As String = ""
    ''' <summary>
    ''' Filled in the constructor with four interval names, in the order Yearly, Monthly, Daily,
    ''' Hourly, so that the constructor can pick the default by index.
    ''' </summary>
    Private mTime_Interval_Enum As List(Of String)
    Private mTime_Interval As String = ""
    Private mColumn_Data As String = "Precipitation"
    Private mUnit_Data As String = "mm/day"
    Private mCSV_SEP_DATA As String = ","
    Private mDATESTART As String = ""
    Private mDATEEND As String = ""
    Private mValidationMessage As String = String.Empty
    ''' <summary>
    ''' True while no run is in progress. CumulPrecip sets it to False and CreateCumulPrecip sets it
    ''' back to True. It gates CanCumulPrecip and keeps the ReadFileInTime loop running.
    ''' </summary>
    Private mIsNotCreating As Boolean = True
    Private mIsNotLoadingParam As Boolean = True
    Private mResults As String = String.Empty
    ''' <summary>
    ''' Set only by Close, apart from the constructor. ReadFileInTime checks it on every pass and
    ''' leaves its loop once it is True.
    ''' </summary>
    Private mkillProcess As Boolean = False

#End Region

#Region "Properties"

    Private mR2M As TeREsAViewModel

#End Region


    Public Sub New(r2m As TeREsAViewModel)
        mR2M = r2m
        ' RelayCommand ties CanExecuteChanged to CommandManager.RequerySuggested, so the button's
        ' enabled state follows CanCumulPrecip whenever WPF re-queries commands.
        mCumulPrecipCommand = New RelayCommand(Of Object)(AddressOf CumulPrecip, AddressOf CanCumulPrecip)

        mOpenOUTPUTPATHCommand = New RelayCommand(Of Object)(AddressOf OpenOUTPUTPATH, AddressOf CanOpenOUTPUTPATH)
        mOpenINPUTFOLDERCommand = New RelayCommand(Of Object)(AddressOf OpenINPUTFOLDER, AddressOf CanOpenINPUTFOLDER)

        mTime_Interval_Enum = New List(Of String)
        mTime_Interval_Enum.Add("Yearly")
        mTime_Interval_Enum.Add("Monthly")
        mTime_Interval_Enum.Add("Daily")
        mTime_Interval_Enum.Add("Hourly")

        ' Index 2 of the list filled above is "Daily", so a new view model sends Time_Interval =
        ' "Daily" unless the user picks another interval.
        mTime_Interval = mTime_Interval_Enum(2)

        mHelpCommand = New RelayCommand(Of Object)(AddressOf HelpImageComm, AddressOf CanHelp)
        mkillProcess = False
        ResultsString = String.Empty
    End Sub

    ''' <summary>
    ''' This kills newProc, the run started here. A failure is ignored and the function always
    ''' returns True. mkillProcess also ends the ReadFileInTime loop.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            Try
                ' If Kill throws, for example because no run has started and newProc is still
                ' Nothing, the inner Catch swallows it, so mkillProcess is still set.
                newProc.Kill()
            Catch ex As Exception
            End Try
            mkillProcess = True
        Catch ex As Exception
        End Try
        Return True
    End Function

    Public Property INPUTFOLDERNAME() As String
        Get
            Return mINPUTFOLDERNAME
        End Get
        Set(ByVal value As String)
            ' Trailing backslashes are removed before the value is stored, for example "C:\data\"
            ' becomes "C:\data". The folder is written into the R settings file as entered, with
            ' no separator appended.
            mINPUTFOLDERNAME = value.TrimEnd("\")
            RaisePropertyChanged("INPUTFOLDERNAME")
        End Set
    End Property

    Public Property OUTPUTPATH() As String
        Get
            Return mOUTPUTPATH
        End Get
        Set(ByVal value As String)
            mOUTPUTPATH = value
            RaisePropertyChanged("OUTPUTPATH")
        End Set
    End Property

    Public Property StationName() As String
        Get
            Return mStationName
        End Get
        Set(ByVal value As String)
            mStationName = value
            RaisePropertyChanged("StationName")
        End Set
    End Property


    Public Property Pattern() As String
        Get
            Return mPattern
        End Get
        Set(ByVal value As String)
            mPattern = value
            RaisePropertyChanged("Pattern")
        End Set
    End Property

    Public Property Column_Data() As String
        Get
            Return mColumn_Data
        End Get
        Set(ByVal value As String)
            mColumn_Data = value
            RaisePropertyChanged("Column_Data")
        End Set
    End Property

    Public Property Unit_Data() As String
        Get
            Return mUnit_Data
        End Get
        Set(ByVal value As String)
            mUnit_Data = value
            RaisePropertyChanged("Unit_Data")
        End Set
    End Property

    Public Property CSV_SEP_DATA() As String
        Get
            Return mCSV_SEP_DATA
        End Get
        Set(ByVal value As String)
            mCSV_SEP_DATA = value
            RaisePropertyChanged("CSV_SEP_DATA")
        End Set
    End Property

    Public Property Time_Interval() As String
        Get
            Return mTime_Interval
        End Get
        Set(ByVal value As String)
            mTime_Interval = value
            RaisePropertyChanged("Time_Interval")
        End Set
    End Property

    Public Property Time_Interval_Enum() As List(Of String)
        Get
            Return mTime_Interval_Enum
        End Get
        Set(ByVal value As List(Of String))
            mTime_Interval_Enum = value
            RaisePropertyChanged("Time_Interval_Enum")
        End Set
    End Property

    ''' <summary>
    ''' Each Help_ property returns its own name as a constant string, in the form of key that
    ''' HelpImageComm looks up in the application resources.
    ''' </summary>
    Public ReadOnly Property Help_PC_Input As String
        Get
            Return "Help_PC_Input"
        End Get
    End Property
    Public ReadOnly Property Help_PC_Output As String
        Get
            Return "Help_PC_Output"
        End Get
    End Property
    Public ReadOnly Property Help_SA_Stations As String
        Get
            Return "Help_SA_Stations"
        End Get
    End Property
    Public ReadOnly Property Help_TA_Pattern As String
        Get
            Return "Help_TA_Pattern"
        End Get
    End Property

    Public ReadOnly Property Help_PC_DateStart As String
        Get
            Return "Help_PC_DateStart"
        End Get
    End Property
    Public ReadOnly Property Help_PC_DateEnd As String
        Get
            Return "Help_PC_DateEnd"
        End Get
    End Property
    Public ReadOnly Property Help_PC_Create As String
        Get
            Return "Help_PC_Create"
        End Get
    End Property
    Public ReadOnly Property Help_TA_Column As String
        Get
            Return "Help_TA_Column"
        End Get
    End Property
    Public ReadOnly Property Help_TA_Separator As String
        Get
            Return "Help_TA_Separator"
        End Get
    End Property
    Public ReadOnly Property Help_TA_Units As String
        Get
            Return "Help_TA_Units"
        End Get
    End Property


    ''' <summary>
    ''' Stored and written to the R settings file as typed. No date format is checked in this class.
    ''' </summary>
    Public Property DATESTART() As String
        Get
            Return mDATESTART
        End Get
        Set(ByVal value As String)
            mDATESTART = value
            RaisePropertyChanged("DATESTART")
        End Set
    End Property

    Public Property DATEEND() As String
        Get
            Return mDATEEND
        End Get
        Set(ByVal value As String)
            mDATEEND = value
            RaisePropertyChanged("DATEEND")
        End Set
    End Property

    Public Property ValidationMessage As String
        Get
            Return mValidationMessage
        End Get

        Set(value As String)
            mValidationMessage = value
            RaisePropertyChanged("ValidationMessage")
        End Set
    End Property


    Public Property ResultsString As String
        Get
            Return mResults
        End Get

        Set(value As String)
            mResults = value
            RaisePropertyChanged("ResultsString")
        End Set
    End Property
    ''' <summary>
    ''' Returns mIsNotCreating's value, so True means that no run is in progress.
    ''' </summary>
    Public ReadOnly Property IsCreating As Boolean
        Get
            If mIsNotCreating = True Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    Private mHelpImage As ImageSource
    Public Property HelpImage As ImageSource
        Get
            Return mHelpImage
        End Get
        Set(ByVal value As ImageSource)
            mHelpImage = value
            RaisePropertyChanged("HelpImage")
        End Set
    End Property


    Public ReadOnly Property CumulPrecipCommand() As ICommand
        Get
            Return mCumulPrecipCommand
        End Get
    End Property
    ''' <summary>
    ''' The command is enabled only when mR2M reports its R libraries as available and no run is in
    ''' progress.
    ''' </summary>
    Private Function CanCumulPrecip(ByVal param As Object) As Boolean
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
    Private Sub CumulPrecip(ByVal param As Object)
        ValidationMessage = String.Empty
        ' The flag must be False before either task starts. Otherwise ReadFileInTime would see
        ' mIsNotCreating = True and leave its loop at once.
        mIsNotCreating = False
        RaisePropertyChanged("IsCreating")
        ' Both methods run on pool threads, so CreateCumulPrecip sets the bound properties away
        ' from the UI thread.
        Task.Factory.StartNew(AddressOf ReadFileInTime)
        Task.Factory.StartNew(AddressOf CreateCumulPrecip)
    End Sub

    Public ReadOnly Property OpenOUTPUTPATHCommand() As ICommand
        Get
            Return mOpenOUTPUTPATHCommand
        End Get
    End Property
    Private Function CanOpenOUTPUTPATH(ByVal param As Object) As Boolean
        Return True
    End Function
    Private Sub OpenOUTPUTPATH(ByVal param As Object)
        Dim importExport As ImportExport = New ImportExport
        ' The current path is handed to OpenDirectory, and whatever it returns replaces
        ' OUTPUTPATH.
        OUTPUTPATH = importExport.OpenDirectory(OUTPUTPATH)
    End Sub

    Public ReadOnly Property OpenINPUTFOLDERCommand() As ICommand
        Get
            Return mOpenINPUTFOLDERCommand
        End Get
    End Property
    Private Function CanOpenINPUTFOLDER(ByVal param As Object) As Boolean
        Return True
    End Function
    Private Sub OpenINPUTFOLDER(ByVal param As Object)
        Dim importExport As ImportExport = New ImportExport
        INPUTFOLDERNAME = importExport.OpenDirectory(INPUTFOLDERNAME)
    End Sub

    Private Function CanHelp(ByVal param As Object) As Boolean
        Return True
    End Function
    Private mHelpCommand As ICommand
    Public ReadOnly Property HelpCommand() As ICommand
        Get
            Return mHelpCommand
        End Get
    End Property
    Private Sub HelpImageComm(ByVal param As Object)
        ' The command parameter is used as a resource key. HelpImage becomes Nothing when the
        ' resource found is not an ImageSource.
        HelpImage = TryCast(System.Windows.Application.Current.Resources(param.ToString()), ImageSource)
    End Sub




    ''' <summary>
    ''' Shared with Close, which kills this process while CreateCumulPrecip waits on it.
    ''' </summary>
    Dim newProc As Process
    Public Sub CreateCumulPrecip()
        ResultsString = ""
        Dim Msg As String = Validations()
        Dim logFile As String
        ' A validation failure shows its message and sets the flag back to True before leaving.
        ' This re-enables the command and stops the poller.
        If Msg <> String.Empty Then
            ValidationMessage = Msg
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
            Exit Sub
        End If
        Dim R_Files_path As String
        ' GetTempPath returns a path that ends with a separator, so file names are appended
        ' directly.
        R_Files_path = Path.GetTempPath()
        ' The original working directory is saved here so that both the normal path and the Catch
        ' can restore it after the run.
        Dim dir As String = System.IO.Directory.GetCurrentDirectory()
        Try
            ' With append set to False, each run overwrites both script files with the embedded
            ' resource bytes.
            My.Computer.FileSystem.WriteAllBytes(R_Files_path & "MELRARIO_Lib.r", My.Resources.MELRARIO_Lib, False)
            My.Computer.FileSystem.WriteAllBytes(R_Files_path & "CumulPrecip_script.r", My.Resources.CumulPrecip_script, False)
            ' Each setting is written as name = "value". For example, an OUTPUTPATH of D:\out
            ' gives log_file = "D:\out\Cumul_Precip.log".
            Using outfile As New StreamWriter(R_Files_path & "Cumul_Precipi.Renviron", False)
                outfile.WriteLine("log_file = """ & OUTPUTPATH & "\Cumul_Precip.log""")
                outfile.WriteLine("inputDir = """ & INPUTFOLDERNAME & """")
                outfile.WriteLine("outputDir = """ & OUTPUTPATH & """")
                outfile.WriteLine("StationName = """ & StationName & """")
                outfile.WriteLine("Pattern = """ & Pattern & """")
                outfile.WriteLine("Date_Start = """ & DATESTART & """")
                outfile.WriteLine("Date_End = """ & DATEEND & """")
                outfile.WriteLine("sep.data = """ & CSV_SEP_DATA & """")
                outfile.WriteLine("Column_Data = """ & Column_Data & """")
                outfile.WriteLine("Unit_Data = """ & Unit_Data & """")
                outfile.WriteLine("Time_Interval = """ & Time_Interval & """")
            End Using
            ' This is the same path written as log_file above and polled by ReadFileInTime.
            logFile = OUTPUTPATH & "\Cumul_Precip.log"
            ' The previous run's log is removed so that neither the poller nor the final read
            ' shows stale text. A failed delete is ignored.
            If File.Exists(logFile) Then
                Try
                    File.Delete(logFile)
                Catch ex As Exception
                End Try
            End If
            Dim files() As String

            ' GetFiles throws if RFolder does not exist, and the Catch below shows the error. The
            ' program started is the first match of this recursive search.
            files = Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", SearchOption.AllDirectories)
            If files.Length > 0 Then
                System.IO.Directory.SetCurrentDirectory(R_Files_path)
                newProc = New Process
                newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                newProc.StartInfo.FileName = files(0)
                ' The script path is quoted so that a temp path with spaces stays one argument,
                ' for example "C:\Temp\CumulPrecip_script.R" --vanilla.
                newProc.StartInfo.Arguments = """" & R_Files_path & "CumulPrecip_script.R""  --vanilla"
                newProc.Start()
                ' Blocks this task until the script ends or Close kills it.
                newProc.WaitForExit()
                ' The exit code is read before Dispose, because the process object is released
                ' right after.
                Dim ExitCode = newProc.ExitCode
                newProc.Dispose()
                If File.Exists(logFile) Then
                    ' The final full read replaces whatever text the poller showed last.
                    ResultsString = File.ReadAllText(logFile)
                End If

                ' A nonzero exit code is appended also when no log was found.
                If ExitCode <> 0 Then
                    ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & ExitCode
                End If

                System.IO.Directory.SetCurrentDirectory(dir)
            Else
                ResultsString = ControlChars.NewLine & My.Settings.RFolder + "\bin\Rscript.exe not found. Something is wrong. Please update R folder."
            End If
        Catch ex As Exception
            ' A missing R folder, a failed write or start ends the run with its message.
            System.IO.Directory.SetCurrentDirectory(dir)
            ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
        End Try
        ' Reached both after a finished run and after the Catch. It re-enables the command and
        ' ends the ReadFileInTime loop.
        mIsNotCreating = True
        RaisePropertyChanged("IsCreating")
    End Sub
    ''' <summary>
    ''' Checks the fields in order and returns the first failing message. An empty result means the
    ''' run may go ahead. Only emptiness is tested, not whether the folders exist.
    ''' </summary>
    Private Function Validations() As String
        Dim Msg As String = String.Empty
        If INPUTFOLDERNAME = "" Then
            Msg = "Input folder not correct."
            Return Msg
        End If
        If OUTPUTPATH = "" Then
            Msg = "You need to indicate a output folder."
            Return Msg
        End If
        If Column_Data = "" Then
            Msg = "You need to indicate the column containing the data."
            Return Msg
        End If
        Return Msg
    End Function

    ''' <summary>
    ''' This polls Cumul_Precip.log about once per second while a run is in progress, stopping when it ends or
    ''' Close is called. Read errors are ignored, since the log may be locked while it is written.
    ''' </summary>
    Public Sub ReadFileInTime()
        ' The first read is scheduled one second after the loop starts.
        Dim nextRead As DateTime = DateTime.Now
        nextRead = nextRead.AddSeconds(1)
        Dim logFile As String

        ' The condition is re-read on each pass, so the loop ends as soon as CreateCumulPrecip
        ' sets the flag to True.
        While mIsNotCreating = False
            If mkillProcess = True Then
                Exit While
            End If
            If DateTime.Now > nextRead Then
                logFile = OUTPUTPATH & "\Cumul_Precip.log"
                If File.Exists(logFile) Then
                    Try
                        ResultsString = File.ReadAllText(logFile)
                    Catch ex As Exception

                    End Try

                End If
                ' The schedule moves forward from the previous due time, not from now. For
                ' example, a read done at 10.3 s against a due time of 10.0 s sets the next due
                ' time to 11.0 s.
                nextRead = nextRead.AddSeconds(1)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Shows a modal open-file dialog. It returns the chosen file name on OK, and on any other
    ''' result it returns defaultfile unchanged.
    ''' </summary>
    Public Function OpenFile_csv(defaultfile As String) As String

        Dim FileDialog As OpenFileDialog = New OpenFileDialog()
        FileDialog.AddExtension = True
        FileDialog.Filter = "CSV file |*.csv|All Files (*.*)|*.*"
        FileDialog.FilterIndex = 0
        FileDialog.Title = "RS GIS - Open File"


        If FileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            Return FileDialog.FileName
        Else
            Return defaultfile
        End If

    End Function
End Class
