' Emulates a scale by writing its weight to a serial port as text in one of two formats on a fixed
' period. A thread-pool timer sets an AutoResetEvent each tick. A background output thread waits
' on that event or an exit event, copies the weight and status under the lock, formats them and
' writes the bytes to the port. Activate opens the port and starts the thread, Deactivate stops
' both, and OnWatchdog lets the owner call Activate again after a failure.
Imports System.Text
Imports System.IO.Ports
Imports System.Threading

Public Class ScaleEmulator
    Implements IDisposable

#Region "Fields"

    ''' <summary>
    ''' Timer period in milliseconds, used both as the first delay and as the interval between
    ''' ticks.
    ''' </summary>
    Private Const OUTPUT_INTERVAL As Integer = 200

    ''' <summary>
    ''' Latest values from UpdateWeight; written and read only under m_objSyncRoot because the
    ''' output thread reads them.
    ''' </summary>
    Private m_decWeight As Decimal
    Private m_ssScaleStatus As ScaleStatus
    Private m_tTimer As System.Threading.Timer
    Private m_blnDisposed As Boolean

#End Region

#Region "Events"

    Public Event ActiveChanged As EventHandler

#End Region

#Region "Private fields"

    ''' <summary>
    ''' Guards the weight, the status and m_blnActive.
    ''' </summary>
    Private m_objSyncRoot As New Object
    Private m_areTimerExpired As AutoResetEvent
    ''' <summary>
    ''' Set by Deactivate to make the output thread leave its loop; it stays set until Activate
    ''' resets it.
    ''' </summary>
    Private m_mreThreadExit As ManualResetEvent
    ''' <summary>
    ''' Set by the output thread as it finishes, so Deactivate on another thread can wait for it.
    ''' </summary>
    Private m_mreThreadExited As ManualResetEvent

    Private m_spPort As SerialPort
    Private m_tOutputThread As Thread
    Private m_scSyncContext As System.Threading.SynchronizationContext

    Private m_blnActive As Boolean

#End Region

#Region "Properties"

    Public ReadOnly Property OutputPort As String
    Public ReadOnly Property OutputFormat As OutputFormat

    Public ReadOnly Property Active As Boolean
        Get
            SyncLock m_objSyncRoot
                Return m_blnActive
            End SyncLock
        End Get
    End Property

#End Region

