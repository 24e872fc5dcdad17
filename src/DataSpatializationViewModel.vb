' Backs a WPF form that collects the inputs for spatializing a station dataset over polygons:
' polygon shapefile, dataset file, optional elevation file, date range, per-variable interpolation
' choices, grid size, aggregation and output path. It then runs an R script on those inputs.
' Commands bound to the form open file dialogs, save or load these settings as a small XML file,
' and start or stop a run. A run writes embedded R scripts and a settings file to the temp folder,
' then starts Rscript hidden and waits for it on a worker task. A second task polls the log file
' in the output folder and copies it into ResultsString. The flags mIsNotCreating and mkillProcess
' are shared by the UI thread and both tasks: the first must be cleared before either task starts
' and is set again when the run ends, and the second ends polling when the user stops a run.
Imports System.IO
Imports System.Data.OleDb
Imports System.Threading.Tasks
Imports Microsoft.WindowsAPICodePack.Shell.PropertySystem
Imports System.Xml
Imports System.Threading
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Forms

''' <summary>
''' A run depends on mR2M, whose AreRLibraries flag gates CanCreate, and on My.Settings.RFolder,
''' which is searched for Rscript.exe.
''' </summary>
Public Class DataSpatializationViewModel
    Inherits ViewModelBase

#Region "Commands"
    ' Creates the commands
    Private mCreateCommand As ICommand
    ''' <summary>
    ''' Each command field is built once in the constructor and exposed through a read-only
    ''' property; its paired Can function decides whether the bound control is enabled.
    ''' </summary>
    Private mStopCommand As ICommand
    Private mLoadParamCommand As ICommand
    Private mOpenSHAPEFILECommand As ICommand
    Private mOpenOUTPUTPATHCommand As ICommand
    Private mOpenDataSetCommand As ICommand
    Private mOpenDEDCommand As ICommand
    Private mLoadInfoCommand As ICommand
    Private mSaveInfoCommand As ICommand
#End Region


    ''' <summary>
    ''' The interpolation list holds four choices and all three selections start at "No
    ''' interpolation". RefreshPermissions disables elevation for all four listed values, so the DEM
    ''' checkboxes stay disabled until a value outside this list arrives, for example from a loaded
    ''' configuration.
    ''' </summary>
    Sub New(r2m As TeREsAViewModel)
        ' sets refence to main window
        mR2M = r2m

        ' Creates the commands
        mCreateCommand = New RelayCommand(Of Object)(AddressOf Create, AddressOf CanCreate)
        mStopCommand = New RelayCommand(Of Object)(AddressOf StopCreating, AddressOf CanStop)
        mLoadParamCommand = New RelayCommand(Of Object)(AddressOf LoadParam, AddressOf CanLoadParam)
        mOpenSHAPEFILECommand = New RelayCommand(Of Object)(AddressOf OpenSHAPEFILE, AddressOf CanOpenSHAPEFILE)
        mOpenOUTPUTPATHCommand = New RelayCommand(Of Object)(AddressOf OpenOUTPUTPATH, AddressOf CanOpenOUTPUTPATH)
        mOpenDataSetCommand = New RelayCommand(Of Object)(AddressOf OpenDATASET, AddressOf CanOpenDATASET)
        mOpenDEDCommand = New RelayCommand(Of Object)(AddressOf OpenDED, AddressOf CanOpenDED)
        mLoadInfoCommand = New RelayCommand(Of Object)(AddressOf LoadInfo, AddressOf CanLoadInfo)
        mSaveInfoCommand = New RelayCommand(Of Object)(AddressOf SaveInfo, AddressOf CanSaveInfo)

        ' Creates the lists for interpolation
        mINTERPOLATIONPMETHOD = New List(Of String)
        mINTERPOLATIONPMETHOD.Add("No interpolation")
        mINTERPOLATIONPMETHOD.Add("Thiessen")
        mINTERPOLATIONPMETHOD.Add("IDW | exponent = 1")
        mINTERPOLATIONPMETHOD.Add("IDW | exponent = 2")
        mSELECTEDINTERPMETHOD_P = mINTERPOLATIONPMETHOD.Item(0)
        mSELECTEDINTERPMETHOD_T = mINTERPOLATIONPMETHOD.Item(0)
        mSELECTEDINTERPMETHOD_ETP = mINTERPOLATIONPMETHOD.Item(0)
        'Fields begining
        mSTATIONNAMES = New List(Of String)

        ' Create and LoadParam clear mkillProcess again before each run, so an earlier stop does
        ' not end the next run's log polling.
        mkillProcess = False

        ResultsString = String.Empty

        ' The help command takes a resource key as parameter; the Help_DS_* properties supply
        ' those keys.
        mHelpCommand = New RelayCommand(Of Object)(AddressOf HelpImageComm, AddressOf CanHelp)
    End Sub

#Region "Dispose"

    ''' <summary>
    ''' Besides killing the process, this is the only place that sets mkillProcess, which
    ''' ReadFileInTime checks on every pass of its loop.
    ''' </summary>
    Function Close() As Boolean
        Try
            ' This kills newProc, the run started here. Kill failures are ignored and the function
            ' always returns True. Setting mkillProcess ends the polling loop in ReadFileInTime.
            Try
                newProc.Kill()
            Catch ex As Exception

            End Try
            mkillProcess = True
        Catch ex As Exception
        End Try
        Return True
    End Function


#End Region

#Region "Definitions of properties in the XAML file"
    '/////////////////////////////////////
