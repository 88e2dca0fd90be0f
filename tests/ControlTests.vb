''' <summary>
''' The drawn controls and the quantity dialog, built as a form designer builds them or as the
''' screens do, then used through their own members and pointer handlers.
''' </summary>
Public Class ControlTests

    ''' <summary>
    ''' Builds pointer input for the handlers: the click count is 1 when a button is given and 0
    ''' otherwise, and the wheel delta is always 0, so Pointer(25, -10, MouseButtons.Left) is a
    ''' left-button point above the control's top edge.
    ''' </summary>
    Private Shared Function Pointer(ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.None) As MouseEventArgs
        Return New MouseEventArgs(button, If(button = MouseButtons.None, 0, 1), x, y, 0)
    End Function

    <Fact>
    Public Sub DesignerButtonTakesCaptionAndClick()
        ' Built with the parameterless constructor, as the form designer does, and only afterwards
        ' given its caption images and text.
        Dim button As New GraphicalButton()
        Dim pressed As Boolean
        AddHandler button.Pressed, Sub() pressed = True
        button.SetCaption(New Bitmap(400, 300), New Bitmap(10, 20), "決定")
        ' The click handler is reached by name through Play.Run, and pressed turns true only if
        ' that handler raises Pressed.
        Play.Run(button, "DisplayBox_Click", Nothing, EventArgs.Empty)
        Assert.True(pressed)
    End Sub

    <Fact>
    Public Sub ImageButtonKeepsItsSizeWhenTextIsSet()
        Dim button As New GraphicalButton(New Point(10, 10), New Size(50, 50), GraphicalButton.DisplayMode.PixelMask)
        Dim sheet As New Bitmap(50, 50)
        button.SetImagePair(New Bitmap(400, 300), sheet, sheet, 50, 50, 0, 0, "")
        ' Setting Text after SetImagePair must leave the 50 by 50 size passed to the constructor.
        button.Text = "技術"
        Assert.Equal(New Size(50, 50), button.Size)
    End Sub

    <Fact>
    Public Sub MenuButtonDraggedPastItsEdgeIsNotHitTested()
        Dim button As GraphicalButton = CType(Play.Field(Play.NewGame(), "cmdTech"), GraphicalButton)
        ' Moves with the left button held to a point above the button and then to one right of it;
        ' the test has no assertion and passes as long as neither handler throws.
        Play.Run(button, "DisplayBox_MouseMove", Nothing, Pointer(25, -10, MouseButtons.Left))
        Play.Run(button, "DisplayBox_MouseMove", Nothing, Pointer(80, 25, MouseButtons.Left))
    End Sub

    <Fact>
    Public Sub DesignerLabelTakesPicture()
        Dim label As New GraphicalLabel()
        label.SetImage(New Bitmap(400, 300))
        Assert.Equal(StringAlignment.Center, label.TextAlignment)
    End Sub

    <Fact>
    Public Sub DesignerMovieRunsText()
        Dim movie As New GraphicalMovieControl()
        Dim finished As Boolean
        AddHandler movie.AnimationFinished, Sub() finished = True
        movie.SetImage(New Bitmap(400, 300))
        ' finished is read right after the call, so with a second argument of 0 AnimationFinished
        ' must be raised before AnimateText returns.
        movie.AnimateText("世界は", 0)
        Assert.True(finished)
    End Sub

    <Fact>
    Public Sub DesignerSliderTakesValue()
        Dim slider As New GraphicalSlider()
        slider.csPaint(New Bitmap(400, 300))
        slider.Value = 40
        Assert.Equal(40, slider.Value)
    End Sub

    <Fact>
    Public Sub DesignerGaugeTakesBackdrop()
        Dim gauge As New ProgressGauge()
        gauge.SetBackdrop(New Bitmap(400, 300))
        gauge.Value = 50
        Assert.Equal(50, gauge.Value)
    End Sub

    <Fact>
    Public Sub GaugeFillsItsShareOfWidthFromMinimum()
        Dim gauge As New ProgressGauge(New Point(0, 0), New Size(200, 20))
        gauge.Minimum = 50
        gauge.Maximum = 150
        gauge.SetBackdrop(New Bitmap(400, 300))
        gauge.Value = 60
        ' 10 of a span of 100 fills 20 of 200 pixels.
        Dim image As Bitmap = gauge.CurrentBitmap
        ' Measured from zero, 60 of 150 would fill 80 pixels and cover both x 10 and x 40;
        ' measured from the minimum, only x 10 lies in the 20 filled pixels, so the two colours
        ' differ.
        Assert.NotEqual(image.GetPixel(10, 10), image.GetPixel(40, 10))
    End Sub

    <Fact>
    Public Sub GaugeWithEmptyRangeDraws()
        Dim gauge As New ProgressGauge(New Point(0, 0), New Size(100, 20))
        gauge.SetBackdrop(New Bitmap(400, 300))
        ' Maximum drops to 0 after the backdrop is set, so the gauge redraws with that range;
        ' passing means no exception and a Value of 0.
        gauge.Maximum = 0
        Assert.Equal(0, gauge.Value)
    End Sub

    <Fact>
    Public Sub QuantityFromMinimumIsConfirmedAfterSliderMoves()
        Dim form As New MessageForm(New Point(0, 0), New Bitmap(480, 320))
        form.ShowQuantity("いくつ作りますか", 0, 10, 0, "count 個 price G", 5)
        Dim slider As GraphicalSlider = CType(Play.Field(form, "cSlider"), GraphicalSlider)
        ' Hover and then press at the same point, as a real pointer would, before the confirm
        ' label is checked.
        Play.Run(slider, "csMouseMove_Display", Nothing, Pointer(200, 10))
        Play.Run(slider, "csMouseDown_Display", Nothing, Pointer(200, 10, MouseButtons.Left))
        Dim ok As GraphicalLabel = CType(Play.Field(form, "cmdOK"), GraphicalLabel)
        Assert.True(ok.Enabled AndAlso ok.IsActive)
        Play.Start()
        ' ShowDialog blocks until the form closes, so the answer that confirms it is queued
        ' beforehand.
        Play.Answer(AddressOf Play.Confirm)
        Assert.Equal(DialogResult.OK, form.ShowDialog())
        Assert.Equal(CStr(slider.Value), form.GetResult())
        form.Dispose()
    End Sub

End Class
