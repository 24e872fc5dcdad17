' A WPF view model collects settings for a hypsometric curve, writes them with two embedded R
' scripts into the temp folder, and runs Rscript.exe from the configured R folder as a hidden
' process. Create starts two background tasks at once. HypsometricCurve validates, writes the
' files, runs R and waits for it to exit. ReadFileInTime polls the run's log in the output folder
' once a second and copies it into ResultsString. The two tasks share mIsNotCreating, which Create
' clears and HypsometricCurve sets back when it finishes; Close kills the process and sets
' mkillProcess so the polling loop exits.
Imports System.Windows.Input
Imports System.Windows.Media
Imports TeREsA.ImportExport
Imports System.Windows
Imports System.IO
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Data
Imports System.Threading.Tasks

Public Class HypsometricCurveViewModel
    Inherits ViewModelBase

    Private mCreateCommand As ICommand
    Private mOpenOUTPUTPATHCommand As ICommand
    Private mOpenINPUTFILECommand As ICommand

    ''' <summary>
    ''' Default values shown in the form. They are passed to the R script as text, and the cell
    ''' sizes are only checked for being non-empty.
    ''' </summary>
    Private mBasin_Name As String = "Basin"
    Private mCELL_SIZE_X As String = "25"
    Private mCELL_SIZE_Y As String = "25"
    Private mRemove_Null As Boolean = False

    Private mCSV_SEP_DATA As String = ","
    Private mColumn_Elevation As String = "Z"

    Private mINPUTFILENAME As String = ""
    Private mOUTPUTPATH As String


    Private mValidationMessage As String = String.Empty
    ''' <summary>
    ''' True while idle. Create clears it, and HypsometricCurve sets it again on every exit path.
    ''' The polling loop runs only while it is False, and CanCreate refuses a second run until it is
    ''' True again.
    ''' </summary>
    Private mIsNotCreating As Boolean = True
    Private mIsNotLoadingParam As Boolean = True
    Private mResults As String = String.Empty
    ''' <summary>
    ''' Only Close sets this to True, and nothing here resets it. After Close, any later polling
    ''' loop exits on its first pass.
    ''' </summary>
    Private mkillProcess As Boolean = False
    Private mHelpImage As ImageSource
    Private mHelpCommand As ICommand
    Private mR2M As TeREsAViewModel
    ''' <summary>
    ''' Stays Nothing until the first run starts. Close's Kill call on Nothing, or on a disposed
    ''' process, throws into the inner catch.
    ''' </summary>
    Private newProc As System.Diagnostics.Process

    Public Sub New(ByVal r2m As TeREsAViewModel)
        mR2M = r2m
        mCreateCommand = New RelayCommand(Of Object)(AddressOf Create, AddressOf CanCreate)
        mOpenOUTPUTPATHCommand = New RelayCommand(Of Object)(AddressOf OpenOUTPUTPATH, AddressOf CanOpenOUTPUTPATH)
        mOpenINPUTFILECommand = New RelayCommand(Of Object)(AddressOf OpenINPUTFILE, AddressOf CanOpenINPUTFILE)
        mkillProcess = False
        ResultsString = String.Empty
        mHelpCommand = New RelayCommand(Of Object)(AddressOf HelpImageComm, AddressOf CanHelp)
    End Sub

    ''' <summary>
    ''' Kills newProc, the run this view started. It also sets mkillProcess so the ReadFileInTime
    ''' loop stops. Errors are swallowed and the result is always True.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            Try
                newProc.Kill()
            Catch ex As Exception

            End Try
            mkillProcess = True
        Catch ex As Exception

        End Try
        Return True
    End Function

    Public Property INPUTFILENAME As String
        Get
            Return mINPUTFILENAME
        End Get
        Set(value As String)
            mINPUTFILENAME = value
            RaisePropertyChanged("INPUTFILENAME")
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


    Public Property Basin_Name As String
        Get
            Return mBasin_Name
        End Get
        Set(value As String)
            mBasin_Name = value
            RaisePropertyChanged("Basin_Name")
        End Set
    End Property
    Public Property CELL_SIZE_X As String
        Get
            Return mCELL_SIZE_X
        End Get
        Set(value As String)
            mCELL_SIZE_X = value
            RaisePropertyChanged("CELL_SIZE_X")
        End Set
    End Property

    Public Property CELL_SIZE_Y As String
        Get
            Return mCELL_SIZE_Y
        End Get
        Set(value As String)
            mCELL_SIZE_Y = value
            RaisePropertyChanged("CELL_SIZE_Y")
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

    Public Property Column_Elevation As String
        Get
            Return mColumn_Elevation
        End Get
        Set(value As String)
            mColumn_Elevation = value
            RaisePropertyChanged("Column_Elevation")
        End Set
    End Property

    Public Property Remove_Null As Boolean
        Get
            Return mRemove_Null
        End Get
        Set(value As Boolean)
            mRemove_Null = value
            RaisePropertyChanged("Remove_Null")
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
    ''' Returns True while no run is in progress and False during a run. It mirrors mIsNotCreating,
    ''' and every change to that field raises this name.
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
    Public Property HelpImage As ImageSource
        Get
            Return mHelpImage
        End Get
        Set(value As ImageSource)
            mHelpImage = value
            RaisePropertyChanged("HelpImage")
        End Set
    End Property
    ''' <summary>
    ''' These return resource keys rather than text. The view passes them to HelpCommand, and
    ''' HelpImageComm looks them up in the application resources.
    ''' </summary>
    Public ReadOnly Property Help_HH_DEM As String
        Get
            Return "Help_HH_DEM"
        End Get
    End Property
    Public ReadOnly Property Help_HH_BassinName As String
        Get
            Return "Help_HH_BassinName"
        End Get
    End Property
    Public ReadOnly Property Help_HH_RemoveNA As String
        Get
            Return "Help_HH_RemoveNA"
        End Get
    End Property
    Public ReadOnly Property Help_HH_Create As String
        Get
            Return "Help_HH_Create"
        End Get
    End Property
    Public ReadOnly Property CreateCommand As ICommand
        Get
            Return mCreateCommand
        End Get
    End Property

    ''' <summary>
    ''' A run can start only when the parent view model reports the R libraries are available and no
    ''' run is active. For example, AreRLibraries True with a run in progress gives False.
    ''' </summary>
    Private Function CanCreate(ByVal param As Object) As Boolean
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
    Private Sub Create(ByVal param As Object)
        ValidationMessage = String.Empty
        ' This must be cleared before ReadFileInTime starts. Otherwise that loop would find the
        ' condition already false and return at once, and the log would not be shown until the run
        ' ends.
        mIsNotCreating = False
        RaisePropertyChanged("IsCreating")
        ' The two tasks start with no ordering between them. The poller may read before R creates
        ' the log, and in that case it just skips that read.
        Task.Factory.StartNew(AddressOf ReadFileInTime)
        Task.Factory.StartNew(AddressOf HypsometricCurve)
    End Sub

    Public ReadOnly Property OpenOUTPUTPATHCommand As ICommand
        Get
            Return mOpenOUTPUTPATHCommand
        End Get
    End Property

    Private Function CanOpenOUTPUTPATH(ByVal param As Object) As Boolean
        Return True
    End Function
    Private Sub OpenOUTPUTPATH(ByVal param As Object)
        Dim ie As New ImportExport
        OUTPUTPATH = ie.OpenDirectory(OUTPUTPATH)

    End Sub

    Public ReadOnly Property OpenINPUTFILECommand As ICommand
        Get
            Return mOpenINPUTFILECommand
        End Get
    End Property

    Private Function CanOpenINPUTFILE(ByVal param As Object) As Boolean
        Return True
    End Function
    Private Sub OpenINPUTFILE(ByVal param As Object)
        ' OpenFile_csv returns the passed name when the dialog is cancelled. The comparison
        ' therefore avoids a change notification when nothing changed.
        Dim newFile As String = Me.OpenFile_csv(INPUTFILENAME)
        If INPUTFILENAME <> newFile Then
            INPUTFILENAME = newFile
        End If
    End Sub

    Private Function CanHelp(ByVal param As Object) As Boolean

        Return True
    End Function
    Public ReadOnly Property HelpCommand As ICommand
        Get


            Return mHelpCommand
        End Get
    End Property

    Private Sub HelpImageComm(ByVal param As Object)
        ' TryCast yields Nothing when the key is missing or is not an ImageSource, which clears
        ' the shown help image.
        HelpImage = TryCast(Application.Current.Resources(param.ToString()), ImageSource)

    End Sub
    ''' <summary>
    ''' Runs on a background task started by Create. A validation failure restores the idle flag and
    ''' returns before any file is written.
    ''' </summary>
    Public Sub HypsometricCurve()
        ResultsString = ""
        Dim messages As String = Validations()
        If messages <> String.Empty Then
            ValidationMessage = messages
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
            Return
        End If

        ' GetTempPath ends with a directory separator, so the file names below are appended
        ' directly.
        Dim pathRfiles = Path.GetTempPath()
        Dim currentDir As String = Directory.GetCurrentDirectory
        Try
            ' With append set to False, each run overwrites the copies written by the previous
            ' run.
            My.Computer.FileSystem.WriteAllBytes(
                    pathRfiles & "MELRARIO_Lib.r", My.Resources.MELRARIO_Lib, False)
            My.Computer.FileSystem.WriteAllBytes(
                    pathRfiles & "Hypsometric_Curve_Computing_script.r", My.Resources.Hypsometric_Curve_Computing_script, False)

            ' Writes one key = "value" line per setting. For example, Remove_Null set to True
            ' gives remove_null = "1", and False gives "0".
            Using oFile_Renviron As New StreamWriter(pathRfiles & "Hypsometric_Curve.Renviron", False)
                oFile_Renviron.WriteLine("dem_path = " & """" & INPUTFILENAME & """")
                oFile_Renviron.WriteLine("output_dir = " & """" & OUTPUTPATH & """")
                oFile_Renviron.WriteLine("basin_name = " & """" & Basin_Name & """")
                oFile_Renviron.WriteLine("cell_size_X = " & """" & CELL_SIZE_X & """")
                oFile_Renviron.WriteLine("cell_size_Y = " & """" & CELL_SIZE_Y & """")
                oFile_Renviron.WriteLine("remove_null = " & """" & If(Remove_Null, "1", "0") & """")
                oFile_Renviron.WriteLine("sep.data = " & """" & CSV_SEP_DATA & """")
                oFile_Renviron.WriteLine("altitude_col = " & """" & Column_Elevation & """")
            End Using

            ' The old log is deleted first so the poller does not show the previous run's output.
            ' If deletion fails, the file is left and later overwritten or shown as-is.
            Dim logFile As String = OUTPUTPATH & "\Hypsometric_Curve.log"
            If File.Exists(logFile) = True Then
                Try
                    File.Delete(logFile)
                Catch ex As Exception
                End Try
            End If
            ' Searches all subfolders and uses the first match. If the folder does not exist,
            ' GetFiles throws and the catch below reports it.
            Dim files() As String = Directory.GetFiles(My.Settings.RFolder, "Rscript.exe",
                                                   SearchOption.AllDirectories)

            If files.Length > 0 Then
                ' The current directory is process-wide. It is switched to the temp folder holding
                ' the scripts and .Renviron file, then restored on both the success and error
                ' paths.
                Directory.SetCurrentDirectory(pathRfiles)
                newProc = New System.Diagnostics.Process()
                newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                newProc.StartInfo.FileName = files(0)
                newProc.StartInfo.Arguments = """" & pathRfiles & "Hypsometric_Curve_Computing_script.r" & """"
                newProc.Start()
                ' This blocks the background task until R exits, while ReadFileInTime keeps
                ' refreshing ResultsString.
                newProc.WaitForExit()
                Dim ExitCode As Integer = newProc.ExitCode
                newProc.Dispose()


                ' A final read after exit picks up any lines written after the last one-second
                ' poll.
                If File.Exists(logFile) = True Then
                    ResultsString = File.ReadAllText(logFile)
                End If
                ' A nonzero exit code is reported also when the script wrote no log.
                If (ExitCode <> 0) Then
                    ResultsString &= "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & ExitCode
                End If
                Directory.SetCurrentDirectory(currentDir)
            Else
                ResultsString = vbCrLf & My.Settings.RFolder & "\bin\Rscript.exe not found. Something is wrong. Please update R folder."
            End If
        Catch ex As Exception
            ' A missing R folder, a failed write or start ends the run with its message.
            Directory.SetCurrentDirectory(currentDir)
            ResultsString &= "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
        End Try
        ' Resetting the flag re-enables CanCreate and ends the ReadFileInTime loop.
        mIsNotCreating = True
        RaisePropertyChanged("IsCreating")
    End Sub
    ''' <summary>
    ''' Reports only the first missing value, checked in the order input file, output folder, X
    ''' size, Y size. An empty result means all checks passed. VB string equality treats Nothing as
    ''' "", so an OUTPUTPATH that was never set also fails here.
    ''' </summary>
    Private Function Validations() As String
        Dim messages As String = String.Empty
        If INPUTFILENAME = "" Then
            messages = "You need to indicate an input file."
            Return messages
        End If
        If OUTPUTPATH = "" Then
            messages = "You need to indicate an output folder."
            Return messages
        End If
        If CELL_SIZE_X = "" Then
            messages = "You need to indicate the cell size in the X direction."
            Return messages
        End If
        If CELL_SIZE_Y = "" Then
            messages = "You need to indicate the cell size in the Y direction."
            Return messages
        End If
        Return messages
    End Function

    ''' <summary>
    ''' The loop checks the clock on every pass instead of sleeping. nextRead advances one second
    ''' from its previous target, not from now. For example, starting at t=0 gives reads just after
    ''' t=1, t=2 and so on until the run ends or Close is called.
    ''' </summary>
    Public Sub ReadFileInTime()
        Dim nextRead As DateTime = DateTime.Now
        nextRead = nextRead.AddSeconds(1)
        While mIsNotCreating = False
            If mkillProcess Then
                Exit While
            End If
            If DateTime.Compare(DateTime.Now, nextRead) > 0 Then
                Dim logFile As String = OUTPUTPATH & "\Hypsometric_Curve.log"
                If File.Exists(logFile) = True Then
                    Try
                        ' The read can fail while R holds the file open. The failure is ignored
                        ' and the next tick tries again.
                        ResultsString = File.ReadAllText(logFile)
                    Catch ex As Exception
                    End Try
                End If
                nextRead = nextRead.AddSeconds(1)
            End If

        End While

    End Sub
    ''' <summary>
    ''' Returns "[Index]" followed by the column names of the .dbf file beside the given path. If no
    ''' such file exists, the list holds only "[Index]".
    ''' </summary>
    Private Function CheckFields(dbfFile As String) As List(Of String)
        Dim fields As New List(Of String)
        fields.Add("[Index]")
        ' Swaps the extension for .dbf in the same folder. For example, C:\data\dem.shp becomes
        ' C:\data\dem.dbf.
        dbfFile = Path.GetDirectoryName(dbfFile) & "\" & Path.GetFileNameWithoutExtension(dbfFile) & ".dbf"
        If File.Exists(dbfFile) = False Then
            Return fields
        End If

        Dim sFileName As String = Path.GetTempPath() & "rdbf.dbf"
        ' The file is copied over a fixed temp name. The Jet dBase provider treats the folder as
        ' the data source and the file name as the table.
        File.Copy(dbfFile, sFileName, True)
        Dim cnstr = New OleDb.OleDbConnectionStringBuilder()
        cnstr.DataSource = Path.GetDirectoryName(sFileName)
        cnstr.Provider = "Microsoft.Jet.OLEDB.4.0"
        cnstr.Add("Extended Properties", "dBase III")
        Using cn = New OleDb.OleDbConnection() With {.ConnectionString = cnstr.ConnectionString}
            Using cmd = New OleDb.OleDbCommand() With {.Connection = cn}
                cmd.CommandText = "SELECT * FROM " & Path.GetFileName(sFileName)
                cn.Open()
                Dim dt = New DataTable()
                dt.Load(cmd.ExecuteReader())
                For cc As Integer = 0 To dt.Columns.Count - 1
                    fields.Add(dt.Columns(cc).ColumnName)
                Next
            End Using
        End Using
        Return fields
    End Function

    ''' <summary>
    ''' Returns the chosen path, or defaultfile unchanged if the dialog is cancelled.
    ''' </summary>
    Public Function OpenFile_csv(ByVal defaultfile As String) As String
        Dim ofd As New System.Windows.Forms.OpenFileDialog()
        ofd.AddExtension = True
        ofd.Filter = "All Files (*.*) |*.*|CSV file |*.csv|ADF |*.adf|ASCII |*.asc|Bitmap |*.bmp|DAT |*.dat|Graphic Interchange Format |*.gif|GRID |*.grd|Image |*.img|Portable Network Graphics |*.png|TIFF |*.tif|XYZ |*.xyz"

        ofd.FilterIndex = 0
        ofd.Title = "DEM - Open File"
        If ofd.ShowDialog() = Forms.DialogResult.OK Then
            Return ofd.FileName
        Else
            Return defaultfile
        End If
    End Function

End Class
