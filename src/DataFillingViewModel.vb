' Drives a data-filling run. The user picks a semicolon-delimited stations file, an input folder
' and an output folder, and these three paths can be saved to and restored from a small XML file.
' Create starts two background tasks. CreateDataFilling validates the paths, writes the bundled R
' scripts, an environment file and the station table into the temp folder, then runs Rscript and
' waits for it. Meanwhile ReadFileInTime re-reads DF.log from the output folder about once a
' second into ResultsString. The tasks share mIsNotCreating, which Create clears and
' CreateDataFilling sets again when done, and mkillProcess, which Close sets to stop the polling.
Imports System.Xaml
Imports System.Xml
Imports System.Threading.Tasks
Imports System.IO
Imports System.Data
Imports System.Linq

Public Class DataFillingViewModel
    Inherits ViewModelBase

    Private mCreateCommand As System.Windows.Input.ICommand
    Private mLoadParamCommand As System.Windows.Input.ICommand

    Private mOpenSTATIONFILECommand As System.Windows.Input.ICommand
    Private mOpenINPUTFOLDERCommand As System.Windows.Input.ICommand
    Private mOpenOUTPUTPATHCommand As System.Windows.Input.ICommand
    Private mOpenDEDCommand As System.Windows.Input.ICommand

    Private mLoadInfoCommand As System.Windows.Input.ICommand
    Private mSaveInfoCommand As System.Windows.Input.ICommand

    ''' <summary>
    ''' STATIONFILENAME and INPUTFOLDERNAME start empty, while mOUTPUTPATH starts as Nothing. VB's =
    ''' treats Nothing and "" as equal, so Validations rejects both the same way.
    ''' </summary>
    Private mSTATIONFILENAME As String = ""
    Private mINPUTFOLDERNAME As String = ""
    Private mOUTPUTPATH As String
    Private mValidationMessage As String = String.Empty
    ''' <summary>
    ''' True while idle. The poller loops only while it is False, and CanCreate enables the command
    ''' only while it is True, so it must be restored on every path that ends a run.
    ''' </summary>
    Private mIsNotCreating As Boolean = True
    Private mIsNotLoadingParam As Boolean = True
    Private mResults As String = String.Empty
    ''' <summary>
    ''' Set only by Close and checked on each pass of the polling loop. Nothing here sets it back to
    ''' False after construction.
    ''' </summary>
    Private mkillProcess As Boolean = False
    Private mIsSHAPENAMESEnable As Boolean = False
    Private mSTATIONTABLE As DataTable
    Private mR2M As TeREsAViewModel
    ''' <summary>
    ''' Holds the Rscript process of the current run so Close can kill it. It stays Nothing until
    ''' the first run starts Rscript.
    ''' </summary>
    Private newProc As Process

    Public Sub New(ByVal r2m As TeREsAViewModel)
        mR2M = r2m
        ' Each command pairs a handler with its can-execute check. Every check except CanCreate
        ' always returns True.
        mCreateCommand = New RelayCommand(Of Object)(AddressOf Me.Create, AddressOf Me.CanCreate)
        mOpenOUTPUTPATHCommand = New RelayCommand(Of Object)(AddressOf Me.OpenOUTPUTPATH, AddressOf Me.CanOpenOUTPUTPATH)
        mOpenINPUTFOLDERCommand = New RelayCommand(Of Object)(AddressOf Me.OpenINPUTFOLDER, AddressOf Me.CanOpenINPUTFOLDER)
        mOpenSTATIONFILECommand = New RelayCommand(Of Object)(AddressOf Me.OpenSTATIONFILE, AddressOf Me.CanOpenSTATIONFILE)
        mLoadInfoCommand = New RelayCommand(Of Object)(AddressOf Me.LoadInfo, AddressOf Me.CanLoadInfo)
        mSaveInfoCommand = New RelayCommand(Of Object)(AddressOf Me.SaveInfo, AddressOf Me.CanSaveInfo)
        mkillProcess = False
        ResultsString = String.Empty
    End Sub


    ''' <summary>
    ''' This kills newProc, the run started here, and sets mkillProcess so the polling loop exits.
    ''' Errors are swallowed and True is always returned.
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

    Public Property STATIONTABLE() As DataTable
        Get
            Return mSTATIONTABLE
        End Get
        Set(ByVal Value As DataTable)
            mSTATIONTABLE = Value
            RaisePropertyChanged("STATIONTABLE")
        End Set
    End Property

    Public Property STATIONFILENAME() As String
        Get
            Return mSTATIONFILENAME
        End Get
        Set(ByVal Value As String)
            mSTATIONFILENAME = Value
            RaisePropertyChanged("STATIONFILENAME")
        End Set
    End Property

    Public Property INPUTFOLDERNAME() As String
        Get
            Return mINPUTFOLDERNAME
        End Get
        Set(ByVal Value As String)
            ' Trailing backslashes are dropped, so "C:\data\" is stored as "C:\data". This keeps
            ' the value written as inputDir in DF.Renviron free of a trailing separator.
            mINPUTFOLDERNAME = Value.TrimEnd("\"c)
            RaisePropertyChanged("INPUTFOLDERNAME")
        End Set
    End Property

    Public Property OUTPUTPATH() As String
        Get
            Return mOUTPUTPATH
        End Get
        Set(ByVal Value As String)
            mOUTPUTPATH = Value
            RaisePropertyChanged("OUTPUTPATH")
        End Set
    End Property

    ''''''''''''' SAVE AND LOAD INFO

    Public ReadOnly Property LoadInfoCommand() As System.Windows.Input.ICommand
        Get
            Return mLoadInfoCommand
        End Get
    End Property

    Private Function CanLoadInfo(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub LoadInfo(ByVal param As Object)
        'Set up the Open File Dialog
        Dim dlg As New System.Windows.Forms.OpenFileDialog()
        With dlg
            .AddExtension = True
            .CheckPathExists = True
            .CheckFileExists = True
            .DefaultExt = ".dsm"
            .Filter = "Data Filling File (*.dsm)|*.dfm|All Files (*.*)|*.*"
            .FilterIndex = 0
            .Title = "Import Data Filling Configuration"
        End With

        'Show the Open File dialog. If the user clicks OK, load the 
        'configuration that the user chose.
        If (dlg.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            ' The whole file is read as text first. Load treats its string argument as a path or
            ' URL, so text content normally fails there and is then parsed by LoadXml. Only when
            ' both fail is the user told, and no property changes.
            Dim inputText As String = My.Computer.FileSystem.ReadAllText(dlg.FileName)
            Dim xmlDoc As New XmlDocument
            ' With no resolver, DTDs and external entities referenced by the file are not fetched.
            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.Load(inputText)
            Catch ex As Exception
                Try
                    xmlDoc.LoadXml(inputText)
                Catch ex2 As Exception
                    MsgBox("The file is not valid.")
                    Return
                End Try
            End Try

            Dim nodePath As String = "/DataFilling/StationFileName"
            ' Only the first matching node is used. A missing element leaves its property
            ' unchanged, so a partial file overrides only the paths it contains.
            Dim nodes As XmlNodeList = xmlDoc.SelectNodes(nodePath)
            If nodes.Count <> 0 Then
                STATIONFILENAME = nodes.Item(0).InnerText
                ' The table is rebuilt only if the file exists now. Otherwise the previous table
                ' stays, and CreateDataFilling builds one later if none exists.
                If IO.File.Exists(STATIONFILENAME) Then InitializeStationTable()
            End If

            nodePath = "/DataFilling/InputFolderName"
            nodes = xmlDoc.SelectNodes(nodePath)
            If nodes.Count <> 0 Then
                INPUTFOLDERNAME = nodes.Item(0).InnerText
            End If

            nodePath = "/DataFilling/OutputFolderName"
            nodes = xmlDoc.SelectNodes(nodePath)
            If nodes.Count <> 0 Then
                OUTPUTPATH = nodes.Item(0).InnerText
            End If
        End If
    End Sub

    Public ReadOnly Property SaveInfoCommand() As System.Windows.Input.ICommand
        Get
            Return mSaveInfoCommand
        End Get
    End Property

    Private Function CanSaveInfo(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub SaveInfo(ByVal param As Object)
        'Set up the Save File Dialog
        Dim dlg As New System.Windows.Forms.SaveFileDialog()
        With dlg
            .AddExtension = True
            .DefaultExt = ".dsm"
            .Filter = "Data Filling File (*.dfm)|*.dfm|All Files (*.*)|*.*"
            .FilterIndex = 0
            .Title = "Export Data Filling Configuration"
        End With

        'Show the Save File dialog. If the user clicks OK, save the 
        'configuration to the chosen file.
        Dim fileName As String
        If (dlg.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            fileName = dlg.FileName

        Else
            Return
        End If

        ' An accepted dialog normally returns a non-empty name; this guard skips writing
        ' otherwise.
        If Not (fileName.Equals("")) Then
            Dim settings As New XmlWriterSettings
            settings.Indent = True

            ' End Using disposes the writer, which closes the still-open DataFilling element and
            ' flushes the file. The element names must match the XPaths read back in LoadInfo.
            Using writer As XmlWriter = XmlWriter.Create(fileName, settings)
                writer.WriteStartDocument()
                writer.WriteStartElement("DataFilling")

                writer.WriteElementString("StationFileName", STATIONFILENAME)
                writer.WriteElementString("InputFolderName", INPUTFOLDERNAME)
                writer.WriteElementString("OutputFolderName", OUTPUTPATH)

            End Using
        End If

    End Sub

    Public Property ValidationMessage() As String
        Get
            Return mValidationMessage
        End Get
        Set(ByVal Value As String)
            mValidationMessage = Value
            RaisePropertyChanged("ValidationMessage")
        End Set
    End Property

    Public Property ResultsString() As String
        Get
            Return mResults
        End Get
        Set(ByVal Value As String)
            mResults = Value
            RaisePropertyChanged("ResultsString")
        End Set
    End Property

    ''' <summary>
    ''' Returns mIsNotCreating as is, so it is True while no run is in progress.
    ''' </summary>
    Public ReadOnly Property IsCreating() As Boolean
        Get
            If mIsNotCreating Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property CreateCommand() As System.Windows.Input.ICommand
        Get
            Return mCreateCommand
        End Get
    End Property

    ''' <summary>
    ''' Both conditions must hold: mR2M must report AreRLibraries and no run may be active.
    ''' </summary>
    Private Function CanCreate(ByVal param As Object) As Boolean
        If (mR2M.AreRLibraries) Then
            If (mIsNotCreating) Then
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
        ' Cleared before the tasks start. Otherwise ReadFileInTime could see True on its first
        ' check and exit at once.
        mIsNotCreating = False
        RaisePropertyChanged("IsCreating")

        ' Two worker tasks run side by side. This one polls DF.log, and the other runs Rscript and
        ' blocks. The poller stops when CreateDataFilling sets mIsNotCreating back to True or when
        ' Close sets mkillProcess.
        Task.Factory.StartNew(AddressOf ReadFileInTime)
        Task.Factory.StartNew(AddressOf CreateDataFilling)

    End Sub


    '''''''''''''''' OPEN AND IMPORT FUNCTIONS

    Public ReadOnly Property OpenOUTPUTPATHCommand() As System.Windows.Input.ICommand
        Get
            Return mOpenOUTPUTPATHCommand
        End Get
    End Property

    Private Function CanOpenOUTPUTPATH(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenOUTPUTPATH(ByVal param As Object)
        Dim impExp As New ImportExport
        ' Whatever OpenDirectory returns replaces the current output path.
        OUTPUTPATH = impExp.OpenDirectory(OUTPUTPATH)
    End Sub

    Public ReadOnly Property OpenINPUTFOLDERCommand() As System.Windows.Input.ICommand
        Get
            Return mOpenINPUTFOLDERCommand
        End Get
    End Property

    Private Function CanOpenINPUTFOLDER(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenINPUTFOLDER(ByVal param As Object)
        Dim impExp As New ImportExport
        INPUTFOLDERNAME = impExp.OpenDirectory(INPUTFOLDERNAME)
    End Sub

    Public ReadOnly Property OpenSTATIONFILECommand() As System.Windows.Input.ICommand
        Get
            Return mOpenSTATIONFILECommand
        End Get
    End Property

    Private Function CanOpenSTATIONFILE(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenSTATIONFILE(ByVal param As Object)
        ' On cancel the current name comes back unchanged, so the table below is re-read from the
        ' same file. PropertyChanged is raised only when the name differs.
        Dim file As String = OpenFile_csv(STATIONFILENAME)
        If (STATIONFILENAME <> file) Then
            STATIONFILENAME = file
        End If
        If (Not String.IsNullOrEmpty(STATIONFILENAME)) Then
            InitializeStationTable()
        End If
    End Sub


    ''' <summary>
    ''' Builds a fresh table from STATIONFILENAME. The first record is the header. Column 0 is a
    ''' Boolean "Selected", followed by one read-only string column per header field after the
    ''' first, and the first field of every record is not copied. For example, header "id;name;x;y"
    ''' gives upper bound 3 and columns Selected, name, x, y. The row "7;A;1;2" then fills name=A,
    ''' x=1, y=2.
    ''' </summary>
    Private Sub InitializeStationTable()
        Dim rowIndex As Integer
        Dim intColumnCount As Integer
        Dim colData As DataColumn

        Using myParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(STATIONFILENAME)
            myParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            myParser.SetDelimiters(";")
            Dim rowFields As String()

            Dim rowStationData As DataRow
            Dim mySTATIONTABLE As DataTable = Nothing
            While Not myParser.EndOfData
                Try
                    rowFields = myParser.ReadFields()
                    If Not (rowFields Is Nothing) Then
                        If (mySTATIONTABLE Is Nothing) Then
                            mySTATIONTABLE = New DataTable("TextFileTable")
                            mySTATIONTABLE.Columns.Add(New DataColumn("Selected", Type.GetType("System.Boolean")))
                            ' GetUpperBound returns the last index, so a four-field header gives 3
                            ' and the loops cover fields 1 to 3.
                            intColumnCount = rowFields.GetUpperBound(0)
                            For rowIndex = 1 To intColumnCount
                                colData = New DataColumn()
                                colData.DataType = Type.GetType("System.String")
                                colData.ColumnName = rowFields(rowIndex).ToString
                                colData.Caption = rowFields(rowIndex).ToString
                                colData.ReadOnly = True
                                colData.Unique = False

                                mySTATIONTABLE.Columns.Add(colData)
                            Next
                        Else
                            rowStationData = mySTATIONTABLE.NewRow()
                            For rowIndex = 1 To intColumnCount
                                ' Field i lands in column i because column 0 is already taken by
                                ' Selected.
                                rowStationData((rowIndex)) = rowFields(rowIndex).ToString
                            Next
                            mySTATIONTABLE.Rows.Add(rowStationData)
                        End If

                    End If
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    ' A malformed line is reported and skipped, and reading continues with the
                    ' next line.
                    MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                End Try
            End While

            ' Every station starts selected. An empty file gives no table.
            If mySTATIONTABLE IsNot Nothing Then
                For Each stationrow As DataRow In mySTATIONTABLE.Rows
                    stationrow("Selected") = True
                Next
            End If

            ' Assigned even when Nothing, so an empty file clears any earlier table.
            mSTATIONTABLE = mySTATIONTABLE
            RaisePropertyChanged("STATIONTABLE")
        End Using
    End Sub

    '''''''''''''''' MAIN PROCESS
    Public Sub CreateDataFilling()
        ' Cleared so text from an earlier run does not stay visible.
        ResultsString = ""

        Dim logFile As String
        Dim validMessage As String = Validations()
        If (validMessage <> String.Empty) Then
            ValidationMessage = validMessage
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
        Else
            'Creating Process Temp Dir
            Dim tempdir As String
            tempdir = System.IO.Path.GetTempPath()
            ' The current directory is process-wide and is changed to the temp folder below, so it
            ' is saved here. It is restored both after the run and in the catch block.
            Dim folder As String = IO.Directory.GetCurrentDirectory()
            Try
                '' Copy files to temp dir for the process
                ' The bundled scripts are written to the temp folder on every run, replacing earlier
                ' copies.
                My.Computer.FileSystem.WriteAllBytes(tempdir & "DF_functions_data_repair.r", My.Resources.DF_functions_data_repair, False)
                My.Computer.FileSystem.WriteAllBytes(tempdir & "DF_functions_interface_RS.r", My.Resources.DF_functions_interface_RS, False)
                My.Computer.FileSystem.WriteAllBytes(tempdir & "DF_functions_preliminary_analysis.r", My.Resources.DF_functions_preliminary_analysis, False)
                My.Computer.FileSystem.WriteAllBytes(tempdir & "DF_main_analysis_repair_script.r", My.Resources.DF_main_analysis_repair_script, False)
                ''Creating environment file
                Using outfile As New StreamWriter(tempdir + "DF.Renviron", False)
                    ' Paths are embedded between double quotes exactly as entered. The log_file
                    ' entry, OUTPUTPATH & "\DF.log", must stay equal to logFile here and to the
                    ' path polled in ReadFileInTime.
                    outfile.WriteLine("file_functions_repair = ""DF_functions_data_repair.R""")
                    outfile.WriteLine("file_functions_interface_RS = ""DF_functions_interface_RS.R""")
                    outfile.WriteLine("file_functions_analysis = ""DF_functions_preliminary_analysis.R""")
                    outfile.WriteLine("file_report_template = ""template_report.Rmd""")
                    outfile.WriteLine("log_file = """ & OUTPUTPATH & "\DF.log""")
                    outfile.WriteLine("file_station_coords = """ & STATIONFILENAME & """")
                    outfile.WriteLine("inputDir = """ & INPUTFOLDERNAME & """")
                    outfile.WriteLine("outputDir = """ & OUTPUTPATH & """")
                    outfile.WriteLine("kNneighbors = 3 ")
                    outfile.WriteLine("kBoundary = data.frame(P=c(50,25,0),W=c(-100,20,40)) ")
                    outfile.WriteLine("date.start = as.POSIXct('2004-08-24 16:00:00',tz='GMT')")
                    outfile.WriteLine("date.end = as.POSIXct('2004-08-27 16:00:00',tz='GMT')")
                    outfile.WriteLine("kGenerateReports = 'True' ")
                    outfile.WriteLine("kBoundary = data.frame(P=c(50,25,0),W=c(-100,20,40))")
                    outfile.WriteLine("fName.dataset = ""filled.data.dsx""")

                End Using
                logFile = OUTPUTPATH + "\DF.log"
                If (IO.File.Exists(logFile)) Then
                    Try
                        ' Deleted so the poller does not show the previous run's log. If deletion
                        ' fails, the error is ignored and the old text may appear until Rscript
                        ' rewrites the file.
                        IO.File.Delete(logFile)
                    Catch ex As Exception
                    End Try
                End If

                ' A stations file typed in, or loaded before it existed, has no table yet.
                If mSTATIONTABLE Is Nothing Then InitializeStationTable()
                Dim stationDataSet As New DataSet()
                ' The table is put in a temporary DataSet only to use WriteXml. It is removed
                ' afterwards because a DataTable can belong to only one DataSet, and the next run
                ' adds it to a new one.
                stationDataSet.Tables.Add(mSTATIONTABLE)
                ' WRITE DATASET
                Using writer As StreamWriter = New StreamWriter(tempdir & "selected_stations.xml", False)
                    stationDataSet.WriteXml(writer)
                End Using
                stationDataSet.Tables.Remove(mSTATIONTABLE)

                ' Searches the whole RFolder tree and uses the first Rscript.exe found. If RFolder
                ' does not exist, GetFiles throws and the catch below ends the run.
                Dim files = System.IO.Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", System.IO.SearchOption.AllDirectories)
                'search if exists Rscript.exe in Folder, the one that is started
                If (files.Length > 0) Then
                    ' Rscript inherits the current directory, so it starts in the temp folder that
                    ' holds the scripts and DF.Renviron.
                    IO.Directory.SetCurrentDirectory(tempdir)
                    newProc = New Process()
                    newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    newProc.StartInfo.FileName = files(0)
                    ' The quotes keep a temp path that contains spaces as a single argument.
                    newProc.StartInfo.Arguments = """" & tempdir & "DF_main_analysis_repair_script.r"""
                    newProc.Start()
                    ' Blocks this worker thread until Rscript ends. Kill from Close also ends this
                    ' wait.
                    newProc.WaitForExit()

                    ' ExitCode is read before Dispose because a disposed Process object can no
                    ' longer report it.
                    Dim ExitCode = newProc.ExitCode
                    newProc.Dispose()

                    If (IO.File.Exists(logFile)) Then
                        ' After exit the complete log is read once more, replacing the poller's
                        ' last snapshot.
                        ResultsString = IO.File.ReadAllText(logFile)
                    End If
                    ' A non-zero exit code is appended after the log text, or alone without a log
                    ' file.
                    If Not (ExitCode = 0) Then
                        ResultsString += "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & ExitCode
                    End If

                    IO.Directory.SetCurrentDirectory(folder)

                Else
                    ResultsString = vbCrLf & My.Settings.RFolder & "\bin\Rscript.exe not found. Something is wrong. Please update R folder."
                End If
            Catch ex As Exception
                ' A missing R folder, a failed write or start ends the run with its message.
                IO.Directory.SetCurrentDirectory(folder)
                ResultsString += "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
            End Try

            ' Reached after success or after a caught error. It re-enables Create and ends the
            ' polling loop.
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
        End If


    End Sub

    ''' <summary>
    ''' Checks run in order and the first failure is returned; an empty string means valid. Only the
    ''' stations file is checked for existence. The two folders are only checked for being
    ''' non-empty, and Nothing counts as empty.
    ''' </summary>
    Private Function Validations() As String
        Dim errMessage As String = String.Empty

        If Not IO.File.Exists(STATIONFILENAME) Then
            errMessage = "Stations file is not correct."
            Return errMessage
        ElseIf (INPUTFOLDERNAME = "") Then
            errMessage = "Input folder not correct."
            Return errMessage
        ElseIf (OUTPUTPATH = "") Then
            errMessage = "You need to indicate a output folder."
            Return errMessage
        End If

        Return errMessage
    End Function

    ''' <summary>
    ''' The loop has no sleep, so it spins until the run ends or Close sets mkillProcess. nextRead
    ''' advances one second from its previous target, not from now. If reads start at t+1 and one
    ''' read takes 2.5 seconds, the targets t+2 and t+3 have already passed, so reads repeat back to
    ''' back until the schedule catches up.
    ''' </summary>
    Public Sub ReadFileInTime()
        Dim logFile As String
        Dim nextRead As Date = Date.Now
        nextRead = nextRead.AddSeconds(1)
        While Not mIsNotCreating
            If (mkillProcess) Then
                Exit While
            End If
            If (Date.Compare(Date.Now, nextRead) > 0) Then
                logFile = OUTPUTPATH & "\DF.log"
                If (IO.File.Exists(logFile)) Then
                    Try
                        ' A read that throws, for example while the file is being written, is
                        ' ignored and retried on the next tick.
                        ResultsString = IO.File.ReadAllText(logFile)
                    Catch ex As Exception
                    End Try
                End If
                nextRead = nextRead.AddSeconds(1)
            End If
        End While
    End Sub

    ''''' OPEN FUNCTIONS
    Public Function OpenFile_csv(defaultfile As String) As String
        Dim dlg As New System.Windows.Forms.OpenFileDialog()
        dlg.AddExtension = True
        dlg.Filter = "CSV file |*.csv|All Files (*.*)|*.*"
        dlg.FilterIndex = 0
        dlg.Title = "RS GIS - Open File"
        If (dlg.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            Return dlg.FileName
        Else
            Return defaultfile
        End If
    End Function

End Class
