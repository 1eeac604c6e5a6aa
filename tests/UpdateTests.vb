Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' The update check against the update server of stubs/, which the program reaches as its
''' http_proxy (Running), trusting the server's certificate through Mono's store in the tests'
''' XDG_CONFIG_HOME.
''' </summary>
Public Class UpdateTests
    Private Shared ReadOnly Certificate As String = MakeCertificate()

    Private Shared Function MakeCertificate() As String
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Running.Folder, "server")).FullName
        Shell("cd " & folder & " && openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj /CN=www.tonekey.example -addext subjectAltName=DNS:www.tonekey.example -keyout tonekey.key -out tonekey.pem 2>/dev/null" &
              " && openssl pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -in tonekey.pem -inkey tonekey.key -out tonekey.pfx -passout pass:" &
              " && XDG_CONFIG_HOME=" & ConfigFolder & " cert-sync --user tonekey.pem")
        Return Path.Combine(folder, "tonekey.pfx")
    End Function

    ''' <summary>
    ''' The update server of stubs/, started as the README starts it, serving one release (where no
    ''' download is asked for, any file stands for its zip).
    ''' </summary>
    Private NotInheritable Class Server
        Implements IDisposable
        Private ReadOnly program As Process
        Private ReadOnly output As New System.Text.StringBuilder

        Public Sub New(ver As String, upver As String, zip As String)
            Dim arguments As String = String.Join(" ", {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UpdateServer.exe"), ProxyPort, Certificate, ver, upver, "修复了一些问题", zip})
            program = Process.Start(New ProcessStartInfo("mono", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            AddHandler program.OutputDataReceived, Sub(sender, e)
                                                       SyncLock output
                                                           output.AppendLine(e.Data)
                                                       End SyncLock
                                                   End Sub
            program.BeginOutputReadLine()
            WaitFor(Function() Log.Contains("listening"), "the update server")
        End Sub

        Public ReadOnly Property Log As String
            Get
                SyncLock output
                    Return output.ToString()
                End SyncLock
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            program.Kill()
            program.WaitForExit()
        End Sub
    End Class

    Private Shared Sub MakeZip(zip As String, entries As Dictionary(Of String, Byte()), Optional password As String = Nothing)
        Using stream As New ZipOutputStream(File.Create(zip))
            stream.Password = password
            For Each entry As KeyValuePair(Of String, Byte()) In entries
                stream.PutNextEntry(New ZipEntry(entry.Key))
                stream.Write(entry.Value, 0, entry.Value.Length)
            Next
        End Using
    End Sub

    Private Shared Function Bytes(content As String) As Byte()
        Return System.Text.Encoding.UTF8.GetBytes(content)
    End Function

    Private Shared Function OpenForm(run As AppRun, isIt As Func(Of Form, Boolean)) As Form
        Return run.Ui(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(isIt))
    End Function

    ''' <summary>The message box that asks whether to update.</summary>
    Private Shared ReadOnly IsQuestion As Func(Of Form, Boolean) = Function(f) f.Visible AndAlso TypeOf f IsNot Form1 AndAlso TypeOf f IsNot hlupdate

    ''' <summary>Newer than 1.0.0.0, also where the numbers have other lengths (1.0.1).</summary>
    <Theory>
    <InlineData("9.9.9.9")>
    <InlineData("1.0.1")>
    Public Sub NewerVersionIsShownWithItsNotesAndNoClosesTheUpdater(upver As String)
        Using server As New Server(upver, upver, Certificate)
            Using run As New AppRun(waitLoaded:=False)
                WaitFor(Function() OpenForm(run, IsQuestion) IsNot Nothing, "the update question")
                Dim updater As Form = OpenForm(run, Function(f) TypeOf f Is hlupdate AndAlso Not f.IsDisposed)
                Dim notes As String = run.Ui(Function() DirectCast(updater, hlupdate).TextBox1.Text)
                Assert.Contains("检测到新版本：" & upver, notes)
                Assert.Contains("更新内容：修复了一些问题", notes)
                ' No, given again until the message box has taken it.
                WaitFor(Function()
                            Dim box As Form = OpenForm(run, IsQuestion)
                            If box IsNot Nothing Then run.Ui(Sub() box.DialogResult = DialogResult.No)
                            Threading.Thread.Sleep(100)
                            Return box Is Nothing
                        End Function, "the answer")
                WaitFor(Function() OpenForm(run, Function(f) TypeOf f Is hlupdate AndAlso Not f.IsDisposed) Is Nothing, "the updater to close")
                WaitFor(Function() run.Ui(Function() run.Form.Visible AndAlso run.Form.Timer1.Enabled), "the main window")
                Assert.Contains("/api/pcver/?ver=" & Version.Replace(".", "") & "&os=", server.Log)
                Assert.Contains("&sid=" & run.Form.sid, server.Log)
            End Using
        End Using
    End Sub

    ''' <summary>Yes to the question of a program started as a process of its own.</summary>
    Private Shared Sub AnswerYes()
        ' The updater and the question share a title; the question comes last and Yes is its default.
        WaitFor(Function() WindowsNamed("自动更新程序").Length = 2, "the update question")
        Dim question As String = WindowsNamed("自动更新程序").OrderBy(Function(id) CLng(id)).Last()
        WaitFor(Function()
                    Shell("xdotool windowactivate --sync " & question & " key Return")
                    Return WindowsNamed("自动更新程序").Length < 2
                End Function, "Yes")
    End Sub

    ''' <summary>
    ''' Yes: the zip is downloaded through the redirect, unpacked to the temp folder, the jalvedor.exe
    ''' in it (a copy of this exe, which records its arguments) started, and the program exits. The
    ''' program runs as a process of its own here, as it ends that process.
    ''' </summary>
    <Theory>
    <InlineData("9.9.9.8", 0, "/verysilent /norestart")>
    <InlineData("9.9.9.7", 2000000, "/silent")>
    Public Sub YesDownloadsUnpacksAndStartsTheNewVersion(ver As String, padding As Integer, arguments As String)
        Dim record As String = Path.Combine(Running.Folder, "started-" & ver)
        Environment.SetEnvironmentVariable("JALVEDOR_TESTS_RECORD", record)
        Dim unpacked As String = Path.Combine(Path.GetTempPath(), "brivatec_upfile" & ver)
        If Directory.Exists(unpacked) Then Directory.Delete(unpacked, True)
        Dim zip As String = Path.Combine(Running.Folder, "jalvedor-" & ver & ".zip")
        Dim exe As Byte() = File.ReadAllBytes(GetType(UpdateTests).Assembly.Location)
        MakeZip(zip, New Dictionary(Of String, Byte()) From {{"jalvedor.exe", exe.Concat(New Byte(padding - 1) {}).ToArray()}})
        Using server As New Server(ver, ver, zip), program As Process = StartProgram()
            Try
                AnswerYes()
                WaitFor(Function() File.Exists(record) AndAlso New FileInfo(record).Length > 0, "the new version to start", 60)
                Assert.Equal(arguments, File.ReadAllText(record))
                Assert.Equal(exe.Length + padding, New FileInfo(Path.Combine(unpacked, "jalvedor.exe")).Length)
                Assert.True(program.WaitForExit(30000), "the program did not exit")
                Assert.Contains("GET /download/", server.Log)
                ' The copy of this exe runs under the same name, and a later start would be refused.
                WaitFor(Function() Process.GetProcessesByName("jalvedor").Length = 0, "the new version to end")
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Yes, and the download fails: the zip's place in the temp folder is taken by a folder. The
    ''' failure is shown, and once it is answered the updater closes and the program runs on. A
    ''' process of its own, as Mono's WinForms hands the download's events to the thread of a
    ''' process's first run.
    ''' </summary>
    <Fact>
    Public Sub FailedDownloadIsReportedAndTheUpdaterCloses()
        Dim taken As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "brivatec_upfile9.9.9.6.zip")).FullName
        Using server As New Server("9.9.9.6", "9.9.9.6", Certificate), program As Process = StartProgram()
            Try
                AnswerYes()
                ' Return, given until the failure's message box has taken it.
                WaitFor(Function()
                            Shell("xdotool key Return")
                            Threading.Thread.Sleep(200)
                            Return WindowsNamed("自动更新程序").Length = 0
                        End Function, "the updater to close")
                Assert.Contains("GET /files/", server.Log)
                Assert.False(program.HasExited)
            Finally
                If Not program.HasExited Then program.Kill()
                program.WaitForExit()
                Directory.Delete(taken)
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub UpdaterClosesWhenNoNewerVersionOrNoServer(serverUp As Boolean)
        Using server As Server = If(serverUp, New Server(Version, Version, Certificate), Nothing)
            Using run As New AppRun()
                Assert.Null(OpenForm(run, Function(f) TypeOf f Is hlupdate AndAlso Not f.IsDisposed))
                If serverUp Then Assert.Contains("/api/pcver/", server.Log)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DecompressZipUnpacksFilesAndFoldersAndSkipsEntriesThatClimbOut()
        Dim zip As String = Path.Combine(Running.Folder, "content.zip")
        MakeZip(zip, New Dictionary(Of String, Byte()) From {{"a.txt", Bytes("a")}, {"sub/", {}}, {"sub/b.txt", Bytes("b")}, {"../outside.txt", Bytes("c")}})
        Dim target As String = Path.Combine(Running.Folder, "unpacked", "new")
        Assert.True(hlupdate.DecompressZip(zip, target))
        Assert.Equal("a", File.ReadAllText(Path.Combine(target, "a.txt")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(target, "sub", "b.txt")))
        Assert.False(File.Exists(Path.Combine(Running.Folder, "unpacked", "outside.txt")))
    End Sub

    <Fact>
    Public Sub DecompressZipOpensWithThePasswordAndKeepsExistingFilesWithoutOverwrite()
        Dim zip As String = Path.Combine(Running.Folder, "locked.zip")
        MakeZip(zip, New Dictionary(Of String, Byte()) From {{"a.txt", Bytes("new")}, {"b.txt", Bytes("b")}}, "secret")
        Dim target As String = Directory.CreateDirectory(Path.Combine(Running.Folder, "kept")).FullName
        File.WriteAllText(Path.Combine(target, "a.txt"), "old")
        Assert.True(hlupdate.DecompressZip(zip, target, "secret", False))
        Assert.Equal("old", File.ReadAllText(Path.Combine(target, "a.txt")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(target, "b.txt")))
    End Sub
End Class
