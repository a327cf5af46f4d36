' Presents a weighing scale, reached through a named pipe served by a separately running process,
' as a ScaleBase whose readings arrive through OnWeightObtained. The outer class finds that
' process, checks its ini setting, opens an RM5800ScaleDriver and starts a 100 ms polling timer.
' The driver owns the pipe client and a CheckoutDialogPacketizer, turns reply codes into statuses
' or exceptions, and reopens the pipe by itself when the link drops. The packetizer frames
' requests as bytes, logs each exchange and lets one request and its reply run at a time.
' OnWatchdog rebuilds the whole chain whenever the driver is missing or disconnected.
Imports System.IO
Imports System.Text
Imports System.Threading

Partial Public Class ScaleWedderburnRM5800Overlay
    Inherits ScaleBase

    ''' <summary>
    ''' Scale condition as reported by ReadScale; OK is 0, so a reading built with the
    ''' weight-and-price constructor carries OK without setting it.
    ''' </summary>
    Private Enum RM5800StatusEnum
        OK = 0
        GeneralFailure = 1
        Unstable = 2
        Negative = 3
        Overload = 4
    End Enum

    ''' <summary>
    ''' Kind of reply from ReadPacket: a single ACK or NAK byte, a framed data record, or Invalid
    ''' for any other first byte or a record whose first field is not a byte number.
    ''' </summary>
    Private Enum PacketTypeEnum
        Ack = 0
        Nak = 1
        Data = 2
        Invalid = 3
    End Enum

    ''' <summary>
    ''' One poll result: either a status alone, with all amounts at 0, or amounts already scaled to
    ''' kilograms and currency units with the default OK status.
    ''' </summary>
    Private Class RM5800ScaleData
        Public ReadOnly Property Status As RM5800StatusEnum

        Public ReadOnly Property Weight As Decimal
        Public ReadOnly Property UnitPrice As Decimal
        Public ReadOnly Property TotalPrice As Decimal

        Public Sub New(rseStatus As RM5800StatusEnum)
            Status = rseStatus
        End Sub

        Public Sub New(decWeight As Decimal, decUnitPrice As Decimal, decTotalPrice As Decimal)
            Weight = decWeight
            UnitPrice = decUnitPrice
            TotalPrice = decTotalPrice
        End Sub
    End Class

    ''' <summary>
    ''' Parsed reply; ACK, NAK and Invalid packets leave RecordNum at 0 and Fields as Nothing, so
    ''' only Data packets can be indexed.
    ''' </summary>
    Private Class Packet
        Public ReadOnly Property PacketType As PacketTypeEnum
        Public ReadOnly Property RecordNum As Byte
        Public ReadOnly Property Fields As String()

        Public Sub New(ptePacketType As PacketTypeEnum, bytRecordNum As Byte, astrFields As String())
            PacketType = ptePacketType
            RecordNum = bytRecordNum
            Fields = astrFields
        End Sub
    End Class

    ''' <summary>
    ''' Device-level layer over the pipe: maps numeric reply codes to exceptions or statuses and
    ''' reopens the pipe after an unexpected drop while reconnecting is enabled.
    ''' </summary>
    Private Class RM5800ScaleDriver
        Implements IDisposable

        Private m_strPipeName As String
        Private WithEvents m_npcPipe As NamedPipeClient
        Private m_cdpProtocol As CheckoutDialogPacketizer
        ''' <summary>
        ''' Set only after a successful Connect and cleared by Disconnect, so the Disconnected
        ''' handler reopens the pipe only for drops the code did not ask for.
        ''' </summary>
        Private m_blnReconnect As Boolean
        Private m_blnDisposed As Boolean

        Public ReadOnly Property Connected As Boolean
            Get
                Return If(m_npcPipe?.Connected, False)
            End Get
        End Property

        Public Sub New(strPipeName As String)
            m_strPipeName = strPipeName
        End Sub

        ''' <summary>
        ''' Lists the local pipe namespace as files and looks for the exact full path, so Connect is
        ''' tried only when the serving process has created the pipe.
        ''' </summary>
        Public Function DoesPipeExist() As Boolean
            For Each strPipe As String In Directory.GetFiles("\\.\pipe\")
                If strPipe = $"\\.\pipe\{m_strPipeName}" Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' On a failed connect the half-built client is disposed and the exception passes on, so
        ''' the caller never holds a pipe without a packetizer.
        ''' </summary>
        Public Sub Connect()
            m_npcPipe = New NamedPipeClient(m_strPipeName)
            Try
                m_npcPipe.Connect(CONNECT_TIMEOUT_MS)
            Catch
                m_npcPipe?.Dispose()
                m_npcPipe = Nothing

                Throw
            End Try

            m_cdpProtocol = New CheckoutDialogPacketizer(m_npcPipe)
            m_blnReconnect = True
        End Sub

        ''' <summary>
        ''' Reconnecting is turned off first so the Disconnected event raised by closing the pipe
        ''' does not open a new one.
        ''' </summary>
        Public Sub Disconnect()
            m_blnReconnect = False

            m_cdpProtocol?.Dispose()
            m_cdpProtocol = Nothing

            m_npcPipe?.Disconnect()
            m_npcPipe?.Dispose()
            m_npcPipe = Nothing
        End Sub

        ''' <summary>
        ''' Sends unit price and tare until the scale acknowledges. Code 12 (tare rejected) is
        ''' retried: each retry first sends zeros, then the real values again, for 21 attempts in
        ''' all before the 12 is thrown. Any other code leaves the loop at once and is turned into
        ''' an exception naming it; 99 means an unexpected reply type.
        ''' </summary>
        Public Sub SetValues(decUnitPrice As Decimal, decTare As Decimal)
            Dim strResponse As String
            Dim intSafety As Integer
            Do
                strResponse = TrySetSaleData(decUnitPrice, decTare)
                If strResponse = "00" Then Return
                If strResponse = "99" Then Throw New ApplicationException("Invalid data returned from scale")
                If strResponse <> "12" OrElse intSafety >= SET_TARE_RETRY Then Exit Do

                ' The reply to the zeroing request is not checked; only the next real attempt
                ' decides.
                TrySetSaleData(0, 0)
                intSafety += 1
            Loop

            Select Case strResponse
                Case "01"
                    Throw New ApplicationException("Scale error setting tare and price: General failure returned from scale")
                Case "02"
                    Throw New ApplicationException("Scale error setting tare and price: Pairty error returned from scale")
                Case "10"
                    Throw New ApplicationException("Scale error setting tare and price: Invalid command issued")
                Case "11"
                    Throw New ApplicationException($"Scale error setting tare and price: Unit price is invalid. Price sent = {decUnitPrice:C2}")
                Case "12"
                    Throw New ApplicationException("Scale error setting tare and price. Scale rejected tare. This will happen if the scale is not stable.")
                Case "13"
                    Throw New ApplicationException("Scale error setting tare and price: No valid text received")
                Case "20"
                    Throw New ApplicationException("Scale error setting tare and price: Scale is not stable")
                Case "21"
                    Throw New ApplicationException("Scale error setting tare and price: No weight change since last weight operation")
                Case "22"
                    Throw New ApplicationException("Scale error setting tare and price: Price calculation not yet complete")
                Case "30"
                    Throw New ApplicationException("Scale error setting tare and price: Scale is below range")
                Case "31"
                    Throw New ApplicationException("Scale error setting tare and price: Scale underloaded or negative")
                Case "32"
                    Throw New ApplicationException("Scale error setting tare and price: Scale is over range")
                Case Else
                    Throw New ApplicationException($"Scale error setting tare and price: Status={strResponse}")
            End Select
        End Sub

        ''' <summary>
        ''' Polls with ENQ. A data reply of record 2 with four fields, the first "3", is parsed into
        ''' amounts; a NAK is followed by request 8, whose first field is a status code mapped to a
        ''' status. Anything else becomes GeneralFailure. Example: fields
        ''' "3","01250","000499","000624" give 1.25, 4.99 and 6.24.
        ''' </summary>
        Public Function ReadScale() As RM5800ScaleData
            Dim decWeight, decUnitPrice, decPrice As Decimal
            Dim pkt As Packet = m_cdpProtocol.SendEnquire

            Select Case pkt.PacketType
                Case PacketTypeEnum.Nak
                    ' Request 8 asks why the enquiry was refused; its reply carries the same
                    ' two-digit codes that SetValues reports.
                    pkt = m_cdpProtocol.SendRequest(8)
                    If pkt.RecordNum = 11 Then Throw New ApplicationException("Scale requested checksum value, not implemented")
                    Select Case pkt.Fields(0)
                        Case "01", "02", "10", "11", "12", "13"
                            Return New RM5800ScaleData(RM5800StatusEnum.GeneralFailure)
                        Case "20"
                            Return New RM5800ScaleData(RM5800StatusEnum.Unstable)
                        Case "21", "22", "30"
                            Return New RM5800ScaleData(RM5800StatusEnum.GeneralFailure)
                        Case "31"
                            Return New RM5800ScaleData(RM5800StatusEnum.Negative)
                        Case "32"
                            Return New RM5800ScaleData(RM5800StatusEnum.Overload)
                        Case Else
                            Return New RM5800ScaleData(RM5800StatusEnum.GeneralFailure)
                    End Select
                Case PacketTypeEnum.Data
                    ' Record, field count and marker checks all reject rather than throw, so a
                    ' garbled reply only costs one poll.
                    If pkt.RecordNum <> 2 Then Return New RM5800ScaleData(RM5800StatusEnum.GeneralFailure)
                    If pkt.Fields Is Nothing OrElse pkt.Fields.Count <> 4 Then Return New RM5800ScaleData(RM5800StatusEnum.GeneralFailure)
                    If pkt.Fields(0) <> "3" Then Return New RM5800ScaleData(RM5800StatusEnum.GeneralFailure)
                    If Not Decimal.TryParse(pkt.Fields(1), decWeight) Then Return New RM5800ScaleData(RM5800StatusEnum.GeneralFailure)
                    If Not Decimal.TryParse(pkt.Fields(2), decUnitPrice) Then Return New RM5800ScaleData(RM5800StatusEnum.GeneralFailure)
                    If Not Decimal.TryParse(pkt.Fields(3), decPrice) Then Return New RM5800ScaleData(RM5800StatusEnum.GeneralFailure)

                    ' The scale sends whole grams and cents: 1250 grams becomes 1.25 and 499 cents
                    ' becomes 4.99.
                    Return New RM5800ScaleData(decWeight / 1000, decUnitPrice / 100, decPrice / 100)
                Case Else
                    Return New RM5800ScaleData(RM5800StatusEnum.GeneralFailure)
            End Select
        End Function

        ''' <summary>
        ''' Sends record 3 with the unit price in cents as six digits and the tare in grams as four
        ''' digits; 4.99 and 0.015 become "000499" and "0015". Returns "00" on ACK, the code from
        ''' request 8 on NAK, and "99" for any other reply.
        ''' </summary>
        Private Function TrySetSaleData(decUnitPrice As Decimal, decTare As Decimal) As String
            Dim strUnitPrice As String = (decUnitPrice * 100).ToString("000000")
            Dim strTare As String = (decTare * 1000).ToString("0000")

            Dim pkt As Packet = m_cdpProtocol.SendRequest(3, strUnitPrice, strTare)
            Select Case pkt.PacketType
                Case PacketTypeEnum.Ack
                    Return "00"
                Case PacketTypeEnum.Nak
                    pkt = m_cdpProtocol.SendRequest(8)
                    If pkt.RecordNum = 11 Then Throw New ApplicationException("Scale requested checksum value, not implemented")
                    Return pkt.Fields(0)
                Case Else
                    Return "99"
            End Select
        End Function

        ''' <summary>
        ''' Runs when the pipe drops. The old packetizer and client are released, then a new client
        ''' is connected with a fresh packetizer; a failure is swallowed, so Connected reports the
        ''' new client's state and OnWatchdog rebuilds the chain on its next call.
        ''' </summary>
        Private Sub m_npcPipe_Disconnected(sender As Object, e As EventArgs) Handles m_npcPipe.Disconnected
            If Not m_blnReconnect Then Return

            m_cdpProtocol?.Dispose()
            m_npcPipe?.Disconnect()
            m_npcPipe?.Dispose()
            m_npcPipe = Nothing

            Try
                m_npcPipe = New NamedPipeClient(m_strPipeName)
                m_npcPipe.Connect(CONNECT_TIMEOUT_MS)
                ' The packetizer is given the reopened pipe.
                m_cdpProtocol = New CheckoutDialogPacketizer(m_npcPipe)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Disconnect clears the reconnect flag before closing, so disposing never triggers a
        ''' reopen.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If m_blnDisposed Then Return

            If disposing Then
                Disconnect()
            End If

            m_blnDisposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Frames and parses the byte protocol on a pipe it does not own: it never closes the pipe, and
    ''' disposing it releases only its mutex.
    ''' </summary>
    Private Class CheckoutDialogPacketizer
        Implements IDisposable

        ''' <summary>
        ''' Control bytes of the framing: EOT opens every request, STX and ETX bound a record, ESC
        ''' separates fields, and ENQ, ACK and NAK are single-byte signals.
        ''' </summary>
        Private Const EOT As Byte = &H4
        Private Const ENQ As Byte = &H5
        Private Const STX As Byte = &H2
        Private Const ETX As Byte = &H3
        Private Const ACK As Byte = &H6
        Private Const ESC As Byte = &H1B
        Private Const NAK As Byte = &H15

        Private m_npcPipe As NamedPipeClient
        ''' <summary>
        ''' Holds one write and its reply together, so a poll and a price update from different
        ''' threads cannot read each other's replies.
        ''' </summary>
        Private m_mMutex As Mutex
        Private m_blnDisposed As Boolean

        Public Sub New(npcPipe As NamedPipeClient)
            m_npcPipe = npcPipe
            m_mMutex = New Mutex(False)
        End Sub

        ''' <summary>
        ''' Builds EOT STX, the record number as two ASCII digits, each parameter after an ESC, then
        ''' ETX. Example: record 3 with "000499" and "0015" gives EOT STX 30 33 ESC 30 30 30 34 39
        ''' 39 ESC 30 30 31 35 ETX. The reply is read while the mutex is still held.
        ''' </summary>
        Public Function SendRequest(bytRecordNum As Byte, ParamArray astrParameters() As String) As Packet
            ' WaitOne without a timeout blocks until the mutex is free, so a slow exchange holds
            ' up the next caller.
            If Not m_mMutex.WaitOne Then Return Nothing
            Try
                '1. Form packet
                Dim abyData As Byte()
                Using msPacket As New MemoryStream()
                    msPacket.WriteByte(EOT)
                    msPacket.WriteByte(STX)

                    abyData = Encoding.ASCII.GetBytes(bytRecordNum.ToString("00"))
                    msPacket.Write(abyData, 0, abyData.Length)

                    If Not astrParameters Is Nothing AndAlso astrParameters.Length > 0 Then
                        msPacket.WriteByte(ESC)
                        For i As Integer = 0 To astrParameters.Length - 1
                            abyData = Encoding.ASCII.GetBytes(astrParameters(i))
                            msPacket.Write(abyData, 0, abyData.Length)

                            If i < astrParameters.Length - 1 Then
                                msPacket.WriteByte(ESC)
                            End If
                        Next
                    End If

                    msPacket.WriteByte(ETX)
                    abyData = msPacket.ToArray
                End Using

                '2. Log
                WriteLog("Send: ", abyData)

                '3. Write
                m_npcPipe.Write(abyData, 0, abyData.Length, WRITE_TIMEOUT_MS)

                '4. Read response
                Return ReadPacket()
            Finally
                ' Released in Finally on the acquiring thread, as a Mutex requires, also when the
                ' write or read throws.
                m_mMutex.ReleaseMutex()
            End Try
        End Function

        ''' <summary>
        ''' Enquiry is the two bytes EOT ENQ with no record; the reply is read while the mutex is
        ''' still held.
        ''' </summary>
        Public Function SendEnquire() As Packet
            If Not m_mMutex.WaitOne Then Return Nothing
            Try
                '1. Form packet
                Dim abyPacket As Byte() = New Byte() {EOT, ENQ}

                '2. Log
                WriteLog("Send: ", abyPacket)

                '3. Write
                m_npcPipe.Write(abyPacket, 0, abyPacket.Length, WRITE_TIMEOUT_MS)

                '4. Read response
                Return ReadPacket()
            Finally
                m_mMutex.ReleaseMutex()
            End Try
        End Function

        ''' <summary>
        ''' The first byte picks the reply type. After STX, bytes are collected until ETX, each ESC
        ''' ending a field, and the first field becomes the record number. Example: STX "02" ESC "3"
        ''' ESC "01250" ESC "000499" ESC "000624" ETX gives record 2 with four fields.
        ''' </summary>
        Private Function ReadPacket() As Packet
            'Read type/record num
            Dim bytData, bytRecordNum As Byte
            Dim aFields As List(Of String)
            Dim field As StringBuilder

            ' Every byte read is kept so the log shows the reply exactly as received.
            Dim lst As List(Of Byte) = New List(Of Byte)
            bytData = m_npcPipe.ReadByte(READ_TIMEOUT_MS)
            lst.Add(bytData)

            Select Case bytData
                Case ACK
                    WriteLog("Receive: ", lst.ToArray)
                    Return New Packet(PacketTypeEnum.Ack, Nothing, Nothing)

                Case NAK
                    WriteLog("Receive: ", lst.ToArray)
                    Return New Packet(PacketTypeEnum.Nak, Nothing, Nothing)

                Case STX
                    '1. Read to ETX, escaping on ESC
                    field = New StringBuilder
                    aFields = New List(Of String)
                    Do
                        bytData = m_npcPipe.ReadByte(READ_TIMEOUT_MS)
                        lst.Add(bytData)

                        Select Case bytData
                            Case ESC
                                ' A field closes at each ESC, and also at ETX, so the last field
                                ' is kept and empty fields are kept as empty strings.
                                aFields.Add(field.ToString)
                                field.Clear()

                            Case ETX
                                aFields.Add(field.ToString)
                                field.Clear()

                                Exit Do

                            Case Else
                                ' Bytes become characters one by one, so ASCII digits and letters
                                ' arrive as sent.
                                field.Append(Chr(bytData))
                        End Select
                    Loop

                    WriteLog("Receive: ", lst.ToArray)

                    ' A record field that is not a number from 0 to 255 makes the whole packet
                    ' Invalid, and the other fields are dropped.
                    If aFields.Count > 0 AndAlso Byte.TryParse(aFields(0), bytRecordNum) Then
                        aFields.RemoveAt(0)

                        Return New Packet(PacketTypeEnum.Data, bytRecordNum, aFields.ToArray)
                    Else
                        Return New Packet(PacketTypeEnum.Invalid, Nothing, Nothing)
                    End If

                Case Else
                    WriteLog("Receive: ", lst.ToArray)
                    Return New Packet(PacketTypeEnum.Invalid, Nothing, Nothing)
            End Select
        End Function

        ''' <summary>
        ''' Writes one line per packet, with control bytes by name and every other byte as two hex
        ''' digits, so "Send: EOT STX 30 33 ETX" is request 3 with no parameters.
        ''' </summary>
        Private Sub WriteLog(strHeader As String, abytData() As Byte)
            Dim lst As List(Of String) = New List(Of String)

            If Not abytData Is Nothing Then
                For Each bytData As Byte In abytData
                    Select Case bytData
                        Case EOT
                            lst.Add("EOT")

                        Case ENQ
                            lst.Add("ENQ")

                        Case STX
                            lst.Add("STX")

                        Case ETX
                            lst.Add("ETX")

                        Case ACK
                            lst.Add("ACK")

                        Case ESC
                            lst.Add("ESC")

                        Case NAK
                            lst.Add("NAK")

                        Case Else
                            lst.Add(bytData.ToString("X2"))
                    End Select
                Next
            End If

            ' One line a packet, appended to the log file in the Logs folder beside the settings.
            Directory.CreateDirectory(SettingsContainer.LogPath)
            File.AppendAllLines(Path.Combine(SettingsContainer.LogPath, "RM5800.log"), {strHeader & String.Join(" ", lst)})

        End Sub

        Protected Overridable Sub Dispose(disposing As Boolean)
            If m_blnDisposed Then Return

            If disposing Then
                m_mMutex?.Dispose()
                m_mMutex = Nothing
            End If

            m_blnDisposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" (ByVal section As String, _
        ByVal key As String, ByVal deflt As String, ByVal retVal As StringBuilder, _
        ByVal size As Integer, ByVal filePath As String) As Integer

    ''' <summary>
    ''' The timeouts are in milliseconds; READ_TIMER_MS is both the poll period and the sleep step
    ''' while the serving process starts.
    ''' </summary>
    Private Const PIPE_NAME As String = "rm5800"
    Private Const CONNECT_TIMEOUT_MS As Integer = 250
    Private Const WRITE_TIMEOUT_MS As Integer = 100
    Private Const READ_TIMEOUT_MS As Integer = 1000
    Private Const READ_TIMER_MS As Integer = 100
    ''' <summary>
    ''' Count of extra tries after the scale rejects the tare, each preceded by a zeroing request.
    ''' </summary>
    Private Const SET_TARE_RETRY As Integer = 20

    ''' <summary>
    ''' Lock object guarding m_blnActive alone, read by Active and written by SetActive.
    ''' </summary>
    Private m_objSyncRoot As Object
    Private m_rsdScaleDriver As RM5800ScaleDriver
    Private m_tEnquireTimer As System.Threading.Timer
    ''' <summary>
    ''' Lets one poll run at a time: timer ticks come every 100 ms, but a read may wait up to 1000
    ''' ms.
    ''' </summary>
    Private m_mEnquireMutex As Mutex
    Private m_blnActive As Boolean
    Private m_blnDisposed As Boolean

    Public Overrides ReadOnly Property Active As Boolean
        Get
            SyncLock m_objSyncRoot
                Return m_blnActive
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Connect runs in the constructor, so a new instance starts polling at once if the scale is
    ''' reachable, and otherwise stays inactive until OnWatchdog.
    ''' </summary>
    Public Sub New()
        m_objSyncRoot = New Object

        Connect()
    End Sub

    ''' <summary>
    ''' A missing driver yields Nothing, which the If treats as False, so both a missing and a
    ''' disconnected driver lead to a reconnect.
    ''' </summary>
    Public Overrides Sub OnWatchdog()
        If (m_rsdScaleDriver?.Connected) Then Return

        Connect()
    End Sub

    ''' <summary>
    ''' Connects only when the serving process runs, its ini file beside its executable has
    ''' continuous_data set to 1 in section scale, and the pipe exists. Every failure, thrown or
    ''' checked, ends with no driver and Active False.
    ''' </summary>
    Private Sub Connect()
        Try
            Dim ap As Process() = Process.GetProcessesByName("ScaleModule")
            If ap.Length > 0 Then
                ' Any earlier driver is released first so its pipe and reconnect handler do not
                ' outlive the new one.
                m_rsdScaleDriver?.Dispose()
                m_rsdScaleDriver = Nothing

                ' A missing key reads as an empty string, which also fails this check.
                If GetIniValue(Path.Combine(Path.GetDirectoryName(ap(0).MainModule.FileName), "ScaleModule.ini"), "continuous_data", "scale") <> "1" Then
                    Throw New ApplicationException("ScaleModule is not configured for continuous output")
                End If

                m_rsdScaleDriver = New RM5800ScaleDriver(PIPE_NAME)


                If m_rsdScaleDriver.DoesPipeExist Then
                    ' Waits until the process has run for five seconds, in 100 ms steps, so a
                    ' freshly started server has time to set up; an older process is used at once.
                    If (Date.Now - ap(0).StartTime).TotalSeconds < 5 Then
                        Do While (Date.Now - ap(0).StartTime).TotalSeconds < 5
                            Thread.Sleep(READ_TIMER_MS)
                        Loop
                    End If

                    m_rsdScaleDriver.Connect()
                    ' Zero price and tare clear any values left from before; a refusal throws and
                    ' the catch below leaves the scale inactive.
                    m_rsdScaleDriver.SetValues(0, 0)

                    ' A reconnect keeps the mutex, which a poll still running may hold, and replaces
                    ' the timer of the lost connection.
                    If m_mEnquireMutex Is Nothing Then m_mEnquireMutex = New Mutex(False)
                    m_tEnquireTimer?.Dispose()
                    m_tEnquireTimer = New System.Threading.Timer(AddressOf OnEnquireTimer, Nothing, READ_TIMER_MS, READ_TIMER_MS)

                    ' Marked active only after the pipe, the zeroing and the timer all succeed.
                    SetActive(True)
                Else
                    m_rsdScaleDriver?.Disconnect()
                    m_rsdScaleDriver?.Dispose()
                    m_rsdScaleDriver = Nothing

                    SetActive(False)
                End If
            Else
                SetActive(False)
            End If
        Catch ex As Exception
            m_rsdScaleDriver?.Disconnect()
            m_rsdScaleDriver?.Dispose()
            m_rsdScaleDriver = Nothing

            SetActive(False)
        End Try
    End Sub

    ''' <summary>
    ''' The flag is compared and changed under the lock, but OnActiveChanged runs outside it and
    ''' only on a real change, so handlers may read Active without blocking.
    ''' </summary>
    Private Sub SetActive(blnActive As Boolean)
        Dim blnChanged As Boolean
        SyncLock m_objSyncRoot
            If Not m_blnActive = blnActive Then
                m_blnActive = blnActive

                blnChanged = True
            End If
        End SyncLock

        If blnChanged Then OnActiveChanged()
    End Sub

    ''' <summary>
    ''' WaitOne(0) skips a tick while the previous poll still runs instead of queuing it. Statuses
    ''' map to Offline, Underflow, Overflow or Valid; only OK passes the weight on. Any exception
    ''' from ReadScale, such as a timeout, counts as Offline, so every poll that runs reports some
    ''' reading.
    ''' </summary>
    Private Sub OnEnquireTimer(state As Object)
        If m_mEnquireMutex.WaitOne(0) Then
            Try
                Dim srdScaleData As RM5800ScaleData
                Dim decWeight As Decimal
                Dim ssStatus As ScaleStatus

                Try
                    srdScaleData = m_rsdScaleDriver.ReadScale
                    Select Case srdScaleData.Status
                        Case RM5800StatusEnum.GeneralFailure
                            decWeight = 0
                            ssStatus = ScaleStatus.Offline

                        Case RM5800StatusEnum.Negative
                            decWeight = 0
                            ssStatus = ScaleStatus.Underflow

                        Case RM5800StatusEnum.OK
                            decWeight = srdScaleData.Weight
                            ssStatus = ScaleStatus.Valid

                        Case RM5800StatusEnum.Overload
                            decWeight = 0
                            ssStatus = ScaleStatus.Overflow

                        Case RM5800StatusEnum.Unstable
                            ' Status-only data, whose weight is 0, so it is no valid reading.
                            decWeight = srdScaleData.Weight
                            ssStatus = ScaleStatus.Offline
                    End Select
                Catch
                    decWeight = 0
                    ssStatus = ScaleStatus.Offline
                End Try

                OnWeightObtained(ssStatus, decWeight)
            Finally
                m_mEnquireMutex?.ReleaseMutex()
            End Try
        End If
    End Sub

    Private Function GetIniValue(strPath As String, strKey As String, Optional strSection As String = Nothing) As String
        Dim strTemp As New StringBuilder(255)

        GetPrivateProfileString(strSection, strKey, String.Empty, strTemp, 255, strPath)

        Return strTemp.ToString
    End Function


    ''' <summary>
    ''' The timer is stopped first so no new poll starts, then the driver closes the pipe, and the
    ''' poll mutex goes last.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not m_blnDisposed Then
            If disposing Then
                m_tEnquireTimer?.Dispose()
                m_tEnquireTimer = Nothing

                m_rsdScaleDriver?.Dispose()
                m_rsdScaleDriver = Nothing

                m_mEnquireMutex?.Dispose()
                m_mEnquireMutex = Nothing
            End If
        End If

        m_blnDisposed = True
    End Sub

End Class
