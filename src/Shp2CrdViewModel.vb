' Backs a window that turns a polygon shapefile and an elevation file into output produced by an
' Rscript run. The file pickers fill SHAPEFILENAME, DEDFILENAME and OUTPUTPATH, and CreateCommand
' then starts two background tasks: InterpretShp runs the script, and ReadFileInTime copies the
' log text into ResultsString about once a second. InterpretShp writes the bundled scripts and a
' shp2crd.Renviron settings file to the temp folder, starts Rscript.exe hidden and waits for it to
' end. The flag mIsNotCreating is shared by Create, InterpretShp, CanCreate and the poller, and
' Close sets mkillProcess so the poller stops.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Shp2CrdViewModel
    Inherits ViewModelBase

#Region "fields"
    ''' <summary>
    ''' Enabled only when mR2M.AreRLibraries is True and no run is in progress; see CanCreate.
    ''' </summary>
    Private mCreateCommand As ICommand

    Private mLoadParamCommand As ICommand
    Private mOpenSHAPEFILECommand As ICommand
    Private mOpenOUTPUTPATHCommand As ICommand
    Private mOpenDEDCommand As ICommand
    Private mSHAPEFILENAME As String = ""
    Private mDEDFILENAME As String = ""

    ''' <summary>
    ''' Unlike the other names this starts as Nothing; in VB, Nothing = "" is True, so an unset path
    ''' fails the check in Validations.
    ''' </summary>
    Private mOUTPUTPATH As String
    Private mValidationMessage As String = String.Empty
    ''' <summary>
    ''' Starts True so Create is enabled on load; InterpretShp sets it back to True on every exit
    ''' path, including a failed validation.
    ''' </summary>
    Private mIsNotCreating As Boolean = True
    Private mIsNotLoadingParam As Boolean = True
    Private mResults As String = String.Empty
    ''' <summary>
    ''' Set only by Close and otherwise reset only in the constructor, so after Close the poller of
    ''' any later run stops at once.
    ''' </summary>
    Private mkillProcess As Boolean = False
    Private mHelpImage As ImageSource
    Private mHelpCommand As ICommand

    Dim mR2M As TeREsAViewModel

    ''' <summary>
    ''' Holds the latest Rscript process so Close can kill it; InterpretShp disposes it after exit
    ''' but keeps the reference.
    ''' </summary>
    Private newProc As Process

#End Region

#Region "constructor"

    ''' <summary>
    ''' The given viewmodel is used only to query AreRLibraries in CanCreate; the file, output and
    ''' help commands are always enabled.
    ''' </summary>
    Public Sub New(ByVal r2m As TeREsAViewModel)
        mR2M = r2m
        mCreateCommand = New RelayCommand(Of Object)(AddressOf Create, AddressOf CanCreate)
        mOpenOUTPUTPATHCommand = New RelayCommand(Of Object)(AddressOf OpenOUTPUTPATH, AddressOf CanOpenOUTPUTPATH)
        mOpenSHAPEFILECommand = New RelayCommand(Of Object)(AddressOf OpenSHAPEFILE, AddressOf CanOpenSHAPEFILE)
        mOpenDEDCommand = New RelayCommand(Of Object)(AddressOf OpenDED, AddressOf CanOpenDED)
        mkillProcess = False
        ResultsString = String.Empty
        mHelpCommand = New RelayCommand(Of Object)(AddressOf HelpImageComm, AddressOf CanHelp)

    End Sub

    ''' <summary>
    ''' Kills newProc, the run this window started. An error is ignored. The method always returns
    ''' True.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            'extra - KILL the R engine if active when you close the window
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

