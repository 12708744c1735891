' Stores the screensaver's settings, picks a run mode from the command line, and supplies the
' settings dialog, the blank forms for secondary screens and the shared mouse-movement check. Main
' reads the first argument, sets DPI awareness, then runs the saver, the preview inside a host
' window, the demo, or the settings dialog. MoleculeSettings keeps its values in public fields and
' saves them to an INI file by reflection. SettingsForm edits one shared MoleculeSettings object
' in place and calls the caller's action after each change, so a running saver updates at once. OK
' saves the file, and any other close restores the copy taken when the dialog opened.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Globalization
Imports System.IO

''' <summary>
''' Holds every tunable value. Save, Load and CopyFrom find fields by reflection, so each public
''' instance field is saved under its own name with no further code.
''' </summary>
Public Class MoleculeSettings

    ''' <summary>
    ''' Each field must be Integer, Single or Color, because ParseValue reads only those types. Save
    ''' would write a field of any other type, but Load would always leave it at its default.
    ''' </summary>
    Public AtomCount As Integer = 40
    Public AtomSize As Single = 40
    Public FormationSize As Single = 320
    Public OrbitSpeed As Single = 0.6
    Public OrbitTiltDeg As Single = 20
    Public OrbitSeconds As Single = 5
    Public BounceSeconds As Single = 6
    Public BounceSpeed As Single = 700
    Public Gravity As Single = 0
    ''' <summary>
    ''' Used as a flag: the dialog treats any value of 1 or more as "multiple colours" and writes
    ''' back only 1 or 0.
    ''' </summary>
    Public AtomsMultipleColours As Integer = 1
    Public AtomsSingleColour As Color = Color.White
    Public BackgroundColour As Color = Color.Black
    Public StatusBarColour As Color = Color.FromName("LightBlue")

    ''' <summary>
    ''' A per-user file under the roaming application data folder. Save creates the Screensavers
    ''' folder if it is missing.
    ''' </summary>
    Private Shared ReadOnly FilePath As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                     "Screensavers",
                     "Molecule.Settings.INI")

    ''' <summary>
    ''' Read once per type. Any public instance field added later joins Save, Load and CopyFrom
    ''' automatically.
    ''' </summary>
    Private Shared ReadOnly Fields As FieldInfo() =
        GetType(MoleculeSettings).GetFields(BindingFlags.Instance Or
                                           BindingFlags.Public)

    ''' <summary>
    ''' Every field is a value type (Integer, Single or Color), so the shallow copy shares nothing
    ''' with the source. Later edits to either object leave the other unchanged.
    ''' </summary>
    Public Function Clone() As MoleculeSettings
        Return DirectCast(MemberwiseClone(), MoleculeSettings)
    End Function

    ''' <summary>
    ''' Copies into the existing object rather than replacing it, so any code that holds a reference
    ''' to this instance sees the new values.
    ''' </summary>
    Public Sub CopyFrom(other As MoleculeSettings)
        For Each f As FieldInfo In Fields
            f.SetValue(Me, f.GetValue(other))
        Next
    End Sub

    ''' <summary>
    ''' Writes one "Name=value" line per field, in the order reflection returns the fields, and
    ''' replaces the whole file.
    ''' </summary>
    Public Sub Save()
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))

        Dim Lines As IEnumerable(Of String) =
            Fields.Select(Function(f) f.Name & "=" &
            FormatValue(f.GetValue(Me)))

        File.WriteAllLines(FilePath, Lines)
    End Sub

    ''' <summary>
    ''' Starts from defaults and overwrites only the fields that parse. A missing file, an
    ''' unreadable file, an unknown name or a bad value each leave the affected fields at their
    ''' defaults, and no exception reaches the caller.
    ''' </summary>
    Public Shared Function Load() As MoleculeSettings
        Dim Settings As New MoleculeSettings()

        If Not File.Exists(FilePath) Then
            Return Settings
        End If

        Try
            Dim Lines() As String = File.ReadAllLines(FilePath)
            For Each oLine As String In Lines
                Dim Index As Integer = oLine.IndexOf("="c)
                ' Skips lines with no "=" (-1) and lines starting with "=" (0), because either
                ' would give an empty field name.
                If Index <= 0 Then
                    Continue For
                End If

                Dim sFieldName As String =
                oLine.Substring(0, Index).Trim()
                Dim sValue As String = oLine.Substring(Index + 1).Trim()

                Dim cField As FieldInfo = Fields.FirstOrDefault(Function(f) _
                    f.Name = sFieldName)
                If cField Is Nothing Then
                    ' Unknown setting – ignore (version tolerance)
                    Continue For
                End If

                Try
                    cField.SetValue(Settings, ParseValue(cField.FieldType,
                                                         sValue))
                Catch ex As FormatException
                    ' Malformed value – keep default
                Catch ex As OverflowException
                    ' Out of range – keep default
                End Try
            Next
        Catch ex As IOException
            ' Corrupt or unreadable file – return defaults
        Catch ex As UnauthorizedAccessException
            ' No access to the file – return defaults
        End Try

        Return Settings
    End Function

    ''' <summary>
    ''' Colours are stored as one signed ARGB integer, so Color.White is saved as -1. Everything
    ''' else uses the invariant culture, so 0.6 is always written as "0.6", even in locales that use
    ''' a comma.
    ''' </summary>
    Private Shared Function FormatValue(value As Object) As String
        If TypeOf value Is Color Then
            Return DirectCast(value, Color).ToArgb().ToString(CultureInfo.InvariantCulture)
        End If

        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Both parsers use the invariant culture to match FormatValue. A colour rebuilt with FromArgb
    ''' keeps its ARGB value but not a known-colour name such as LightBlue.
    ''' </summary>
    Private Shared Function ParseValue(type As Type, text As String) As Object
        If type Is GetType(Integer) Then
            Return Integer.Parse(text, CultureInfo.InvariantCulture)
        End If

        If type Is GetType(Single) Then
            Return Single.Parse(text,
            CultureInfo.InvariantCulture)
        End If

        If type Is GetType(Color) Then
            Return Color.FromArgb(
                Integer.Parse(text, CultureInfo.InvariantCulture))
        End If

        ' Any other field type ends here, and Load catches the FormatException and keeps the
        ' default.
        Throw New FormatException()
    End Function