#Region "Fileds for data input"
    ''' <summary>
    ''' Full path of the polygon shapefile. Validations requires the file to exist, and CheckFields
    ''' reads station-name fields from the .dbf next to it.
    ''' </summary>
    Private mSHAPEFILENAME As String = ""
    Public Property SHAPEFILENAME() As String
        Get
            Return mSHAPEFILENAME
        End Get
        Set(ByVal value As String)
            mSHAPEFILENAME = value
            RaisePropertyChanged("SHAPEFILENAME")
        End Set
    End Property

    ''' <summary>
    ''' Dataset file path; Validations requires the file to exist.
    ''' </summary>
    Private mDATASET As String = ""
    Public Property DATASET() As String
        Get
            Return mDATASET
        End Get
        Set(ByVal value As String)
            mDATASET = value
            RaisePropertyChanged("DATASET")
        End Set
    End Property


    ''' <summary>
    ''' Output file path. CreateDataSpatial passes its directory and file name to R separately, and
    ''' spatialization.log is deleted from and polled in that same directory.
    ''' </summary>
    Private mOUTPUTPATH As String
    Public Property OUTPUTPATH() As String
        Get
            Return mOUTPUTPATH
        End Get
        Set(ByVal value As String)
            mOUTPUTPATH = value
            RaisePropertyChanged("OUTPUTPATH")
        End Set
    End Property

#End Region

#Region "Fields for Rainfall LOADING"

    ''' <summary>
    ''' Defaults to today at midnight; CreateDataSpatial treats that exact value as no start date
    ''' and writes an empty string for it.
    ''' </summary>
    Private mSTARTDATE As Date = Microsoft.VisualBasic.Now.Date
    Public Property STARTDATE() As Date
        Get
            Return mSTARTDATE
        End Get
        Set(ByVal value As Date)
            mSTARTDATE = value
            RaisePropertyChanged("STARTDATE")
        End Set
    End Property

    ''' <summary>
    ''' Same default and same no-date handling as STARTDATE, for the end of the range.
    ''' </summary>
    Private mENDDATE As Date = Microsoft.VisualBasic.Now.Date
    Public Property ENDDATE() As Date
        Get
            Return mENDDATE
        End Get
        Set(ByVal value As Date)
            mENDDATE = value
            RaisePropertyChanged("ENDDATE")
        End Set
    End Property

    ''' <summary>
    ''' Elevation file path, empty when none. An empty value disables every DEM option in
    ''' RefreshPermissions and makes Universal Kriging for T or ETP fail validation.
    ''' </summary>
    Private mDED As String = ""
    Public Property DED() As String
        Get
            Return mDED
        End Get
        Set(ByVal value As String)
            mDED = value
            RaisePropertyChanged("DED")
        End Set
    End Property

    ''' <summary>
    ''' Kept as text because it is written unchanged into the R settings, for example "gridsize =
    ''' 5000". Validations only checks that it parses as a Double.
    ''' </summary>
    Private mINTERPGRIDSIZE As String = "5000"
    Public Property INTERPGRIDSIZE() As String
        Get
            Return mINTERPGRIDSIZE
        End Get
        Set(ByVal value As String)
            mINTERPGRIDSIZE = value
            RaisePropertyChanged("INTERPGRIDSIZE")
        End Set
    End Property

    ''' <summary>
    ''' One choice list shared by the three variable selectors for P, T and ETP.
    ''' </summary>
    Private mINTERPOLATIONPMETHOD As List(Of String)
    Public Property INTERPOLATIONPMETHOD() As List(Of String)
        Get
            Return mINTERPOLATIONPMETHOD
        End Get
        Set(ByVal value As List(Of String))
            mINTERPOLATIONPMETHOD = value
            RaisePropertyChanged("INTERPOLATIONPMETHOD")
        End Set
    End Property

    ''' <summary>
    ''' Each of the three selection setters calls RefreshPermissions, so the DEM checkbox state
    ''' follows the chosen method.
    ''' </summary>
    Private mSELECTEDINTERPMETHOD_P As String
    Public Property SELECTEDINTERPMETHOD_P() As String
        Get
            Return mSELECTEDINTERPMETHOD_P
        End Get
        Set(value As String)
            mSELECTEDINTERPMETHOD_P = value
            RaisePropertyChanged("SELECTEDINTERPMETHOD_P")
            RefreshPermissions()
        End Set
    End Property

    Private mSELECTEDINTERPMETHOD_T As String
    Public Property SELECTEDINTERPMETHOD_T() As String
        Get
            Return mSELECTEDINTERPMETHOD_T
        End Get
        Set(value As String)
            mSELECTEDINTERPMETHOD_T = value
            RaisePropertyChanged("SELECTEDINTERPMETHOD_T")
            RefreshPermissions()
        End Set
    End Property

    Private mSELECTEDINTERPMETHOD_ETP As String
    Public Property SELECTEDINTERPMETHOD_ETP() As String
        Get
            Return mSELECTEDINTERPMETHOD_ETP
        End Get
        Set(value As String)
            mSELECTEDINTERPMETHOD_ETP = value
            RaisePropertyChanged("SELECTEDINTERPMETHOD_ETP")
            RefreshPermissions()
        End Set
    End Property

    ''' <summary>
    ''' Stored as Boolean but exposed as String. The getter yields "True" or "False" and the setter
    ''' converts the text back, so values from the form or from a loaded XML file must convert to
    ''' Boolean.
    ''' </summary>
    Private mAGGREGATION As Boolean = False
    Public Property AGGREGATION() As String
        Get
            Return mAGGREGATION
        End Get
        Set(value As String)
            mAGGREGATION = value
            ' The station list is rebuilt only when a shapefile is set. Without aggregation only
            ' "[Index]" is offered and selected. With aggregation the list is "[Index]" followed
            ' by the column names of the shapefile's .dbf.
            If SHAPEFILENAME <> "" Then
                If value = False Then
                    STATIONNAMES = New List(Of String)
                    STATIONNAMES.Add("[Index]")
                    SelectedSTATIONNAMES = "[Index]"
                Else
                    STATIONNAMES = CheckFields(SHAPEFILENAME)
                End If
            End If
            RaisePropertyChanged("AGGREGATION")
        End Set
    End Property

    ''' <summary>
    ''' All three UseDEMChecked values use the same Boolean-behind-String pattern. CreateDataSpatial
    ''' writes the raw Booleans, which become "True" or "False" for R's as.logical.
    ''' RefreshPermissions clears them whenever elevation is not allowed.
    ''' </summary>
    Private mUseDEMChecked_P As Boolean

    Public Property UseDEMChecked_P() As String
        Get
            Return mUseDEMChecked_P
        End Get
        Set(ByVal value As String)
            mUseDEMChecked_P = value
            RaisePropertyChanged("UseDEMChecked_P")
        End Set
    End Property

    Private mUseDEMChecked_T As Boolean
    Public Property UseDEMChecked_T() As String
        Get
            Return mUseDEMChecked_T
        End Get
        Set(ByVal value As String)
            mUseDEMChecked_T = value
            RaisePropertyChanged("UseDEMChecked_T")
        End Set
    End Property

    Private mUseDEMChecked_ETP As Boolean
    Public Property UseDEMChecked_ETP() As String
        Get
            Return mUseDEMChecked_ETP
        End Get
        Set(ByVal value As String)
            mUseDEMChecked_ETP = value
            RaisePropertyChanged("UseDEMChecked_ETP")
        End Set
    End Property

    Private mSELECTEDAGREGPMETHOD As String

    Private mSTATIONNAMES As List(Of String)
    Public Property STATIONNAMES() As List(Of String)
        Get
            Return mSTATIONNAMES
        End Get
        Set(ByVal value As List(Of String))
            mSTATIONNAMES = value
            RaisePropertyChanged("STATIONNAMES")
        End Set
    End Property

    ''' <summary>
    ''' Selected station-name field; an empty value is sent to R as "[Index]".
    ''' </summary>
    Private mSELECTEDSTATIONNAMES As String
    Public Property SelectedSTATIONNAMES() As String
        Get
            Return mSELECTEDSTATIONNAMES
        End Get
        Set(ByVal value As String)
            mSELECTEDSTATIONNAMES = value
            RaisePropertyChanged("SelectedSTATIONNAMES")
        End Set
    End Property

    Private mValidationMessage As String = String.Empty
    Public Property ValidationMessage() As String
        Get
            Return mValidationMessage

        End Get
        Set(ByVal value As String)
            mValidationMessage = value
            RaisePropertyChanged("ValidationMessage")
        End Set
    End Property
    ''' <summary>
    ''' True while no run is active. CanCreate, CanStop, the IsUseDEMEnabled getters and the polling
    ''' loop read it, and it is written from worker tasks as well as from the UI thread.
    ''' </summary>
    Private mIsNotCreating As Boolean = True
    ''' <summary>
    ''' Cleared by LoadParam and set again only by the continuation that runs after its run task
    ''' ends.
    ''' </summary>
    Private mIsNotLoadingParam As Boolean = True
    Private mResults As String = String.Empty
    ''' <summary>
    ''' Lets Close end ReadFileInTime's loop independently of mIsNotCreating.
    ''' </summary>
    Private mkillProcess As Boolean = False


    Public Property ResultsString() As String
        Get
            Return mResults
        End Get
        Set(ByVal value As String)
            mResults = value
            RaisePropertyChanged("ResultsString")
        End Set
    End Property

    ''' <summary>
    ''' Returns True when no run is active, so it can bind straight to the IsEnabled of input
    ''' controls. Each read also raises change notifications, so bound controls re-read the
    ''' DEM-enable properties whenever the run state is announced.
    ''' </summary>
    Public ReadOnly Property IsCreating() As Boolean
        Get
            RaisePropertyChanged("EnabledGlacier")
            RaisePropertyChanged("IsUseDEMEnabled_P")
            RaisePropertyChanged("IsUseDEMEnabled_T")
            RaisePropertyChanged("IsUseDEMEnabled_ETP")
            If mIsNotCreating = True Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns True while no parameter load is running, and likewise refreshes the DEM-enable
    ''' bindings on each read.
    ''' </summary>
    Public ReadOnly Property IsLoadingParam() As Boolean
        Get
            RaisePropertyChanged("IsUseDEMEnabled_P")
            RaisePropertyChanged("IsUseDEMEnabled_T")
            RaisePropertyChanged("IsUseDEMEnabled_ETP")
            If mIsNotLoadingParam = True Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Each IsUseDEMEnabled getter reports the flag computed by RefreshPermissions, but returns
    ''' False during a run so the checkboxes are locked.
    ''' </summary>
    Private mIsUseDEMEnabled_P As Boolean = False
    Public ReadOnly Property IsUseDEMEnabled_P() As Boolean
        Get
            If mIsNotCreating = True Then Return mIsUseDEMEnabled_P
            Return False

        End Get
    End Property

    Private mIsUseDEMEnabled_T As Boolean = False
    Public ReadOnly Property IsUseDEMEnabled_T() As Boolean
        Get
            If mIsNotCreating = True Then Return mIsUseDEMEnabled_T
            Return False
        End Get
    End Property

    Private mIsUseDEMEnabled_ETP As Boolean = False
    Public ReadOnly Property IsUseDEMEnabled_ETP() As Boolean
        Get
            If mIsNotCreating = True Then Return mIsUseDEMEnabled_ETP
            Return False
        End Get
    End Property

