' Backs a screen that runs an R script over a folder of data: the user picks input and output
' folders, a column separator, and the durations and return periods to include, then starts the
' run with the IDF command. Two background tasks share the work. IDFTimeSeries validates the
' inputs, writes both embedded R scripts and an IDFi.Renviron settings file to the temp folder,
' and runs Rscript.exe. Meanwhile ReadFileInTime rereads IDF_Computing.log from the output folder
' about once a second into ResultsString. mIsNotCreating is the flag they share: IDF clears it
' before starting either task, the polling loop runs while it stays False, and IDFTimeSeries sets
' it back on both its validation path and its run path. Close kills the running process and sets
' mkillProcess, which also stops the polling loop.
Imports System.Windows.Input
Imports System.IO
Imports System.Windows.Forms
Imports System.Windows
Imports System.Windows.Media
Imports System.Threading


Public Class IDFComputingViewModel
    Inherits ViewModelBase

#Region "Private Members"

    ''' <summary>
    ''' Only AreRLibraries is read from it, to gate the IDF command.
    ''' </summary>
    Private mR2M As TeREsAViewModel
    Private mIDFCommand As ICommand
    Private mOpenInputCommand As ICommand
    Private mOpenOutputCommand As ICommand

    ''' <summary>
    ''' Folder paths are stored without trailing backslashes (see the setters). Empty means no
    ''' folder was chosen, which Validations rejects.
    ''' </summary>
    Private mINPUT_NAME As String = ""
    Private mOUTPUT_NAME As String = ""
    ''' <summary>
    ''' The default separator is a comma. It is written unchanged into the sep.data line of
    ''' IDFi.Renviron.
    ''' </summary>
    Private mCSV_SEP_DATA As String = ","
    Private mValidationMessage As String = String.Empty
    ''' <summary>
    ''' Set only by Close and never cleared, so once it is True every later ReadFileInTime loop
    ''' exits on its first pass.
    ''' </summary>
    Private mkillProcess As Boolean = False
    ''' <summary>
    ''' True while idle. CanIDF, the ReadFileInTime loop condition and IsCreating all read it. IDF
    ''' sets it False on the calling thread and IDFTimeSeries sets it True from a worker task.
    ''' </summary>
    Private mIsNotCreating As Boolean = True
    Private mResults As String = String.Empty

    ''' <summary>
    ''' Each duration flag maps to one fixed slot in the Duration vector written by IDFTimeSeries,
    ''' and all start selected.
    ''' </summary>
    Private mDur_1 As Boolean = True
    Private mDur_2 As Boolean = True
    Private mDur_4 As Boolean = True
    Private mDur_6 As Boolean = True
    Private mDur_12 As Boolean = True
    Private mDur_24 As Boolean = True
    Private mDur_48 As Boolean = True
    Private mDur_72 As Boolean = True

    ''' <summary>
    ''' Return periods use the same scheme: each flag is one slot of the ReturnPeriod vector, and
    ''' all start selected.
    ''' </summary>
    Private mRP_2 As Boolean = True
    Private mRP_5 As Boolean = True
    Private mRP_10 As Boolean = True
    Private mRP_20 As Boolean = True
    Private mRP_30 As Boolean = True
    Private mRP_50 As Boolean = True
    Private mRP_100 As Boolean = True
    Private mRP_300 As Boolean = True
    Private mRP_500 As Boolean = True
    Private mRP_1000 As Boolean = True

    '' help frame---------------------
    Private mHelpImage As ImageSource
    Private mHelpCommand As ICommand

#End Region


#Region "Constructors"

    ''' <summary>
    ''' Each command pairs two private methods of this class for execute and can-execute. Only the
    ''' IDF command has a real condition (CanIDF); the others always return True.
    ''' </summary>
    Public Sub New(ByVal r2m As TeREsAViewModel)

        MyBase.New()

        mR2M = r2m
        mOpenInputCommand = New RelayCommand(Of Object)(AddressOf OpenInput, AddressOf CanOpenInput)
        mOpenOutputCommand = New RelayCommand(Of Object)(AddressOf OpenOutput, AddressOf CanOpenOutput)
        mIDFCommand = New RelayCommand(Of Object)(AddressOf IDF, AddressOf CanIDF)

        mHelpCommand = New RelayCommand(Of Object)(AddressOf HelpImageComm, AddressOf CanHelp)

    End Sub


    ''' <summary>
    ''' Kills newProc, the run this screen started. A failure is swallowed. Setting mkillProcess
    ''' also ends the ReadFileInTime loop. Always returns True.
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