End Class

Module Program

    ''' <summary>
    ''' Set by SettingsForm whenever the atom colours, or all the settings at once, may have
    ''' changed.
    ''' </summary>
    Public gbBallColourChanged As Boolean = False

    ''' <summary>
    ''' The first argument picks the mode: /s runs the saver, /p previews in the window whose handle
    ''' follows, /d runs the demo, and anything else, including no argument, opens the settings
    ''' dialog.
    ''' </summary>
    Sub Main(args() As String)
        ' Parse mode and parameter
        Dim sMode As String = If(args.Length > 0, args(0).Trim().ToLowerInvariant(), "")
        Dim sModePrefix As String = If(sMode.Length >= 2, sMode.Substring(0, 2), "")
        ' "/p:1234" gives prefix "/p" and suffix "1234" from the same argument. "/p 1234" has only
        ' two characters in the first argument, so the suffix comes from the second argument.
        Dim sSuffix As String = If(sMode.Length > 3, sMode.Substring(3), If(args.Length > 1, args(1), ""))

        ' Enable high DPI for preview mode to match the parent window
        Dim nHandle As Long
        ' For a preview, the thread adopts the host window's DPI awareness so its pixel sizes
        ' match the window it is drawn into. Every other mode marks the whole process as DPI
        ' aware.
        If sModePrefix = "/p" Then
            If Long.TryParse(sSuffix, nHandle) Then
                Try
                    NativeMethods.SetThreadDpiAwarenessContext(NativeMethods.GetWindowDpiAwarenessContext(New IntPtr(nHandle)))
                Catch ex As EntryPointNotFoundException
                    ' Older Windows versions lack this API - keep the default

                End Try
            End If
        Else
            NativeMethods.SetProcessDPIAware()
        End If

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Select Case sModePrefix

            ' The blank forms are shown before Application.Run, so they run on the same message
            ' loop as the main form, and any Application.Exit closes all of them.
            Case "/s"
                ' Create a blank form for each screen
                For Each loScreen As Screen In Screen.AllScreens
                    ' Exclude the primary screen
                    If Not loScreen.Primary Then
                        Dim loForm As New BlankScreenForm(loScreen)
                        loForm.Show()
                    End If
                Next

                ' Create a visible form on the primary screen
                Application.Run(New Form1(SaverMode.Screensaver, IntPtr.Zero))

            Case "/p"
                ' If the handle does not parse, no form runs and Main returns, which ends the
                ' process.
                If Long.TryParse(sSuffix, nHandle) Then
                    Application.Run(New Form1(SaverMode.Preview, New IntPtr(nHandle)))
                End If

            Case "/d"
                Application.Run(New Form1(SaverMode.Demo, IntPtr.Zero))

            ' Settings mode has no saver running, so the apply action does nothing and the dialog
            ' is given no main form whose background it could recolour.
            Case Else
                ' Load the saved settings
                Dim loSettings As MoleculeSettings = MoleculeSettings.Load()

                ' Create and configure the settings dialog
                Dim loStartupSettings As Action = Sub()
                                                  End Sub

                Dim loSettingsDlg As New SettingsForm(loSettings, loStartupSettings, Nothing)

                ' No parent form, so show the dialogue in the taskbar
                loSettingsDlg.StartPosition = FormStartPosition.CenterScreen
                loSettingsDlg.ShowInTaskbar = True

                ' Show the dialogue as modal
                loSettingsDlg.ShowDialog()

                ' Dispose of resource after modal dialog is closed
                loSettingsDlg.Dispose()

        End Select
    End Sub

End Module

Public Module SaverInput

    ''' <summary>
    ''' Movement must be more than 10 pixels on either axis. The check is strict, so exactly 10
    ''' pixels does not count.
    ''' </summary>
    Private Const MoveThresholdPixels As Integer = 10
    ''' <summary>
    ''' Shared by every form that calls MovedFarEnough. Callers pass screen coordinates, so one
    ''' start point works across all monitors.
    ''' </summary>
    Private startPoint As Point?
    Public Property Suspended As Boolean

    ''' <summary>
    ''' The first call after start or a reset only records the position and returns False. With a
    ''' start of (100,100), a move to (111,100) returns True, but (110,100) returns False.
    ''' </summary>
    Public Function MovedFarEnough(screenPos As Point) As Boolean

        If Suspended Then Return False

        If Not startPoint.HasValue Then
            startPoint = screenPos
            Return False
        End If

        Return Math.Abs(screenPos.X - startPoint.Value.X) > MoveThresholdPixels OrElse
               Math.Abs(screenPos.Y - startPoint.Value.Y) > MoveThresholdPixels
    End Function

    ''' <summary>
    ''' Clears the start point, so the next MovedFarEnough call records a new one instead of
    ''' measuring against the old position.
    ''' </summary>
    Public Sub ResetMouse()
        startPoint = Nothing
    End Sub
End Module

''' <summary>
''' A borderless black topmost form that fills one secondary screen. A large enough mouse move, a
''' click or a key press ends the whole application unless input is suspended.
''' </summary>
Public Class BlankScreenForm
    Inherits Form

    Public Sub New(screen As Screen)

        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.Manual
        Me.Bounds = screen.Bounds
        Me.BackColor = Color.Black
        Me.TopMost = True
        Me.ShowInTaskbar = False
    End Sub

    ''' <summary>
    ''' Showing these forms does not take focus away from the main saver form.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Converts client coordinates to screen coordinates so the threshold is measured against
        ' the same start point that the other forms use.
        If SaverInput.MovedFarEnough(PointToScreen(e.Location)) Then
            Application.Exit()
        End If
    End Sub
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If Not SaverInput.Suspended Then
            Application.Exit()
        End If
    End Sub
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If Not SaverInput.Suspended Then
            Application.Exit()
        End If
    End Sub
End Class

''' <summary>
''' Edits the caller's settings object in place, one row per setting. Each change writes to that
''' object and calls applyChanges, so a running saver updates at once.
''' </summary>
Public Class SettingsForm
    Inherits Form

    Private ReadOnly msLabelSwatchName As String = "labSwatchName"
    Private ReadOnly msChkBoxMultipleColoursName As String = "chkMultipleColours"
    Private ReadOnly msStatusBarName As String = "StatusBar"
    Private ReadOnly msBackgoundColourCaption As String = "Backgound Colour"

    Private ReadOnly settings As MoleculeSettings
    ''' <summary>
    ''' A snapshot taken at construction, which OnFormClosed copies back for any close other than
    ''' OK.
    ''' </summary>
    Private ReadOnly original As MoleculeSettings
    Private ReadOnly applyChanges As Action
    ''' <summary>
    ''' Five columns: a blank spacer, the caption, the editor, an optional extra control, and a
    ''' trailing empty label.
    ''' </summary>
    Private ReadOnly rows As New TableLayoutPanel() With {
        .ColumnCount = 5,
        .AutoSize = True,
        .Dock = DockStyle.Fill
    }
    ''' <summary>
    ''' Each entry reloads one slider or colour picker from settings. ResetToDefaults runs them all
    ''' after overwriting the values.
    ''' </summary>
    Private ReadOnly refreshers As New List(Of Action)()

    Dim moMainForm As Form = Nothing

    Public Sub New(settings As MoleculeSettings, applyChanges As Action, poInMainForm As Form)
        Me.settings = settings
        moMainForm = poInMainForm
        original = settings.Clone()
        Me.applyChanges = applyChanges

        Me.Text = "Molecule ( v1.01.03 ) ~ Settings."
        Me.Font = SystemFonts.MessageBoxFont
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.AutoSize = True
        Me.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.Padding = New Padding(0, 10, 0, 0)

        AddSlider("Number of Atoms", 5, 150, 1,
                  Function() settings.AtomCount,
                  Sub(v) settings.AtomCount = v)

        AddSlider("Atom Size", 15, 100, 1,
                  Function() settings.AtomSize,
                  Sub(v) settings.AtomSize = v)

        AddSlider("Formation Size", 150, 600, 1,
                  Function() settings.FormationSize,
                  Sub(v) settings.FormationSize = v)

        ' A TrackBar holds only integers, so a scale of 100 maps 0–3 to 0–300. A stored speed of
        ' 0.6 sits at 60 and is shown as "0.60".
        AddSlider("Orbit Speed", 0, 3, 100,
                  Function() settings.OrbitSpeed,
                  Sub(v) settings.OrbitSpeed = v, "0.00")

        AddSlider("Orbit Tilt ( ° )", 0, 90, 1,
                  Function() settings.OrbitTiltDeg,
                  Sub(v) settings.OrbitTiltDeg = v)

        AddSlider("Orbit Time (secs)", 1, 30, 10,
                  Function() settings.OrbitSeconds,
                  Sub(v) settings.OrbitSeconds = v, "0.0")

        AddSlider("Bounce Time (secs)", 1, 30, 10,
                  Function() settings.BounceSeconds,
                  Sub(v) settings.BounceSeconds = v, "0.0")

        AddSlider("Bounce Speed", 100, 2000, 1,
                  Function() settings.BounceSpeed,
                  Sub(v) settings.BounceSpeed = v)

        AddSlider("Gravity", 0, 2000, 1,
                  Function() settings.Gravity,
                  Sub(v) settings.Gravity = v)

        ' Not added to the refreshers, so subApplyExtraChanges sets its checked state again after
        ' a reset.
        Dim chkMultipleColours As New CheckBox() With {.Name = msChkBoxMultipleColoursName,
                                                       .Text = "Mulitple Colours",
                                                       .Checked = (settings.AtomsMultipleColours >= 1),
                                                       .AutoSize = True,
                                                       .Anchor = AnchorStyles.Left,
                                                       .Cursor = Cursors.Hand
                                                       }

        AddHandler chkMultipleColours.CheckedChanged, AddressOf Me.subMulitpleColoursCheckedChanged
        AddRow("Colour of Atoms", chkMultipleColours, Nothing)

        ' These labels and the single-colour swatch go on the form itself, placed by coordinates
        ' taken from the checkbox, not into the table grid.
        Dim label As New Label() With {.Text = "OR",
                                       .AutoSize = True,
                                       .Top = chkMultipleColours.Top + 11,
                                       .Left = chkMultipleColours.Right + 35
                                       }

        Me.Controls.Add(label)

        Dim labelSingle As New Label() With {.Text = "Single Colour",
                                             .AutoSize = True,
                                             .Top = chkMultipleColours.Top + 11,
                                             .Left = label.Right + 7,
                                             .Cursor = Cursors.Hand
                                             }

        Me.Controls.Add(labelSingle)
        AddHandler labelSingle.Click, AddressOf Me.subLabelSwatchSingleColor_Click

        ' Found later by its Name in Me.Controls, so it must stay a direct child of the form.
        Dim labelSwatch As New Label() With {.Name = msLabelSwatchName,
                                             .BackColor = settings.AtomsSingleColour,
                                             .Width = 80,
                                             .Height = 26,
                                             .BorderStyle = BorderStyle.FixedSingle,
                                             .Top = labelSingle.Top - 6,
                                             .Left = labelSingle.Right + 3,
                                             .Cursor = Cursors.Hand
                                             }

        Me.Controls.Add(labelSwatch)
        AddHandler labelSwatch.Click, AddressOf Me.subLabelSwatchSingleColor_Click

        AddColourPicker(msBackgoundColourCaption,
                            Function() settings.BackgroundColour,
                            Sub(c) settings.BackgroundColour = c)


        Dim resetButton As New Button() With {.Text = "Defaults",
                                              .AutoSize = True,
                                              .Cursor = Cursors.Hand
                                              }
        Dim okButton As New Button() With {.Text = "OK",
                                           .AutoSize = True,
                                           .DialogResult = DialogResult.OK,
                                           .Cursor = Cursors.Hand
                                           }
        Dim cancelButton As New Button() With {.Text = "Cancel",
                                               .AutoSize = True,
                                               .DialogResult = DialogResult.Cancel,
                                               .Cursor = Cursors.Hand
                                               }
        AddHandler resetButton.Click, AddressOf Me.ResetToDefaults

        Me.AcceptButton = okButton
        Me.CancelButton = cancelButton

        Dim buttonPanel As New FlowLayoutPanel() With {
        .FlowDirection = FlowDirection.RightToLeft,
        .AutoSize = True,
        .Dock = DockStyle.Fill,
        .Margin = New Padding(0, 12, 10, 10)
    }
        ' With right-to-left flow, the first control added sits furthest right, so the buttons
        ' read Defaults, OK, Cancel from left to right.
        buttonPanel.Controls.AddRange({cancelButton, okButton, resetButton})
        ' Added at the current row count, which is the row after the last one AddRow created.
        rows.Controls.Add(buttonPanel, 0, rows.RowCount)
        rows.SetColumnSpan(buttonPanel, 3)

        Me.Controls.Add(rows)

        Dim statusStripLabel = New ToolStripStatusLabel()

        statusStripLabel.Text = "© Chris Example, Kit( && Claude) ~ November 2026." ' Note The && is to display as & and not use it as a Hot key.
        statusStripLabel.TextAlign = ContentAlignment.MiddleRight

        statusStripLabel.Font = New Font(statusStripLabel.Font.FontFamily,
                                         statusStripLabel.Font.Size - 2,
                                         FontStyle.Italic)
        statusStripLabel.Spring = False
        statusStripLabel.AutoSize = False
        ' Sized from the form's width at this point in the constructor, before the form lays
        ' itself out.
        statusStripLabel.Width = Me.Width - 20
        statusStripLabel.Height = 20

        AddHandler statusStripLabel.Click, AddressOf Me.subStatusStripLabel_Click

        Dim statusStrip = New StatusStrip With {.Name = msStatusBarName,
                                                .SizingGrip = False,
                                                .Width = Me.Width,
                                               .BackColor = settings.StatusBarColour,
                                               .Cursor = Cursors.Hand
                                               }
        statusStrip.Items.Add(statusStripLabel)
        Me.Controls.Add(statusStrip)

    End Sub

    ''' <summary>
    ''' Works for Integer fields as well as Single ones, because the getter and setter lambdas
    ''' convert to and from Single.
    ''' </summary>
    Private Sub AddSlider(
    caption As String,
    min As Single,
    max As Single,
    scale As Integer,
    getter As Func(Of Single),
    setter As Action(Of Single),
    Optional format As String = "0")

        Dim slider = New TrackBar() With {
.Minimum = CInt(min * scale),
.Maximum = CInt(max * scale),
.TickStyle = TickStyle.None,
.Width = 280,
.AutoSize = False,
.Height = 30,
.Cursor = Cursors.Hand
}

        Dim valueLabel As New Label() With {.AutoSize = True,
                                            .Anchor = AnchorStyles.Left,
                                            .Padding = New Padding(0, 0, 10, 0)
                                            }

        Dim refresh As Action = Sub()
                                    ' Clamps to the slider's range. If the file held AtomCount
                                    ' 200, the slider would rest at 150 while the label still
                                    ' showed 200 from the getter.
                                    slider.Value = Math.Max(slider.Minimum, Math.Min(slider.Maximum, CInt(getter() * scale)))
                                    valueLabel.Text = getter().ToString(format)
                                End Sub

        ' Runs before the ValueChanged handler is attached, so filling the controls during
        ' construction neither writes settings nor calls applyChanges. A later refresh that moves
        ' the slider does fire the handler.
        refresh()
        refreshers.Add(refresh)

        AddHandler slider.ValueChanged,
        Sub(s, e)
            ' Turns the integer position back into the real value. Orbit Time at position 55 with
            ' a scale of 10 becomes 5.5 seconds.
            Dim v = slider.Value / CSng(scale)
            setter(v)
            valueLabel.Text = v.ToString(format)
            applyChanges()
        End Sub

        AddRow(caption, slider, valueLabel)
    End Sub

    ''' <summary>
    ''' A swatch label opens a colour dialog when clicked. The result is written through the setter
    ''' and then applied.
    ''' </summary>
    Private Sub AddColourPicker(
    caption As String,
    getter As Func(Of Color),
    setter As Action(Of Color))

        Dim swatch = New Label() With {.Width = 80,
                                       .Height = 26,
                                       .BorderStyle = BorderStyle.FixedSingle,
                                       .Cursor = Cursors.Hand
                                       }

        Dim refresh As Action = Sub() swatch.BackColor = getter()
        refresh()
        refreshers.Add(refresh)

        AddHandler swatch.Click,
        Sub(s, e)
            Using dlg As New ColorDialog() With {.Color = getter(),
                    .FullOpen = True
                    }
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    setter(dlg.Color)
                    refresh()
                    applyChanges()
                    ' The background picker also recolours the main form directly, when there is
                    ' one, because applyChanges alone is not relied on for that.
                    If caption = msBackgoundColourCaption Then
                        If moMainForm IsNot Nothing Then
                            moMainForm.BackColor = dlg.Color
                        End If
                    End If
                End If
            End Using
        End Sub

        AddRow(caption, swatch, Nothing)
    End Sub


    ''' <summary>
    ''' Writes 1 or 0 and raises the colour flag before applying, so the saver knows the atom
    ''' colours changed.
    ''' </summary>
    Private Sub subMulitpleColoursCheckedChanged(ByVal sender As Object, ByVal e As EventArgs)

        settings.AtomsMultipleColours = If(DirectCast(sender, CheckBox).Checked, 1, 0)
        gbBallColourChanged = True
        applyChanges.Invoke()

    End Sub

    Private Sub subLabelSwatchSingleColor_Click(sender As Object, e As EventArgs)

        Dim loDlg As New ColorDialog() With {.Color = settings.AtomsSingleColour,
                                            .FullOpen = True
                                            }

        With loDlg
            If .ShowDialog() = DialogResult.OK Then

                ' Clearing the checkbox fires CheckedChanged if it was checked, which sets
                ' multiple colours to 0 and applies before the new colour is stored. The checkbox
                ' is looked up in rows because AddRow placed it there.
                DirectCast(rows.Controls(msChkBoxMultipleColoursName), CheckBox).Checked = False
                DirectCast(Me.Controls(msLabelSwatchName), Label).BackColor = .Color
                settings.AtomsSingleColour = .Color
                gbBallColourChanged = True
                applyChanges.Invoke()
            End If
        End With
        loDlg.Dispose()

    End Sub

    ''' <summary>
    ''' Changes only the status bar colour. It calls no applyChanges, and the value is saved or
    ''' restored with the rest when the dialog closes.
    ''' </summary>
    Private Sub subStatusStripLabel_Click()

        Dim loDlg As New ColorDialog() With {.Color = settings.StatusBarColour,
                                            .FullOpen = True
                                            }

        With loDlg
            If .ShowDialog() = DialogResult.OK Then
                Me.Controls(msStatusBarName).BackColor = .Color
                settings.StatusBarColour = .Color
            End If
        End With
        loDlg.Dispose()
    End Sub

    ''' <summary>
    ''' Adds one row across all five columns. Only the extra column may be left empty.
    ''' </summary>
    Private Sub AddRow(
    caption As String,
    editor As Control,
    extra As Control)

        Dim row = rows.RowCount

        rows.RowCount += 1

        rows.Controls.Add(New Label() With {.Text = " ", .AutoSize = True}, 0, row)

        rows.Controls.Add(
        New Label() With {.Text = caption, .AutoSize = True, .Anchor = AnchorStyles.Left},
        1, row)

        rows.Controls.Add(editor, 2, row)

        If extra IsNot Nothing Then
            rows.Controls.Add(extra, 3, row)
        End If

        rows.Controls.Add(
        New Label() With {.AutoSize = True},
        4, row)
    End Sub

    ''' <summary>
    ''' Resets values and controls but does not save. OK still writes the file, and Cancel still
    ''' restores the snapshot.
    ''' </summary>
    Private Sub ResetToDefaults(
    ByVal sender As Object, ByVal e As EventArgs)

        settings.CopyFrom(New MoleculeSettings())
        ' Refreshing a slider whose position changes fires its ValueChanged handler, so each such
        ' slider writes its value and calls applyChanges again.
        For Each refresh As Action In refreshers
            refresh()
        Next

        gbBallColourChanged = True
        applyChanges.Invoke()
        subApplyExtraChanges()

    End Sub

    Private Sub subApplyExtraChanges()

        ' A change here fires CheckedChanged and another applyChanges.
        DirectCast(rows.Controls(msChkBoxMultipleColoursName), CheckBox).Checked = (settings.AtomsMultipleColours >= 1)
        DirectCast(Me.Controls(msLabelSwatchName), Label).BackColor = settings.AtomsSingleColour
        Me.Controls(msStatusBarName).BackColor = settings.StatusBarColour
        If moMainForm IsNot Nothing Then
            moMainForm.BackColor = settings.BackgroundColour
        End If
    End Sub

    ''' <summary>
    ''' OK keeps the settings in the INI file. Any other close (Cancel, Escape, the close box) puts
    ''' back the copy taken when the dialog opened, and a running saver shows it again.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        ' For a close other than OK, copying into the same object lets the saver, which holds that
        ' object, see the restored values.
        If DialogResult = DialogResult.OK Then
            settings.Save()
        Else
            settings.CopyFrom(original)
            gbBallColourChanged = True
            applyChanges.Invoke()
            If moMainForm IsNot Nothing Then
                moMainForm.BackColor = settings.BackgroundColour
            End If
        End If
    End Sub
End Class

''' <summary>
''' Win32 functions from user32.dll, plus the window-style constants and the RECT layout they use.
''' </summary>
Module NativeMethods

    Public Const GWL_STYLE = (-16)
    Public Const WS_CHILD = &H40000000
    ''' <summary>
    ''' As a VB hexadecimal literal this is an Integer with the sign bit set, which fits the 32-bit
    ''' style value that GetWindowLong returns.
    ''' </summary>
    Public Const WS_POPUP = &H80000000

    Declare Function SetParent Lib "user32.dll" (ByVal child As IntPtr, ByVal newParent As IntPtr) As IntPtr
    Declare Function GetWindowLong Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal index As Integer) As Integer
    Declare Function SetWindowLong Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal index As Integer, ByVal value As Integer) As Integer
    Declare Function GetWindowDpiAwarenessContext Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr
    Declare Function SetThreadDpiAwarenessContext Lib "user32.dll" (ByVal context As IntPtr) As IntPtr
    Declare Function GetClientRect Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef rect As RECT) As Boolean
    Declare Function IsWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
    Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean

    ''' <summary>
    ''' Four 32-bit fields in the Win32 order left, top, right, bottom, which GetClientRect fills
    ''' through its ByRef parameter.
    ''' </summary>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

End Module
