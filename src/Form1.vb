' Hosts an embedded Chromium browser and, on each timer tick, reads the titles of visible child
' windows under the taskbar's task list for the player chosen in ComboBox1. Go turns a matching
' title into an "artist - song" style keyword and loads the site with it in the URL fragment.
' Window size, position, options and a generated sid persist through GetINI/WriteINI in the
' "config" section of a profile file under the user's app-data folder. With the dock option
' (CheckBox2) on, LocationChanged snaps the form to the top, left or right edge and records the
' edge in Metb. The timer then calls ycck to slide the form almost out of view, and xsck brings it
' back. ycs carries this state: 1 means ready to hide, 0 hidden, 2 shown again.
Imports System.Text
Imports System.Runtime.InteropServices
Imports CefSharp
Imports CefSharp.WinForms
Imports ICSharpCode.SharpZipLib.Zip
Imports Newtonsoft.Json
Public Class Form1
    Private thisname As String
    ''' <summary>
    ''' Application version, shown in the title bar and sent as the pcver query value on the start
    ''' page.
    ''' </summary>
    Private pcver As String = My.Application.Info.Version.ToString
    ''' <summary>
    ''' Despite the .db extension, this file is only read and written through the profile-string
    ''' API, so it holds INI text.
    ''' </summary>
    Public inipath As String = Application.UserAppDataPath & "\hldyjd.db"
    ''' <summary>
    ''' Generated once in New and then kept in the settings file, so it stays the same across runs.
    ''' </summary>
    Public sid As String
    ''' <summary>
    ''' 获取数据
    ''' </summary>
    ''' <param name="Section"></param>
    ''' <param name="Key"></param>
    ''' <param name="lpDefault"></param>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    Public Function GetINI(Section As String, Key As String, lpDefault As String, FileName As String) As String
        Dim sTmp As String
        ' LSet pads the unassigned string to 256 spaces, which gives the ANSI call a writable
        ' buffer. The API ends the value with a null char, and the text is cut at that char.
        ' Values longer than 255 chars come back truncated.
        sTmp = LSet(sTmp, 256)
        GetINI = ""
        GetPrivateProfileString(Section, Key, lpDefault, sTmp, Len(sTmp), FileName)
        GetINI = Microsoft.VisualBasic.Left(sTmp, InStr(sTmp, vbNullChar) - 1)
    End Function
    ''' <summary>
    ''' 写入数据
    ''' </summary>
    ''' <param name="Section"></param>
    ''' <param name="Key"></param>
    ''' <param name="Value"></param>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    Public Function WriteINI(Section As String, Key As String, Value As String, FileName As String) As Long
        ' Passes the API's Int32 result through: nonzero on success, zero on failure.
        WriteINI = WritePrivateProfileString(Section, Key, Value, FileName)
    End Function
    ''' <summary>
    ''' Callback shape for EnumChildWindows; returning True keeps the enumeration going.
    ''' </summary>
    Private Delegate Function EnumChildProcCallback(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Boolean
    Public Declare Function IsWindowVisible Lib "user32" (ByVal hwnd As IntPtr) As Integer
    ' The names are passed in only (LPStr): vbNullString cannot go through a String that is copied back.
    Private Declare Function FindWindowEx Lib "user32" Alias "FindWindowExA" (ByVal hWnd1%, ByVal hWnd2%, <MarshalAs(UnmanagedType.LPStr)> ByVal lpsz1$, <MarshalAs(UnmanagedType.LPStr)> ByVal lpsz2$) As IntPtr
    ''' <summary>
    ''' Returns an Integer handle rather than IntPtr, so it can be passed straight to FindWindowEx's
    ''' Integer parent argument.
    ''' </summary>
    Private Declare Function FindWindow% Lib "user32" Alias "FindWindowA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpWindowName As String)
    Private Declare Function EnumChildWindows% Lib "user32" (ByVal hWndParent As IntPtr, ByVal lpEnumFunc As EnumChildProcCallback, ByVal lParam As Integer)
    Private Declare Function GetClassName% Lib "user32" Alias "GetClassNameA" (ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer)
    ''' <summary>
    ''' The ByVal String here is a buffer the API fills; a Declare statement copies the changes back
    ''' into the caller's string.
    ''' </summary>
    Private Declare Function GetWindowText% Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As IntPtr, ByVal lpString As String, ByVal cch As Integer)
    Private Declare Function GetWindowTextLength% Lib "user32" Alias "GetWindowTextLengthA" (ByVal hwnd As IntPtr)
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32
    Private WithEvents browser As ChromiumWebBrowser
    Public server As String
    ''' <summary>
    ''' Cef.Initialize has to run before any ChromiumWebBrowser is created, and CefSharp allows it
    ''' only once per process.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        server = "www"
        Dim chrome_settings = New CefSettings
        chrome_settings.Locale = "zh-CN"
        Cef.Initialize(chrome_settings, True, False)
        browser = New ChromiumWebBrowser("https://" & server & ".keylookup.example/?pcver=" & pcver) With {.Dock = DockStyle.Fill}
        Panel1.Controls.Add(browser)
        sid = GetINI("config", "sid", "", inipath)
        ' A missing key returns the "" default, so the first run creates a GUID and stores it.
        If sid = "" Then
            sid = Guid.NewGuid().ToString()
            WriteINI("config", "sid", sid, inipath)
        End If
    End Sub
    ''' <summary>
    ''' Sum of all screen widths, treated as one horizontal strip; it serves as the right edge for
    ''' position clamping and docking.
    ''' </summary>
    Public m_coWidth As Integer
    Public m_coHeight As Integer
    ''' <summary>
    ''' Last known form size; Resize keeps it current, and ycck and xsck use it to place the hidden
    ''' or shown form.
    ''' </summary>
    Public m_Width As Integer
    Public m_Height As Integer
    Public LX As Integer
    Public LY As Integer
    ''' <summary>
    ''' 1 = ycck may hide on the next tick, 0 = already hidden, 2 = just shown by xsck.
    ''' </summary>
    Public ycs As Integer = 0
    ''' <summary>
    ''' Docked edge: "T", "L", "R", or "" when not docked.
    ''' </summary>
    Public Metb As String
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "jalvedor v" & pcver
        Try
            ' The list includes this process, so an upper bound above 0 means a second copy is
            ' running. Because the box has only an OK button, the second copy always exits. Errors
            ' in the check are swallowed so startup goes on.
            Dim b() As Process = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
            If UBound(b) > 0 Then
                If MessageBox.Show("对不起，不能重复打开", "提示") = Windows.Forms.DialogResult.OK Then
                    Application.Exit()
                    Me.Close()
                    Exit Sub
                End If
            End If
        Catch
        End Try
        Dim h = New hlupdate()
        h.Show()
        Dim coHeight As Integer
        coHeight = System.Windows.Forms.SystemInformation.PrimaryMonitorSize.Height    '屏幕的高度

        Me.m_coHeight = coHeight
        Me.m_coWidth = 0

        For i = 0 To UBound(Screen.AllScreens)
            Me.m_coWidth += Screen.AllScreens(i).Bounds.Width
        Next
        Me.m_Width = Me.Width
        Me.m_Height = Me.Height

        Me.Metb = ""
        Timer1.Enabled = True

        Dim Tzd As String
        Dim TTB As String
        Dim gc As String
        Tzd = GetINI("config", "zd", "", inipath)
        If Tzd = "True" Then
            CheckBox1.Checked = True
        End If

        TTB = GetINI("config", "tb", "", inipath)
        If TTB = "True" Then
            CheckBox2.Checked = True
        End If

        gc = GetINI("config", "gc", "", inipath)
        ' FindString matches by prefix and returns the first index. A result of 0 is rejected, so
        ' the first list item is never restored here and stays as the designer default.
        If InStr(gc, "音乐") > 0 Then
            If ComboBox1.FindString(gc) > 0 Then
                ComboBox1.Text = gc
            End If
        End If

        Dim TX As String
        Dim TY As String
        TX = GetINI("config", "X", "", inipath)
        TY = GetINI("config", "Y", "", inipath)
        ' The string comparisons against "" reject empty values, and IsNumeric guards the implicit
        ' conversion to Integer.
        If TX > "" And TY > "" And IsNumeric(TX) And IsNumeric(TY) Then
            Me.LX = TX
            Me.LY = TY
            If Me.LY <= 0 Then
                Me.LY = 50
            End If
            ' Keeps a 50 px margin; e.g. height 1080 and form height 435 cap LY at 595, and a
            ' stored 0 becomes 50.
            If Me.LY > (Me.m_coHeight - Me.m_Height - 50) Then
                Me.LY = Me.m_coHeight - Me.m_Height - 50
            End If
            If Me.LX <= 0 Then
                Me.LX = 50
            End If
            If Me.LX > (Me.m_coWidth - Me.m_Width - 50) Then
                Me.LX = Me.m_coWidth - Me.m_Width - 50
            End If
            Me.Location = New Point(Me.LX, Me.LY)
        End If


        ' Size is restored after the position clamp, so that clamp used the designer size and not
        ' the saved one.
        Dim TW As String
        Dim TH As String
        TW = GetINI("config", "W", "", inipath)
        TH = GetINI("config", "H", "", inipath)
        If TW > "" And TH > "" And IsNumeric(TW) And IsNumeric(TH) Then
            Me.m_Width = TW
            Me.m_Height = TH
            Me.Width = TW
            Me.Height = TH
        End If
    End Sub
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        WriteINI("config", "W", Me.Width.ToString(), inipath)
        WriteINI("config", "H", Me.Height.ToString(), inipath)
        WriteINI("config", "X", Me.Location.X.ToString(), inipath)
        WriteINI("config", "Y", Me.Location.Y.ToString(), inipath)
    End Sub
    ''' <summary>
    ''' Setting Width or Height here raises Resize again. The second pass already meets the 350x435
    ''' minimum, so it settles.
    ''' </summary>
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If Me.Width < 350 Then
            Me.Width = 350
        End If
        If Me.Height < 435 Then
            Me.Height = 435
        End If
        Me.m_Width = Me.Width
        Me.m_Height = Me.Height

        Panel1.Width = Me.ClientSize.Width
        Panel1.Height = Me.ClientSize.Height - 50
        ' These controls are offset from the right edge so they stay right-aligned while the form
        ' width changes.
        Label1.Left = Me.Width - 330
        ComboBox1.Left = Me.Width - 268
        CheckBox1.Left = Me.Width - 165
        CheckBox2.Left = Me.Width - 95
        If Me.Width < 460 Then
            Button1.Visible = False
            Button2.Visible = False
        Else
            Button1.Visible = True
            Button2.Visible = True
        End If
    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        browser.Load("https://" & server & ".keylookup.example/")
    End Sub
    ''' <summary>
    ''' Reveals the hidden TextBox1, appends s after a blank line, and scrolls to the end.
    ''' </summary>
    Private Sub Dbug(ByVal s As String)
        TextBox1.Visible = True
        TextBox1.Text = TextBox1.Text & vbCrLf & vbCrLf & s
        TextBox1.SelectionStart = TextBox1.Text.Length
        TextBox1.ScrollToCaret()
    End Sub
    Private Sub Go(ByVal keyword As String, ByVal type As String)
        ' Only titles holding " - " are handled. The spaces are removed at once, so that separator
        ' later shows up as a plain "-".
        If InStr(keyword, " - ") > 0 Then
            keyword = Replace(keyword, " ", "")
            If type = "kugou_ui" Then
                keyword = Replace(keyword, vbNullChar, "")
                ' Repeating the title makes Split element 1 exist whenever the suffix occurs. For
                ' a title ending in the suffix, that element is the whole part before it:
                ' "song-singer-<suffix>" gives "song-singer".
                keyword = keyword & keyword & keyword & keyword & keyword & keyword
                keyword = Split(keyword, "-酷狗音乐")(1)
                ' Splits at the last "-", so "a-b" becomes "a - b" and any dash inside the first
                ' part stays there; a song name without an artist stays as it is.
                If keyword.LastIndexOf("-") >= 0 Then
                    keyword = keyword.Substring(0, keyword.LastIndexOf("-")) & " - " & keyword.Substring(keyword.LastIndexOf("-") + 1)
                End If
            ElseIf type = "kwmusicmaindlg" Then
                keyword = keyword & keyword & keyword & keyword & keyword & keyword
                ' EnumChildProc has already inserted " - " before this suffix, so the check above
                ' passes. Example: "song-artist-<suffix>" yields "song-artist", and the swap below
                ' gives "artist - song".
                keyword = Split(keyword, "-酷我音乐")(1)
                ' Swaps around the last "-": "song-artist" becomes "artist - song"; a song name
                ' without an artist stays as it is.
                If keyword.LastIndexOf("-") >= 0 Then
                    keyword = keyword.Substring(keyword.LastIndexOf("-") + 1) & " - " & keyword.Substring(0, keyword.LastIndexOf("-"))
                End If

            Else
                ' The earlier " - " check guarantees a "-" here: "song-artist" becomes "artist -
                ' song".
                keyword = keyword.Substring(keyword.LastIndexOf("-") + 1) & " - " & keyword.Substring(0, keyword.LastIndexOf("-"))
            End If
            ' The timer calls this every tick, so an unchanged title must not reload the page. The
            ' unstripped keyword is stored for this comparison.
            If thisname = keyword Then
                Exit Sub
            End If
            Me.thisname = keyword
            ' Drops everything from the first ASCII or full-width bracket, e.g. "a - b(live)"
            ' becomes "a - b".
            If InStr(keyword, "(") > 0 Then
                keyword = Split(keyword, "(")(0)
            End If
            If InStr(keyword, "（") > 0 Then
                keyword = Split(keyword, "（")(0)
            End If
            keyword = Replace(keyword, "?", "")
            ' The keyword goes in the fragment, so the host and path stay fixed and only the part
            ' after "#" changes.
            Me.browser.Load("https://" & server & ".keylookup.example/#" & keyword)

        End If
    End Sub

    Private Function EnumChildProc(ByVal hWnd As IntPtr, lParam As Integer) As Boolean
        Dim clsName As StringBuilder = New StringBuilder(255)
        Dim txts As String
        ' Fill the StringBuilder with the class name.
        GetClassName(hWnd, clsName, 256)
        ' Get Window Text
        txts = Space(GetWindowTextLength(hWnd) + 1)
        GetWindowText(hWnd, txts, txts.Length)
        txts = txts.Remove(txts.Length - 1).ToLower
        If IsWindowVisible(hWnd) > 0 Then
            ' Class names are matched lowercase. A title is passed on only when ComboBox1 names
            ' the matching player and the title is longer than one char.
            Select Case clsName.ToString.ToLower
                Case "kugou_ui"
                    If ComboBox1.Text = "酷狗音乐" Then
                        If Len(txts) > 1 Then
                            Go(txts, clsName.ToString.ToLower)
                        End If
                    End If
                Case "txguifoundation"
                    If ComboBox1.Text = "QQ音乐" Then
                        If Len(txts) > 1 Then
                            Go(txts, clsName.ToString.ToLower)
                        End If
                    End If
                Case "orpheusbrowserhost"
                    If ComboBox1.Text = "网易云音乐" Then
                        If Len(txts) > 1 Then
                            Go(txts, clsName.ToString.ToLower)
                        End If
                    End If
                Case "kwmusicmaindlg"
                    If ComboBox1.Text = "酷我音乐" Then
                        If Len(txts) > 1 Then
                            ' Spaces out the suffix so Go's " - " test passes for titles without
                            ' spaced separators.
                            Go(Replace(txts, "-酷我音乐", " - 酷我音乐"), clsName.ToString.ToLower)
                        End If
                    End If
                Case Else
            End Select
        End If
        ' Always True, so every child window is visited. Several matches may call Go, and its
        ' thisname check absorbs repeats.
        Return True
    End Function
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If InStr(ComboBox1.Text, "音乐") > 0 Then
            ' On a captcha or maintenance page, the form is shown and scanning is skipped, so the
            ' user can deal with the page.
            If InStr(browser.GetMainFrame().Url, "tcaptcha.shtml") > 0 Or InStr(browser.GetMainFrame().Url, "weihu.shtml") > 0 Then
                xsck()
                Exit Sub
            End If
            ' Re-arms hiding on every scanning tick, which ends the ycs = 2 state left by xsck.
            ycs = 1
            Dim hwnd As Integer        '父窗体句柄
            Dim hWndC As IntPtr    '子窗体句柄
            '遍历所有窗体
            hwnd = FindWindow("Shell_TrayWnd", vbNullString)
            ' Searches the direct children of the taskbar window for the task list. The callback
            ' then receives each of the task list's child windows.
            hWndC = FindWindowEx(hwnd, 0, "MSTaskListWClass", vbNullString)
            EnumChildWindows(hWndC, AddressOf EnumChildProc, 0)
        End If
        If ycs = 1 Then
            ycck()
        End If

    End Sub
    Public Sub ycck()
        If CheckBox2.Checked Then
            ' Client coordinates: negative Y above the client area covers the title bar, which the
            ' -50 bounds allow for.
            Dim p As Point = Me.PointToClient(MousePosition)
            If Me.Location.Y <= 0 Then
                If p.X < 0 Or p.X > m_Width Or p.Y > m_Height Then
                    ' Only a 10 px strip stays on screen, e.g. height 435 puts Y at -425. Opacity
                    ' 0.01 and the hidden panel make the form nearly invisible, and TopMost keeps
                    ' the strip above other windows. Setting ycs to 0 stops further hide attempts
                    ' until the form is shown again.
                    Me.Location = New Point(Me.Location.X, 10 - m_Height)
                    Panel1.Visible = False
                    Me.Opacity = 0.01
                    ycs = 0
                    TopMost = True
                End If
            ElseIf Me.Location.X <= 0 Then
                If p.X > m_Width Or p.Y > m_Height Or p.Y < -50 Then
                    Me.Location = New Point(10 - m_Width, Me.Location.Y)
                    Panel1.Visible = False
                    Me.Opacity = 0.01
                    ycs = 0
                    TopMost = True
                End If
            ElseIf Me.Location.X >= Me.m_coWidth - Me.m_Width Then
                If p.X < 0 Or p.Y > m_Height Or p.Y < -50 Then
                    Me.Location = New Point(m_coWidth - 10, Me.Location.Y)
                    Panel1.Visible = False
                    Me.Opacity = 0.01
                    ycs = 0
                    TopMost = True
                End If

            End If
        End If
    End Sub
    Public Sub xsck()
        ' Does nothing unless the form is docked. The recorded edge decides where it moves back
        ' to.
        If Me.Metb > "" Then
            ycs = 2
            Me.Opacity = 1
            Panel1.Visible = True
            If Me.Metb = "T" Then
                Me.Location = New Point(Me.Location.X, 0)
            ElseIf Me.Metb = "L" Then
                Me.Location = New Point(0, Me.Location.Y)
            ElseIf Me.Metb = "R" Then
                Me.Location = New Point(m_coWidth - m_Width, Me.Location.Y)
            End If
        End If
    End Sub

    Private Sub Form1_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        ' Once the pointer leaves, the next tick's ycck can hide the form.
        ycs = 1
    End Sub
    Private Sub Form1_MouseMove(sender As Object, e As EventArgs) Handles Me.MouseMove
        ' Moving over the remaining strip of a hidden form brings it back.
        xsck()
    End Sub
    Private Sub Form1_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        If Not CheckBox2.Checked Then
            Me.Metb = ""
        Else
            If Me.Metb = "" Then
                ' Example with m_coWidth 3840 and width 350: X 3500 exceeds 3490, so the form
                ' snaps to 3490 and records "R". The snap raises this event again, but Metb is
                ' already set, so the inner block is skipped.
                If Me.Location.Y < 5 Then
                    Me.Location = New Point(Me.Location.X, 0)
                    Me.Metb = "T"
                ElseIf Me.Location.X < 0 Then
                    Me.Location = New Point(0, Me.Location.Y)
                    Me.Metb = "L"
                ElseIf Me.Location.X > Me.m_coWidth - Me.m_Width Then
                    Me.Location = New Point(m_coWidth - m_Width, Me.Location.Y)
                    Me.Metb = "R"
                End If
            End If
        End If
        ' Each snapped position fails this test (Y = 0, X = 0, or X at the right limit), so Metb
        ' survives. Moving fully inside the screens clears it and restores the always-on-top
        ' choice.
        If Me.Location.Y > 0 And Me.Location.X > 0 And Me.Location.X < Me.m_coWidth - Me.m_Width Then
            Me.Metb = ""
            Me.TopMost = CheckBox1.Checked
        End If
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        WriteINI("config", "gc", ComboBox1.Text, inipath)
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        browser.Load("https://" & server & ".keylookup.example/favorites.shtml")
    End Sub

    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        ' While docking is on, TopMost is managed by ycck and LocationChanged, so it is applied
        ' here only when docking is off. Minimizing is disabled while on top.
        If Not CheckBox2.Checked Then
            TopMost = CheckBox1.Checked
            Me.MinimizeBox = Not CheckBox1.Checked
        End If
        WriteINI("config", "zd", CheckBox1.Checked.ToString(), inipath)
    End Sub

    Private Sub CheckBox2_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox2.CheckedChanged
        ' Docking works only in Normal state, so maximize and minimize are blocked. The tray icon
        ' then offers a way back to the form.
        If CheckBox2.Checked Then
            Me.WindowState = FormWindowState.Normal
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            NotifyIcon1.Visible = True
        Else
            Me.MaximizeBox = True
            Me.MinimizeBox = Not CheckBox1.Checked
            NotifyIcon1.Visible = False
        End If
        WriteINI("config", "tb", CheckBox2.Checked.ToString(), inipath)
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        ' Pausing the timer stops a tick from hiding the form mid-restore. With ycs set to 1, the
        ' form can hide again after the pointer leaves.
        Timer1.Enabled = False
        xsck()
        Me.Activate()
        ycs = 1
        Timer1.Enabled = True
    End Sub

    Private Sub 退出ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles 退出ToolStripMenuItem1.Click
        ' Application.Exit closes the open forms, so FormClosing still saves size and position.
        Application.Exit()
        Me.Close()
    End Sub

    Private Sub 显示ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 显示ToolStripMenuItem.Click
        Timer1.Enabled = False
        xsck()
        Me.Activate()
        ycs = 1
        Timer1.Enabled = True
    End Sub


End Class
