' Backs a CSV import dialog. It holds the coordinate and data file paths, the units, the
' interpolation methods, the separator and the output path that the view binds to. Create clears
' mIsNotCreating and starts two tasks. CreateCSVImport validates the inputs, writes two R scripts
' and a csvi.Renviron settings file to the temp folder, runs Rscript.exe hidden and waits for it.
' ReadFileInTime meanwhile re-reads the log beside the output into ResultsString about once a
' second. The shared flag mIsNotCreating gates CanCreate and ends the poller when the run resets
' it; Close ends the poller through mkillProcess.
Imports System.Data.OleDb
Imports System.Linq
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Diagnostics
Imports System.IO
Imports System.Windows
Imports System.Windows.Media

Public Class CSVImportViewModel
    Inherits ViewModelBase

    Private mCreateCommand As System.Windows.Input.ICommand
    Private mLoadParamCommand As System.Windows.Input.ICommand
    Private mOpenCOORDFILECommand As System.Windows.Input.ICommand
    Private mOpenOUTPUTPATHCommand As System.Windows.Input.ICommand
    Private mOpenDATAFILECommand As System.Windows.Input.ICommand

    Private mOpenDEDCommand As System.Windows.Input.ICommand

    ''' <summary>
    ''' Validations checks both paths with File.Exists before any run, so the empty start fails with
    ''' a message.
    ''' </summary>
    Private mCOORDFILENAME As String = ""
    Private mDATAFILENAME As String = ""

    ''' <summary>
    ''' It starts as Nothing, which the VB string comparison in Validations treats as equal to "",
    ''' so an unset output path fails validation.
    ''' </summary>
    Private mOUTPUTPATH As String
    ''' <summary>
    ''' These three option lists feed the unit and interpolation choices; the chosen strings are
    ''' written verbatim into the R settings file.
    ''' </summary>
    Private mUnitP_Enum As List(Of String)
    Private mUnitT_Enum As List(Of String)
    Private mInterpolMethod_Enum As List(Of String)
    Private mUNIT_P As String
    Private mUNIT_T As String
    Private mUNIT_ETP As String
    Private mINTERPOLMETHOD_P As String
    Private mINTERPOLMETHOD_T As String
    Private mINTERPOLMETHOD_ETP As String
    ''' <summary>
    ''' Written as sep.data; Validations rejects an empty value.
    ''' </summary>
    Private mCSV_SEP_DATA As String = ";"

    Private mValidationMessage As String = String.Empty
    ''' <summary>
    ''' True while idle. CanCreate, IsCreating and the ReadFileInTime loop read it, and only Create
    ''' and CreateCSVImport change it.
    ''' </summary>
    Private mIsNotCreating As Boolean = True

    Private mIsNotLoadingParam As Boolean = True

    Private mResults As String = String.Empty

    ''' <summary>
    ''' Only Close sets this to True and only the constructor sets it to False, so after Close any
    ''' later poller exits on its first pass.
    ''' </summary>
    Private mkillProcess As Boolean = False

    'ENABLERS

    Private mIsSHAPENAMESEnable As Boolean = False

    Private mIsUseDEMEnabled_P As Boolean = False
    Private mIsUseDEMEnabled_T As Boolean = False
    Private mIsUseDEMEnabled_ETP As Boolean = False


    Private mHelpImage As ImageSource   'Image
    Private mHelpCommand As System.Windows.Input.ICommand

    ' objects
    Private mR2M As TeREsAViewModel

    ' Process 
    Private newProc As Process

#Region "CLOSE PROCESS"
    ''' <summary>
    ''' Kills newProc, the run this view started; a failure is ignored. Setting mkillProcess stops
    ''' the log polling loop.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            Try
                ' Kill throws when newProc is Nothing or already finished; the inner catch lets
                ' mkillProcess still be set.
                newProc.Kill()
            Catch ex As Exception
            End Try
            mkillProcess = True
        Catch ex As Exception
        End Try
        Return True
    End Function
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The parent view model is kept for CanCreate's AreRLibraries check; the commands and default
    ''' selections are built here.
    ''' </summary>
    Public Sub New(r2m As TeREsAViewModel)
        MyBase.New()
        mR2M = r2m
        mCreateCommand = New RelayCommand(Of Object)(AddressOf Create, AddressOf CanCreate)
        mOpenOUTPUTPATHCommand = New RelayCommand(Of Object)(AddressOf OpenOUTPUTPATH, AddressOf CanOpenOUTPUTPATH)
        mOpenDATAFILECommand = New RelayCommand(Of Object)(AddressOf OpenDATAFILE, AddressOf CanOpenDATAFILE)
        mOpenCOORDFILECommand = New RelayCommand(Of Object)(AddressOf OpenCOORDFILE, AddressOf CanOpenCOORDFILE)

        mUnitP_Enum = New List(Of String)
        mUnitP_Enum.Add("MillimetersPer10Minutes")
        mUnitP_Enum.Add("MillimetersPerHour")
        mUnitP_Enum.Add("MillimetersPerDay")
        ' Index 1 makes both precipitation and ETP default to "MillimetersPerHour"; temperature
        ' below takes index 0, "DegreeCelsius".
        mUNIT_P = mUnitP_Enum(1)

        mUNIT_ETP = mUnitP_Enum(1)

        mUnitT_Enum = New List(Of String)
        mUnitT_Enum.Add("DegreeCelsius")
        mUnitT_Enum.Add("DegreeFarenheit")
        mUNIT_T = mUnitT_Enum(0)

        mInterpolMethod_Enum = New List(Of String)
        mInterpolMethod_Enum.Add("Linear")
        mInterpolMethod_Enum.Add("ConstantBefore")
        mInterpolMethod_Enum.Add("ConstantAfter")
        ' P defaults to "ConstantBefore" (index 1), while T and ETP default to "Linear" (index 0).
        mINTERPOLMETHOD_P = mInterpolMethod_Enum(1)
        mINTERPOLMETHOD_T = mInterpolMethod_Enum(0)
        mINTERPOLMETHOD_ETP = mInterpolMethod_Enum(0)

        mkillProcess = False

        ResultsString = String.Empty

        mHelpCommand = New RelayCommand(Of Object)(AddressOf HelpImageComm, AddressOf CanHelp)

    End Sub
