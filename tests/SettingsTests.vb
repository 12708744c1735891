''' <summary>
''' The settings dialog as Program.Main and Form1 open it, and the INI file it keeps.
''' </summary>
Public Class SettingsTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with no saved settings file.
    ''' </summary>
    Public Sub New()
        File.Delete(SettingsFile())
    End Sub

    ''' <summary>
    ''' Every field, colours as ARGB, so that two settings with the same values compare equal.
    ''' </summary>
    Private Shared Function Values(settings As MoleculeSettings) As List(Of Object)
        ' Color equality also compares the colour's name, so Color.Red and the same ARGB read from
        ' the file would not compare equal.
        Return GetType(MoleculeSettings).GetFields().
            Select(Function(f) If(TypeOf f.GetValue(settings) Is Color,
                                  DirectCast(f.GetValue(settings), Color).ToArgb(), f.GetValue(settings))).ToList()
    End Function

    <Fact>
    Public Sub OkKeepsAMovedSliderInTheFile()
        RunMain({},
                Sub()
                    Dim dialog As SettingsForm = OpenForm(Of SettingsForm)()
                    ' The first TrackBar in add order is the atom count, as the Load below reads
                    ' 50 for AtomCount.
                    Find(Of TrackBar)(dialog).First().Value = 50
                    Button(dialog, "OK").PerformClick()
                End Sub)
        Assert.Equal(50, MoleculeSettings.Load().AtomCount)
    End Sub

    <Fact>
    Public Sub CancelPutsTheSettingsBackInTheRunningSaver()
        Dim saver As Form1 = Nothing
        RunMain({"/d"},
                Sub()
                    saver = OpenForm(Of Form1)()
                    ' BeginInvoke runs the F1 press after this tick's handler returns, so the step
                    ' ends first; the dialog is looked for on the next tick.
                    saver.BeginInvoke(Sub() Press(saver, Keys.F1))
                End Sub,
                Sub()
                    Dim dialog As SettingsForm = OpenForm(Of SettingsForm)()
                    Find(Of TrackBar)(dialog).First().Value = 10
                    ' Moving the slider already rebuilds the running saver's atoms, before any
                    ' button is pressed.
                    Assert.Equal(10, DirectCast(Field(saver, "balls"), IList).Count)
                    Button(dialog, "Cancel").PerformClick()
                End Sub,
                Sub()
                    ' 40 is the default AtomCount, so Cancel has restored both the settings and
                    ' the atoms.
                    Assert.Equal(40, DirectCast(Field(saver, "settings"), MoleculeSettings).AtomCount)
                    Assert.Equal(40, DirectCast(Field(saver, "balls"), IList).Count)
                    Press(saver, Keys.Escape)
                End Sub)
        ' The file was deleted in the constructor, so Cancel must not have written one.
        Assert.False(File.Exists(SettingsFile()))
    End Sub

    <Fact>
    Public Sub DefaultsPutsEveryFieldBack()
        Dim changed As New MoleculeSettings()
        For Each f As FieldInfo In GetType(MoleculeSettings).GetFields()
            ' Every public field gets 7 in its own type, or red for colours, so no field keeps its
            ' default value.
            f.SetValue(changed, If(f.FieldType Is GetType(Color), CObj(Color.Red), Convert.ChangeType(7, f.FieldType)))
        Next
        ' Saved so that the dialog opens on these values and Defaults has something to undo.
        changed.Save()
        RunMain({},
                Sub()
                    Dim dialog As SettingsForm = OpenForm(Of SettingsForm)()
                    Button(dialog, "Defaults").PerformClick()
                    Button(dialog, "OK").PerformClick()
                End Sub)
        Assert.Equal(Values(New MoleculeSettings()), Values(MoleculeSettings.Load()))
    End Sub

    <Fact>
    Public Sub LoadKeepsTheDefaultsForWhatItCannotRead()
        Assert.Equal(Values(New MoleculeSettings()), Values(MoleculeSettings.Load()))

        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile()))
        ' Only the Gravity line can be read: a line without "=", an unknown key, an unparsable
        ' value and an empty key are each skipped.
        File.WriteAllLines(SettingsFile(), {"AtomCount", "Unknown=5", "AtomSize=large", "=9", "Gravity=250"})
        Dim loaded As MoleculeSettings = MoleculeSettings.Load()
        ' Both unreadable entries leave their fields at the default of 40.
        Assert.Equal(40, loaded.AtomCount)
        Assert.Equal(40.0F, loaded.AtomSize)
        Assert.Equal(250.0F, loaded.Gravity)
    End Sub

End Class
