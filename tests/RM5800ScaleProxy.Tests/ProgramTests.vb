''' <summary>
''' Program as it joins its parts, with a tray icon and watcher of its own in Program's fields.
''' </summary>
<Collection(WindowsFormsThread.COLLECTION)>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' Kept here as well as in Program's field, because Dispose clears that field before disposing
    ''' the icon, and MenuText reads the icon's own menu.
    ''' </summary>
    Private m_tiTrayIcon As TrayIcon

    ''' <summary>
    ''' Called first in each test, on the Windows Forms thread, whose context the devices post their
    ''' events to, as in Main.
    ''' </summary>
    Private Sub StartParts()
        ' Both ports exist before the parts start, so that ChoosePortInSettings can move the
        ' emulator from ttyS10 to ttyS11.
        MakeSerialPort("/dev/ttyS10")
        MakeSerialPort("/dev/ttyS11")
        Settings = New SettingsContainer With {.OutputComPort = "/dev/ttyS10"}
        m_tiTrayIcon = New TrayIcon()
        ' SetProgramMember looks only for properties, which is how VB compiles a WithEvents field;
        ' assigning through that setter is what hooks Program's Handles methods to the new tray
        ' icon and watcher.
        SetProgramMember("ms_tiTrayIcon", m_tiTrayIcon)
        SetProgramMember("ms_awAppWatcher", New ApplicationWatcher("PlantControlSystemPOS"))
    End Sub

    ''' <summary>
    ''' xunit calls Dispose after each test on a thread of its own, so the cleanup is sent to the
    ''' Windows Forms thread. Deactivate comes first to close the devices. The watcher is disposed
    ''' so its timer stops ticking into Program. Both fields are then cleared, so the next test's
    ''' StartParts starts from nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        WindowsFormsThread.Run(
            Sub()
                CallMember(GetType(Program), "Deactivate")
                DirectCast(GetMember(GetType(Program), "ms_awAppWatcher"), IDisposable).Dispose()
                SetProgramMember("ms_awAppWatcher", Nothing)
                SetProgramMember("ms_tiTrayIcon", Nothing)
                m_tiTrayIcon.Dispose()
            End Sub)
    End Sub

    ''' <summary>
    ''' Read anew on each call, so it is Nothing whenever Program holds no emulator;
    ''' ProgramMainTests uses it as well.
    ''' </summary>
    Friend Shared ReadOnly Property Emulator As ScaleEmulator
        Get
            Return GetMember(GetType(Program), "ms_seScaleEmulator")
        End Get
    End Property

    ''' <summary>
    ''' Text of the tray menu's enable/disable item, which the tests expect to name what the next
    ''' click will do.
    ''' </summary>
    Private ReadOnly Property MenuText As String
        Get
            Return GetMember(m_tiTrayIcon, "m_mnuEnableDisable").Text
        End Get
    End Property

    <Fact>
    Public Sub EnableThenDisableSavesTheStateAndOpensThenClosesTheDevices()
        WindowsFormsThread.Run(
            Sub()
                StartParts()
                ' The handler is called directly with no sender. After this first click the
                ' enabled state must be in the settings file, the menu must offer Disable and both
                ' devices must be there. WaitFor pumps messages while polling, so whatever the
                ' devices post to this thread can run.
                CallMember(GetType(Program), "ms_tiTrayIcon_EnableDisableClicked", Nothing, EventArgs.Empty)

                Assert.True(SettingsContainer.LoadSettings().Enabled)
                Assert.Equal("Disable", MenuText)
                Assert.NotNull(GetMember(GetType(Program), "ms_sbScale"))
                Assert.True(WaitFor(Function() Emulator IsNot Nothing AndAlso Emulator.Active))
                ' Kept because Emulator is Nothing after the second click, and the test still
                ' checks that this instance itself was made inactive.
                Dim seOpened As ScaleEmulator = Emulator

                CallMember(GetType(Program), "ms_tiTrayIcon_EnableDisableClicked", Nothing, EventArgs.Empty)

                Assert.False(SettingsContainer.LoadSettings().Enabled)
                Assert.Equal("Enable", MenuText)
                Assert.Null(GetMember(GetType(Program), "ms_sbScale"))
                Assert.Null(Emulator)
                Assert.False(seOpened.Active)
            End Sub)
    End Sub

    Private Shared Sub ChoosePortInSettings(strPort As String)
        ' The settings form must be shown without blocking, since the lines after this call find
        ' it in ms_frmSettings and fill it in.
        CallMember(GetType(Program), "ms_tiTrayIcon_SettingsClicked", Nothing, EventArgs.Empty)
        Dim frmForm As Form = GetMember(GetType(Program), "ms_frmSettings")
        DirectCast(frmForm.Controls("cmbOutputComPort"), ComboBox).SelectedItem = strPort
        DirectCast(frmForm.Controls("butOk"), Button).PerformClick()
        ' Program is expected to clear ms_frmSettings once the form closes; WaitFor pumps messages
        ' while it waits for that.
        Assert.True(WaitFor(Function() GetMember(GetType(Program), "ms_frmSettings") Is Nothing))
    End Sub

    <Fact>
    Public Sub SettingsOkReopensTheEmulatorOnTheNewPort()
        WindowsFormsThread.Run(
            Sub()
                StartParts()
                Settings.Enabled = True
                ' With Settings.Enabled true, Activate opens the devices on ttyS10 before the port
                ' is changed.
                CallMember(GetType(Program), "Activate")
                Dim seOld As ScaleEmulator = Emulator

                ChoosePortInSettings("/dev/ttyS11")

                ' The emulator on the old port must be inactive, and a new one must be writing to
                ' ttyS11.
                Assert.False(seOld.Active)
                Assert.Equal("/dev/ttyS11", Emulator.OutputPort)
                Assert.True(WaitFor(Function() Emulator.Active))
            End Sub)
    End Sub

    <Fact>
    Public Sub SettingsOkWhileDisabledLeavesTheDevicesClosed()
        WindowsFormsThread.Run(
            Sub()
                StartParts()

                ' StartParts leaves Settings.Enabled unset, so pressing OK on a new port must not
                ' open the emulator.
                ChoosePortInSettings("/dev/ttyS11")

                Assert.Null(Emulator)
            End Sub)
    End Sub

    ''' <summary>
    ''' A scale that always reports itself active and has nothing to release, so a test can have one
    ''' device active while the emulator is missing.
    ''' </summary>
    Private Class ActiveScale
        Inherits ScaleBase

        Public Overrides ReadOnly Property Active As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub OnWatchdog()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
        End Sub
    End Class

    <Fact>
    Public Sub TheIconIsInactiveWhileADeviceIsMissing()
        WindowsFormsThread.Run(
            Sub()
                StartParts()
                ' Set active first, so that the assertion after Deactivate shows Deactivate
                ' cleared it.
                m_tiTrayIcon.Active = True

                CallMember(GetType(Program), "Deactivate")

                Assert.False(m_tiTrayIcon.Active)

                ' After Deactivate the emulator is Nothing, so an active scale alone must still
                ' leave the icon inactive when the devices' change handler runs.
                SetProgramMember("ms_sbScale", New ActiveScale())
                CallMember(GetType(Program), "Devices_ActiveChanged", Nothing, EventArgs.Empty)

                Assert.False(m_tiTrayIcon.Active)
            End Sub)
    End Sub

    <Fact>
    Public Sub DevicesAreReleasedWhileThePointOfSaleProgramRuns()
        WindowsFormsThread.Run(
            Sub()
                StartParts()
                Settings.Enabled = True
                ' The devices are opened first. The watcher made in StartParts then sees the
                ' started process on a later tick, about a second away at most, and Program is
                ' expected to let both devices go.
                CallMember(GetType(Program), "Activate")

                Using pPointOfSale As Process = ApplicationWatcherTests.StartPointOfSale()
                    Assert.True(WaitFor(Function() Emulator Is Nothing))
                    Assert.Null(GetMember(GetType(Program), "ms_sbScale"))

                    ' A line on its input ends the process, after which the emulator must come
                    ' back open.
                    pPointOfSale.StandardInput.WriteLine()
                    Assert.True(WaitFor(Function() Emulator IsNot Nothing AndAlso Emulator.Active))
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub DevicesStayClosedWhenThePointOfSaleProgramStopsWhileDisabled()
        WindowsFormsThread.Run(
            Sub()
                StartParts()
                ' Settings.Enabled stays unset here, so the devices must stay closed when the
                ' watcher sees the process stop. The wait is on the watcher's own flag because
                ' Emulator stays Nothing throughout.
                Dim awWatcher As ApplicationWatcher = GetMember(GetType(Program), "ms_awAppWatcher")

                Using pPointOfSale As Process = ApplicationWatcherTests.StartPointOfSale()
                    Assert.True(WaitFor(Function() awWatcher.ApplicationRunning))

                    pPointOfSale.StandardInput.WriteLine()
                    Assert.True(WaitFor(Function() Not awWatcher.ApplicationRunning))
                End Using

                Assert.Null(Emulator)
            End Sub)
    End Sub

End Class

<Collection(WindowsFormsThread.COLLECTION)>
Public Class ProgramMainTests

    ''' <summary>
    ''' Runs Program.Main until fnReady holds (10 s at most), then clicks Exit. Returns the titles of the
    ''' dialogs that were shown meanwhile, each of which it closes.
    ''' </summary>
    Private Shared Function RunMain(fnReady As Func(Of Boolean)) As String
        Dim strDialogs As String = ""
        Dim swWatch As Stopwatch = Stopwatch.StartNew()
        Dim blnExitClicked As Boolean
        ' The timer is made on this thread before Main runs, so Main's message loop handles its
        ' ticks; they are the only way the test acts while Main blocks.
        Using tTimer As New Timer With {.Interval = 100, .Enabled = True}
            AddHandler tTimer.Tick,
                Sub()
                    ' OpenForms is copied first because closing a form removes it from that
                    ' collection. Each form's title is recorded and the form is closed, so no
                    ' dialog can hold Main up and any error dialog shows in the result.
                    For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToArray()
                        strDialogs &= frmOpen.Text
                        frmOpen.Close()
                    Next
                    ' blnExitClicked lets Exit be clicked only once. After 10000 ms it is clicked
                    ' even when fnReady never holds, so Main returns and the assertions fail
                    ' instead of the test hanging.
                    If Not blnExitClicked AndAlso (fnReady() OrElse swWatch.ElapsedMilliseconds > 10000) Then
                        blnExitClicked = True
                        CallMember(GetType(Program), "ms_tiTrayIcon_ExitClicked", Nothing, EventArgs.Empty)
                    End If
                End Sub
            Program.Main()
        End Using
        Return strDialogs
    End Function

    <Fact>
    Public Sub MainShowsTheTrayOpensTheSavedPortAndExitClosesItWithoutAnErrorDialog()
        WindowsFormsThread.Run(
            Sub()
                MakeSerialPort("/dev/ttyS10")
                ' Saved to disk, so Main starts enabled on ttyS10 in the SingleLine format.
                Call New SettingsContainer With {.OutputComPort = "/dev/ttyS10", .OutputFormat = OutputFormat.SingleLine, .Enabled = True}.SaveSettings()
                Dim seEmulator As ScaleEmulator = Nothing
                Dim strMenu As String = Nothing, blnIconVisible, blnNoPointOfSale As Boolean, intWatchdogInterval As Integer

                Dim strDialogs As String = RunMain(
                    Function()
                        ' The values are read inside fnReady, while Main still runs, because after
                        ' Exit the tray icon field is Nothing.
                        Dim niIcon As NotifyIcon = GetMember(GetMember(GetType(Program), "ms_tiTrayIcon"), "m_niTrayIcon")
                        blnIconVisible = niIcon.Visible
                        blnNoPointOfSale = GetMember(GetType(Program), "ms_tiTrayIcon").ApplicationStopped
                        ' Items with no text, such as separators, leave empty slots between the
                        ' bars, hence the || in the expected menu.
                        strMenu = String.Join("|", niIcon.ContextMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(tsiItem) tsiItem.Text))
                        Dim tWatchdog As Timer = GetMember(GetType(Program), "ms_tWatchdog")
                        ' The value is 0 when the timer is off, so one assertion checks both that
                        ' the watchdog runs and how often.
                        intWatchdogInterval = If(tWatchdog.Enabled, tWatchdog.Interval, 0)
                        seEmulator = ProgramTests.Emulator
                        Return seEmulator IsNot Nothing AndAlso seEmulator.Active
                    End Function)

                Assert.True(blnIconVisible)
                Assert.True(blnNoPointOfSale)
                Assert.Equal("&Settings...||Disable||E&xit", strMenu)
                Assert.Equal(5000, intWatchdogInterval)
                Assert.Equal(OutputFormat.SingleLine, seEmulator.OutputFormat)
                Assert.Equal("", strDialogs)
                ' After Exit, the emulator that was active must be closed and the tray icon field
                ' cleared.
                Assert.False(seEmulator.Active)
                Assert.Null(GetMember(GetType(Program), "ms_tiTrayIcon"))
            End Sub)
    End Sub

End Class
