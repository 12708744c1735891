''' <summary>
''' Runs Program.Main in the test's process. Main's message loop runs on the test's thread, and a
''' timer in that loop takes the test's steps, one a tick.
''' </summary>
Module Saver

    Public ReadOnly ConfigFolder As String =
        Path.Combine(Path.GetTempPath(), "molecule-tests-" & Process.GetCurrentProcess().Id)

    ''' <summary>
    ''' Set before MoleculeSettings first reads it, so that no test reads or writes a real user's
    ''' settings.
    ''' </summary>
    Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", ConfigFolder)
    End Sub

    Public Function SettingsFile() As String
        Return Path.Combine(ConfigFolder, "Screensavers", "Molecule.Settings.INI")
    End Function

    ''' <summary>
    ''' Runs Main with args, taking one step every half second inside its message loop. A failing
    ''' step, or a Main still running five seconds after the last step, closes every form and fails
    ''' the test; so does a Main that returns before the last step.
    ''' </summary>
    Public Sub RunMain(args As String(), ParamArray steps As Action())
        Dim failure As Exception = Nothing
        Dim ticks As Integer = 0
        Using timer As New Timer() With {.Interval = 500}
            AddHandler timer.Tick,
                Sub(s, e)
                    ticks += 1
                    Try
                        If ticks <= steps.Length Then
                            steps(ticks - 1).Invoke()
                        ElseIf ticks > steps.Length + 10 Then
                            Throw New TimeoutException("Main did not return.")
                        End If
                    Catch ex As Exception
                        failure = ex
                        timer.Stop()
                        Application.Exit()
                    End Try
                End Sub
            timer.Start()
            Program.Main(args)
        End Using
        ' Mono keeps the forms that Main's loop did not close (a full-screen saver's blank forms)
        ' open until the process ends, as it does when Main returns; here the next test goes on.
        For Each left As Form In Application.OpenForms.Cast(Of Form)().ToList()
            left.Dispose()
        Next
        If failure IsNot Nothing Then
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        End If
        Assert.True(ticks >= steps.Length, "Main returned before step " & (ticks + 1) & ".")
    End Sub

    Public Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().Single()
    End Function

    ''' <summary>
    ''' Every control of the type inside parent, in the order they were added.
    ''' </summary>
    Public Function Find(Of T As Control)(parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then found.Add(DirectCast(child, T))
            found.AddRange(Find(Of T)(child))
        Next
        Return found
    End Function

    Public Function Button(dialog As Form, text As String) As Button
        Return Find(Of Button)(dialog).Single(Function(b) b.Text = text)
    End Function

    ''' <summary>
    ''' A key as the form's own key handler takes it.
    ''' </summary>
    Public Sub Press(form As Form, key As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).
            Invoke(form, {New KeyEventArgs(key)})
    End Sub

    ''' <summary>
    ''' A private field of the saver, such as its list of atoms.
    ''' </summary>
    Public Function Field(saver As Form1, name As String) As Object
        Return GetType(Form1).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(saver)
    End Function

End Module
