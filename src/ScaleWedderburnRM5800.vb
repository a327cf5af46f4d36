Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

''' <summary>
''' Drives the indicator over RS-232 at 19200 baud, 8 data bits, even parity, 1 stop bit. Frames are
''' STX, body, ETX, XOR checksum. Bodies starting "00" are weight reports. Any other body is queued
''' as a command reply.
''' </summary>
Public Class ScaleWedderburnRM5800
    Inherits ScaleBase

#Region "Private Constants"
    Private Const RS232_BAUD_RATE = 19200
    Private Const RS232_PARITY = Parity.Even
    Private Const RS232_DATA_BITS = 8
    Private Const RS232_STOP_BITS = StopBits.One
    Private Const TIMEOUT_DATA As Integer = 250
    Private Const TIMEOUT_INIT As Integer = 500
    Private Const TIMEOUT_ZERO As Integer = 5000
#End Region

#Region "Private Member Variables"
    ''' <summary>
    ''' Payloads for the "Wd" command. They are tried in order until the scale answers R0 or W0.
    ''' </summary>
    Private Shared ReadOnly ms_astrInitStrings As String() = {
		"47B2CF7F",
		"00077148",
		"14015C4F",
		"41047A60",
		"169330B"
	}

    Private m_objSyncRoot As New Object
    Private m_spPort As SerialPort
    Private m_blnActive As Boolean
    Private m_blnDisposed As Boolean
    Private m_strComPort As String
    Private m_blnIgnoreChecksumErrors As Boolean
    ''' <summary>
    ''' Reads arrive in chunks of up to 21 bytes, so one frame can span several reads. Parser state
    ''' is therefore kept in fields.
    ''' </summary>
    Private m_abytBuffer(0 To 20) As Byte
    Private m_babBuffer As New ByteArrayBuilder
    Private m_babBody As New ByteArrayBuilder
    Private m_rseReceiveState As ReceiveStateEnum
    Private m_qResponseQueue As New Queue(Of String)
    Private m_areDataReceived As AutoResetEvent
    Private m_areResponseReceived As AutoResetEvent
#End Region

#Region "Public Properties"
    Public Overrides ReadOnly Property Active As Boolean
        Get
            SyncLock m_objSyncRoot
                Return m_blnActive
            End SyncLock
        End Get
    End Property
#End Region