#Region "Methods"


    Public Sub New(strOutputPort As String, ofOutputFormat As OutputFormat)
        Me.OutputPort = strOutputPort
        Me.OutputFormat = ofOutputFormat
        ' Captured so that ActiveChanged handlers run on the creating thread's context, for
        ' example a UI thread; it is Nothing when the creating thread has none.
        m_scSyncContext = SynchronizationContext.Current

        m_areTimerExpired = New AutoResetEvent(False)
        m_mreThreadExit = New ManualResetEvent(False)
        m_mreThreadExited = New ManualResetEvent(False)
        m_tTimer = New Threading.Timer(AddressOf OutputTimer, Nothing, OUTPUT_INTERVAL, OUTPUT_INTERVAL)
        ' Activate catches its own exceptions, so construction succeeds even if the port cannot be
        ' opened; Active then stays False.
        Me.Activate()
    End Sub

    Public Sub UpdateWeight(decWeight As Decimal, ssScaleStatus As ScaleStatus)
        SyncLock m_objSyncRoot
            Me.m_decWeight = decWeight
            Me.m_ssScaleStatus = ssScaleStatus
        End SyncLock
    End Sub

    Public Sub OnWatchdog()
        Me.Activate()
    End Sub

    Private Sub Activate()
        Try
            ' A closed port or an ended thread means the last run failed, so everything is torn
            ' down before rebuilding. When both are still running, nothing new is created.
            If (Me.m_spPort IsNot Nothing AndAlso Not Me.m_spPort.IsOpen) OrElse
                (Me.m_tOutputThread IsNot Nothing AndAlso Not Me.m_tOutputThread.IsAlive) Then
                Deactivate()
            End If

            ' Clears the exit signal left set by the last Deactivate, so a new thread does not
            ' leave its loop at once.
            Me.m_mreThreadExit.Reset()
            Me.m_mreThreadExited.Reset()

            If Me.m_spPort Is Nothing Then
                Me.m_spPort = New SerialPort(Me.OutputPort)
                Me.m_spPort.Open()
            End If

            If Me.m_tOutputThread Is Nothing Then
                Me.m_tOutputThread = New Thread(AddressOf OutputThread) With {
                    .Name = "Output thread",
                    .IsBackground = True
                }
                Me.m_tOutputThread.Start()
            End If
        Catch
            ' Any failure leaves the port closed, the thread reference cleared and Active False; a
            ' later OnWatchdog call retries.
            Deactivate()
        End Try
    End Sub

    Private Sub Deactivate()
        Me.m_mreThreadExit.Set()

        ' Waits up to 100 ms for the thread to report exit, and aborts it if it does not. The output
        ' thread, which calls this as it ends, does not wait for itself.
        If Thread.CurrentThread IsNot Me.m_tOutputThread AndAlso Not Me.m_mreThreadExited.WaitOne(100) Then
            Me.m_tOutputThread?.Abort()
        End If
        Me.m_tOutputThread = Nothing

        Me.m_spPort?.Close()
        Me.m_spPort?.Dispose()
        Me.m_spPort = Nothing

        Me.SetActive(False)
    End Sub

    Private Sub OutputTimer(state As Object)
        ' The null check covers ticks that still arrive after Dispose has cleared the event.
        Me.m_areTimerExpired?.Set()
    End Sub

    Private Sub OutputThread()
        Try
            While True
                ' Runs on every pass, but SetActive raises ActiveChanged only when the value
                ' actually changes.
                Me.SetActive(True)
                ' Index 0 is a timer tick and 1 is the exit signal. The AutoResetEvent clears
                ' itself on waking, so each tick gives at most one write.
                Select Case WaitHandle.WaitAny({Me.m_areTimerExpired, Me.m_mreThreadExit})
                    Case 0
                        Dim decWeight As Decimal
                        Dim ssScaleStatus As ScaleStatus
                        ' Values are copied out so the lock is not held during the serial write.
                        SyncLock Me.m_objSyncRoot
                            decWeight = Me.m_decWeight
                            ssScaleStatus = Me.m_ssScaleStatus
                        End SyncLock
                        ' Tare is always 0 and stability always True here.
                        Dim abytOutputData() As Byte = GetScaleDataBytes(decWeight, 0, True, ssScaleStatus, Me.OutputFormat)
                        Me.m_spPort.Write(abytOutputData, 0, abytOutputData.Length)
                    Case 1
                        Exit While
                End Select
            End While
        Catch
        Finally
            ' Reached on the exit signal or any exception, such as a failed write. Deactivate
            ' skips waiting because it runs on this thread, and the event set next releases a
            ' Deactivate waiting on another thread.
            Me.Deactivate()
            Me.m_mreThreadExited?.Set()
        End Try
    End Sub

    Private Sub SetActive(blnActive As Boolean)
        Dim blnPostEvent As Boolean
        SyncLock Me.m_objSyncRoot
            If Me.m_blnActive <> blnActive Then
                Me.m_blnActive = blnActive
                blnPostEvent = True
            End If
        End SyncLock

        ' The event is raised outside the lock, so handlers never run while it is held.
        If blnPostEvent Then
            Me.OnActiveChanged()
        End If
    End Sub

    Private Sub OnActiveChanged()
        If Me.m_scSyncContext IsNot Nothing Then
            ' Post queues the handler without waiting, so the output thread does not block on the
            ' UI.
            Me.m_scSyncContext.Post(Sub(state)
                                        RaiseEvent ActiveChanged(Me, EventArgs.Empty)
                                    End Sub, Nothing)
        Else
            RaiseEvent ActiveChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Private Function GetScaleDataBytes(decWeight As Decimal, decTare As Decimal, blnIsStable As Boolean, ssScaleStatus As ScaleStatus, ofOutputFormat As OutputFormat) As Byte()
        Dim strResult As String
        Dim bytStatus1, bytStatus2 As Byte
        Dim astrLines(2) As String
        'This code is very crude to get something to work, it should be much more efficient
        Select Case ofOutputFormat
            Case OutputFormat.Standard
                bytStatus1 = &H40
                If decTare <> 0 Then bytStatus1 = bytStatus1 Or &H2 'Tare subtracted from weight

                bytStatus2 = &H40
                If decWeight < 0 OrElse ssScaleStatus = ScaleStatus.Underflow Then bytStatus2 = bytStatus2 Or &H4 'negative
                If blnIsStable Then bytStatus2 = bytStatus2 Or &H2 'stable
                If decWeight + decTare = 0 Then bytStatus2 = bytStatus2 Or &H1 'zero

                ' Overflow and underflow replace status2 outright, dropping the bits set above.
                If ssScaleStatus = ScaleStatus.Overflow Then
                    bytStatus2 = &H68
                End If

                If ssScaleStatus = ScaleStatus.Underflow Then
                    bytStatus2 = &H74
                End If

                astrLines(0) = $"{Chr(bytStatus1)}{Chr(bytStatus2)}{vbCr}"
                astrLines(1) = $"0{decWeight:00.000}{vbCr}"
                astrLines(2) = $"4{decTare:00.000}{vbCr}"

                ' The weight line is replaced after formatting, so UF or OF is sent instead of a
                ' number.
                If ssScaleStatus = ScaleStatus.Underflow Then
                    astrLines(1) = $"0    UF{vbCr}"
                End If

                If ssScaleStatus = ScaleStatus.Overflow Then
                    astrLines(1) = $"0    OF{vbCr}"
                End If
                strResult = String.Join("", astrLines) & vbLf
            Case OutputFormat.SingleLine
                'Get the weight into a fixed-length string:
                strResult = $"{If(blnIsStable, "ST", "US")},{If(decTare <> 0, "GS", "NT")},{If(decWeight >= 0, "+", "-")}{Math.Abs(decWeight):0000.00}  kg{vbCr}{vbLf}"
            Case Else
                strResult = $"Invalid format{vbCrLf}"
        End Select
        Return Encoding.ASCII.GetBytes(strResult)
    End Function

#End Region

#Region "Dispose pattern"

    ''' <summary>
    ''' The timer is disposed first so no new ticks arrive, and Deactivate stops the thread and port
    ''' before the events it uses are disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not m_blnDisposed Then
            If disposing Then
                Me.m_tTimer?.Dispose()
                Me.m_tTimer = Nothing
                Me.Deactivate()
                Me.m_areTimerExpired?.Dispose()
                Me.m_areTimerExpired = Nothing
                Me.m_mreThreadExited?.Dispose()
                Me.m_mreThreadExited = Nothing
                Me.m_mreThreadExit?.Dispose()
                Me.m_mreThreadExit = Nothing
            End If

            m_blnDisposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
