Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports Chilkat


Partial Public Class MainWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Supplies the registry access, paths, service control and theme helpers used throughout this
    ''' window.
    ''' </summary>
    Private ReadOnly Globals As New clsGlobals
    ''' <summary>
    ''' Status text for each of the three services, refreshed by GetServiceStatus and compared
    ''' against "Running", "Stopped" and "Not Installed".
    ''' </summary>
    Private StatusMain, StatusReader, StatusProcessor As String
    ''' <summary>
    ''' Read once from the registry. When true, names starting with TAPreRelease_ are also accepted
    ''' as updates.
    ''' </summary>
    Private ReadOnly PreRelease As Boolean
    ''' <summary>
    ''' Set when the command line contains REINSTALL in any case. The check and download steps then
    ''' reinstall the newest zip already in the Updates folder.
    ''' </summary>
    Private ReadOnly ReInstallLastUpdate As Boolean
    ''' <summary>
    ''' Which services were running when the window opened. StartServices restarts only these and
    ''' clears each flag as it handles it.
    ''' </summary>
    Private WasRunningMain, WasRunningReader, WasRunningProcessor As Boolean
    ''' <summary>
    ''' Each update step runs in one of these timers' Tick handlers. Every handler stops its own
    ''' timer first, so a timer fires once per Start, and the next step is chained by starting the
    ''' next timer.
    ''' </summary>
    Private WithEvents CheckTimer As DispatcherTimer
    Private WithEvents DownloadTimer As DispatcherTimer
    Private WithEvents StopServiceTimer As DispatcherTimer
    Private WithEvents UnzipTimer As DispatcherTimer
    Private WithEvents FinishedTimer As DispatcherTimer
    ''' <summary>
    ''' Every listed blob that clsBlobInfo accepts as an update, built by CheckUpdates.
    ''' </summary>
    Private AvailableBlobs As List(Of clsBlobInfo)
    ''' <summary>
    ''' Describes the installed server executable. Version and FileDate are filled only when the
    ''' server core is present.
    ''' </summary>
    Private ReadOnly TAServerVersion As New clsBlobInfo("")
    ''' <summary>
    ''' The chosen package: the newest update from the server, or the newest local zip when
    ''' reinstalling. It is Nothing until a check succeeds.
    ''' </summary>
    Private UpdateWithBlob As clsBlobInfo
    ''' <summary>
    ''' Set to the application root by both CheckInUseFiles and UnzipUpdate before use.
    ''' </summary>
    Private UnzipPath As String = ""
    ''' <summary>
    ''' Makes sure "All services are stopped" is logged only once, however often AllStopped is
    ''' polled.
    ''' </summary>
    Private blnAllStoppedLogged As Boolean
    ''' <summary>
    ''' Set by UnzipUpdate on the worker thread and read in RunWorkerCompleted after the worker has
    ''' finished.
    ''' </summary>
    Private blnUnZipFailed As Boolean
    ''' <summary>
    ''' Set by CheckUpdatesDate. When true, CheckUpdates hides the update button.
    ''' </summary>
    Private blnSupportExpired As Boolean
    ''' <summary>
    ''' Timestamped messages collected during the run. They are shown in ListLog on failure and
    ''' written to the package's log file at the end.
    ''' </summary>
    Private ReadOnly Log As New List(Of String)
    Private RollBack As Boolean
    ''' <summary>
    ''' Appended as the query string of both the container listing request and the blob download
    ''' request.
    ''' </summary>
    Private SvQueryString As String = "YOUR_SAS_TOKEN"

    'Progress
    Private WithEvents ZipWorker As BackgroundWorker

    ''' <summary>
    ''' Reads settings, applies the theme, records which services run and the installed version,
    ''' then arms the check timer. All later work starts from CheckTimer_Tick.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me
        ' A missing registry value defaults to "false", so pre-release builds must be turned on
        ' explicitly.
        PreRelease = Globals.Registry("AvailableBuildCheckPreRelease", "false").BoolFromString
        'Check for command line /REINSTALL
        Dim cmd As String = Environment.CommandLine
        If Not String.IsNullOrEmpty(cmd) Then
            ' Any command line containing REINSTALL, such as "/reinstall", turns on reinstall
            ' mode.
            If cmd.ToUpper.Contains("REINSTALL") Then ReInstallLastUpdate = True
        End If
        ' Theme values 1 to 4 select dark, blue, Windows 11 light and Windows 11 dark. Any other
        ' value gives the light theme. The dark logo is shown only for the two dark themes.
        Select Case Globals.Registry.IntegerValue("Theme")
            Case 1
                Globals.MyTheme.SetDarkTheme()
                LogoLight.Visibility = Visibility.Collapsed
                LogoDark.Visibility = Visibility.Visible
            Case 2
                Globals.MyTheme.SetBlueTheme()
                LogoLight.Visibility = Visibility.Visible
                LogoDark.Visibility = Visibility.Collapsed
            Case 3
                Globals.MyTheme.SetWindows11LightTheme()
                LogoLight.Visibility = Visibility.Visible
                LogoDark.Visibility = Visibility.Collapsed
            Case 4
                Globals.MyTheme.SetWindows11DarkTheme()
                LogoLight.Visibility = Visibility.Collapsed
                LogoDark.Visibility = Visibility.Visible
            Case Else
                Globals.MyTheme.SetLightTheme()
                LogoLight.Visibility = Visibility.Visible
                LogoDark.Visibility = Visibility.Collapsed
        End Select
        ' The Updates folder is created up front because reinstall looks there for zips and the
        ' zip library uses it as its temp directory.
        AppDataPath = Globals.DataPath
        UpdatesPath = $"{Globals.DataPath}Updates\"
        UpdatesPath.CheckDirectoryExistsOrCreate()
        GetServiceStatus()
        ' Records which services were running before the update stops them, so that only those are
        ' restarted afterwards.
        If StatusMain = "Running" Then WasRunningMain = True
        If StatusReader = "Running" Then WasRunningReader = True
        If StatusProcessor = "Running" Then WasRunningProcessor = True
        If Globals.ApplicationServerCorePresent Then
            TAServerVersion.Version = Globals.ApplicationServerExePath.GetFileVersion()
            TAServerVersion.FileDate = Globals.ApplicationServerExePath.GetFileDate
            Dim p As Integer = TAServerVersion.Version.IndexOf("FileVersion:")
            If p > 0 Then
                TAServerVersion.Version = TAServerVersion.Version.Substring(p).ExtractToEndOfLine.Replace("FileVersion:", "").Trim
            End If
        End If
        lblChecking.Text = "Checking for updates... Please wait."
        lblYourVersion.Text = TAServerVersion.Version
        ' Only the check timer starts here. Its 300 ms delay lets the constructor return, so the
        ' blocking web calls run on a later dispatcher turn. The other timers are created stopped
        ' and are started by the step before them.
        CheckTimer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(300)}
        CheckTimer.Start()
        DownloadTimer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(800)}
        DownloadTimer.Stop()
        StopServiceTimer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
        StopServiceTimer.Stop()
        UnzipTimer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
        UnzipTimer.Stop()
        FinishedTimer = New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(2)}
        FinishedTimer.Stop()
        ' Cancellation is only consulted inside Zip_OnPercentDone, which turns a pending cancel
        ' into an abort of the unzip.
        ZipWorker = New BackgroundWorker
        ZipWorker.WorkerReportsProgress = True
        ZipWorker.WorkerSupportsCancellation = True
    End Sub

    Private Sub CheckTimer_Tick(sender As Object, e As EventArgs) Handles CheckTimer.Tick
        ' Chooses between checking the server (normal run) and offering the newest local zip
        ' (reinstall run). CheckUpdatesDate must run before CheckUpdates, because CheckUpdates
        ' reads blnSupportExpired.
        CheckTimer.Stop()
        If Not ReInstallLastUpdate Then
            CheckUpdatesDate()
            CheckUpdates()
        Else
            CheckLastInstalled()
        End If
    End Sub

    ''' <summary>
    ''' Asks the licensing service when support ends for the registered serial and sets
    ''' blnSupportExpired from the reply. Any exception is swallowed and leaves the flag as it was.
    ''' </summary>
    Private Sub CheckUpdatesDate()
        Try
            Dim s As String = ""
            Dim from As String = Globals.Registry("RegisteredEmail", "")
            Dim subject As String = Globals.Registry("SerialNumber", "")
            Dim instanceID As String = Globals.Registry("InstanceId", "")
            Dim url As String = $"https://api.vendor.example/thinkautomation/perpetualsupportexpires?from={from.URLEncode}&subject={subject.URLEncode}&x-InstanceId={instanceID}&results=true"
            ' With no serial number no request is made. The reply is set to the not-registered
            ' error, so the handling below treats both cases the same way.
            If subject.Length = 0 Then
                s = "Error: Not registered"
            Else
                Using webClient As New WebClient()
                    s = webClient.DownloadString(url) 'will return an error if not registered
                End Using
            End If
            If Not String.IsNullOrEmpty(s) Then
                ' Any reply starting with "Error:" blocks the update. The Select matches the
                ' lower-cased text exactly, so an unlisted error still blocks the update but
                ' leaves the labels unchanged.
                If s.StartsWith("Error:") Then
                    blnSupportExpired = True
                    Select Case s.ToLower
                        Case "error: not registered"
                            PageHeader.Text = $"No serial number registered. Cannot update."
                            lblChecking.Text = $"Cannot Update. Not registered."
                        Case "error: invalid serial"
                            PageHeader.Text = $"Invalid serial number. Cannot update."
                            lblChecking.Text = $"Cannot Update. Invalid serial number."
                        Case "error: serial number does not exist"
                            PageHeader.Text = $"Serial number does not exist. Please contact Seldelio Software customer services to rectify."
                            lblChecking.Text = $"Cannot Update. No serial number."
                        Case "error: serial number on hold"
                            PageHeader.Text = $"Your serial number is on hold. Please contact Seldelio Software customer services to rectify."
                            lblChecking.Text = $"Cannot Update. Serial on hold."
                        Case "error: instance cancelled"
                            PageHeader.Text = $"Your serial number has been cancelled. ThinkAutomation will stop. Please contact Seldelio Software customer services to rectify."
                            lblChecking.Text = $"Cannot Update. Serial cancelled."
                            ' A cancelled instance also clears the stored user and node counts,
                            ' the serial and the unlock code.
                            Globals.Registry("RegisteredUsers") = "0"
                            Globals.Registry("RegisteredNodes") = "0"
                            Globals.Registry("SerialNumber") = ""
                            Globals.Registry("UnlockCode") = ""
                    End Select
                ElseIf s.ToLower = "success" Or s.ToLower.Contains("subscription") Then
                    blnSupportExpired = False
                Else
                    ' Any other reply is parsed as a date after its first eight characters. A date
                    ' before today blocks the update. A later date is stored both encrypted in the
                    ' licence store and as plain text.
                    s = s.Substring(8).Trim
                    Dim d As Date = s.DateFromString
                    If d < Now.Date Then
                        PageHeader.Text = $"Your support expired on {d.ToShortDateString}. You cannot update at this time."
                        lblChecking.Text = $"Cannot Update. Support expired."
                        blnSupportExpired = True
                    Else
                        Globals.Registry.LicenceStringValue("UD") = d.DateStringSQLFormat.EncryptStringToBase64
                        Globals.Registry("UpgradesUntil") = d.DateStringSQLFormat
                        blnSupportExpired = False
                    End If
                End If
            End If
            ' The red brush marks every blocked case, including unlisted error messages.
            If blnSupportExpired Then lblChecking.Foreground = Globals.MyTheme.RedBrush
        Catch
            'do nothing
        End Try
    End Sub

    Private Sub CheckUpdates()
        ' Lists the update container, keeps the package names this install may use, picks the
        ' newest one and sets up the check page. A failed request or an empty reply goes to
        ' ConnectError and ends the check.
        Try
            Dim blobs As New List(Of String)
            Dim blobName As String
            Dim blobInfo As clsBlobInfo
            UpdateWithBlob = Nothing
            ' The listing uses the Blob Storage List Blobs request (restype=container&comp=list)
            ' on the ta5updates container. Only blob names are read from the XML it returns.
            Dim storageAccountName As String = "https://updates.vendor.example"

            ' Construct the REST API URL for listing blobs in the container
            Dim requestUrl As String = $"{storageAccountName}/ta5updates?restype=container&comp=list&{SvQueryString}"

            Dim responseContent As String = ""
            Try
                Using webClient As New WebClient()
                    responseContent = webClient.DownloadString(requestUrl)
                End Using
            Catch
                ' Err.Description carries the WebClient exception message into the dialog.
                ConnectError(Err.Description)
                Exit Sub
            End Try
            If Not String.IsNullOrEmpty(responseContent) Then

                Dim xml As New Chilkat.Xml

                ' Load the XML string
                xml.LoadXml(responseContent)

                Dim sb As New Chilkat.StringBuilder()
                ' NextInTraversal2 visits every node of the listing in turn. A TagPath ending in
                ' |Name marks a blob's Name element.
                Do While xml.NextInTraversal2(sb)
                    If xml.TagPath.EndsWith("|Name") Then
                        blobName = xml.Content
                        ' A name must contain both ".zip" and "_". After that, TA_ names always
                        ' qualify and TAPreRelease_ names qualify only with pre-release on. For
                        ' example, with pre-release off, TA_x.zip is kept and TAPreRelease_x.zip
                        ' is dropped.
                        If blobName.Contains(".zip") And blobName.Contains("_") Then
                            If blobName.StartsWith("TA_") Then
                                blobs.Add(blobName)
                            ElseIf blobName.StartsWith("TAPreRelease_") And PreRelease Then
                                blobs.Add(blobName)
                            End If
                        End If
                    End If
                Loop
            Else
                ConnectError("Nothing returned.")
                Exit Sub
            End If
            AvailableBlobs = New List(Of clsBlobInfo)
            ' Keeps the blobs that clsBlobInfo reports as updates and tracks the greatest one by
            ' IsLessThan. The first update found seeds the comparison.
            For Each blob In blobs
                blobInfo = New clsBlobInfo(blob)
                If blobInfo.IsUpdate Then
                    If UpdateWithBlob IsNot Nothing Then
                        If UpdateWithBlob.IsLessThan(blobInfo) Then UpdateWithBlob = blobInfo
                    Else
                        UpdateWithBlob = blobInfo
                    End If
                    AvailableBlobs.Add(blobInfo)
                End If
            Next
            ' Blobs sharing the newest version are flagged as latest. Every other version except
            ' the installed one can be rolled back to.
            For Each blob In AvailableBlobs
                If blob.Version = UpdateWithBlob.Version Then
                    blob.IsLatest = True
                ElseIf blob.Version <> TAServerVersion.Version Then
                    blob.CanRollback = True
                End If
            Next
            btnReleaseNotes.Visibility = Visibility.Visible
            lblYourVersion.Text = TAServerVersion.Version
            ' With support valid, the update is offered only when the installed version is lower
            ' than the newest. Otherwise, and when support has expired, Update and Cancel are
            ' hidden and Finish is shown.
            If UpdateWithBlob IsNot Nothing Then
                lblUpdateVersion.Text = UpdateWithBlob.VersionText
                lblUpdateDate.Text = UpdateWithBlob.FileDate.ToShortDateString
                If Not blnSupportExpired Then
                    If TAServerVersion.IsLessThan(UpdateWithBlob) Or ReInstallLastUpdate = True Then
                        lblChecking.Text = "An update is available:"
                        lblStart.Visibility = Visibility.Visible
                        btnUpdate.Visibility = Visibility.Visible
                    Else
                        lblChecking.Text = "You have the most recent version."
                        btnFinish.Visibility = Visibility.Visible
                        btnUpdate.Visibility = Visibility.Collapsed
                        btnCancel.Visibility = Visibility.Collapsed
                        liUpdateDate.Visibility = Visibility.Collapsed
                    End If
                Else
                    btnFinish.Visibility = Visibility.Visible
                    btnUpdate.Visibility = Visibility.Collapsed
                    btnCancel.Visibility = Visibility.Collapsed
                End If
            Else
                ' Also reached when no listed name qualifies, because UpdateWithBlob was reset to
                ' Nothing at the start.
                lblChecking.Text = "No updates available."
            End If
        Catch
            ConnectError(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Reinstall mode: offers the newest TA*.zip already in the Updates folder instead of
    ''' contacting the server. Names are sorted as text and the last one is taken, so of TA_1.zip
    ''' and TA_2.zip the second is chosen. Any error leaves the page as it was.
    ''' </summary>
    Private Sub CheckLastInstalled()
        Try
            Dim files As List(Of String) = $"{UpdatesPath}TA*.zip".GetDirectoryToList
            ' An empty folder hides Update and Cancel, so there is nothing to reinstall.
            If files.Count = 0 Then
                lblChecking.Text = "No recent update zip files."
                btnFinish.Visibility = Visibility.Visible
                btnUpdate.Visibility = Visibility.Collapsed
                btnCancel.Visibility = Visibility.Collapsed
                liUpdateDate.Visibility = Visibility.Collapsed
                Exit Sub
            End If
            files.Sort()
            Dim fn As String = files.Last.NameFromPath

            UpdateWithBlob = New clsBlobInfo(fn)

            btnReleaseNotes.Visibility = Visibility.Visible

            lblChecking.Text = "Reinstall last update:"
            lblStart.Visibility = Visibility.Visible
            btnUpdate.Visibility = Visibility.Visible
            lblYourVersion.Text = TAServerVersion.Version
            lblUpdateVersion.Text = UpdateWithBlob.VersionText
            lblUpdateDate.Text = UpdateWithBlob.FileDate.ToShortDateString
        Catch
            'just do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Used for any failure to reach or read the update listing. It hides Update and Cancel and
    ''' shows Finish, so no update can start.
    ''' </summary>
    Private Sub ConnectError(ErrorMessage As String)
        MessageBox.Show($"Could not connect to updates server: {ErrorMessage}", Globals.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        btnFinish.Visibility = Visibility.Visible
        btnUpdate.Visibility = Visibility.Collapsed
        btnCancel.Visibility = Visibility.Collapsed
        liUpdateDate.Visibility = Visibility.Collapsed
    End Sub

    Private Sub AddLog(Message As String)
        Try
            ' Each message is prefixed with the local time in yyyy-MM-dd HH:mm:ss form.
            Log.Add($"{Now:yyyy-MM-dd HH:mm:ss} {Message}")
        Catch
            'do nothing
        End Try
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As RoutedEventArgs)
        ' Starts the pipeline: it switches to the download tab (index 1) and runs the download on
        ' the next timer tick. The button stays disabled unless the in-use check later sends the
        ' user back.
        btnUpdate.IsEnabled = False
        Tabs.SelectedIndex = 1
        DownloadTimer.Start()
    End Sub

    'Download the chosen update here

    Private Sub DownloadTimer_Tick(sender As Object, e As EventArgs) Handles DownloadTimer.Tick
        ' Reinstall skips the download because the zip is already local.
        DownloadTimer.Stop()
        If Not ReInstallLastUpdate Then
            DownloadUpdate()
        Else
            AfterDownload()
        End If
    End Sub

    ''' <summary>
    ''' Downloads the package only when no file exists yet at LocalPath. An existing file goes
    ''' straight to AfterDownload, so a zip downloaded earlier is reused.
    ''' </summary>
    Private Sub DownloadUpdate()
        Try
            If Not UpdateWithBlob.LocalPath.CheckFileExists Then
                AddLog($"Downloading {UpdateWithBlob.VersionText} to {UpdateWithBlob.LocalPath}")
                lblDownloading.Text = $"Downloading: {UpdateWithBlob.Version}"
                Progress.Value = 1
                Progress.Visibility = Visibility.Visible
                ' Microsoft Azure Blob Storage REST API endpoint and container details
                Dim storageAccountName As String = "https://updates.vendor.example"

                ' Construct the REST API URL for the update blob
                Dim requestUrl As String = $"{storageAccountName}/ta5updates/{UpdateWithBlob.Name}?{SvQueryString}"


                ' DownloadFileAsync returns at once. Progress and completion arrive through the
                ' two handlers, which WebClient raises on the UI thread because the call starts
                ' there.
                Using webClient As New WebClient()
                    AddHandler webClient.DownloadProgressChanged, AddressOf DownloadProgressChanged
                    AddHandler webClient.DownloadFileCompleted, AddressOf DownloadCompleted
                    webClient.DownloadFileAsync(New Uri(requestUrl), UpdateWithBlob.LocalPath)
                End Using
            Else
                AfterDownload()
            End If
        Catch
            SystemError("DownloadUpdate")
        End Try
    End Sub

    ''' <summary>
    ''' Runs whether the download succeeded, failed or was cancelled. AfterDownload judges the
    ''' outcome only by whether the file exists.
    ''' </summary>
    Private Sub DownloadCompleted(sender As Object, e As AsyncCompletedEventArgs)
        AfterDownload()
    End Sub

    Private Sub DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        Progress.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' The shared end of the download step for both modes. It moves to the service tab (index 2)
    ''' and starts StopServiceTimer only when the zip exists.
    ''' </summary>
    Private Sub AfterDownload()
        Progress.Visibility = Visibility.Hidden
        If Not UpdateWithBlob.LocalPath.CheckFileExists Then
            AddLog("The update could not be downloaded")
            lblDownloading.Text = "Update could not be downloaded."
        Else
            If Not ReInstallLastUpdate Then
                lblDownloading.Text = $"Downloaded: {UpdateWithBlob.Version}"
                AddLog($"Downloaded {UpdateWithBlob.Version}")
            Else
                lblDownloading.Text = $"Re Installing: {UpdateWithBlob.Version}"
                AddLog($"Re Installing {UpdateWithBlob.Version}")
            End If

            Tabs.SelectedIndex = 2
            StopServiceTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Starts the background unzip once the in-use check has passed. IsBusy guards against starting
    ''' the worker twice. Update and Cancel stay disabled while files are copied.
    ''' </summary>
    Private Sub UnzipTimer_Tick(sender As Object, e As EventArgs) Handles UnzipTimer.Tick
        Try
            UnzipTimer.Stop()
            If Not ZipWorker.IsBusy Then ' The thread is not executing and thus is available for work.
                AddLog("Ready to copy new files")
                btnUpdate.IsEnabled = False
                btnCancel.IsEnabled = False
                ProgressZip.Visibility = Visibility.Visible
                ProgressZip.Value = 1
                ZipWorker.RunWorkerAsync()
            End If

        Catch

            SystemError("UnzipTimer")
        End Try
    End Sub

    Private Sub ZipWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles ZipWorker.DoWork
        ' Runs on a worker thread. UnzipUpdate reports back only through blnUnZipFailed and the
        ' Log list.
        UnzipUpdate()
    End Sub

    Private Sub ZipWorker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles ZipWorker.ProgressChanged
        ProgressZip.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after the unzip. On success it clears the registry values below,
    ''' records the installed version in ShowReleaseNotes, and removes the zip and the superseded
    ''' library DLLs. On failure it shows the log. In both cases FinishedTimer restarts services two
    ''' seconds later.
    ''' </summary>
    Private Sub ZipWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles ZipWorker.RunWorkerCompleted
        Try
            If Not e.Cancelled Then
                ProgressZip.Visibility = Visibility.Hidden
                AddLog("Completed unzip")
                If Not blnUnZipFailed Then
                    AddLog("Update complete")
                    lblUnzip.Text = "Update Installed"
                    Globals.Registry("AvailableBuild") = ""
                    Globals.Registry("UsageDataLastSent") = ""
                    Globals.Registry("ShowReleaseNotes") = UpdateWithBlob.Version
                    Globals.Registry("LastConnectedGatewayVersion") = ""
                    DeleteZip()
                    DeleteOldDevExpress()
                Else
                    AddLog("Update failed")
                    Globals.Registry("ShowReleaseNotes") = ""
                    lblUnzip.Text = "Update Failed"
                    FillLogList()
                End If
                FinishedTimer.Start()
            Else
                ' A cancelled run does not start FinishedTimer, so services are not restarted from
                ' here.
                lblUnzip.Text = "Update Cancelled"
            End If

        Catch

            SystemError("UnzipComplete")
        End Try
    End Sub

    Private Sub FinishedTimer_Tick(sender As Object, e As EventArgs) Handles FinishedTimer.Tick
        ' Final step: restarts the services that were running, saves the log, shows the last tab
        ' (index 4) and leaves only Finish.
        Try
            FinishedTimer.Stop()
            StartServices()
            WriteLog()
            Tabs.SelectedIndex = 4
            btnFinish.Visibility = Visibility.Visible
            btnUpdate.Visibility = Visibility.Collapsed
        Catch

            SystemError("Finished")
        End Try
    End Sub

    ''' <summary>
    ''' Copies every log line into ListLog and shows the list. It is called only when the unzip
    ''' fails.
    ''' </summary>
    Private Sub FillLogList()
        Try
            For Each s In Log
                ListLog.Items.Add(s)
            Next
            ListLog.Visibility = Visibility.Visible
        Catch
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes the whole log to the chosen package's log file, replacing any file already there.
    ''' Errors, including the case where no package was chosen, are ignored.
    ''' </summary>
    Private Sub WriteLog()
        Try
            Dim sb As New System.Text.StringBuilder()
            For Each s In Log
                sb.AppendLine(s)
            Next
            File.WriteAllText(UpdateWithBlob.LogFileName, sb.ToString)
        Catch
            'just do nothing
        End Try
    End Sub

    Private Sub DeleteZip()
        Try
            ' In reinstall mode the zip is kept, so it can be reinstalled again.
            If Not ReInstallLastUpdate Then File.Delete(UpdateWithBlob.LocalPath)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Removes DevExpress DLLs of an older release line when the same file for the v24.2 line is
    ''' present. For example, DevExpress.Data.v23.2.dll maps to DevExpress.Data.v24.2.dll, and the
    ''' old file is deleted only if that new file exists in the application root. The method is
    ''' skipped when RollBack is set.
    ''' </summary>
    Private Sub DeleteOldDevExpress()
        Try
            If RollBack Then Exit Sub
            Dim NewDevEx As String = ".v24.2."
            Dim f As List(Of String) = IO.Directory.GetFiles(Globals.ApplicationRoot, "DevExpress*.dll").ToList
            For Each s In f
                If s.Contains(".v21.2.") Or s.Contains(".v21.1.") Or s.Contains(".v20.2.") Or s.Contains(".v22.1.") Or s.Contains(".v22.2.") Or s.Contains(".v23.1.") Or s.Contains(".v23.2") Or
               s.Contains(".v24.1") Then
                    Dim newFile As String = s
                    newFile = newFile.Replace(".v24.1.", NewDevEx)
                    newFile = newFile.Replace(".v23.2.", NewDevEx)
                    newFile = newFile.Replace(".v23.1.", NewDevEx)
                    newFile = newFile.Replace(".v22.2.", NewDevEx)
                    newFile = newFile.Replace(".v22.1.", NewDevEx)
                    newFile = newFile.Replace(".v21.2.", NewDevEx)
                    newFile = newFile.Replace(".v21.1.", NewDevEx)
                    If IO.File.Exists(newFile.Replace(".v20.2.", NewDevEx)) Then IO.File.Delete(s)
                End If
            Next
        Catch
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Opens the package and, for each file entry ending in .dll or .exe, checks whether the
    ''' matching file under the application root is locked. It returns the locked paths one per
    ''' line, an empty string when none are locked, or "error: " plus the message. StopServices
    ''' treats any non-empty result as a reason to stop.
    ''' </summary>
    Private Function CheckInUseFiles() As String
        Try
            Dim Zip As New Chilkat.Zip
            Dim p As Integer
            Dim ent As ZipEntry
            Dim ext As String = ""
            Dim InUse As New List(Of String)
            UnzipPath = Globals.ApplicationRoot
            Try
                Zip.UnlockComponent(Globals.ChilkatLicence)
                Zip.TempDir = UpdatesPath
                Zip.OpenZip(UpdateWithBlob.LocalPath)
                For n As Integer = 0 To Zip.NumEntries - 1
                    ent = Zip.GetEntryByIndex(n)
                    ' Only entries of type 0 that are not directories are checked. Zip paths use
                    ' forward slashes, so "bin/a.dll" is tested as the root followed by
                    ' "bin\a.dll".
                    If ent.EntryType = 0 AndAlso Not ent.IsDirectory Then
                        p = ent.FileName.LastIndexOf(".")
                        If p > 0 Then
                            ext = ent.FileName.Substring(p + 1).ToLower
                        End If
                        If ext = "dll" Or ext = "exe" Then
                            If IsFileInUse($"{UnzipPath}{ent.FileName.Replace("/", "\")}") Then
                                InUse.Add($"{UnzipPath}{ent.FileName.Replace("/", "\")}")
                            End If
                        End If
                    End If
                Next
                If InUse.Count > 0 Then
                    Return String.Join(vbCrLf, InUse)
                Else
                    Return ""
                End If
            Catch
                Return $"error: {Err.Description}"
            Finally
                ' CloseZip runs on every exit, including the Return statements above.
                Zip.CloseZip()
            End Try
        Catch
            Return $"error: {Err.Description}"
        End Try
    End Function

    ''' <summary>
    ''' Extracts every entry of the package over the application root on the ZipWorker thread.
    ''' blnUnZipFailed is reset first, then set when Unzip returns a negative value or anything
    ''' throws. The per-file handlers add Updated and Skipped lines to the log.
    ''' </summary>
    Private Sub UnzipUpdate()
        Try
            blnUnZipFailed = False
            UnzipPath = Globals.ApplicationRoot
            AddLog($"Copying new files to {UnzipPath}")
            Dim Zip As New Chilkat.Zip
            AddHandler Zip.OnPercentDone, AddressOf Zip_OnPercentDone
            AddHandler Zip.OnFileUnzipped, AddressOf Zip_OnFileUnzipped
            AddHandler Zip.OnSkippedForUnzip, AddressOf Zip_OnSkippedForUnzip

            Zip.UnlockComponent(Globals.ChilkatLicence)
            ' Set to False so that a file the process may not write counts as a failure rather
            ' than being passed over.
            Zip.IgnoreAccessDenied = False
            Zip.TempDir = UpdatesPath
            Zip.OpenZip(UpdateWithBlob.LocalPath)

            ' Unzip returns the number of files extracted, or a negative value on failure. On
            ' failure the error text is logged through ExtractChilkatError.
            If Zip.Unzip(UnzipPath) < 0 Then
                AddLog("Could not update one or more files")
                blnUnZipFailed = True
                AddLog(Zip.LastErrorText.ExtractChilkatError)
            Else
                AddLog("Finished copying new files")
            End If
            Zip.CloseZip()
        Catch
            AddLog($"Error:Unzipping update {Err.Description}")
            blnUnZipFailed = True
        End Try
    End Sub

    ''' <summary>
    ''' Called by the zip library during extraction. ReportProgress passes the percentage on to
    ''' ProgressZip, and a pending cancellation aborts the unzip.
    ''' </summary>
    Private Sub Zip_OnPercentDone(sender As Object, args As PercentDoneEventArgs)
        ZipWorker.ReportProgress(args.PercentDone)
        If ZipWorker.CancellationPending Then
            args.Abort = True
        End If
    End Sub

    Private Sub Zip_OnFileUnzipped(sender As Object, args As FileUnzippedEventArgs)
        Try
            AddLog($"Updated {args.FileName}")
        Catch
            'Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' A file counts as in use only when it exists and opening it for reading with no sharing
    ''' throws an IOException. A missing file, or any other error, counts as not in use.
    ''' </summary>
    Private Function IsFileInUse(FileName As String) As Boolean
        Try
            If File.Exists(FileName) Then
                Try
                    File.Open(FileName, FileMode.Open, FileAccess.Read, FileShare.None).Close()
                Catch ex As IOException
                    Return True
                End Try
                Return False
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    Private Sub Zip_OnSkippedForUnzip(sender As Object, args As ToBeUnzippedEventArgs)
        Try
            AddLog($"Skipped {args.FileName}")
        Catch
            'do nothing
        End Try
    End Sub

    Private Sub StopServiceTimer_Tick(sender As Object, e As EventArgs) Handles StopServiceTimer.Tick
        ' Runs one tick after the service tab is shown, so the tab can render before StopServices
        ' blocks the UI thread.
        StopServiceTimer.Stop()
        StopServices()
    End Sub

    ''' <summary>
    ''' Launches the studio executable from the application root when the checkbox is ticked and the
    ''' file exists. Any failure is ignored.
    ''' </summary>
    Private Sub StartStudio()
        Try
            If chkStartStudio.IsChecked.GetValueOrDefault Then
                Dim s = $"{Globals.ApplicationRoot}ThinkAutomationStudio.exe"
                If File.Exists(s) Then Process.Start(s)
            End If
        Catch
            'do nothing
        End Try
    End Sub

    Private Sub GetServiceStatus()
        ' Refreshes the three status fields from Globals and mirrors them on the service tab.
        ' Every AllStopped check depends on a fresh call here.
        StatusMain = Globals.ApplicationServiceStatus
        StatusReader = Globals.ApplicationMessageReaderServiceStatus
        StatusProcessor = Globals.ApplicationMessageProcessorServiceStatus
        lblMainStatus.Text = StatusMain
        lblProcessorStatus.Text = StatusProcessor
        lblReaderStatus.Text = StatusReader
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged for bindings to this window, which is its own DataContext. Exceptions
    ''' thrown by handlers are swallowed.
    ''' </summary>
    Sub FirePropertyChanged(name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch
        End Try
    End Sub

    'Stop Services

    Private Sub StopServices()
        ' Stops each running service, then waits for every service to report Stopped or Not
        ' Installed. WasRunning records that at least one service was not yet stopped at the
        ' start.
        Dim WasRunning As Boolean
        Try
            GetServiceStatus()
            If Not AllStopped() Then
                WasRunning = True
                If StatusMain = "Running" Then
                    If Globals.ApplicationServiceStop() Then
                        AddLog("Main service stopped")
                    End If
                End If
                If StatusReader = "Running" Then
                    If Globals.ApplicationMessageReaderServiceStop() Then
                        AddLog("Message reader service stopped")
                    End If
                End If
                If StatusProcessor = "Running" Then
                    If Globals.ApplicationMessageProcessorServiceStop() Then
                        AddLog("Message processor service stopped")
                    End If
                End If
                GetServiceStatus()
            End If
            ' Polls every 100 ms for up to 30 seconds, calling DoEvents so the status labels
            ' repaint. A service still not stopped after 30 seconds ends the loop and leads to the
            ' warning below.
            Dim timeout As Date = Now.AddSeconds(30)
            If Not AllStopped() Then
                Do
                    GetServiceStatus()
                    DoEvents()
                    Thread.Sleep(100)
                Loop Until AllStopped() Or Now > timeout
            End If
            ' A fixed 3-second pause after stopping services, before the files are checked for
            ' locks. The UI is not pumped during this pause.
            If WasRunning Then
                timeout = Now.AddSeconds(3)
                Do
                    Thread.Sleep(100)
                Loop While Now <= timeout
            End If
            If Not AllStopped() Then
                MessageBox.Show("Could not stop services.", "ThinkAutomation Update", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                GridServices.Visibility = Visibility.Collapsed
                lblCheckInUse.Visibility = Visibility.Visible
                DoEvents()
                ' Any non-empty result, including an "error:" string, shows the list and returns
                ' to the first tab with Update enabled again, so the user can retry.
                Dim inuse As String = CheckInUseFiles()
                If inuse.Length > 0 Then
                    MessageBox.Show($"One or more ThinkAutomation files are in use. Please ensure all ThinkAutomation services are stopped and the Studio is closed.{vbCrLf}{vbCrLf}{inuse}", "ThinkAutomation Update", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Tabs.SelectedIndex = 0
                    btnUpdate.IsEnabled = True
                Else
                    Tabs.SelectedIndex = 3
                    UnzipTimer.Start()
                End If
            End If
        Catch
            SystemError("StopServices")
        End Try
    End Sub

    'Restart services

    Private Function StartServices() As Boolean
        ' Restarts the services recorded as running at startup and logs each step, after deleting
        ' the cached news feed. It returns True when none of them was running.
        Try
            DeleteNews()
            If Not WasRunningMain And
                Not WasRunningProcessor And
                Not WasRunningReader Then Return True
            lblUnzip.Text = "Restarting Services"
            If WasRunningMain Then
                WasRunningMain = False
                AddLog("Restarting main service")
                If Globals.ApplicationServiceStart() Then
                    AddLog("Restarted main service")
                    Return True
                Else
                    AddLog("Failed to start main service")
                    Return False
                End If
            End If
            If WasRunningReader Then
                WasRunningReader = False
                If Globals.ApplicationMessageReaderServiceStart() Then
                    AddLog("Restarting message reader service")
                End If
            End If
            If WasRunningProcessor Then
                WasRunningProcessor = False
                If Globals.ApplicationMessageProcessorServiceStart() Then
                    AddLog("Restarting message processor service")
                End If
            End If
            Return True
        Catch
            SystemError("StartServices")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes newsfeed.xml from the data folder. Failures are ignored.
    ''' </summary>
    Private Sub DeleteNews()
        Try
            Call $"{Globals.DataPath}newsfeed.xml".KillFile()
        Catch
            'Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' True when every service is Stopped or Not Installed, judged from the fields set by the last
    ''' GetServiceStatus call. An exception counts as stopped.
    ''' </summary>
    Private Function AllStopped() As Boolean
        Try
            If (StatusMain = "Not Installed" Or StatusMain = "Stopped") AndAlso (StatusReader = "Not Installed" Or StatusReader = "Stopped") AndAlso (StatusProcessor = "Not Installed" Or StatusProcessor = "Stopped") Then
                If Not blnAllStoppedLogged Then
                    blnAllStoppedLogged = True
                    AddLog("All services are stopped")
                End If
                Return True
            Else
                Return False
            End If
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Lets the dispatcher process queued work, including pending renders. It pushes a nested
    ''' frame, which ExitFrame ends once the Render-priority callback queued here runs.
    ''' </summary>
    Public Overloads Sub DoEvents()
        Try
            Dim frame As New DispatcherFrame()
            Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Render, CType(AddressOf ExitFrame, DispatcherOperationCallback), frame)
            Dispatcher.PushFrame(frame)
        Catch
            'Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Callback for DoEvents. Setting Continue to False makes PushFrame return.
    ''' </summary>
    Public Function ExitFrame(f As Object) As Object
        Try
            CType(f, DispatcherFrame).Continue = False
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads Err.Description, so it is meaningful only when called from a Catch block. The text is
    ''' both logged and shown.
    ''' </summary>
    Private Sub SystemError(FromProc As String)
        Dim s As String = $"{Err.Description} From {FromProc}"
        AddLog(s)
        MessageBox.Show($"Error: {s}", Globals.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        CloseWindow()
    End Sub

    Private Sub btnFinish_Click(sender As Object, e As RoutedEventArgs)
        ' Finish may launch the studio before closing, and asks for no confirmation.
        StartStudio()
        Me.Close()
    End Sub

    Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs)
        CloseWindow()
    End Sub

    ''' <summary>
    ''' Closes only after the user confirms with Yes.
    ''' </summary>
    Private Sub CloseWindow()
        If MessageBox.Show("Are you sure you want to cancel?", "ThinkAutomation Update Check", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Exit Sub
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens the release notes page with the default handler. Failures are ignored.
    ''' </summary>
    Private Sub btnReleaseNotes_Click(sender As Object, e As RoutedEventArgs)
        Try
            Process.Start("https://supportwiki.vendor.example/releasenotes/")
        Catch
            'do nothing
        End Try
    End Sub

End Class
