''' <summary>
''' Checks ScaleEmulator in three ways. It checks the bytes of a frame in each output format, built
''' by the private GetScaleDataBytes on an object made without its constructor. It checks the frames
''' the emulator keeps writing to a port, read back from the port's other end. It checks the
''' watchdog opening a port that was missing at first or failed later. Ports come from the
''' serial-port.sh script, and the watchdog test runs on the shared Windows Forms thread so the
''' emulator's posted events reach it.
''' </summary>
<Collection(WindowsFormsThread.COLLECTION)>
Public Class ScaleEmulatorTests

    <Theory>
    <InlineData(OutputFormat.Standard, 1.25, ScaleStatus.Valid, "@B\r001.250\r400.000\r\n")>
    <InlineData(OutputFormat.Standard, -2.25, ScaleStatus.Valid, "@F\r0-02.250\r400.000\r\n")>
    <InlineData(OutputFormat.Standard, 0, ScaleStatus.Underflow, "@t\r0    UF\r400.000\r\n")>
    <InlineData(OutputFormat.Standard, 0, ScaleStatus.Overflow, "@h\r0    OF\r400.000\r\n")>
    <InlineData(OutputFormat.SingleLine, 1.25, ScaleStatus.Valid, "ST,NT,+0001.25  kg\r\n")>
    <InlineData(OutputFormat.SingleLine, -2.25, ScaleStatus.Valid, "ST,NT,-0002.25  kg\r\n")>
    <InlineData(OutputFormat.SingleLine, 0, ScaleStatus.Underflow, "ST,NT,+0000.00  kg\r\n")>
    <InlineData(OutputFormat.SingleLine, 0, ScaleStatus.Overflow, "ST,NT,+0000.00  kg\r\n")>
    Public Sub BuildsTheFrameOfEachFormat(ofFormat As OutputFormat, dblWeight As Double, ssStatus As ScaleStatus, strFrame As String)
        ' GetUninitializedObject skips the constructor, so building a frame opens no port.
        Dim objEmulator As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ScaleEmulator))
        Dim abytFrame As Byte() = CallMember(objEmulator, "GetScaleDataBytes", CDec(dblWeight), 0D, True, ssStatus, ofFormat)

        ' VB strings have no escapes, so the \r and \n written in the InlineData are turned into
        ' real CR and LF here.
        Assert.Equal(strFrame.Replace("\r", vbCr).Replace("\n", vbLf), Text.Encoding.ASCII.GetString(abytFrame))
    End Sub

    <Fact>
    Public Sub WritesFramesOfTheLastWeightFiveTimesASecond()
        Dim strReadEnd As String = MakeSerialPort("/dev/ttyS10")

        Using seEmulator As New ScaleEmulator("/dev/ttyS10", OutputFormat.Standard)
            seEmulator.UpdateWeight(1.25D, ScaleStatus.Valid)
            Dim strOutput As String = ReadSerial(strReadEnd, 2000)

            ' CountOf takes the text's length minus its length with every frame removed, then
            ' divides by the frame's length. At five frames a second, a 2000 ms read gives about
            ' ten, and 7 to 13 leaves room for timing.
            Assert.InRange(CountOf(strOutput, $"@B{vbCr}001.250{vbCr}400.000{vbCr}{vbLf}"), 7, 13)
        End Using
    End Sub

    <Fact>
    Public Sub WatchdogOpensAPortThatAppearedLaterOrFailed()
        WindowsFormsThread.Run(
            Sub()
                ' The [2] in the pattern keeps pkill from matching the bash command line that
                ' carries the pattern itself; the sleep gives the killed link time to go.
                RunBash("pkill -f link=/dev/ttyS1[2],raw; sleep 0.3")
                Try
                    Using seEmulator As New ScaleEmulator("/dev/ttyS12", OutputFormat.SingleLine)
                        Assert.False(seEmulator.Active)

                        Dim strReadEnd As String = MakeSerialPort("/dev/ttyS12")
                        seEmulator.OnWatchdog()

                        Assert.True(WaitFor(Function() seEmulator.Active))
                        ' No weight has been given to this emulator, so its frames show zero.
                        Assert.Contains("ST,NT,+0000.00  kg", ReadSerial(strReadEnd, 600))

                        ' A port that fails while frames are written is let go at once, and opened again.
                        RunBash("pkill -f link=/dev/ttyS1[2],raw; sleep 0.3")
                        Assert.True(WaitFor(Function() Not seEmulator.Active, 1000))
                        strReadEnd = MakeSerialPort("/dev/ttyS12")
                        seEmulator.OnWatchdog()

                        Assert.True(WaitFor(Function() seEmulator.Active))
                        Assert.Contains("ST,NT,+0000.00  kg", ReadSerial(strReadEnd, 600))
                    End Using
                Finally
                    RunBash("pkill -f link=/dev/ttyS1[2],raw")
                End Try
            End Sub)
    End Sub

End Class