#Region "properties"

    Public Property SHAPEFILENAME As String
        Get
            Return mSHAPEFILENAME
        End Get
        Set(ByVal value As String)
            mSHAPEFILENAME = value
            RaisePropertyChanged("SHAPEFILENAME")
        End Set
    End Property

    Public Property OUTPUTPATH As String
        Get
            Return mOUTPUTPATH
        End Get
        Set(ByVal value As String)
            mOUTPUTPATH = value
            RaisePropertyChanged("OUTPUTPATH")
        End Set
    End Property

    Public Property DEDFILENAME As String
        Get
            Return mDEDFILENAME
        End Get
        Set(ByVal value As String)
            mDEDFILENAME = value
            RaisePropertyChanged("DEDFILENAME")
        End Set
    End Property

    ''' <summary>
    ''' Each Help_ property returns a fixed string that can serve as HelpCommand's parameter, which
    ''' HelpImageComm looks up as an application resource key.
    ''' </summary>
    ReadOnly Property Help_PA_Shape As String
        Get
            Return "Help_PA_Shape"
        End Get
    End Property

    ReadOnly Property Help_PA_DEM As String
        Get
            Return "Help_PA_DEM"
        End Get
    End Property


    ReadOnly Property Help_PA_Output As String
        Get
            Return "Help_PA_Output"
        End Get
    End Property

    ReadOnly Property Help_PA_Create As String
        Get
            Return "Help_PA_Create"
        End Get
    End Property

    Public Property ValidationMessage As String
        Get
            Return mValidationMessage
        End Get
        Set(ByVal value As String)
            mValidationMessage = value
            RaisePropertyChanged("ValidationMessage")
        End Set
    End Property

    Public Property ResultsString As String
        Get
            Return mResults
        End Get
        Set(ByVal value As String)
            mResults = value
            RaisePropertyChanged("ResultsString")
        End Set
    End Property

    ''' <summary>
    ''' Returns the value of mIsNotCreating, so it is True while no run is active and False during a
    ''' run.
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
        Set(ByVal value As ImageSource)
            mHelpImage = value
            RaisePropertyChanged("HelpImage")
        End Set
    End Property

#End Region

#Region "Commands"

    Public ReadOnly Property CreateCommand() As ICommand
        Get
            Return mCreateCommand
        End Get
    End Property

    ''' <summary>
    ''' Example: libraries reported present with a run in progress gives False, and libraries
    ''' reported absent gives False whatever the run state.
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

    ''' <summary>
    ''' Both tasks start at once without waiting for each other. The flag is cleared before either
    ''' starts because the poller loops only while it is False. Validation happens inside
    ''' InterpretShp, so bad input is reported from the background task.
    ''' </summary>
    Private Sub Create(ByVal param As Object)
        ValidationMessage = String.Empty
        mIsNotCreating = False
        RaisePropertyChanged("IsCreating")
        Task.Factory.StartNew(AddressOf ReadFileInTime)

        Task.Factory.StartNew(AddressOf InterpretShp)

    End Sub

    Public ReadOnly Property OpenOUTPUTPATHCommand() As ICommand
        Get
            Return mOpenOUTPUTPATHCommand
        End Get
    End Property

    Private Function CanOpenOUTPUTPATH(ByVal param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Cancel keeps the old path, because SaveAs returns its argument unless the dialog is
    ''' confirmed.
    ''' </summary>
    Private Sub OpenOUTPUTPATH(ByVal param As Object)
        OUTPUTPATH = SaveAs(OUTPUTPATH)
    End Sub

    Public ReadOnly Property OpenSHAPEFILECommand() As ICommand
        Get
            Return mOpenSHAPEFILECommand
        End Get
    End Property

    Private Function CanOpenSHAPEFILE(ByVal param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The setter runs only when the name differs, so a cancelled dialog raises no change
    ''' notification.
    ''' </summary>
    Private Sub OpenSHAPEFILE(ByVal param As Object)
        Dim newFile = OpenFile_shp(SHAPEFILENAME)
        If Not SHAPEFILENAME = newFile Then
            SHAPEFILENAME = newFile
        End If
    End Sub

    Public ReadOnly Property OpenDEDCommand() As ICommand
        Get
            Return mOpenDEDCommand
        End Get
    End Property

    Private Function CanOpenDED(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenDED(ByVal param As Object)
        ' Same pattern as OpenSHAPEFILE, applied to the elevation file.
        Dim newFile = OpenFile_dem(DEDFILENAME)
        If Not DEDFILENAME = newFile Then
            DEDFILENAME = newFile
        End If
    End Sub

    Private Function CanHelp(ByVal param As Object) As Boolean
        Return True
    End Function

    Public ReadOnly Property HelpCommand() As ICommand
        Get
            Return mHelpCommand
        End Get
    End Property

    Private Sub HelpImageComm(ByVal param As Object)
        ' TryCast gives Nothing when the resource is missing or is not an ImageSource, which
        ' clears the shown image.
        HelpImage = TryCast(Application.Current.Resources(param.ToString()), ImageSource)
    End Sub


#End Region

#Region "Worker"

    ''' <summary>
    ''' Runs on a worker task, in this order: validate the inputs, write the scripts and settings to
    ''' the temp folder, delete any old log, run Rscript with the temp folder as current directory,
    ''' then read the log once more after exit.
    ''' </summary>
    Sub InterpretShp()
        ResultsString = String.Empty
        Dim validation As String = Validations()
        If Not validation = String.Empty Then
            ValidationMessage = validation
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
            Exit Sub
        End If

        'output file to check
        Dim tempPath As String = System.IO.Path.GetTempPath
        ' Saved so the process-wide current directory can be restored after the run, on both the
        ' normal and the error path.
        Dim dircur As String = System.IO.Directory.GetCurrentDirectory()
        Try
            'load rscript
            'WRITE THE FILE INSIDE TEMPORARY FOLDERS FOR THE PRORGAM
            ' The bundled scripts are rewritten to the temp folder on every run, overwriting any
            ' earlier copies.
            My.Computer.FileSystem.WriteAllBytes(tempPath & "interface_RS_functions.r", My.Resources.interface_RS_functions, False)
            My.Computer.FileSystem.WriteAllBytes(tempPath & "Shp2Crd_module_script.r", My.Resources.Shp2Crd_module_script, False)
            My.Computer.FileSystem.WriteAllBytes(tempPath & "DS_support_functions.r", My.Resources.DS_support_functions, False)
            My.Computer.FileSystem.WriteAllBytes(tempPath & "MELRARIO_Lib.r", My.Resources.MELRARIO_Lib, False)


            ' Each value is wrapped in double quotes. Example: OUTPUTPATH C:\out\result.shp gives
            ' outputDir = "C:\out" and outputName = "result.shp".
            Using writer As StreamWriter = New StreamWriter(tempPath & "shp2crd.Renviron", False)
                writer.WriteLine("fName.polygons = " & Chr(34) & SHAPEFILENAME & Chr(34))
                writer.WriteLine("fName.elevation = " & Chr(34) & DEDFILENAME & Chr(34))
                writer.WriteLine("outputDir = " & Chr(34) & System.IO.Path.GetDirectoryName(OUTPUTPATH) & Chr(34))
                writer.WriteLine("outputName = " & Chr(34) & System.IO.Path.GetFileName(OUTPUTPATH) & Chr(34))
            End Using

            ' The log sits next to the output. Deleting it first means the poller shows only text
            ' from this run, and a failed delete is ignored.
            Dim logfile As String = System.IO.Path.GetDirectoryName(OUTPUTPATH) & "\shp2crd.log"
            If System.IO.File.Exists(logfile) Then
                Try
                    System.IO.File.Delete(logfile)
                Catch ex As Exception
                End Try
            End If

            'launch the process*****
            ' Searches RFolder and all of its subfolders, and uses the first Rscript.exe found.
            Dim files() As String = System.IO.Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", System.IO.SearchOption.AllDirectories)
            If files.Length > 0 Then
                ' Rscript starts in the temp folder, where the scripts and shp2crd.Renviron were
                ' just written.
                System.IO.Directory.SetCurrentDirectory(tempPath)
                newProc = New Process()
                newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                newProc.StartInfo.FileName = files(0)
                ' The script path is quoted so a temp path with spaces stays one argument.
                newProc.StartInfo.Arguments = """" & tempPath & "Shp2Crd_module_script.r"""

                newProc.Start()
                ' Blocks this worker thread until the script ends; a Kill from Close ends the wait
                ' early.
                newProc.WaitForExit()
                ' ExitCode is copied before Dispose, after which the Process object can no longer
                ' report it.
                Dim ExitCode As Integer = newProc.ExitCode
                newProc.Dispose()
                ' The exit code is reported also when no log file exists.
                If System.IO.File.Exists(logfile) Then
                    ' Replaces whatever the poller last showed with the full final log.
                    ResultsString = System.IO.File.ReadAllText(logfile)
                End If
                If ExitCode <> 0 Then 'R defaults to an exit code of 0 on successful run
                    ' Example: exit code 1 appends "...ExitCode:1" directly after the log text,
                    ' with no line break.
                    ResultsString &= "SOME ERROR OCURRED - PROCESS STOPPED - ExitCode:" & ExitCode
                End If
                System.IO.Directory.SetCurrentDirectory(dircur)
            Else
                ResultsString = vbCrLf & My.Settings.RFolder & "\bin\Rscript.exe" & "not found. Something is wrong. Please update R folder."
            End If
        Catch ex As Exception
            ' A missing R folder, a failed write or start ends the run with its message.
            System.IO.Directory.SetCurrentDirectory(dircur)
            ResultsString &= "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
        End Try


        ' Setting the flag here also ends the ReadFileInTime loop and re-enables CreateCommand.
        mIsNotCreating = True
        RaisePropertyChanged("IsCreating")

    End Sub

    ''' <summary>
    ''' Returns the first problem found, or an empty string when the inputs pass. Only the
    ''' shapefile's existence and a non-empty output path are checked, and the shapefile check runs
    ''' first.
    ''' </summary>
    Private Function Validations() As String
        Dim validation = String.Empty
        If Not System.IO.File.Exists(SHAPEFILENAME) Then
            validation = "Shapefile is not correct."
            Return validation
        End If
        If OUTPUTPATH = "" Then
            validation = "You need to indicate a output file."
            Return validation
        End If
        Return validation
    End Function

    ''' <summary>
    ''' Loops while a run is active and reads the log whenever the clock passes nextRead. It exits
    ''' when mIsNotCreating turns True or Close sets mkillProcess.
    ''' </summary>
    Sub ReadFileInTime()
        Dim nextRead As DateTime = Date.Now
        nextRead = nextRead.AddSeconds(1)
        While Not mIsNotCreating
            If mkillProcess Then
                Exit While
            End If
            If Date.Compare(Date.Now, nextRead) > 0 Then
                ' Recomputed on every tick from OUTPUTPATH, the same path InterpretShp deletes
                ' before the run.
                Dim logfile As String = System.IO.Path.GetDirectoryName(OUTPUTPATH) & "\shp2crd.log"
                If System.IO.File.Exists(logfile) Then
                    Try
                        ' Read errors are ignored; the next tick tries again.
                        ResultsString = System.IO.File.ReadAllText(logfile)
                    Catch ex As Exception
                    End Try
                End If

                ' Moves forward by one second from the previous target, not from the current time.
                nextRead = nextRead.AddSeconds(1)
            End If
        End While
    End Sub

    Function OpenFile_dem(ByVal defaultfile As String) As String
        ' Returns the chosen path if confirmed, otherwise defaultfile.
        Dim openfile As New Forms.OpenFileDialog
        openfile.AddExtension = True
        ' Each label is followed by its patterns; the first entry groups .tif, .csv, .xyz and .txt
        ' files.
        openfile.Filter = "Terrain file (*.tif,*.csv,...)|*.tif;*.csv;*.xyz;*.txt |CSV file (*.csv)|*.csv|GRID file (*.grd)|*.grd|BITMAP file (*.bmp)|*.bmp|DAT file (*.dat)|*.dat|GIF file (*.gif)|*.gif|IMAGE file (*.img)|*.img|ASCII file (*.asc)|*.asc|ASCII file (*.txt)|*.txt|XYZ file (*.xyz)|*.xyz|All Files (*.*)|*.*"
        openfile.FilterIndex = 0
        openfile.Title = "RS GIS - Open File"
        ' Cancel returns the value passed in, so the current selection is kept.
        Select Case openfile.ShowDialog()
            Case Forms.DialogResult.OK
                Return openfile.FileName
            Case Else
                Return defaultfile
        End Select
    End Function

    ''' <summary>
    ''' Same pattern as OpenFile_dem but limited to .shp files; a dismissed dialog returns
    ''' defaultfile.
    ''' </summary>
    Function OpenFile_shp(ByVal defaultfile As String) As String
        Dim openfile As New Forms.OpenFileDialog
        openfile.AddExtension = True
        openfile.Filter = "ESRI Shapefile (*.shp) |*.shp"
        openfile.FilterIndex = 0
        openfile.Title = "RS GIS - Open Shapefile"
        Select Case openfile.ShowDialog()
            Case Forms.DialogResult.OK
                Return openfile.FileName
            Case Else
                Return defaultfile
        End Select
    End Function

    ''' <summary>
    ''' OK returns the chosen path, and any other result returns defaultpath unchanged. InterpretShp
    ''' later splits the result into its folder and file name.
    ''' </summary>
    Function SaveAs(ByVal defaultpath As String) As String
        Dim savefile As New Forms.SaveFileDialog
        savefile.AddExtension = True
        savefile.DefaultExt = "csv"
        savefile.Filter = "ESRI Shapefile (*.shp)|*.shp"
        savefile.FilterIndex = 0
        savefile.Title = "RS GIS - Interpret Shapefile - Save shapefile as"
        If savefile.ShowDialog() = Forms.DialogResult.OK Then
            Return savefile.FileName
        Else
            Return defaultpath
        End If
    End Function

#End Region

End Class
