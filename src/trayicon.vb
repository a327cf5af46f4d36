''' <summary>
''' Owns the tray icon and its menu. It raises events instead of acting, and the owner sets
''' Enabled and Active to change the icon.
''' </summary>
Public Class TrayIcon
    Implements IDisposable

#Region "Fields"

    Private Const TRAY_ICON_TEXT As String = "RM5800 Scale Proxy"

#End Region

#Region "Events"

    ''' <summary>
    ''' Event raised when user clicks settings menu item or taskbar icon
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Event SettingsClicked(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Event raised when user clicks enable/disable item
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Event EnableDisableClicked(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Event raised when the user clicks exit
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Event ExitClicked(sender As Object, e As EventArgs)

#End Region

#Region "Private fields"

    Private WithEvents m_niTrayIcon As NotifyIcon
    Private WithEvents m_mnuSettings As ToolStripMenuItem
    Private WithEvents m_mnuEnableDisable As ToolStripMenuItem
    Private WithEvents m_mnuExit As ToolStripMenuItem

    Private m_blnEnabled As Boolean
    Private m_blnApplicationStopped As Boolean
    Private m_blnActive As Boolean

#End Region

#Region "Dispose pattern fields"

    Private m_blnDisposed As Boolean

#End Region

#Region "Properties"

    Public Property Enabled As Boolean
        Get
            Return Me.m_blnEnabled
        End Get
        Set(value As Boolean)
            ' The icon and menu are updated only on a change. Because the setter touches them,
            ' set it from the UI thread.
            If Me.m_blnEnabled <> value Then
                Me.m_blnEnabled = value
                Me.UpdateIcon()
            End If
        End Set
    End Property

    Public Property ApplicationStopped As Boolean
        Get
            Return Me.m_blnApplicationStopped
        End Get
        Set(value As Boolean)
            If Me.m_blnApplicationStopped <> value Then
                Me.m_blnApplicationStopped = value
                Me.UpdateIcon()
            End If
        End Set
    End Property

    Public Property Active As Boolean
        Get
            Return Me.m_blnActive
        End Get
        Set(value As Boolean)
            If Me.m_blnActive <> value Then
                Me.m_blnActive = value
                Me.UpdateIcon()
            End If
        End Set
    End Property

#End Region

#Region "Methods"

    Public Sub New()
        Dim cmContextMenu As New ContextMenuStrip

        Me.m_mnuSettings = New ToolStripMenuItem
        Me.m_mnuSettings.Text = "&Settings..."
        ' Bold matches a double-click on the icon, which raises the same SettingsClicked
        ' event.
        Me.m_mnuSettings.Font = New Font(Me.m_mnuSettings.Font, FontStyle.Bold)  'Make it bold
        cmContextMenu.Items.Add(Me.m_mnuSettings)

        cmContextMenu.Items.Add(New ToolStripSeparator())

        Me.m_mnuEnableDisable = New ToolStripMenuItem
        ' UpdateIcon in the constructor replaces this text at once, with "Enable" because
        ' Enabled starts False.
        Me.m_mnuEnableDisable.Text = "&Disable"
        cmContextMenu.Items.Add(Me.m_mnuEnableDisable)

        cmContextMenu.Items.Add(New ToolStripSeparator())

        Me.m_mnuExit = New ToolStripMenuItem
        Me.m_mnuExit.Text = "E&xit"
        cmContextMenu.Items.Add(Me.m_mnuExit)

        Me.m_niTrayIcon = New NotifyIcon
        Me.m_niTrayIcon.ContextMenuStrip = cmContextMenu
        Me.m_niTrayIcon.Text = TRAY_ICON_TEXT
        ' The same icon UpdateIcon picks for the starting state of both flags False.
        Me.m_niTrayIcon.Icon = My.Resources.IconRedPause
        Me.m_niTrayIcon.Visible = True

        Me.UpdateIcon()
    End Sub

    Private Sub m_niTrayIcon_DoubleClick(sender As Object, e As EventArgs) Handles m_niTrayIcon.DoubleClick
        RaiseEvent SettingsClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub m_mnuSettings_Click(sender As Object, e As EventArgs) Handles m_mnuSettings.Click
        RaiseEvent SettingsClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub m_mnuEnableDisable_Click(sender As Object, e As EventArgs) Handles m_mnuEnableDisable.Click
        RaiseEvent EnableDisableClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub m_mnuExit_Click(sender As Object, e As EventArgs) Handles m_mnuExit.Click
        RaiseEvent ExitClicked(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Enabled chooses Play or Pause, and Active chooses Green or Red. The menu text names the
    ''' action that clicking would take.
    ''' </summary>
    Private Sub UpdateIcon()
        If Me.m_blnEnabled Then
            If Me.m_blnActive Then
                Me.m_niTrayIcon.Icon = My.Resources.IconGreenPlay
            Else
                Me.m_niTrayIcon.Icon = My.Resources.IconRedPlay
            End If
            Me.m_mnuEnableDisable.Text = "Disable"
        Else
            If Me.m_blnActive Then
                Me.m_niTrayIcon.Icon = My.Resources.IconGreenPause
            Else
                Me.m_niTrayIcon.Icon = My.Resources.IconRedPause
            End If
            Me.m_mnuEnableDisable.Text = "Enable"
        End If
    End Sub

#End Region

#Region "Dispose pattern"

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not m_blnDisposed Then
            If disposing AndAlso Me.m_niTrayIcon IsNot Nothing Then
                ' Hidden before disposal so the icon leaves the tray immediately.
                Me.m_niTrayIcon.Visible = False

                ' Removed from the last item to the first so the remaining indices stay valid
                ' while each item is disposed.
                For intIndex As Integer = Me.m_niTrayIcon.ContextMenuStrip.Items.Count - 1 To 0 Step -1
                    Dim tsiItem As ToolStripItem = Me.m_niTrayIcon.ContextMenuStrip.Items.Item(intIndex)
                    Me.m_niTrayIcon.ContextMenuStrip.Items.RemoveAt(intIndex)
                    tsiItem.Dispose()
                Next

                Me.m_niTrayIcon.ContextMenuStrip.Dispose()
                Me.m_niTrayIcon.Dispose()
                Me.m_niTrayIcon = Nothing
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
