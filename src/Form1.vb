' Watches a Gmail inbox from the system tray. On load it builds a login panel and a main panel in
' code, then signs in straight away if a saved token folder exists under the user's application
' data, or shows the login panel if not. Sign-in reads credentials.json beside the executable,
' gets read-only Gmail access, shows the account address and starts a 30-second timer. Each tick
' fetches the newest unread message from the last day and, if its id is new, shows a FrmMailToast.
' Closing only hides the window, switching account deletes the token and restarts, and a checkbox
' sets a per-user startup entry.
Imports Google.Apis.Auth.OAuth2
Imports Google.Apis.Gmail.v1
Imports Google.Apis.Gmail.v1.Data
Imports Google.Apis.Services
Imports Google.Apis.Util.Store
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

Public Class Form1

    ''' <summary>
    ''' Stays Nothing until LoginGoogle succeeds and is reset to Nothing by BtnChange_Click;
    ''' CheckGmail returns early while it is Nothing.
    ''' </summary>
    Private service As GmailService
    ''' <summary>
    ''' This is a Windows Forms timer, so Tick runs on the UI thread and CheckGmail can create forms
    ''' directly. Only LoginGoogle starts it.
    ''' </summary>
    Dim timerCheck As New System.Windows.Forms.Timer()
    ''' <summary>
    ''' Holds the id of the newest unread message that has already been shown. It starts empty, so
    ''' the first message found after start-up always gets a toast.
    ''' </summary>
    Dim lastMessageId As String = ""
    ''' <summary>
    ''' Stays visible for the life of the form. It carries the tray menu and the balloon messages
    ''' for minimize, close and check errors.
    ''' </summary>
    Private notify As New NotifyIcon()
    Private pnlLogin As New Panel()
    Private pnlMain As New Panel()
    Private btnLogin As New Button()
    Private btnChange As New Button()
    Private btnMinimize As New Button()
    Private lblTitle As New Label()
    Private lblStatus As New Label()
    Private lblEmail As New Label()
    Private chkStartup As New CheckBox()
    ''' <summary>
    ''' The layout is built and the tray is set up before a panel is chosen, because ShowLoginPanel
    ''' and LoginGoogle toggle panels that BuildUI creates. The only test for an earlier sign-in is
    ''' whether the token folder exists; its contents are checked only when LoginGoogle authorizes.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = "Thông báo có thư mới"
        Width = 430
        Height = 300
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        BackColor = Color.White

        BuildUI()
        SetupTray()

        ' LoginGoogle and BtnChange_Click rebuild this same path, so all three must match for a
        ' saved sign-in to be found and removed.
        Dim tokenPath =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                     "GmailNotification\token_gmail")

        If IO.Directory.Exists(tokenPath) Then
            LoginGoogle()
        Else
            ShowLoginPanel()
        End If

    End Sub

    ''' <summary>
    ''' Every control is placed at fixed pixel positions. Both panels fill the form and are stacked,
    ''' so the Visible flags set by the show methods decide which one appears.
    ''' </summary>
    Private Sub BuildUI()
        ' ===== Panel đăng nhập =====
        lblTitle.Text = "Thông báo có thư mới"
        lblTitle.Font = New Font("Segoe UI Semibold", 18, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(30, 30, 30)
        lblTitle.Left = 35
        lblTitle.Top = 25
        lblTitle.Width = 350
        lblTitle.Height = 40

        pnlLogin.Dock = DockStyle.Fill
        pnlLogin.BackColor = Color.White

        lblStatus.Text = "Chưa đăng nhập Gmail"
        lblStatus.Font = New Font("Segoe UI", 11)
        lblStatus.ForeColor = Color.FromArgb(100, 100, 100)
        lblStatus.Left = 35
        lblStatus.Top = 85
        lblStatus.Width = 350
        lblStatus.Height = 30

        btnLogin.Text = "Đăng nhập Google"
        btnLogin.Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold)
        btnLogin.BackColor = Color.FromArgb(0, 120, 215)
        btnLogin.ForeColor = Color.White
        btnLogin.FlatStyle = FlatStyle.Flat
        btnLogin.Left = 35
        btnLogin.Top = 135
        btnLogin.Width = 340
        btnLogin.Height = 45
        AddHandler btnLogin.Click, AddressOf BtnLogin_Click

        pnlLogin.Controls.Add(lblTitle)
        pnlLogin.Controls.Add(lblStatus)
        pnlLogin.Controls.Add(btnLogin)

        ' ===== Panel chính =====
        pnlMain.Dock = DockStyle.Fill
        pnlMain.BackColor = Color.White

        lblEmail.Text = "Email: "
        lblEmail.Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold)
        lblEmail.ForeColor = Color.FromArgb(30, 30, 30)
        lblEmail.Left = 35
        lblEmail.Top = 85
        lblEmail.Width = 350
        lblEmail.Height = 35

        Dim lblMonitor As New Label()
        lblMonitor.Text = "Đang theo dõi mail mới..."
        lblMonitor.Font = New Font("Segoe UI", 10)
        lblMonitor.ForeColor = Color.Green
        lblMonitor.Left = 35
        lblMonitor.Top = 120
        lblMonitor.Width = 350
        lblMonitor.Height = 30

        btnChange.Text = "Đổi tài khoản"
        btnChange.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        btnChange.BackColor = Color.FromArgb(220, 53, 69)
        btnChange.ForeColor = Color.White
        btnChange.FlatStyle = FlatStyle.Flat
        btnChange.Left = 35
        btnChange.Top = 165
        btnChange.Width = 160
        btnChange.Height = 40
        AddHandler btnChange.Click, AddressOf BtnChange_Click

        btnMinimize.Text = "Thu nhỏ xuống khay"
        btnMinimize.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        btnMinimize.BackColor = Color.FromArgb(40, 167, 69)
        btnMinimize.ForeColor = Color.White
        btnMinimize.FlatStyle = FlatStyle.Flat
        btnMinimize.Left = 210
        btnMinimize.Top = 165
        btnMinimize.Width = 165
        btnMinimize.Height = 40
        AddHandler btnMinimize.Click, AddressOf BtnMinimize_Click

        chkStartup.Font = New Font("Segoe UI", 10)
        chkStartup.ForeColor = Color.FromArgb(60, 60, 60)
        chkStartup.Text = "Khởi động cùng Windows"
        chkStartup.Left = 35
        chkStartup.Top = 215
        chkStartup.Width = 250
        chkStartup.Height = 30
        ' Checked is read from the registry before the handler is attached, so setting it here
        ' does not write to the registry.
        chkStartup.Checked = IsStartupEnabled()
        AddHandler chkStartup.CheckedChanged, AddressOf chkStartup_CheckedChanged

        Dim lblMainTitle As New Label()
        lblMainTitle.Text = "Thông báo có thư mới"
        lblMainTitle.Font = New Font("Segoe UI Semibold", 18, FontStyle.Bold)
        lblMainTitle.ForeColor = Color.FromArgb(30, 30, 30)
        lblMainTitle.Left = 35
        lblMainTitle.Top = 25
        lblMainTitle.Width = 350
        lblMainTitle.Height = 40

        pnlMain.Controls.Add(lblMainTitle)
        pnlMain.Controls.Add(lblEmail)
        pnlMain.Controls.Add(lblMonitor)
        pnlMain.Controls.Add(btnChange)
        pnlMain.Controls.Add(btnMinimize)
        pnlMain.Controls.Add(chkStartup)

        ' Neither panel is hidden here; ShowLoginPanel or ShowMainPanel decides which one is
        ' visible.
        Controls.Add(pnlLogin)
        Controls.Add(pnlMain)
    End Sub

    ''' <summary>
    ''' The tray's change-account item reuses BtnChange_Click, so choosing it from the tray does the
    ''' full sign-out and restart.
    ''' </summary>
    Private Sub SetupTray()
        notify.Icon = SystemIcons.Information
        notify.Text = "Thông báo có thư mới"
        notify.Visible = True

        Dim trayMenu As New ContextMenuStrip()
        trayMenu.Items.Add("Mở ứng dụng", Nothing, AddressOf OpenApp)
        trayMenu.Items.Add("Đổi tài khoản", Nothing, AddressOf BtnChange_Click)
        trayMenu.Items.Add("Thoát", Nothing, AddressOf ExitApp)

        notify.ContextMenuStrip = trayMenu
        AddHandler notify.DoubleClick, AddressOf OpenApp
    End Sub

    Private Sub ShowLoginPanel()
        pnlLogin.Visible = True
        pnlMain.Visible = False
    End Sub

    Private Sub ShowMainPanel()
        pnlLogin.Visible = False
        pnlMain.Visible = True
    End Sub

    Private Sub BtnLogin_Click(sender As Object, e As EventArgs)
        LoginGoogle()
    End Sub

    ''' <summary>
    ''' Requires credentials.json in the startup folder; if it is missing, the user sees a message
    ''' and nothing else changes. AuthorizeAsync reuses a token stored in tokenPath when one is
    ''' present, or runs the browser consent flow if not. .Result blocks the UI thread until that
    ''' finishes. Any exception is caught and shown, and the timer is then left as it was.
    ''' </summary>
    Private Sub LoginGoogle()
        Try
            Dim credPath =
            IO.Path.Combine(Application.StartupPath, "credentials.json")

            If Not IO.File.Exists(credPath) Then
                MessageBox.Show("Không tìm thấy credentials.json", "Lỗi")
                Exit Sub
            End If

            Dim tokenPath =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                         "GmailNotification\token_gmail")

            Dim credential As UserCredential

            ' Authorization completes inside the Using block because .Result waits for it, so the
            ' stream is still open while the secrets are in use.
            Using stream As New FileStream(credPath, FileMode.Open, FileAccess.Read)
                Dim secrets =
                GoogleClientSecrets.FromStream(stream).Secrets

                credential =
                GoogleWebAuthorizationBroker.AuthorizeAsync(
                secrets,
                {GmailService.Scope.GmailReadonly},
                "user",
                CancellationToken.None,
                New FileDataStore(tokenPath, True)).Result
            End Using

            service = New GmailService(New BaseClientService.Initializer() With {
                .HttpClientInitializer = credential,
                .ApplicationName = "Gmail Notification VB.NET"
            })

            ' Fetching the profile confirms that the credential works and supplies the address
            ' shown on the main panel; a refusal falls into the Catch.
            Dim profile = service.Users.GetProfile("me").Execute()
            lblEmail.Text = "Email: " & profile.EmailAddress

            ShowMainPanel()

            ' Removing the handler before adding it keeps exactly one CheckGmail subscription when
            ' LoginGoogle runs more than once. RemoveHandler does nothing if no handler is
            ' attached.
            timerCheck.Stop()
            RemoveHandler timerCheck.Tick, AddressOf CheckGmail
            AddHandler timerCheck.Tick, AddressOf CheckGmail
            ' The interval is 30,000 ms, or 30 seconds. The first check runs after one full
            ' interval, not immediately.
            timerCheck.Interval = 30000
            timerCheck.Start()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Lỗi đăng nhập Gmail")
        End Try
    End Sub

    ''' <summary>
    ''' Only the single newest match is looked at, so if several messages arrive between ticks, only
    ''' the latest gets a toast. Example: one tick finds A, shows it and stores A; the next still
    ''' finds A and stops; once A is read and B arrives, B is shown.
    ''' </summary>
    Private Sub CheckGmail(sender As Object, e As EventArgs)
        Try
            If service Is Nothing Then Exit Sub

            Dim request = service.Users.Messages.List("me")
            ' This is Gmail search syntax for unread mail received within the last day, so older
            ' unread mail never produces a toast.
            request.Q = "is:unread newer_than:1d"
            request.MaxResults = 1

            Dim response = request.Execute()

            ' Messages can be Nothing when no message matches, so both checks are needed.
            If response.Messages Is Nothing OrElse response.Messages.Count = 0 Then Exit Sub

            Dim messageId = response.Messages(0).Id
            If messageId = lastMessageId Then Exit Sub

            Dim getRequest = service.Users.Messages.Get("me", messageId)
            ' Metadata format returns the headers without the body, which is enough to read From
            ' and Subject.
            getRequest.Format = UsersResource.MessagesResource.GetRequest.FormatEnum.Metadata
            Dim detail = getRequest.Execute()
            ' Recorded once the details are fetched. If the fetch fails, the next tick tries this
            ' message again.
            lastMessageId = messageId

            Dim fromMail As String = ""
            Dim subject As String = ""

            ' Header names are compared in lower case. If a header appears twice, the last one
            ' wins, and a missing header leaves an empty string.
            For Each header In detail.Payload.Headers

                If header.Name.ToLower() = "from" Then
                    fromMail = header.Value
                End If

                If header.Name.ToLower() = "subject" Then
                    subject = header.Value
                End If
            Next

            ' Each new message opens its own toast. Form1 keeps no reference to it; the toast
            ' closes itself.
            Dim frm As New FrmMailToast()
            frm.SetMailInfo(fromMail, subject, messageId)
            frm.Show()

        Catch ex As Exception
            ' Any exception from the Gmail calls becomes a 2-second balloon. The timer keeps
            ' running, so the next tick tries again.
            notify.ShowBalloonTip(2000, "Lỗi kiểm tra Gmail", ex.Message, ToolTipIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Stops polling and removes the token folder so the next sign-in has to go through consent
    ''' again. It then resets the labels, tells the user, and restarts the executable.
    ''' </summary>
    Private Sub BtnChange_Click(sender As Object, e As EventArgs)
        Try


            timerCheck.Stop()

            Dim tokenPath =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                         "GmailNotification\token_gmail")

            If IO.Directory.Exists(tokenPath) Then
                ' The True argument deletes recursively, including the token file that
                ' FileDataStore wrote.
                IO.Directory.Delete(tokenPath, True)
            End If

            service = Nothing
            lblEmail.Text = "Email: Chưa đăng nhập"
            ShowLoginPanel()

            MessageBox.Show("Đã đăng xuất Gmail." & vbCrLf &
                            "Bấm 'Đăng nhập Google' để chọn tài khoản khác.",
                            "Thông báo",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            ' Xóa token
            If IO.Directory.Exists(tokenPath) Then
                IO.Directory.Delete(tokenPath, True)
            End If

            ' Khởi động lại ứng dụng
            notify.Visible = False
            ' The tray icon is hidden first so it goes away with this process. The new instance
            ' finds no token folder and opens on the login panel.
            Application.Restart()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Lỗi đổi tài khoản")
        End Try
    End Sub

    ''' <summary>
    ''' Hide keeps the form and its timer running; OpenApp or a tray double-click brings the window
    ''' back.
    ''' </summary>
    Private Sub BtnMinimize_Click(sender As Object, e As EventArgs)
        Hide()
        notify.ShowBalloonTip(2000,
                              "Thông báo có gmail mới",
                              "Ứng dụng đang chạy dưới khay hệ thống",
                              ToolTipIcon.Info)
    End Sub

    ''' <summary>
    ''' Restores the window from the minimized state before bringing it to the front.
    ''' </summary>
    Private Sub OpenApp(sender As Object, e As EventArgs)
        Show()
        WindowState = FormWindowState.Normal
        Activate()
    End Sub

    ''' <summary>
    ''' Application.Exit closes with CloseReason.ApplicationExitCall, so Form1_FormClosing lets this
    ''' close go through.
    ''' </summary>
    Private Sub ExitApp(sender As Object, e As EventArgs)
        notify.Visible = False
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Only a user close, such as the title-bar X, is cancelled and turned into a hide.
    ''' Application.Exit and Application.Restart use a different close reason and therefore end the
    ''' process.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
            notify.ShowBalloonTip(2000,
                                  "Thông báo có  gmail mới",
                                  "Ứng dụng vẫn đang chạy dưới khay hệ thống",
                                  ToolTipIcon.Info)
        End If
    End Sub

    ''' <summary>
    ''' Checks only that the value exists, not that it points at this executable. A missing Run key
    ''' counts as disabled.
    ''' </summary>
    Private Function IsStartupEnabled() As Boolean
        Dim regKey As RegistryKey =
        Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", False)

        If regKey Is Nothing Then Return False

        Dim enabled As Boolean = regKey.GetValue("GmailNotification") IsNot Nothing
        regKey.Close()
        Return enabled
    End Function

    ''' <summary>
    ''' Opens the Run key writable and stores the current executable's path there; Windows runs
    ''' entries under this key when the user logs on.
    ''' </summary>
    Private Sub EnableStartup()
        Dim regKey As RegistryKey =
        Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)

        regKey.SetValue("GmailNotification", Application.ExecutablePath)
        regKey.Close()
    End Sub

    ''' <summary>
    ''' Passing False as the second argument makes deleting a missing value a silent no-op.
    ''' </summary>
    Private Sub DisableStartup()
        Dim regKey As RegistryKey =
        Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)

        If regKey IsNot Nothing Then
            regKey.DeleteValue("GmailNotification", False)
            regKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Every toggle by the user writes or removes the registry value right away.
    ''' </summary>
    Private Sub chkStartup_CheckedChanged(sender As Object, e As EventArgs)
        If chkStartup.Checked Then
            EnableStartup()
        Else
            DisableStartup()
        End If
    End Sub

End Class
