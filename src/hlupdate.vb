Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Net
Imports System.ComponentModel
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Checks a server for a newer version while the form is hidden, then asks the user. It downloads
''' the package asynchronously, unpacks it into the temp folder, starts the installer it contains
''' and exits the application.
''' </summary>
Public Class hlupdate
    ''' <summary>
    ''' Read by Timer1_Tick and set to "down" only after the asynchronous download has started, so
    ''' ticks before that do nothing.
    ''' </summary>
    Dim zt As String = ""
    ''' <summary>
    ''' Set by Download_Completed only when the download ends without an error; the timer polls it
    ''' to begin unpacking.
    ''' </summary>
    Dim downloaded As Boolean = False
    ''' <summary>
    ''' Version string from the server's "ver" field. It names both the temp zip and its extraction
    ''' folder, so Update_Load, Timer1_Tick and Exe must all see the same value.
    ''' </summary>
    Dim ver As String = ""
    ''' <summary>
    ''' Running assembly version in dotted form; it is compared as a Version, and sent with its dots
    ''' removed as an integer in the query.
    ''' </summary>
    Dim pcver As String = My.Application.Info.Version.ToString
    ''' <summary>
    ''' Only the major OS version is kept; a value of 5 chooses plain http for the check and opens
    ''' the browser instead of downloading.
    ''' </summary>
    Dim osver As Long = Environment.OSVersion.Version.Major
    Private Sub Update_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '程序自动检查更新
        Me.Hide()
        Try
            Dim temp As String
            If osver = 5 Then
                temp = gethttp("http://www.tonekey.example/api/pcver/?ver=" & CInt(Replace(pcver, ".", "")) & "&os=5&sid=" & Form1.sid, "text")
            Else
                temp = gethttp("https://www.tonekey.example/api/pcver/?ver=" & CInt(Replace(pcver, ".", "")) & "&os=" & osver & "&sid=" & Form1.sid, "text")
            End If
            ' When the reply lacks this key, no branch runs and the form stays hidden.
            If InStr(temp, "hlupdate") > 0 Then
                Dim tempjs As JObject = JsonConvert.DeserializeObject(temp)
                ver = tempjs("hlupdate")("ver").ToString
                If New Version(tempjs("hlupdate")("upver").ToString) > New Version(pcver) Then
                    Me.Show()
                    Dbug("检测到新版本：" & ver)
                    Dbug("更新内容：" & tempjs("hlupdate")("info").ToString)
                    Me.Activate()
                    If MessageBox.Show("jalvedor发布新版本了， 现在开始更新可以吗？", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        Form1.Hide()
                        If osver = 5 Then
                            System.Diagnostics.Process.Start("https://www.tonekey.example/desktop.shtml")
                            Me.Close()
                            Form1.Close()
                            Application.Exit()
                        Else
                            ' Passing "url" makes redirects resolve to the final address without
                            ' reading the body; an empty result means the chain did not end in a
                            ' 200.
                            Dim url1 As String = gethttp(tempjs("hlupdate")("downurl").ToString, "url")
                            If url1 > "" Then
                                ' Timer1_Tick and Exe rebuild this same path from ver.
                                Dim tempzip As String = System.IO.Path.GetTempPath & "brivatec_upfile" & ver & ".zip"
                                Dim wc As New WebClient
                                ' Progress events set the bar whose value Timer1_Tick writes to
                                ' the log.
                                AddHandler wc.DownloadProgressChanged, New DownloadProgressChangedEventHandler(AddressOf Download_ProgressChanged)
                                AddHandler wc.DownloadFileCompleted, AddressOf Download_Completed
                                wc.DownloadFileAsync(New Uri(url1), tempzip)
                                ' Set after DownloadFileAsync returns, so polling starts only once
                                ' the download is under way.
                                zt = "down"
                                Timer1.Enabled = True
                            Else
                                Form1.Show()
                                Me.Close()
                            End If
                        End If
                    Else
                        Me.Close()
                    End If
                Else
                    Me.Close()
                End If
            End If
        Catch ex As Exception
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Each tick logs the current percentage. Once downloaded is true, the timer stops itself
    ''' before unpacking, so extraction and Exe run only once.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If zt = "down" Then
            Dbug("正在下载更新包" & ProgressBar1.Value & "%")
            If downloaded Then
                Dbug("读取版本文件：" & ver)
                Timer1.Enabled = False
                ' Extracts into a folder named like the zip without its extension; only a True
                ' result starts the installer.
                If DecompressZip(System.IO.Path.GetTempPath & "brivatec_upfile" & ver & ".zip", System.IO.Path.GetTempPath & "brivatec_upfile" & ver & "\") = True Then
                    Exe()
                End If
            End If
        End If
    End Sub

#Region "运行更新程序"
    '显示更新信息
    Private Sub Dbug(ByVal s As String)
        ' Appends the line and scrolls to the end so the newest message stays visible.
        TextBox1.Visible = True
        TextBox1.Text += s & vbCrLf
        TextBox1.SelectionStart = TextBox1.Text.Length
        TextBox1.ScrollToCaret()
    End Sub

    Public Sub Download_ProgressChanged(ByVal sender As System.Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        Try
            ' A failure while setting the bar shows the download error message but does not stop
            ' the download.
            ProgressBar1.Value = e.ProgressPercentage
        Catch ex As Exception
            MessageBox.Show("更新文件下载出错，请到网站上下载更新包")
        End Try
    End Sub

    '下载结束：成功才解压，出错则提示并关闭
    Private Sub Download_Completed(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        ' On success, only the flag is set; the timer, not this handler, carries the work forward.
        If e.Error Is Nothing Then
            downloaded = True
        Else
            Timer1.Enabled = False
            MessageBox.Show("更新文件下载出错，请到网站上下载更新包")
            Form1.Show()
            Me.Close()
        End If
    End Sub

    '获取更新文件信息
    Private Function gethttp(ByVal url As String, ByVal type As String) As String
        ' Lets the form process pending messages before the blocking request.
        Application.DoEvents()
        Dim httpRequest As HttpWebRequest = HttpWebRequest.Create(url)
        ' Redirects are followed manually so the final address can be returned for the "url" type.
        httpRequest.AllowAutoRedirect = False
        Dim httpResponse As HttpWebResponse = httpRequest.GetResponse
        Dim statusCode As HttpStatusCode = httpResponse.StatusCode
        ' A 301 or 302 recurses on the Location header with type "url", so a redirected "text"
        ' request returns the final address rather than the body.
        If statusCode = HttpStatusCode.MovedPermanently Or statusCode = HttpStatusCode.Found Then '原地址已经转移到一个新的url地址
            ' Closed, so that the redirect does not keep one of the two connections the download needs.
            httpResponse.Close()
            Return gethttp(httpResponse.Headers("Location"), "url")
        ElseIf statusCode = HttpStatusCode.OK Then
            ' The "url" type returns the address that answered 200 and discards the body; any
            ' other type returns the body text.
            If type = "url" Then
                httpResponse.Close()
                Return url
            Else
                Using stream As New StreamReader(httpResponse.GetResponseStream())
                    Return stream.ReadToEnd
                End Using
            End If
        Else
            ' Other status codes return an empty string, and only "url" requests show the message.
            httpResponse.Close()
            If type = "url" Then
                MessageBox.Show("更新文件下载出错，请到网站上下载更新包")
            End If
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Runs the extracted installer with the application folder as its working directory, then
    ''' exits the application.
    ''' </summary>
    Private Sub Exe()
        Dbug("更新文件：" & ver)
        Dim fi As FileInfo = New FileInfo(System.IO.Path.GetTempPath & "brivatec_upfile" & ver & "\jalvedor.exe")
        Dim info As ProcessStartInfo = New ProcessStartInfo
        info.FileName = System.IO.Path.GetTempPath & "brivatec_upfile" & ver & "\jalvedor.exe"
        ' Installers over 2,000,000 bytes get /silent; smaller ones get /verysilent /norestart.
        If fi.Length > 2000000L Then
            info.Arguments = "/silent"
        Else
            info.Arguments = "/verysilent /norestart"
        End If
        info.WorkingDirectory = Application.StartupPath
        Dim p As Process
        Try
            p = Process.Start(info)
        Catch ex As Win32Exception
            MessageBox.Show("更新程序启动失败，请到网站上下载更新包")
            Form1.Show()
            Me.Close()
            Return
        End Try
        If Not p.HasExited Then ' 判断进程是否启动
        End If

        ' Exits right after starting the installer, without waiting for it.
        Application.Exit()
    End Sub

#Region "解压程序集"
    ''' <summary>
    ''' Reads the archive entry by entry and writes each entry under folderPath, returning True when
    ''' the stream runs out; exceptions reach the caller.
    ''' </summary>
    Public Shared Function DecompressZip(ByVal zipPath As String, ByVal folderPath As String, Optional ByVal password As String = Nothing, Optional ByVal overwrite As Boolean = True) As Boolean
        Dim zipInStream As New ZipInputStream(System.IO.File.OpenRead(zipPath))
        If password <> Nothing Then
            zipInStream.Password = password
        End If

        ' In VB an empty string also equals Nothing, so both fall back to the startup folder.
        If folderPath = Nothing Then
            folderPath = Application.StartupPath
        End If
        ' The trailing separator keeps the prefix check below from accepting a sibling folder;
        ' without it, a base of C:\t\a would match C:\t\ab\x.
        If Not folderPath.EndsWith("\") Then
            folderPath &= "\"
        End If
        If Not Directory.Exists(folderPath) Then
            Directory.CreateDirectory(folderPath)
        End If
        Dim baseFull As String = Path.GetFullPath(folderPath)

        Dim entry As ZipEntry
        Do
            entry = zipInStream.GetNextEntry()
            If (entry Is Nothing) Then
                Exit Do
            End If
            ' GetFullPath resolves ".." segments in entry names before the containment check.
            Dim filePath As String = Path.GetFullPath(Path.Combine(folderPath, entry.Name))
            ' Entries resolving outside the target folder are skipped silently.
            If Not filePath.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
                Continue Do
            End If
            If (entry.IsDirectory) Then
                If (Not Directory.Exists(filePath)) Then
                    Directory.CreateDirectory(filePath)
                End If
            ElseIf (entry.IsFile) Then
                ' With overwrite False, existing files are left untouched and the next
                ' GetNextEntry skips that entry's data.
                If ((Not File.Exists(filePath)) OrElse (File.Exists(filePath) And overwrite)) Then
                    Dim fileStream As FileStream = File.Create(filePath)
                    Dim size As Integer
                    Const BUFFER_SIZE As Integer = 2048
                    ' VB array bounds are inclusive, so this allocates 2049 bytes; the loop reads
                    ' until Read returns 0 at the end of the entry.
                    Dim buffer As Byte() = New Byte(BUFFER_SIZE) {}

                    Do
                        size = zipInStream.Read(buffer, 0, buffer.Length)
                        If (size = 0) Then
                            Exit Do
                        End If
                        fileStream.Write(buffer, 0, size)
                    Loop
                    fileStream.Close()
                    ' Copies the entry's archived timestamp onto the written file.
                    File.SetLastWriteTime(filePath, entry.DateTime)
                End If
            End If
        Loop
        zipInStream.Close()

        Return True
    End Function
#End Region

#End Region
End Class
