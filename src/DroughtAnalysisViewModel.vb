' Collects drought-index settings from the bound view, writes them with three embedded R scripts
' into the temp folder, and runs Rscript.exe on the analysis script. DroughtAnalysis starts two
' background tasks. DroughtAnalysisTimeSeries validates the settings, writes the files and waits
' for the R process. ReadFileInTime copies the output folder's Drought_Analysis.log into
' ResultsString about once a second. The tasks share mIsNotCreating, which is False only while a
' run is in progress; it ends the poller's loop and, with the parent's R-library check, gates
' DroughtAnalysisCommand.
Imports System.IO
Public Class DroughtAnalysisViewModel
    Inherits ViewModelBase

#Region "Variables and Members"
    ''' <summary>
    ''' Parent view model passed to the constructor; only its AreRLibraries flag is read here, to
    ''' decide whether a run may start.
    ''' </summary>
    Dim mR2M As TeREsAViewModel
    Dim mDroughtAnalysisCommand As System.Windows.Input.ICommand
    Dim mOpenInputCommand As System.Windows.Input.ICommand
    Dim mOpenOutputCommand As System.Windows.Input.ICommand
    Dim mOpenCOORDFILECommand As System.Windows.Input.ICommand
    Dim mOpenSHAPEFILECommand As System.Windows.Input.ICommand
    ''' <summary>
    ''' Paths start empty. Validations rejects an empty input or output folder; an empty coordinates
    ''' or shape file only skips the plotting and interpolation checks.
    ''' </summary>
    Dim mINPUTPATH As String = ""
    Dim mOUTPUTPATH As String = ""
    Dim mCOORDFILE As String = ""
    Dim mSHAPEFILE As String = ""
    ''' <summary>
    ''' These string defaults go into the settings file as they stand when a run starts. The fields
    ''' backed by a choice list get their defaults in the constructor instead.
    ''' </summary>
    Dim mStationName As String = "all"
    Dim mPattern As String = ""
    Dim mColumn_Data As String = "Precipitation"
    ''' <summary>
    ''' Each _Enum list holds the choices offered for its matching string field. Validations
    ''' compares the chosen strings with literal texts from these lists, such as "YES", "NO" and
    ''' "Inverse Distance Weighting", so renaming an entry changes what those checks match.
    ''' </summary>
    Dim mTime_Interval_Enum As List(Of String)
    Dim mTime_Interval As String = ""
    Dim mCSV_SEP_DATA As String = ","
    Dim mNorth_South_Enum As List(Of String)
    Dim mNorth_South As String = ""
    Dim mIndex_Enum As List(Of String)
    Dim mIndex As String = ""
    Dim mMonth_Aggreg As String = "1"
    Dim mFixed_Period_Enum As List(Of String)
    Dim mFixed_Period As String = ""
    Dim mYear_Ini As String = ""
    Dim mYear_Fin As String = ""
    Dim mPeriod_Length As String = ""
    Dim mNetcdf_Enum As List(Of String)
    Dim mNetcdf As String = ""
    Dim mPlot_All_Enum As List(Of String)
    Dim mPlot_All As String = ""
    Dim mYear_Ini_Plot As String = ""
    Dim mMonth_Ini_Plot As String = ""
    Dim mYear_Fin_Plot As String = ""
    Dim mMonth_Fin_Plot As String = ""
    Dim mInterpolation_Enum As List(Of String)
    Dim mInterpolation As String = ""
    ''' <summary>
    ''' Power for inverse distance weighting. It is checked only when that method is chosen and a
    ''' coordinates or shape file is set.
    ''' </summary>
    Dim mIDP As String = "2"
    Dim mValidationMessage As String = String.Empty
    Dim mkillProcess As Boolean = False
    ''' <summary>
    ''' True while idle. DroughtAnalysis clears it before starting the two tasks, and
    ''' DroughtAnalysisTimeSeries sets it back on its validation exit and after its Try block.
    ''' </summary>
    Dim mIsNotCreating As Boolean = True
    Dim mResults As String = String.Empty
    Dim mHelpImage As System.Windows.Media.ImageSource
    Dim mHelpCommand As System.Windows.Input.ICommand
#End Region

    ''' <summary>
    ''' Builds the commands and fills each choice list, then picks a default by index. Time_Interval
    ''' becomes "Daily" (index 2), Netcdf and Plot_All become "NO" (index 1), and North_South,
    ''' Index, Fixed_Period and Interpolation take their first entry.
    ''' </summary>
    Public Sub New(ByVal r2m As TeREsAViewModel)
        mR2M = r2m
        mOpenInputCommand = New RelayCommand(Of Object)(AddressOf OpenInput, AddressOf CanOpenInput)
        mOpenOutputCommand = New RelayCommand(Of Object)(AddressOf OpenOutput, AddressOf CanOpenOutput)
        mOpenCOORDFILECommand = New RelayCommand(Of Object)(AddressOf OpenCOORDFILE, AddressOf CanOpenCOORDFILE)
        mOpenSHAPEFILECommand = New RelayCommand(Of Object)(AddressOf OpenSHAPEFILE, AddressOf CanOpenSHAPEFILE)
        mDroughtAnalysisCommand = New RelayCommand(Of Object)(AddressOf DroughtAnalysis, AddressOf CanDroughtAnalysis)
        mHelpCommand = New RelayCommand(Of Object)(AddressOf HelpImageComm, AddressOf CanHelp)

        mTime_Interval_Enum = New List(Of String)
        mTime_Interval_Enum.Add("Yearly")
        mTime_Interval_Enum.Add("Monthly")
        mTime_Interval_Enum.Add("Daily")
        mTime_Interval_Enum.Add("Hourly")
        mTime_Interval = mTime_Interval_Enum(2)

        mNorth_South_Enum = New List(Of String)
        mNorth_South_Enum.Add("North")
        mNorth_South_Enum.Add("South")
        mNorth_South = mNorth_South_Enum(0)

        mIndex_Enum = New List(Of String)
        mIndex_Enum.Add("SPI")
        mIndex_Enum.Add("PN")
        mIndex_Enum.Add("RAI")
        mIndex_Enum.Add("Deciles")
        mIndex = mIndex_Enum(0)

        mFixed_Period_Enum = New List(Of String)
        mFixed_Period_Enum.Add("YES")
        mFixed_Period_Enum.Add("NO")
        mFixed_Period = mFixed_Period_Enum(0)

        mNetcdf_Enum = New List(Of String)
        mNetcdf_Enum.Add("YES")
        mNetcdf_Enum.Add("NO")
        mNetcdf = mNetcdf_Enum(1)

        mPlot_All_Enum = New List(Of String)
        mPlot_All_Enum.Add("YES")
        mPlot_All_Enum.Add("NO")
        mPlot_All = mPlot_All_Enum(1)

        mInterpolation_Enum = New List(Of String)
        mInterpolation_Enum.Add("Inverse Distance Weighting")
        mInterpolation_Enum.Add("Ordinary Kriging")
        mInterpolation = mInterpolation_Enum(0)
    End Sub
    ''' <summary>
    ''' Ends newProc, the run this page started. A failure is ignored. Setting mkillProcess stops the
    ''' log poller in ReadFileInTime; it is never reset, so later runs do not poll the log. Always
    ''' returns True.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            ' The Kill has its own Try, so a process that has already exited or cannot be ended
            ' does not skip setting mkillProcess.
            Try
                newProc.Kill()
            Catch ex As Exception

            End Try
            mkillProcess = True
        Catch ex As Exception

        End Try


        Return True
    End Function

