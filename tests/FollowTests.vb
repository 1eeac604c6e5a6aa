Imports System.Threading

''' <summary>自动跟查: the taskbar's windows come from the user32 stand-in's window file.</summary>
Public Class FollowTests
    ''' <summary>
    ''' Start of every address the browser is expected to hold; a followed song is loaded as this
    ''' address with "#" and "artist - song" after it.
    ''' </summary>
    Private Const Site As String = "https://www.keylookup.example/"

    Private Sub ShowWindows(ParamArray windows As String())
        ' Each window is written as "class|title|visible" with the bars turned to tabs, one line
        ' per window, and each call replaces the whole list; a 0 in the last field stands for a
        ' hidden window.
        File.WriteAllLines(WindowFile, windows.Select(Function(w) w.Replace("|", vbTab)))
    End Sub

    <Fact>
    Public Sub ChosenPlayersSongIsLookedUpAndFollowed()
        ' No settings file, so the second run below can only show this player if this run saved
        ' it.
        ClearSettings()
        ShowWindows("kugou_ui|歌手 - 歌名 - 酷狗音乐|1")
        Using run As New AppRun()
            run.Ui(Sub() run.Form.ComboBox1.Text = "酷狗音乐")
            WaitFor(Function() run.Url() = Site & "#歌手 - 歌名", "the song")
            ' Only the title changes while the run stays open, so the page must follow a new song
            ' in the same window.
            ShowWindows("kugou_ui|歌手二 - 歌名二 - 酷狗音乐|1")
            WaitFor(Function() run.Url() = Site & "#歌手二 - 歌名二", "the next song")
        End Using
        Using run As New AppRun()
            Assert.Equal("酷狗音乐", run.Ui(Function() run.Form.ComboBox1.Text))
        End Using
    End Sub

    ''' <summary>Each player's title becomes "artist - song" (the song alone where it has no artist), cut at a bracket, without "?".</summary>
    <Theory>
    <InlineData("酷狗音乐", "kugou_ui", "歌手 - 歌名 - 酷狗音乐")>
    <InlineData("酷我音乐", "kwmusicmaindlg", "歌名-歌手-酷我音乐")>
    <InlineData("QQ音乐", "TXGuiFoundation", "歌名 - 歌手")>
    <InlineData("网易云音乐", "OrpheusBrowserHost", "歌名 - 歌手")>
    <InlineData("QQ音乐", "TXGuiFoundation", "歌名(Live) - 歌手")>
    <InlineData("QQ音乐", "TXGuiFoundation", "歌名（伴奏版） - 歌手")>
    <InlineData("QQ音乐", "TXGuiFoundation", "歌名? - 歌手")>
    <InlineData("酷狗音乐", "kugou_ui", "歌名 - 酷狗音乐", "歌名")>
    <InlineData("酷我音乐", "kwmusicmaindlg", "歌名-酷我音乐", "歌名")>
    Public Sub TitleBecomesArtistAndSong(player As String, windowClass As String, title As String, Optional expected As String = "歌手 - 歌名")
        ' For example "歌名-歌手-酷我音乐" gives "歌手 - 歌名", and "歌名（伴奏版） - 歌手" is cut at the full-width
        ' bracket to the same.
        ShowWindows(windowClass & "|" & title & "|1")
        Using run As New AppRun()
            run.Ui(Sub() run.Form.ComboBox1.Text = player)
            WaitFor(Function() run.Url() = Site & "#" & expected, expected)
        End Using
    End Sub

    <Fact>
    Public Sub OtherPlayersHiddenWindowsAndTheSameTitleAreNotLoaded()
        ShowWindows("TXGuiFoundation|歌名 - 歌手|1", "kugou_ui|歌手 - 歌名 - 酷狗音乐|0")
        Using run As New AppRun()
            run.Ui(Sub() run.Form.ComboBox1.Text = "酷狗音乐")
            ' A fixed wait, since what is checked is that nothing changes: neither the other
            ' player's visible window nor the chosen player's hidden one replaces the start page.
            Thread.Sleep(1200)
            Assert.Equal(Site & "?pcver=" & Version, run.Url())
            ShowWindows("kugou_ui|歌手 - 歌名 - 酷狗音乐|1")
            WaitFor(Function() run.Url() = Site & "#歌手 - 歌名", "the song")
            run.Ui(Sub() run.Form.Button1.PerformClick())
            ' Button1 has loaded the plain site, and the title is still the one already followed,
            ' so it must not be loaded again.
            Thread.Sleep(1200)
            Assert.Equal(Site, run.Url())
        End Using
    End Sub

    <Fact>
    Public Sub CaptchaPageShowsTheHiddenWindowAndIsNotLeft()
        ClearSettings()
        ShowWindows("kugou_ui|歌手 - 歌名 - 酷狗音乐|1")
        Using run As New AppRun()
            run.HideAtTop()
            ' The captcha page is loaded while the window is hidden at the top; choosing the
            ' player must show the window again but leave that page in place.
            run.Ui(Sub() DirectCast(run.Form.Panel1.Controls(0), CefSharp.WinForms.ChromiumWebBrowser).Load(Site & "tcaptcha.shtml"))
            run.Ui(Sub() run.Form.ComboBox1.Text = "酷狗音乐")
            WaitFor(Function() run.Ui(Function() run.Form.Location) = New Point(300, 0), "the window to be shown")
            Thread.Sleep(1200)
            Assert.Equal(Site & "tcaptcha.shtml", run.Url())
        End Using
    End Sub
End Class
