Public NotInheritable Class Program

    Private Shared WithEvents ms_awAppWatcher As ApplicationWatcher

    Private Shared WithEvents ms_tiTrayIcon As TrayIcon
    Private Shared WithEvents ms_frmSettings As frmSettings
    Private Shared WithEvents ms_sbScale As ScaleBase
    Private Shared WithEvents ms_seScaleEmulator As ScaleEmulator
    Private Shared WithEvents ms_tWatchdog As Timer

    Private Sub New()

        ' Private constructor stops this class from being created.

    End Sub

    <STAThread()> _
    Public Shared Sub Main()

        Try

            ' Enable Windows visual styles.
            Application.SetCompatibleTextRenderingDefault(False)
            ' SetCompatibleTextRenderingDefault above must run before any window is created, so
            ' these calls stay first.
            Application.EnableVisualStyles()

            ' Load settings.
            Settings = SettingsContainer.LoadSettings()

            ' Initialise tray icon.
            ms_tiTrayIcon = New TrayIcon()
            ms_tiTrayIcon.Enabled = Settings.Enabled

            ' Initialise application watcher.
            ms_awAppWatcher = New ApplicationWatcher("PlantControlSystemPOS")
            ms_tiTrayIcon.ApplicationStopped = Not ms_awAppWatcher.ApplicationRunning
            If (Settings.Enabled) Then

                ' Activate the proxy.
                Activate()

            Else

                ' Activate is not called when disabled, so the icon state is set here instead.
                ms_tiTrayIcon.Active = False

            End If

            ' Set up watchdog.
            ms_tWatchdog = New Timer() With {.Interval = 5000, .Enabled = True}

            ' Run application.
            Application.Run()

            ' Stop watchdog.
            ms_tWatchdog.Enabled = False

            ' Deactivate the proxy.
            Deactivate()

        Catch ex As Exception

            ' Any exception from startup or the message loop ends here, and the application then
            ' exits through the Finally block.
            MessageBox.Show( _
                String.Format("Fatal error in scale proxy application.{0}{1}{2}: {3}", vbNewLine, vbNewLine, ex.GetType().Name, ex.Message), _
                "Fatal Error", _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error _
            )

        Finally

            ' Dispose of application watcher.
            If Not ms_awAppWatcher Is Nothing Then

                ' The watcher is disposed before the tray icon, whose properties its event
                ' handlers set.
                ms_awAppWatcher.Dispose()
                ms_awAppWatcher = Nothing

            End If

            ' Dispose of watchdog.
            If Not ms_tWatchdog Is Nothing Then

                ms_tWatchdog.Dispose()
                ms_tWatchdog = Nothing

            End If

            ' Dispose of tray icon.
            If Not ms_tiTrayIcon Is Nothing Then

                ms_tiTrayIcon.Dispose()
                ms_tiTrayIcon = Nothing

            End If

        End Try

    End Sub

    Private Shared Sub ms_tiTrayIcon_SettingsClicked(sender As Object, e As EventArgs) Handles ms_tiTrayIcon.SettingsClicked

        ' Only one settings form at a time; a second click while it is open does nothing.
        If ms_frmSettings Is Nothing Then

            ms_frmSettings = New frmSettings()
            ' Shown modeless so the tray and devices keep running; the result is handled in the
            ' Closed event.
            ms_frmSettings.Show()

        End If

    End Sub

    ''' <summary>
    ''' The new state is saved before being applied, so it survives a crash during Activate.
    ''' </summary>
    Private Shared Sub ms_tiTrayIcon_EnableDisableClicked(sender As Object, e As EventArgs) Handles ms_tiTrayIcon.EnableDisableClicked

        ' Toggle settings state.
        Settings.Enabled = Not Settings.Enabled

        ' Save settings.
        Settings.SaveSettings()

        ' Update tray icon.
        ms_tiTrayIcon.Enabled = Settings.Enabled

        If (Settings.Enabled) Then

            ' Activate the proxy.
            Activate()

        Else

            ' Deactivate the proxy.
            Deactivate()

        End If

    End Sub

    Private Shared Sub ms_tiTrayIcon_ExitClicked(sender As Object, e As EventArgs) Handles ms_tiTrayIcon.ExitClicked

        ' This ends Application.Run in Main, which then stops the watchdog and deactivates the
        ' devices.
        Application.Exit()

    End Sub

    Private Shared Sub ms_frmSettings_Closed(sender As Object, e As EventArgs) Handles ms_frmSettings.Closed

        ' Only OK reopens the devices, so a new port or format takes effect without a restart.
        If ms_frmSettings.DialogResult = DialogResult.OK Then

            ' Re-activate scale proxy with updated settings, if it is enabled.
            Deactivate()
            If (Settings.Enabled) Then Activate()

        End If

        ' Dispose of the settings form.
        ms_frmSettings.Dispose()
        ' Clearing the field lets the next Settings click create a fresh form.
        ms_frmSettings = Nothing

    End Sub

    Private Shared Sub ms_sbScale_WeightObtained(sender As Object, e As ScaleEventArgs) Handles ms_sbScale.WeightObtained

        ' Weights that arrive while no emulator is open are dropped.
        ms_seScaleEmulator?.UpdateWeight(e.WeightKg, e.Status)

    End Sub

    Private Shared Sub ms_tWatchdog_Tick(sender As Object, e As EventArgs) Handles ms_tWatchdog.Tick

        ' ===== WATCHDOG ENTRY POINT ===== (executes in UI thread)

        ' If the input or output devices have become unavailable or broken, they should attempt to
        ' recover.

        If Not ms_sbScale Is Nothing Then

            ms_sbScale.OnWatchdog()

        End If

        If Not ms_seScaleEmulator Is Nothing Then

            ms_seScaleEmulator.OnWatchdog()

        End If

    End Sub

    ''' <summary>
    ''' The icon shows active only when both the scale and the emulator report active.
    ''' </summary>
    Private Shared Sub Devices_ActiveChanged(sender As Object, e As EventArgs) Handles ms_seScaleEmulator.ActiveChanged, ms_sbScale.ActiveChanged

        ' Set state of tray icon.
        ms_tiTrayIcon.Active = If(ms_sbScale?.Active, False) AndAlso If(ms_seScaleEmulator?.Active, False)

    End Sub

    ''' <summary>
    ''' The devices are released while the point-of-sale program runs.
    ''' </summary>
    Private Shared Sub ms_awAppWatcher_ApplicationStarted(sender As Object, e As EventArgs) Handles ms_awAppWatcher.ApplicationStarted

        ' Update tray icon to say that the application is running.
        ms_tiTrayIcon.ApplicationStopped = False

        ' Deactivate the proxy.
        Deactivate()

    End Sub

    Private Shared Sub ms_awAppWatcher_ApplicationStopped(sender As Object, e As EventArgs) Handles ms_awAppWatcher.ApplicationStopped

        ' Update tray icon to say that the application is not running.
        ms_tiTrayIcon.ApplicationStopped = True

        ' Activate the proxy, if it is enabled.
        If (Settings.Enabled) Then Activate()

    End Sub

    ''' <summary>
    ''' Opens the scale and the emulator, but only while the watched application is not running.
    ''' Devices already open are kept, so repeated calls do not reopen them.
    ''' </summary>
    Private Shared Sub Activate()

        If Not ms_awAppWatcher.ApplicationRunning Then

            ' Set up objects for scale and emulator.
            ' Only open them while the watched application is not running.

            If (ms_sbScale Is Nothing) Then
                Try
                    ms_sbScale = New ScaleWedderburnRM5800Overlay()
                Catch
                    ' Couldn't connect to scale.
                    Deactivate()
                End Try
            End If

            ' Attempt to open serial devices for emulator.
            If ms_seScaleEmulator Is Nothing AndAlso Not String.IsNullOrEmpty(Settings.OutputComPort) Then
                Try
                    ' If this open fails, Deactivate disposes the scale opened above as well.
                    ms_seScaleEmulator = New ScaleEmulator(Settings.OutputComPort, Settings.OutputFormat)
                Catch
                    ' Couldn't connect to emulator.
                    Deactivate()
                End Try
            End If

        End If

        ' Set state of tray icon.
        ms_tiTrayIcon.Active = If(ms_sbScale?.Active, False) AndAlso If(ms_seScaleEmulator?.Active, False)

    End Sub

    ''' <summary>
    ''' Disposes the emulator first, then the scale. Fields already Nothing are skipped, so the icon
    ''' always ends inactive.
    ''' </summary>
    Private Shared Sub Deactivate()

        ' Destroy objects for scale and emulator.

        If Not ms_seScaleEmulator Is Nothing Then

            ms_seScaleEmulator.Dispose()
            ms_seScaleEmulator = Nothing

        End If

        If Not ms_sbScale Is Nothing Then

            ms_sbScale.Dispose()
            ms_sbScale = Nothing

        End If

        ' Set state of tray icon.
        ms_tiTrayIcon.Active = If(ms_sbScale?.Active, False) AndAlso If(ms_seScaleEmulator?.Active, False)

    End Sub

End Class