#Region "Properties"
    ''' <summary>
    ''' Cleared when a run starts and set from Validations when a check fails.
    ''' </summary>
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
    ''' Written from both background tasks. The poller replaces it with the log text each second,
    ''' and DroughtAnalysisTimeSeries clears it first and sets the final log or error text at the
    ''' end.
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

#Region "Help"
    Public Property HelpImage As System.Windows.Media.ImageSource
        Get
            Return mHelpImage
        End Get
        Set(value As System.Windows.Media.ImageSource)
            mHelpImage = value
            RaisePropertyChanged("HelpImage")
        End Set
    End Property
    Private Function CanHelp(ByVal param As Object) As Boolean
        Return True
    End Function
    Public ReadOnly Property HelpCommand As System.Windows.Input.ICommand
        Get
            Return mHelpCommand
        End Get
    End Property
    ''' <summary>
    ''' Uses the command parameter's text as a key into the application resources. If the key is
    ''' absent or the resource is not an ImageSource, HelpImage becomes Nothing. A Nothing parameter
    ''' throws at ToString.
    ''' </summary>
    Private Sub HelpImageComm(ByVal param As Object)
        HelpImage = TryCast(System.Windows.Application.Current.Resources(param.ToString), System.Windows.Media.ImageSource)
    End Sub
    ''' <summary>
    ''' Each of these properties returns its own name. Passed as the HelpCommand parameter, that
    ''' string is the key HelpImageComm looks up, so it must match a key in the application
    ''' resources.
    ''' </summary>
    Public ReadOnly Property Help_DrAn_Aggregation As String
        Get
            Return "Help_DrAn_Aggregation"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_Column As String
        Get
            Return "Help_DrAn_Column"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_Coordinates As String
        Get
            Return "Help_DrAn_Coordinates"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_Create As String
        Get
            Return "Help_DrAn_Create"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_FinPlotMonth As String
        Get
            Return "Help_DrAn_FinPlotMonth"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_FinPlotYear As String
        Get
            Return "Help_DrAn_FinPlotYear"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_FixedPeriod As String
        Get
            Return "Help_DrAn_FixedPeriod"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_IDW As String
        Get
            Return "Help_DrAn_IDW"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_Index As String
        Get
            Return "Help_DrAn_Index"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_IniPlotMonth As String
        Get
            Return "Help_DrAn_IniPlotMonth"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_IniPlotYear As String
        Get
            Return "Help_DrAn_IniPlotYear"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_Input As String
        Get
            Return "Help_DrAn_Input"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_Interpolation As String
        Get
            Return "Help_DrAn_Interpolation"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_NetCDF As String
        Get
            Return "Help_DrAn_NetCDF"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_NorthSouth As String
        Get
            Return "Help_DrAn_NorthSouth"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_Pattern As String
        Get
            Return "Help_DrAn_Pattern"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_PeriodLength As String
        Get
            Return "Help_DrAn_PeriodLength"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_PlotAll As String
        Get
            Return "Help_DrAn_PlotAll"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_RefYear As String
        Get
            Return "Help_DrAn_RefYear"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_Separator As String
        Get
            Return "Help_DrAn_Separator"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_Shapefile As String
        Get
            Return "Help_DrAn_Shapefile"
        End Get
    End Property
    Public ReadOnly Property Help_DrAn_Stations As String
        Get
            Return "Help_DrAn_Stations"
        End Get
    End Property
