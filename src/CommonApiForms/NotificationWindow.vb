' A tray-icon form that shows balloon notifications and passes tray interactions on to its owner
' through events. Each Notify call stores the title, message and icon in the Current properties,
' then shows a 12-second balloon. Clicking the balloon raises BaloonClicked with the stored title
' and message, and double-clicking the icon raises IconDoubleClicked. Closing the form hides the
' tray icon.
Imports System.Drawing.SystemIcons
Imports System.Windows.Forms
Public Class NotificationWindow
    Public Delegate Sub BaloonClickedEventHandler(Title As String, Message As String)
    Public Event BaloonClicked As BaloonClickedEventHandler
    Public Delegate Sub IconDoubleClickedEventHandler()
    Public Event IconDoubleClicked As IconDoubleClickedEventHandler
    Public Delegate Function requestHandler(message As String, title As String) As String

    Public Property _externalHandler As requestHandler

    Public Sub Notify(Message As String, Title As String)
        CurrentMessage = Message
        CurrentTitle = Title
        CurrentIcon = ToolTipIcon.Info
        ' The timeout is given in milliseconds, so 12000 requests 12 seconds.
        NotifyIcon1.ShowBalloonTip(12000, Title, Message, ToolTipIcon.Info)
    End Sub
    Public Sub Notify(Message As String, Title As String, Icon As ToolTipIcon)
        CurrentMessage = Message
        CurrentTitle = Title
        CurrentIcon = Icon
        NotifyIcon1.ShowBalloonTip(12000, Title, Message, Icon)
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Notify("Application will close.", "Installer", ToolTipIcon.Info)
        Me.Close()
        ' Closing the form alone leaves the message loop running; Exit also ends the application.
        System.Windows.Forms.Application.Exit()
    End Sub

    Private Sub NotifyIcon1_DoubleClick(sender As Object, e As EventArgs) Handles NotifyIcon1.DoubleClick
        RaiseEvent IconDoubleClicked()
    End Sub

    Private Sub NotifyIcon1_BalloonTipClicked(sender As Object, e As EventArgs) Handles NotifyIcon1.BalloonTipClicked
        ' Only the most recent Notify values are kept, so clicking an older balloon still reports
        ' the latest title and message.
        RaiseEvent BaloonClicked(CurrentTitle, CurrentMessage)
    End Sub

    Private Sub NotifyIcon1_BalloonTipClosed(sender As Object, e As EventArgs) Handles NotifyIcon1.BalloonTipClosed

    End Sub

    Private Sub NotifyIcon1_BalloonTipShown(sender As Object, e As EventArgs) Handles NotifyIcon1.BalloonTipShown

    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick

    End Sub

    Private Sub NotificationWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Hidden so the icon does not stay in the notification area after the form closes.
        NotifyIcon1.Visible = False
    End Sub

    Private Sub NotificationWindow_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Overwritten by each Notify call and read when the balloon is clicked.
    ''' </summary>
    Public Property CurrentMessage As String = ""

    Public Property CurrentTitle As String = ""
    Public Property CurrentIcon As ToolTipIcon = ToolTipIcon.Info

    Public Sub SetNotifyIcon(icon As Icon)
        Me.NotifyIcon1.Icon = icon
    End Sub
    Public Sub SetNotifyIconTitle(title As String)
        Me.Text = title
        Me.NotifyIcon1.Text = title
    End Sub
    Public Sub New(menuItems As ToolStripItemCollection)
        ' This call is required by the designer.
        InitializeComponent()
        ' Information is SystemIcons.Information, brought in by the Imports, and is the icon until
        ' SetNotifyIcon replaces it.
        NotifyIcon1.Icon = Information

        ' Add any initialization after the InitializeComponent() call.
        ContextMenuStrip1.Items.Clear()

        ' Adding an item takes it out of its old owner's collection, so menuItems is copied first.
        For Each item In menuItems.Cast(Of ToolStripItem)().ToArray()
            ContextMenuStrip1.Items.Add(item)
        Next
    End Sub
    ''' <summary>
    ''' Keeps whatever context menu items the designer defines.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
End Class
