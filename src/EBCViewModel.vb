' Drives one screen that gathers the inputs for an EBC run and runs an R script on them. The
' inputs are an elevation file or folder, a subbasin shapefile with a chosen ID column, an
' optional glacier shapefile, an output folder, a height limit and the kinds of output. The run
' command starts two thread-pool tasks. CreateEBC validates the inputs, writes the bundled R
' scripts and a .Renviron file into the temp folder, runs Rscript there, waits for it, then reads
' EBC.log into ResultsString, while ReadFileInTime polls a progress log until the run ends. The
' shared flag mIsNotCreating ties them together and gates the run command, and Close kills the R
' process and raises mkillProcess to stop the poller.
Imports System.Data.OleDb
Imports System.Diagnostics
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class EBCViewModel : Inherits ViewModelBase

#Region "Constructor and DeConstructor"

    ''' <summary>
    ''' Each command pairs an execute method with a can-execute check; only CanPuntoR can return
    ''' False, and every other check always allows. mSBV_ID_FIELD2 starts as an empty list, so the
    ''' ID column list has something to bind to before any subbasin file is chosen.
    ''' </summary>
    Public Sub New(ByVal r2m As TeREsAViewModel)
        mR2M = r2m

        mPuntoRCommand = New RelayCommand(Of Object)(AddressOf PuntoR, AddressOf CanPuntoR)
        mOpenMNTCommand = New RelayCommand(Of Object)(AddressOf OpenMNT, AddressOf CanOpenMNT)
        mOpenSBVCommand = New RelayCommand(Of Object)(AddressOf OpenSBV, AddressOf CanOpenSBV)
        mOpenGlacierCommand = New RelayCommand(Of Object)(AddressOf OpenGlacier, AddressOf CanOpenGlacier)
        mOpenOutputCommand = New RelayCommand(Of Object)(AddressOf OpenOutput, AddressOf CanOpenOutput)
        mOpenOutputFolderCommand = New RelayCommand(Of Object)(AddressOf OpenOutputFolder, AddressOf CanOpenOutputFolder)
        mkillProcess = False
        ResultsString = String.Empty
        mSBV_ID_FIELD2 = New List(Of String)
        mHelpCommand = New RelayCommand(Of Object)(AddressOf HelpImageComm, AddressOf CanHelp)
    End Sub

    ''' <summary>
    ''' Always returns True. Errors from Kill are swallowed, such as when no run has started and
    ''' newProc is Nothing, and mkillProcess is set regardless so that ReadFileInTime leaves its
    ''' loop.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            ' newProc, the run started here, is killed. This also ends the WaitForExit in
            ' CreateEBC.
            Try
                newProc.Kill()
            Catch ex As Exception
            End Try
            mkillProcess = True
        Catch exx As Exception
        End Try
        Return True
    End Function

#End Region

#Region "Components"

    ''' <summary>
    ''' Created by CreateEBC for the current Rscript run and disposed there once R exits; Close uses
    ''' it from another thread to kill the run.
    ''' </summary>
    Private newProc As Process

#End Region

#Region "Constants"
    ''' <summary>
    ''' Each Help_ property returns its own name as text. HelpImageComm treats a command parameter's
    ''' text as a key into the application resources, so an image is found only when that text
    ''' equals a resource key.
    ''' </summary>
    Public ReadOnly Property Help_EBC_DEM() As String
        Get
            Return "Help_EBC_DEM"
        End Get
    End Property

    Public ReadOnly Property Help_EBC_SSBV() As String
        Get
            Return "Help_EBC_SSBV"
        End Get
    End Property


    Public ReadOnly Property Help_EBC_SSBV_Id() As String
        Get
            Return "Help_EBC_SSBV_Id"
        End Get
    End Property


    Public ReadOnly Property Help_EBC_Gl() As String
        Get
            Return "Help_EBC_Gl"
        End Get
    End Property


    Public ReadOnly Property Help_EBC_Gl_Name() As String
        Get
            Return "Help_EBC_Gl_Name"
        End Get
    End Property


    Public ReadOnly Property Help_EBC_Output() As String
        Get
            Return "Help_EBC_Output"
        End Get
    End Property


    Public ReadOnly Property Help_EBC_DeltaZ() As String
        Get
            Return "Help_EBC_DeltaZ"
        End Get
    End Property

    Public ReadOnly Property Help_EBC_Output_Type() As String
        Get
            Return "Help_EBC_Output_Type"
        End Get
    End Property

    Public ReadOnly Property Help_EBC_Create() As String
        Get
            Return "Help_EBC_Create"
        End Get
    End Property
