' The tests share the settings files, Program's fields and the serial ports, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests that use Windows Forms share one thread, made before any of them runs.
''' </summary>
<CollectionDefinition(WindowsFormsThread.COLLECTION)>
Public Class WindowsFormsCollection
    Implements ICollectionFixture(Of WindowsFormsThread)
End Class

''' <summary>
''' One long-lived thread that is the first in the process to use Windows Forms, as Main's thread is
''' in the program: under Mono, Application.Exit ends Application.Run only on that thread, while xunit
''' runs each test on a thread-pool thread of its own choosing.
''' </summary>
Public NotInheritable Class WindowsFormsThread
    Public Const COLLECTION As String = "Windows Forms"
    Private Shared ReadOnly ms_bcWork As New Concurrent.BlockingCollection(Of Action)

    Public Sub New()
        Dim thrWindowsForms As New Threading.Thread(
            Sub()
                For Each actWork As Action In ms_bcWork.GetConsumingEnumerable()
                    actWork()
                Next
            End Sub) With {.IsBackground = True}
        thrWindowsForms.SetApartmentState(Threading.ApartmentState.STA)
        thrWindowsForms.Start()
        ' A control made first, so that Windows Forms and its synchronization context belong to the thread.
        Run(Function() New Control().Handle)
    End Sub

    ''' <summary>
    ''' Runs a test body on the thread and waits for it; an exception that it throws is thrown here.
    ''' </summary>
    Public Shared Sub Run(actBody As Action)
        Dim exError As Exception = Nothing
        Using mreDone As New Threading.ManualResetEventSlim()
            ms_bcWork.Add(
                Sub()
                    Try
                        actBody()
                    Catch ex As Exception
                        exError = ex
                    Finally
                        mreDone.Set()
                    End Try
                End Sub)
            mreDone.Wait()
        End Using
        If exError IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(exError).Throw()
    End Sub
End Class

Friend Module TestHelpers

    Private Const FLAGS As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance

    ''' <summary>
    ''' Reads a private field or property (a WithEvents field is a property) of an object, or of a
    ''' type's shared members when objTarget is a Type.
    ''' </summary>
    Public Function GetMember(objTarget As Object, strName As String) As Object
        Dim tType As Type = If(TypeOf objTarget Is Type, DirectCast(objTarget, Type), objTarget.GetType())
        Dim piProperty As PropertyInfo = tType.GetProperty(strName, FLAGS)
        If piProperty IsNot Nothing Then Return piProperty.GetValue(If(TypeOf objTarget Is Type, Nothing, objTarget))
        Return tType.GetField(strName, FLAGS).GetValue(If(TypeOf objTarget Is Type, Nothing, objTarget))
    End Function

    ''' <summary>
    ''' modGlobals.Settings, which is Friend to the program.
    ''' </summary>
    Public Property Settings As SettingsContainer
        Get
            Return GetMember(GetType(Program).Assembly.GetType("RM5800ScaleProxy.modGlobals"), "Settings")
        End Get
        Set(value As SettingsContainer)
            GetType(Program).Assembly.GetType("RM5800ScaleProxy.modGlobals").GetField("Settings").SetValue(Nothing, value)
        End Set
    End Property

    Public Sub SetProgramMember(strName As String, objValue As Object)
        GetType(Program).GetProperty(strName, FLAGS).SetValue(Nothing, objValue)
    End Sub

    ''' <summary>
    ''' Calls a private method; an exception that the method throws is thrown as it is.
    ''' </summary>
    Public Function CallMember(objTarget As Object, strName As String, ParamArray aobjArgs() As Object) As Object
        Dim tType As Type = If(TypeOf objTarget Is Type, DirectCast(objTarget, Type), objTarget.GetType())
        Try
            Return tType.GetMethod(strName, FLAGS).Invoke(If(TypeOf objTarget Is Type, Nothing, objTarget), aobjArgs)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Pumps Windows Forms messages until the condition holds or the time is up.
    ''' </summary>
    Public Function WaitFor(fnCondition As Func(Of Boolean), Optional intTimeoutMs As Integer = 5000) As Boolean
        Dim swWatch As Stopwatch = Stopwatch.StartNew()
        Do Until fnCondition()
            If swWatch.ElapsedMilliseconds > intTimeoutMs Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    Public Function RunBash(strCommand As String) As String
        Dim psiStart As New ProcessStartInfo("bash", "-c """ & strCommand.Replace("""", "\""") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = RepositoryRoot()}
        Using pBash As Process = Process.Start(psiStart)
            Dim strOutput As String = pBash.StandardOutput.ReadToEnd()
            pBash.WaitForExit()
            Return strOutput
        End Using
    End Function

    Public Function RepositoryRoot() As String
        Dim strPath As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(strPath, "stubs"))
            strPath = Path.GetDirectoryName(strPath.TrimEnd("/"c))
        Loop
        Return strPath
    End Function

    ''' <summary>
    ''' Makes the port with the serial device stand-in and returns the end where its frames are read.
    ''' </summary>
    Public Function MakeSerialPort(strPort As String) As String
        Dim strLine As String = RunBash("bash stubs/serial-port.sh " & strPort).Split({vbLf}, StringSplitOptions.None)(0)
        Return strLine.Substring(strLine.IndexOf("="c) + 1)
    End Function

    Public Function ReadSerial(strReadEnd As String, intMs As Integer) As String
        Return RunBash("timeout " & (intMs / 1000).ToString(Globalization.CultureInfo.InvariantCulture) & " cat " & strReadEnd)
    End Function

    Public Function CountOf(strText As String, strPart As String) As Integer
        Return (strText.Length - strText.Replace(strPart, "").Length) \ strPart.Length
    End Function

End Module
