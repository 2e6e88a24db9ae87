' What the tests share: the Gmail server stand-in, a token folder of their own, the Run key that
' Windows always has, and a way to reach the windows' controls and answer their message boxes.
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Microsoft.Win32
Imports thongbao_gmail

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Ui

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "gmail-standin-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Mailbox As String = Path.Combine(Folder, "mailbox")
    Public ReadOnly TokenPath As String

    Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Folder, "config"))
        TokenPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                 "GmailNotification\token_gmail")
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        GmailServer.GmailServer.Start(port, Folder)
        Environment.SetEnvironmentVariable("GMAIL_BASE_URI", "http://127.0.0.1:" & port & "/")
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run").Close()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() File.Delete(Path.Combine(Application.StartupPath, "credentials.json"))
    End Sub

    ''' <summary>
    ''' Signs in through the stand-in, or with no address leaves no stored token. The program reads
    ''' credentials.json beside its exe, which under the test host is the host's own.
    ''' </summary>
    Public Sub Account(address As String, Optional credentials As Boolean = True)
        Dim beside = Path.Combine(Application.StartupPath, "credentials.json")
        File.Delete(beside)
        If credentials Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "credentials.json"), beside)
        If Directory.Exists(TokenPath) Then Directory.Delete(TokenPath, True)
        File.Delete(Path.Combine(Folder, "tokens.txt"))
        If address IsNot Nothing Then GmailServer.GmailServer.SignIn(Folder, address)
    End Sub

    Public Sub Drop(id As String, from As String, subject As String, age As TimeSpan, labels As String)
        File.WriteAllText(Path.Combine(Mailbox, id),
            $"From: {from}{vbLf}Subject: {subject}{vbLf}Date: {(DateTime.UtcNow - age).ToString("r")}{vbLf}X-Gmail-Labels: {labels}{vbLf}{vbLf}Hi")
    End Sub

    Public Function Field(Of T)(owner As Object, name As String) As T
        Return CType(owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), T)
    End Function

    Public Function Shown(owner As Object, name As String) As Boolean
        Return Field(Of Control)(owner, name).Visible
    End Function

    ''' <summary>Runs the action and answers each message box it opens; gives "caption: text" of each.</summary>
    Public Function Boxes(action As Action) As List(Of String)
        Dim seen As New List(Of String)
        Dim answer As New Timer() With {.Interval = 100}
        AddHandler answer.Tick,
            Sub()
                For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                    seen.Add(box.Text & ": " & Field(Of String)(box, "msgbox_text"))
                    box.Close()
                Next
            End Sub
        answer.Start()
        action()
        answer.Dispose()
        Return seen
    End Function

    ''' <summary>Shows the main window as the program starts it.</summary>
    Public Function Start() As Form1
        Dim form As New Form1()
        Boxes(AddressOf form.Show)
        Return form
    End Function

    ''' <summary>One tick of the 30 s check; gives the pop-ups it opened.</summary>
    Public Function Tick(form As Form1) As List(Of FrmMailToast)
        Dim before = Application.OpenForms.OfType(Of FrmMailToast)().ToList()
        Dim timer = Field(Of Timer)(form, "timerCheck")
        GetType(Timer).GetMethod("OnTick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(timer, {EventArgs.Empty})
        Return Application.OpenForms.OfType(Of FrmMailToast)().Except(before).ToList()
    End Function

    ''' <summary>Runs xdotool on the display, for at most 30 s; gives the first line it prints.</summary>
    Public Function Xdo(arguments As String) As String
        Dim info As New ProcessStartInfo("timeout", "30 xdotool " & arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True,
                                                                                 .StandardOutputEncoding = Text.Encoding.UTF8}
        Using run = Process.Start(info)
            Dim output = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Return output.Split({vbLf}, StringSplitOptions.None)(0)
        End Using
    End Function

    ''' <summary>Stops the check and closes every window the test left.</summary>
    Public Sub Finish(form As Form1)
        Field(Of Timer)(form, "timerCheck").Stop()
        Field(Of NotifyIcon)(form, "notify").Dispose()
        For Each open In Application.OpenForms.Cast(Of Form)().ToList()
            open.Dispose()
        Next
        form.Dispose()
    End Sub

End Module
