''' <summary>
''' The rules by which a mouse move ends the full-screen saver.
''' </summary>
Public Class SaverInputTests

    <Fact>
    Public Sub OnlyAMoveOfMoreThanTenPixelsEndsAndNoneWhileSuspended()
        Dim start As New Point(100, 100)
        ' ResetMouse clears the recorded pointer, so the next call only records where the pointer
        ' is and reports no move.
        SaverInput.ResetMouse()
        Assert.False(SaverInput.MovedFarEnough(start + New Size(50, 50)), "The first move only records where the pointer is.")
        ' After this reset, start is the recorded point: (10,-10) stays within ten pixels on each
        ' axis, while (11,0) or (0,-11) goes more than ten on one axis.
        SaverInput.ResetMouse()
        Assert.False(SaverInput.MovedFarEnough(start))
        Assert.False(SaverInput.MovedFarEnough(start + New Size(10, -10)))
        Assert.True(SaverInput.MovedFarEnough(start + New Size(11, 0)))
        Assert.True(SaverInput.MovedFarEnough(start + New Size(0, -11)))

        ' Suspended is shared state, so the Finally clears it even when the assertion fails.
        SaverInput.Suspended = True
        Try
            Assert.False(SaverInput.MovedFarEnough(start + New Size(200, 200)))
        Finally
            SaverInput.Suspended = False
        End Try
    End Sub

End Class