#End Region

#Region "Public Properties"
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

#Region "helping images properties"
    '' help frame---------------------
    Public Property HelpImage As ImageSource
        Get
            Return mHelpImage
        End Get
        Set(value As ImageSource)
            mHelpImage = value
            RaisePropertyChanged("HelpImage")
        End Set
    End Property

    Private Function CanHelp(ByVal param As Object) As Boolean
        Return True
    End Function

    Public ReadOnly Property HelpCommand As ICommand
        Get
            Return mHelpCommand
        End Get

    End Property

    ''' <summary>
    ''' param is a resource key, normally one of the Help_* strings below. TryCast leaves HelpImage
    ''' as Nothing when the resource is not an ImageSource, and a Nothing param throws on ToString.
    ''' </summary>
    Private Sub HelpImageComm(ByVal param As Object)
        HelpImage = TryCast(System.Windows.Application.Current.Resources(param.ToString()), ImageSource)
    End Sub

    ''' <summary>
    ''' Each Help_* property returns its own name, which serves as a key that HelpImageComm looks up
    ''' in the application resources.
    ''' </summary>
    Public ReadOnly Property Help_IDF_Create As String
        Get
            Return "Help_IDF_Create"
        End Get
    End Property

    Public ReadOnly Property Help_IDF_Duration As String
        Get
            Return "Help_IDF_Duration"
        End Get
    End Property

    Public ReadOnly Property Help_IDF_Input As String
        Get
            Return "Help_IDF_Input"
        End Get
    End Property

    Public ReadOnly Property Help_IDF_ReturnPeriods As String
        Get
            Return "Help_IDF_ReturnPeriods"
        End Get
    End Property

    Public ReadOnly Property Help_IDF_Separator As String
        Get
            Return "Help_IDF_Separator"
        End Get
    End Property

