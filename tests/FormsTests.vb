Imports System.Reflection
Imports System.Windows.Forms
Imports CommonApi.Forms

Public Class FormsTests
    ''' <summary>
    ''' Tray clicks can't be made in a test. This invokes NotifyIcon's non-public instance method of
    ''' the given name, with EventArgs.Empty as its one argument, so the icon's events fire from
    ''' code.
    ''' </summary>
    Private Shared Sub Raise(icon As NotifyIcon, handler As String)
        GetType(NotifyIcon).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(icon, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub OpensWithTrayIconAndTheDesignerMenuOrTheItemsHandedIn()
        Dim iconDisposed = False
        Using window As New NotificationWindow
            AddHandler window.NotifyIcon1.Disposed, Sub() iconDisposed = True
            Assert.True(window.NotifyIcon1.Visible)
            Assert.NotNull(window.NotifyIcon1.Icon)
            ' With no items handed in, the menu holds the designer's two items in this order.
            Assert.Equal({"Services", "Exit"}, window.ContextMenuStrip1.Items.Cast(Of ToolStripItem).Select(Function(z) z.Text))
        End Using
        Assert.True(iconDisposed)
        Dim strip As New ContextMenuStrip
        strip.Items.Add("Open")
        strip.Items.Add("Quit")
        ' When a ToolStripItemCollection is handed in, the window's menu shows those items in
        ' place of the designer's, keeping their order.
        Using window As New NotificationWindow(strip.Items)
            Assert.Equal({"Open", "Quit"}, window.ContextMenuStrip1.Items.Cast(Of ToolStripItem).Select(Function(z) z.Text))
        End Using
    End Sub

    <Fact>
    Public Sub NotifyKeepsTheBalloonAndAClickReportsIt()
        Using window As New NotificationWindow
            Dim clicked As String = Nothing
            Dim doubleClicks = 0
            AddHandler window.BaloonClicked, Sub(title, message) clicked = title & "|" & message
            AddHandler window.IconDoubleClicked, Sub() doubleClicks += 1
            ' Without an icon argument, Notify uses ToolTipIcon.Info.
            window.Notify("Card inserted", "Reader")
            Assert.Equal(ToolTipIcon.Info, window.CurrentIcon)
            window.Notify("Card removed", "Reader 2", ToolTipIcon.Warning)
            ' Notify takes the message first and the title second. The second call replaces the
            ' values kept from the first.
            Assert.Equal({"Card removed", "Reader 2"}, {window.CurrentMessage, window.CurrentTitle})
            Assert.Equal(ToolTipIcon.Warning, window.CurrentIcon)
            Raise(window.NotifyIcon1, "OnBalloonTipClicked")
            Raise(window.NotifyIcon1, "OnDoubleClick")
            ' A balloon click reports the title, then the message, of the latest Notify, which
            ' this test joins as "Reader 2|Card removed".
            Assert.Equal("Reader 2|Card removed", clicked)
            Assert.Equal(1, doubleClicks)
        End Using
    End Sub

    <Fact>
    Public Sub SetNotifyIconAndTitle()
        Using window As New NotificationWindow
            Dim icon = Drawing.SystemIcons.Warning
            window.SetNotifyIcon(icon)
            window.SetNotifyIconTitle("Reader ready")
            Assert.Same(icon, window.NotifyIcon1.Icon)
            ' One title call sets both the window's Text and the icon's tooltip text.
            Assert.Equal({"Reader ready", "Reader ready"}, {window.Text, window.NotifyIcon1.Text})
        End Using
    End Sub

    <Fact>
    Public Sub ExitNotifiesClosesAndHidesTheIcon()
        Dim window As New NotificationWindow
        window.Show()
        window.ExitToolStripMenuItem.PerformClick()
        ' Before hiding the icon, Exit leaves a last notification with the message "Application
        ' will close." and the title "Installer".
        Assert.Equal({"Application will close.", "Installer"}, {window.CurrentMessage, window.CurrentTitle})
        Assert.False(window.NotifyIcon1.Visible)
        Assert.True(window.IsDisposed)
    End Sub
End Class
