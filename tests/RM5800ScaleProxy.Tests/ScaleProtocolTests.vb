''' <summary>
''' The Overlay's scale driver and packetizer against a pipe peer that plays the scale service.
''' </summary>
Public Class ScaleProtocolTests

    ''' <summary>
    ''' Control characters of the packets, as the tests build and expect them.
    ''' </summary>
    Private Const EOT As Char = ChrW(4), ENQ As Char = ChrW(5), STX As Char = ChrW(2), ETX As Char = ChrW(3)
    Private Const ACK As Char = ChrW(6), ESC As Char = ChrW(&H1B), NAK As Char = ChrW(&H15)

    Private Shared ReadOnly ms_tOverlay As Type = GetType(ScaleWedderburnRM5800Overlay)

    ''' <summary>
    ''' Answers each request that it reads with the next reply, and keeps the requests.
    ''' </summary>
    Private Class ScalePeer
        Public ReadOnly Name As String
        ''' <summary>
        ''' Filled on the server thread, and read by the tests only after Finish has joined that
        ''' thread.
        ''' </summary>
        Public ReadOnly Requests As New List(Of String)
        Private ReadOnly m_thrServer As Threading.Thread

        Public Sub New(ParamArray astrReplies() As String)
            ' A new pipe name for each peer keeps tests from reaching each other's pipes.
            Me.New(NewPipeName(), astrReplies)
        End Sub

        Public Sub New(strName As String, astrReplies As String())
            Name = strName
            ' The pipe is made here, before the thread starts, so it exists by the time the driver
            ' connects; it allows one instance.
            Dim nssPipe As New NamedPipeServerStream(Name, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
            m_thrServer = New Threading.Thread(
                Sub()
                    Using nssPipe
                        nssPipe.WaitForConnection()
                        For Each strReply As String In astrReplies
                            ' A request is two bytes unless the second is STX, in which case bytes
                            ' are read up to ETX. So EOT ENQ stays two bytes, while EOT &
                            ' Frame("08") is read as EOT, STX, 0, 8, ETX.
                            Dim strRequest As String = ChrW(nssPipe.ReadByte()) & ChrW(nssPipe.ReadByte())
                            If strRequest.EndsWith(STX) Then
                                Do
                                    strRequest &= ChrW(nssPipe.ReadByte())
                                Loop Until strRequest.EndsWith(ETX)
                            End If
                            Requests.Add(strRequest)
                            ' One reply goes back for each request. If the driver sends fewer
                            ' requests than there are replies, the thread blocks and Finish fails.
                            Dim abytReply As Byte() = Text.Encoding.ASCII.GetBytes(strReply)
                            nssPipe.Write(abytReply, 0, abytReply.Length)
                        Next
                        ' Kept open until the driver disconnects.
                        nssPipe.ReadByte()
                    End Using
                End Sub) With {.IsBackground = True}
            m_thrServer.Start()
        End Sub

        Public Sub Finish()
            ' The thread ends only after every reply is sent and the final ReadByte returns, which
            ' it does once the driver disconnects.
            Assert.True(m_thrServer.Join(5000))
        End Sub
    End Class

    Private Shared Function NewPipeName() As String
        Return "rm5800test" & Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>
    ''' Makes a pipe of the name, has the client connect to it and returns the server end.
    ''' </summary>
    Private Shared Function Serve(strName As String, actConnect As Action) As NamedPipeServerStream
        ' Waiting starts before the client connects, and EndWaitForConnection blocks until it has,
        ' so the end returned is connected.
        Dim nssPipe As New NamedPipeServerStream(strName, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
        Dim arWait As IAsyncResult = nssPipe.BeginWaitForConnection(Nothing, Nothing)
        actConnect()
        nssPipe.EndWaitForConnection(arWait)
        Return nssPipe
    End Function

    Private Shared Function NewDriver(strName As String) As Object
        ' The driver is a non-public nested type, made with the pipe name as its one argument.
        Return Activator.CreateInstance(ms_tOverlay.GetNestedType("RM5800ScaleDriver", BindingFlags.NonPublic), strName)
    End Function

    Private Shared Function Frame(ParamArray astrFields() As String) As String
        ' Frame("03", "000199", "0015") gives STX 03 ESC 000199 ESC 0015 ETX.
        Return STX & String.Join(ESC, astrFields) & ETX
    End Function

    ''' <summary>
    ''' Connects a driver to the peer, calls one of its methods, then disconnects it.
    ''' </summary>
    Private Shared Function RunDriver(spPeer As ScalePeer, strMethod As String, ParamArray aobjArgs() As Object) As Object
        Dim objDriver As Object = NewDriver(spPeer.Name)
        Try
            CallMember(objDriver, "Connect")
            Return CallMember(objDriver, strMethod, aobjArgs)
        Finally
            ' Disposing the driver disconnects it, which ends the peer's last read so Finish can
            ' join; Requests is complete afterwards.
            DirectCast(objDriver, IDisposable).Dispose()
            spPeer.Finish()
        End Try
    End Function

    Private Shared Function SetValuesRequest(strPrice As String, strTare As String) As String
        Return EOT & Frame("03", strPrice, strTare)
    End Function

    <Fact>
    Public Sub ReadScaleTakesWeightInThousandthsAndPricesInHundredths()
        ' Weight is in thousandths and prices in hundredths: "1250" reads as 1.25, "399" as 3.99
        ' and "499" as 4.99. The field "3" is not checked.
        Dim spPeer As New ScalePeer(Frame("02", "3", "1250", "399", "499"))
        Dim objData As Object = RunDriver(spPeer, "ReadScale")

        Assert.Equal(EOT & ENQ, spPeer.Requests.Single())
        Assert.Equal("OK", GetMember(objData, "Status").ToString())
        Assert.Equal(1.25D, GetMember(objData, "Weight"))
        Assert.Equal(3.99D, GetMember(objData, "UnitPrice"))
        Assert.Equal(4.99D, GetMember(objData, "TotalPrice"))
    End Sub

    <Theory>
    <InlineData("20", "Unstable")>
    <InlineData("31", "Negative")>
    <InlineData("32", "Overload")>
    <InlineData("13", "GeneralFailure")>
    Public Sub ReadScaleAsksForRecord8AfterANakAndMapsItsCode(strCode As String, strStatus As String)
        ' A NAK to EOT ENQ must make the driver ask for record 08, whose code sets the status as
        ' the inline data pairs them.
        Dim spPeer As New ScalePeer(NAK, Frame("08", strCode))
        Dim objData As Object = RunDriver(spPeer, "ReadScale")

        Assert.Equal({EOT & ENQ, EOT & Frame("08")}, spPeer.Requests)
        Assert.Equal(strStatus, GetMember(objData, "Status").ToString())
    End Sub

    <Fact>
    Public Sub SetValuesSendsPriceAndTareAndRetriesARejectedTare()
        ' After a NAK and code 12 from record 08, the driver is expected to send zero price and
        ' tare, then the first values again, each answered with ACK. Price 1.99 goes as "000199"
        ' in hundredths, and tare 0.015 as "0015" in thousandths.
        Dim spPeer As New ScalePeer(NAK, Frame("08", "12"), ACK, ACK)
        RunDriver(spPeer, "SetValues", 1.99D, 0.015D)

        Assert.Equal({SetValuesRequest("000199", "0015"), EOT & Frame("08"), SetValuesRequest("000000", "0000"), SetValuesRequest("000199", "0015")}, spPeer.Requests)
    End Sub

    <Fact>
    Public Sub SetValuesThrowsTheMessageOfAnotherCode()
        Dim spPeer As New ScalePeer(NAK, Frame("08", "32"))
        ' Unlike code 12, code 32 is not retried; it is thrown with this message.
        Dim exError As ApplicationException = Assert.Throws(Of ApplicationException)(Sub() RunDriver(spPeer, "SetValues", 0D, 0D))

        Assert.Equal("Scale error setting tare and price: Scale is over range", exError.Message)
    End Sub

    <Fact>
    Public Sub EachPacketLeavesALineInTheLog()
        ' The log folder is removed first, so the file holds only this test's lines.
        If Directory.Exists(SettingsContainer.LogPath) Then Directory.Delete(SettingsContainer.LogPath, True)

        RunDriver(New ScalePeer(ACK), "SetValues", 1.99D, 0.015D)

        ' Control characters are logged by name and other bytes as hex, so record 03 shows as 30
        ' 33 and price 000199 as 30 30 30 31 39 39.
        Assert.Equal({"Send: EOT STX 30 33 ESC 30 30 30 31 39 39 ESC 30 30 31 35 ETX", "Receive: ACK"},
                     File.ReadAllLines(Path.Combine(SettingsContainer.LogPath, "RM5800.log")))
    End Sub

    <Fact>
    Public Sub ADriverWhosePipeDroppedReadsThroughThePipeThatItReopened()
        Dim strName As String = NewPipeName()
        Dim objDriver As Object = NewDriver(strName)
        Dim spPeer As ScalePeer = Nothing
        Try
            Dim objDropped As Object
            ' The server end is closed as soon as the driver connects, which drops its pipe. The
            ' old client object is kept to tell it apart from the one the driver makes next.
            Using nssDropped As NamedPipeServerStream = Serve(strName, Sub() CallMember(objDriver, "Connect"))
                objDropped = GetMember(objDriver, "m_npcPipe")
            End Using
            spPeer = New ScalePeer(strName, {Frame("02", "3", "1250", "399", "499")})
            ' The driver is expected to reconnect on its own within 5 s, with a new pipe client,
            ' once the new peer listens at the same name.
            Assert.True(Threading.SpinWait.SpinUntil(Function() GetMember(objDriver, "m_npcPipe") IsNot objDropped AndAlso GetMember(objDriver, "Connected"), 5000))

            Assert.Equal(1.25D, GetMember(CallMember(objDriver, "ReadScale"), "Weight"))
        Finally
            DirectCast(objDriver, IDisposable).Dispose()
            ' spPeer is Nothing if the test failed before making it.
            spPeer?.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub ThePipeClientKeepsWhatArrivedBeforeThePeerClosedAndIgnoresAReplacedPipe()
        Dim strName As String = NewPipeName()
        Dim intDisconnected As Integer
        Using npcPipe As New NamedPipeClient(strName)
            AddHandler npcPipe.Disconnected, Sub() Threading.Interlocked.Increment(intDisconnected)
            Using nssPipe As NamedPipeServerStream = Serve(strName, Sub() npcPipe.Connect(1000))
                nssPipe.Write({7, 8}, 0, 2)
            End Using
            ' Bytes 7 and 8 were written before the server closed, and must still be readable
            ' after the client sees the disconnect.
            Assert.True(Threading.SpinWait.SpinUntil(Function() Not npcPipe.Connected, 5000))
            Assert.Equal({7, 8}, {npcPipe.ReadByte(1000), npcPipe.ReadByte(1000)})

            ' A pipe that the caller closes and opens again is left open by the old pipe's read.
            Using nssPipe As NamedPipeServerStream = Serve(strName, Sub() npcPipe.Connect(1000))
                ' The caller's own Disconnect followed by a new Connect must not let the old
                ' pipe's pending read close the new pipe; the 300 ms sleep below gives that read
                ' time to do so.
                npcPipe.Disconnect()
            End Using
            Using nssPipe As NamedPipeServerStream = Serve(strName, Sub() npcPipe.Connect(1000))
                Threading.Thread.Sleep(300)
                nssPipe.Write({9}, 0, 1)
                Assert.Equal(9, npcPipe.ReadByte(1000))
                Assert.True(npcPipe.Connected)
                ' Only the peer's close counts as a disconnect; the caller's Disconnect does not
                ' raise the event.
                Assert.Equal(1, intDisconnected)
            End Using
        End Using
    End Sub

End Class