#End Region


    Public Property INPUTNAME As String
        Get
            Return mINPUT_NAME
        End Get
        Set(value As String)
            ' Trailing backslashes are trimmed, so "C:\data\" becomes "C:\data" and the later
            ' "\IDF_Computing.log" join gives one separator. Setting Nothing throws here.
            mINPUT_NAME = value.TrimEnd("\"c)
            RaisePropertyChanged("INPUTNAME")
        End Set
    End Property

    Public Property OUTPUTNAME As String
        Get
            Return mOUTPUT_NAME
        End Get
        Set(value As String)
            mOUTPUT_NAME = value.TrimEnd("\"c)
            RaisePropertyChanged("OUTPUTNAME")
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

    Public Property Dur_1 As Boolean
        Get
            Return mDur_1
        End Get
        Set(value As Boolean)
            mDur_1 = value
            RaisePropertyChanged("Dur_1")
        End Set
    End Property

    Public Property Dur_2 As Boolean
        Get
            Return mDur_2
        End Get
        Set(value As Boolean)
            mDur_2 = value
            RaisePropertyChanged("Dur_2")
        End Set
    End Property

    Public Property Dur_4 As Boolean
        Get
            Return mDur_4
        End Get
        Set(value As Boolean)
            mDur_4 = value
            RaisePropertyChanged("Dur_4")
        End Set
    End Property

    Public Property Dur_6 As Boolean
        Get
            Return mDur_6
        End Get
        Set(value As Boolean)
            mDur_6 = value
            RaisePropertyChanged("Dur_6")
        End Set
    End Property

    Public Property Dur_12 As Boolean
        Get
            Return mDur_12
        End Get
        Set(value As Boolean)
            mDur_12 = value
            RaisePropertyChanged("Dur_12")
        End Set
    End Property

    Public Property Dur_24 As Boolean
        Get
            Return mDur_24
        End Get
        Set(value As Boolean)
            mDur_24 = value
            RaisePropertyChanged("Dur_24")
        End Set
    End Property

    Public Property Dur_48 As Boolean
        Get
            Return mDur_48
        End Get
        Set(value As Boolean)
            mDur_48 = value
            RaisePropertyChanged("Dur_48")
        End Set
    End Property

    Public Property Dur_72 As Boolean
        Get
            Return mDur_72
        End Get
        Set(value As Boolean)
            mDur_72 = value
            RaisePropertyChanged("Dur_72")
        End Set
    End Property

    Public Property RP_2 As Boolean
        Get
            Return mRP_2
        End Get
        Set(value As Boolean)
            mRP_2 = value
            RaisePropertyChanged("RP_2")
        End Set
    End Property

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

    Public Property RP_20 As Boolean
        Get
            Return mRP_20
        End Get
        Set(value As Boolean)
            mRP_20 = value
            RaisePropertyChanged("RP_20")
        End Set
    End Property

    Public Property RP_30 As Boolean
        Get
            Return mRP_30
        End Get
        Set(value As Boolean)
            mRP_30 = value
            RaisePropertyChanged("RP_30")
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

    Public Property RP_300 As Boolean
        Get
            Return mRP_300
        End Get
        Set(value As Boolean)
            mRP_300 = value
            RaisePropertyChanged("RP_300")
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

    Public ReadOnly Property OpenInputCommand() As ICommand
        Get
            Return mOpenInputCommand
        End Get

    End Property

    Private Function CanOpenInput(ByVal param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' ImportExport.OpenDirectory receives the current folder, and whatever it returns replaces
    ''' INPUTNAME through the trimming setter.
    ''' </summary>
    Private Sub OpenInput(ByVal param As Object)
        Dim importExport As New ImportExport
        INPUTNAME = importExport.OpenDirectory(INPUTNAME)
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
        OUTPUTNAME = importExport.OpenDirectory(OUTPUTNAME)
    End Sub

    Public ReadOnly Property IDFCommand() As ICommand
        Get
            Return mIDFCommand
        End Get

    End Property


    ''' <summary>
    ''' Enabled only when mR2M reports that the R libraries are present and no run is in progress.
    ''' </summary>
    Private Function CanIDF(ByVal param As Object) As Boolean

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

    Private newProc As Process

    ''' <summary>
    ''' mIsNotCreating must be False before ReadFileInTime starts, because its loop tests the flag
    ''' first and would otherwise end at once. The two tasks then run in parallel with no ordering
    ''' between them; the poller simply finds no log until one is written.
    ''' </summary>
    Private Sub IDF(ByVal param As Object)
        ValidationMessage = String.Empty
        mIsNotCreating = False
        RaisePropertyChanged("IsCreating")

        Task.Factory.StartNew(AddressOf ReadFileInTime)

        Task.Factory.StartNew(AddressOf IDFTimeSeries)

    End Sub

#End Region

#Region "IDF functions"

    ''' <summary>
    ''' Runs on a worker task. Validation failures go to ValidationMessage and end the run before
    ''' anything is written; otherwise results and errors go to ResultsString.
    ''' </summary>
    Public Sub IDFTimeSeries()

        ResultsString = ""
        Dim validation As String = Validations()
        If validation <> String.Empty Then
            ValidationMessage = validation
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
            Exit Sub
        Else

            '' all right... grab the interface and create the files rs_functions.R in %TEMP%\
            Dim tempPath As String = Path.GetTempPath()
            '' save current dir
            Dim oldDir As String = Directory.GetCurrentDirectory()
            Try
                ' Passing False means overwrite, so both embedded scripts are rewritten to the
                ' temp folder on every run.
                My.Computer.FileSystem.WriteAllBytes(tempPath + "interface_RS_functions.r", My.Resources.interface_RS_functions, False)

                My.Computer.FileSystem.WriteAllBytes(tempPath + "IDF_Computing_script.r", My.Resources.IDF_Computing_script, False)


                ' IDFi.Renviron carries the settings as R-style assignments, with each folder path
                ' and the separator placed between double quotes.
                Using outputFile As New StreamWriter(tempPath + "IDFi.Renviron", False)

                    outputFile.WriteLine("inputDir = """ + INPUTNAME + """")
                    outputFile.WriteLine("outputDir = """ + OUTPUTNAME + """")

                    ' An unchecked duration is written as "0" rather than dropped, so the vector
                    ' always has nine entries ending in an unquoted 0. With only Dur_1 and Dur_24
                    ' checked the line reads: Duration = c("1", "0", "0", "0", "0", "24", "0", "0"
                    ' ,0).
                    outputFile.WriteLine("Duration = c(""" & If(Dur_1 = True, 1, 0) & """, """ & If(Dur_2 = True, 2, 0) & """, """ & If(Dur_4 = True, 4, 0) & """, """ & If(Dur_6 = True, 6, 0) & """, """ & If(Dur_12 = True, 12, 0) & """, """ & If(Dur_24 = True, 24, 0) & """, """ & If(Dur_48 = True, 48, 0) & """, """ & If(Dur_72 = True, 72, 0) & """ ,0)")
                    ' Return periods use the same layout: ten quoted slots plus a trailing 0,
                    ' eleven entries in all. With every box checked (the default) the values are
                    ' 2, 5, 10, 20, 30, 50, 100, 300, 500, 1000, 0.
                    outputFile.WriteLine("ReturnPeriod = c(""" & If(RP_2 = True, 2, 0) & """, """ & If(RP_5 = True, 5, 0) & """, """ & If(RP_10 = True, 10, 0) & """, """ & If(RP_20 = True, 20, 0) & """, """ & If(RP_30 = True, 30, 0) & """, """ & If(RP_50 = True, 50, 0) & """, """ & If(RP_100 = True, 100, 0) & """, """ & If(RP_300 = True, 300, 0) & """ , """ & If(RP_500 = True, 500, 0) & """ , """ & If(RP_1000 = True, 1000, 0) & """,0 )")
                    outputFile.WriteLine("sep.data = """ + CSV_SEP_DATA + """")

                End Using

                ' The old log is removed first so that neither the poller nor the final read shows
                ' a previous run's text. A failed delete is ignored, in which case the old text
                ' can still appear.
                Dim logFile As String = OUTPUTNAME + "\IDF_Computing.log"
                If File.Exists(logFile) Then
                    Try
                        File.Delete(logFile)
                    Catch ex As Exception
                    End Try
                End If

                '' here we know R exists
                Dim path_Rscriptexe As String() = Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", SearchOption.AllDirectories)

                ' The Directory.GetFiles call above searched My.Settings.RFolder and all its
                ' subfolders, and the first Rscript.exe found is used. A missing RFolder throws
                ' and lands in the Catch.
                If path_Rscriptexe.Length > 0 Then

                    ' This changes the current directory for the whole application while R runs. It is
                    ' restored after WaitForExit returns, or by the Catch below when the run fails.
                    Directory.SetCurrentDirectory(tempPath)

                    ''usgae  in cmd: Rscript script.R args1 args2
                    newProc = New Process
                    newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    newProc.StartInfo.FileName = path_Rscriptexe(0)
                    ' The script path is quoted so that a temp path with spaces stays one
                    ' argument, and --vanilla follows it.
                    newProc.StartInfo.Arguments = """" + tempPath + "IDF_Computing_script.r"" --vanilla"
                    newProc.Start()
                    ' This blocks the worker task until R exits. ExitCode is read before Dispose
                    ' because the process object cannot report it afterwards.
                    newProc.WaitForExit()
                    Dim exitCode As Integer = newProc.ExitCode
                    newProc.Dispose()

                    ''read log file & show it in results box
                    If File.Exists(logFile) Then
                        ' This final read replaces whatever the poller last showed with the
                        ' complete log.
                        ResultsString = File.ReadAllText(logFile)
                    End If
                    ' The exit code is reported also when a failed run wrote no log.
                    If exitCode <> 0 Then
                        ResultsString += "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & exitCode
                    End If

                    ''back to previous working directory
                    Directory.SetCurrentDirectory(oldDir)

                Else

                    ' The message names bin\Rscript.exe, although the search above covered every
                    ' subfolder of RFolder.
                    ResultsString = vbCrLf + My.Settings.RFolder + "\bin\Rscript.exe" + "not found. Something is wrong. Please update R folder."
                End If

            Catch ex As Exception
                ' A missing R folder, a failed write or start ends the run with its message.
                Directory.SetCurrentDirectory(oldDir)
                ' The message is appended, so any log text already read stays ahead of the error.
                ResultsString += "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
            End Try

            ' Reached after success, after the not-found branch and after the Catch alike. It ends
            ' the ReadFileInTime loop and lets CanIDF return True again.
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")

        End If


    End Sub

    ''' <summary>
    ''' Checks the input folder, then the output folder, then the separator, and returns the message
    ''' for the first one missing. An empty result means all three are set.
    ''' </summary>
    Private Function Validations() As String
        Dim val As String = String.Empty
        If INPUTNAME = "" Then
            val = "You need to indicate a input folder."
            Return val
        End If

        If OUTPUTNAME = "" Then
            val = "You need to indicate a output folder."
            Return val
        End If

        If CSV_SEP_DATA = "" Then
            val = "You need to indicate a column separating character for the data."
            Return val
        End If


        Return val

    End Function


    ''' <summary>
    ''' Returns the chosen .csv path, or defaultpath unchanged when the dialog ends with anything
    ''' but OK.
    ''' </summary>
    Public Function SaveAs(ByVal defaultpath As String) As String
        Dim saver As New SaveFileDialog
        saver.AddExtension = True
        saver.DefaultExt = "csv"
        saver.Filter = "CSV File (*.csv)|*.csv"
        saver.FilterIndex = 0
        saver.Title = "Save dataset as"
        If saver.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Return saver.FileName
        End If
        Return defaultpath
    End Function

#End Region


    ''' <summary>
    ''' Runs on its own task alongside IDFTimeSeries. The loop never sleeps: it spins, and rereads
    ''' the log only once the clock passes nextRead. nextRead advances one second from its previous
    ''' value rather than from now, so a run starting at t reads just after t+1, t+2 and so on.
    ''' After a slow read, the missed ticks follow back to back until the schedule catches up.
    ''' </summary>
    Public Sub ReadFileInTime()
        '' Add start time 
        Dim nextRead As DateTime = DateTime.Now
        '' Add one second
        nextRead = nextRead.AddSeconds(1)

        '' Check the time until the computation ends or the process is killed
        While Not mIsNotCreating

            If mkillProcess Then
                Exit While
            End If


            '' If time of now pass to the assigned timer then  execute your code and add one second to the assigned timer.
            If (DateTime.Now > nextRead) Then


                'Code the time jast passed the timer. 
                Dim logFile As String = OUTPUTNAME + "\IDF_Computing.log"
                ' A failed read, such as one hitting a locked file, is skipped, and the next tick
                ' tries again.
                If File.Exists(logFile) Then
                    Try
                        ResultsString = File.ReadAllText(logFile)
                    Catch ex As Exception
                    End Try
                End If

                nextRead = nextRead.AddSeconds(1)
            End If

        End While

    End Sub

    ''' <summary>
    ''' Returns mIsNotCreating as it stands. IDF and IDFTimeSeries raise this property's change
    ''' notification each time they flip that flag.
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
