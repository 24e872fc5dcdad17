' Runs a frequency analysis of time-series data through an external R script. The user picks input
' and output folders, a separator, distributions, return periods and data descriptors, and the run
' command passes them on to Rscript. FrequencyAnalysis clears the idle flag and starts two
' background tasks: one runs the script and one polls its log file into ResultsString about once a
' second. The runner validates the settings, writes the embedded R files and a Renviron settings
' file into the temp folder, runs the first Rscript.exe found under the configured R folder, and
' waits for it to exit. mIsNotCreating is shared by both tasks and by the command guard, and the
' end of the run sets it back to True, which also stops the poller; Close kills the process and
' sets a separate flag that stops the poller as well.
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Threading.Thread
Imports System.Data.OleDb
Imports System.IO
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Windows
Imports System.Windows.Threading
Imports System.Threading.Tasks


Public Class FrequencyAnalysisViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Parent view model; only its AreRLibraries flag is read here, where it gates the run command.
    ''' </summary>
    Dim mR2M As TeREsAViewModel

#Region "READ PROPERTIES FROM VIEWS"
    ''' <summary>
    ''' Wires the three commands and the help command to their handlers, then fills both choice
    ''' lists and picks their defaults by index, so the order of the Add calls matters.
    ''' </summary>
    Public Sub New(r2m As TeREsAViewModel)
        mR2M = r2m

        mOpenInputCommand = New RelayCommand(Of Object)(AddressOf OpenInput, AddressOf CanOpenInput)
        mOpenOutputCommand = New RelayCommand(Of Object)(AddressOf OpenOutput, AddressOf CanOpenOutput)
        mFrequencyAnalysisCommand = New RelayCommand(Of Object)(AddressOf FrequencyAnalysis,
                                                       AddressOf CanFrequencyAnalysis)

        '' initiate help properties
        mHelpCommand = New RelayCommand(Of Object)(AddressOf HelpImageComm, AddressOf CanHelp)

        '' initiate CreateDatabases properties
        mType_Data_Enum = New List(Of String)
        mType_Data_Enum.Add("Discharge")
        mType_Data_Enum.Add("Precipitation")
        mType_Data_Enum.Add("Temperature")
        mType_Data_Enum.Add("Other")
        ' Index 1 selects "Precipitation", which matches the Column_Data, Display_Data and
        ' Unit_Data field defaults.
        mType_Data = mType_Data_Enum(1)


        mTime_Interval_Enum = New List(Of String)
        mTime_Interval_Enum.Add("Yearly")
        mTime_Interval_Enum.Add("Monthly")
        mTime_Interval_Enum.Add("Daily")
        mTime_Interval_Enum.Add("Hourly")

        ' Index 2 selects "Daily"; reordering the Add calls above changes this default.
        mTime_Interval = mTime_Interval_Enum(2)
    End Sub

    ''' <summary>
    ''' Ends newProc, the run started here. Setting mkillProcess stops the polling loop. Errors are
    ''' swallowed and True is always returned, so closing is never blocked.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            Try
                ' newProc is Nothing until a run has started, so Kill can throw; the inner Catch
                ' absorbs that and the flag below is still set.
                newProc.Kill()
            Catch ex As Exception

            End Try
            mkillProcess = True
        Catch ex As Exception

        End Try
        Return True
    End Function

    '' ******************** Validations and messages
    Private mValidationMessage As String = String.Empty
    ''' <summary>
    ''' Set only by Close; ReadFileInTime checks it on each pass and leaves its loop once it is
    ''' True.
    ''' </summary>
    Private mkillProcess As Boolean = False
    ''' <summary>
    ''' True while idle. FrequencyAnalysis clears it before starting its tasks, and
    ''' FrequencyAnalysisTimeSeries sets it back on its return paths. It gates the run command and
    ''' keeps the polling loop alive while False.
    ''' </summary>
    Private mIsNotCreating As Boolean = True
    ''' <summary>
    ''' Holds the log text read from the R run, plus any error notice appended after it.
    ''' </summary>
    Private mResults As String = String.Empty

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
    ''' Written by both background tasks, the poller and the runner; the runner's final write comes
    ''' after the process exits, so it holds the last text.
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

    '' ******************** Help
    Private mHelpImage As ImageSource
    Public Property HelpImage As ImageSource
        Get
            Return mHelpImage
        End Get
        Set(value As ImageSource)
            mHelpImage = value
            RaisePropertyChanged("HelpImage")
        End Set
    End Property

    '' Variables 
    Private mINPUTPATH As String = ""
    Private mOUTPUTPATH As String = ""
    Private mCSV_SEP_DATA As String = ","
    Private mStationName As String = "all"
    Private mAddReturnPeriod As String = ""
    Private mPattern As String = ""

    Public Property INPUTPATH As String
        Get
            Return mINPUTPATH
        End Get
        Set(value As String)
            ' Trailing backslashes are trimmed because paths are later joined with "\": "C:\data\"
            ' is stored as "C:\data", so the log path becomes "C:\data\Frequency_Analysis.log" and
            ' not a doubled separator.
            mINPUTPATH = value.TrimEnd("\"c)
            RaisePropertyChanged("INPUTPATH")
        End Set
    End Property
    Public Property OUTPUTPATH As String
        Get
            Return mOUTPUTPATH
        End Get
        Set(value As String)
            mOUTPUTPATH = value.TrimEnd("\"c)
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
    Public Property StationName As String
        Get
            Return mStationName
        End Get
        Set(value As String)
            mStationName = value
            RaisePropertyChanged("StationName")
        End Set
    End Property
    Public Property AddReturnPeriod As String
        Get
            Return mAddReturnPeriod
        End Get
        Set(value As String)
            mAddReturnPeriod = value
            RaisePropertyChanged("AddReturnPeriod")
        End Set
    End Property
    Public Property Pattern As String
        Get
            Return mPattern
        End Get
        Set(value As String)
            mPattern = value
            RaisePropertyChanged("Pattern")
        End Set
    End Property

    ''' <summary>
    ''' Choices offered for Type_Data; Type_Data's setter doesn't check its value against this list.
    ''' </summary>
    Private mType_Data_Enum As List(Of String)
    Public Property Type_Data_Enum As List(Of String)
        Get
            Return mType_Data_Enum
        End Get
        Set(value As List(Of String))
            mType_Data_Enum = value
            RaisePropertyChanged("Type_Data_Enum")
        End Set
    End Property
    Private mType_Data As String = ""
    Public Property Type_Data As String
        Get
            Return mType_Data
        End Get
        Set(value As String)
            mType_Data = value
            RaisePropertyChanged("Type_Data")
        End Set
    End Property

    ''' <summary>
    ''' Defaults describe precipitation data; Type_Data's setter does not update these three when
    ''' the type changes.
    ''' </summary>
    Private mColumn_Data As String = "Precipitation"
    Private mDisplay_Data As String = "P"
    Private mUnit_Data As String = "mm/day"

    Public Property Column_Data As String
        Get
            Return mColumn_Data
        End Get
        Set(value As String)
            mColumn_Data = value
            RaisePropertyChanged("Column_Data")
        End Set
    End Property
    Public Property Display_Data As String
        Get
            Return mDisplay_Data
        End Get
        Set(value As String)
            mDisplay_Data = value
            RaisePropertyChanged("Display_Data")
        End Set
    End Property
    Public Property Unit_Data As String
        Get
            Return mUnit_Data
        End Get
        Set(value As String)
            mUnit_Data = value
            RaisePropertyChanged("Unit_Data")
        End Set
    End Property

    Private mTime_Interval_Enum As List(Of String)
    Public Property Time_Interval_Enum As List(Of String)
        Get
            Return mTime_Interval_Enum
        End Get
        Set(value As List(Of String))
            mTime_Interval_Enum = value
            RaisePropertyChanged("Time_Interval_Enum")
        End Set
    End Property
    Private mTime_Interval As String = ""
    Public Property Time_Interval As String
        Get
            Return mTime_Interval
        End Get
        Set(value As String)
            mTime_Interval = value
            RaisePropertyChanged("Time_Interval")
        End Set
    End Property

    ''' ******* RETURN PERIODS ******** 
    Private mRP_5 As Boolean = True
    ''' <summary>
    ''' All eight start ticked; each fills one fixed slot of the ReturnPeriod vector written to the
    ''' Renviron file.
    ''' </summary>
    Private mRP_10 As Boolean = True
    Private mRP_25 As Boolean = True
    Private mRP_50 As Boolean = True
    Private mRP_100 As Boolean = True
    Private mRP_200 As Boolean = True
    Private mRP_500 As Boolean = True
    Private mRP_1000 As Boolean = True

    Public Property RP_5 As Boolean
        Get
            Return mRP_5
        End Get
        Set(value As Boolean)
            mRP_5 = value
            RaisePropertyChanged("RP_5")
        End Set
    End Property
    Public Property RP_10 As Boolean
        Get
            Return mRP_10
        End Get
        Set(value As Boolean)
            mRP_10 = value
            RaisePropertyChanged("RP_10")
        End Set
    End Property
    Public Property RP_25 As Boolean
        Get
            Return mRP_25
        End Get
        Set(value As Boolean)
            mRP_25 = value
            RaisePropertyChanged("RP_25")
        End Set
    End Property
    Public Property RP_50 As Boolean
        Get
            Return mRP_50
        End Get
        Set(value As Boolean)
            mRP_50 = value
            RaisePropertyChanged("RP_50")
        End Set
    End Property
    Public Property RP_100 As Boolean
        Get
            Return mRP_100
        End Get
        Set(value As Boolean)
            mRP_100 = value
            RaisePropertyChanged("RP_100")
        End Set
    End Property
    Public Property RP_200 As Boolean
        Get
            Return mRP_200
        End Get
        Set(value As Boolean)
            mRP_200 = value
            RaisePropertyChanged("RP_200")
        End Set
    End Property
    Public Property RP_500 As Boolean
        Get
            Return mRP_500
        End Get
        Set(value As Boolean)
            mRP_500 = value
            RaisePropertyChanged("RP_500")
        End Set
    End Property
    Public Property RP_1000 As Boolean
        Get
            Return mRP_1000
        End Get
        Set(value As Boolean)
            mRP_1000 = value
            RaisePropertyChanged("RP_1000")
        End Set
    End Property

    ''' ******* DISTRIBUTIONS ******** 
    Private mDist_Norm As Boolean = True
    ''' <summary>
    ''' All distributions except the exponential one start ticked; each fills one fixed slot of the
    ''' Distribution vector.
    ''' </summary>
    Private mDist_LogNorm As Boolean = True
    Private mDist_GEV As Boolean = True
    Private mDist_Gumbel As Boolean = True
    Private mDist_Exp As Boolean = False
    Private mDist_PearIII As Boolean = True
    Private mDist_LogPearIII As Boolean = True

    Public Property Dist_Norm As Boolean
        Get
            Return mDist_Norm
        End Get
        Set(value As Boolean)
            mDist_Norm = value
            RaisePropertyChanged("Dist_Norm")
        End Set
    End Property
    Public Property Dist_LogNorm As Boolean
        Get
            Return mDist_LogNorm
        End Get
        Set(value As Boolean)
            mDist_LogNorm = value
            RaisePropertyChanged("Dist_LogNorm")
        End Set
    End Property
    Public Property Dist_GEV As Boolean
        Get
            Return mDist_GEV
        End Get
        Set(value As Boolean)
            mDist_GEV = value
            RaisePropertyChanged("Dist_GEV")
        End Set
    End Property
    Public Property Dist_Gumbel As Boolean
        Get
            Return mDist_Gumbel
        End Get
        Set(value As Boolean)
            mDist_Gumbel = value
            RaisePropertyChanged("Dist_Gumbel")
        End Set
    End Property
    Public Property Dist_Exp As Boolean
        Get
            Return mDist_Exp
        End Get
        Set(value As Boolean)
            mDist_Exp = value
            RaisePropertyChanged("Dist_Exp")
        End Set
    End Property
    Public Property Dist_PearIII As Boolean
        Get
            Return mDist_PearIII
        End Get
        Set(value As Boolean)
            mDist_PearIII = value
            RaisePropertyChanged("Dist_PearIII")
        End Set
    End Property
    Public Property Dist_LogPearIII As Boolean
        Get
            Return mDist_LogPearIII
        End Get
        Set(value As Boolean)
            mDist_LogPearIII = value
            RaisePropertyChanged("Dist_LogPearIII")
        End Set
    End Property

#End Region

    ''Help
    Public ReadOnly Property Help_FA_Input As String
        Get
            ' Each help property returns its own name, so a view can pass it to HelpCommand, which
            ' uses it as a resource key in HelpImageComm.
            Return "Help_FA_Input"
        End Get
    End Property
    Public ReadOnly Property Help_FA_Stations As String
        Get
            Return "Help_FA_Stations"
        End Get
    End Property
    Public ReadOnly Property Help_FA_Pattern As String
        Get
            Return "Help_FA_Pattern"
        End Get
    End Property
    Public ReadOnly Property Help_FA_Distributions As String
        Get
            Return "Help_FA_Distributions"
        End Get
    End Property
    Public ReadOnly Property Help_FA_ReturnPeriods As String
        Get
            Return "Help_FA_ReturnPeriods"
        End Get
    End Property
    Public ReadOnly Property Help_FA_Create As String
        Get
            Return "Help_FA_Create"
        End Get
    End Property
    Public ReadOnly Property Help_FA_Column As String
        Get
            Return "Help_FA_Column"
        End Get
    End Property
    Public ReadOnly Property Help_FA_Separator As String
        Get
            Return "Help_FA_Separator"
        End Get
    End Property
    Public ReadOnly Property Help_FA_Units As String
        Get
            Return "Help_FA_Units"
        End Get
    End Property


#Region "Commands: Open, RunCoordinates"

    '' Input/output commands
    Private mOpenInputCommand As ICommand
    Public ReadOnly Property OpenInputCommand() As ICommand
        Get
            Return mOpenInputCommand
        End Get
    End Property
    ''' <summary>
    ''' Always enabled; the folder choice is checked only by Validations when a run starts.
    ''' </summary>
    Private Function CanOpenInput(ByVal param As Object) As Boolean
        ' check for error and business logic
        Return True
    End Function
    Private Sub OpenInput(ByVal param As Object)
        '' open folder
        Dim import As New ImportExport
        ' The current path is passed to OpenDirectory and its result replaces it, going through
        ' the setter's trailing-backslash trim.
        INPUTPATH = import.OpenDirectory(INPUTPATH)

    End Sub

    Private mOpenOutputCommand As ICommand
    Public ReadOnly Property OpenOutputCommand() As ICommand
        Get
            Return mOpenOutputCommand
        End Get
    End Property
    Private Function CanOpenOutput(ByVal param As Object) As Boolean
        ' check for error and business logic
        Return True
    End Function
    Private Sub OpenOutput(ByVal param As Object)
        '' open folder
        Dim import As New ImportExport
        OUTPUTPATH = import.OpenDirectory(OUTPUTPATH)

    End Sub

    Private mFrequencyAnalysisCommand As ICommand
    Public ReadOnly Property FrequencyAnalysisCommand() As ICommand
        Get
            Return mFrequencyAnalysisCommand
        End Get
    End Property
    ''' <summary>
    ''' Enabled only when the parent reports AreRLibraries and no run is in progress (mIsNotCreating
    ''' True).
    ''' </summary>
    Private Function CanFrequencyAnalysis(ByVal param As Object) As Boolean
        ' check for error and business logic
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
    ''' <summary>
    ''' Order matters here: mIsNotCreating must be False before the poller starts, or its While test
    ''' fails at once and it exits without reading anything. Clearing it also disables this command
    ''' until the run ends.
    ''' </summary>
    Private Sub FrequencyAnalysis(ByVal param As Object)
        '' ********************* reset controlBoxCoord message
        ValidationMessage = String.Empty
        mIsNotCreating = False
        RaisePropertyChanged("IsCreating")

        ' The poller and the runner run at the same time, with no ordering between them; the
        ' poller stops when the runner sets mIsNotCreating back to True.
        Task.Factory.StartNew(Sub() ReadFileInTime())

        '' run R script on a new thread
        Task.Factory.StartNew(Sub() FrequencyAnalysisTimeSeries())

    End Sub

    Private Function CanHelp(ByVal param As Object) As Boolean
        ' check for error and business logic
        Return True
    End Function
    Private mHelpCommand As ICommand
    Public ReadOnly Property HelpCommand() As ICommand
        Get
            Return mHelpCommand
        End Get
    End Property
    Private Sub HelpImageComm(ByVal param As Object)
        ' Looks up an application resource keyed by the parameter's text, such as "Help_FA_Input";
        ' TryCast yields Nothing for a missing key or a non-image resource, which clears
        ' HelpImage.
        HelpImage = TryCast(Application.Current.Resources(param.ToString()), ImageSource)
    End Sub

#End Region

#Region "Frequency_Analysis for MELRARIO library data processing "

    '' ************************** Frequency_Analysis hydrological analysis tools of MELRARIO. 
    '' ************************** Create R desktop version.

    Dim newProc As Process
    ''' <summary>
    ''' Runs on a background task started by FrequencyAnalysis. It validates, writes the R library,
    ''' the script and a Renviron settings file into the temp folder, runs Rscript there and waits
    ''' for it, then loads the log into ResultsString.
    ''' </summary>
    Public Sub FrequencyAnalysisTimeSeries()
        ' Call database
        ResultsString = ""
        ' A failed check shows its message and restores the idle state before returning, so the
        ' command is enabled again and the poller stops.
        Dim msg As String = Validations()
        If Not msg = String.Empty Then
            ValidationMessage = msg
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
            Return
        End If

        '' TEMP path for:  script and renviron variables
        Dim temp = System.IO.Path.GetTempPath
        ' Saved so the process-wide current directory can be restored after Rscript runs, both on
        ' success and in the Catch block.
        Dim tempCurrent As String = System.IO.Directory.GetCurrentDirectory()
        Try

            '' ****** Import Data lib
            ' The embedded script files are rewritten into the temp folder on every run; False means
            ' overwrite, not append.
            My.Computer.FileSystem.WriteAllBytes(temp & "MELRARIO_Lib.r", My.Resources.MELRARIO_Lib, False)

            '' ****** Import convert script
            My.Computer.FileSystem.WriteAllBytes(temp & "Frequency_Analysis_script.r", My.Resources.Frequency_Analysis_script, False)

            ''*******************************************************************************
            ''CREATE RENVIRON FILE: Renviron variables list 
            Using writer As New System.IO.StreamWriter(temp & "Frequency_Analysisi.Renviron", False)
                With writer

                    ' Each value is written between double quotes without escaping, as name =
                    ' "value" lines.
                    .WriteLine("inputDir = " & Chr(34) & INPUTPATH & Chr(34))
                    .WriteLine("outputDir = " & Chr(34) & OUTPUTPATH & Chr(34))
                    .WriteLine("sep.data = " & Chr(34) & CSV_SEP_DATA & Chr(34))

                    .WriteLine("StationName = " & Chr(34) & StationName & Chr(34))
                    .WriteLine("Pattern = " & Chr(34) & Pattern & Chr(34))

                    ' Every slot is always written and unticked ones become "0", so the vector
                    ' always has seven entries in the same order; with the defaults it reads
                    ' c("Normal", "LogNormal", "GEV", "Gumbel", "0", "PearsonIII" ,
                    ' "LogPearsonIII" ).
                    .WriteLine("Distribution = " & "c(" & Chr(34) & If(Dist_Norm, "Normal", "0") _
                                & Chr(34) & ", " & Chr(34) & If(Dist_LogNorm, "LogNormal", "0") _
                                & Chr(34) & ", " & Chr(34) & If(Dist_GEV, "GEV", "0") _
                                & Chr(34) & ", " & Chr(34) & If(Dist_Gumbel, "Gumbel", "0") _
                                & Chr(34) & ", " & Chr(34) & If(Dist_Exp, "Exponential", "0") _
                                & Chr(34) & ", " & Chr(34) & If(Dist_PearIII, "PearsonIII", "0") _
                                & Chr(34) & " , " & Chr(34) & If(Dist_LogPearIII, "LogPearsonIII", "0") _
                                & Chr(34) & " )")

                    ' Same scheme with eight slots: with RP_5 unticked and the rest ticked, the
                    ' line is ReturnPeriod = c("0", "10", "25", "50", "100", "200" , "500" ,
                    ' "1000" ).
                    .WriteLine("ReturnPeriod = " & "c(" & Chr(34) & If(RP_5, "5", "0") _
                                & Chr(34) & ", " & Chr(34) & If(RP_10, "10", "0") _
                                & Chr(34) & ", " & Chr(34) & If(RP_25, "25", "0") _
                                & Chr(34) & ", " & Chr(34) & If(RP_50, "50", "0") _
                                & Chr(34) & ", " & Chr(34) & If(RP_100, "100", "0") _
                                & Chr(34) & ", " & Chr(34) & If(RP_200, "200", "0") _
                                & Chr(34) & " , " & Chr(34) & If(RP_500, "500", "0") _
                                & Chr(34) & " , " & Chr(34) & If(RP_1000, "1000", "0") _
                                & Chr(34) & " )")

                    ' Written as typed, with no parsing; an empty value gives AddReturnPeriod =
                    ' "".
                    .WriteLine("AddReturnPeriod = " & Chr(34) & AddReturnPeriod & Chr(34))

                    .WriteLine("Type_Data = " & Chr(34) & Type_Data & Chr(34))
                    .WriteLine("Column_Data = " & Chr(34) & Column_Data & Chr(34))
                    .WriteLine("Display_Data = " & Chr(34) & Display_Data & Chr(34))
                    .WriteLine("Unit_Data = " & Chr(34) & Unit_Data & Chr(34))
                    .WriteLine("Time_Interval = " & Chr(34) & Time_Interval & Chr(34))
                End With
            End Using

            ' OUTPUTPATH has no trailing backslash (the setter trims it), so the separator is
            ' added here.
            Dim path_log As String = OUTPUTPATH & "\Frequency_Analysis.log"
            ' An old log is removed so neither the poller nor the final read shows the previous
            ' run's text; if the delete fails, it is ignored and the old text may appear until it
            ' is overwritten.
            If File.Exists(path_log) Then
                Try
                    File.Delete(path_log)
                Catch ex As Exception

                End Try
            End If

            '' run
            Dim files() = System.IO.Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", SearchOption.AllDirectories)
            ' The folder is searched recursively and the first Rscript.exe found is used; with no
            ' match the Else branch writes a message instead.
            If files.Length > 0 Then
                ' Rscript inherits the temp folder as its working directory, which is where the
                ' library, the script and the Renviron file were just written.
                System.IO.Directory.SetCurrentDirectory(temp)
                newProc = New Process()

                newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                newProc.StartInfo.FileName = files(0)
                ' The script path is quoted for spaces, giving arguments like
                ' "<temp>\Frequency_Analysis_script.r" --vanilla.
                newProc.StartInfo.Arguments = """" & temp & "Frequency_Analysis_script.r"" --vanilla"

                newProc.Start()
                ' Blocks this background task until R exits; Close's Kill is the only shown way to
                ' end it early.
                newProc.WaitForExit()

                ' The exit code is read before Dispose, since Process members can no longer be
                ' read after disposal.
                Dim nExitCode As Integer = newProc.ExitCode
                newProc.Dispose()

                If File.Exists(path_log) Then
                    ' This final read replaces whatever the poller last showed with the complete
                    ' log.
                    ResultsString = File.ReadAllText(path_log) ' PRINT results
                End If
                ' The exit-code notice is appended also when no log exists.
                If Not nExitCode = 0 Then
                    '' STOP
                    ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & nExitCode
                End If

                System.IO.Directory.SetCurrentDirectory(tempCurrent)
            Else
                ' Sets ResultsString to the message, replacing the empty text set at the start.
                ResultsString = vbCrLf & My.Settings.RFolder & "\bin\Rscript.exe" & "not found. Something is wrong. Please update R folder."
            End If

        Catch ex As Exception
            ' A missing R folder, a failed write or start ends the run with its message.
            System.IO.Directory.SetCurrentDirectory(tempCurrent)
            ' Appends to whatever log text was already loaded, so the partial output stays visible
            ' above the error.
            ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
        End Try

        ' Reached after success or the Catch; restores the idle state, which re-enables the run
        ' command and ends the polling loop.
        mIsNotCreating = True
        RaisePropertyChanged("IsCreating")

    End Sub

    ''' <summary>
    ''' Returns the first missing setting's message, checked in the order input folder, output
    ''' folder, separator; an empty string means all three are set.
    ''' </summary>
    Private Function Validations() As String
        Dim msg As String = String.Empty


        ' Because the path setters trim trailing backslashes, a path entered as just "\" is stored
        ' as "" and fails here.
        If INPUTPATH = "" Then
            msg = "You need to indicate a input folder."
            Return msg
        End If
        If OUTPUTPATH = "" Then
            msg = "You need to indicate a output folder."
            Return msg
        End If
        If CSV_SEP_DATA = "" Then
            msg = "You need to indicate a column separating character for the data."
            Return msg
        End If

        Return msg
    End Function

    ''' <summary>
    ''' Shows a file dialog and returns the chosen path, or defaultfile unchanged if the user
    ''' cancels.
    ''' </summary>
    Function OpenCoordFile(ByVal defaultfile As String) As String
        '' open dialog
        Dim openFileDialog1 As New Forms.OpenFileDialog()
        openFileDialog1.AddExtension = True

        ' Three description|pattern pairs: CSV, data files and all files.
        openFileDialog1.Filter = "CSV file |*.csv" &
            "|Data file |*.dat" &
            "|All Files (*.*) |*.*"

        openFileDialog1.FilterIndex = 0
        openFileDialog1.Title = "RS GIS - Open File"

        If openFileDialog1.ShowDialog() = Forms.DialogResult.OK Then
            Return openFileDialog1.FileName
        Else
            '' no file selected. Place defaultfile
            Return defaultfile
        End If

    End Function

    ''' <summary>
    ''' Builds a two-entry filter from type and ext: type "Shapefile" with ext "shp" gives
    ''' "Shapefile (*.shp)|*.shp|All Files (*.*)|*.*". Returns the chosen file, or defaultfile on
    ''' cancel.
    ''' </summary>
    Function OpenFile_shp(ByVal type As String, ByVal ext As String, ByVal defaultfile As String) As String
        '' open dialog
        Dim openFileDialog1 As New Forms.OpenFileDialog()
        openFileDialog1.AddExtension = True
        openFileDialog1.DefaultExt = ext
        openFileDialog1.Filter = type & " (*." & ext & ")|*." & ext &
            "|All Files (*.*)|*.*"

        openFileDialog1.FilterIndex = 0
        openFileDialog1.Title = "RS GIS - Open File"

        If openFileDialog1.ShowDialog() = Forms.DialogResult.OK Then
            Return openFileDialog1.FileName
        Else
            '' no file selected. Place defaultfile
            Return defaultfile
        End If

    End Function


    ''' <summary>
    ''' Loops until the run ends or Close sets mkillProcess, copying the output log into
    ''' ResultsString about once a second so progress shows while Rscript is still running.
    ''' </summary>
    Public Sub ReadFileInTime()
        Dim nextRead As DateTime = DateTime.Now
        ' The first read is due one second after the loop starts.
        nextRead = nextRead.AddSeconds(1)
        ' The loop runs while a run is active and leaves as soon as FrequencyAnalysisTimeSeries
        ' sets mIsNotCreating back to True.
        While Not mIsNotCreating
            '' ********** Kill task
            If mkillProcess Then
                Exit While
            End If

            '' ******** Read local results file every second
            If DateTime.Now > nextRead Then
                ' On Windows the lowercase name finds the same file the runner deletes and reads
                ' as Frequency_Analysis.log.
                Dim path_log As String = OUTPUTPATH & "\frequency_analysis.log"
                If File.Exists(path_log) Then
                    Try
                        ' Read errors are ignored and the next tick tries again, so a failed read
                        ' never ends the loop.
                        ResultsString = File.ReadAllText(path_log) ' PRINT results
                    Catch ex As Exception

                    End Try
                End If
                ' The schedule advances from the previous due time, not from Now: starting at
                ' 10:00:00 the reads fall due at 10:00:01, 10:00:02 and so on, and a delayed pass
                ' is followed by back-to-back catch-up reads.
                nextRead = nextRead.AddSeconds(1)
            End If
        End While

    End Sub

    ''' <summary>
    ''' Returns mIsNotCreating as it is: True while no run is active, False during a run; it is
    ''' raised whenever that flag changes.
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