#End Region

#Region "Fields for Shapefile creator"

#End Region

    'reference to the Main ViewModel
    Dim mR2M As TeREsAViewModel

    'Process to call R
    Dim newProc As Process

#End Region

#Region "Help Data Spatialization"

    ''' <summary>
    ''' Image shown in the help panel; HelpImageComm sets it from an application resource.
    ''' </summary>
    Private mHelpImage As ImageSource
    Public Property HelpImage() As ImageSource
        Get
            Return mHelpImage
        End Get
        Set(ByVal value As ImageSource)
            mHelpImage = value
            RaisePropertyChanged("HelpImage")
        End Set
    End Property

    ''' <summary>
    ''' Each Help_DS_* property returns its own name. That name serves as a command parameter and as
    ''' the application resource key of the matching help image.
    ''' </summary>
    Public ReadOnly Property Help_DS_Shapefile() As String
        Get
            Return "Help_DS_Shapefile"
        End Get
    End Property

    Public ReadOnly Property Help_DS_Dataset() As String
        Get
            Return "Help_DS_Dataset"
        End Get
    End Property

    Public ReadOnly Property Help_DS_DEM() As String
        Get
            Return "Help_DS_DEM"
        End Get
    End Property

    Public ReadOnly Property Help_DS_Date() As String
        Get
            Return "Help_DS_Date"
        End Get
    End Property
    Public ReadOnly Property Help_DS_Interpollation() As String
        Get
            Return "Help_DS_Interpollation"
        End Get
    End Property
    Public ReadOnly Property Help_DS_Interpollation_Method() As String
        Get
            Return "Help_DS_Interpollation_Method"
        End Get
    End Property
    Public ReadOnly Property Help_DS_Aggregation() As String
        Get
            Return "Help_DS_Aggregation"
        End Get
    End Property
    Public ReadOnly Property Help_DS_Station_Name() As String
        Get
            Return "Help_DS_Station_Name"
        End Get
    End Property
    Public ReadOnly Property Help_DS_Create() As String
        Get
            Return "Help_DS_Create"
        End Get
    End Property
    Private mHelpCommand As ICommand
#End Region

#Region "Command Methods"

#Region "Create new Data Spatialization"
    Public ReadOnly Property CreateCommand() As ICommand
        Get
            Return mCreateCommand
        End Get
    End Property
    ''' <summary>
    ''' Enabled only when the main view model reports the R libraries as available and no run is
    ''' active.
    ''' </summary>
    Private Function CanCreate(ByVal param As [Object]) As Boolean
        If mR2M.AreRLibraries = True Then
            If mIsNotCreating = True Then Return True Else Return False
        Else
            Return False

        End If
    End Function
    ''' <summary>
    ''' mIsNotCreating must be False before ReadFileInTime starts, otherwise its loop condition
    ''' fails at once and no log is polled. mkillProcess is cleared for the same reason.
    ''' </summary>
    Private Sub Create(ByVal param As [Object])
        ValidationMessage = String.Empty
        mIsNotCreating = False
        RaisePropertyChanged("IsCreating")
        mkillProcess = False
        'build the process to run Rscript
        ' Both tasks run on thread-pool threads, and CreateDataSpatial blocks in WaitForExit, so
        ' the UI thread is not held while R runs.
        Task.Factory.StartNew(AddressOf ReadFileInTime)
        Task.Factory.StartNew(AddressOf CreateDataSpatial)
    End Sub

#End Region

#Region "Stop creating Data Spatialization"
    Public ReadOnly Property StopCommand() As ICommand
        Get
            Return mStopCommand
        End Get
    End Property
    ''' <summary>
    ''' Stop is enabled only while a run is active.
    ''' </summary>
    Private Function CanStop(ByVal param As [Object]) As Boolean
        If mIsNotCreating = False Then Return True Else Return False
    End Function
    Private Sub StopCreating(ByVal param As [Object])
        ' The parameterless StopCreating overload runs on a worker task; it kills the Rscript
        ' process and marks the run as ended.
        Task.Factory.StartNew(AddressOf StopCreating)

    End Sub
