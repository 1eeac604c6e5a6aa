Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports CefSharp.WinForms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The folder of a test run: jalvedor's settings and Mono's trust store (XDG_CONFIG_HOME), the
''' taskbar's window file (TASKBAR_WINDOWS) and the port of the update server (http_proxy), all
''' set before the first run reads them.
''' </summary>
Public Module Running
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "jalvedor-tests")
    Public ReadOnly ConfigFolder As String = Path.Combine(Folder, "config")
    Public ReadOnly WindowFile As String = Path.Combine(Folder, "windows.txt")
    Public ReadOnly ProxyPort As Integer = FreePort()

    Sub New()
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Directory.CreateDirectory(ConfigFolder)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", ConfigFolder)
        Environment.SetEnvironmentVariable("TASKBAR_WINDOWS", WindowFile)
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & ProxyPort)
    End Sub

    Private Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>The settings file of the runs in this process (Form1.inipath).</summary>
    Private ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(Application.UserAppDataPath, "hldyjd.db")
        End Get
    End Property

    ''' <summary>Starts the next run with no settings file: a first run.</summary>
    Public Sub ClearSettings()
        File.Delete(SettingsFile)
    End Sub

    Public Sub WriteSettings(ParamArray lines As String())
        File.WriteAllLines(SettingsFile, {"[config]"}.Concat(lines))
    End Sub

    Public Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 15)
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(DateTime.Now < limit, "timed out waiting for " & what)
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>Starts a copy of the program as the README does, a process named jalvedor.</summary>
    Public Function StartProgram() As Process
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Return Process.Start(New ProcessStartInfo(Path.Combine(folder, "jalvedor"), "jalvedor.exe") With {.WorkingDirectory = folder, .UseShellExecute = False})
    End Function

    ''' <summary>The ids of the shown X windows with this name.</summary>
    Public Function WindowsNamed(name As String) As String()
        Dim lines As String() = Shell("for w in $(xdotool search --onlyvisible --name ''); do echo $w $(xdotool getwindowname $w); done").Split(ChrW(10))
        Return lines.Where(Function(l) l.EndsWith(" " & name)).Select(Function(l) l.Split(" "c)(0)).ToArray()
    End Function

    Public Function Shell(command As String) As String
        Dim info As New ProcessStartInfo("sh", "-c """ & command & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            Shell = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
    End Function

    Public ReadOnly Property Version As String
        Get
            Return GetType(Form1).Assembly.GetName().Version.ToString()
        End Get
    End Property
End Module

''' <summary>
''' One run of jalvedor in this process, started as its Sub Main starts it, on a thread of its own
''' (My.Application and My.Forms are kept per thread), so Form is the main window that
''' My.Application makes and hlupdate knows as Form1.
''' </summary>
Public NotInheritable Class AppRun
    Implements IDisposable
    Public ReadOnly Form As Form1
    Private ReadOnly program As Thread

    Public Sub New(Optional waitLoaded As Boolean = True)
        Dim forms As Global.jalvedor.My.MyProject.MyForms = Nothing
        Dim started As New ManualResetEvent(False)
        program = New Thread(Sub()
                                 forms = Global.jalvedor.My.MyProject.Forms
                                 started.Set()
                                 Global.jalvedor.My.MyApplication.Main(New String() {})
                             End Sub)
        program.SetApartmentState(ApartmentState.STA)
        program.IsBackground = True
        program.Start()
        started.WaitOne()
        WaitFor(Function() forms.m_Form1 IsNot Nothing AndAlso forms.m_Form1.IsHandleCreated, "the main window")
        Form = forms.m_Form1
        ' Form1_Load enables Timer1 once the update check has had its turn.
        If waitLoaded Then WaitFor(Function() Ui(Function() Form.Timer1.Enabled), "Form1_Load")
    End Sub

    ''' <summary>Runs fn on the program's thread, as an event of its own would.</summary>
    Public Function Ui(Of T)(fn As Func(Of T)) As T
        Dim pending As IAsyncResult = Form.BeginInvoke(fn)
        Assert.True(pending.AsyncWaitHandle.WaitOne(15000), "the program does not answer")
        Return DirectCast(Form.EndInvoke(pending), T)
    End Function

    Public Sub Ui(action As Action)
        Ui(Function()
               action()
               Return True
           End Function)
    End Sub

    Public ReadOnly Property Ended As Boolean
        Get
            Return Not program.IsAlive
        End Get
    End Property

    ''' <summary>The address the browser holds.</summary>
    Public Function Url() As String
        Return Ui(Function() DirectCast(Form.Panel1.Controls(0), ChromiumWebBrowser).GetMainFrame().Url)
    End Function

    Public Function Setting(key As String) As String
        Return Form.GetINI("config", key, "", Form.inipath)
    End Function

    Public Function TrayIcon() As NotifyIcon
        Dim icon As PropertyInfo = GetType(Form1).GetProperty("NotifyIcon1", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return DirectCast(icon.GetValue(Form), NotifyIcon)
    End Function

    ''' <summary>Moves (windowmove) or sizes (windowsize) the window through the window manager, as the user drags it.</summary>
    Public Sub Drag(command As String, x As Integer, y As Integer)
        Shell("xdotool " & command & " " & WindowsNamed(Ui(Function() Form.Text)).Single() & " " & x & " " & y)
    End Sub

    ''' <summary>Moves the pointer, as the user's mouse does.</summary>
    Public Sub MouseTo(x As Integer, y As Integer)
        Ui(Sub() Cursor.Position = New Point(x, y))
    End Sub

    ''' <summary>Edge hiding on, the window dragged to the top, and hidden there with the mouse away.</summary>
    Public Sub HideAtTop()
        Ui(Sub() Form.CheckBox2.Checked = True)
        Drag("windowmove", 300, 3)
        WaitFor(Function() Ui(Function() Form.Location) = New Point(300, 0), "the window to snap to the top")
        MouseTo(1500, 900)
        Ui(Sub() Form.ycck())
        WaitFor(Function() Ui(Function() Form.Location.Y) < 0, "the window to hide")
    End Sub

    ''' <summary>Closes the window as its close box does, and waits for the program to end.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Ended Then Ui(Sub() Form.Close())
        WaitFor(Function() Ended, "the program to end")
    End Sub
End Class

''' <summary>
''' A copy of this exe stands for the jalvedor.exe of an update's zip: it writes the arguments it
''' was started with to the file that JALVEDOR_TESTS_RECORD names.
''' </summary>
Public Module Recorder
    Sub Main(args As String())
        File.WriteAllText(Environment.GetEnvironmentVariable("JALVEDOR_TESTS_RECORD"), String.Join(" ", args))
    End Sub
End Module
