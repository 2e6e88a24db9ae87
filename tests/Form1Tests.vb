Imports System.Net.Http
Imports Google.Apis.Gmail.v1
Imports Google.Apis.Http
Imports Microsoft.Win32
Imports thongbao_gmail

Public Class Form1Tests

    Public Sub New()
        Account(Nothing)
        For Each message In Directory.GetFiles(Mailbox)
            File.Delete(message)
        Next
    End Sub

    <Fact>
    Public Sub StartsOnTheLoginPanelWithoutAStoredToken()
        Dim form = Start()
        Assert.Equal("Thông báo có thư mới", form.Text)
        Assert.True(Shown(form, "pnlLogin"))
        Assert.False(Shown(form, "pnlMain"))
        Finish(form)
    End Sub

    <Fact>
    Public Sub StartsSignedInWithAStoredToken()
        Account("me@example.com")
        Dim form As New Form1()
        Assert.Empty(Boxes(AddressOf form.Show))
        Assert.True(Shown(form, "pnlMain"))
        Assert.False(Shown(form, "pnlLogin"))
        Finish(form)
    End Sub

    <Fact>
    Public Sub SignInShowsTheAddressAndTheMainPanel()
        Dim form = Start()
        Account("me@example.com")
        Assert.Empty(Boxes(AddressOf Field(Of Button)(form, "btnLogin").PerformClick))
        Assert.Equal("Email: me@example.com", Field(Of Label)(form, "lblEmail").Text)
        Assert.True(Shown(form, "pnlMain"))
        Assert.False(Shown(form, "pnlLogin"))
        Finish(form)
    End Sub

    <Fact>
    Public Sub SignInFailuresShowTheirBoxAndStayOnTheLoginPanel()
        Dim form = Start()
        Account("me@example.com", credentials:=False)
        Assert.Equal({"Lỗi: Không tìm thấy credentials.json"}, Boxes(AddressOf Field(Of Button)(form, "btnLogin").PerformClick))
        ' A token the server refuses.
        Account("me@example.com")
        File.Delete(Path.Combine(Folder, "tokens.txt"))
        Dim refused = Boxes(AddressOf Field(Of Button)(form, "btnLogin").PerformClick)
        Assert.StartsWith("Lỗi đăng nhập Gmail: ", Assert.Single(refused))
        Assert.True(Shown(form, "pnlLogin"))
        Finish(form)
    End Sub

    <Fact>
    Public Sub NewUnreadMailOpensOnePopupOnce()
        Account("me@example.com")
        Dim form = Start()
        Assert.Empty(Tick(form))
        Drop("newest", "Alice <alice@example.com>", "Xin chào", TimeSpan.FromMinutes(1), "Inbox,Unread")
        Dim popup = Assert.Single(Tick(form))
        Assert.Equal("Alice <alice@example.com>", Field(Of Label)(popup, "lblFrom").Text)
        Assert.Equal("Xin chào", Field(Of Label)(popup, "lblSubject").Text)
        Assert.Equal("newest", popup.MailId)
        Assert.Empty(Tick(form))
        Finish(form)
    End Sub

    <Fact>
    Public Sub AFailedFetchShowsItsErrorAndTheMailPopsUpOnTheNextTick()
        Account("me@example.com")
        Dim form = Start()
        Dim offline As New Offline()
        Field(Of GmailService)(form, "service").HttpClient.MessageHandler.AddExecuteInterceptor(offline)
        Drop("newest", "Alice <alice@example.com>", "Xin chào", TimeSpan.FromMinutes(1), "Inbox,Unread")
        Assert.Empty(Tick(form))
        Dim balloon = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.GetType().Name = "BalloonWindow")
        Assert.Equal("Lỗi kiểm tra Gmail: Mất kết nối", Field(Of String)(balloon, "title") & ": " & Field(Of String)(balloon, "text"))
        offline.Down = False
        Assert.Equal("newest", Assert.Single(Tick(form)).MailId)
        Finish(form)
    End Sub

    ''' <summary>Fails the fetch of a message's details, as a dropped connection does.</summary>
    Private Class Offline
        Implements IHttpExecuteInterceptor
        Public Down As Boolean = True
        Public Function InterceptAsync(request As HttpRequestMessage, cancellationToken As Threading.CancellationToken) As Task Implements IHttpExecuteInterceptor.InterceptAsync
            If Down AndAlso request.RequestUri.AbsolutePath.Contains("/messages/") Then Throw New HttpRequestException("Mất kết nối")
            Return Task.FromResult(0)
        End Function
    End Class

    <Fact>
    Public Sub ReadOrOlderMailOpensNoPopup()
        Account("me@example.com")
        Dim form = Start()
        Drop("read", "Bob <bob@example.com>", "Read", TimeSpan.FromMinutes(1), "Inbox")
        Drop("old", "Bob <bob@example.com>", "Old", TimeSpan.FromDays(2), "Inbox,Unread")
        Assert.Empty(Tick(form))
        Finish(form)
    End Sub

    <Fact>
    Public Sub TrayHidesShowsAndExits()
        Account("me@example.com")
        Dim form = Start()
        Field(Of Button)(form, "btnMinimize").PerformClick()
        Assert.False(form.Visible)
        Dim menu = Field(Of NotifyIcon)(form, "notify").ContextMenuStrip.Items
        menu(0).PerformClick()
        Assert.True(form.Visible)
        form.Close()
        Assert.False(form.Visible)
        Assert.False(form.IsDisposed)
        menu(0).PerformClick()
        menu(2).PerformClick()
        ' Lets the quit that Application.Exit posts end here, not in a later test's message box.
        Application.DoEvents()
        Assert.True(form.IsDisposed)
        Finish(form)
    End Sub

    <Fact>
    Public Sub StartWithWindowsWritesAndDeletesTheRunValue()
        Dim form = Start()
        Dim run = "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Run"
        Field(Of CheckBox)(form, "chkStartup").Checked = True
        Assert.Equal(Application.ExecutablePath, Registry.GetValue(run, "GmailNotification", Nothing))
        Dim again = Start()
        Assert.True(Field(Of CheckBox)(again, "chkStartup").Checked)
        Field(Of CheckBox)(form, "chkStartup").Checked = False
        Assert.Null(Registry.GetValue(run, "GmailNotification", Nothing))
        Finish(again)
        Finish(form)
    End Sub

    <Fact>
    Public Sub ChangeAccountSignsOutAndRestartsOnTheLoginPanel()
        ' Application.Restart relaunches the process's own command line, so the built program runs
        ' as its own process here, driven through the display.
        Account("me@example.com")
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "thongbaogmail.exe")
        Using program = Process.Start(New ProcessStartInfo("mono", $"""{exe}""") With {.UseShellExecute = False})
            ' xdotool matches the names Mono writes in Latin-1, so its patterns keep to ASCII.
            Dim change = Xdo("search --sync --onlyvisible --name ""kho.+n$""")
            Xdo($"mousemove --window {change} 5 5 click 1")
            Assert.Equal("Thông báo", Xdo("search --sync --onlyvisible --name ""^Th.+ng b.+o$"" getwindowname"))
            Xdo("key Return")
            Assert.True(program.WaitForExit(10000))
        End Using
        Try
            Assert.Equal("Đăng nhập Google", Xdo("search --sync --onlyvisible --name ""Google$"" getwindowname"))
            Assert.Equal("", Xdo("search --onlyvisible --name ""kho.+n$"""))
            Assert.False(Directory.Exists(TokenPath))
        Finally
            Process.Start("pkill", $"-f ""{exe}""").WaitForExit()
        End Try
    End Sub

End Class