#End Region


#Region "Load Rainfall Parameters"
    Public ReadOnly Property LoadParamCommand() As ICommand
        Get
            Return mLoadParamCommand
        End Get
    End Property
    Private Function CanLoadParam(ByVal param As [Object]) As Boolean
        If mIsNotLoadingParam = True Then Return True Else Return False

    End Function
    ''' <summary>
    ''' Runs the same R job as Create. A validation failure also ends here through
    ''' CreateDataSpatial's early exit, and the continuation still re-enables this command
    ''' afterwards.
    ''' </summary>
    Private Sub LoadParam(ByVal param As [Object])
        ValidationMessage = String.Empty
        mIsNotLoadingParam = False
        RaisePropertyChanged("IsLoadingParam")
        ' The run goes through the creating state like Create, and the command is enabled again
        ' when it ends.
        mIsNotCreating = False
        RaisePropertyChanged("IsCreating")
        mkillProcess = False
        'build the process to run Rscript
        Task.Factory.StartNew(AddressOf ReadFileInTime)
        ' ContinueWith runs after CreateDataSpatial finishes, whether it completed, exited early
        ' or threw, so this command cannot stay disabled.
        Task.Factory.StartNew(AddressOf CreateDataSpatial).ContinueWith(
            Sub(t)
                mIsNotLoadingParam = True
                RaisePropertyChanged("IsLoadingParam")
            End Sub)

    End Sub
#End Region

#Region "Open Shapefile"

    Public ReadOnly Property OpenSHAPEFILECommand() As ICommand
        Get
            Return mOpenSHAPEFILECommand
        End Get
    End Property
    Private Function CanOpenSHAPEFILE(ByVal param As [Object]) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' OpenFile_shp returns the old value on cancel, and the property is assigned only on a change
    ''' to avoid a needless notification. The station list is not rebuilt here; that happens only
    ''' when AGGREGATION is set.
    ''' </summary>
    Private Sub OpenSHAPEFILE(ByVal param As [Object])
        Dim tmp = OpenFile_shp("SHAPEFILE", "shp", SHAPEFILENAME)
        If SHAPEFILENAME <> tmp Then
            SHAPEFILENAME = tmp
        End If
    End Sub
#End Region

#Region "Open Output Path"

    Public ReadOnly Property OpenOUTPUTPATHCommand() As ICommand
        Get
            Return mOpenOUTPUTPATHCommand
        End Get
    End Property
    Private Function CanOpenOUTPUTPATH(ByVal param As [Object]) As Boolean
        Return True
    End Function
    Private Sub OpenOUTPUTPATH(ByVal param As [Object])
        ' SaveAs returns the previous path on cancel, so OUTPUTPATH is then unchanged.
        OUTPUTPATH = SaveAs(OUTPUTPATH)
    End Sub

#End Region

#Region "Open Dataset"
    Public ReadOnly Property OpenDATASETCommand() As ICommand
        Get
            Return mOpenDataSetCommand
        End Get
    End Property
    Private Function CanOpenDATASET(ByVal param As [Object]) As Boolean
        Return True
    End Function
    Private Sub OpenDATASET(ByVal param As [Object])

        ' Same pattern as the shapefile, filtered on the dsx extension.
        Dim tmp = OpenFile_shp("DATASET", "dsx", DATASET)
        If DATASET <> tmp Then
            DATASET = tmp
        End If
    End Sub

#End Region

#Region "Open DED"
    Public ReadOnly Property OpenDEDCommand() As ICommand
        Get
            Return mOpenDEDCommand
        End Get
    End Property
    Private Function CanOpenDED(ByVal param As [Object]) As Boolean
        Return True
    End Function
    Private Sub OpenDED(ByVal param As [Object])
        Dim tmp As String = OpenFile_dem(DED)

        If DED <> tmp Then
            DED = tmp
        End If
        ' Called even on cancel, so the DEM permissions always match the current DED value.
        RefreshPermissions()
    End Sub
#End Region

