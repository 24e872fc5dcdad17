' Collects dam data, curve file paths, an output folder, a discharge coefficient and a routing
' method from bound properties, then runs an embedded R script in a hidden Rscript process and
' shows its log. ReservoirRouting clears the message, marks a run as active through mIsNotCreating
' and starts two background tasks. ReservoirRoutingFloods validates, writes the script and a name
' = "value" settings file to the temp folder, runs Rscript and waits. Meanwhile ReadFileInTime
' rereads the log into ResultsString about once a second. The run task sets mIsNotCreating back to
' True, which ends the polling loop; Close kills the process and sets mkillProcess, which also
' ends it.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows

Imports Microsoft.Win32
Imports Microsoft.WindowsAPICodePack.Dialogs

Imports System.Threading.Tasks
Imports System.IO

Public Class ReservoirRoutingViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Parent view model; only its AreRLibraries flag is read here, to decide whether the run
    ''' command is enabled.
    ''' </summary>
    Private mR2M As TeREsAViewModel

    ''' <summary>
    ''' Dam inputs are kept as text and written unconverted into the settings file; Validations only
    ''' checks that each one is non-empty.
    ''' </summary>
    Private mName_Dam As String = ""
    Private mHeight_Dam As String = ""
    Private mInitial_Level As String = ""
    Private mLength_Dam As String = ""

    ''' <summary>
    ''' Each command is built once in the constructor and exposed through a read-only property of
    ''' the same name without the m prefix.
    ''' </summary>
    Private mReservoirRoutingCommand As System.Windows.Input.ICommand
    Private mOpenWater_Level_CurveCommand As System.Windows.Input.ICommand
    Private mOpenDischarge_Curve_1Command As System.Windows.Input.ICommand
    Private mOpenDischarge_Curve_2Command As System.Windows.Input.ICommand
    Private mOpenHydrographsCommand As System.Windows.Input.ICommand
    Private mOpenOutputCommand As System.Windows.Input.ICommand

    ''' <summary>
    ''' Input file paths picked through OpenFile_csv; the three curve paths lose any trailing
    ''' backslash in their setters, the hydrograph path does not.
    ''' </summary>
    Private mWater_Level_Curve As String = ""
    Private mDischarge_Curve_1 As String = ""
    Private mDischarge_Curve_2 As String = ""
    Private mHydrographs As String = ""
    ''' <summary>
    ''' Output folder; both the run task and the polling task look for Reservoir_Routing.log
    ''' directly inside it.
    ''' </summary>
    Private mOUTPUTPATH As String = ""
    ''' <summary>
    ''' Starts at 2.1, the default named in the validation message for this field.
    ''' </summary>
    Private mCoef_Discharge As String = "2.1"

    ''' <summary>
    ''' Routing method choices; the constructor fills this with a single entry and selects it, so
    ''' Method starts non-empty.
    ''' </summary>
    Private mMethod_Enum As List(Of String)
    Private mMethod As String = ""

    Private mValidationMessage As String = String.Empty

    ''' <summary>
    ''' Set by Close and never reset; once True, every ReadFileInTime loop of this instance exits at
    ''' its next pass, including loops started by later runs.
    ''' </summary>
    Private mkillProcess As Boolean

    ''' <summary>
    ''' True while no run is in progress. It is set False before the tasks start and back to True at
    ''' the end of ReservoirRoutingFloods, on both the validation-failure path and the finished
    ''' path.
    ''' </summary>
    Private mIsNotCreating As Boolean = True
    Private mResults As String = String.Empty

    Private mHelpImage As Windows.Media.ImageSource
    Private mHelpCommand As System.Windows.Input.ICommand
    ''' <summary>
    ''' Rscript process of the current run; Nothing until the first run starts, and disposed after
    ''' each run while the field still refers to it.
    ''' </summary>
    Private newProc As System.Diagnostics.Process

    ''' <summary>
    ''' Wires each command to its Execute and CanExecute methods; only the run command has a real
    ''' condition, the others are always enabled.
    ''' </summary>
    Public Sub New(r2m As TeREsAViewModel)
        mR2M = r2m
        Me.mOpenWater_Level_CurveCommand = New RelayCommand(Of Object)(AddressOf Me.OpenWater_Level_Curve, AddressOf Me.CanOpenWater_Level_Curve)
        Me.mOpenDischarge_Curve_1Command = New RelayCommand(Of Object)(AddressOf Me.OpenDischarge_Curve_1, AddressOf Me.CanOpenDischarge_Curve_1)
        Me.mOpenDischarge_Curve_2Command = New RelayCommand(Of Object)(AddressOf Me.OpenDischarge_Curve_2, AddressOf Me.CanOpenDischarge_Curve_2)
        Me.mOpenHydrographsCommand = New RelayCommand(Of Object)(AddressOf Me.OpenHydrographs, AddressOf Me.CanOpenHydrographs)
        Me.mOpenOutputCommand = New RelayCommand(Of Object)(AddressOf Me.OpenOutput, AddressOf Me.CanOpenOutput)
        Me.mReservoirRoutingCommand = New RelayCommand(Of Object)(AddressOf Me.ReservoirRouting, AddressOf Me.CanReservoirRouting)
        Me.mHelpCommand = New RelayCommand(Of Object)(AddressOf Me.HelpImageComm, AddressOf Me.CanHelp)

        mMethod_Enum = New List(Of String)
        mMethod_Enum.Add("Modified Puls")
        mMethod = mMethod_Enum(0)
    End Sub

    ''' <summary>
    ''' Called when the screen closes. It ends newProc, the run this screen started. Always returns
    ''' True.
    ''' </summary>
    Public Function Close() As Boolean
        ' Any exception from Kill, for example when no run has started and newProc is Nothing, is
        ' swallowed here so that mkillProcess is still set.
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

    Public Property ValidationMessage As String
        Get
            Return Me.mValidationMessage
        End Get
        Set(value As String)
            mValidationMessage = Value

            RaisePropertyChanged("ValidationMessage")
        End Set
    End Property

    ''' <summary>
    ''' Written from both background tasks: the polling task overwrites it with the current log, and
    ''' the run task replaces it with the final log and may append an error line.
    ''' </summary>
    Public Property ResultsString As String
        Get
            Return mResults
        End Get
        Set(value As String)
            mResults = Value
            RaisePropertyChanged("ResultsString")
        End Set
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

    Private Function CanHelp(ByVal param As Object) As Boolean
        Return True

    End Function

    Public ReadOnly Property HelpCommand As System.Windows.Input.ICommand
        Get
            Return Me.mHelpCommand
        End Get
    End Property

    ''' <summary>
    ''' The command parameter's text is used as an application resource key; TryCast leaves
    ''' HelpImage as Nothing when the resource is missing or is not an ImageSource.
    ''' </summary>
    Private Sub HelpImageComm(ByVal param As Object)
        Me.HelpImage = TryCast(Application.Current.Resources(param.ToString()), Windows.Media.ImageSource)
    End Sub

    ''' <summary>
    ''' Returns its own name as a fixed string, the kind of key HelpImageComm looks up; the other
    ''' Help_RR_ properties follow the same pattern.
    ''' </summary>
    Public ReadOnly Property Help_RR_Coefficient As String
        Get

            Return "Help_RR_Coefficient"

        End Get
    End Property

    Public ReadOnly Property Help_RR_Create As String
        Get

            Return "Help_RR_Create"

        End Get
    End Property

    Public ReadOnly Property Help_RR_H_Q1 As String
        Get

            Return "Help_RR_H_Q1"

        End Get
    End Property

    Public ReadOnly Property Help_RR_H_Q2 As String
        Get

            Return "Help_RR_H_Q2"

        End Get
    End Property

    Public ReadOnly Property Help_RR_H_Vol As String
        Get

            Return "Help_RR_H_Vol"

        End Get
    End Property

    Public ReadOnly Property Help_RR_Hydrographs As String
        Get

            Return "Help_RR_Hydrographs"

        End Get
    End Property

    Public ReadOnly Property Help_RR_Parameters As String
        Get

            Return "Help_RR_Parameters"

        End Get
    End Property

    Public Property Name_Dam As String
        Get
            Return mName_Dam
        End Get
        Set(value As String)
            mName_Dam = value
            RaisePropertyChanged("Name_Dam")
        End Set
    End Property

    Public Property Height_Dam As String
        Get
            Return mHeight_Dam
        End Get
        Set(value As String)
            mHeight_Dam = value
            RaisePropertyChanged("Height_Dam")
        End Set
    End Property

    Public Property Length_Dam As String
        Get
            Return mLength_Dam
        End Get
        Set(value As String)
            mLength_Dam = value
            RaisePropertyChanged("Length_Dam")
        End Set
    End Property

    Public Property Initial_Level As String
        Get
            Return mInitial_Level
        End Get
        Set(value As String)
            mInitial_Level = value
            RaisePropertyChanged("Initial_Level")
        End Set
    End Property

    Public Property Water_Level_Curve As String
        Get
            Return mWater_Level_Curve
        End Get
        Set(value As String)
            ' Removes every trailing backslash, for example "C:\data\curve.csv\" becomes
            ' "C:\data\curve.csv", before storing and notifying.
            mWater_Level_Curve = value.TrimEnd("\"c)
            RaisePropertyChanged("Water_Level_Curve")
        End Set
    End Property

    Public Property Discharge_Curve_1 As String
        Get
            Return mDischarge_Curve_1
        End Get
        Set(value As String)
            mDischarge_Curve_1 = value.TrimEnd("\"c)
            RaisePropertyChanged("Discharge_Curve_1")
        End Set
    End Property

    Public Property Discharge_Curve_2 As String
        Get
            Return mDischarge_Curve_2
        End Get
        Set(value As String)
            mDischarge_Curve_2 = value.TrimEnd("\"c)
            RaisePropertyChanged("Discharge_Curve_2")
        End Set
    End Property

    Public Property Hydrographs As String
        Get
            Return mHydrographs
        End Get
        Set(value As String)
            ' Unlike the curve paths, stored exactly as given.
            mHydrographs = value
            RaisePropertyChanged("Hydrographs")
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

    Public Property Coef_Discharge As String
        Get
            Return mCoef_Discharge
        End Get
        Set(value As String)
            mCoef_Discharge = value
            RaisePropertyChanged("Coef_Discharge")
        End Set
    End Property

    Public Property Method As String
        Get
            Return mMethod
        End Get
        Set(value As String)
            mMethod = value
            RaisePropertyChanged("Method")
        End Set
    End Property

    Public Property Method_Enum As List(Of String)
        Get
            Return mMethod_Enum
        End Get
        Set(value As List(Of String))
            mMethod_Enum = value
            RaisePropertyChanged("Method_Enum")
        End Set
    End Property

    Public ReadOnly Property OpenWater_Level_CurveCommand As System.Windows.Input.ICommand
        Get
            Return Me.mOpenWater_Level_CurveCommand
        End Get
    End Property

    Private Function CanOpenWater_Level_Curve(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenWater_Level_Curve(ByVal param As Object)
        Dim t As String
        ' OpenFile_csv returns the current value on cancel, so the comparison skips the setter and
        ' raises no change notification; a new pick goes through the setter and its trimming.
        t = OpenFile_csv(Water_Level_Curve)
        If Water_Level_Curve <> t Then
            Water_Level_Curve = t
        End If
    End Sub

    Public ReadOnly Property OpenDischarge_Curve_1Command As System.Windows.Input.ICommand
        Get
            Return Me.mOpenDischarge_Curve_1Command
        End Get
    End Property

    Private Function CanOpenDischarge_Curve_1(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenDischarge_Curve_1(ByVal param As Object)
        Dim t As String
        t = OpenFile_csv(Discharge_Curve_1)
        If Discharge_Curve_1 <> t Then
            Discharge_Curve_1 = t
        End If
    End Sub

    Public ReadOnly Property OpenDischarge_Curve_2Command As System.Windows.Input.ICommand
        Get
            Return Me.mOpenDischarge_Curve_2Command
        End Get
    End Property

    Private Function CanOpenDischarge_Curve_2(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenDischarge_Curve_2(ByVal param As Object)
        Dim t As String
        t = OpenFile_csv(Discharge_Curve_2)
        If Discharge_Curve_2 <> t Then
            Discharge_Curve_2 = t
        End If
    End Sub

    Public ReadOnly Property OpenHydrographsCommand As System.Windows.Input.ICommand
        Get
            Return Me.mOpenHydrographsCommand
        End Get
    End Property

    Private Function CanOpenHydrographs(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenHydrographs(ByVal param As Object)
        Dim t As String
        t = OpenFile_csv(Hydrographs)
        If Hydrographs <> t Then
            Hydrographs = t
        End If
    End Sub

    Public ReadOnly Property OpenOutputCommand As System.Windows.Input.ICommand
        Get
            Return Me.mOpenOutputCommand
        End Get
    End Property

    Private Function CanOpenOutput(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenOutput(ByVal param As Object)
        ' The current folder is passed as the starting point and the result is always assigned
        ' back.
        Dim importExport As New ImportExport()
        OUTPUTPATH = importExport.OpenDirectory(OUTPUTPATH)
    End Sub

    Public ReadOnly Property ReservoirRoutingCommand As System.Windows.Input.ICommand
        Get
            Return Me.mReservoirRoutingCommand
        End Get
    End Property

    Private Function CanReservoirRouting(ByVal param As Object) As Boolean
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

    Private Sub ReservoirRouting(ByVal param As Object)
        ' Cleared up front because the run task sets this only when validation fails.
        Me.ValidationMessage = String.Empty
        ' Must be False before the tasks start: ReadFileInTime loops only while it is False and
        ' would otherwise end at once.
        mIsNotCreating = False

        RaisePropertyChanged("IsCreating")

        ' The two tasks run in parallel on pool threads and neither is awaited, so this method
        ' returns at once and the UI stays responsive while Rscript runs.
        Task.Factory.StartNew(AddressOf ReadFileInTime)


        Task.Factory.StartNew(AddressOf ReservoirRoutingFloods)

    End Sub

    Sub ReservoirRoutingFloods()
        ' Cleared so text from an earlier run does not remain; the polling task may refill it as
        ' soon as the new log appears.
        ResultsString = ""
        ' Validation happens here on the background thread, after polling has already started; on
        ' failure, resetting the flag also ends that loop.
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

                ' Overwrites the embedded script in the temp folder on every run, since append is
                ' False.
                My.Computer.FileSystem.WriteAllBytes(TempDirPath + "Reservoir_Routing_script.r", My.Resources.Reservoir_Routing_script, False)

                ' Each setting becomes a name = "value" line, for example Coef_Discharge = "2.1",
                ' replacing any earlier file of this name in the temp folder.
                Using sw As StreamWriter = New StreamWriter(TempDirPath & "Reservoir_Routing.Renviron", False)
                    sw.WriteLine("Name_Dam = """ + Name_Dam + """")
                    sw.WriteLine("Height_Dam = """ + Height_Dam + """")
                    sw.WriteLine("Initial_Level = """ + Initial_Level + """")
                    sw.WriteLine("Length_Dam = """ + Length_Dam + """")
                    sw.WriteLine("Water_Level_Curve = """ + Water_Level_Curve + """")
                    sw.WriteLine("Discharge_Curve_1 = """ + Discharge_Curve_1 + """")
                    sw.WriteLine("Discharge_Curve_2 = """ + Discharge_Curve_2 + """")
                    sw.WriteLine("Hydrographs = """ + Hydrographs + """")
                    sw.WriteLine("outputDir = """ + OUTPUTPATH + """")
                    sw.WriteLine("Coef_Discharge = """ + Coef_Discharge + """")
                    sw.WriteLine("Method= """ + Method + """")
                End Using ' the using statement automatically calls Dispose() which closes the stream
                ' For example, OUTPUTPATH "D:\out" gives "D:\out\Reservoir_Routing.log", the same
                ' path ReadFileInTime builds.
                logfilepathwithname = OUTPUTPATH + "\Reservoir_Routing.log"

                ' Removed first so that neither the polling task nor the final read shows a log
                ' left by an earlier run; a failed delete is ignored, and the old log may then
                ' appear.
                If System.IO.File.Exists(logfilepathwithname) Then
                    Try
                        System.IO.File.Delete(logfilepathwithname)
                    Catch ex As Exception
                    End Try

                End If

                Dim rExecFileNames() As String
                ' Searches the whole configured R folder tree and uses the first Rscript.exe
                ' found; a missing folder throws and is handled by the Catch below.
                rExecFileNames = System.IO.Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", System.IO.SearchOption.AllDirectories)

                If rExecFileNames.Length > 0 Then
                    ' The current directory is process-wide. The temp folder is set so that
                    ' Rscript, started with no working directory of its own, inherits it. The
                    ' earlier folder is restored after the run and in the Catch.
                    System.IO.Directory.SetCurrentDirectory(TempDirPath)

                    newProc = New System.Diagnostics.Process
                    newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    newProc.StartInfo.FileName = rExecFileNames(0)
                    ' The script path is quoted so a temp path containing spaces stays one
                    ' argument; --vanilla follows it.
                    newProc.StartInfo.Arguments = """" & TempDirPath & "Reservoir_Routing_script.r"" --vanilla"
                    newProc.Start()
                    ' Blocks this background task, not the UI thread, until the script ends or
                    ' Close kills it.
                    newProc.WaitForExit()

                    Dim processstatus As Integer
                    ' Read before Dispose releases the process object.
                    processstatus = newProc.ExitCode
                    newProc.Dispose()


                    If File.Exists(logfilepathwithname) Then
                        ' Replaces whatever the polling task last showed with the complete final
                        ' log.
                        ResultsString = File.ReadAllText(logfilepathwithname)

                    End If

                    ' A failing exit code is only appended to the shown text, also when the script
                    ' wrote no log. No exception is raised.
                    If processstatus <> 0 Then
                        ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & processstatus
                    End If


                    System.IO.Directory.SetCurrentDirectory(curDir)
                Else
                    ' Reached when the R folder exists but holds no Rscript.exe anywhere below it.
                    ResultsString = ControlChars.NewLine & My.Settings.RFolder & "\bin\Rscript.exe" & "not found. Something is wrong. Please update R folder."
                End If
            Catch ex As Exception
                ' A missing R folder, a failed write or start ends the run with its message.
                System.IO.Directory.SetCurrentDirectory(curDir)
                ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
            End Try
            ' Reached whether or not Rscript was found or the run failed, so the command always
            ' becomes available again after a run.
            mIsNotCreating = True

            RaisePropertyChanged("IsCreating")
        End If
    End Sub

    ''' <summary>
    ''' Checks fields in a fixed order and returns the message for the first empty one, or
    ''' String.Empty when all are set. For example, a named dam with an empty Height_Dam returns the
    ''' height message and checks nothing further. Only emptiness is tested, not whether numbers
    ''' parse or files exist.
    ''' </summary>
    Private Function Validations() As String
        Dim sresult As String = String.Empty

        If Name_Dam = "" Then
            sresult = "You should indicate the name of the dam."
            Return sresult
        End If

        If Height_Dam = "" Then
            sresult = "You need to indicate the height of the dam."
            Return sresult
        End If

        If Length_Dam = "" Then
            sresult = "You need to indicate the length of the crest of the dam."
            Return sresult
        End If

        If Initial_Level = "" Then
            sresult = "You need to indicate the initial water elevation in the reservoir."
            Return sresult
        End If

        If Water_Level_Curve = "" Then
            sresult = "You need to indicate the water level curve of the reservoir."
            Return sresult
        End If

        If Discharge_Curve_1 = "" Then
            sresult = "You need to indicate at least 1 discharge curve."
            Return sresult
        End If

        If Hydrographs = "" Then
            sresult = "You need to indicate the hydrographs."
            Return sresult
        End If

        If OUTPUTPATH = "" Then
            sresult = "You need to indicate the output folder."
            Return sresult
        End If

        If Coef_Discharge = "" Then
            sresult = "You need to indicate the coefficient of discharge (default= 2.1)."
            Return sresult
        End If

        If Method = "" Then
            sresult = "You need to indicate the method for the routing."
            Return sresult
        End If

        Return sresult

    End Function

    ''' <summary>
    ''' Shows a modal file dialog offering CSV, data and all-files filters. OK returns the chosen
    ''' full path; any other result returns defaultfile unchanged.
    ''' </summary>
    Public Function OpenFile_csv(defaultfile As String) As String
        Dim openFileDialog1 As New Forms.OpenFileDialog()
        openFileDialog1.AddExtension = True
        openFileDialog1.Filter = "CSV file |*.csv|Data file |*.dat|All Files (*.*) |*.*"
        openFileDialog1.FilterIndex = 0
        openFileDialog1.Title = "Open data file"

        If openFileDialog1.ShowDialog() = Forms.DialogResult.OK Then
            Return openFileDialog1.FileName

        Else
            Return defaultfile
        End If

    End Function

    ''' <summary>
    ''' Polls until the run ends or Close sets mkillProcess. The first read is due one second after
    ''' the start, and each later due time is the previous one plus a second, not now plus a second,
    ''' so reads stay on a one-second grid. The clock is checked on every pass without sleeping.
    ''' </summary>
    Sub ReadFileInTime()
        Dim logFile As String
        Dim NextRunTime As DateTime = DateTime.Now
        NextRunTime = NextRunTime.AddSeconds(1)

        While mIsNotCreating = False

            If mkillProcess = True Then
                Exit While
            End If

            ' Compare is positive only once the current time is past the due time.
            If DateTime.Compare(DateTime.Now, NextRunTime) > 0 Then
                logFile = OUTPUTPATH + "\Reservoir_Routing.log"

                If File.Exists(logFile) Then
                    Try
                        ' Read errors are ignored; the next tick simply tries again.
                        ResultsString = File.ReadAllText(logFile)
                    Catch ex As Exception
                    End Try

                End If
                NextRunTime = NextRunTime.AddSeconds(1)
            End If
        End While


    End Sub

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

End Class