#End Region

#Region "Properties"

    ''' <summary>
    ''' Supplies AreRLibraries, which CanPuntoR requires before a run may start.
    ''' </summary>
    Private mR2M As TeREsAViewModel

    Private mMNT_FILENAME As String = ""
    Public Property MNTFILENAME As String
        Get
            Return mMNT_FILENAME
        End Get
        Set(ByVal value As String)
            mMNT_FILENAME = value
            RaisePropertyChanged("MNTFILENAME")
        End Set
    End Property

    Private mSBV_FILENAME As String = ""
    Public Property SBVFILENAME As String
        Get
            Return mSBV_FILENAME
        End Get
        Set(ByVal value As String)
            mSBV_FILENAME = value
            ' Reading the column names of the shapefile's .dbf here refreshes the ID list on every
            ' file change. Through the SBVIDFIELD2 setter this also resets the selection to -1, so
            ' a column chosen for the old file never carries over.
            SBVIDFIELD2 = CheckFields(mSBV_FILENAME)
            RaisePropertyChanged("SBVFILENAME")
        End Set
    End Property

    Private mSBV_NAME_FIELD As String = ""

    Private mGLACIER_FILENAME As String
    Public Property GLACIERFILENAME As String
        Get
            Return mGLACIER_FILENAME
        End Get
        Set(ByVal value As String)
            mGLACIER_FILENAME = value
            RaisePropertyChanged("GLACIERFILENAME")
        End Set
    End Property

    Private mGLACIER_ID_FIELD As String

    Private mOUTPUT_NAME As String = ""
    Public Property OUTPUTNAME As String
        Get
            Return mOUTPUT_NAME
        End Get
        Set(ByVal value As String)
            ' Trailing backslashes are trimmed so later joins add exactly one separator, e.g.
            ' "C:\out\" becomes "C:\out" and the log path becomes "C:\out\EBC.log".
            mOUTPUT_NAME = value.TrimEnd("\"c)
            RaisePropertyChanged("OUTPUTNAME")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 400. It is written to .Renviron as DELTA_Z_MAX and appears in output and log
    ''' file names in its CStr form, e.g. 400 gives "_400m_poly".
    ''' </summary>
    Private mDELTA_Z_MAX As Double = 400
    Public Property DELTAZMAX As Double
        Get
            Return mDELTA_Z_MAX
        End Get
        Set(ByVal value As Double)
            mDELTA_Z_MAX = value
            RaisePropertyChanged("DELTAZMAX")
        End Set
    End Property

    Private mSBV_ID_FIELD2 As List(Of String)
    Public Property SBVIDFIELD2 As List(Of String)
        Get
            Return mSBV_ID_FIELD2
        End Get
        Set(value As List(Of String))
            ' The selection is reset before the list is swapped, so the old index is never paired
            ' with the new list. A value of -1 means no column is chosen, and Validations rejects
            ' it.
            SelectedSBVIDFIELD = -1
            mSBV_ID_FIELD2 = value
            RaisePropertyChanged("SBVIDFIELD2")
        End Set
    End Property

    Private mSelectedSBVidField As Integer
    Public Property SelectedSBVIDFIELD As Integer
        Get
            Return mSelectedSBVidField
        End Get
        Set(value As Integer)
            mSelectedSBVidField = value
            RaisePropertyChanged("SelectedSBVIDFIELD")
        End Set
    End Property

    Private mGlacierSBV As Boolean = False
    Public Property CBGLACIERSBV As Boolean
        Get
            Return mGlacierSBV
        End Get
        Set(ByVal value As Boolean)

            mGlacierSBV = value
            ' Toggling the glacier option either way clears the glacier file, so a path chosen
            ' earlier is not sent after the option is switched off and on again.
            GLACIERFILENAME = ""
            RaisePropertyChanged("GLACIERFILENAME")
            RaisePropertyChanged("CBGLACIERSBV")
            RaisePropertyChanged("EnabledGlacier")
        End Set
    End Property

    ''' <summary>
    ''' ShapeFile, PDFFile and ParameterFile choose the outputs. CreateEBC maps them to WRITE_SHAPE,
    ''' WRITE_PDF and WRITE_PARA, and Validations requires at least one of them.
    ''' </summary>
    Private mShape As Boolean = True
    Public Property ShapeFile As Boolean
        Get
            Return mShape
        End Get
        Set(value As Boolean)
            mShape = value
            RaisePropertyChanged("ShapeFile")
        End Set
    End Property


    Private mPDF As Boolean = True
    Public Property PDFFile As Boolean
        Get
            Return mPDF
        End Get
        Set(value As Boolean)
            mPDF = value
            RaisePropertyChanged("PDFFile")
        End Set
    End Property


    Private mParameters As Boolean = True
    Public Property ParameterFile As Boolean
        Get
            Return mParameters
        End Get
        Set(value As Boolean)
            mParameters = value
            RaisePropertyChanged("ParameterFile")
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
    ''' True while idle. PuntoR sets it False before starting the tasks, and CreateEBC sets it True
    ''' both when validation fails and after the R run, which ends ReadFileInTime's loop and lets
    ''' CanPuntoR allow a new run.
    ''' </summary>
    Private mIsNotCreating As Boolean = True
    Private mResults As String = String.Empty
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
    ''' Despite the name, this returns True when no run is in progress, that is, the value of
    ''' mIsNotCreating. Reading it also raises a change for EnabledGlacier, so a binding on
    ''' EnabledGlacier is refreshed whenever IsCreating is read.
    ''' </summary>
    Public ReadOnly Property IsCreating() As Boolean
        Get
            RaisePropertyChanged("EnabledGlacier")
            If mIsNotCreating = True Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only when idle and the glacier option is on.
    ''' </summary>
    ReadOnly Property EnabledGlacier() As Boolean
        Get
            If mIsNotCreating = True Then
                If CBGLACIERSBV = True Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Set by Close; ReadFileInTime checks it on each pass and stops when it is True.
    ''' </summary>
    Private mkillProcess As Boolean = False

    Private mHelpImage As ImageSource
    Public Property HelpImage() As ImageSource
        Get
            Return mHelpImage
        End Get
        Set(value As ImageSource)
            mHelpImage = value
            RaisePropertyChanged("HelpImage")
        End Set
    End Property

#End Region

#Region "Commands"

    Private mPuntoRCommand As ICommand
    Public ReadOnly Property PuntoRCommand() As ICommand
        Get
            Return mPuntoRCommand
        End Get
    End Property

    ''' <summary>
    ''' Allows a run only when the R libraries are reported present and no run is in progress.
    ''' </summary>
    Private Function CanPuntoR(ByVal param As Object) As Boolean
        If mR2M.AreRLibraries = True Then
            If mIsNotCreating = True Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The idle flag is cleared before either task starts, so ReadFileInTime's loop condition
    ''' already holds when it first checks. The two tasks run concurrently on the thread pool, and
    ''' PuntoR returns at once without waiting for them.
    ''' </summary>
    Private Sub PuntoR(ByVal param As Object)
        ValidationMessage = String.Empty
        ResultsString = String.Empty
        mIsNotCreating = False
        RaisePropertyChanged("IsCreating")

        Task.Factory.StartNew(AddressOf ReadFileInTime)


        Task.Factory.StartNew(AddressOf CreateEBC)
    End Sub

    Private mOpenMNTCommand As ICommand
    Public ReadOnly Property OpenMNTCommand() As ICommand
        Get
            Return mOpenMNTCommand
        End Get
    End Property

    Private Function CanOpenMNT(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenMNT(ByVal param As Object)
        ' Cancelling the dialog returns the current name, so the value is kept.
        MNTFILENAME = OpenFile_dem(MNTFILENAME)
    End Sub

    Private mOpenSBVCommand As ICommand
    Public ReadOnly Property OpenSBVCommand() As ICommand
        Get
            Return mOpenSBVCommand
        End Get
    End Property

    Private Function CanOpenSBV(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenSBV(ByVal param As Object)
        Dim selectedFile As String
        selectedFile = OpenFile_shp("shp", SBVFILENAME)

        ' Assigning only on change keeps the chosen ID column when the same file is picked again,
        ' since the setter would re-read the columns and reset the selection to -1.
        If SBVFILENAME <> selectedFile Then
            SBVFILENAME = selectedFile
        End If
    End Sub

    Private mOpenGlacierCommand As ICommand
    Public ReadOnly Property OpenGlacierCommand() As ICommand
        Get
            Return mOpenGlacierCommand
        End Get
    End Property

    Private Function CanOpenGlacier(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenGlacier(ByVal param As Object)
        GLACIERFILENAME = OpenFile_shp("shp", GLACIERFILENAME)
    End Sub

    Private mOpenOutputCommand As ICommand
    Public ReadOnly Property OpenOutputCommand() As ICommand
        Get
            Return mOpenOutputCommand
        End Get
    End Property

    Private Function CanOpenOutput(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenOutput(ByVal param As Object)
        Dim idialog As New ImportExport()
        ' The chosen folder passes through the OUTPUTNAME setter, which trims trailing
        ' backslashes.
        OUTPUTNAME = idialog.OpenDirectory(OUTPUTNAME)
    End Sub

    Private mOpenOutputFolderCommand As ICommand
    Public ReadOnly Property OpenOutputFolderCommand() As ICommand
        Get
            Return mOpenOutputFolderCommand
        End Get
    End Property

    Private Function CanOpenOutputFolder(ByVal param As Object) As Boolean
        Return True
    End Function

    Private Sub OpenOutputFolder(ByVal param As Object)
        ' The folder is checked first so a missing one gets a message; Process.Start on an
        ' existing folder path opens it in the shell.
        If IO.Directory.Exists(OUTPUTNAME) Then
            Process.Start(OUTPUTNAME)
        Else
            MsgBox("The Output Folder does not exist.", MsgBoxStyle.Exclamation, "TeREsA")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Creates the EBC model.
    ''' </summary>
    Public Sub CreateEBC()
        Dim logfile As String

        ' Validations returns an empty string when all checks pass and otherwise the first
        ' failure's message. On failure no file is written, and the idle flag is restored so the
        ' poller stops and the run command is allowed again.
        Dim validationResult As String = Validations()
        If validationResult <> String.Empty Then
            ValidationMessage = validationResult
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
        Else


            ' GetTempPath ends with a separator, so file names are appended to it directly.
            Dim tempFolder As String = System.IO.Path.GetTempPath()
            Dim currentfolder As String = IO.Directory.GetCurrentDirectory
            Try
                ' The three bundled R scripts are written into the temp folder, overwriting
                ' earlier copies; EBC.r is the one Rscript is started with.
                My.Computer.FileSystem.WriteAllBytes(tempFolder & "functions.r", My.Resources.functions, False)

                My.Computer.FileSystem.WriteAllBytes(tempFolder & "EBC.r", My.Resources.EBC, False)

                My.Computer.FileSystem.WriteAllBytes(tempFolder & "MELRARIO_Lib.r", My.Resources.MELRARIO_Lib, False)

                ' UTF-8 without a byte-order mark, so the first line begins with the variable name
                ' itself rather than with BOM bytes.
                Dim fileEncoding As System.Text.Encoding = New System.Text.UTF8Encoding(False)
                ' .Renviron goes into the temp folder, which becomes Rscript's working directory
                ' below. R reads a .Renviron from its startup directory, so these values reach the
                ' script as environment variables.
                Using writer As IO.StreamWriter = New IO.StreamWriter(tempFolder & ".Renviron", False, fileEncoding)
                    writer.WriteLine("MNT_FILENAME=""" & MNTFILENAME & """")
                    writer.WriteLine("SBV_FILENAME=""" & SBVFILENAME & """")
                    ' Validations has already rejected -1, so the index names a chosen column.
                    writer.WriteLine("SBV_ID_FIELD=""" & SBVIDFIELD2.Item(SelectedSBVIDFIELD) & """")
                    ' An empty GLACIER_FILENAME is written when the glacier option is off, even if
                    ' a name is set.
                    writer.WriteLine("GLACIER_FILENAME=""" & If(mGlacierSBV = True, GLACIERFILENAME, "") & """")
                    writer.WriteLine("OUTPUT_NAME=""" & OUTPUTNAME & """")
                    ' Shapes are requested whenever a PDF is. For example, ShapeFile off and
                    ' PDFFile on gives WRITE_SHAPE=1 and WRITE_PDF=1, and the polygon shapefile is
                    ' deleted after the run.
                    writer.WriteLine("WRITE_SHAPE=" & CStr(If(mShape Or mPDF, 1, 0)))
                    writer.WriteLine("WRITE_PDF=" & CStr(If(mPDF, 1, 0)))
                    writer.WriteLine("WRITE_PARA=" & CStr(If(mParameters, 1, 0)))
                    writer.WriteLine("DELTA_Z_MAX=" & CStr(DELTAZMAX))
                End Using

                ' OUT is the output prefix: with OUTPUTNAME "C:\out" and SBVFILENAME
                ' "D:\data\basins.shp" it is "C:\out\basins".
                Dim OUT As String = Me.OUTPUTNAME & CStr(IO.Path.DirectorySeparatorChar) & IO.Path.GetFileNameWithoutExtension(Me.SBVFILENAME)

                logfile = Me.OUTPUTNAME & "\EBC.log"

                ' A log left from an earlier run is removed so the check after the run reads only
                ' what this run wrote. A failed delete is ignored, and the old log may then be
                ' read.
                If IO.File.Exists(logfile) Then
                    Try
                        IO.File.Delete(logfile)
                    Catch ex As Exception

                    End Try
                End If

                ' Searches the whole configured R folder tree and takes the first Rscript.exe
                ' found. If the folder does not exist, GetFiles throws and the outer catch reports
                ' it.
                Dim files() As String = IO.Directory.GetFiles(My.Settings.RFolder, "Rscript.exe", IO.SearchOption.AllDirectories)
                If files.Length > 0 Then
                    ' The working directory is process-wide. It is switched to the temp folder so
                    ' R finds .Renviron, and it is restored afterwards on both the normal and the
                    ' exception path.
                    IO.Directory.SetCurrentDirectory(tempFolder)
                    newProc = New Process()
                    newProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    newProc.StartInfo.FileName = files(0)
                    ' Quoted so a temp path with spaces stays one argument.
                    newProc.StartInfo.Arguments = """" & tempFolder & "EBC.r"""
                    newProc.Start()
                    ' Blocks this background task until R exits or Close kills it.
                    newProc.WaitForExit()
                    newProc.Dispose()

                    If IO.File.Exists(logfile) Then
                        ResultsString = IO.File.ReadAllText(logfile)
                        Dim result As String() = ResultsString.TrimEnd().Split(CChar(vbLf))
                        ' The trailing line break is trimmed and the log split on line feeds, so the
                        ' last element is the last written line (CR LF or LF endings, one line or an
                        ' empty log alike). It must carry one of the two end markers.
                        If result(result.Length - 1).Contains("PROCESS COMPLETED") = False And result(result.Length - 1).Contains("PROCESS STOPPED") = False Then
                            ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED"
                        End If


                    Else
                        ' R failed before it wrote the log.
                        ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED"
                    End If

                    ' This runs only when a PDF was wanted but no shapefile, and removes the
                    ' polygon files R wrote for the PDF, e.g. C:\out\basins_400m_poly.shp. All
                    ' three deletes share one Try, so a failure on one skips the rest.
                    If mShape = False And mPDF = True Then
                        Try
                            IO.File.Delete(OUT & "_" & DELTAZMAX & "m_poly.dbf")
                            IO.File.Delete(OUT & "_" & DELTAZMAX & "m_poly.shp")
                            IO.File.Delete(OUT & "_" & DELTAZMAX & "m_poly.shx")
                        Catch ex As Exception

                        End Try
                    End If
                Else
                    ' The message shows RFolder\bin\Rscript.exe as the expected path, although the
                    ' search above looks in every subfolder.
                    ResultsString = vbCrLf & My.Settings.RFolder & "\bin\Rscript.exe" & " not found. Something is wrong. Please update R folder."
                End If
                IO.Directory.SetCurrentDirectory(currentfolder)
            Catch ex As Exception
                ' A missing R folder, a failed write or start ends the run with its message.
                IO.Directory.SetCurrentDirectory(currentfolder)
                ResultsString = ResultsString & "SOME ERROR OCURRED - PROCESS STOPPED - " & ex.Message
            End Try
            ' Restoring the idle flag ends ReadFileInTime's loop and lets CanPuntoR allow another
            ' run.
            mIsNotCreating = True
            RaisePropertyChanged("IsCreating")
        End If
    End Sub

    Private Function Validations() As String
        ' Checks run in a fixed order, and the first failure is returned as its message; an empty
        ' string means every check passed. Each path may be at most 250 characters, so a
        ' 251-character output path fails.
        Dim max_char As Integer = 250
        Dim validation As String = String.Empty


        ' The output folder is checked for existence before its length, so an overlong path that
        ' does not exist reports the wrong-path message.
        If Not IO.Directory.Exists(OUTPUTNAME) Then
            validation = "OUTPUT PATH is not correct."
            Return validation
        End If

        If Len(OUTPUTNAME) > max_char Then
            validation = "OUTPUT path is longer than " & CStr(max_char) & " characters."
            Return validation
        End If

        ' The elevation input may be either an existing file or an existing folder.
        If IO.File.Exists(MNTFILENAME) = False And IO.Directory.Exists(MNTFILENAME) = False Then
            validation = "MNT FILENNAME is not correct."
            Return validation
        End If

        If Len(MNTFILENAME) > max_char Then
            validation = "Digital elevation data path is longer than " & CStr(max_char) & " characters."
            Return validation
        End If

        If IO.File.Exists(SBVFILENAME) = False Then
            validation = "SUBBASINS FILENNAME is not correct."
            Return validation
        End If

        If Len(SBVFILENAME) > max_char Then
            validation = "subbasin shapefile path is longer than " & CStr(max_char) & " characters."
            Return validation
        End If

        ' -1 means no ID column is chosen, which is also the state after every subbasin file
        ' change.
        If SelectedSBVIDFIELD = -1 Then
            validation = "SUBBASINS ID FIELD is necessary."
            Return validation
        End If

        ' Glacier checks run only when the glacier option is on.
        If CBGLACIERSBV = True Then
            If IO.File.Exists(GLACIERFILENAME) = False Then
                validation = "GLACIER FILENNAME is not correct."
                Return validation
            End If
            If Len(GLACIERFILENAME) > max_char Then
                validation = "glacier shapefile path is longer than " & CStr(max_char) & " characters."
                Return validation
            End If
        End If


        If ShapeFile = False And PDFFile = False And ParameterFile = False Then
            validation = "At least one Output File is necessary."
            Return validation
        End If

        Return validation
    End Function

    ''' <summary>
    ''' While a run is in progress this reads the progress log into ResultsString, first once 10
    ''' seconds have passed since it started and then every 30 seconds. Each new time is counted
    ''' from the previous scheduled time, not from the read, and CreateEBC's final read later
    ''' replaces what was shown here.
    ''' </summary>
    Public Sub ReadFileInTime()
        Dim logfile As String

        Dim nextRead As DateTime = DateTime.Now
        nextRead = nextRead.AddSeconds(10)

        Do While mIsNotCreating = False
            If mkillProcess = True Then
                Exit Do
            End If
            If DateTime.Compare(DateTime.Now, nextRead) > 0 Then
                ' The polled log is named from the output folder, the subbasin base name and the
                ' height limit, e.g. "C:\out\basins_400EBC.log". It is rebuilt on each read, so it
                ' follows the current property values.
                logfile = OUTPUTNAME & "\" & IO.Path.GetFileNameWithoutExtension(SBVFILENAME) & "_" & DELTAZMAX & "EBC.log"

                If IO.File.Exists(logfile) Then
                    ResultsString = IO.File.ReadAllText(logfile)
                End If
                nextRead = nextRead.AddSeconds(30)
            End If
        Loop
    End Sub

    Function OpenFile_dem(ByVal defaultfile As String) As String

        ' Cancelling keeps the current value by returning defaultfile.
        Dim OpenFileDialog As New Windows.Forms.OpenFileDialog()
        OpenFileDialog.AddExtension = True
        OpenFileDialog.Filter = "TIFF file (*.tif)|*.tif|GRID file (*.grd)|*.grd|BITMAP file (*.bmp)|*.bmp|DAT file (*.dat)|*.dat|GIF file (*.gif)|*.gif|IMAGE file (*.img)|*.img|ASCII file (*.asc)|*.asc|ASCII file (*.txt)|*.txt|XYZ file (*.xyz)|*.xyz|CSV file (*.csv)|*.csv|All Files (*.*)|*.*"
        OpenFileDialog.FilterIndex = 0
        OpenFileDialog.Title = "RS GIS - Open File"
        If OpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return OpenFileDialog.FileName
        Else
            Return defaultfile
        End If
    End Function


    ''' <summary>
    ''' open a shapefile
    ''' </summary>
    ''' <returns>The path of the shapefile</returns>
    Function OpenFile_shp(ByVal ext As String, ByVal defaultfile As String) As String

        Dim OpenFileDialog As New Windows.Forms.OpenFileDialog()
        OpenFileDialog.AddExtension = True
        ' With AddExtension on, DefaultExt appends the extension when a name is typed without one.
        OpenFileDialog.DefaultExt = ext
        OpenFileDialog.Filter = "SHAPEFILE (*." & ext & ")|*." & ext & "|All Files (*.*)|*.*"
        OpenFileDialog.FilterIndex = 0
        OpenFileDialog.Title = "RS GIS - Open File"

        If OpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return OpenFileDialog.FileName
        Else
            Return defaultfile
        End If
    End Function
    

    ''' <summary>
    ''' Check the fields of a dbf table
    ''' </summary>
    ''' <param name="file">the dbf path</param>
    ''' <returns>The name oif the fields of the dbf</returns>
    Private Function CheckFields(ByVal file As String) As List(Of String)

        Dim fields As New List(Of String)
        ' The attribute table is the .dbf beside the shapefile, so "D:\data\basins.shp" becomes
        ' "D:\data\basins.dbf". If it is absent, the empty list is returned and no ID column can
        ' be chosen.
        file = IO.Path.GetDirectoryName(file) & "\" & IO.Path.GetFileNameWithoutExtension(file) & ".dbf"
        If IO.File.Exists(file) Then
            Dim folder As String = IO.Path.GetTempPath()
            Dim rdbf As String = folder & "rdbf.dbf"
            ' The table is copied under a fixed name in the temp folder, overwriting any earlier
            ' copy. The Jet dBase provider takes the folder as the data source and the file name
            ' as the table, so the SELECT text stays the same whatever the original name holds.
            IO.File.Copy(file, rdbf, True)

            ' http://www.connectionstrings.com/textfile-dsn/
            Dim builder As OleDbConnectionStringBuilder = New OleDbConnectionStringBuilder()
            builder.DataSource = IO.Path.GetDirectoryName(rdbf)
            builder.Provider = "Microsoft.Jet.OLEDB.4.0"
            builder.Add("Extended Properties", "dBase III")

            Using connection As OleDbConnection = New OleDbConnection()
                connection.ConnectionString = builder.ConnectionString
                Using command As OleDbCommand = New OleDbCommand()
                    command.Connection = connection
                    command.CommandText = "SELECT * FROM " & IO.Path.GetFileName(rdbf)
                    connection.Open()
                    Dim table As DataTable = New DataTable
                    ' Every row is loaded, but only the column names are used.
                    table.Load(command.ExecuteReader())
                    For i As Integer = 0 To table.Columns.Count - 1
                        fields.Add(table.Columns(i).ColumnName)
                    Next
                End Using
            End Using
        End If
        Return fields
    End Function

    Private Function CanHelp(ByVal param As Object) As Boolean
        Return True
    End Function

    Private mHelpCommand As ICommand
    Public ReadOnly Property HelpCommand() As ICommand
        Get
            Return mHelpCommand
        End Get
    End Property

    Private Sub HelpImageComm(ByVal param As Object)
        ' The parameter's text is the resource key. If the key is missing or the resource is not
        ' an ImageSource, HelpImage becomes Nothing.
        HelpImage = TryCast(Application.Current.Resources(param.ToString), ImageSource)
    End Sub

End Class