#Region "Refresh Data Spatialization"
    Public ReadOnly Property LoadInfoCommand() As ICommand
        Get
            Return mLoadInfoCommand
        End Get
    End Property
    Private Function CanLoadInfo(ByVal param As [Object]) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Restores settings from a .dsm XML file as written by SaveInfo. Each element is optional, and
    ''' a missing one leaves the current value in place.
    ''' </summary>
    Private Sub LoadInfo(ByVal param As [Object])
        Dim openFD As New OpenFileDialog
        With openFD
            .AddExtension = True
            .CheckPathExists = True
            .CheckFileExists = True
            .DefaultExt = ".dsm"
            .Filter = "Data Spatialization File (*.dsm)|*.dsm|All Files (*.*)|*.*"
            .FilterIndex = 0
            .Title = "Import DataSpatialization Configuration"

        End With
        If openFD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Dim inputtext As String = My.Computer.FileSystem.ReadAllText(openFD.FileName)
            Dim r2mDoc As New System.Xml.XmlDocument
            ' Load treats its argument as a file name or URL, so given XML text it usually throws
            ' and LoadXml then parses the text itself. The file is rejected only when both
            ' attempts fail.
            Try
                r2mDoc.Load(inputtext)
            Catch ex0 As Exception
                Try
                    r2mDoc.LoadXml(inputtext)
                Catch ex1 As Exception
                    MsgBox("The file is not valid.")
                    Return
                End Try
            End Try
            Dim r2mNodes As XmlNodeList
            Dim path As String = ""
            ' The order of these reads matters. PolygonName comes before Aggregate, so the
            ' AGGREGATION setter rebuilds station names from the loaded shapefile. StationName
            ' comes after Aggregate, because setting aggregation to false resets the selection to
            ' "[Index]".
            path = "/DataSpatialization/PolygonName"
            r2mNodes = r2mDoc.SelectNodes(path)
            If r2mNodes.Count <> 0 Then
                SHAPEFILENAME = r2mNodes(0).InnerText
            End If
            path = "/DataSpatialization/DataSetName"
            r2mNodes = r2mDoc.SelectNodes(path)
            If r2mNodes.Count <> 0 Then
                DATASET = r2mNodes(0).InnerText
            End If
            path = "/DataSpatialization/ElevationName"
            r2mNodes = r2mDoc.SelectNodes(path)
            If r2mNodes.Count <> 0 Then
                DED = r2mNodes(0).InnerText
            End If
            path = "/DataSpatialization/StartDate"
            r2mNodes = r2mDoc.SelectNodes(path)
            If r2mNodes.Count <> 0 Then
                ' SaveInfo writes dates as yyyy-MM-dd HH:mm, which CDate reads under any culture.
                STARTDATE = CDate(r2mNodes(0).InnerText)
            End If
            path = "/DataSpatialization/EndDate"
            r2mNodes = r2mDoc.SelectNodes(path)
            If r2mNodes.Count <> 0 Then
                ENDDATE = CDate(r2mNodes(0).InnerText)
            End If
            ' The interpolation setters call RefreshPermissions, and ElevationName is loaded
            ' earlier, so the DEM permissions reflect the loaded elevation file. The UseDEM flags
            ' are not part of the file.
            path = "/DataSpatialization/PrecipInterpol"
            r2mNodes = r2mDoc.SelectNodes(path)
            If r2mNodes.Count <> 0 Then
                SELECTEDINTERPMETHOD_P = r2mNodes(0).InnerText
            End If
            path = "/DataSpatialization/TempInterpol"
            r2mNodes = r2mDoc.SelectNodes(path)
            If r2mNodes.Count <> 0 Then
                SELECTEDINTERPMETHOD_T = r2mNodes(0).InnerText
            End If
            path = "/DataSpatialization/ETPInterpol"
            r2mNodes = r2mDoc.SelectNodes(path)
            If r2mNodes.Count <> 0 Then
                SELECTEDINTERPMETHOD_ETP = r2mNodes(0).InnerText
            End If
            path = "/DataSpatialization/GridSize"
            r2mNodes = r2mDoc.SelectNodes(path)
            If r2mNodes.Count <> 0 Then
                INTERPGRIDSIZE = r2mNodes(0).InnerText
            End If
            path = "/DataSpatialization/Aggregate"
            r2mNodes = r2mDoc.SelectNodes(path)
            If r2mNodes.Count <> 0 Then
                AGGREGATION = r2mNodes(0).InnerText
            End If
            path = "/DataSpatialization/StationName"
            r2mNodes = r2mDoc.SelectNodes(path)
            If r2mNodes.Count <> 0 Then
                SelectedSTATIONNAMES = r2mNodes(0).InnerText
            End If
            path = "/DataSpatialization/OutputPath"
            r2mNodes = r2mDoc.SelectNodes(path)
            If r2mNodes.Count <> 0 Then
                OUTPUTPATH = r2mNodes(0).InnerText
            End If
        End If
    End Sub
#End Region

#Region "Save Data Spatialization"
    Public ReadOnly Property SaveInfoCommand() As ICommand
        Get
            Return mSaveInfoCommand
        End Get
    End Property
    Private Function CanSaveInfo(ByVal param As [Object]) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Writes the same element names that LoadInfo reads, under the root element
    ''' DataSpatialization.
    ''' </summary>
    Private Sub SaveInfo(ByVal param As [Object])
        Dim sFile As String
        Dim saveFD As New System.Windows.Forms.SaveFileDialog
        With saveFD
            .AddExtension = True
            .DefaultExt = ".dsm"
            .Filter = "Data Spatialization File (*.dsm)|*.dsm|All Files (*.*)|*.*"
            .FilterIndex = 0
            .Title = "Export Data Spatialization Configuration"
        End With
        If saveFD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            sFile = saveFD.FileName
        Else
            Return
        End If

        ' A cancelled dialog has already returned above, so this only guards an empty name from an
        ' OK result.
        If Not sFile.Equals("") Then
            ' the save file dialog should check for overwriting existing files.
            ' however assume the user wants to overwrite the file!
            'build the settings
            Dim _settings As New XmlWriterSettings
            _settings.Indent = True
            'create the XmlWriter instance
            Using _writer As XmlWriter = XmlWriter.Create(sFile, _settings)
                'write elements
                _writer.WriteStartDocument()
                _writer.WriteStartElement("DataSpatialization")
                _writer.WriteElementString("PolygonName", SHAPEFILENAME)
                _writer.WriteElementString("DataSetName", DATASET)
                _writer.WriteElementString("ElevationName", DED)
                ' Written as yyyy-MM-dd HH:mm whatever the culture; LoadInfo reads it back with
                ' CDate.
                _writer.WriteElementString("StartDate", STARTDATE.ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture))
                _writer.WriteElementString("EndDate", ENDDATE.ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture))
                _writer.WriteElementString("PrecipInterpol", SELECTEDINTERPMETHOD_P)
                _writer.WriteElementString("TempInterpol", SELECTEDINTERPMETHOD_T)
                _writer.WriteElementString("ETPInterpol", SELECTEDINTERPMETHOD_ETP)
                _writer.WriteElementString("GridSize", INTERPGRIDSIZE)
                ' AGGREGATION yields "True" or "False", which the AGGREGATION setter converts back
                ' when the file is loaded.
                _writer.WriteElementString("Aggregate", AGGREGATION)
                _writer.WriteElementString("StationName", SelectedSTATIONNAMES)
                _writer.WriteElementString("OutputPath", OUTPUTPATH)

                _writer.WriteEndElement()
                _writer.WriteEndDocument()
            End Using 'dispose the _writer instance
        End If
    End Sub