#End Region

    Public Property INPUTPATH As String
        Get
            Return mINPUTPATH
        End Get
        Set(value As String)
            ' Trailing backslashes are removed, so "C:\in\" is stored as "C:\in". A Nothing value
            ' throws at TrimEnd.
            mINPUTPATH = value.TrimEnd("\"c)
            RaisePropertyChanged("INPUTPATH")
        End Set
    End Property
    Public Property OUTPUTPATH As String
        Get
            Return mOUTPUTPATH
        End Get
        Set(value As String)
            ' Trimming keeps the log path, built as OUTPUTPATH + "\Drought_Analysis.log", to one
            ' separator: "D:\out\" gives "D:\out\Drought_Analysis.log". A drive root "D:\" is
            ' stored as "D:" and still yields "D:\Drought_Analysis.log".
            mOUTPUTPATH = value.TrimEnd("\"c)
            RaisePropertyChanged("OUTPUTPATH")
        End Set
    End Property
    Public Property COORDFILE As String
        Get
            Return mCOORDFILE
        End Get
        Set(value As String)
            ' Stored as given. When this or SHAPEFILE is non-empty, Validations adds the plotting
            ' and interpolation checks.
            mCOORDFILE = value
            RaisePropertyChanged("COORDFILE")
        End Set
    End Property
    Public Property SHAPEFILE As String
        Get
            Return mSHAPEFILE
        End Get
        Set(value As String)
            mSHAPEFILE = value
            RaisePropertyChanged("SHAPEFILE")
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
    Public Property Pattern As String
        Get
            Return mPattern
        End Get
        Set(value As String)
            mPattern = value
            RaisePropertyChanged("Pattern")
        End Set
    End Property

    Public Property Column_Data As String
        Get
            Return mColumn_Data
        End Get
        Set(value As String)
            mColumn_Data = value
            RaisePropertyChanged("Column_Data")
        End Set
    End Property

    Public Property CSV_SEP_DATA As String
        Get
            Return mCSV_SEP_DATA
        End Get
        Set(value As String)
            ' Written to the settings file as sep.data. An empty separator stops the run in
            ' Validations.
            mCSV_SEP_DATA = value
            RaisePropertyChanged("CSV_SEP_DATA")
        End Set
    End Property

    Public Property Month_Aggreg As String
        Get
            Return mMonth_Aggreg
        End Get
        Set(value As String)
            ' An empty value is reported by Validations, but any later failing check overrides
            ' that message.
            mMonth_Aggreg = value
            RaisePropertyChanged("Month_Aggreg")
        End Set
    End Property
    Public Property Year_Ini As String
        Get
            Return mYear_Ini
        End Get
        Set(value As String)
            mYear_Ini = value
            RaisePropertyChanged("Year_Ini")
        End Set
    End Property
    Public Property Year_Fin As String
        Get
            Return mYear_Fin
        End Get
        Set(value As String)
            mYear_Fin = value
            RaisePropertyChanged("Year_Fin")
        End Set
    End Property
    Public Property Period_Length As String
        Get
            Return mPeriod_Length
        End Get
        Set(value As String)
            ' Required only when Fixed_Period is "NO". Year_Ini and Year_Fin are required only
            ' when it is "YES".
            mPeriod_Length = value
            RaisePropertyChanged("Period_Length")
        End Set
    End Property
    Public Property Year_Ini_Plot As String
        Get
            Return mYear_Ini_Plot
        End Get
        Set(value As String)
            ' The four plot-range fields are required only when a coordinates or shape file is set
            ' and Plot_All is "NO".
            mYear_Ini_Plot = value
            RaisePropertyChanged("Year_Ini_Plot")
        End Set
    End Property
    Public Property Month_Ini_Plot As String
        Get
            Return mMonth_Ini_Plot
        End Get
        Set(value As String)
            mMonth_Ini_Plot = value
            RaisePropertyChanged("Month_Ini_Plot")
        End Set
    End Property
    Public Property Year_Fin_Plot As String
        Get
            Return mYear_Fin_Plot
        End Get
        Set(value As String)
            mYear_Fin_Plot = value
            RaisePropertyChanged("Year_Fin_Plot")
        End Set
    End Property
    Public Property Month_Fin_Plot As String
        Get
            Return mMonth_Fin_Plot
        End Get
        Set(value As String)
            mMonth_Fin_Plot = value
            RaisePropertyChanged("Month_Fin_Plot")
        End Set
    End Property
    Public Property IDP As String
        Get
            Return mIDP
        End Get
        Set(value As String)
            mIDP = value
            RaisePropertyChanged("IDP")
        End Set
    End Property
    Public Property Time_Interval As String
        Get
            Return mTime_Interval
        End Get
        Set(value As String)
            mTime_Interval = value
            RaisePropertyChanged("Time_Interval")
        End Set
    End Property
    Public Property Time_Interval_Enum As List(Of String)
        Get
            Return mTime_Interval_Enum
        End Get
        Set(value As List(Of String))
            ' Replacing a list does not reset the chosen value, so Time_Interval may keep a string
            ' the new list lacks. The same holds for the other _Enum setters.
            mTime_Interval_Enum = value
            RaisePropertyChanged("Time_Interval_Enum")
        End Set
    End Property
    Public Property North_South As String
        Get
            Return mNorth_South
        End Get
        Set(value As String)
            mNorth_South = value
            RaisePropertyChanged("North_South")
        End Set
    End Property
    Public Property North_South_Enum As List(Of String)
        Get
            Return mNorth_South_Enum
        End Get
        Set(value As List(Of String))
            mNorth_South_Enum = value
            RaisePropertyChanged("North_South_Enum")
        End Set
    End Property
    Public Property Index As String
        Get
            Return mIndex
        End Get
        Set(value As String)
            mIndex = value
            RaisePropertyChanged("Index")
        End Set
    End Property
    Public Property Index_Enum As List(Of String)
        Get
            Return mIndex_Enum
        End Get
        Set(value As List(Of String))
            mIndex_Enum = value
            RaisePropertyChanged("Index_Enum")
        End Set
    End Property
    Public Property Fixed_Period As String
        Get
            Return mFixed_Period
        End Get
        Set(value As String)
            mFixed_Period = value
            RaisePropertyChanged("Fixed_Period")
        End Set
    End Property
    Public Property Fixed_Period_Enum As List(Of String)
        Get
            Return mFixed_Period_Enum
        End Get
        Set(value As List(Of String))
            mFixed_Period_Enum = value
            RaisePropertyChanged("Fixed_Period_Enum")
        End Set
    End Property
    Public Property Netcdf As String
        Get
            Return mNetcdf
        End Get
        Set(value As String)
            mNetcdf = value
            RaisePropertyChanged("Netcdf")
        End Set
    End Property
    Public Property Netcdf_Enum As List(Of String)
        Get
            Return mNetcdf_Enum
        End Get
        Set(value As List(Of String))
            mNetcdf_Enum = value
            RaisePropertyChanged("Netcdf_Enum")
        End Set
    End Property
    Public Property Plot_All As String
        Get
            Return mPlot_All
        End Get
        Set(value As String)
            mPlot_All = value
            RaisePropertyChanged("Plot_All")
        End Set
    End Property
    Public Property Plot_All_Enum As List(Of String)
        Get
            Return mPlot_All_Enum
        End Get
        Set(value As List(Of String))
            mPlot_All_Enum = value
            RaisePropertyChanged("Plot_All_Enum")
        End Set
    End Property
    Public Property Interpolation As String
        Get
            Return mInterpolation
        End Get
        Set(value As String)
            mInterpolation = value
            RaisePropertyChanged("Interpolation")
        End Set
    End Property
    Public Property Interpolation_Enum As List(Of String)
        Get
            Return mInterpolation_Enum
        End Get
        Set(value As List(Of String))
            mInterpolation_Enum = value
            RaisePropertyChanged("Interpolation_Enum")
        End Set
    End Property

    Public ReadOnly Property OpenInputCommand As System.Windows.Input.ICommand
        Get
            Return mOpenInputCommand
        End Get
    End Property
    Private Function CanOpenInput(ByVal param As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The returned folder goes through the INPUTPATH setter, so its trailing backslashes are
    ''' trimmed.
    ''' </summary>
    Private Sub OpenInput(ByVal param As Object)
        Dim importExport As New TeREsA.ImportExport
        INPUTPATH = importExport.OpenDirectory(INPUTPATH)
    End Sub
    Public ReadOnly Property OpenOutputCommand As System.Windows.Input.ICommand
        Get
            Return mOpenOutputCommand
        End Get
    End Property
    Private Function CanOpenOutput(ByVal param As Object) As Boolean
        Return True
    End Function
    Private Sub OpenOutput(ByVal param As Object)
        Dim importExport As New TeREsA.ImportExport
        OUTPUTPATH = importExport.OpenDirectory(OUTPUTPATH)
    End Sub

    Public ReadOnly Property OpenCOORDFILECommand As System.Windows.Input.ICommand
        Get
            Return mOpenCOORDFILECommand
        End Get
    End Property
    Private Function CanOpenCOORDFILE(ByVal param As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' COORDFILE is assigned only when the dialog gives a different path. A cancelled dialog
    ''' returns the current value, so no change notification is raised.
    ''' </summary>
    Private Sub OpenCOORDFILE(ByVal param As Object)
        Dim auxFile = OpenFile_csv(COORDFILE)
        If COORDFILE <> auxFile Then COORDFILE = auxFile
    End Sub

    Public ReadOnly Property OpenSHAPEFILECommand As System.Windows.Input.ICommand
        Get
            Return mOpenSHAPEFILECommand
        End Get
    End Property
    Private Function CanOpenSHAPEFILE(ByVal param As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Same pattern as OpenCOORDFILE: a cancelled dialog leaves SHAPEFILE untouched and raises no
    ''' notification.
    ''' </summary>
    Private Sub OpenSHAPEFILE(ByVal param As Object)
        Dim auxFile = OpenFile_shp(SHAPEFILE)
        If SHAPEFILE <> auxFile Then SHAPEFILE = auxFile
    End Sub

    Public ReadOnly Property DroughtAnalysisCommand As System.Windows.Input.ICommand
        Get
            Return mDroughtAnalysisCommand
        End Get
    End Property
    ''' <summary>
    ''' Enabled only when the parent reports that its R libraries are available and no run is in
    ''' progress.
    ''' </summary>
    Private Function CanDroughtAnalysis(ByVal param As Object) As Boolean
        If mR2M.AreRLibraries Then
            If mIsNotCreating Then Return True Else Return False
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The order matters. mIsNotCreating is cleared before the poller starts, because
    ''' ReadFileInTime loops only while it is False and would return at once otherwise. Both tasks
    ''' run off the calling thread, so the command returns immediately.
    ''' </summary>
    Private Sub DroughtAnalysis(ByVal param As Object)
        ValidationMessage = String.Empty
        mIsNotCreating = False
        ' IsCreating is derived from mIsNotCreating and has no setter, so its change notification
        ' is raised by name wherever the flag changes.
        RaisePropertyChanged("IsCreating")

        System.Threading.Tasks.Task.Factory.StartNew(AddressOf ReadFileInTime)
        System.Threading.Tasks.Task.Factory.StartNew(AddressOf DroughtAnalysisTimeSeries)
    End Sub

    ''' <summary>
    ''' Shared with Close, which kills it. It stays Nothing until a run finds Rscript.exe, and after
    ''' a run it still refers to the disposed process object.
    ''' </summary>
    Dim newProc As Process

    ''' <summary>
    ''' Runs one analysis on a worker thread: validate, copy the scripts, write the settings, delete
    ''' the old log, launch Rscript and wait, then publish the log and exit status.
    ''' </summary>
    Public Sub DroughtAnalysisTimeSeries()
        ResultsString = ""
        Dim LogFile As String

        ' A failed validation ends the run before any file is written. Setting the flag back also
        ' ends the poller's loop.
        Dim firstMessage = Validations()
        If firstMessage <> String.Empty Then
            ValidationMessage = firstMessage
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
            Exit Sub
        End If

        ' GetTempPath ends with a separator, so file names are appended to it directly. The
        ' current directory is saved because SetCurrentDirectory below changes it for the whole
        ' process.
        Dim TempFolder = System.IO.Path.GetTempPath
        Dim CurrentDirect As String = System.IO.Directory.GetCurrentDirectory
        Try

            ' The three R scripts are written from embedded resources, overwriting (append False)
            ' any copies left by earlier runs.
            My.Computer.FileSystem.WriteAllBytes(TempFolder + "MELRARIO_Lib.r", My.Resources.MELRARIO_Lib, False)

            My.Computer.FileSystem.WriteAllBytes(TempFolder + "Drought_Lib.r", My.Resources.Drought_Lib, False)

            My.Computer.FileSystem.WriteAllBytes(TempFolder + "Drought_Analysis_script.r", My.Resources.Drought_Analysis_script, False)

            ' Each setting becomes one line of the form name = "value", with the value inserted as
            ' it stands. The file is overwritten on every run.
            Using writer As New StreamWriter(TempFolder + "Drought_Analysisi.Renviron", False)

                writer.WriteLine("inputDir = """ + INPUTPATH + """")
                writer.WriteLine("outputDir = """ + OUTPUTPATH + """")
                writer.WriteLine("coord_file = """ + COORDFILE + """")
                writer.WriteLine("shape_file = """ + SHAPEFILE + """")
                writer.WriteLine("StationName = """ + StationName + """")
                writer.WriteLine("Pattern = """ + Pattern + """")
                writer.WriteLine("Column_Data = """ + Column_Data + """")
                writer.WriteLine("sep.data = """ + CSV_SEP_DATA + """")
                writer.WriteLine("Time_Interval = """ + Time_Interval + """")
                writer.WriteLine("North_South= """ + North_South + """")
                writer.WriteLine("Index= """ + Index + """")
                writer.WriteLine("Month_Aggreg= """ + Month_Aggreg + """")
                writer.WriteLine("Fixed_Period= """ + Fixed_Period + """")
                writer.WriteLine("Year_Ini= """ + Year_Ini + """")
                writer.WriteLine("Year_Fin= """ + Year_Fin + """")
                writer.WriteLine("Period_Length= """ + Period_Length + """")
                writer.WriteLine("Netcdf= """ + Netcdf + """")
                writer.WriteLine("Plot_All= """ + Plot_All + """")
                writer.WriteLine("Year_Ini_Plot= """ + Year_Ini_Plot + """")
                writer.WriteLine("Month_Ini_Plot= """ + Month_Ini_Plot + """")
                writer.WriteLine("Year_Fin_Plot= """ + Year_Fin_Plot + """")
                writer.WriteLine("Month_Fin_Plot= """ + Month_Fin_Plot + """")
                writer.WriteLine("Interpolation= """ + Interpolation + """")
                writer.WriteLine("IDP= """ + IDP + """")
            End Using

            ' The previous run's log is deleted so the poller does not show stale text. If the
            ' delete fails, the run goes on and the old text may still be shown.
            LogFile = OUTPUTPATH + "\Drought_Analysis.log"
            If File.Exists(LogFile) Then
                Try
                    System.IO.File.Delete(LogFile)
                Catch ex As Exception

                End Try
            End If

            ' Searches every subfolder of the configured R folder for Rscript.exe and uses the
            ' first match.
            Dim files() As String = System.IO.Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", System.IO.SearchOption.AllDirectories)
            If files.Length > 0 Then
                ' The working directory is switched to the temp folder, which holds the scripts
                ' and the settings file. The started process begins there because no
                ' WorkingDirectory is set.
                System.IO.Directory.SetCurrentDirectory(TempFolder)
                newProc = New Process()
                newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                newProc.StartInfo.FileName = files(0)
                ' The script path is quoted so a temp path with spaces stays one argument.
                ' --vanilla is R's standard flag that skips saved workspaces and profile files.
                newProc.StartInfo.Arguments = """" + TempFolder + "Drought_Analysis_script.r"" --vanilla"
                newProc.Start()
                ' Blocks this worker until R exits. Close's Kill, called from another thread, ends
                ' the wait early.
                newProc.WaitForExit()

                ' ExitCode is read before Dispose, since the disposed object can no longer supply
                ' it.
                Dim result As Integer = newProc.ExitCode
                newProc.Dispose()

                ' The final read replaces whatever the poller last showed. A nonzero exit code adds an
                ' error line after the log text. If no log exists, the shown text stays as the poller
                ' left it, with the error line.
                If System.IO.File.Exists(LogFile) Then
                    ResultsString = System.IO.File.ReadAllText(LogFile)
                End If

                If result <> 0 Then
                    ' The error text is appended with no line break. For exit code 1, the shown
                    ' text is the log followed directly by "...ExitCode:1".
                    ResultsString = ResultsString + "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" + CStr(result)
                End If

                ' The directory is restored here and in the Catch. When Rscript.exe is not found,
                ' the directory was never changed.
                System.IO.Directory.SetCurrentDirectory(CurrentDirect)
            Else
                ' Replaces any earlier text with a leading line break followed by the message.
                ResultsString = Chr(13) + Chr(10) + My.Settings.RFolder + "\bin\Rscript.exe" + " not found. Something is wrong. Please update R folder."
            End If
        Catch ex As Exception
            ' A missing R folder, a failed write or start ends the run with its message.
            System.IO.Directory.SetCurrentDirectory(CurrentDirect)
            ResultsString = ResultsString + "SOME ERROR OCURRED - PROCESS STOPPED - " + ex.Message
        End Try

        ' Reached after success, an R failure or a caught exception. It re-enables the run command
        ' and ends the poller's loop.
        mIsNotCreating = True
        RaisePropertyChanged("IsCreating")
    End Sub

    ''' <summary>
    ''' Returns an empty string when every check passes. The first four checks return at once, but
    ''' the rest only assign, so when several of them fail the last failing message wins. Example:
    ''' if Month_Aggreg is empty and Fixed_Period is "YES" with Year_Ini empty, the initial-year
    ''' message is returned.
    ''' </summary>
    Private Function Validations() As String
        Dim message = String.Empty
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
        If Month_Aggreg = "" Then
            message = "You need to indicate the aggregation per X-months"
        End If

        ' Fixed_Period is compared with the literal list texts "NO" and "YES".
        If Fixed_Period = "NO" And Period_Length = "" Then
            message = "You need to indicate the length of the reference period"
        End If

        If Fixed_Period = "YES" Then
            If Year_Ini = "" Then
                message = "You need to indicate the initial year of the reference period"
            ElseIf Year_Fin = "" Then
                message = "You need to indicate the final year of the reference period"
            End If
        End If
        ' Within this block only the first empty plot field is reported. Example: if both
        ' Year_Ini_Plot and Month_Fin_Plot are empty, only the initial-year message is set.
        If (COORDFILE <> "" Or SHAPEFILE <> "") And Plot_All = "NO" Then
            If Year_Ini_Plot = "" Then
                message = "You need to indicate the initial year for the plotting results"
            ElseIf Month_Ini_Plot = "" Then
                message = "You need to indicate the initial month for the plotting results"
            ElseIf Year_Fin_Plot = "" Then
                message = "You need to indicate the final year for the plotting results"
            ElseIf Month_Fin_Plot = "" Then
                message = "You need to indicate the final month for the plotting results"
            End If
        End If
        ' With "Ordinary Kriging" selected, an empty IDP passes.
        If (COORDFILE <> "" Or SHAPEFILE <> "") And Interpolation = "Inverse Distance Weighting" And IDP = "" Then
            message = "You need to indicate the power for the inverse distance weighting interpolation"
        End If
        Return message
    End Function

    ''' <summary>
    ''' Shows a modal dialog. On OK it returns the chosen path; otherwise it returns defaultfile
    ''' unchanged, so a caller can detect a cancel by comparing the two.
    ''' </summary>
    Public Function OpenFile_csv(defaultfile As String) As String
        Dim openFileDialog As New System.Windows.Forms.OpenFileDialog()
        openFileDialog.AddExtension = True
        openFileDialog.Filter = "CSV file |*.csv|Data file |*.dat|All Files (*.*) |*.*"
        openFileDialog.FilterIndex = 0
        openFileDialog.Title = "Open Coordinates File"

        If openFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Return openFileDialog.FileName
        Else
            Return defaultfile
        End If
    End Function

    ''' <summary>
    ''' Same pattern as OpenFile_csv with shapefile filters; a cancel returns defaultfile.
    ''' </summary>
    Public Function OpenFile_shp(defaultfile As String) As String
        Dim openFileDialog As New System.Windows.Forms.OpenFileDialog()
        openFileDialog.AddExtension = True
        openFileDialog.Filter = "Shape format |*.shp|Index format |*.shx|Attribute format |*.dbf|All Files (*.*) |*.*"
        openFileDialog.FilterIndex = 0
        openFileDialog.Title = "Open ShapeFile"

        If openFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Return openFileDialog.FileName
        Else
            Return defaultfile
        End If
    End Function

    ''' <summary>
    ''' Polls the log until the run ends or Close sets mkillProcess. The loop spins without sleeping
    ''' between checks, so only the file reads are throttled to about one per second.
    ''' </summary>
    Public Sub ReadFileInTime()
        Dim nextRead As DateTime = Now
        ' The first read happens about one second after the poller starts.
        nextRead = nextRead.AddSeconds(1)
        While Not mIsNotCreating
            If mkillProcess Then Exit While

            If DateTime.Compare(DateTime.Now, nextRead) > 0 Then
                Dim LogFile As String = OUTPUTPATH + "\Drought_Analysis.log"
                If File.Exists(LogFile) Then
                    Try
                        ' A read that throws is skipped, and the next attempt comes on the
                        ' following tick.
                        ResultsString = System.IO.File.ReadAllText(LogFile)
                    Catch ex As Exception

                    End Try
                End If
                ' The next time advances from the previous target, not from Now. If a read
                ' overruns, the missed ticks fire back to back: with targets at 1 s and 2 s and a
                ' read ending at 3.5 s, the 2 s and 3 s targets are already past, so two reads
                ' follow at once.
                nextRead = nextRead.AddSeconds(1)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Returns mIsNotCreating as it is: True while idle and False during a run.
    ''' </summary>
    Public ReadOnly Property IsCreating As Boolean
        Get
            If mIsNotCreating Then Return True Else Return False
        End Get
    End Property


#End Region

End Class
