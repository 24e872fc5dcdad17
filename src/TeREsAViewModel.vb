Imports System.Reflection
Imports System.Net
Imports System.Windows
Imports Microsoft.Win32

''' <summary>
''' Acts as the root view model: on construction it migrates user settings, runs a silent update
''' check that may end the process, builds three commands and then one child view model per tool,
''' each given a reference to this instance. A background task then inspects the stored R folder
''' once and sets AreRLibraries. It also raises change notices for RFolder and AlertIcon so the
''' window can show or hide its alert. The R folder command and the new-version command reuse the
''' same dialog, library check and version check as startup, but with user-facing messages switched
''' on.
''' </summary>
Public Class TeREsAViewModel
    Inherits ViewModelBase

    'Private area
    Private mEBCViewModel As EBCViewModel
    ''' <summary>
    ''' The Kriging-named field and property hold a DataSpatializationViewModel; bindings use the
    ''' property name, not the type name.
    ''' </summary>
    Private mKrigingViewModel As DataSpatializationViewModel
    Private mShp2CrdViewModel As Shp2CrdViewModel
    Private mDataFillingViewModel As DataFillingViewModel
    Private mDataAggregationViewModel As DataAggregationViewModel
    Private mIDFComputingViewModel As IDFComputingViewModel
    Private mReservoirRoutingViewModel As ReservoirRoutingViewModel
    Private mStatisticalAnalysisViewModel As StatisticalAnalysisViewModel
    Private mFrequencyAnalysisViewModel As FrequencyAnalysisViewModel
    Private mTrendAnalysisViewModel As TrendAnalysisViewModel
    Private mDroughtAnalysisViewModel As DroughtAnalysisViewModel
    Private mCumulPrecipViewModel As CumulPrecipViewModel
    Private mSaltGaugingViewModel As SaltGaugingViewModel
    Private mHypsometricCurveViewModel As HypsometricCurveViewModel


    ''' <summary>
    ''' Becomes True only after VerifyLibreries found every listed library under the chosen folder;
    ''' AlertIcon is derived from it.
    ''' </summary>
    Private mAreRLibraries As Boolean
    Private mCloseExportWindowCommand As System.Windows.Input.ICommand
    Private mRfolderCommand As System.Windows.Input.ICommand
    Private mNewVersionCommand As System.Windows.Input.ICommand
    ''' <summary>
    ''' Written by RFolderDialogBox; CheckRFolder reads the choice from here after Dispatcher.Invoke
    ''' instead of using the dialog's return value.
    ''' </summary>
    Private mSelectedRFolder As String

    'Public area
    Public Sub New()

        ' While NewVersion is True, Upgrade pulls in the values saved by the previous install.
        ' Clearing the flag and saving makes this migration happen once, before anything below
        ' reads My.Settings.
        If My.Settings.NewVersion = True Then
            My.Settings.Upgrade()
            My.Settings.NewVersion = False
            My.Settings.Save()
        End If

        ' With hardCheck False the user is only prompted when a release is newer than both the
        ' running build and the last declined one. True means the installer was started, so the
        ' process exits before any command or child view model exists.
        If CheckVersion("TeREsA", False) = True Then
            Environment.Exit(0)
        End If

        ' Each can-execute handler returns True, so the three commands are always enabled.
        mCloseExportWindowCommand = New RelayCommand(Of Object)(AddressOf CloseExportWindow, AddressOf CanCloseExportWindow)
        mRfolderCommand = New RelayCommand(Of Object)(AddressOf RFolderComm, AddressOf CanRFolder)
        mNewVersionCommand = New RelayCommand(Of Object)(AddressOf NewVersionComm, AddressOf CanNewVersion)


        ' Setting each child through its property raises PropertyChanged, so bindings made before
        ' this call still see the new instances.
        ResetViewModels()


        ' The folder scan runs on a thread-pool task so the constructor returns without waiting;
        ' AreRLibraries and the notices are raised from that task.
        System.Threading.Tasks.Task.Factory.StartNew(AddressOf CheckRFolder)
        
    End Sub

    Public Property EBCViewModel As EBCViewModel
        Get
            Return mEBCViewModel
        End Get
        Set(ByVal value As EBCViewModel)
            mEBCViewModel = value
            RaisePropertyChanged("EBCViewModel")
        End Set
    End Property

    Public Property KrigingViewModel As DataSpatializationViewModel
        Get
            Return mKrigingViewModel
        End Get
        Set(ByVal value As DataSpatializationViewModel)
            mKrigingViewModel = value
            RaisePropertyChanged("KrigingViewModel")
        End Set
    End Property

    Public Property DataFillingViewModel As DataFillingViewModel
        Get
            Return mDataFillingViewModel
        End Get
        Set(ByVal value As DataFillingViewModel)
            mDataFillingViewModel = value
            RaisePropertyChanged("DataFillingViewModel")
        End Set
    End Property

    Public Property DataAggregationViewModel As DataAggregationViewModel
        Get
            Return mDataAggregationViewModel
        End Get
        Set(ByVal value As DataAggregationViewModel)
            mDataAggregationViewModel = value
            RaisePropertyChanged("DataAggregationViewModel")
        End Set
    End Property

    Public Property IDFComputingViewModel As IDFComputingViewModel
        Get
            Return mIDFComputingViewModel
        End Get
        Set(ByVal value As IDFComputingViewModel)
            mIDFComputingViewModel = value
            RaisePropertyChanged("IDFComputingViewModel")
        End Set
    End Property

    Public Property ReservoirRoutingViewModel As ReservoirRoutingViewModel
        Get
            Return mReservoirRoutingViewModel
        End Get
        Set(ByVal value As ReservoirRoutingViewModel)
            mReservoirRoutingViewModel = value
            RaisePropertyChanged("ReservoirRoutingViewModel")
        End Set
    End Property

    Public Property StatisticalAnalysisViewModel As StatisticalAnalysisViewModel
        Get
            Return mStatisticalAnalysisViewModel
        End Get
        Set(ByVal value As StatisticalAnalysisViewModel)
            mStatisticalAnalysisViewModel = value
            RaisePropertyChanged("StatisticalAnalysisViewModel")
        End Set
    End Property

    Public Property FrequencyAnalysisViewModel As FrequencyAnalysisViewModel
        Get
            Return mFrequencyAnalysisViewModel
        End Get
        Set(ByVal value As FrequencyAnalysisViewModel)
            mFrequencyAnalysisViewModel = value
            RaisePropertyChanged("FrequencyAnalysisViewModel")
        End Set
    End Property

    Public Property TrendAnalysisViewModel As TrendAnalysisViewModel
        Get
            Return mTrendAnalysisViewModel
        End Get
        Set(ByVal value As TrendAnalysisViewModel)
            mTrendAnalysisViewModel = value
            RaisePropertyChanged("TrendAnalysisViewModel")
        End Set
    End Property

    Public Property DroughtAnalysisViewModel As DroughtAnalysisViewModel
        Get
            Return mDroughtAnalysisViewModel
        End Get
        Set(ByVal value As DroughtAnalysisViewModel)
            mDroughtAnalysisViewModel = value
            RaisePropertyChanged("DroughtAnalysisViewModel")
        End Set
    End Property

    Public Property CumulPrecipViewModel As CumulPrecipViewModel
        Get
            Return mCumulPrecipViewModel
        End Get
        Set(ByVal value As CumulPrecipViewModel)
            mCumulPrecipViewModel = value
            RaisePropertyChanged("CumulPrecipViewModel")
        End Set
    End Property

    Public Property SaltGaugingViewModel As SaltGaugingViewModel
        Get
            Return mSaltGaugingViewModel
        End Get
        Set(ByVal value As SaltGaugingViewModel)
            mSaltGaugingViewModel = value
            RaisePropertyChanged("SaltGaugingViewModel")
        End Set
    End Property
    Public Property HypsometricCurveViewModel As HypsometricCurveViewModel
        Get
            Return mHypsometricCurveViewModel
        End Get
        Set(ByVal value As HypsometricCurveViewModel)
            mHypsometricCurveViewModel = value
            RaisePropertyChanged("HypsometricCurveViewModel")
        End Set
    End Property



    Public Property Shp2CrdViewModel As Shp2CrdViewModel
        Get
            Return mShp2CrdViewModel
        End Get
        Set(ByVal value As Shp2CrdViewModel)
            mShp2CrdViewModel = value
            RaisePropertyChanged("Shp2CrdViewModel")
        End Set
    End Property

    ''' <summary>
    ''' The setter notifies only AreRLibraries; callers raise AlertIcon themselves after changing
    ''' it.
    ''' </summary>
    Public Property AreRLibraries As Boolean
        Get
            Return mAreRLibraries
        End Get
        Set(ByVal value As Boolean)
            mAreRLibraries = value
            RaisePropertyChanged("AreRLibraries")
        End Set
    End Property

    ''' <summary>
    ''' There is no backing field, so after My.Settings.RFolder changes, code must raise "RFolder"
    ''' explicitly for the view to refresh.
    ''' </summary>
    Public ReadOnly Property RFolder As String
        Get
            Return My.Settings.RFolder
        End Get
    End Property

    ''' <summary>
    ''' Hidden rather than Collapsed keeps the icon's layout space whether or not it shows.
    ''' </summary>
    Public ReadOnly Property AlertIcon As Windows.Visibility
        Get
            If AreRLibraries = True Then
                Return Windows.Visibility.Hidden
            End If

            Return Windows.Visibility.Visible
        End Get
    End Property

    ''' <summary>
    ''' Each child is handed this instance, so children can reach the other view models and shared
    ''' state through it.
    ''' </summary>
    Private Sub ResetViewModels()

        EBCViewModel = New EBCViewModel(Me)
        KrigingViewModel = New DataSpatializationViewModel(Me)
        Shp2CrdViewModel = New Shp2CrdViewModel(Me)
        DataFillingViewModel = New DataFillingViewModel(Me)
        DataAggregationViewModel = New DataAggregationViewModel(Me)
        IDFComputingViewModel = New IDFComputingViewModel(Me)
        ReservoirRoutingViewModel = New ReservoirRoutingViewModel(Me)
        StatisticalAnalysisViewModel = New StatisticalAnalysisViewModel(Me)
        FrequencyAnalysisViewModel = New FrequencyAnalysisViewModel(Me)
        TrendAnalysisViewModel = New TrendAnalysisViewModel(Me)
        DroughtAnalysisViewModel = New DroughtAnalysisViewModel(Me)
        CumulPrecipViewModel = New CumulPrecipViewModel(Me)
        SaltGaugingViewModel = New SaltGaugingViewModel(Me)
        HypsometricCurveViewModel = New HypsometricCurveViewModel(Me)


    End Sub

    ''' <summary>
    ''' Spins until the clock passes one second after entry, then does a single pass and sets
    ''' stopautomation, so the check itself runs exactly once. For example, entering at time t, the
    ''' first pass runs at the first loop iteration after t + 1 s.
    ''' </summary>
    Sub CheckRFolder()

        Dim stopautomation As Boolean = False
        Dim checkTime As DateTime = DateTime.Now
        checkTime = checkTime.AddSeconds(1)

        While Not stopautomation
            If DateTime.Compare(DateTime.Now, checkTime) > 0 Then
                Dim folder As String = My.Settings.RFolder
                ' An existing folder is verified with messages off, so a startup with missing
                ' libraries only shows the alert icon instead of a dialog.
                If System.IO.Directory.Exists(folder) Then

                    'The folder exist
                    If VerifyLibreries(folder, False) = True Then
                        AreRLibraries = True
                    Else
                        AreRLibraries = False
                    End If

                Else
                    ' An empty setting means no folder was ever chosen, so the user is asked. A
                    ' stored folder that no longer exists skips this, and AreRLibraries keeps its
                    ' default of False.
                    If folder = "" Then
                        Dim answer As MsgBoxResult = MsgBox("This software needs a R folder with predefined libraries (they can be downloaded from http://www.melrario.ch). Do you have the R project installed in your computer?", MsgBoxStyle.YesNo, "TeREsA")
                        If answer = MsgBoxResult.Yes Then
                            ' The folder dialog must run on the UI thread; Invoke blocks this task
                            ' until the dialog closes, then the choice is read from
                            ' mSelectedRFolder.
                            System.Windows.Application.Current.Dispatcher.Invoke(AddressOf RFolderDialogBox)
                            If Not mSelectedRFolder = "" Then
                                My.Settings.RFolder = mSelectedRFolder
                                ' Here the check shows the missing-library message, because the
                                ' user has just picked this folder.
                                If VerifyLibreries(mSelectedRFolder) = True Then
                                    AreRLibraries = True
                                Else
                                    AreRLibraries = False
                                End If
                            Else
                                AreRLibraries = False
                            End If
                        Else
                            AreRLibraries = False
                        End If
                    End If
                End If

                ' Saved on every branch, then RFolder and AlertIcon are notified so the view
                ' reflects the outcome of the single pass.
                My.Settings.Save()
                RaisePropertyChanged("RFolder")
                RaisePropertyChanged("AlertIcon")
                stopautomation = True
            End If

        End While

    End Sub

    ''' <summary>
    ''' Returns True only when the user accepted, the download dialog reported success and the
    ''' installer process started; every other path returns False. NumberVersion under the current
    ''' user's key for this application records the last release the user declined. A silent check
    ''' prompts only if both the running build and that declined release are older than the
    ''' published one, while a hard check ignores the declined release.
    ''' </summary>
    Public Function CheckVersion(Optional ByVal appName As String = "", Optional hardCheck As Boolean = False) As Boolean

        Dim webClient As New WebClient()
        Dim _appName As String = If(String.IsNullOrEmpty(appName), _
                                    Assembly.GetEntryAssembly().GetName().Name, _
                                    appName)
        ' The key is opened writable because a declined release is written back to it. Seeding
        ' "0.0" keeps the later Version parse of NumberVersion from failing on a first run.
        Dim reg As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\\MELRARIO\\" & _appName, True)
        If reg Is Nothing Then
            reg = Registry.CurrentUser.CreateSubKey("Software\\MELRARIO\\" & _appName)
            reg.SetValue("NumberVersion", "0.0")
        ElseIf reg.GetValue("NumberVersion") Is Nothing Then
            reg.SetValue("NumberVersion", "0.0")
        End If

        Try
            ' The downloaded file is read as INI text: lines starting with "#" are skipped,
            ' "[name]" lines start sections, and key=value pairs are kept only inside the section
            ' whose name equals _appName.
            Dim stream As IO.Stream = webClient.OpenRead("http://www.melrario.ch/down/r2m/r2m.ini")
            Dim dict As New Hashtable()
            Dim line As String
            Dim index As Integer
            Dim inSection As Boolean = False
            Using reader As New IO.StreamReader(stream)
                Do
                    line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    If line.StartsWith("#") Then Continue Do

                    ' Each header resets inSection, so collection stops as soon as another section
                    ' begins.
                    If line.StartsWith("[") And line.EndsWith("]") Then
                        inSection = line.Substring(1, line.Length - 2).Equals(_appName)
                    ElseIf inSection Then
                        index = line.IndexOf("="c)
                        ' index > 0 skips lines with no "=" or an empty key. The value keeps
                        ' everything after the first "=", so URLs containing "=" stay whole. A
                        ' duplicate key makes Hashtable.Add throw, which ends in the outer Catch.
                        If index > 0 Then
                            dict.Add(line.Substring(0, index), line.Substring(index + 1))
                        End If
                    End If
                Loop
            End Using
            ' A section without a "version" key yields Nothing here, and no prompt or message
            ' follows.
            Dim newVersion As String = dict.Item("version")
            If Not String.IsNullOrEmpty(newVersion) Then
                Dim latestVersion As Version = New Version(newVersion)
                Dim exeVersion As Version = Assembly.GetEntryAssembly().GetName().Version
                Dim iniVersion As New Version(reg.GetValue("NumberVersion").ToString)
                ' Worked case: running 1.2, published 1.3, declined 0.0 gives a silent prompt.
                ' After the user declines, NumberVersion becomes 1.3, so the next silent check
                ' stays quiet, since 1.3 is not less than 1.3. A hard check still prompts because
                ' 1.2 < 1.3, and publishing 1.4 makes silent checks prompt again.
                If (exeVersion < latestVersion And iniVersion < latestVersion) Or (hardCheck = True And exeVersion < latestVersion) Then
                    'There is an update
                    Dim response As String
                    If hardCheck = True Then
                        response = "A newer version (" & latestVersion.ToString() & ") of TeREsA is available. If you continue, TeREsA will be closed. If the project is not saved, the unsaved changes will be lost. Do you want to continue anyway?"
                    Else
                        response = "A newer version (" & latestVersion.ToString() & ") of TeREsA is available on the MELRARIO website. Do you want to download it?"
                    End If
                    Dim answer As MessageBoxResult = MsgBox(response, MsgBoxStyle.YesNo, "TeREsA")

                    If (answer = MessageBoxResult.Yes) Then
                        ' The installer is downloaded into the temp folder under a fixed name,
                        ' overwriting any earlier download. The dialog's DialogResult is Nothing
                        ' or False unless it reports success, and GetValueOrDefault maps Nothing
                        ' to False.
                        Dim tempfile As String = IO.Path.Combine(IO.Path.GetTempPath(), "TeREsA-install.exe")
                        Dim d As DownloadProgress = New DownloadProgress(dict.Item("url"), tempfile)
                        d.ShowDialog()
                        If (d.DialogResult.GetValueOrDefault) Then
                            Try
                                Process.Start(tempfile)
                                ' Assigning to the function name sets the return value; Exit
                                ' Function still runs the Finally block below.
                                CheckVersion = True
                                Exit Function
                            Catch ex As Exception
                                ' The installer did not start: TeREsA stays open and says why.
                                MsgBox(ex.Message, MsgBoxStyle.Critical, _appName)
                            End Try
                        End If
                        d = Nothing
                    Else
                        ' Remembering the declined release keeps silent checks quiet until a newer
                        ' one is published.
                        reg.SetValue("NumberVersion", newVersion)
                    End If
                Else
                    ' Only the user-requested check confirms that nothing newer exists; the silent
                    ' startup check says nothing.
                    If hardCheck = True Then MsgBox("There is no new version available.", MsgBoxStyle.OkOnly, _appName)
                End If
            End If
        Catch ex As Exception
            ' Offline or a malformed version file: only the check the user asked for says so.
            If hardCheck = True Then MsgBox(ex.Message, MsgBoxStyle.Exclamation, _appName)
        Finally
            ' Runs on every path, including the early Exit Function after a successful launch.
            reg.Close()
            webClient.Dispose()
        End Try
        ' Reached on every path except a started installer.
        CheckVersion = False
    End Function

    ''' <summary>
    ''' Returns the chosen path, or "" on cancel, and mirrors the same value into mSelectedRFolder
    ''' for callers that run it through the dispatcher.
    ''' </summary>
    Private Function RFolderDialogBox() As String

        Dim dialog As New System.Windows.Forms.FolderBrowserDialog

        dialog.Description = "Select R Folder"

        If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            mSelectedRFolder = dialog.SelectedPath

            Return dialog.SelectedPath
        Else
            mSelectedRFolder = ""
            Return ""
        End If

    End Function

    ''' <summary>
    ''' A library counts as present when a file named after it with the ".rdb" extension exists
    ''' anywhere below Rpath. Missing names are joined with commas, and True is returned only when
    ''' none is missing. withmessage controls only the missing-library summary.
    ''' </summary>
    Private Function VerifyLibreries(ByVal Rpath As String, Optional withmessage As Boolean = True) As Boolean

        Dim listOfLibs As New List(Of String)
        listOfLibs.Add("base")
        listOfLibs.Add("datasets")
        listOfLibs.Add("graphics")
        listOfLibs.Add("grDevices")
        listOfLibs.Add("grid")
        listOfLibs.Add("methods")
        listOfLibs.Add("stats")
        listOfLibs.Add("utils")
        listOfLibs.Add("FNN")
        listOfLibs.Add("foreign")
        listOfLibs.Add("gstat")
        listOfLibs.Add("intervals")
        listOfLibs.Add("lattice")
        listOfLibs.Add("latticeExtra")
        listOfLibs.Add("maptools")
        listOfLibs.Add("plyr")
        listOfLibs.Add("raster")
        listOfLibs.Add("RColorBrewer")
        listOfLibs.Add("rgdal")
        listOfLibs.Add("rgeos")
        listOfLibs.Add("RSAGA")
        listOfLibs.Add("shapefiles")
        listOfLibs.Add("sp")
        listOfLibs.Add("spacetime")
        listOfLibs.Add("xts")
        listOfLibs.Add("zoo")
        listOfLibs.Add("Rcpp")
        listOfLibs.Add("XML")
        listOfLibs.Add("reshape")
        listOfLibs.Add("reshape2")
        listOfLibs.Add("automap")
        listOfLibs.Add("stringr")
        listOfLibs.Add("pracma")
        listOfLibs.Add("tools")
        listOfLibs.Add("hydroTSM")
        listOfLibs.Add("fitdistrplus")
        listOfLibs.Add("survival")
        listOfLibs.Add("fExtremes")
        listOfLibs.Add("grid")
        listOfLibs.Add("gridBase")
        listOfLibs.Add("gridExtra")
        listOfLibs.Add("gtable")
        listOfLibs.Add("PearsonDS")
        listOfLibs.Add("ncdf4")
        listOfLibs.Add("randtests")
        listOfLibs.Add("rgl")
        listOfLibs.Add("rkt")
        listOfLibs.Add("sm")
        listOfLibs.Add("SPEI")
        listOfLibs.Add("svDialogs")
        listOfLibs.Add("trend")
        listOfLibs.Add("wq")

        Dim cont As Integer = 0
        Dim notAvailables As String = ""

        ' Example: if only FNN and xts are absent, cont ends at 2 and notAvailables is "FNN, xts",
        ' giving the message "2 libraries (FNN, xts) could not be founded."
        For Each [lib] As String In listOfLibs

            Dim fileArray() As String

            Try
                ' The recursive search walks the whole tree again for each name, so run time grows
                ' with the list length times the folder size. Any exception, such as an unreadable
                ' subfolder, stops the loop with a message and False.
                fileArray = IO.Directory.GetFiles(Rpath, [lib] & ".rdb", IO.SearchOption.AllDirectories)
            Catch ex As Exception
                MsgBox("You have selected a folder or subfolder without necessary permissions.", MsgBoxStyle.Critical, "TeREsA")
                Return False
            End Try

            If fileArray.Length = 0 Then
                ' The first missing name starts the string; later ones are appended after a comma.
                If cont > 0 Then
                    notAvailables += ", " & [lib]
                Else
                    notAvailables = [lib]
                End If
                cont += 1
            End If

        Next

        ' Any missing library makes the result False, whether or not a message is shown.
        If cont > 0 Then
            If withmessage = True Then
                If cont = 1 Then
                    MsgBox(cont & " library (" & notAvailables & ") could not be founded.", MsgBoxStyle.Critical, "TeREsA")
                Else
                    MsgBox(cont & " libraries (" & notAvailables & ") could not be founded. ", MsgBoxStyle.Critical, "TeREsA")
                End If
            End If
            Return False
        End If

        Return True

    End Function

    Public ReadOnly Property CloseExportWindowCommand() As System.Windows.Input.ICommand
        Get
            Return mCloseExportWindowCommand
        End Get
    End Property

    Private Function CanCloseExportWindow(ByVal param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only these three child view models are closed by this command.
    ''' </summary>
    Private Sub CloseExportWindow()

        EBCViewModel.Close()
        KrigingViewModel.Close()
        Shp2CrdViewModel.Close()

    End Sub

    Public ReadOnly Property RFolderCommand() As System.Windows.Input.ICommand
        Get
            Return mRfolderCommand
        End Get
    End Property

    Private Function CanRFolder(ByVal param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Cancelling leaves the stored folder and AreRLibraries as they were, but RFolder and
    ''' AlertIcon are still re-notified.
    ''' </summary>
    Private Sub RFolderComm()

        Dim folder As String = RFolderDialogBox()
        If Not folder = "" Then
            My.Settings.RFolder = folder
            If VerifyLibreries(folder) = True Then
                AreRLibraries = True
            Else
                AreRLibraries = False
            End If
            My.Settings.Save()
        End If
        RaisePropertyChanged("RFolder")
        RaisePropertyChanged("AlertIcon")

    End Sub

    Public ReadOnly Property NewVersionCommand() As System.Windows.Input.ICommand
        Get
            Return mNewVersionCommand
        End Get
    End Property

    Private Function CanNewVersion(ByVal param As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The hard check always reports its outcome to the user; the process exits only if the
    ''' installer was started.
    ''' </summary>
    Private Sub NewVersionComm()

        If CheckVersion("TeREsA", True) = True Then
            Environment.Exit(0)
        End If

    End Sub

End Class
