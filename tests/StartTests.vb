''' <summary>
''' Checks that starting the program shows the title menu with its start and continue labels and a
''' client area 1056 pixels wide.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartShowsTitleMenu()
        Play.Start()
        Dim title As Object = Play.Field(Play.Window, "cTitle")
        Assert.True(CType(Play.Field(title, "lblStart"), Label).Visible)
        Assert.True(CType(Play.Field(title, "lblContinue"), Label).Visible)
        Assert.Equal(1056, Play.Window.ClientSize.Width)
    End Sub

End Class
