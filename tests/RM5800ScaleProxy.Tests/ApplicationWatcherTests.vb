<Collection(WindowsFormsThread.COLLECTION)>
Public Class ApplicationWatcherTests

    ''' <summary>
    ''' Starts the point-of-sale stand-in as the README does; a line on its input ends it. Mono names
    ''' its own child processes by their full path, so the stand-in is started one process further down.
    ''' </summary>
    Friend Shared Function StartPointOfSale() As Process
        RunBash("pkill -f PlantControlSystemPOS[.]exe")
        Return Process.Start(New ProcessStartInfo("bash", "-c ""bash stubs/PlantControlSystemPOS/run.sh; true""") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = RepositoryRoot()})
    End Function

    <Fact>
    Public Sub FollowsThePointOfSaleProgram()
        WindowsFormsThread.Run(
            Sub()
                Dim blnStarted, blnStopped As Boolean
                Using awWatcher As New ApplicationWatcher("PlantControlSystemPOS")
                    AddHandler awWatcher.ApplicationStarted, Sub() blnStarted = True
                    AddHandler awWatcher.ApplicationStopped, Sub() blnStopped = True
                    Assert.False(awWatcher.ApplicationRunning)

                    Using pPointOfSale As Process = StartPointOfSale()
                        Assert.True(WaitFor(Function() blnStarted))
                        Assert.True(awWatcher.ApplicationRunning)
                        Using awLater As New ApplicationWatcher("PlantControlSystemPOS")
                            Assert.True(awLater.ApplicationRunning)
                        End Using

                        pPointOfSale.StandardInput.WriteLine()
                        Assert.True(WaitFor(Function() blnStopped))
                        Assert.False(awWatcher.ApplicationRunning)
                    End Using
                End Using
            End Sub)
    End Sub

End Class
