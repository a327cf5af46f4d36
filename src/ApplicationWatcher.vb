''' <summary>
''' Looks for a running process of the given name once a POLL_INTERVAL. A Windows Forms timer does
''' the polling, so ApplicationStarted and ApplicationStopped are raised on the thread that created
''' the watcher.
''' </summary>
Public Class ApplicationWatcher
    Implements IDisposable

#Region "Fields"

    ''' <summary>
    ''' Milliseconds between two looks for the process.
    ''' </summary>
    Private Const POLL_INTERVAL As Integer = 1000

#End Region

#Region "Events"

    ''' <summary>
    ''' Event raised when the process appears
    ''' </summary>
    Public Event ApplicationStarted(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Event raised when the process is gone
    ''' </summary>
    Public Event ApplicationStopped(sender As Object, e As EventArgs)

#End Region

#Region "Private fields"

    Private WithEvents m_tTimer As Timer

    Private m_strProcessName As String
    Private m_blnApplicationRunning As Boolean

#End Region

#Region "Dispose pattern fields"

    Private m_blnDisposed As Boolean

#End Region

#Region "Properties"

    Public ReadOnly Property ApplicationRunning As Boolean
        Get
            Return Me.m_blnApplicationRunning
        End Get
    End Property

#End Region

#Region "Methods"

    Public Sub New(strProcessName As String)
        Me.m_strProcessName = strProcessName
        ' Looked up once here, so ApplicationRunning is right before the first tick.
        Me.m_blnApplicationRunning = Me.IsApplicationRunning()

        Me.m_tTimer = New Timer With {.Interval = POLL_INTERVAL, .Enabled = True}
    End Sub

    Private Function IsApplicationRunning() As Boolean
        Return Process.GetProcessesByName(Me.m_strProcessName).Length > 0
    End Function

    Private Sub m_tTimer_Tick(sender As Object, e As EventArgs) Handles m_tTimer.Tick
        ' The events are raised only on a change.
        Dim blnRunning As Boolean = Me.IsApplicationRunning()
        If blnRunning = Me.m_blnApplicationRunning Then Return

        Me.m_blnApplicationRunning = blnRunning
        If blnRunning Then
            RaiseEvent ApplicationStarted(Me, EventArgs.Empty)
        Else
            RaiseEvent ApplicationStopped(Me, EventArgs.Empty)
        End If
    End Sub

#End Region

#Region "Dispose pattern"

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not m_blnDisposed Then
            If disposing AndAlso Me.m_tTimer IsNot Nothing Then
                Me.m_tTimer.Dispose()
                Me.m_tTimer = Nothing
            End If

            m_blnDisposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
    End Sub

#End Region

End Class
