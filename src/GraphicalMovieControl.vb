''' <summary>
''' Scrolls multi-line text upward over a faded copy of a picture inside a border. It raises
''' AnimationFinished once the last line has come up to the bottom edge and Wait has passed, with
''' the text left on screen, or when the run was stopped.
''' </summary>
Public Class GraphicalMovieControl

  ''' <summary>
  ''' Raised on the thread that called AnimateText, after its Wait sleep, whether the scroll
  ''' finished or a click stopped it.
  ''' </summary>
  Public Delegate Sub AnimationFinishedHandler()
  Public Event AnimationFinished As AnimationFinishedHandler

  Private Structure PenSettings
    Dim PenColor As Color
    Dim Width As Integer
  End Structure

  Private Structure DrawSettings
    Dim Canvas As Bitmap
    Dim BackgroundColor As Color
    Dim Level As Integer
    Dim FontSize As Integer
    Dim TextColor As Color
    Dim IsBold As Boolean
  End Structure

  ''' <summary>
  ''' Backdrop keeps the image last passed to SetImage; the public properties read and write the
  ''' other fields.
  ''' </summary>
  Private Structure ViewState
    Dim Drawing As DrawSettings
    Dim Pen As PenSettings
    Dim Backdrop As Image
  End Structure

  ''' <summary>
  ''' ST is a field, not a property, so ST.Drawing.Level = value writes into the stored structure;
  ''' copying ST or ST.Drawing to a local first would change only the copy.
  ''' </summary>
  Private ST As ViewState
  ''' <summary>
  ''' Set True just before the AnimateText frame loop, cleared by a click, and False again when
  ''' AnimateText returns.
  ''' </summary>
  Private Running As Boolean

  Public Property BackgroundColor As Drawing.Color
    Get
      Return ST.Drawing.BackgroundColor
    End Get
    Set(value As Drawing.Color)
      ST.Drawing.BackgroundColor = value
    End Set
  End Property

  Public Property Level As Integer
    Get
      Return ST.Drawing.Level
    End Get
    Set(value As Integer)
      ST.Drawing.Level = value
    End Set
  End Property

  Public Property TextColor As Drawing.Color
    Get
      Return ST.Drawing.TextColor
    End Get
    Set(value As Drawing.Color)
      ST.Drawing.TextColor = value
    End Set
  End Property

  Public Property FontSize As Integer
    Get
      Return ST.Drawing.FontSize
    End Get
    Set(value As Integer)
      ST.Drawing.FontSize = value
    End Set
  End Property

  Public Property IsBold As Boolean
    Get
      Return ST.Drawing.IsBold
    End Get
    Set(value As Boolean)
      ST.Drawing.IsBold = value
    End Set
  End Property

  Public Property PenColor As Drawing.Color
    Get
      Return ST.Pen.PenColor
    End Get
    Set(value As Drawing.Color)
      ST.Pen.PenColor = value
    End Set
  End Property

  Public Property PenWidth As Integer
    Get
      Return ST.Pen.Width
    End Get
    Set(value As Integer)
      ST.Pen.Width = value
    End Set
  End Property

  Public ReadOnly Property IsAnimating As Boolean
    Get
      Return Running
    End Get
  End Property

    ''' <summary>
    ''' Defaults for both constructors; they reach the picture only through the next SetImage or
    ''' AnimateText.
    ''' </summary>
    Private Sub Init()
        ST.Drawing.BackgroundColor = Color.Black
        ST.Drawing.Level = 50
        ST.Drawing.TextColor = Color.White
        ST.Drawing.FontSize = 12
        ST.Drawing.IsBold = False
        ST.Pen.PenColor = Color.Gold
        ST.Pen.Width = 1
    End Sub


    ' A click ends a running AnimateText early.
    Private Sub Display_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Click handling only runs while AnimateText's loop calls DoEvents, so the run stops after
        ' the current frame.
        Running = False
    End Sub

    Public Sub New()
        InitializeComponent()
        ' The same images and defaults as the sized constructor, at the size the designer gives.
        Display.Image = New Bitmap(Size.Width, Size.Height)
        ST.Drawing.Canvas = New Bitmap(Size.Width, Size.Height)
        Init()
        AddHandler Display.Click, AddressOf Display_Click
    End Sub

    Public Sub New(ByVal atPoint As Point, ByVal atSize As Size)
        InitializeComponent()

        ' Location and Size are set before the bitmaps so both bitmaps come out at atSize.
        Me.Location = atPoint
        Me.Size = atSize
        Display.Image = New Bitmap(Size.Width, Size.Height)
        ST.Drawing.Canvas = New Bitmap(Size.Width, Size.Height)
        Init()
        AddHandler Display.Click, AddressOf Display_Click
    End Sub

    ''' <summary>
    ''' 指定された BMP でこのコントロールを埋める
    ''' </summary>
    ''' <param name="im"></param>
    ''' <remarks></remarks>
    Public Sub SetImage(ByVal im As Image)
        ST.Backdrop = im
        ' The faded result goes into Canvas, which every AnimateText frame redraws as its
        ' background; BackgroundColor and Level are read only here, so changing them later has no
        ' effect until SetImage runs again.
        Helpers.ApplyAlphaMatrix(ST.Backdrop, ST.Drawing.Canvas, Location, Size, ST.Drawing.BackgroundColor, ST.Drawing.Level)
        Dim g As Graphics = Graphics.FromImage(Display.Image)
        g.DrawImage(ST.Drawing.Canvas, 0, 0, New Rectangle(0, 0, Size.Width, Size.Height), GraphicsUnit.Pixel)
        Helpers.DrawBorder(g, Size.Width, Size.Height, ST.Pen.Width, ST.Pen.PenColor)
        g.Dispose()
        Display.Refresh()
    End Sub

    Private Sub DrawString(ByRef g As Graphics, ByRef r As RectangleF, ByVal s As String, ByVal c As Color)
        Dim font = New Font(Me.Font.Name, CSng(ST.Drawing.FontSize))
        Dim b = New SolidBrush(c)

        Dim fmt = New StringFormat()
        fmt.Alignment = StringAlignment.Near
        fmt.LineAlignment = StringAlignment.Center

        g.DrawString(s, font, b, r, fmt)
        font.Dispose()
        b.Dispose()
    End Sub

    Private Function MeasureTextWidth(ByRef g As Graphics, ByRef fnt As Font, ByVal str As String) As Single
        ''通常の文字列描画のために、文字列の幅を測定する。
        Dim strs As CharacterRange() = New CharacterRange(0) {}
        strs(0) = New CharacterRange(0, str.Length)
        Dim fsm As StringFormat = New StringFormat()
        fsm.SetMeasurableCharacterRanges(strs)
        Dim rfc As RectangleF = New RectangleF(0, 0, 500, 100)

        Dim rgn As Region() = g.MeasureCharacterRanges(str, fnt, rfc, fsm)
        Dim rc As RectangleF = rgn(0).GetBounds(g)
        Return rc.Width
    End Function

    ''' <summary>
    ''' テキストを描画
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <param name="Delay">時間[ms]</param>
    ''' <remarks></remarks>
    Public Sub AnimateText(ByVal Text As String, Optional ByVal Delay As Double = 100, Optional ByVal Wait As Double = 0)

        ' Splitting only counts lines for the height of dest; the whole Text goes to
        ' DrawMarkupText. Only CR LF pairs count as breaks, and a NUL character inside Text counts
        ' as one too.
        Dim s() As String = Text.Replace(vbCrLf, Chr(0)).Split(Chr(0))
        Dim rect As RectangleF
        Dim dest As Bitmap
        Dim b As SolidBrush
        Dim sy As Integer
        Dim my As Integer
        Dim dy As Integer
        Dim g As Graphics
        Dim font As Font
        Dim g2 As Graphics
        Dim pen As Pen
        rect = New RectangleF

        If ST.Drawing.IsBold = True Then
            font = New Font(Me.Font.Name, CSng(ST.Drawing.FontSize), FontStyle.Bold)
        Else
            font = New Font(Me.Font.Name, CSng(ST.Drawing.FontSize))
        End If

        ' Each line gets font.Height plus 2 pixels: three lines with a 19 pixel font give a bitmap
        ' 63 pixels tall.
        dest = New Bitmap(Width, (2 + font.Height) * s.Count)
        g = Graphics.FromImage(dest)
        b = New SolidBrush(Color.Black)
        g.FillRectangle(Brushes.Black, New Rectangle(0, 0, dest.Width, dest.Height))

        b.Dispose()
        Helpers.DrawMarkupText(g, Text, font, ST.Drawing.TextColor, 2, 2)

        ' The black fill becomes transparent so the canvas shows between letters; text drawn in
        ' pure black turns transparent with it.
        dest.MakeTransparent(Color.Black)
        g.Dispose()

        Display.BackColor = Color.Black

        g2 = Graphics.FromImage(Display.Image)
        sy = 0
        my = 0
        dy = 0
        pen = New Pen(ST.Pen.PenColor, ST.Pen.Width)
        Running = True

        ' One frame per pixel row, dest.Height + 1 frames, each followed by a Delay sleep: 64
        ' frames at 100 ms take about 6.4 s.
        For i = 0 To dest.Height

            g2.DrawImage(ST.Drawing.Canvas, 0, 0, New Rectangle(0, 0, Size.Width, Size.Height), GraphicsUnit.Pixel)
            ' Up to the control height, the top i rows of dest are drawn with their top at Height
            ' - i, so text rises from the bottom edge; after that a Height-row window from row i -
            ' Height + 1 is drawn at the top. With Height 100 and i 150, rows 51 to 150 fill the
            ' control.
            If i <= Size.Height Then
                sy = i
                my = Size.Height - i
                dy = 0
            Else
                sy = Size.Height
                my = 0
                dy = i - sy + 1
            End If


            g2.DrawImage(dest, 0, my, New Rectangle(0, dy, dest.Width, sy), GraphicsUnit.Pixel)

            Helpers.DrawBorder(g2, Size.Width, Size.Height, ST.Pen.Width, ST.Pen.PenColor)
            Display.Refresh()
            ' Sleep blocks the calling thread; DoEvents then lets painting and the Click handler
            ' run between frames.
            System.Threading.Thread.Sleep(CInt(Delay))
            System.Windows.Forms.Application.DoEvents()


            If Running <> True Then
                Exit For
            End If
        Next

        Running = False
        ' Wait is spent even when the run was stopped, with the last frame still shown.
        System.Threading.Thread.Sleep(CInt(Wait))
        pen.Dispose()
        g2.Dispose()
        dest.Dispose()
        font.Dispose()
        RaiseEvent AnimationFinished()
    End Sub


End Class
