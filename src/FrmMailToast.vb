' Shows a borderless, always-on-top notification for one email near the bottom-right corner of the
' primary screen's working area. Form1 calls SetMailInfo and then Show; the Load handler lays out
' the labels, fades the window in and starts an 8-second auto-close. Clicking the background or
' any text label opens the message in Gmail in the browser and closes the toast, while the × only
' closes it. OnResize clips the window to a rounded shape, and OnPaint draws the background, the
' accent strip and the border.
Imports System.Drawing.Drawing2D

Public Class FrmMailToast

    ''' <summary>
    ''' Set by SetMailInfo. When it is empty, a click just closes the toast without opening a
    ''' browser.
    ''' </summary>
    Public MailId As String = ""

    Private lblTitle As New Label()
    Private lblFrom As New Label()
    Private lblSubject As New Label()
    Private lblHint As New Label()

    Private btnClose As New Label()

    ''' <summary>
    ''' These are Windows Forms timers, since they use Interval and Tick, so their handlers run on
    ''' the UI thread and can change Opacity or close the form.
    ''' </summary>
    Private tClose As New Timer()
    Private tFade As New Timer()

    ''' <summary>
    ''' Runs on the first Show. SetMailInfo can be called before Show because the labels exist from
    ''' construction and Load never overwrites their Text.
    ''' </summary>
    Private Sub FrmMailToast_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        TopMost = True
        ShowInTaskbar = False

        Width = 410
        Height = 150

        Opacity = 0

        BackColor = Color.FromArgb(250, 250, 250)
        Cursor = Cursors.Hand

        Dim rect = Screen.PrimaryScreen.WorkingArea

        ' Leaves an 18 px margin inside the working area, which excludes the taskbar. Example: in
        ' a 1920×1040 area, Left = 1920−410−18 = 1492 and Top = 1040−150−18 = 872.
        Left = rect.Right - Width - 18
        Top = rect.Bottom - Height - 18

        lblTitle.Text = "EMAIL MỚI"
        lblTitle.Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(30, 30, 30)
        lblTitle.BackColor = Color.Transparent

        lblTitle.Left = 25
        lblTitle.Top = 15
        lblTitle.Width = 300
        lblTitle.Height = 25

        btnClose.Text = "×"
        btnClose.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        btnClose.ForeColor = Color.FromArgb(90, 90, 90)
        btnClose.BackColor = Color.Transparent
        btnClose.TextAlign = ContentAlignment.MiddleCenter


        ' 410−42 = 368, so the 28 px box ends 14 px from the right edge.
        btnClose.Left = Width - 42
        btnClose.Top = 6
        btnClose.Width = 28
        btnClose.Height = 28

        btnClose.Cursor = Cursors.Default

        AddHandler btnClose.Click, AddressOf CloseToast


        lblFrom.Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold)
        lblFrom.ForeColor = Color.FromArgb(30, 30, 30)
        lblFrom.BackColor = Color.Transparent

        lblFrom.Left = 25
        lblFrom.Top = 50
        lblFrom.Width = 350
        lblFrom.Height = 25

        lblSubject.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        lblSubject.ForeColor = Color.FromArgb(80, 80, 80)
        lblSubject.BackColor = Color.Transparent

        lblSubject.Left = 25
        lblSubject.Top = 78
        lblSubject.Width = 350
        lblSubject.Height = 38

        lblHint.Text = "Click để mở Gmail"
        lblHint.Font = New Font("Segoe UI", 8, FontStyle.Italic)
        lblHint.ForeColor = Color.FromArgb(120, 120, 120)
        lblHint.BackColor = Color.Transparent

        lblHint.Left = 25
        lblHint.Top = 120
        lblHint.Width = 300
        lblHint.Height = 20

        Controls.Add(lblTitle)
        Controls.Add(btnClose)
        Controls.Add(lblFrom)
        Controls.Add(lblSubject)
        Controls.Add(lblHint)

        ' The close label gets no OpenMail handler, so clicking it only closes the toast.
        AddHandler lblTitle.Click, AddressOf OpenMail
        AddHandler lblFrom.Click, AddressOf OpenMail
        AddHandler lblSubject.Click, AddressOf OpenMail
        AddHandler lblHint.Click, AddressOf OpenMail

        ' Opacity rises by 0.08 every 30 ms. After 13 ticks (about 390 ms) it reaches 1.04, which
        ' Windows Forms clamps to 1, and the next tick stops the timer.
        tFade.Interval = 30
        AddHandler tFade.Tick, AddressOf FadeIn
        tFade.Start()

        ' Closes the toast 8 seconds after Load whether or not it was clicked; this timer runs
        ' independently of the fade.
        tClose.Interval = 8000
        AddHandler tClose.Tick, AddressOf AutoClose
        tClose.Start()

    End Sub

    Public Sub SetMailInfo(fromMail As String,
                           subject As String,
                           messageId As String)

        lblFrom.Text = fromMail
        lblSubject.Text = subject
        MailId = messageId

    End Sub

    ''' <summary>
    ''' The border is drawn at Width−1 and Height−1 so its right and bottom edges fall inside the
    ''' window. The rounded Region clips the corners of everything painted here.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)

        MyBase.OnPaint(e)

        e.Graphics.SmoothingMode =
        SmoothingMode.AntiAlias


        Using bg As New SolidBrush(Color.FromArgb(250, 250, 250))
            e.Graphics.FillRectangle(
            bg, 0, 0, Width, Height)
        End Using

        Using accent As New SolidBrush(Color.FromArgb(0, 120, 215))
            e.Graphics.FillRectangle(
            accent, 0, 0, 7, Height)
        End Using


        Using borderPen As New Pen(Color.FromArgb(210, 210, 210))
            e.Graphics.DrawRectangle(
            borderPen, 0, 0, Width - 1, Height - 1)
        End Using

    End Sub

    ''' <summary>
    ''' Runs on every size change, including the Width and Height set in Load. r is the side of each
    ''' arc's bounding square, so each corner radius is 10 px. The four 90° arcs go clockwise from
    ''' the top left, and CloseFigure joins them with straight edges.
    ''' </summary>
    Protected Overrides Sub OnResize(e As EventArgs)

        MyBase.OnResize(e)

        Dim path As New GraphicsPath()

        Dim r = 20

        Dim rect = New Rectangle(0, 0, Width, Height)

        path.AddArc(rect.X, rect.Y, r, r, 180, 90)
        path.AddArc(rect.Right - r, rect.Y, r, r, 270, 90)
        path.AddArc(rect.Right - r, rect.Bottom - r, r, r, 0, 90)
        path.AddArc(rect.X, rect.Bottom - r, r, r, 90, 90)

        path.CloseFigure()

        ' The previous region is disposed only after the new one is assigned, because the form
        ' still holds it until then.
        Dim oldRegion = Region
        Region = New Region(path)
        If oldRegion IsNot Nothing Then oldRegion.Dispose()
        path.Dispose()

    End Sub

    Private Sub FadeIn(sender As Object, e As EventArgs)
        If Opacity < 1 Then
            Opacity += 0.08
        Else
            tFade.Stop()
        End If
    End Sub


    ''' <summary>
    ''' The timer is stopped before the form closes so it cannot tick again.
    ''' </summary>
    Private Sub AutoClose(sender As Object, e As EventArgs)
        tClose.Stop()
        Close()
    End Sub
    Private Sub CloseToast(sender As Object, e As EventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Clicks on the bare form surface also open the mail, matching clicks on the labels.
    ''' </summary>
    Private Sub FrmMailToast_Click(sender As Object, e As EventArgs) Handles Me.Click
        OpenMail(sender, e)
    End Sub

    ''' <summary>
    ''' Opens the message's Gmail web address through the shell, then closes the toast in every
    ''' case.
    ''' </summary>
    Private Sub OpenMail(sender As Object, e As EventArgs)

        If MailId <> "" Then
            Process.Start("https://mail.google.com/mail/u/0/#all/" & MailId)
        End If

        Close()
    End Sub

End Class