#Region "Constructor"
    ' Constructor
    Public Sub New(strComPort As String,
				   blnIgnoreChecksumErrors As Boolean)

        m_strComPort = strComPort
        m_blnIgnoreChecksumErrors = blnIgnoreChecksumErrors
        m_areDataReceived = New AutoResetEvent(False)
        m_areResponseReceived = New AutoResetEvent(False)
        ' Activate runs during construction. Failures inside its Try leave the object inactive,
        ' but an error opening the port propagates out of New.
        Activate()

    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' The host calls this periodically. Activate also does nothing while an open port exists.
    ''' </summary>
    Public Overrides Sub OnWatchdog()
        If (Not Active) Then Activate()
    End Sub
#End Region

#Region "Private Methods"
    Private Sub Activate()

        ' If m_spPort is closed, release it.  Note that it could also be NULL
        '  at this point
        If (m_spPort IsNot Nothing AndAlso Not (m_spPort.IsOpen)) Then
            If (m_spPort IsNot Nothing) Then m_spPort.Dispose()
            m_spPort = Nothing
        End If

        ' Open and the first BeginRead sit outside the Try. Their exceptions reach the caller and
        ' leave a closed port, which the next Activate disposes.
        Dim strResult As String
        Dim blnSuccess As Boolean

        ' If m_spPort was closed or NULL
        If (m_spPort Is Nothing) Then

            ' Clear handles to allow for reuse
            m_areResponseReceived.Reset()
            ' Signals left by the previous port's reader would otherwise satisfy the first wait
            ' below at once.
            m_areDataReceived.Reset()

            ' Initialize COM port
            m_spPort = New SerialPort(m_strComPort, RS232_BAUD_RATE, RS232_PARITY, RS232_DATA_BITS, RS232_STOP_BITS) With {
                .Encoding = Encoding.ASCII,
                .ReadTimeout = 50
            }

            ' Open COM port
            m_spPort.Open()

            ' Start read operation
            m_spPort.BaseStream.BeginRead(m_abytBuffer, 0, Me.m_abytBuffer.Length, AddressOf OnRead, Nothing)

            ' Start initialization sequence.  These steps must be successful
            '  to be considered a successful initialization; otherwise
            '  they will Throw an exception.
            Try

                ' Turn the stream on if it is not already on
                SendStreamOn()

                ' If not receiving data
                If (Not WaitForNextData(TIMEOUT_DATA)) Then

                    ' Turn the stream off
                    SendStreamOff()

                    ' Wait for the data to stop
                    WaitForDataStop(TIMEOUT_DATA)

                    ' Try each initialization string until the scale accepts one
                    For intCount As Integer = 0 To ms_astrInitStrings.Length - 1

                        ' Send command
                        SendCommand("Wd" & ms_astrInitStrings(intCount))

                        ' Read response
                        strResult = ReadResponse(TIMEOUT_INIT)
                        ' Only silence aborts the loop. Any other reply, even an error, moves on
                        ' to the next string.
                        If (strResult Is Nothing) Then Throw New IOException("Scale timed out during initialization")

                        ' If Read successful
                        If (strResult = "R0" OrElse strResult = "W0") Then
                            blnSuccess = True
                            Exit For
                        End If
                    Next

                    ' If initialization failed
                    If (Not blnSuccess) Then Throw New IOException("Scale rejected all initialization attempts")

                    ' Wait for final response
                    strResult = ReadResponse(TIMEOUT_INIT)
                    ' A second reply is expected after the accepted one.
                    If (strResult Is Nothing) Then Throw New IOException("Scale timed out during initialization")
                    If (strResult <> "R0" AndAlso strResult <> "W0") Then Throw New IOException("Scale returned an error during initialization: " & strResult)

                    ' Tell the scale to start streaming
                    SendStreamOn()

                    ' If scale did not start, throw error
                    If (Not WaitForNextData(TIMEOUT_DATA)) Then Throw New IOException("Scale did not start")
                End If

                ' Stop data stream
                SendStreamOff()

                ' Zero scale
                WaitForDataStop(TIMEOUT_DATA)
                ' WaitForDataStop throws if packets keep arriving, which aborts activation.
                SendCommand("Wz")
                strResult = ReadResponse(TIMEOUT_ZERO)
                ' Any reply is accepted here; only a timeout fails.
                If (strResult Is Nothing) Then Throw New IOException("Scale timed out during initial zeroing")
                ' don't really care about response

                ' Turn stream on and off to flush responses
                SendStreamOn()
                SendStreamOff()

                ' Get firmware version
                SendCommand("RF")
                strResult = ReadResponse(TIMEOUT_INIT)
                If (strResult Is Nothing) Then Throw New IOException("Scale did not respond to firmware version request")
                ' Only the R0 prefix is checked. The rest of the reply is ignored.
                If (Not strResult.StartsWith("R0")) Then Throw New IOException("Scale returned an error to firmware version request: " & strResult)

                ' Tell the scale to start streaming
                SendStreamOn()

                ' If scale did not start, throw error
                If (Not WaitForNextData(TIMEOUT_DATA)) Then Throw New IOException("Scale did not start")

                ' Turn stream off
                SendStreamOff()

                ' Set Mode
                WaitForDataStop(TIMEOUT_DATA)
                ' Unlike the init strings, only W0 counts as success for this command.
                SendCommand("WN")
                strResult = ReadResponse(TIMEOUT_INIT)
                If (strResult Is Nothing) Then Throw New IOException("Scale timed out setting mode")
                If (strResult <> "W0") Then Throw New IOException("Scale returned error setting mode: " & strResult)

                ' Turn stream on
                SendStreamOn()

                ' Set state to active
                SetActive(True)

            Catch
                ' Any failure in the sequence closes the port and clears Active. The exception is
                ' not rethrown, so the next watchdog tick retries.
                Deactivate()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Called from the read callback as well as from Activate and Dispose. It is safe to call
    ''' repeatedly because it checks for a null port.
    ''' </summary>
    Private Sub Deactivate()

        ' If the port is still active
        If (m_spPort IsNot Nothing) Then

            ' If the port is open
            If (m_spPort.IsOpen) Then

                ' Try to stop the scale's stream
                SendStreamOff()

                ' Close the serial port
                m_spPort.Close()
            End If

            ' Dispose of the serial port
            m_spPort.Dispose()
            ' Clearing the field lets the next Activate create a new port.
            m_spPort = Nothing
        End If

        ' Set the active flag to false
        SetActive(False)

    End Sub

    ''' <summary>
    ''' ActiveChanged is raised only on an actual transition, and outside the lock.
    ''' </summary>
    Private Sub SetActive(blnActive As Boolean)

        Dim blnChange As Boolean

        SyncLock m_objSyncRoot
            If (Equals(m_blnActive, blnActive)) Then Exit Sub

            m_blnActive = blnActive
            blnChange = True
        End SyncLock

        If (blnChange) Then OnActiveChanged()

    End Sub

    ''' <summary>
    ''' Runs on an I/O thread for each completed read. The checksum covers only the body between STX
    ''' and ETX, matching SendCommand.
    ''' </summary>
    Private Sub OnRead(ar As IAsyncResult)

        '------------------------------------------------------------------
        ' Packet Format:
        '------------------------------------------------------------------
        ' Start of Text (02 HEX)
        ' Data Bytes
        ' End of Text (03 HEX)
        ' Check Sum Byte
        '------------------------------------------------------------------

        ' Try to end the Read() call
        Dim intLength As Integer
        Try
            ' EndRead fails once the port is closed or lost. No new read is issued, so reading
            ' stops until Activate opens a new port.
            intLength = m_spPort.BaseStream.EndRead(ar)
        Catch
            Deactivate()
            Exit Sub
        End Try

        ' If data received
        If (intLength > 0) Then

            ' Append data to buffer
            Call m_babBuffer.Append(m_abytBuffer, 0, intLength)

            ' Loop while unprocessed data remains in buffer
            Do Until (m_babBuffer.Length = 0)

                ' Cache next byte
                Dim intNextByte As Integer = m_babBuffer.ReadByte

                ' If there is no next byte (this should not occur since we
                '  checked the length above), exit loop
                If (intNextByte = -1) Then Exit Do

                ' Select receive state
                Select Case (m_rseReceiveState)

                    ' Bytes outside a frame are discarded until an STX arrives.
                    Case ReceiveStateEnum.WaitingForStart

                        ' If next byte is a start-of-text byte
                        If (intNextByte = 2) Then

                            ' Change to reading data state and clear body buffer
                            m_rseReceiveState = ReceiveStateEnum.ReceivingData
                            m_babBody.Clear()
                        End If

                    ' An STX inside a body is stored as data and does not restart the frame.
                    Case ReceiveStateEnum.ReceivingData

                        ' If next byte is an end-of-text byte
                        If (intNextByte = 3) Then

                            ' Change to reading check-sum state
                            m_rseReceiveState = ReceiveStateEnum.WaitingForChecksum
                        Else
                            ' Add byte to body buffer
                            m_babBody.Append(CType(intNextByte, Byte))
                        End If

                    ' The byte after ETX is always taken as the checksum. A mismatched frame is
                    ' dropped silently and parsing resumes at the next STX.
                    Case ReceiveStateEnum.WaitingForChecksum

                        ' Get packet body
                        Dim abytBody() As Byte = m_babBody.ToByteArray

                        ' Calculate checksum on body
                        Dim bytChecksum As Byte = CalculateChecksum(abytBody)

                        ' If we are to ignore checksum errors or the checksum byte matches
                        '  our calculated checksum
                        If (m_blnIgnoreChecksumErrors OrElse bytChecksum = intNextByte) Then

                            ' Process scale data
                            ProcessScaleData(abytBody)
                        End If

                        ' Change to waiting for start state
                        m_rseReceiveState = ReceiveStateEnum.WaitingForStart

                End Select
            Loop
        End If

        ' Start read operation
        Try
            ' Reading is restarted even after a zero-length read. A failure here ends the loop the
            ' same way as a failed EndRead.
            m_spPort.BaseStream.BeginRead(m_abytBuffer, 0, Me.m_abytBuffer.Length, AddressOf OnRead, Nothing)
        Catch
            Deactivate()
        End Try

    End Sub

    Private Sub ProcessScaleData(abytData() As Byte)

        ' Bodies shorter than 2 bytes are dropped. 48 is ASCII '0', so weight bodies begin "00".
        If (abytData.Length >= 2) Then

            ' If the data contains scale weight data
            If (abytData(0) = 48 AndAlso abytData(1) = 48) Then
                ProcessWeightPacket(Encoding.ASCII.GetString(abytData))
            Else
                ' Otherwise, assume this is a response to a command, SO add it to the response queue
                '  and raise the response received event
                SyncLock m_qResponseQueue
                    ' Locked because ReadResponse dequeues on another thread.
                    m_qResponseQueue.Enqueue(Encoding.ASCII.GetString(abytData))
                End SyncLock
                m_areResponseReceived.Set()
            End If
        End If

    End Sub

    ''' <summary>
    ''' The body is 27 characters. After "00" is removed, 25 remain: weight at 0-6, CR at 7, axles
    ''' at 8-16, CR LF at 17-18, gross at 19-24. Any other shape is ignored without signalling.
    ''' Valid frames set m_areDataReceived before the weight is examined, so UF and OF frames still
    ''' count as stream activity.
    ''' </summary>
    Private Sub ProcessWeightPacket(strData As String)

		' A weight packet starts with the scale status ('00'), followed by
		' the weight (7 bytes followed by CR), the number of axles and
		' the gross weight
		strData = strData.Substring(2)

		' Check packet length after removing leading '00'
		If (strData.Length = 25) Then
			' if field separators found
			If (strData.Substring(7, 1) = vbCr AndAlso
				strData.Substring(17, 2) = vbCrLf) Then

				' Indicate that packet was received
				m_areDataReceived.Set()


                ' Calculate status
                Dim strWeight As String = strData.Substring(0, 7).Trim
                Dim strAxles As String = strData.Substring(8, 9)
                Dim strGross As String = strData.Substring(19, 6)

                Dim decWeightKg As Decimal
				Dim sseStatus As ScaleStatus

                ' The weight text is trimmed first, so padded "UF" and "OF" still match.
                If (strWeight = "UF") Then
                    ' Nothing for a Decimal is 0, so every status other than Valid reports 0 kg.
                    decWeightKg = Nothing
                    sseStatus = ScaleStatus.Underflow
                ElseIf (strWeight = "OF") Then
                    decWeightKg = Nothing
                    sseStatus = ScaleStatus.Overflow
                Else
                    ' TryParse uses the current culture. Text that does not parse is reported as
                    ' Offline.
                    If (Decimal.TryParse(strWeight, decWeightKg)) Then
                        sseStatus = ScaleStatus.Valid
                    Else
                        decWeightKg = Nothing
                        sseStatus = ScaleStatus.Offline
                    End If
                End If

                ' Report weight
                OnWeightObtained(sseStatus, decWeightKg)
            End If
        End If

    End Sub


    Private Function WaitForNextData(intTimeout As Integer) As Boolean

        ' The reset means only a packet arriving after the call counts.
        m_areDataReceived.Reset()
        Return m_areDataReceived.WaitOne(intTimeout)

    End Function

    ''' <summary>
    ''' Returns normally once the remaining time passes with no packet, and throws if packets
    ''' continue until intTimeout. Example: with 250 ms, a packet at 100 ms leaves a 150 ms window.
    ''' Silence for those 150 ms returns; packets continuing past 250 ms throw.
    ''' </summary>
    Private Sub WaitForDataStop(intTimeout As Integer)

        ' Total wait time is limited by intTimeout.  The current time will be
        '  obtained and final time will be calculated by adding intTimeout to
        '  current time.  If the calculated final time has already occurred,
        '  then the function times out

        ' Reset event so it cannot fire yet
        m_areDataReceived.Reset()

        ' Get starting time
        Dim swTimer As New Stopwatch
        ' The Stopwatch has not started yet, so this is 0.
        Dim intElapsed As Integer = swTimer.ElapsedMilliseconds

        ' Start timer
        swTimer.Start()

        Do Until (intElapsed >= intTimeout)

            ' Wait remainder of interval for another event wait
            If (Not m_areDataReceived.WaitOne(intTimeout - intElapsed)) Then

                ' If the event was not raised, exit function as complete
                Exit Do
            End If

            ' Update elapsed time
            intElapsed = swTimer.ElapsedMilliseconds
        Loop

        ' If the loop reached timeout, throw an exception
        If (intElapsed >= intTimeout) Then
            Throw New IOException("Timeout waiting for scale to stop outputting data")
        End If

    End Sub

    ''' <summary>
    ''' Returns the oldest queued reply, or Nothing if none arrives within intTimeout. The queue is
    ''' not cleared beforehand, so replies left from earlier commands come out first.
    ''' </summary>
    Private Function ReadResponse(intTimeout As Integer) As String

        ' Total wait time is limited by intTimeout.

        ' Get starting time
        Dim swTimer As New Stopwatch
        Dim intElapsed As Integer = swTimer.ElapsedMilliseconds

        ' Start timer
        swTimer.Start()

        ' Loop until timeout or no more responses. The queue is checked before each wait, since
        ' one signal can stand for several replies.
        Do

            ' Lock response queue
            SyncLock m_qResponseQueue

                ' If at least one item is in the queue
                If (m_qResponseQueue.Count > 0) Then

                    ' Get the next item from the queue
                    Return m_qResponseQueue.Dequeue()
                End If
            End SyncLock
        Loop While (m_areResponseReceived.WaitOne(intTimeout - intElapsed))

        Return Nothing

    End Function

    Private Sub SendStreamOn()
        ' Stream control is a single unframed byte, sent without a checksum and without waiting
        ' for a reply.
        m_spPort.Write({17}, 0, 1)
    End Sub

    Private Sub SendStreamOff()
        m_spPort.Write({19}, 0, 1)
    End Sub

    Private Sub SendCommand(strCommand As String)

        ' Get the array to send
        Dim abytData As Byte() = Encoding.ASCII.GetBytes(strCommand)

        ' Calculate the checksum byte
        Dim bytChecksum As Byte = CalculateChecksum(abytData)

        ' Send start-of-text flag
        m_spPort.Write({2}, 0, 1)

        ' Send command data
        m_spPort.Write(abytData, 0, abytData.Length)

        ' Send end-of-text byte
        m_spPort.Write({3}, 0, 1)

        ' Send checksum byte
        m_spPort.Write({bytChecksum}, 0, 1)

    End Sub

    ''' <summary>
    ''' XOR of every byte; an empty array gives 0. Example: "Wz" is 0x57 Xor 0x7A = 0x2D.
    ''' </summary>
    Private Function CalculateChecksum(abytData() As Byte) As Byte

        ' Calculate checksum
        Dim bytChecksum As Byte
        For intCharCount As Integer = 0 To abytData.Length - 1
            bytChecksum = bytChecksum Xor abytData(intCharCount)
        Next

        ' Return checksum
        Return bytChecksum

    End Function
#End Region

#Region "Private Enumerated Constants"
    Private Enum ReceiveStateEnum
        WaitingForStart
        ReceivingData
        WaitingForChecksum
    End Enum
#End Region

#Region "IDisposable Implementation"
    ''' <summary>
    ''' Deactivate sends stream-off and closes the port before the events it signals are disposed.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not m_blnDisposed Then
            If disposing Then

                ' Dispose of comm port
                Deactivate()

                If (m_areResponseReceived IsNot Nothing) Then
                    m_areResponseReceived.Dispose()
                    m_areResponseReceived = Nothing
                End If

                If (m_areDataReceived IsNot Nothing) Then
                    m_areDataReceived.Dispose()
                    m_areDataReceived = Nothing
                End If
            End If
        End If
        m_blnDisposed = True

    End Sub
#End Region

End Class
