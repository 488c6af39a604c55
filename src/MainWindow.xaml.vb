Imports Chilkat
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class MainWindow
  Implements INotifyPropertyChanged

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Stored settings, paths, theme and service control all go through this object; its Registry
  ''' member reads and writes stored values by name, with a default.
  ''' </summary>
  Private ReadOnly Globals As New clsGlobals
  ''' <summary>
  ''' Service status text as last read by GetServiceStatus; the code tests for "Running", "Stopped"
  ''' and "Not Installed".
  ''' </summary>
  Private StatusMain As String
  Private StatusGateway As String
  Private StatusWebClientServer As String

  ''' <summary>
  ''' Set once in the constructor: PreRelease from a stored setting, and the other two from
  ''' command-line switches.
  ''' </summary>
  Private ReadOnly PreRelease As Boolean
  Private ReadOnly ReInstallLastUpdate As Boolean
  Private ReadOnly ClientOnly As Boolean

  ''' <summary>
  ''' Records which services were running when the window opened; StartServices restarts only these
  ''' and clears each flag as it does so.
  ''' </summary>
  Private WasRunningMain As Boolean
  Private WasRunningGateway As Boolean
  Private WasRunningWebClientService As Boolean

  ''' <summary>
  ''' One-shot timers that chain the update steps. Each handler stops its own timer first, and
  ''' starting a timer hands control back to the dispatcher, so a newly selected tab can paint
  ''' before the next blocking step runs.
  ''' </summary>
  Private WithEvents CheckTimer As DispatcherTimer
  Private WithEvents DownloadTimer As DispatcherTimer
  Private WithEvents StopServiceTimer As DispatcherTimer
  Private WithEvents UnzipTimer As DispatcherTimer
  Private WithEvents FinishedTimer As DispatcherTimer
  Private WithEvents AutoUpdateShutdownTimer As DispatcherTimer

  ''' <summary>
  ''' Holds every blob from the last listing whose IsUpdate is True; UpdateWithBlob is the one
  ''' chosen for install, and all later steps read its paths.
  ''' </summary>
  Private AvailableBlobs As List(Of clsBlobInfo)
  Private ReadOnly WhosOnServerVersion As New clsBlobInfo("")
  Private ReadOnly WhosOnClientVersion As New clsBlobInfo("")
  Private UpdateWithBlob As clsBlobInfo
  Private UnzipPath As String = ""
  ''' <summary>
  ''' blnAllStoppedLogged limits the "all stopped" log line to one. blnUnZipFailed is written on the
  ''' worker thread and read after it completes. blnSupportExpired stops the update from being
  ''' offered.
  ''' </summary>
  Private blnAllStoppedLogged As Boolean
  Private blnUnZipFailed As Boolean
  Private blnSupportExpired As Boolean

  ''' <summary>
  ''' In-memory log with a timestamp on each line; it is shown in the list after a failure and
  ''' written to the update's log file at the end.
  ''' </summary>
  Private ReadOnly Log As New List(Of String)
  Private RollBack As Boolean

  ''' <summary>
  ''' AutoUpdate, set by an "AUTO" switch, suppresses dialogs and closes the window without user
  ''' input. ServerUpdateContainsChat is set by CheckInUseFiles when the zip holds entries under
  ''' "chat/".
  ''' </summary>
  Private AutoUpdate, ServerUpdateContainsChat As Boolean
  ''' <summary>
  ''' Appended to every storage request: the container listing and each blob download.
  ''' </summary>
  Private SvQueryString As String = "sv=2024-11-04&ss=b&srt=sco&sp=rltf&se=2030-08-11T21:26:40Z&st=2025-08-10T13:11:40Z&spr=https&sig=YOUR_SAS_SIGNATURE"
  ''' <summary>
  ''' Defaults that LoadAppName may replace from the registry.
  ''' </summary>
  Private AppTitle As String = "WhosOn"
  Private AppDomain As String = "https://www.vendor.example"
  Private IsWhiteLabel As Boolean

  ''' <summary>
  ''' Runs UnzipUpdate off the dispatcher thread; progress and completion come back to the UI thread
  ''' through its events.
  ''' </summary>
  Private WithEvents ZipWorker As BackgroundWorker

  ''' <summary>
  ''' LoadAppName runs first because the labels set below use AppTitle. Service status is read here,
  ''' before any update, so StartServices later knows what to restart. Only CheckTimer is started;
  ''' its 300 ms delay lets the window appear before the network check runs.
  ''' </summary>
  Public Sub New()
    InitializeComponent()

    Me.DataContext = Me

    Call LoadAppName()
    Me.PreRelease = BoolFromString(Globals.Registry("AvailableBuildCheckPreRelease", "false"))
    Dim CommandLine As String = Environment.CommandLine
    ' Switches are matched as substrings anywhere in the whole command line, ignoring case, so
    ' "/reinstall" and "reinstall" both work.
    If Not String.IsNullOrEmpty(CommandLine) Then
      If CommandLine.ToUpperInvariant.Contains("REINSTALL") Then
        Me.ReInstallLastUpdate = True
      End If
      If CommandLine.ToUpperInvariant.Contains("CLIENT") Then
        Me.ClientOnly = True
      End If
      If CommandLine.ToUpperInvariant.Contains("AUTO") Then
        Me.AutoUpdate = True
      End If
    End If

    ' Set Theme
    Select Case Globals.Registry.IntegerValue("Theme")
      ' Values 1 and 4 are dark themes and show the dark logo; 2 and 3 are light variants. Any
      ' other value, including an unset 0, uses the light theme.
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

    ' A white-labelled title hides both logos and the release-notes button, and puts the title
    ' into the header texts.
    If IsWhiteLabel Then
      LogoDark.Visibility = Visibility.Collapsed
      LogoLight.Visibility = Visibility.Collapsed
      btnReleaseNotes.Visibility = Visibility.Collapsed
      PageHeader.Text = $"Download and install the latest {AppTitle} updates."
      chkStartStudio.Content = $"Start the {AppTitle} Client"
    End If

    AppDataPath = Globals.DataPath
    UpdatesPath = $"{Globals.DataPath}Updates\"
    ' Update zips are looked for in the Updates folder under the data path, which is created here
    ' if missing.
    CheckDirectoryExistsOrCreate(UpdatesPath)

    Call GetServiceStatus()

    If StatusMain = "Running" Then Me.WasRunningMain = True
    If StatusGateway = "Running" Then Me.WasRunningGateway = True
    If StatusWebClientServer = "Running" Then Me.WasRunningWebClientService = True

    lblChecking.Text = "Checking for updates... Please wait."

    If Me.ClientOnly = False Then
      WindowTitle.Text = $"{AppTitle} Server Updates"
      ' Check if we have server installed then show the installed version
      If Globals.ApplicationServerCorePresent Then
        ' The installed server version is read from the executable's file version, but only when
        ' the server core is present.
        Me.WhosOnServerVersion.Version = GetFileVersion(Globals.ApplicationServerExePath)
        Me.WhosOnServerVersion.FileDate = GetFileDate(Globals.ApplicationServerExePath)
        lblYourVersion.Text = Me.WhosOnServerVersion.Version
      End If
    Else
      WindowTitle.Text = $"{AppTitle} Client Updates"
      Dim ExePath As String = $"{Globals.ApplicationRoot}WhosOnClient.exe"
      Me.WhosOnClientVersion.Version = GetFileVersion(ExePath)
      Me.WhosOnClientVersion.FileDate = GetFileDate(ExePath)
      lblYourVersion.Text = Me.WhosOnClientVersion.Version
    End If

    Me.CheckTimer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(300)}
    Me.CheckTimer.Start()

    Me.DownloadTimer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(800)}
    Me.DownloadTimer.Stop()
    Me.StopServiceTimer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
    Me.StopServiceTimer.Stop()
    Me.UnzipTimer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
    Me.UnzipTimer.Stop()
    Me.FinishedTimer = New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(2)}
    Me.FinishedTimer.Stop()
    Me.AutoUpdateShutdownTimer = New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}
    Me.AutoUpdateShutdownTimer.Stop()

    Me.ZipWorker = New BackgroundWorker
    Me.ZipWorker.WorkerReportsProgress = True
    Me.ZipWorker.WorkerSupportsCancellation = True
  End Sub

  ''' <summary>
  ''' A fixed key under HKEY_LOCAL_MACHINE may override the title and domain. If the key is missing,
  ''' the defaults stay and IsWhiteLabel stays False; any exception resets both strings to their
  ''' defaults.
  ''' </summary>
  Private Sub LoadAppName()
    Try
      Dim AppLicenseKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\LICENSES\\123-198920-19925")
      If AppLicenseKey IsNot Nothing Then
        AppTitle = CStr(AppLicenseKey.GetValue("AppTitle", "WhosOn"))
        AppDomain = CStr(AppLicenseKey.GetValue("AppDomain", "https://www.vendor.example"))
        ' The test ignores case: any title that does not contain the default title text counts as
        ' white-labelled.
        If AppTitle.ToLowerInvariant.IndexOf("whoson") = -1 Then IsWhiteLabel = True Else IsWhiteLabel = False
        Globals.AppName = AppTitle
        Globals.AppDomain = AppDomain
      End If
    Catch
      AppTitle = "WhosOn"
      AppDomain = "https://www.vendor.example"
    End Try
  End Sub

  ''' <summary>
  ''' Reinstall mode skips both the support check and the server listing and offers the newest local
  ''' zip instead; client mode skips only the support check.
  ''' </summary>
  Private Sub CheckTimer_Tick(sender As Object, e As EventArgs) Handles CheckTimer.Tick

    Me.CheckTimer.Stop()
    If Me.ReInstallLastUpdate Then
      Call CheckLastInstalled()
    Else
      If Me.ClientOnly = False Then Call CheckUpdatesDate()
      Call CheckUpdates()
    End If
  End Sub

  ''' <summary>
  ''' Asks the licensing service whether support covers updates and sets blnSupportExpired, which
  ''' CheckUpdates reads, so this must run first. Any exception is swallowed, leaving the flag as
  ''' set so far.
  ''' </summary>
  Private Sub CheckUpdatesDate()
    Try
      Dim SupportJson As String = ""
      Dim RegisteredEmail As String = Globals.Registry("RegisteredEmail", "")
      Dim SerialNumber As String = Globals.Registry("SerialNumber", "")
      Dim InstanceId As String = Globals.Registry("InstanceId", "")
      Dim GetUrl As String = $"https://api.licensing.example/perpetualsupportexpires?from={URLEncode(RegisteredEmail)}&subject={URLEncode(SerialNumber)}&x-InstanceId={InstanceId}&results=true"
      ' Without a serial number no request is made; the same "Error:" form as a server refusal is
      ' used, so one branch handles both.
      If SerialNumber.Length = 0 Then
        SupportJson = "Error: Not registered"
      Else
        Using webClient As New WebClient
          SupportJson = webClient.DownloadString(GetUrl)
        End Using
      End If

      If Not String.IsNullOrEmpty(SupportJson) Then
        If SupportJson.StartsWith("Error:") Then
          Call AddLog(SupportJson)
          Me.blnSupportExpired = True

          ' Only the listed replies change the header; any other "Error:" reply still blocks the
          ' update. A cancelled instance also clears the stored user and site counts, the serial
          ' number and the unlock code.
          Select Case SupportJson.ToLowerInvariant
            Case "error: not registered"
              PageHeader.Text = "No serial number registered. Cannot update."
              lblChecking.Text = "Cannot Update. Not registered."
            Case "error: invalid serial"
              PageHeader.Text = "Invalid serial number. Cannot update."
              lblChecking.Text = "Cannot Update. Invalid serial number."
            Case "error: serial number does not exist"
              PageHeader.Text = "Serial number does not exist. Please contact Seldelio Software customer services to rectify."
              lblChecking.Text = "Cannot Update. No serial number."
            Case "error: serial number on hold"
              PageHeader.Text = "Your serial number is on hold. Please contact Seldelio Software customer services to rectify."
              lblChecking.Text = "Cannot Update. Serial on hold."
            Case "error: instance cancelled"
              PageHeader.Text = "Your serial number has been cancelled. WhosOn will stop. Please contact Seldelio Software customer services to rectify."
              lblChecking.Text = "Cannot Update. Serial cancelled."
              Globals.Registry("RegisteredUsers", "") = "0"
              Globals.Registry("RegisteredSites", "") = "0"
              Globals.Registry("SerialNumber", "") = ""
              Globals.Registry("UnlockCode", "") = ""
          End Select

        Else
          ' Either of these replies allows the update. Any other non-JSON reply is read as an
          ' expiry date after dropping its first eight characters; a JSON reply changes nothing,
          ' so the flag keeps its earlier value.
          If SupportJson.ToLowerInvariant = "success" Or SupportJson.ToLowerInvariant.Contains("subscription") Then
            Me.blnSupportExpired = False
          Else

            If Not IsJson(SupportJson) Then
              SupportJson = SupportJson.Substring(8).Trim
              Dim ExpireDate As DateTime = DateFromString(SupportJson)
              ' A date before today blocks the update. Today or later allows it and is stored
              ' twice: through EncryptStringToBase64 in the licence values, and as plain text
              ' under UpgradesUntil.
              If ExpireDate < Now.Date Then
                PageHeader.Text = $"Your support expired on {ExpireDate.ToShortDateString}. You cannot update at this time."
                Me.AddLog(PageHeader.Text)
                lblChecking.Text = "Cannot Update. Support expired."
                Me.blnSupportExpired = True
              Else
                Globals.Registry.LicenceStringValue("UD", "") = EncryptStringToBase64(DateStringSQLFormat(ExpireDate))
                Globals.Registry("UpgradesUntil", "") = DateStringSQLFormat(ExpireDate)
                Me.blnSupportExpired = False
              End If
            End If
          End If
        End If
      End If
      If Me.blnSupportExpired Then lblChecking.Foreground = Globals.MyTheme.RedBrush
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Lists the update container, keeps the zip names that fit the current mode and chooses the blob
  ''' to install. It then shows an update offer, "most recent version" or "no updates"; any failure
  ''' goes to ConnectError.
  ''' </summary>
  Private Sub CheckUpdates()
    ' --------------------------------------------------------------------------------
    ' Get List of database blob files
    ' --------------------------------------------------------------------------------
    Try

      Dim BlobFiles As New List(Of String)
      UpdateWithBlob = Nothing

      Dim sUrl As String = "https://updates.storage.example"
      Dim GetUrl As String = $"{sUrl}/whoson10updates?restype=container&comp=list&{Me.SvQueryString}"

      Dim xml As String = ""
      Try
        Using webClient As New WebClient
          xml = webClient.DownloadString(GetUrl)
        End Using
      Catch
        ConnectError(Err.Description)
        Exit Sub
      End Try

      Dim blnBlobUpdate As Boolean

      If Not String.IsNullOrEmpty(xml) Then
        Dim lXml As New Chilkat.Xml
        lXml.LoadXml(xml)

        Dim sb As New StringBuilder

        Dim blobName As String
        ' Walks every node of the listing XML; only elements whose tag path ends in "|Name" carry
        ' blob names.
        Do While lXml.NextInTraversal2(sb)
          If lXml.TagPath.EndsWith("|Name") Then
            blobName = lXml.Content
            ' A name must contain ".zip" and "_". Server mode takes "WO_" names and client mode
            ' "WOClient_" names, with the pre-release prefixes added only when the pre-release
            ' setting is on. "WOClient_x.zip" does not start with "WO_", so the two modes never
            ' share a file.
            If blobName.Contains(".zip") And blobName.Contains("_") Then
              If Not ClientOnly Then
                If blobName.StartsWith("WO_") Then
                  BlobFiles.Add(blobName)
                ElseIf blobName.StartsWith("WOPreRelease_") And PreRelease Then
                  BlobFiles.Add(blobName)
                End If
              Else
                If blobName.StartsWith("WOClient_") Then
                  BlobFiles.Add(blobName)
                ElseIf blobName.StartsWith("WOClientPreRelease_") And PreRelease Then
                  BlobFiles.Add(blobName)
                End If
              End If
            End If
          End If
        Loop
      Else
        ' Nothing Returned
        ConnectError("Nothing returned.")
        Exit Sub
      End If

      AvailableBlobs = New List(Of clsBlobInfo)

      ' The first blob marked as an update becomes the candidate; each later one replaces it when
      ' the current candidate's default member returns True for it.
      For Each blob As String In BlobFiles
        Dim CloudBlob As New clsBlobInfo(blob)
        If CloudBlob.IsUpdate Then
          If Not UpdateWithBlob Is Nothing Then
            If UpdateWithBlob(CloudBlob) Then
              UpdateWithBlob = CloudBlob
            End If
          Else
            UpdateWithBlob = CloudBlob
          End If
          AvailableBlobs.Add(CloudBlob)
        End If
      Next

      ' The chosen blob is marked latest, and any other blob whose version differs from the
      ' installed one is marked as a rollback choice. With no chosen blob this list is empty, so
      ' the loop never reads UpdateWithBlob.
      For Each blob As clsBlobInfo In AvailableBlobs
        If blob.Version = UpdateWithBlob.Version Then
          blob.IsLatest = True
        Else
          If Not ClientOnly Then
            If blob.Version <> WhosOnServerVersion.Version Then
              blob.CanRollback = True
            End If
          Else
            If blob.Version <> WhosOnClientVersion.Version Then
              blob.CanRollback = True
            End If
          End If

        End If
      Next

      If Not ClientOnly Then
        lblYourVersion.Text = WhosOnServerVersion.Version
      Else
        lblYourVersion.Text = WhosOnClientVersion.Version
      End If
      If Not UpdateWithBlob Is Nothing Then
        btnReleaseNotes.Visibility = Visibility.Visible
        lblUpdateVersion.Text = UpdateWithBlob.VersionText
        lblUpdateDate.Text = UpdateWithBlob.FileDate.ToShortDateString
        ' When support has expired, only Finish is offered, even if a newer version exists.
        If Not blnSupportExpired Then
          Dim IsUpdateAvailable As Boolean
          ' The installed version's default member, given the chosen blob, decides whether the
          ' blob counts as an update.
          If Not ClientOnly Then
            If WhosOnServerVersion(UpdateWithBlob) Then IsUpdateAvailable = True
          Else
            If WhosOnClientVersion(UpdateWithBlob) Then IsUpdateAvailable = True
          End If
          If IsUpdateAvailable Or blnBlobUpdate Then
            lblChecking.Text = "An update is available:"
            lblStart.Visibility = Visibility.Visible
            btnUpdate.Visibility = Visibility.Visible
            ' Unattended runs go straight into the download; otherwise the user must press Update.
            If Me.AutoUpdate Then
              Call DoUpdate()
            End If
          Else
            lblChecking.Text = "You have the most recent version."
            btnFinish.Visibility = Visibility.Visible
            btnUpdate.Visibility = Visibility.Collapsed
            btnCancel.Visibility = Visibility.Collapsed
            liUpdateDate.Visibility = Visibility.Collapsed
            If Me.AutoUpdate Then AutoUpdateShutdownTimer.Start()
          End If
        Else
          btnFinish.Visibility = Visibility.Visible
          btnUpdate.Visibility = Visibility.Collapsed
          btnCancel.Visibility = Visibility.Collapsed
          If Me.AutoUpdate Then AutoUpdateShutdownTimer.Start()
        End If
      Else
        lblChecking.Text = "No updates available."
        lblUpdateVersion.Text = "No updates available."
        btnFinish.Visibility = Visibility.Visible
        btnUpdate.Visibility = Visibility.Collapsed
        btnCancel.Visibility = Visibility.Collapsed
        liUpdateDate.Visibility = Visibility.Collapsed
        If Me.AutoUpdate Then AutoUpdateShutdownTimer.Start()
      End If

    Catch
      ConnectError(Err.Description)
    End Try
  End Sub

  ''' <summary>
  ''' Picks the alphabetically last "WO*.zip" in the Updates folder, which matches both server and
  ''' client zips, and offers it for reinstall without contacting the server. Errors are swallowed
  ''' silently.
  ''' </summary>
  Private Sub CheckLastInstalled()
    Try

      Dim UpdateZips As List(Of String) = GetDirectoryToList($"{UpdatesPath}WO*.zip", False)

      If UpdateZips.Count = 0 Then
        lblChecking.Text = "No recent update zip files."
        btnFinish.Visibility = Visibility.Visible
        btnUpdate.Visibility = Visibility.Collapsed
        btnCancel.Visibility = Visibility.Collapsed
        liUpdateDate.Visibility = Visibility.Collapsed
        Exit Sub
      End If
      UpdateZips.Sort()
      Dim UpdateName As String = NameFromPath(UpdateZips.Last)

      UpdateWithBlob = New clsBlobInfo(UpdateName)

      btnReleaseNotes.Visibility = Visibility.Visible
      lblChecking.Text = "Reinstall last update:"
      lblStart.Visibility = Visibility.Visible
      btnUpdate.Visibility = Visibility.Visible

      lblYourVersion.Text = WhosOnServerVersion.Version
      lblUpdateVersion.Text = UpdateWithBlob.VersionText
      lblUpdateDate.Text = UpdateWithBlob.FileDate.ToShortDateString

    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Shows the error (MessageBoxShow suppresses it in auto mode) and leaves only Finish available;
  ''' in auto mode the window then closes a second later.
  ''' </summary>
  Private Sub ConnectError(ByVal ErrorMessage As String)
    MessageBoxShow($"Could not connect to updates server: {ErrorMessage}", Globals.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error)
    If Me.AutoUpdate Then AutoUpdateShutdownTimer.Start()
    btnFinish.Visibility = Visibility.Visible
    btnUpdate.Visibility = Visibility.Collapsed
    btnCancel.Visibility = Visibility.Collapsed
    liUpdateDate.Visibility = Visibility.Collapsed
  End Sub

  ''' <summary>
  ''' Stamps each entry with local time to the second; entries stay in memory until WriteLog.
  ''' </summary>
  Private Sub AddLog(ByVal Message As String)
    Try
      Log.Add($"{Now:yyyy-MM-dd HH:mm:ss} {Message}")
    Catch
    End Try

  End Sub
  Private Sub btnUpdate_Click(sender As Object, e As RoutedEventArgs)
    Call DoUpdate()
  End Sub

  ''' <summary>
  ''' Disables Update so the flow cannot start twice, shows the download tab, and lets DownloadTimer
  ''' begin once that tab has painted.
  ''' </summary>
  Private Sub DoUpdate()
    btnUpdate.IsEnabled = False
    Tabs.SelectedIndex = 1
    DownloadTimer.Start()
  End Sub

  Private Sub DownloadTimer_Tick(sender As Object, e As EventArgs) Handles DownloadTimer.Tick
    DownloadTimer.Stop()
    ' In reinstall mode the zip is already on disk, so the flow goes straight to the post-download
    ' checks.
    If Me.ReInstallLastUpdate Then
      Call AfterDownload()
    Else
      Call DownloadUpdate()
    End If
  End Sub

  Private Sub DownloadUpdate()
    Try

      ' A non-empty local zip left by an earlier run is reused instead of being downloaded again.
      If Not CheckFileExists(UpdateWithBlob.LocalPath) Then

        AddLog($"Downloading {UpdateWithBlob.VersionText} to {UpdateWithBlob.LocalPath}")

        lblDownloading.Text = $"Downloading: {UpdateWithBlob.Version}"
        Progress.Value = 1.0
        Progress.Visibility = Visibility.Visible

        Dim sUrl As String = "https://updates.storage.example"
        Dim GetUrl As String = $"{sUrl}/whoson10updates/{UpdateWithBlob.Name}?{Me.SvQueryString}"
        Using webClient As New WebClient
          AddHandler webClient.DownloadProgressChanged, AddressOf DownloadProgressChanged
          AddHandler webClient.DownloadFileCompleted, AddressOf DownloadCompleted
          ' DownloadFileAsync returns at once; progress and completion are raised on the UI thread
          ' through the two handlers added above.
          webClient.DownloadFileAsync(New Uri(GetUrl), UpdateWithBlob.LocalPath)
        End Using
      Else
        Call AfterDownload()
      End If

    Catch
      SystemError("DownloadUpdate")
    End Try
  End Sub

  Private Sub DownloadCompleted(sender As Object, e As AsyncCompletedEventArgs)
    ' A failed or cancelled download has its partial file removed, so AfterDownload finds no zip
    ' and stops.
    If e.Error IsNot Nothing Or e.Cancelled Then KillFile(UpdateWithBlob.LocalPath)
    AfterDownload()
  End Sub

  Private Sub DownloadProgressChanged(sender As Object, e As Net.DownloadProgressChangedEventArgs)
    Progress.Value = e.ProgressPercentage
  End Sub

  ''' <summary>
  ''' The download and reinstall paths both arrive here. Without a non-empty zip the flow ends on
  ''' the download tab; otherwise the stop-services tab is shown and StopServiceTimer runs
  ''' StopServices once it has painted.
  ''' </summary>
  Private Sub AfterDownload()

    Progress.Visibility = Visibility.Hidden
    If Not CheckFileExists(UpdateWithBlob.LocalPath) Then
      AddLog("The update could not be downloaded")
      lblDownloading.Text = "Update could not be downloaded."
      Exit Sub
    End If

    If Not Me.ReInstallLastUpdate Then
      lblDownloading.Text = $"Downloaded: {UpdateWithBlob.Version}"
      AddLog($"Downloaded {UpdateWithBlob.Version}")
    Else
      lblDownloading.Text = $"Re Installing: {UpdateWithBlob.Version}"
      AddLog($"Re Installing {UpdateWithBlob.Version}")
    End If

    Tabs.SelectedIndex = 2
    StopServiceTimer.Start()
  End Sub

  Private Sub UnzipTimer_Tick(sender As Object, e As EventArgs) Handles UnzipTimer.Tick
    Try
      UnzipTimer.Stop()

      If Me.ZipWorker.IsBusy Then Exit Sub

      AddLog("Ready to copy new files")
      btnUpdate.IsEnabled = False
      btnCancel.IsEnabled = False
      ProgressZip.Visibility = Visibility.Visible
      ProgressZip.Value = 1.0
      ' UnzipUpdate now runs on the worker thread; the UI changes only through ProgressChanged and
      ' RunWorkerCompleted.
      ZipWorker.RunWorkerAsync()

    Catch
      SystemError("UnzipTimer")
    End Try
  End Sub

  Private Sub ZipWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles ZipWorker.DoWork
    ' This is where the actual background work is done
    UnzipUpdate()
  End Sub

  Private Sub ZipWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles ZipWorker.ProgressChanged
    ProgressZip.Value = e.ProgressPercentage
  End Sub

  Private Sub ZipWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles ZipWorker.RunWorkerCompleted
    ' This is where you do any post-work processing
    Try
      ' Runs on the UI thread after UnzipUpdate has returned, so blnUnZipFailed holds its final
      ' value. On success, the stored available build and usage timestamp are cleared and the
      ' installed version is recorded; then the zip is backed up, older libraries are removed and
      ' the updater is copied.
      If Not e.Cancelled Then
        ProgressZip.Visibility = Visibility.Hidden
        AddLog("Completed unzip")
        If Not Me.blnUnZipFailed Then
          AddLog("Update complete")
          lblUnzip.Text = "Update Installed"
          Globals.Registry("AvailableBuild", "") = ""
          Globals.Registry("UsageDataLastSent", "") = ""
          Globals.Registry("ShowReleaseNotes", "") = UpdateWithBlob.Version
          Call DeleteZip()
          Call DeleteOldDevExpress()
          Call CopyUpdateExe()
        Else
          AddLog("Update failed")
          Globals.Registry("ShowReleaseNotes", "") = ""
          lblUnzip.Text = "Update Failed"
          ' The log is shown on screen only after a failure.
          Call FillLogList()
        End If
        ' Start a final timer for a pause before moving to finished
        FinishedTimer.Start()
      Else
        lblUnzip.Text = "Update Cancelled"
      End If
    Catch ex As Exception
      SystemError("UnzipComplete")
    End Try
  End Sub

  ''' <summary>
  ''' Fires two seconds after completion, whether the update succeeded or failed: services are
  ''' restarted, the log is written and the finish tab is shown; in auto mode the window then
  ''' closes.
  ''' </summary>
  Private Sub FinishedTimer_Tick(sender As Object, e As EventArgs) Handles FinishedTimer.Tick
    Try
      FinishedTimer.Stop()
      StartServices()
      WriteLog()
      Tabs.SelectedIndex = 4
      If Me.AutoUpdate Then
        AutoUpdateShutdownTimer.Start()
      Else
        btnFinish.Visibility = Visibility.Visible
        btnUpdate.Visibility = Visibility.Collapsed
      End If
    Catch
      SystemError("Finished")
    End Try
  End Sub

  Private Sub FillLogList()
    Try
      For Each item As String In Me.Log
        ListLog.Items.Add(item)
      Next
      ListLog.Visibility = Visibility.Visible
    Catch ex As Exception
    End Try
  End Sub
  Private Sub WriteLog()
    Try
      Dim sb As New Text.StringBuilder
      For Each Line As String In Me.Log
        sb.AppendLine(Line)
      Next
      ' Writes the log to the chosen blob's log file, replacing any earlier one; write errors are
      ' ignored.
      IO.File.WriteAllText(UpdateWithBlob.LogFileName, sb.ToString)
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Outside reinstall mode, the zip is copied to its backup path, replacing an older backup, and
  ''' then deleted; the delete runs even when the copy failed. Reinstall mode keeps the zip.
  ''' </summary>
  Private Sub DeleteZip()
    Try

      If Not Me.ReInstallLastUpdate Then
        Try
          If File.Exists(UpdateWithBlob.BackupPath) Then File.Delete(UpdateWithBlob.BackupPath)
          File.Copy(UpdateWithBlob.LocalPath, UpdateWithBlob.BackupPath)
        Catch
        End Try
        File.Delete(UpdateWithBlob.LocalPath)
      End If

    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Copies the updater executable and the Chilkat DLL from the application root into its Updates
  ''' subfolder. And does not short-circuit, so the second copy is tried even when the first fails;
  ''' the result is True only when both succeed.
  ''' </summary>
  Private Function CopyUpdateExe() As Boolean
    Try
      Dim RootUpdatesPath = $"{Globals.ApplicationRoot}Updates\"
      If Not Directory.Exists(RootUpdatesPath) Then Directory.CreateDirectory(RootUpdatesPath)
      If CopyUpdateFile("WhosOnUpdate.exe") And CopyUpdateFile("ChilkatDotNet48.dll") Then Return True
      Return False
    Catch
      Return False
    End Try
  End Function

  Private Function CopyUpdateFile(FileName As String) As Boolean
    Try
      Dim UpdateFilePath As String = $"{Globals.ApplicationRoot}{FileName}"
      Dim DestinationPath As String = $"{Globals.ApplicationRoot}Updates\{FileName}"
      IO.File.Copy(UpdateFilePath, DestinationPath, True)
      Return True
    Catch
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Skipped when RollBack is set. Each matched DLL carrying an older version marker has that
  ''' marker swapped for the new one, and the DLL is deleted only if the new-version file already
  ''' exists: "X.v24.1.Core.dll" goes only when "X.v26.1.Core.dll" is present.
  ''' </summary>
  Private Sub DeleteOldDevExpress()
    ' --------------------------------------------------------------------------------
    ' Delete any DevExpress dlls older than new version
    ' --------------------------------------------------------------------------------
    Try
      If Me.RollBack Then Exit Sub
      Dim NewVersionMask As String = ".v26.1."
      Dim FileList As List(Of String) = System.IO.Directory.GetFiles(Globals.ApplicationRoot, "DevExpress*.dll").ToList
      For Each oFile As String In FileList
        If _
          oFile.Contains(".v24.1.") Or
          oFile.Contains(".v23.1.") Or
          oFile.Contains(".v23.2") Or
          oFile.Contains(".v24.2") Or
          oFile.Contains(".v25.1") Then
          Dim newFile As String = oFile.Replace(".v24.2.", NewVersionMask)
          newFile = newFile.Replace(".v24.1.", NewVersionMask)
          newFile = newFile.Replace(".v23.2.", NewVersionMask)
          newFile = newFile.Replace(".v25.1.", NewVersionMask)
          newFile = newFile.Replace(".v23.1.", NewVersionMask)
          If File.Exists(newFile) Then
            File.Delete(oFile)
          End If
        End If
      Next
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' For each .dll or .exe entry in the zip, tries an exclusive open of the file it would overwrite
  ''' under the application root, and returns the locked paths one per line. It also sets
  ''' ServerUpdateContainsChat, which UnzipUpdate reads, so it must run first. "" means nothing is
  ''' locked; "error: " text means the zip could not be read, and StopServices treats both non-empty
  ''' results alike.
  ''' </summary>
  Private Function CheckInUseFiles() As String

    Try
      Dim zip As New Chilkat.Zip
      Dim DotIndex As Integer
      Dim FileExtension As String = ""
      Dim FileList As New List(Of String)
      UnzipPath = Globals.ApplicationRoot

      Try
        zip.TempDir = UpdatesPath
        zip.OpenZip(UpdateWithBlob.LocalPath)
        Dim e As Chilkat.ZipEntry
        Dim total As Integer = (zip.NumEntries - 1)
        Dim i As Integer = 0
        ' goes until zip file completed
        While (i <= total)
          ' Only entries with EntryType 0 that are not directories are examined; "/" in zip paths
          ' becomes "\" to form the local path.
          e = zip.GetEntryByIndex(i)
          If (e.EntryType = 0) Then
            If (e.IsDirectory = False) Then
              DotIndex = e.FileName.LastIndexOf(".")
              If DotIndex > 0 Then FileExtension = e.FileName.Substring(DotIndex + 1).ToLowerInvariant
              If FileExtension = "dll" Or FileExtension = "exe" Then
                If IsFileInUse($"{UnzipPath}{e.FileName.Replace("/", "\")}") Then FileList.Add($"{UnzipPath}{e.FileName.Replace("/", "\")}")
              End If
              If e.FileName.ToLowerInvariant.StartsWith("chat/") Then Me.ServerUpdateContainsChat = True
            End If
          End If
          i += 1
        End While
        If FileList.Count > 0 Then
          Return String.Join(vbCrLf, FileList)
        Else
          Return ""
        End If
      Catch
        Return $"error: {Err.Description}"
      Finally
        ' The zip is closed on every path, including the early returns above.
        zip.CloseZip()
      End Try

    Catch
      Return $"error: {Err.Description}"
    End Try

  End Function

  ''' <summary>
  ''' Runs on the worker thread. In server mode the asset folders are cleared first when the zip
  ''' holds chat files; then every entry is extracted over the application root. A negative count
  ''' from Unzip, or any exception, sets blnUnZipFailed for the completion handler.
  ''' </summary>
  Private Sub UnzipUpdate()

    Try

      If Not Me.ClientOnly Then If Me.ServerUpdateContainsChat Then Call DeleteChatFiles()

      Me.blnUnZipFailed = False

      UnzipPath = Globals.ApplicationRoot

      AddLog($"Copying new files to {UnzipPath}")

      Dim zip As New Chilkat.Zip
      AddHandler zip.OnPercentDone, AddressOf Zip_OnPercentDone
      AddHandler zip.OnFileUnzipped, AddressOf Zip_OnFileUnzipped
      AddHandler zip.OnSkippedForUnzip, AddressOf Zip_OnSkippedForUnzip
      zip.IgnoreAccessDenied = False
      zip.TempDir = UpdatesPath
      zip.OpenZip(UpdateWithBlob.LocalPath)
      Dim unzipCount As Integer = zip.Unzip(UnzipPath)
      If unzipCount < 0 Then
        AddLog("Could not update one or more files")
        Me.blnUnZipFailed = True
        ' Only the first lines of Chilkat's error text go into the log.
        AddLog(ExtractChilkatError(zip.LastErrorText))
      Else
        AddLog("Finished copying new files")
      End If
      zip.CloseZip()

    Catch
      AddLog($"Error:Unzipping update {Err.Description}")
      Me.blnUnZipFailed = True
    End Try
  End Sub

  ''' <summary>
  ''' Raised on the worker thread during Unzip; ReportProgress passes the percentage to the UI
  ''' thread, and a pending cancellation aborts the extraction.
  ''' </summary>
  Private Sub Zip_OnPercentDone(sender As Object, args As Chilkat.PercentDoneEventArgs)
    ZipWorker.ReportProgress(args.PercentDone)
    If ZipWorker.CancellationPending Then args.Abort = True
  End Sub

  Private Sub Zip_OnFileUnzipped(sender As Object, args As FileUnzippedEventArgs)
    Try
      AddLog($"Updated {args.FileName}")
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' A missing file counts as free. An exclusive open that fails with an IOException, such as a
  ''' sharing violation, counts as in use; any other exception, such as denied access, counts as
  ''' free.
  ''' </summary>
  Private Function IsFileInUse(ByVal FileName As String) As Boolean
    Try
      If Not File.Exists(FileName) Then Return False
      Dim fi As FileStream
      Try
        fi = File.Open(FileName, FileMode.Open, FileAccess.Read, FileShare.None)
        fi.Close()
        Return False
      Catch ex1 As IOException
        Return True
      End Try
    Catch
      Return False
    End Try

  End Function

  Private Sub Zip_OnSkippedForUnzip(sender As Object, args As ToBeUnzippedEventArgs)
    Try
      AddLog($"Skipped {args.FileName}")
    Catch

    End Try
  End Sub

  Private Sub StopServiceTimer_Tick(sender As Object, e As EventArgs) Handles StopServiceTimer.Tick
    StopServiceTimer.Stop()
    Call StopServices()
  End Sub

  ''' <summary>
  ''' Launches the client only when the box is ticked and the executable exists; errors are ignored.
  ''' </summary>
  Private Sub StartClient()
    Try
      If chkStartStudio.IsChecked Then
        Dim ClientExePath As String = $"{Globals.ApplicationRoot}WhosOnClient.exe"
        If File.Exists(ClientExePath) Then System.Diagnostics.Process.Start(ClientExePath)
      End If
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Refreshes all three statuses, though only the main and gateway services have labels.
  ''' </summary>
  Private Sub GetServiceStatus()
    StatusMain = Globals.ApplicationServiceStatus
    StatusGateway = Globals.ApplicationGatewayServiceStatus
    StatusWebClientServer = Globals.ApplicationWebClientServerServiceStatus
    lblMainStatus.Text = StatusMain
    lblGatewayStatus.Text = StatusGateway
  End Sub

  Public Sub FirePropertyChanged(ByVal name As String)
    Try
      RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Asks each running service to stop, then polls for up to 30 seconds while keeping the window
  ''' painting; if any stop was requested, it waits a further 3 seconds. Only when every service is
  ''' stopped or not installed does it check for locked files and, if none are found, move to the
  ''' unzip tab. Locked files send the user back to the first tab with Update enabled again.
  ''' </summary>
  Private Sub StopServices()
    Try
      Dim OneStopped As Boolean
      Call GetServiceStatus()
      If AllStopped() = False Then
        OneStopped = True
        If StatusMain = "Running" Then If Globals.ApplicationServiceStop() Then AddLog("Main service stopped")
        If StatusGateway = "Running" Then If Globals.ApplicationGatewayServiceStop() Then AddLog("Gateway service stopped")
        If StatusWebClientServer = "Running" Then If Globals.ApplicationWebClientServerServiceStop() Then AddLog("Web Client Server service stopped")
        Call GetServiceStatus()
      End If
      Dim CheckExpiryDate As DateTime = Now.AddSeconds(30)
      If AllStopped() = False Then
        Do
          Call GetServiceStatus()
          DoEvents()
          Thread.Sleep(100)
        Loop Until AllStopped() Or Now > CheckExpiryDate
      End If
      If OneStopped Then
        CheckExpiryDate = Now.AddSeconds(3)
        Do
          Thread.Sleep(100)
        Loop Until Now > CheckExpiryDate
      End If
      If AllStopped() = False Then
        MessageBoxShow("Could not stop services.", $"{AppTitle} Update", MessageBoxButton.OK, MessageBoxImage.Warning)
      Else
        GridServices.Visibility = Visibility.Collapsed
        lblCheckInUse.Visibility = Visibility.Visible
        DoEvents()
        Dim UseCheckResult As String = CheckInUseFiles()
        If UseCheckResult.Length > 0 Then
          MessageBoxShow($"One or more {AppTitle} files are in use. Please ensure all {AppTitle} services are stopped and the Client is closed.{vbCrLf}{vbCrLf}{UseCheckResult}", $"{AppTitle} Update", MessageBoxButton.OK, MessageBoxImage.Warning)
          If Me.AutoUpdate Then AutoUpdateShutdownTimer.Start()
          Tabs.SelectedIndex = 0
          btnUpdate.IsEnabled = True
          Exit Sub
        End If
        Tabs.SelectedIndex = 3
        UnzipTimer.Start()
      End If
    Catch
      SystemError("StopServices")
    End Try
  End Sub

  ''' <summary>
  ''' Every message is logged; in auto mode no dialog is shown, so an unattended run never waits on
  ''' a modal box.
  ''' </summary>
  Private Sub MessageBoxShow(ByVal Message As String, ByVal Title As String, ByVal Button As MessageBoxButton, ByVal Image As MessageBoxImage)
    ' Log all messages
    AddLog(Message)

    ' If in Autoupdate Mode Don't Show Message
    If Me.AutoUpdate Then Exit Sub
    MessageBox.Show(Message, $"{AppTitle} Update", Button, Image)
  End Sub
  ''' <summary>
  ''' Deletes the cached news feed first, even when nothing is restarted. Only services that were
  ''' running at start-up are started, each flag being cleared first. If the main service fails to
  ''' start, the method returns False and the gateway and web client services are not started; those
  ''' two are logged only when they do start.
  ''' </summary>
  Private Function StartServices() As Boolean
    Try

      Call DeleteNews()

      If Not WasRunningMain And Not WasRunningGateway And Not WasRunningWebClientService Then Return True

      lblUnzip.Text = "Restarting Services"

      If WasRunningMain Then
        Me.WasRunningMain = False
        AddLog("Restarting main service")
        If Globals.ApplicationServiceStart() Then
          AddLog("Restarted main service")
        Else
          AddLog("Failed to start main service")
          Return False
        End If
      End If

      If WasRunningGateway Then
        Me.WasRunningGateway = False
        If Globals.ApplicationGatewayServiceStart() Then
          AddLog("Restarting gateway service")
        End If
      End If

      If WasRunningWebClientService Then
        Me.WasRunningWebClientService = False
        If Globals.ApplicationWebClientServerServiceStart() Then
          AddLog("Restarting web client server service")
        End If
      End If

      Return True

    Catch
      SystemError("StartServices")
      Return False
    End Try
  End Function

  Private Sub DeleteNews()
    Try
      KillFile($"{Globals.DataPath}newsfeed.json")
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' True when each of the three statuses is "Stopped" or "Not Installed", and the first True is
  ''' logged once. An exception counts as all stopped.
  ''' </summary>
  Private Function AllStopped() As Boolean
    Try
      If (StatusMain = "Not Installed" Or StatusMain = "Stopped") And (StatusGateway = "Not Installed" Or StatusGateway = "Stopped") And (StatusWebClientServer = "Not Installed" Or StatusWebClientServer = "Stopped") Then
        If Not blnAllStoppedLogged Then
          Me.blnAllStoppedLogged = True
          AddLog("All services are stopped")
        End If
        Return True
      End If
      Return False
    Catch
      Return True
    End Try
  End Function

  ''' <summary>
  ''' Pushes a nested dispatcher frame and queues ExitFrame at Render priority, so pending work at
  ''' that priority or higher, including repaints, runs before the call returns.
  ''' </summary>
  Public Sub DoEvents()
    Try
      Dim frame As New DispatcherFrame()
      Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Render, New DispatcherOperationCallback(AddressOf ExitFrame), frame)
      Dispatcher.PushFrame(frame)
    Catch
    End Try
  End Sub
  ''' <summary>
  ''' Setting Continue to False ends the frame, which lets PushFrame in DoEvents return.
  ''' </summary>
  Public Function ExitFrame(ByVal f As Object) As Object
    Try
      CType(f, DispatcherFrame).Continue = False
      Return Nothing
    Catch
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Reads Err.Description, so it must be called from inside a Catch block while the error is still
  ''' current; in auto mode it only logs.
  ''' </summary>
  Private Sub SystemError(ByVal FromProc As String)
    Dim ErrorMessage As String = $"{Err.Description} From {FromProc}"
    AddLog(ErrorMessage)
    If Me.AutoUpdate Then Exit Sub
    MessageBox.Show($"Error: {ErrorMessage}", Globals.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error)
  End Sub

  Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
    CloseWindow()
  End Sub

  ''' <summary>
  ''' Finish closes without asking and may start the client, whereas Cancel and the window's close
  ''' button ask for confirmation first.
  ''' </summary>
  Private Sub btnFinish_Click(sender As Object, e As RoutedEventArgs)
    Call StartClient()
    Close()
  End Sub

  Private Sub btnWindowClose_Click(sender As Object, e As RoutedEventArgs)
    CloseWindow()
  End Sub

  Private Sub CloseWindow()
    If MessageBox.Show("Are you sure you want to cancel?", $"{AppTitle} Update Check", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Exit Sub
    Close()
  End Sub

  ''' <summary>
  ''' Started only in auto mode; it closes the window a second after the flow ends, without asking
  ''' for confirmation.
  ''' </summary>
  Private Sub AutoUpdateShutdownTimer_Tick(sender As Object, e As EventArgs) Handles AutoUpdateShutdownTimer.Tick
    AutoUpdateShutdownTimer.Stop()
    Close()
  End Sub

  Private Sub btnReleaseNotes_Click(sender As Object, e As RoutedEventArgs)
    Try
      System.Diagnostics.Process.Start("https://support.vendor.example/WhosOn10/ServerReleaseNotes/")
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Removes the top-level files of the chat and web client asset folders, leaving their
  ''' subfolders; each successful delete is logged, and a missing folder is skipped.
  ''' </summary>
  Private Sub DeleteChatFiles()
    Try
      Dim ChatAssetsFolder As String = $"{Globals.ApplicationRoot}chat\wwwroot\assets\"
      Dim WebClientAssetsFolder As String = $"{Globals.ApplicationRoot}WebClient\wwwroot\assets\"
      If Directory.Exists(ChatAssetsFolder) Then
        Dim ChatAssetFiles As List(Of String) = GetDirectoryToList($"{ChatAssetsFolder}*.*", False)
        For Each sFile As String In ChatAssetFiles
          If KillFile(sFile) Then AddLog($"Deleted {sFile}")
        Next
      End If
      If Directory.Exists(WebClientAssetsFolder) Then
        Dim WebClientAssetFiles As List(Of String) = GetDirectoryToList($"{WebClientAssetsFolder}*.*", False)
        For Each sFile As String In WebClientAssetFiles
          If KillFile(sFile) Then AddLog($"Deleted {sFile}")
        Next
      End If
    Catch
      SystemError("DeleteChatFiles")
    End Try
  End Sub

End Class
