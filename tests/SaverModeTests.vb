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
            g.CopyFromScreen(form.PointToScreen(Point.Empty), Point.Empty, form.ClientSize)
        End Using
        Return shot
    End Function

    <Fact>
    Public Sub DemoDrawsMovingAtomsUntilEscape()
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
                    For x As Integer = 0 To first.Width - 1 Step 2
                        For y As Integer = 0 To first.Height - 1 Step 2
                            If first.GetPixel(x, y).ToArgb() <> demo.BackColor.ToArgb() Then lit += 1
                            If first.GetPixel(x, y) <> second.GetPixel(x, y) Then changed += 1
                        Next
                    Next
                    Assert.True(lit > 1000, "Too few atoms drawn: " & lit)
                    Assert.True(changed > 100, "The atoms did not move: " & changed)
                    Press(demo, Keys.Escape)
                End Sub)
        Assert.True(demo.IsDisposed)
    End Sub

    <Fact>
    Public Sub FullScreenCoversEveryScreenAndEndsOnAMouseMove()
        Dim saver As Form1 = Nothing
        Dim start As Point
        SaverInput.ResetMouse()
        RunMain({"/s"},
                Sub()
                    Assert.Equal(2, Screen.AllScreens.Length)
                    saver = OpenForm(Of Form1)()
                    Assert.Equal(Screen.PrimaryScreen.Bounds, saver.Bounds)
                    Assert.Equal(Screen.AllScreens.Single(Function(s) Not s.Primary).Bounds,
                                 OpenForm(Of BlankScreenForm)().Bounds)
                    start = Cursor.Position
                    Cursor.Position = start + New Size(4, 3)
                End Sub,
                Sub()
                    Assert.False(saver.IsDisposed)
                    Cursor.Position = start + New Size(20, 0)
                End Sub)
        ' Main has returned, which ends the saver's process and every form in it.
        Assert.True(saver.IsDisposed)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub PreviewFillsTheHostWindowUntilItGoes(colon As Boolean)
        Using host As New Form() With {.StartPosition = FormStartPosition.Manual,
                                       .Location = New Point(50, 50),
                                       .ClientSize = New Size(400, 300)}
            Dim pane As New Panel() With {.Location = New Point(20, 30), .Size = New Size(320, 240)}
            host.Controls.Add(pane)
            host.Show()
            Dim handle As String = pane.Handle.ToString()
            RunMain(If(colon, {"/p:" & handle}, {"/p", handle}),
                    Sub()
                        Dim preview As Form1 = OpenForm(Of Form1)()
                        Assert.Equal(pane.ClientSize, preview.ClientSize)
                        Assert.Equal(pane.PointToScreen(Point.Empty), preview.PointToScreen(Point.Empty))
                        pane.Dispose()
                    End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub PreviewWithAnUnparsableHandleStartsNothing()
        RunMain({"/p", "window"})
        Assert.Equal(0, Application.OpenForms.Count)
    End Sub

End Class
