''' <summary>
''' Tests the window's settings through runs in this process: always-on-top, edge hiding with its
''' tray icon, and the saved size and place are each changed in one run and read back by a second
''' run. Moves and resizes go through the window manager (Drag), so the program sees them as user
''' drags, and positions are polled until they settle. Further tests check that a saved place off
''' the screen is pulled back and that the window keeps a minimum size.
''' </summary>
Public Class WindowTests
    <Fact>
    Public Sub AlwaysOnTopIsKeptAcrossRuns()
        ClearSettings()
        Using run As New AppRun()
            ' Always on top also takes away the minimize box, and is saved at once as zd=True,
            ' before the run is closed.
            run.Ui(Sub() run.Form.CheckBox1.Checked = True)
            Assert.True(run.Ui(Function() run.Form.TopMost AndAlso Not run.Form.MinimizeBox))
            Assert.Equal("True", run.Setting("zd"))
        End Using
        Using run As New AppRun()
            Assert.True(run.Ui(Function() run.Form.CheckBox1.Checked AndAlso run.Form.TopMost))
            run.Ui(Sub() run.Form.CheckBox1.Checked = False)
            Assert.True(run.Ui(Function() Not run.Form.TopMost AndAlso run.Form.MinimizeBox))
            Assert.Equal("False", run.Setting("zd"))
        End Using
    End Sub

    ''' <summary>
    ''' Edge hiding on: the window snaps to the edge it is dragged past, hides when the mouse leaves
    ''' it, leaving a strip, and comes back when the mouse moves over the strip. It is kept.
    ''' </summary>
    <Theory>
    <InlineData("T")>
    <InlineData("L")>
    <InlineData("R")>
    Public Sub EdgeHidingHidesAtTheEdgeAndComesBack(edge As String)
        ClearSettings()
        Using run As New AppRun()
            run.Ui(Sub() run.Form.CheckBox2.Checked = True)
            Assert.Equal("True", run.Setting("tb"))
            Dim size As Size = run.Ui(Function() run.Form.Size)
            Dim screenWidth As Integer = run.Form.m_coWidth
            ' Each drag overshoots its edge, by 3 px at the top and 20 at the sides; the window
            ' must snap flush, e.g. at the right edge from screenWidth - width + 20 to screenWidth
            ' - width.
            Dim moved As New Dictionary(Of String, Point) From {{"T", New Point(300, 3)}, {"L", New Point(-20, 200)}, {"R", New Point(screenWidth - size.Width + 20, 200)}}
            Dim snapped As New Dictionary(Of String, Point) From {{"T", New Point(300, 0)}, {"L", New Point(0, 200)}, {"R", New Point(screenWidth - size.Width, 200)}}
            ' Points within 5 px of the edge, inside the strip the hidden window leaves on the
            ' screen.
            Dim strip As New Dictionary(Of String, Point) From {{"T", New Point(400, 5)}, {"L", New Point(5, 400)}, {"R", New Point(screenWidth - 5, 400)}}
            ' How much of the window stays on the screen when it is hidden: the program leaves 10 px,
            ' and the window manager keeps some of its frame there too.
            Dim stays As New Dictionary(Of String, Func(Of Rectangle, Integer)) From {{"T", Function(b) b.Bottom}, {"L", Function(b) b.Right}, {"R", Function(b) screenWidth - b.Left}}

            run.Drag("windowmove", moved(edge).X, moved(edge).Y)
            WaitFor(Function() run.Ui(Function() run.Form.Location) = snapped(edge), "the window to snap to the edge")
            ' The mouse enters the window, over no control, and leaves it.
            Dim inside As Point = run.Ui(Function() run.Form.PointToScreen(New Point(3, 3)))
            run.MouseTo(inside.X, inside.Y)
            Threading.Thread.Sleep(300)
            ' 900 px away from the strip point and down at y 900, so the mouse has left the
            ' window.
            run.MouseTo(strip(edge).X + If(edge = "R", -900, 900), 900)
            WaitFor(Function() Not run.Ui(Function() run.Form.Panel1.Visible), "the window to hide")
            WaitFor(Function() stays(edge)(run.Ui(Function() run.Form.Bounds)) < 100, "only a strip on the screen")
            ' Hidden means at least 10 px and at most 100 px still showing; e.g. at the top, a
            ' window whose bottom is at y 30 passes.
            Assert.InRange(stays(edge)(run.Ui(Function() run.Form.Bounds)), 10, 100)

            run.MouseTo(strip(edge).X, strip(edge).Y)
            WaitFor(Function() run.Ui(Function() run.Form.Location) = snapped(edge), "the window to come back")
            Assert.True(run.Ui(Function() run.Form.Panel1.Visible AndAlso run.Form.Opacity = 1))
        End Using
        Using run As New AppRun()
            Assert.True(run.Ui(Function() run.Form.CheckBox2.Checked AndAlso run.TrayIcon().Visible))
        End Using
    End Sub

    <Fact>
    Public Sub TrayMenuShowsTheHiddenWindowAndExits()
        ClearSettings()
        Using run As New AppRun()
            ' With edge hiding off the tray icon is not shown; hiding the window at the top shows
            ' it.
            Assert.False(run.TrayIcon().Visible)
            run.HideAtTop()
            Assert.True(run.TrayIcon().Visible)

            run.Ui(Sub() run.Form.显示ToolStripMenuItem.PerformClick())
            WaitFor(Function() run.Ui(Function() run.Form.Location) = New Point(300, 0), "the window to come back")
            Assert.True(run.Ui(Function() run.Form.Panel1.Visible AndAlso run.Form.Opacity = 1))

            run.Ui(Sub() run.Form.退出ToolStripMenuItem1.PerformClick())
            WaitFor(Function() run.Ended, "the program to exit")
        End Using
    End Sub

    <Fact>
    Public Sub SizeAndPlaceAreSavedOnCloseAndRestored()
        ClearSettings()
        Dim place As New Rectangle(120, 90, 500, 600)
        Using run As New AppRun()
            run.Ui(Sub() run.Form.Bounds = place)
            WaitFor(Function() run.Ui(Function() run.Form.Bounds) = place, "the window to move")
        End Using
        Using run As New AppRun()
            ' Closing the first run saved the bounds as the strings W, H, X and Y.
            Assert.Equal({"500", "600", "120", "90"}, {run.Setting("W"), run.Setting("H"), run.Setting("X"), run.Setting("Y")})
            WaitFor(Function() run.Ui(Function() run.Form.Bounds) = place, "the window to be restored")
        End Using
    End Sub

    ''' <summary>
    ''' A place saved off the screen (a window closed while hidden, or on a screen since removed)
    ''' is brought back 50 px inside.
    ''' </summary>
    <Theory>
    <InlineData(-300, -40)>
    <InlineData(9000, 9000)>
    Public Sub SavedPlaceIsKeptOnTheScreen(x As Integer, y As Integer)
        ' Only X and Y are written; e.g. x = 9000 gives screen width - window width - 50, and x =
        ' -300 gives 50.
        WriteSettings("X=" & x, "Y=" & y)
        Using run As New AppRun()
            Dim size As Size = run.Ui(Function() run.Form.Size)
            Dim screen As Size = SystemInformation.PrimaryMonitorSize
            Dim expected As New Point(If(x < 0, 50, screen.Width - size.Width - 50), If(y < 0, 50, screen.Height - size.Height - 50))
            WaitFor(Function() run.Ui(Function() run.Form.Location) = expected, "the window at " & expected.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub WindowKeepsItsMinimumSizeAndHidesTheButtonsWhenNarrow()
        Using run As New AppRun()
            run.Drag("windowsize", 200, 200)
            WaitFor(Function() run.Ui(Function() run.Form.Size) = New Size(350, 435), "the minimum size")
            Assert.False(run.Ui(Function() run.Form.Button1.Visible OrElse run.Form.Button2.Visible))
            ' CheckBox2 stays 95 px from the right edge: at the minimum width 350 its Left is 255.
            Assert.Equal(350 - 95, run.Ui(Function() run.Form.CheckBox2.Left))
            run.Drag("windowsize", 600, 500)
            WaitFor(Function() run.Ui(Function() run.Form.Width) > 600, "the window to widen")
            Assert.True(run.Ui(Function() run.Form.Button1.Visible AndAlso run.Form.Button2.Visible))
            Assert.Equal(run.Ui(Function() run.Form.Width) - 95, run.Ui(Function() run.Form.CheckBox2.Left))
        End Using
    End Sub
End Class