#End Region

    Private Function CanHelp(ByVal param As [Object]) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' param is the resource key. A missing key, or a resource that is not an ImageSource, leaves
    ''' HelpImage as Nothing.
    ''' </summary>
    Private Sub HelpImageComm(ByVal param As [Object])
        HelpImage = TryCast(System.Windows.Application.Current.Resources(param.ToString()), ImageSource)
    End Sub

    Public ReadOnly Property HelpCommand() As ICommand
        Get
            Return mHelpCommand
        End Get
    End Property

#End Region

#Region "Methods for tasks"

    ''' <summary>
    ''' Runs on a worker task. It validates the inputs, writes the scripts and settings to the temp
    ''' folder and runs Rscript to completion. It then puts the log and any error into ResultsString
    ''' and marks the run as ended on every path.
    ''' </summary>
    Public Sub CreateDataSpatial()
        ResultsString = ""
        Dim validationresult As String = Validations()
        ' On a validation failure the message is shown and the running state cleared before any
        ' file is written or any process started.
        If validationresult <> String.Empty Then
            ValidationMessage = validationresult
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
            Exit Sub
        End If
        'Set ENVIRONMENTAL paths
        Dim TempScriptspath As String = IO.Path.GetTempPath()
        Dim prevdir As String = Directory.GetCurrentDirectory()
        Try
            My.Computer.FileSystem.WriteAllBytes(TempScriptspath & "interface_RS_functions.r", My.Resources.interface_RS_functions, False)
            My.Computer.FileSystem.WriteAllBytes(TempScriptspath & "DS_module_script.r", My.Resources.DS_module_script, False)
            My.Computer.FileSystem.WriteAllBytes(TempScriptspath & "preliminary_analysis_functions.r", My.Resources.preliminary_analysis_functions, False)
            My.Computer.FileSystem.WriteAllBytes(TempScriptspath & "DS_support_functions.r", My.Resources.DS_support_functions, False)

            ' Each line sets one R setting. Strings are quoted exactly as given, so paths pass
            ' verbatim, and the file sits next to the scripts in the temp folder.
            Using sw As IO.StreamWriter = New StreamWriter(TempScriptspath + ".Renviron", False)
                sw.WriteLine("fName.polygons = """ + SHAPEFILENAME + """")
                sw.WriteLine("fName.dataset = """ + DATASET + """")
                sw.WriteLine("kEPSG.data = NULL")
                sw.WriteLine("fName.elevation = """ + DED + """")
                sw.WriteLine("kEPSG.elevation = NULL")
                ' A start equal to today's midnight (the form's default) or to the second compared
                ' date is sent as an empty date. Otherwise it is written as day-month-year
                ' hour:minute without zero padding, so 5 March 2020 14:07 becomes "5-3-2020 14:7".
                If STARTDATE = Microsoft.VisualBasic.Now.Date Or STARTDATE = CDate("#12:00:00 AM#") Then
                    sw.WriteLine("date.start = """"")
                Else
                    sw.WriteLine("date.start = """ & STARTDATE.Day & "-" & STARTDATE.Month & "-" & STARTDATE.Year & " " & STARTDATE.Hour & ":" & STARTDATE.Minute & """")
                End If

                If ENDDATE = Microsoft.VisualBasic.Now.Date Or ENDDATE = CDate("#12:00:00 AM#") Then
                    sw.WriteLine("date.end = """"")
                Else
                    sw.WriteLine("date.end = """ & ENDDATE.Day & "-" & ENDDATE.Month & "-" & ENDDATE.Year & " " & ENDDATE.Hour & ":" & ENDDATE.Minute & """")
                End If
                ' With the defaults this writes interpol.methods = c(P="No interpolation", T="No
                ' interpolation", ETP="No interpolation").
                sw.WriteLine("interpol.methods = c(P=""" + SELECTEDINTERPMETHOD_P + """, T=""" + SELECTEDINTERPMETHOD_T + """, ETP=""" + SELECTEDINTERPMETHOD_ETP + """)")
                sw.WriteLine("use.elevation = c(P=as.logical(""" & mUseDEMChecked_P & """), T=as.logical(""" & mUseDEMChecked_T & """), ETP=as.logical(""" & mUseDEMChecked_ETP & """))")
                ' Written unquoted, so R must accept it as a numeric literal; Validations only
                ' checks it against .NET number parsing.
                sw.WriteLine("gridsize = " + INTERPGRIDSIZE)
                sw.WriteLine("kAggregate = as.logical(""" & mAGGREGATION & """)")
                If SelectedSTATIONNAMES = "" Then
                    sw.WriteLine("vs.names = ""[Index]""")
                Else
                    sw.WriteLine("vs.names = """ + SelectedSTATIONNAMES + """")
                End If
                ' For example, C:\out\result.dsx gives outputDir = "C:\out" and outputName =
                ' "result.dsx".
                sw.WriteLine("outputDir = """ + Path.GetDirectoryName(OUTPUTPATH) + """")
                sw.WriteLine("outputName = """ + Path.GetFileName(OUTPUTPATH) + """")
            End Using
            'delete existent file
            Dim fileout As String = IO.Path.Combine(IO.Path.GetDirectoryName(OUTPUTPATH), "spatialization.log")
            If IO.File.Exists(fileout) Then
                Try
                    IO.File.Delete(fileout)
                Catch ex As Exception

                End Try

            End If

            ' Searches every subfolder of the configured R folder and uses the first Rscript.exe
            ' found. A missing folder throws and is handled by the Catch below.
            Dim files() As String = Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", SearchOption.AllDirectories)
            If files.Length > 0 Then
                ' The working directory is switched to the temp folder, so Rscript runs where the
                ' scripts and settings were written. It is restored afterwards on both the normal
                ' and the exception path.
                Directory.SetCurrentDirectory(TempScriptspath)

                newProc = New Process()
                newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                newProc.StartInfo.FileName = files(0)
                newProc.StartInfo.Arguments = """" & TempScriptspath & "DS_module_script.r"""
                newProc.Start()
                ' Blocks this worker task until R exits or Close kills it. ExitCode is read before
                ' Dispose releases the process.
                newProc.WaitForExit()
                Dim ExitCode As Integer = newProc.ExitCode
                newProc.Dispose()


                ' The exit code is reported also when no log file exists.
                If IO.File.Exists(fileout) Then
                    ' The final log replaces whatever the poller last copied.
                    ResultsString = IO.File.ReadAllText(fileout)
                End If

                If ExitCode <> 0 Then
                    ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & ExitCode
                End If
                Directory.SetCurrentDirectory(prevdir)
            Else
                ResultsString = vbCrLf & My.Settings.RFolder & "\bin\Rscript.exe" + "not found. Something is wrong. Please update R folder."
            End If

        Catch ex As Exception
            ' A missing R folder, a failed write or start ends the run with its message.
            Directory.SetCurrentDirectory(prevdir)
            ' The error text is appended to any log that was already shown.
            ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
        End Try

        ' Reached on every branch; this also ends the ReadFileInTime loop.
        mIsNotCreating = True
        RaisePropertyChanged("IsCreating")
    End Sub

    ''' <summary>
    ''' Close always returns True, so the message and the idle state are always set.
    ''' CreateDataSpatial sets the idle state again once WaitForExit returns.
    ''' </summary>
    Public Sub StopCreating()
        If Close() Then
            ValidationMessage = "Process stopped by user."
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
        End If
    End Sub

#End Region

#Region "Methods used in this class"
    ''' <summary>
    ''' Derives the DEM checkbox enable and check flags from DED and the three interpolation
    ''' selections. With no elevation file, all flags are cleared. Otherwise a method in the listed
    ''' set clears and disables that variable's checkbox. Any other method enables it and leaves its
    ''' checked state unchanged. For example, with DED set and ETP at "Universal Kriging", the ETP
    ''' checkbox becomes enabled. P additionally excludes "Kriging".
    ''' </summary>
    Private Sub RefreshPermissions()
        ' ETP

        If DED = "" Then
            mUseDEMChecked_ETP = False
            mUseDEMChecked_T = False
            mUseDEMChecked_P = False

            mIsUseDEMEnabled_ETP = False
            mIsUseDEMEnabled_T = False
            mIsUseDEMEnabled_P = False
        ElseIf DED <> "" Then
            If mSELECTEDINTERPMETHOD_ETP = "No interpolation" Or mSELECTEDINTERPMETHOD_ETP = "Thiessen" Or _
            mSELECTEDINTERPMETHOD_ETP = "IDW | exponent = 1" Or mSELECTEDINTERPMETHOD_ETP = "IDW | exponent = 2" Then
                mUseDEMChecked_ETP = False
                mIsUseDEMEnabled_ETP = False
            Else
                mIsUseDEMEnabled_ETP = True
            End If

            ' P

            If mSELECTEDINTERPMETHOD_P = "No interpolation" Or mSELECTEDINTERPMETHOD_P = "Thiessen" Or mSELECTEDINTERPMETHOD_P = "Kriging" Or _
            mSELECTEDINTERPMETHOD_P = "IDW | exponent = 1" Or mSELECTEDINTERPMETHOD_P = "IDW | exponent = 2" Then
                mUseDEMChecked_P = False
                mIsUseDEMEnabled_P = False
            Else
                mIsUseDEMEnabled_P = True
            End If

            ' T

            If mSELECTEDINTERPMETHOD_T = "No interpolation" Or mSELECTEDINTERPMETHOD_T = "Thiessen" Or _
            mSELECTEDINTERPMETHOD_T = "IDW | exponent = 1" Or mSELECTEDINTERPMETHOD_T = "IDW | exponent = 2" Then
                mUseDEMChecked_T = False
                mIsUseDEMEnabled_T = False
            Else
                mIsUseDEMEnabled_T = True
            End If
        End If
        ' Notifications are raised here because the backing fields were changed directly rather
        ' than through the property setters.
        RaisePropertyChanged("UseDEMChecked_ETP")
        RaisePropertyChanged("UseDEMChecked_T")
        RaisePropertyChanged("UseDEMChecked_P")

        RaisePropertyChanged("IsUseDEMEnabled_ETP")
        RaisePropertyChanged("IsUseDEMEnabled_T")
        RaisePropertyChanged("IsUseDEMEnabled_P")
    End Sub

    ''' <summary>
    ''' Returns the message of the first failing check, or an empty string when all pass. The checks
    ''' run in the order below, so only one problem is reported at a time.
    ''' </summary>
    Private Function Validations() As String
        'Check Filenames
        Dim result As String = String.Empty
        If IO.File.Exists(SHAPEFILENAME) = False Then
            result = "Shapefile is not correct."
            Return result
        End If
        If IO.File.Exists(DATASET) = False Then
            result = "Dataset is not correct."
            Return result
        End If
        ' Only emptiness is checked; the output directory itself is not tested.
        If OUTPUTPATH = "" Then
            result = "You need to indicate a output file."
            Return result
        End If

        'CHECK PRECIPITATION - TEMPERATURE - EVAPOTRANSPIRATION INTERPOLATION METHODS
        If SELECTEDINTERPMETHOD_P = "" Then
            result = "You need to indicate an interpolation method for P."
            Return result
        End If
        ' The Universal Kriging checks for T and ETP come before their empty checks. With
        ' elevation present, Universal Kriging passes for T and ETP but never for P.
        If SELECTEDINTERPMETHOD_P = "Universal Kriging" Then
            result = "Universal Kriging should not be used for P."
            Return result
        End If
        If SELECTEDINTERPMETHOD_T = "Universal Kriging" And DED = "" Then
            result = "Universal Kriging can only be used if elevation data is provided"
            Return result
        End If
        If SELECTEDINTERPMETHOD_ETP = "Universal Kriging" And DED = "" Then
            result = "Universal Kriging can only be used if elevation data is provided"
            Return result
        End If
        If SELECTEDINTERPMETHOD_T = "" Then
            result = "You need to indicate an interpolation method for T."
            Return result
        End If
        If SELECTEDINTERPMETHOD_ETP = "" Then
            result = "You need to indicate an interpolation method for ETP."
            Return result
        End If

        'CHECK INTERPOLATION GRID CELL SIZE AND NEXT DAY
        If INTERPGRIDSIZE = "" Then
            result = "Interpolation grid cell size can not left blanck."
            Return result
        End If
        Try
            Dim cellsize As Double = Convert.ToDouble(INTERPGRIDSIZE)
        Catch ex As Exception
            result = "Interpolation grid cell size should be a number."
            Return result
        End Try

        'No errors detected
        Return result
    End Function


    ''' <summary>
    ''' Polls the log in the output folder about once per second while a run is active and copies it
    ''' into ResultsString. The loop checks the clock continuously rather than sleeping. It ends
    ''' when CreateDataSpatial or StopCreating sets mIsNotCreating, or when Close sets mkillProcess.
    ''' </summary>
    Public Sub ReadFileInTime()
        Dim nextRead As DateTime = DateTime.Now
        nextRead = nextRead.AddSeconds(1)
        While mIsNotCreating = False
            If mkillProcess = True Then
                Exit While
            End If
            If DateTime.Now > nextRead Then
                'read file
                Dim fileout As String = IO.Path.Combine(IO.Path.GetDirectoryName(OUTPUTPATH), "spatialization.log")
                If IO.File.Exists(fileout) Then
                    ' A read that throws, for example while R holds the file, is ignored and
                    ' retried on the next tick.
                    Try
                        ResultsString = IO.File.ReadAllText(fileout)
                    Catch ex As Exception

                    End Try
                End If
                ' The next time advances from the previous target, not from now. After a delay,
                ' several reads can therefore happen back to back until it catches up.
                nextRead = nextRead.AddSeconds(1)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Shows an open dialog for elevation and raster files and returns the chosen path, or
    ''' defaultfile when cancelled.
    ''' </summary>
    Function OpenFile_dem(ByVal defaultfile As String) As String
        Dim openFD As New OpenFileDialog
        With openFD
            .AddExtension = True
            .Filter = "Terrain file (*.tif,*.csv,...)|*.tif;*.csv;*.xyz;*.txt " _
                      & "|CSV file (*.csv)|*.csv" _
                      & "|GRID file (*.grd)|*.grd" _
                      & "|BITMAP file (*.bmp)|*.bmp" _
                      & "|DAT file (*.dat)|*.dat" _
                      & "|GIF file (*.gif)|*.gif" _
                      & "|IMAGE file (*.img)|*.img" _
                      & "|ASCII file (*.asc)|*.asc" _
                      & "|ASCII file (*.txt)|*.txt" _
                      & "|XYZ file (*.xyz)|*.xyz|All Files (*.*)|*.*"

            .FilterIndex = 0
            .Title = "RS GIS - Open File"
        End With


        If openFD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Return openFD.FileName
        End If
        Return defaultfile
    End Function

    ''' <summary>
    ''' Builds a two-entry filter from type and ext: type "DATASET" with ext "dsx" gives "DATASET
    ''' (*.dsx)|*.dsx|All Files (*.*)|*.*". Returns defaultfile when cancelled.
    ''' </summary>
    Function OpenFile_shp(ByVal type As String, ByVal ext As String, ByVal defaultfile As String) As String
        Dim openFD As New OpenFileDialog
        With openFD
            .AddExtension = True
            .DefaultExt = ext
            .Filter = type + " (*." + ext + ")|*." + ext _
                      & "|All Files (*.*)|*.*"
            .FilterIndex = 0
            .Title = "RS GIS - Open File"
        End With

        If openFD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Return openFD.FileName
        End If
        Return defaultfile
    End Function

    ''' <summary>
    ''' Returns the chosen folder, or defaultpath when cancelled.
    ''' </summary>
    Function OpenDirectory(ByVal defaultpath As String) As String
        Dim folderFD As New FolderBrowserDialog
        With folderFD
            .Description = "Output Directory"
        End With
        If folderFD.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Return folderFD.SelectedPath
        End If
        Return defaultpath
    End Function

    ''' <summary>
    ''' Save dialog offering .dsx or .csv names; returns defaultpath when cancelled.
    ''' </summary>
    Function SaveAs(ByVal defaultpath As String) As String
        Dim saveFD As New SaveFileDialog
        With saveFD
            .AddExtension = True
            .DefaultExt = "dsx"
            .Filter = "RS Database (*.dsx) + text file (*.dst)|*.dsx" _
                      & "|CSV (*.csv) + text file (*.txt)|*.csv"

            .FilterIndex = 0
            .Title = "RS GIS CSV import - Save dataset as"
        End With

        If saveFD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Return saveFD.FileName
        End If
        Return defaultpath
    End Function

    ''' <summary>
    ''' Lists the attribute fields of a shapefile, with "[Index]" first and then each column of the
    ''' .dbf next to it. For example, C:\data\basins.shp reads C:\data\basins.dbf. Without that file
    ''' only "[Index]" is returned.
    ''' </summary>
    Private Function CheckFields(ByVal file As String) As List(Of String)
        Dim lstAtt As New List(Of String)
        lstAtt.Add("[Index]")
        file = IO.Path.GetDirectoryName(file) & "\" & IO.Path.GetFileNameWithoutExtension(file) & ".dbf"
        If IO.File.Exists(file) = True Then
            ' The table is copied to a fixed name in the temp folder, overwriting any earlier
            ' copy, and queried there. The Jet dBase provider treats the folder as the database
            ' and the file name as the table.
            Dim dbffile As String = System.IO.Path.GetTempPath & "rdbf.dbf"

            IO.File.Copy(file, dbffile, True)
            Dim constr As OleDbConnectionStringBuilder = New OleDbConnectionStringBuilder()
            constr.DataSource = Path.GetDirectoryName(dbffile)
            constr.Provider = "Microsoft.Jet.OLEDB.4.0"
            constr.Add("Extended Properties", "dBase III")

            Dim conn As OleDbConnection = New OleDbConnection()
            conn.ConnectionString = constr.ConnectionString
            Using (conn)
                Dim cmd As New OleDbCommand
                cmd.Connection = conn

                Using (cmd)
                    cmd.CommandText = "SELECT * FROM " & System.IO.Path.GetFileName(dbffile)
                    conn.Open()
                    Dim table As New DataTable
                    ' Loading the reader fills the rows as well, though only the column names are
                    ' used.
                    table.Load(cmd.ExecuteReader)
                    For i = 0 To table.Columns.Count - 1
                        lstAtt.Add(table.Columns(i).ColumnName)
                    Next
                End Using
            End Using
        End If
        Return lstAtt
    End Function

#End Region

End Class
