' Gathers an input folder, an output folder, a parameter CSV file and a column separator, then
' runs an embedded R script in a hidden Rscript process and shows its log. It follows the same
' flow as the reservoir routing screen. Create marks a run as active through mIsNotCreating and
' starts two background tasks. CreateSaltGaugingFunction validates, writes two embedded R files
' and a settings file to the temp folder, runs Rscript and waits, while ReadFileInTime rereads
' SaltGauging.log from the output folder about once a second. The run task resets mIsNotCreating
' when done, ending the polling; Close kills the process and sets mkillProcess, which also ends
' it.
Imports System.ComponentModel
Imports System.Windows

Imports Microsoft.Win32
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Threading.Tasks
Imports System.IO
Imports System.Windows.Input

Public Class SaltGaugingViewModel
    Inherits ViewModelBase

    Private mCreateCommand As ICommand
    Private mLoadParamCommand As ICommand
    Private mOpenINPUTDIRCommand As ICommand
    Private mOpenOUTPUTDIRCommand As ICommand
    Private mOpenPARAMFILECommand As ICommand

    Private mINPUTDIR As String = ""
    Private mOUTPUTDIR As String = ""
    Private mPARAMFILE As String = ""


    ''' <summary>
    ''' Column separator for the data, a comma by default; written into the settings file as
    ''' sep.data and required to be non-empty by Validations.
    ''' </summary>
    Private mCSV_SEP_DATA As String = ","
    Private mValidationMessage As String = String.Empty

    ''' <summary>
    ''' True while no run is in progress; cleared by Create before its tasks start and set again on
    ''' every exit path of CreateSaltGaugingFunction.
    ''' </summary>
    Private mIsNotCreating As Boolean = True
    Private mIsNotLoadingParam As Boolean = True
    Private mResults As String = String.Empty
    ''' <summary>
    ''' Set by Close and never reset, so after Close any later polling loop of this instance exits
    ''' at once.
    ''' </summary>
    Private mkillProcess As Boolean = False

    Private mHelpImage As Windows.Media.ImageSource
    Private mHelpCommand As System.Windows.Input.ICommand

    Private mR2M As TeREsAViewModel

    ''' <summary>
    ''' Process of the current run; Nothing before the first run, and disposed after each run while
    ''' the field still refers to it.
    ''' </summary>
    Private newProc As System.Diagnostics.Process

    ''' <summary>
    ''' Wires each command to its Execute and CanExecute methods; only Create has a real condition.
    ''' </summary>
    Public Sub New(r2m As TeREsAViewModel)
        mR2M = r2m
        Me.mCreateCommand = New RelayCommand(Of Object)(AddressOf Me.Create, AddressOf Me.CanCreate)
        Me.mOpenINPUTDIRCommand = New RelayCommand(Of Object)(AddressOf Me.OpenINPUTDIR, AddressOf Me.CanOpenINPUTDIR)
        Me.mOpenOUTPUTDIRCommand = New RelayCommand(Of Object)(AddressOf Me.OpenOUTPUTDIR, AddressOf Me.CanOpenOUTPUTDIR)
        Me.mOpenPARAMFILECommand = New RelayCommand(Of Object)(AddressOf Me.OpenPARAMFILE, AddressOf Me.CanOpenPARAMFILE)
        mkillProcess = False
        ResultsString = String.Empty

        Me.mHelpCommand = New RelayCommand(Of Object)(AddressOf Me.HelpImageComm, AddressOf Me.CanHelp)
    End Sub

    ''' <summary>
    ''' Same as the routing screen: it ends newProc, the run this screen started, and stops
    ''' ReadFileInTime. Always returns True.
    ''' </summary>
    Public Function Close() As Boolean
        ' Any exception from Kill, for example when newProc is Nothing because no run started, is
        ' swallowed so that mkillProcess is still set.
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

    Public Property INPUTDIR As String
        Get
            Return mINPUTDIR
        End Get
        Set(value As String)
            mINPUTDIR = value
            RaisePropertyChanged("INPUTDIR")
        End Set
    End Property


    Public Property OUTPUTDIR As String
        Get
            Return mOUTPUTDIR
        End Get
        Set(value As String)
            mOUTPUTDIR = value
            RaisePropertyChanged("OUTPUTDIR")
        End Set
    End Property


    Public Property PARAMFILE As String
        Get
            Return mPARAMFILE
        End Get
        Set(value As String)
            mPARAMFILE = value
            RaisePropertyChanged("PARAMFILE")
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


    Public Property ValidationMessage As String
        Get
            Return Me.mValidationMessage
        End Get
        Set(value As String)
            mValidationMessage = Value

            RaisePropertyChanged("ValidationMessage")
        End Set
    End Property

    Public Property ResultsString As String
        Get
            Return mResults
        End Get
        Set(value As String)
            mResults = Value
            RaisePropertyChanged("ResultsString")
        End Set
    End Property

    ''' <summary>
    ''' Returns mIsNotCreating unchanged, so True means no run is in progress.
    ''' </summary>
    Public ReadOnly Property IsCreating() As Boolean
        Get
            If mIsNotCreating Then
                Return True
            End If

            Return False
        End Get
    End Property

    Public Property HelpImage() As Windows.Media.ImageSource
        Get
            Return Me.mHelpImage
        End Get
        Set(Value As Windows.Media.ImageSource)
            Me.mHelpImage = value
            RaisePropertyChanged("HelpImage")
        End Set
    End Property

    ''' <summary>
    ''' Returns its own name as a fixed string, the kind of key HelpImageComm looks up; the other
    ''' Help_SaltGauging_ properties follow the same pattern.
    ''' </summary>
    Public ReadOnly Property Help_SaltGauging_InputDir As String
        Get

            Return "Help_SaltGauging_InputDir"

        End Get
    End Property

    Public ReadOnly Property Help_SaltGauging_OutpuDir As String
        Get

            Return "Help_SaltGauging_OutpuDir"

        End Get
    End Property

    Public ReadOnly Property Help_SaltGauging_ParamFile As String
        Get

            Return "Help_SaltGauging_ParamFile"

        End Get
    End Property

    Public ReadOnly Property Help_SaltGauging_Create As String
        Get

            Return "Help_SaltGauging_Create"

        End Get
    End Property

    Public ReadOnly Property CreateCommand As System.Windows.Input.ICommand
        Get
            Return Me.mCreateCommand
        End Get
    End Property

    Private Function CanCreate(ByVal param As Object) As Boolean
        ' Enabled only when the parent reports the R libraries as available and no run is in
        ' progress.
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
        Me.ValidationMessage = String.Empty
        ' Cleared before the polling task starts, since that loop runs only while this is False.
        mIsNotCreating = False

        RaisePropertyChanged("IsCreating")

        Task.Factory.StartNew(AddressOf ReadFileInTime)

        ' Neither task is awaited; both run on pool threads, so the UI stays free during the run.
        Task.Factory.StartNew(AddressOf CreateSaltGaugingFunction)

    End Sub

    Public ReadOnly Property OpenOUTPUTDIRCommand As System.Windows.Input.ICommand
        Get
            Return Me.mOpenOUTPUTDIRCommand
        End Get
    End Property

    Private Function CanOpenOUTPUTDIR(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenOUTPUTDIR(ByVal param As Object)
        Dim importExport As New ImportExport()
        ' The current folder is passed as the starting point and the result is always assigned
        ' back.
        OUTPUTDIR = importExport.OpenDirectory(OUTPUTDIR)
    End Sub

    Public ReadOnly Property OpenINPUTDIRCommand As System.Windows.Input.ICommand
        Get
            Return Me.mOpenINPUTDIRCommand
        End Get
    End Property

    Private Function CanOpenINPUTDIR(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenINPUTDIR(ByVal param As Object)
        Dim importExport As New ImportExport()
        INPUTDIR = importExport.OpenDirectory(INPUTDIR)
    End Sub

    Public ReadOnly Property OpenPARAMFILECommand As System.Windows.Input.ICommand
        Get
            Return Me.mOpenPARAMFILECommand
        End Get
    End Property

    Private Function CanOpenPARAMFILE(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenPARAMFILE(ByVal param As Object)
        ' Unlike the routing screen's file pickers, the result is assigned even when unchanged, so
        ' a cancelled dialog still raises a change notification.
        PARAMFILE = OpenFile_param(PARAMFILE)
    End Sub

    Private Function CanHelp(ByVal param As Object) As Boolean
        Return True

    End Function

    Public ReadOnly Property HelpCommand As System.Windows.Input.ICommand
        Get
            Return Me.mHelpCommand
        End Get
    End Property

    Private Sub HelpImageComm(ByVal param As Object)
        ' The parameter text is the resource key; HelpImage becomes Nothing if no ImageSource is
        ' stored under it.
        Me.HelpImage = TryCast(Application.Current.Resources(param.ToString()), Windows.Media.ImageSource)
    End Sub

    Sub CreateSaltGaugingFunction()
        ResultsString = ""
        ' Validation runs on the background thread; on failure only the message is set and the
        ' flag reset, which also ends the polling loop.
        Dim s As String = Validations()

        If s <> String.Empty Then
            ValidationMessage = s

            mIsNotCreating = True

            RaisePropertyChanged("IsCreating")
        Else
            Dim logfilepathwithname As String
            Dim TempDirPath As String = Path.GetTempPath()
            Dim curDir As String = System.IO.Directory.GetCurrentDirectory()
            Try

                ' Both embedded R files are overwritten in the temp folder on each run, with the
                ' library written next to the script.
                My.Computer.FileSystem.WriteAllBytes(TempDirPath + "MELRARIO_Lib.r", My.Resources.MELRARIO_Lib, False)
                My.Computer.FileSystem.WriteAllBytes(TempDirPath + "SaltGauging_script.r", My.Resources.SaltGauging_script, False)


                ' Settings go to SaltGaugingi.Renviron as name = "value" lines. The parameter file
                ' is written by file name only, for example "C:\p\params.csv" becomes
                ' "params.csv", so its folder is not passed on.
                Using sw As StreamWriter = New StreamWriter(TempDirPath & "SaltGaugingi.Renviron", False)
                    sw.WriteLine("sep.data = """ + CSV_SEP_DATA + """")
                    sw.WriteLine("outputDir = """ + OUTPUTDIR + """")
                    sw.WriteLine("inputDir = """ + INPUTDIR + """")
                    sw.WriteLine("paramFile = """ + Path.GetFileName(PARAMFILE) + """")

                End Using ' the using statement automatically calls Dispose() which closes the stream
                ' For example, OUTPUTDIR "D:\out" gives "D:\out\SaltGauging.log", the same path
                ' ReadFileInTime polls.
                logfilepathwithname = OUTPUTDIR + "\SaltGauging.log"

                ' Removed first so an old log is not shown as this run's result; a failed delete
                ' is ignored.
                If System.IO.File.Exists(logfilepathwithname) Then
                    Try
                        System.IO.File.Delete(logfilepathwithname)
                    Catch ex As Exception
                    End Try

                End If

                Dim rExecFileNames() As String
                ' Uses the first Rscript.exe anywhere under the configured R folder; a missing
                ' folder throws into the Catch.
                rExecFileNames = System.IO.Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", System.IO.SearchOption.AllDirectories)

                If rExecFileNames.Length > 0 Then
                    ' Rscript inherits this process-wide current directory, and the earlier
                    ' directory is restored after the run and in the Catch.
                    System.IO.Directory.SetCurrentDirectory(TempDirPath)

                    newProc = New System.Diagnostics.Process
                    newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    newProc.StartInfo.FileName = rExecFileNames(0)
                    ' Quoting keeps a temp path with spaces as a single argument before --vanilla.
                    newProc.StartInfo.Arguments = """" & TempDirPath & "SaltGauging_script.r"" --vanilla"
                    newProc.Start()
                    newProc.WaitForExit()

                    Dim processstatus As Integer
                    ' Read before Dispose releases the process object.
                    processstatus = newProc.ExitCode
                    newProc.Dispose()


                    ' A non-zero exit code is shown also when the script wrote no log.
                    If File.Exists(logfilepathwithname) Then
                        ResultsString = File.ReadAllText(logfilepathwithname)
                    End If

                    If processstatus <> 0 Then
                        ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & processstatus
                    End If

                    System.IO.Directory.SetCurrentDirectory(curDir)
                Else
                    ResultsString = ControlChars.NewLine & My.Settings.RFolder & "\bin\Rscript.exe" & "not found. Something is wrong. Please update R folder."
                End If
            Catch ex As Exception
                ' A missing R folder, a failed write or start ends the run with its message.
                System.IO.Directory.SetCurrentDirectory(curDir)
                ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
            End Try
            ' Reached whether or not Rscript was found or the run failed, so the command is enabled
            ' again.
            mIsNotCreating = True

            RaisePropertyChanged("IsCreating")
        End If
    End Sub

    ''' <summary>
    ''' Returns the message for the first failing check, in the order input folder, output folder,
    ''' separator, parameter file, or String.Empty when all pass. The parameter file is the only
    ''' input checked for existence, and an empty PARAMFILE also fails that check.
    ''' </summary>
    Private Function Validations() As String
        Dim sresult As String = String.Empty
        If INPUTDIR = "" Then
            sresult = "Input Directory is empty."
            Return sresult
        End If

        If OUTPUTDIR = "" Then
            sresult = "Output Directory is empty."
            Return sresult
        End If

        If CSV_SEP_DATA = "" Then
            sresult = "You need to indicate a column separating character for the data."
            Return sresult
        End If

        If Not File.Exists(PARAMFILE) Then
            sresult = "Fichier de paramètres inexistant"
            Return sresult
        End If

        Return sresult

    End Function


    ''' <summary>
    ''' Polls the output folder's log on the same one-second grid as the routing screen, ending when
    ''' the run finishes or Close sets mkillProcess; read errors are skipped until the next tick.
    ''' </summary>
    Sub ReadFileInTime()
        Dim logFile As String
        Dim NextRunTime As DateTime = DateTime.Now
        NextRunTime = NextRunTime.AddSeconds(1)


        While mIsNotCreating = False

            If mkillProcess = True Then
                Exit While
            End If

            ' Each due time moves forward by exactly one second from the previous one, so a late
            ' pass does not shift later reads.
            If DateTime.Compare(DateTime.Now, NextRunTime) > 0 Then
                logFile = OUTPUTDIR + "\SaltGauging.log"

                If File.Exists(logFile) Then
                    Try
                        ResultsString = File.ReadAllText(logFile)
                    Catch ex As Exception
                    End Try

                End If
                NextRunTime = NextRunTime.AddSeconds(1)
            End If
        End While


    End Sub

    ''' <summary>
    ''' Modal dialog limited to CSV files; OK returns the full path, and any other result returns
    ''' defaultfile.
    ''' </summary>
    Public Function OpenFile_param(defaultfile As String) As String
        Dim openFileDialog1 As New Forms.OpenFileDialog()
        openFileDialog1.AddExtension = True
        openFileDialog1.Filter = "CSV file |*.csv"
        openFileDialog1.FilterIndex = 0
        openFileDialog1.Title = "Parameter file"

        If openFileDialog1.ShowDialog() = Forms.DialogResult.OK Then
            Return openFileDialog1.FileName

        Else
            Return defaultfile
        End If

    End Function

End Class
