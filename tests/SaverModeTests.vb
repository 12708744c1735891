''' <summary>
''' The three saver modes as Program.Main starts them: demo window, full screen, preview.
''' </summary>
Public Class SaverModeTests

    ''' <summary>
    ''' The form's client area as it stands on the screen.
    ''' </summary>
    Private Shared Function Picture(form As Form) As Bitmap
        Dim shot As New Bitmap(form.ClientSize.Width, form.ClientSize.Height)
        Using g As Graphics = Graphics.FromImage(shot)
            ' CopyFromScreen reads the real screen, so the picture is whatever shows in the form's
            ' area when the step runs.
            g.CopyFromScreen(form.PointToScreen(Point.Empty), Point.Empty, form.ClientSize)
        End Using
        Return shot
    End Function

    <Fact>
    Public Sub DemoDrawsMovingAtomsUntilEscape()
        ' Set in the first step and read in the second and after RunMain, because each step runs
        ' on its own tick, half a second apart.
        Dim demo As Form1 = Nothing
        Dim first As Bitmap = Nothing
        RunMain({"/d"},
                Sub()
                    demo = OpenForm(Of Form1)()
                    first = Picture(demo)
                End Sub,
                Sub()
                    Dim second As Bitmap = Picture(demo)
                    Dim lit, changed As Integer
                    ' Sampling every second pixel on each axis looks at a quarter of the pixels,
                    ' so both thresholds below count only that quarter.
                    For x As Integer = 0 To first.Width - 1 Step 2
                        For y As Integer = 0 To first.Height - 1 Step 2
                            If first.GetPixel(x, y).ToArgb() <> demo.BackColor.ToArgb() Then lit += 1
                            ' Compares the two pictures taken a tick apart, so only pixels that
                            ' changed within that half second count.
                            If first.GetPixel(x, y) <> second.GetPixel(x, y) Then changed += 1
                        Next
                    Next
                    Assert.True(lit > 1000, "Too few atoms drawn: " & lit)
                    Assert.True(changed > 100, "The atoms did not move: " & changed)
                    ' Escape goes through the form's own key handler, and it has to end Main
                    ' before the timeout for the disposal check below to run.
                    Press(demo, Keys.Escape)
                End Sub)
        Assert.True(demo.IsDisposed)
    End Sub

    <Fact>
    Public Sub FullScreenCoversEveryScreenAndEndsOnAMouseMove()
        Dim saver As Form1 = Nothing
        Dim start As Point
        ' Resets the shared pointer state so that the saver's first mouse move does not count
        ' against a position left from another test.
        SaverInput.ResetMouse()
        RunMain({"/s"},
                Sub()
                    ' The test needs a display with exactly two screens; any other count fails
                    ' this first step.
                    Assert.Equal(2, Screen.AllScreens.Length)
                    saver = OpenForm(Of Form1)()
                    Assert.Equal(Screen.PrimaryScreen.Bounds, saver.Bounds)
                    Assert.Equal(Screen.AllScreens.Single(Function(s) Not s.Primary).Bounds,
                                 OpenForm(Of BlankScreenForm)().Bounds)
                    start = Cursor.Position
                    ' A (4,3) move is within ten pixels on each axis, so the next step expects the
                    ' saver still open.
                    Cursor.Position = start + New Size(4, 3)
                End Sub,
                Sub()
                    Assert.False(saver.IsDisposed)
                    ' Twenty pixels from start is more than ten on one axis, which has to end Main
                    ' before the five-second timeout.
                    Cursor.Position = start + New Size(20, 0)
                End Sub)
        ' Main has returned, which ends the saver's process and every form in it.
        Assert.True(saver.IsDisposed)
    End Sub

    ' The host of a preview is another X client: these let the test be one, on its own connection.
    Private Declare Function XOpenDisplay Lib "libX11.so.6" (name As IntPtr) As IntPtr
    Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (display As IntPtr) As IntPtr
    Private Declare Function XCreateSimpleWindow Lib "libX11.so.6" (display As IntPtr, parent As IntPtr,
        x As Integer, y As Integer, width As UInteger, height As UInteger, border As UInteger,
        borderColour As ULong, background As ULong) As IntPtr
    Private Declare Function XMapWindow Lib "libX11.so.6" (display As IntPtr, window As IntPtr) As Integer
    Private Declare Function XSync Lib "libX11.so.6" (display As IntPtr, discard As Boolean) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (display As IntPtr) As Integer

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub PreviewFillsTheHostWindowUntilItGoes(colon As Boolean)
        Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
        ' The host sits at (70,80) and is 320 by 240 with no border; the preview's client size and
        ' screen origin are checked against these numbers.
        Dim host As IntPtr = XCreateSimpleWindow(display, XDefaultRootWindow(display), 70, 80, 320, 240, 0, 0, 0)
        XMapWindow(display, host)
        ' XSync makes the server create and map the window before Main is given its id.
        XSync(display, False)
        ' The two InlineData cases pass the handle as one "/p:id" argument and as "/p" followed by
        ' the id; with one step, Main must return within five seconds of the host going away.
        RunMain(If(colon, {"/p:" & host.ToString()}, {"/p", host.ToString()}),
                Sub()
                    Dim preview As Form1 = OpenForm(Of Form1)()
                    Assert.Equal(New Size(320, 240), preview.ClientSize)
                    Assert.Equal(New Point(70, 80), preview.PointToScreen(Point.Empty))
                    ' Closing the connection destroys the host's window, as when its program ends.
                    XCloseDisplay(display)
                End Sub)
    End Sub

    <Fact>
    Public Sub PreviewWithAnUnparsableHandleStartsNothing()
        ' With no steps, any return of Main passes, and only a Main still running after ten ticks
        ' fails.
        RunMain({"/p", "window"})
        Assert.Equal(0, Application.OpenForms.Count)
    End Sub

End Class
