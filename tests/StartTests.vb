''' <summary>
''' Tests the program's start: the window title and the lookup page carry the assembly version, and
''' a session id is made as a GUID, saved as the setting sid and read back by the next run. The home
''' and favorites buttons load their pages. A second process is refused with a box titled 提示 while
''' the first keeps running.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartShowsTheLookupPageAndKeepsTheSessionId()
        ClearSettings()
        Dim sid As String
        Using run As New AppRun()
            Assert.Equal("jalvedor v" & Version, run.Ui(Function() run.Form.Text))
            Assert.Equal("https://www.keylookup.example/?pcver=" & Version, run.Url())
            sid = run.Form.sid
            Assert.True(Guid.TryParse(sid, Nothing))
            Assert.Equal(sid, run.Setting("sid"))
        End Using
        Using run As New AppRun()
            Assert.Equal(sid, run.Form.sid)
        End Using
    End Sub

    <Fact>
    Public Sub HomeAndFavoritesButtonsLoadTheirPages()
        Using run As New AppRun()
            run.Ui(Sub() run.Form.Button1.PerformClick())
            Assert.Equal("https://www.keylookup.example/", run.Url())
            run.Ui(Sub() run.Form.Button2.PerformClick())
            Assert.Equal("https://www.keylookup.example/favorites.shtml", run.Url())
        End Using
    End Sub

    ''' <summary>Two copies of the program as the README starts it, each a process named jalvedor.</summary>
    <Fact>
    Public Sub SecondStartIsRefused()
        Dim windows As Integer = WindowsNamed("jalvedor v" & Version).Length
        Dim first As Process = StartProgram()
        Dim second As Process = Nothing
        Try
            WaitFor(Function() WindowsNamed("jalvedor v" & Version).Length > windows, "the first window")
            second = StartProgram()
            WaitFor(Function() WindowsNamed("提示").Any(), "the refusal")
            ' OK, pressed with Enter, and pressed again until the box has taken the key.
            WaitFor(Function()
                        ' Enter goes to the refusal box, and WaitForExit gives the second copy two
                        ' seconds each time before the key is sent again.
                        Shell("xdotool windowactivate --sync " & WindowsNamed("提示").FirstOrDefault() & " key Return")
                        Return second.WaitForExit(2000)
                    End Function, "the second copy to exit")
            Assert.False(first.HasExited)
        Finally
            ' Both copies are killed if still running, so a failed assertion does not leave a
            ' process behind that would make later starts be refused.
            For Each copy As Process In {first, second}
                If copy IsNot Nothing AndAlso Not copy.HasExited Then copy.Kill()
            Next
        End Try
    End Sub
End Class