#End Region

#Region "Enum Properties"
    Public Property UnitP_Enum As List(Of String)
        Get
            Return mUnitP_Enum
        End Get
        Set(ByVal value As List(Of String))
            mUnitP_Enum = value
            Me.RaisePropertyChanged("UnitP_Enum")
        End Set
    End Property
    Public Property UnitT_Enum As List(Of String)
        Get
            Return mUnitT_Enum
        End Get
        Set(ByVal value As List(Of String))
            mUnitT_Enum = value
            Me.RaisePropertyChanged("UnitT_Enum")
        End Set
    End Property

    Public Property InterpolMethod_Enum As List(Of String)
        Get
            Return mInterpolMethod_Enum
        End Get
        Set(ByVal value As List(Of String))
            mInterpolMethod_Enum = value
            Me.RaisePropertyChanged("InterpolMethod_Enum")
        End Set
    End Property

#End Region

#Region "Strings Properties"
    Public Property COORDFILENAME As String
        Get
            Return mCOORDFILENAME
        End Get
        Set(ByVal value As String)
            mCOORDFILENAME = value
            Me.RaisePropertyChanged("COORDFILENAME")
        End Set
    End Property
    Public Property DATAFILENAME As String
        Get
            Return mDATAFILENAME
        End Get
        Set(ByVal value As String)
            mDATAFILENAME = value
            Me.RaisePropertyChanged("DATAFILENAME")
        End Set
    End Property
    Public Property OUTPUTPATH As String
        Get
            Return mOUTPUTPATH
        End Get
        Set(ByVal value As String)
            mOUTPUTPATH = value
            Me.RaisePropertyChanged("OUTPUTPATH")
        End Set
    End Property
    Public Property UNIT_P As String
        Get
            Return mUNIT_P
        End Get
        Set(ByVal value As String)
            mUNIT_P = value
            Me.RaisePropertyChanged("UNIT_P")
        End Set
    End Property
    Public Property UNIT_T As String
        Get
            Return mUNIT_T
        End Get
        Set(ByVal value As String)
            mUNIT_T = value
            Me.RaisePropertyChanged("UNIT_T")
        End Set
    End Property
    Public Property UNIT_ETP As String
        Get
            Return mUNIT_ETP
        End Get
        Set(ByVal value As String)
            mUNIT_ETP = value
            Me.RaisePropertyChanged("UNIT_ETP")
        End Set
    End Property
    Public Property INTERPOLMETHOD_P As String
        Get
            Return mINTERPOLMETHOD_P
        End Get
        Set(ByVal value As String)
            mINTERPOLMETHOD_P = value
            Me.RaisePropertyChanged("INTERPOLMETHOD_P")
        End Set
    End Property
    Public Property INTERPOLMETHOD_T As String
        Get
            Return mINTERPOLMETHOD_T
        End Get
        Set(ByVal value As String)
            mINTERPOLMETHOD_T = value
            Me.RaisePropertyChanged("INTERPOLMETHOD_T")
        End Set
    End Property
    Public Property INTERPOLMETHOD_ETP As String
        Get
            Return mINTERPOLMETHOD_ETP
        End Get
        Set(ByVal value As String)
            mINTERPOLMETHOD_ETP = value
            Me.RaisePropertyChanged("INTERPOLMETHOD_ETP")
        End Set
    End Property


    ''' <summary>
    ''' Any value is accepted here; only emptiness is checked, in Validations.
    ''' </summary>
    Public Property CSV_SEP_DATA As String
        Get
            Return mCSV_SEP_DATA
        End Get
        Set(ByVal value As String)
            mCSV_SEP_DATA = value
            Me.RaisePropertyChanged("CSV_SEP_DATA")
        End Set
    End Property

    Public Property ValidationMessage As String
        Get
            Return mValidationMessage
        End Get
        Set(ByVal value As String)
            mValidationMessage = value
            Me.RaisePropertyChanged("ValidationMessage")
        End Set
    End Property

    ''' <summary>
    ''' Both worker tasks set this, so change notifications for it come from threads other than the
    ''' UI thread.
    ''' </summary>
    Public Property ResultsString As String
        Get
            Return mResults
        End Get
        Set(ByVal value As String)
            mResults = value
            Me.RaisePropertyChanged("ResultsString")
        End Set
    End Property

#End Region

#Region "Boolean Properties"
    Public ReadOnly Property IsCreating As Boolean
        Get
            ' Returns mIsNotCreating unchanged, so this is True while idle and False during a run.
            If mIsNotCreating Then Return True
            Return False
        End Get
    End Property

#End Region

#Region "Images"

    Public Property HelpImage As ImageSource
        Get
            Return mHelpImage
        End Get
        Set(ByVal value As ImageSource)
            mHelpImage = value
            Me.RaisePropertyChanged("HelpImage")
        End Set
    End Property
    ''' <summary>
    ''' Fixed key strings; HelpImageComm looks up whatever key it is passed in the application
    ''' resources.
    ''' </summary>
    Public ReadOnly Property HelpDataString As String
        Get
            Return "CSV_Data"
        End Get
    End Property
    Public ReadOnly Property HelpCoordString As String
        Get
            Return "CSV_Coordinates"
        End Get
    End Property

#End Region

#Region "Create IDW"

    Public ReadOnly Property CreateCommand() As System.Windows.Input.ICommand
        Get
            Return mCreateCommand
        End Get
    End Property
    Private Function CanCreate(ByVal param As Object) As Boolean
        ' Enabled only when the parent reports the R libraries present and no run is in progress.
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
        ' The flag must be False before the poller starts, because ReadFileInTime loops only while
        ' mIsNotCreating is False; if it were still True, the poller would end at once.
        mIsNotCreating = False
        Me.RaisePropertyChanged("IsCreating")
        ' The log poller and the R run start as two independent tasks; the poller ends when
        ' CreateCSVImport sets mIsNotCreating back to True.
        Task.Factory.StartNew(AddressOf ReadFileInTime)

        Task.Factory.StartNew(AddressOf CreateCSVImport)
    End Sub

#End Region

#Region "Open Files and folders"
    Public ReadOnly Property OpenOUTPUTPATHCommand() As System.Windows.Input.ICommand
        Get
            Return mOpenOUTPUTPATHCommand
        End Get
    End Property
    Private Function CanOpenOUTPUTPATH(ByVal param As Object) As Boolean
        Return True
    End Function
    Private Sub OpenOUTPUTPATH(ByVal param As Object)
        ' SaveAs returns the old path on cancel, so a cancelled dialog keeps OUTPUTPATH but still
        ' raises its change notification.
        OUTPUTPATH = SaveAs(OUTPUTPATH)
    End Sub

    Public ReadOnly Property OpenDATAFILECommand() As System.Windows.Input.ICommand
        Get
            Return mOpenDATAFILECommand
        End Get
    End Property
    Private Function CanOpenDATAFILE(ByVal param As Object) As Boolean
        Return True
    End Function
    Private Sub OpenDATAFILE(ByVal param As Object)
        Dim newfile As String = OpenFile_csv(DATAFILENAME)
        ' OpenFile_csv returns the current name on cancel; this comparison then skips the setter,
        ' so no notification fires.
        If DATAFILENAME <> newfile Then
            DATAFILENAME = newfile
        End If
    End Sub
    Public ReadOnly Property OpenCOORDFILECommand() As System.Windows.Input.ICommand
        Get
            Return mOpenCOORDFILECommand
        End Get
    End Property
    Private Function CanOpenCOORDFILE(ByVal param As Object) As Boolean
        Return True
    End Function
    Private Sub OpenCOORDFILE(ByVal param As Object)
        Dim newfile As String = OpenFile_csv(COORDFILENAME)
        If COORDFILENAME <> newfile Then
            COORDFILENAME = newfile
        End If
    End Sub

#End Region

#Region "HELP IMAGE COMM"

    Private Function CanHelp(ByVal param As Object) As Boolean
        Return True
    End Function
    Public ReadOnly Property HelpCommand() As System.Windows.Input.ICommand
        Get
            Return mHelpCommand
        End Get
    End Property
    Private Sub HelpImageComm(ByVal param As Object)
        ' TryCast yields Nothing when the resource is not an ImageSource, which clears the shown
        ' image.
        HelpImage = TryCast(Application.Current.Resources(param.ToString()), ImageSource)
    End Sub

#End Region

#Region "Create CSV import"
    ''' <summary>
    ''' Runs on a worker task. A validation failure, a completed run and a caught exception all end
    ''' by resetting mIsNotCreating to True, which also stops the poller.
    ''' </summary>
    Public Sub CreateCSVImport()
        ResultsString = ""
        Dim validator As String = Validations()
        ' On a failed check, nothing is written and R is not started; the message goes to
        ' ValidationMessage, not ResultsString.
        If validator <> String.Empty Then
            ValidationMessage = validator
            mIsNotCreating = True
            Me.RaisePropertyChanged("IsCreating")
            Exit Sub
        End If
        Dim newcommandarg As String
        Dim temppath As String = System.IO.Path.GetTempPath()
        Dim oldcurrentdir As String = Directory.GetCurrentDirectory()
        Try
            ' Both scripts are rewritten from resources on every run; False means overwrite, not
            ' append.
            My.Computer.FileSystem.WriteAllBytes(temppath & "interface_RS_functions.r", My.Resources.interface_RS_functions, False)
            My.Computer.FileSystem.WriteAllBytes(temppath & "CSV_Import_module_script.r", My.Resources.CSV_Import_module_script, False)

            ' Each line is an R assignment, e.g. with the defaults the third line reads data.units
            ' = c(P="MillimetersPerHour", T="DegreeCelsius", ETP="MillimetersPerHour").
            Using sw As StreamWriter = New StreamWriter(temppath & "csvi.Renviron", False)
                sw.WriteLine("fName.info = """ & COORDFILENAME & """")
                sw.WriteLine("fName.data = """ & DATAFILENAME & """")
                sw.WriteLine("data.units = c(P=""" & UNIT_P & """, T=""" & UNIT_T & """, ETP=""" & UNIT_ETP & """)")
                sw.WriteLine("data.interp = c(P=""" & INTERPOLMETHOD_P & """, T=""" & INTERPOLMETHOD_T & """, ETP=""" & INTERPOLMETHOD_ETP & """)")

                sw.WriteLine("sep.data = """ & CSV_SEP_DATA & """")
                ' OUTPUTPATH is split in two, e.g. D:\runs\set.dsx gives outputDir D:\runs and
                ' outputName set.dsx.
                sw.WriteLine("outputDir = """ & System.IO.Path.GetDirectoryName(OUTPUTPATH) & """")
                sw.WriteLine("outputName = """ & System.IO.Path.GetFileName(OUTPUTPATH) & """")
            End Using
            ' The log sits in the output folder. Deleting an old log first keeps the poller from
            ' showing the previous run's text; a failed delete is ignored.
            Dim logFile As String = System.IO.Path.GetDirectoryName(OUTPUTPATH) & "\csv_import.log"
            If File.Exists(logFile) Then
                Try
                    File.Delete(logFile)
                Catch ex As Exception
                End Try
            End If

            ' Searches the whole R folder tree and uses the first match; a missing folder throws
            ' and lands in the catch below.
            Dim files As String() = Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", SearchOption.AllDirectories)
            ' The script path is quoted so a temp folder path with spaces stays one argument.
            newcommandarg = """" & temppath & "CSV_Import_module_script.r"" --vanilla"

            If files.Length > 0 Then
                ' The child inherits this process's current directory, so switching to the temp
                ' folder starts R beside the written files; it is restored after the run or in the
                ' catch.
                Directory.SetCurrentDirectory(temppath)
                newProc = New Process()
                newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                newProc.StartInfo.FileName = files(0)
                newProc.StartInfo.Arguments = newcommandarg
                newProc.Start()
                ' This blocks the worker task, not the UI thread, until R ends or Close kills it.
                newProc.WaitForExit()
                ' ExitCode is read before Dispose, since Dispose releases the process handle it
                ' needs.
                Dim exitCode As Integer = newProc.ExitCode
                newProc.Dispose()
                ' The final log replaces whatever the poller last showed. A nonzero exit code is
                ' appended also when no log exists.
                If File.Exists(logFile) Then
                    ResultsString = File.ReadAllText(logFile)
                End If
                If exitCode <> 0 Then
                    ' The text is appended straight after the log with no line break, e.g. exit
                    ' code 1 ends the log with "...PROCESS STOPPED - ExitCode:1".
                    ResultsString = ResultsString + "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & CStr(exitCode)
                End If
                Directory.SetCurrentDirectory(oldcurrentdir)
            Else
                ' The working directory was not changed on this path, so nothing needs restoring.
                ResultsString = vbCrLf & My.Settings.RFolder & "\bin\Rscript.exe" & "not found. Something is wrong. Please update R folder."
            End If
        Catch ex As Exception
            ' A missing R folder, a failed write or start ends the run with its message.
            Directory.SetCurrentDirectory(oldcurrentdir)
            ' Appending keeps any log text already shown before the failure.
            ResultsString = ResultsString + "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
        End Try
        mIsNotCreating = True
        Me.RaisePropertyChanged("IsCreating")
        Exit Sub
    End Sub
    ''' <summary>
    ''' Returns the message of the first failing check, or String.Empty if all pass; checks run in
    ''' this order: coordinates, data, output path, separator.
    ''' </summary>
    Private Function Validations() As String
        Dim validator As String = String.Empty
        If Not File.Exists(COORDFILENAME) Then
            validator = "Coordinate file is not correct."
            Return validator
        End If
        If Not File.Exists(DATAFILENAME) Then
            validator = "Data file is not correct."
            Return validator
        End If
        If OUTPUTPATH = "" Then
            validator = "You need to indicate a output folder."
            Return validator
        End If
        If CSV_SEP_DATA = "" Then
            validator = "You need to indicate a column separating character for the data."
            Return validator
        End If
        Return validator
    End Function
    ''' <summary>
    ''' The loop spins without sleeping and re-reads the log only when the clock passes updatetime.
    ''' updatetime advances one second from its last value, not from now, so after a five-second
    ''' stall about five reads follow back to back.
    ''' </summary>
    Public Sub ReadFileInTime()
        Dim updatetime As Date = Date.Now()
        updatetime = updatetime.AddSeconds(1)
        While Not mIsNotCreating
            If mkillProcess Then
                Exit While
            End If

            If Date.Now > updatetime Then
                ' The path is rebuilt on every read from the current OUTPUTPATH.
                Dim logFile As String = System.IO.Path.GetDirectoryName(OUTPUTPATH) & "\csv_import.log"
                If File.Exists(logFile) Then
                    Try
                        ' R may hold the log open or be mid-write; a failed read keeps the text
                        ' last shown.
                        ResultsString = File.ReadAllText(logFile)
                    Catch ex As Exception
                    End Try
                End If
                updatetime = updatetime.AddSeconds(1)
            End If
        End While
    End Sub
    ''' <summary>
    ''' Returns the chosen file, or defaultfile unchanged on cancel, which lets callers detect no
    ''' change by comparison.
    ''' </summary>
    Public Function OpenFile_csv(ByVal defaultfile As String) As String
        Dim dlg As New Forms.OpenFileDialog()
        dlg.AddExtension = True
        dlg.Filter = "CSV file |*.csv|All Files (*.*)|*.*"
        dlg.FilterIndex = 0
        dlg.Title = "RS GIS - Open File"
        Dim result As Forms.DialogResult = dlg.ShowDialog()
        If result = Forms.DialogResult.OK Then
            Return dlg.FileName
        End If
        Return defaultfile
    End Function

    ''' <summary>
    ''' Same cancel rule as OpenFile_csv: defaultpath comes back when the dialog is not confirmed.
    ''' </summary>
    Public Function OpenDirectory(ByVal defaultpath As String) As String
        Dim dlg As New Forms.FolderBrowserDialog()
        dlg.Description = "Choose Directory"
        Dim result As Forms.DialogResult = dlg.ShowDialog()
        If result = Forms.DialogResult.OK Then
            Return dlg.SelectedPath
        End If
        Return defaultpath
    End Function

    ''' <summary>
    ''' Returns "[Index]" followed by the column names of the .dbf that shares filePath's base name,
    ''' e.g. stations.shp reads stations.dbf. Without that file, the list holds only "[Index]".
    ''' </summary>
    Private Function CheckFields(ByVal filePath As String) As List(Of String)
        Dim result As New List(Of String)
        result.Add("[Index]")
        filePath = System.IO.Path.GetDirectoryName(filePath) & "\" & System.IO.Path.GetFileNameWithoutExtension(filePath) & ".dbf"
        If File.Exists(filePath) Then ' If initial data is a shp file
            'Copy temp file to get col infos without blocking the original file
            Dim tempfile As String = System.IO.Path.GetTempPath() & "rdbf.dbf"
            ' True overwrites the copy left by an earlier call.
            File.Copy(filePath, tempfile, True)

            Dim connectionStringBuilder As OleDbConnectionStringBuilder = New OleDbConnectionStringBuilder()
            ' The Jet dBase driver treats a folder as the database and each file in it as a table,
            ' hence the folder as DataSource and the file name in FROM.
            connectionStringBuilder.DataSource = System.IO.Path.GetDirectoryName(tempfile)
            connectionStringBuilder.Provider = "Microsoft.Jet.OLEDB.4.0"
            connectionStringBuilder.Add("Extended Properties", "dBase III")

            Using conn = New OleDbConnection()
                conn.ConnectionString = connectionStringBuilder.ConnectionString
                Using cmd = New OleDbCommand()
                    cmd.Connection = conn
                    cmd.CommandText = "SELECT * FROM " & System.IO.Path.GetFileName(tempfile)
                    conn.Open()
                    Dim dataTable As DataTable = New DataTable()
                    dataTable.Load(cmd.ExecuteReader())
                    For i As Integer = 0 To dataTable.Columns.Count - 1
                        result.Add(dataTable.Columns(i).ColumnName)
                    Next
                End Using
            End Using
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the chosen path, or defaultpath on cancel; AddExtension with DefaultExt "dsx"
    ''' appends .dsx to a typed name that has no extension.
    ''' </summary>
    Public Function SaveAs(ByVal defaultpath As String) As String
        Dim dlg As New Forms.SaveFileDialog()
        dlg.AddExtension = True
        dlg.DefaultExt = "dsx"
        dlg.Filter = "RS Database (*.dsx) + text file (*.dst)|*.dsx"
        dlg.FilterIndex = 0
        dlg.Title = "RS GIS CSV import - Save dataset as"
        Dim result As Forms.DialogResult = dlg.ShowDialog()
        If result = Forms.DialogResult.OK Then
            Return dlg.FileName
        End If
        Return defaultpath
    End Function
#End Region

End Class
