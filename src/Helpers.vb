''' <summary>
''' Collects shared helpers for a Windows Forms program: a salted byte cipher, bit and range
''' arithmetic, and GDI+ routines that tint image regions, draw borders and draw colour-tagged text.
''' LongValueCodec keeps a Long with the cipher, scattering the encoded bytes among random bytes.
''' HeaderCollection builds HeaderEntry column definitions per group name. RecordComparer orders
''' SortRecord rows by the column priorities and direction held in a SortState. One module-level
''' Random feeds NextRandom, which both the cipher salts and LongValueCodec's slot choice draw from.
''' Call order matters inside the classes: SetGroupName must come before any HeaderCollection Add
''' method, and SetSortColumn must be called on the SortState before RecordComparer can sort by
''' anything.
''' </summary>
Module Helpers

    ''' <summary>
    ''' Shared by every NextRandom call, so EncodeBytes salts and LongValueCodec slot choices all
    ''' draw from one sequence.
    ''' </summary>
    Private randomSource As New System.Random '乱数

    ''' <summary>
    ''' Win32 block copy: passing the first elements ByRef lets the API copy p2 bytes starting at p1
    ''' into the bytes starting at p0, with no bounds check on either array.
    ''' </summary>
    Public Declare Sub MoveMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef p0 As Byte, ByRef p1 As Byte, ByVal p2 As Integer)

    ''' <summary>
    ''' Undoes a per-position shift on bytes i+4 through i+7 of bt in place, then returns a copy of
    ''' bt(i) through bt(j) inclusive. Each of those four bytes has its offset (4 to 7) subtracted
    ''' with wrap-around, so byte 2 at offset 5 becomes 256-(5-2)=253. The caller's array is
    ''' changed, so a second call on the same buffer shifts those bytes again. It needs j &gt;= i
    ''' and both i+7 and j inside bt.
    ''' </summary>
    Public Function DecodeSegment(ByRef bt() As Byte, ByVal i As Integer, ByVal j As Integer) As Byte()

        Dim newbt As Byte() '新しいデータを格納する配列
        Dim size As Integer

        '暗号化を解く
        For cnt As Integer = 4 To 7
            If bt(i + cnt) - cnt < 0 Then
                bt(i + cnt) = (256 - (cnt - bt(i + cnt)))
            Else
                bt(i + cnt) = bt(i + cnt) - cnt
            End If
        Next

        ' Both ends count: i 10 and j 19 give 10 bytes.
        size = j - i + 1
        ReDim newbt(0 To size - 1)
        MoveMemory(newbt(0), bt(i), size)

        Return newbt

    End Function

    ''' <summary>
    ''' top+1 is needed because Random.Next excludes its upper bound, so both bottom and top can
    ''' come back: NextRandom(0, 255) yields any byte value.
    ''' </summary>
    Public Function NextRandom(ByVal bottom As Integer, ByVal top As Integer) As Integer
        Dim rnd As Integer = randomSource.Next(bottom, top + 1)

        Return rnd

    End Function

    ''' <summary>
    ''' temp is percent of Max, truncated: Max 250 with percent 30 gives 75. With AsCeiling 0, min
    ''' acts as a floor (min 80 returns 80). Any other AsCeiling makes min a ceiling (min 80 returns
    ''' 75).
    ''' </summary>
    Public Function ClampPercent(ByVal Max As Integer, ByVal percent As Integer, ByVal min As Integer, Optional ByVal AsCeiling As Integer = 0) As Integer

        Dim temp As Integer

        ' Fix truncates toward zero rather than rounding, so Max 99 with percent 50 gives 49 (49.5
        ' cut down).
        temp = Fix(Max / 100.0 * percent)

        If AsCeiling = 0 Then
            If temp > min Then
                Return temp
            Else
                Return min
            End If
        Else
            If temp > min Then
                Return min
            Else
                Return temp
            End If
        End If

    End Function

    ''' <summary>
    ''' Drops the final character; an empty string returns empty instead of reaching Substring(0,
    ''' -1).
    ''' </summary>
    Public Function TrimLastChar(ByVal m As String) As String
        Dim rt As String = ""

        If m <> "" Then
            rt = m.Substring(0, m.Length - 1)
        End If

        Return rt
    End Function

    ''' <summary>
    ''' Joins with CRLF, but an empty m returns n alone so no leading blank line appears.
    ''' </summary>
    Public Function AppendLine(ByVal m As String, ByVal n As String) As String

        If m <> "" Then
            Return m & vbCrLf & n
        Else
            Return n
        End If
    End Function


    ''' <summary>
    ''' Produces two output bytes per input byte: a fresh random salt, then (input + position mod
    ''' 256 + key byte + salt) mod 256. The key is the UTF-16 bytes of Pass used cyclically, or the
    ''' nine bytes 9 down to 1 when Pass is empty. Example: input 65 at position 0 with key byte 9
    ''' and salt 200 sums to 274, stored as 18, giving the pair 200, 18. Because the salt is random,
    ''' the same input encodes differently on each call; DecodeBytes with the same Pass reverses it.
    ''' </summary>
    Public Function EncodeBytes(ByRef bt() As Byte, ByVal Pass As String) As Byte()
        Dim p() As Byte
        Dim cnt1 As Integer
        Dim cnt2 As Integer
        Dim wp As Integer
        Dim wpp As Integer
        Dim wrt As Integer
        Dim maxp As Integer
        Dim secret As Byte()
        Dim retbt() As Byte
        Dim i As Integer

        If Pass = "" Then
            ReDim p(0 To 9 - 1)

            i = 9
            For cnt1 = 0 To UBound(p)
                p(cnt1) = i
                i -= 1
            Next

        Else
            p = System.Text.Encoding.Unicode.GetBytes(Pass)
        End If

        maxp = p.Length - 1

        ' Output is exactly twice the input length; an empty input (UBound -1) yields an empty
        ' array.
        ReDim secret(0 To UBound(bt) * 2 + 1)
        cnt2 = 0
        For cnt1 = 0 To UBound(bt)

            ' The position enters mod 256, so bytes 256 apart share the same position term.
            wpp = cnt1 Mod 256

            '一時彩度
            wrt = NextRandom(0, 255)

            ' Each of the four terms is at most 255, so wp stays below 1024 and one of the four
            ' branches below always applies.
            wp = bt(cnt1) + wpp + p(cnt2) + wrt

            secret(cnt1 * 2) = wrt

            '1桁目にデータセット
            If wp < 256 Then
                secret((cnt1 * 2) + 1) = wp
            ElseIf wp < 512 Then
                secret((cnt1 * 2) + 1) = wp - 256
            ElseIf wp < 768 Then
                secret((cnt1 * 2) + 1) = wp - 512
            ElseIf wp < 1024 Then
                secret((cnt1 * 2) + 1) = wp - 768
            End If


            ' Steps through the key and wraps to its first byte; DecodeBytes steps the same way,
            ' so both sides use the same key byte at each position.
            cnt2 += 1
            If cnt2 > maxp Then
                cnt2 = 0
            End If
        Next

        retbt = secret

        Return retbt
    End Function

    ''' <summary>
    ''' Reverses EncodeBytes: for each salt and cipher pair it subtracts the position term, the key
    ''' byte and the salt, then wraps into 0..255. Tracing the EncodeBytes example, 18 - 0 - 9 - 200
    ''' = -191, and adding 256 gives 65. The Pass must match the one used to encode, or different
    ''' bytes come out without any error. A trailing unpaired byte is never read.
    ''' </summary>
    Public Function DecodeBytes(ByRef bt() As Byte, ByVal Pass As String) As Byte()
        Dim p() As Byte
        Dim cnt1 As Integer
        Dim cnt2 As Integer
        Dim wp As Integer
        Dim maxp As Integer
        Dim secret As Byte()
        Dim retbt() As Byte
        Dim wpp As Integer
        Dim i As Integer

        If Pass = "" Then
            ReDim p(0 To 9 - 1)

            i = 9
            For cnt1 = 0 To UBound(p)
                p(cnt1) = i
                i -= 1
            Next

        Else
            p = System.Text.Encoding.Unicode.GetBytes(Pass)
        End If

        maxp = p.Length - 1

        ' One slot per pair: a 40-byte input has UBound 39, and 39 \ 2 = 19 gives 20 slots.
        ReDim secret(0 To UBound(bt) \ 2)
        cnt2 = 0
        For cnt1 = 0 To UBound(bt) - 1 Step 2

            ' cnt1 \ 2 recovers the original byte position, matching the term EncodeBytes added.
            wpp = (cnt1 \ 2) Mod 256

            ' The lowest possible result is 0 - 255 - 255 - 255 = -765, so the -768 branch covers
            ' every case.
            wp = bt(cnt1 + 1) - wpp - p(cnt2) - bt(cnt1)

            If wp >= 0 Then
                secret(cnt1 \ 2) = wp
            ElseIf wp >= -256 Then
                secret(cnt1 \ 2) = wp + 256
            ElseIf wp >= -512 Then
                secret(cnt1 \ 2) = wp + 512
            ElseIf wp >= -768 Then
                secret(cnt1 \ 2) = wp + 768
            End If

            cnt2 += 1
            If cnt2 > maxp Then
                cnt2 = 0
            End If
        Next

        retbt = secret

        Return retbt
    End Function

    ''' <summary>
    ''' n is 1-based: n 1 tests the value-1 bit and n 3 the value-4 bit, so IsBitSet(5, 3) is True.
    ''' Any n outside 1 to 31 gives False.
    ''' </summary>
    Public Function IsBitSet(ByVal v As Integer, ByVal n As Integer) As Boolean
        Dim rt As Boolean = False

        If n > 0 AndAlso n <= 31 Then

            Dim i As Integer
            i = v And CInt(2 ^ (n - 1))
            If i <> 0 Then
                rt = True
            End If

        End If

        Return rt


    End Function

    ''' <summary>
    ''' Sets bit n, numbered as in IsBitSet: SetBit(5, 2) gives 7. For n outside 1 to 31, Nothing
    ''' becomes 0 for an Integer return, so the result is 0 rather than v.
    ''' </summary>
    Public Function SetBit(ByVal v As Integer, ByVal n As Integer) As Integer

        If n <= 0 Then Return Nothing
        If n > 31 Then Return Nothing

        Dim i As Integer

        i = v Or CInt(2 ^ (n - 1))

        Return i
    End Function

    ''' <summary>
    ''' Clears bit n (1-based). The mask starts from &amp;H7FFFFFFF, so the sign bit is cleared too:
    ''' ClearBit(-1, 1) gives 2147483646, and a negative v comes back non-negative. An out-of-range
    ''' n returns 0, as in SetBit.
    ''' </summary>
    Public Function ClearBit(ByVal v As Integer, ByVal n As Integer) As Integer

        If n <= 0 Then Return Nothing
        If n > 31 Then Return Nothing

        Dim i As Integer

        i = CInt(v And (&H7FFFFFFFL Xor CLng(2 ^ (n - 1))))

        Return i
    End Function


    'アルファブレンド
    Public Sub BlendImageColor( _
                  ByRef image1 As Image, _
                  ByRef image2 As Bitmap, _
                  ByRef p As Point, _
                  ByRef sz As Size, _
                  ByRef c As Color, _
                  ByRef int As Integer _
                  )

        ' For each pixel of the sz area starting at p in image1, mixes the source with c: each
        ' channel becomes source*(100-int)/100 + c*int/100, truncated. With int 30, a red of 200
        ' over a c red of 100 gives 200*0.7 + 100*0.3 = 170. Results go to image2 from its own
        ' (0,0), so image2 must be at least sz in size, and image1 must be a Bitmap that covers
        ' p+sz. An int of 0 copies the source and 100 paints solid c.
        Dim re As Rectangle '描画範囲
        re = New Rectangle( _
                         p.X, p.Y, _
                         sz.Width, sz.Height _
                        )

        'BitmapのSourceRect
        Dim bsr As Rectangle
        bsr = New Rectangle( _
                           0, 0, _
                           sz.Width, sz.Height _
                           )

        Dim targetimage As Bitmap
        targetimage = CType(image1, Bitmap)

        Dim int2 As Single

        int2 = (100 - int) / 100

        Dim col As Color

        col = New Color


        For p1 As Integer = 0 To sz.Width - 1
            For p2 As Integer = 0 To sz.Height - 1
                ' RGB packs the channels in OLE order and FromOle unpacks them, giving an opaque
                ' colour whatever the alpha of c or the source.
                col = ColorTranslator.FromOle( _
                RGB( _
                     Fix(targetimage.GetPixel(p.X + p1, p.Y + p2).R * int2 + c.R * (1 - int2)), _
                     Fix(targetimage.GetPixel(p.X + p1, p.Y + p2).G * int2 + c.G * (1 - int2)), _
                     Fix(targetimage.GetPixel(p.X + p1, p.Y + p2).B * int2 + c.B * (1 - int2)) _
                    ) _
                )

                image2.SetPixel(p1, p2, col)
            Next
        Next

    End Sub

    'アルファブレンド
    Public Sub ApplyTintLayer( _
                  ByRef image1 As Image, _
                  ByRef image2 As Bitmap, _
                  ByRef p As Point, _
                  ByRef sz As Size, _
                  ByRef c As Color, _
                  ByRef int As Integer _
                  )

        '描画範囲
        Dim re As Rectangle
        ' Copies the sz region at p from image1 to image2's origin, then draws a rectangle of c
        ' over it with alpha set to int percent of 255, leaving GDI+ to blend them. image1 takes
        ' image2's resolution for the duration and gets its own back at the end, so the copy lands
        ' pixel for pixel instead of being scaled by a DPI difference.
        re = New Rectangle( _
                         p.X, p.Y, _
                         sz.Width, sz.Height _
                        )

        'BitmapのSourceRect
        Dim bsr As Rectangle
        bsr = New Rectangle( _
                           0, 0, _
                           sz.Width, sz.Height _
                           )

        Dim targetimage As Bitmap
        targetimage = CType(image1, Bitmap)

        Dim int2 As Integer
        ' Percent to alpha: int 40 gives Fix(0.4 * 255) = 102.
        int2 = Fix(int / 100.0 * 255)

        Dim col As Color
        col = New Color

        Dim tmpbm As Bitmap
        tmpbm = New Bitmap(sz.Width, sz.Height)

        '解像度を保存する
        Dim resX As Single = image1.HorizontalResolution
        Dim resY As Single = image1.VerticalResolution

        '解像度を揃える
        targetimage.SetResolution( _
            image2.HorizontalResolution, _
            image2.VerticalResolution _
            )

        '指定された色の指定されたアルファ値を持つbrushを作る
        col = Color.FromArgb( _
            int2, _
            c.R, _
            c.G, _
            c.B _
            )
        Dim b As New System.Drawing.SolidBrush(col)

        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tmpbm)
            g.FillRectangle(b, bsr)

        End Using
        b.Dispose()

        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(image2)
            ' The unblended source goes down first so the tint drawn next has the original pixels
            ' beneath it; swapping the two draws would hide the tint.
            g.DrawImage(image1, 0, 0, re, GraphicsUnit.Pixel)
            g.DrawImage(tmpbm, 0, 0, bsr, GraphicsUnit.Pixel)
        End Using

        tmpbm.Dispose()

        '解像度を元に戻しておく
        targetimage.SetResolution(resX, resY)
    End Sub

    'アルファブレンド
    Public Sub ApplyAlphaMatrix( _
                  ByRef image1 As Image, _
                  ByRef image2 As Bitmap, _
                  ByRef p As Point, _
                  ByRef sz As Size, _
                  ByRef c As Color, _
                  ByRef int As Integer _
                  )
        ' A 32-bit OS hands the work to ApplyTintLayer. Otherwise an opaque fill of c is drawn
        ' through a ColorMatrix that scales only alpha by int/100, so int 40 turns alpha 255 into
        ' 102. Both paths leave image2 holding the source region with c laid over it.
        If Environment.Is64BitOperatingSystem = False Then
            ApplyTintLayer(image1, image2, p, sz, c, int)
            Return
        End If

        '描画範囲
        Dim re As Rectangle
        re = New Rectangle( _
                         p.X, p.Y, _
                         sz.Width, sz.Height _
                        )

        'BitmapのSourceRect
        Dim bsr As Rectangle
        bsr = New Rectangle( _
                           0, 0, _
                           sz.Width, sz.Height _
                           )

        Dim tmpg As Graphics
        Dim tmpbm As Bitmap
        Dim b As New System.Drawing.SolidBrush(c)
        Dim cm As New ColorMatrix()

        ' Identity on red, green, blue and the homogeneous term, with only Matrix33 (alpha)
        ' changed, so colour is kept and only opacity drops.
        With cm
            .Matrix00 = 1
            .Matrix11 = 1
            .Matrix22 = 1
            .Matrix33 = int / 100.0
            .Matrix44 = 1
        End With
        Dim ia As New System.Drawing.Imaging.ImageAttributes()
        ia.SetColorMatrix(cm)

        tmpbm = New Bitmap(sz.Width, sz.Height)
        tmpg = Graphics.FromImage(tmpbm)
        tmpg.FillRectangle(b, bsr)
        b.Dispose()

        tmpg.Dispose()

        Dim tmpg2 As Graphics
        tmpg2 = Graphics.FromImage(image2)
        Dim Image As New Bitmap(image1)
        tmpg2.DrawImage(Image, 0, 0, re, GraphicsUnit.Pixel)
        ' Destination bsr puts the tint at image2's origin over the region copied just before, and
        ' the attributes apply the alpha scaling to this draw only.
        tmpg2.DrawImage(tmpbm, bsr, 0, 0, sz.Width, sz.Height, GraphicsUnit.Pixel, ia)
        tmpg2.Dispose()

        tmpbm.Dispose()
        Image.Dispose()

    End Sub


    '矩形描画
    Public Sub DrawBorder( _
                 ByVal g As Graphics, _
                 ByVal Width As Integer, _
                 ByVal Height As Integer, _
                 ByVal Thickness As Integer, _
                 ByVal c As Color _
                 )

        ' A GDI+ pen of width 0 still draws a one-pixel line, so Thickness 0 returns before any
        ' pen is made.
        If Thickness = 0 Then Exit Sub


        Dim p As System.Drawing.Pen

        p = New Pen(c)
        p.Width = Thickness

        ' The pen is centred on the outline, so the outline is inset by half of Thickness. For
        ' example, Width 100 with Thickness 4 strokes from 0 to 100.
        g.DrawRectangle(p, Thickness \ 2, Thickness \ 2, Width - Thickness, Height - Thickness)
        p.Dispose()

    End Sub

    ''' <summary>
    ''' Copies the screen pixels under the control's client area, in screen coordinates, so anything
    ''' shown there at that moment is captured, overlapping windows included. A client area with
    ''' zero width or height makes the Bitmap constructor throw.
    ''' </summary>
    Public Function CaptureControl(ByRef cont As Control) As Bitmap

        Dim screenRect As Rectangle = cont.RectangleToScreen(cont.ClientRectangle)
        Dim bmp As New Bitmap(screenRect.Width, screenRect.Height)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.CopyFromScreen(screenRect.X, screenRect.Y, 0, 0, screenRect.Size, CopyPixelOperation.SourceCopy)
        g.Dispose()

        Return bmp

    End Function

    '文字列描画
    Public Sub DrawColoredText( _
                 ByRef g As Graphics, _
                  ByRef text As String, _
                  ByRef Font As Font, _
                  ByVal rec As RectangleF, _
                  ByRef c As Color, _
                  Optional ByVal StrA As StringAlignment = StringAlignment.Near, _
                  Optional ByVal StrA2 As StringAlignment = StringAlignment.Center, _
                  Optional ByVal stroutRange As Boolean = False _
                   )

        ' Draws text into rec in colour c, with horizontal alignment StrA and vertical alignment
        ' StrA2 (Near and Center by default). With stroutRange True, NoWrap keeps the text on one
        ' line and NoClip lets it spill past rec instead of being cut off.
        Dim brush As SolidBrush
        brush = New SolidBrush(c)

        Dim sf As StringFormat
        sf = New StringFormat()

        sf.Alignment = StrA
        sf.LineAlignment = StrA2

        If stroutRange = True Then
            sf.FormatFlags = StringFormatFlags.NoWrap Or _
                             StringFormatFlags.NoClip
        End If


        g.DrawString(text, Font, brush, rec, sf)

        brush.Dispose()
        sf.Dispose()
    End Sub

    ''' <summary>
    ''' Draws text in which "&lt;color=#RRGGBB&gt;...&lt;/color&gt;" marks coloured runs; text
    ''' outside tags is drawn in textColor. Lines are split only on CRLF. Tags do not nest:
    ''' each opening tag pairs with the first "&lt;/color&gt;" after it.
    ''' </summary>
    Public Sub DrawMarkupText( _
               ByRef g As Graphics, _
               ByRef text As String, _
                ByRef Font As Font, _
            ByVal textColor As Color, _
            Optional ByVal x As Integer = 2, _
            Optional ByVal y As Integer = 2 _
              )

        ' Each CRLF becomes a null character so that one Split yields the lines; a lone CR or LF
        ' stays inside its line.
        Dim texts As String
        texts = text.Replace(vbCrLf, vbNullChar)

        Dim t() As String
        t = texts.Split(New Char() {vbNullChar})
        Dim r As RectangleF
        r = New RectangleF(0, 0, 0, 0)
        Dim p As PointF

        Dim bt1 As Integer
        Dim color1 As String
        Dim endTag As String

        color1 = "<color=#"
        endTag = "</color>"
        bt1 = 0

        Dim bt2 As Integer
        bt2 = 0

        Dim sf As StringFormat
        sf = New StringFormat()
        sf.Alignment = StringAlignment.Near
        sf.LineAlignment = StringAlignment.Center


        For cnt As Integer = 0 To t.Length - 1

            '次の行に移動する
            p = New PointF(x, y + 2 * cnt + cnt * Font.Height)
            r.Location = p

            ' bt1 marks where undrawn plain text begins and bt2 the next opening tag. Each pass
            ' draws the plain text up to the tag, then the coloured run, then moves bt1 past
            ' "</color>".
            bt1 = 0
            bt2 = t(cnt).IndexOf(color1)

            If bt2 >= 0 Then

                While bt2 >= 0

                    Dim textBuff As String

                    '色をフォーマットしている文字末尾の">"検索
                    Dim t2 As Integer
                    t2 = t(cnt).IndexOf(">", bt2)
                    Dim Color2 As String


                    Color2 = ""
                    If t2 >= 0 Then
                        ' The colour text lies between "<color=#" and ">", so "<color=#00FF00>"
                        ' yields 00FF00, and FromHtml reads it once the "#" is put back. With no
                        ' ">" after the tag, Color2 stays empty.
                        Color2 = t(cnt).Substring((bt2 + color1.Length), t2 - (bt2 + color1.Length))
                    End If


                    '終了タグ検索
                    Dim t3 As Integer
                    t3 = t(cnt).IndexOf(endTag, bt2)


                    ' Plain text before a tag is drawn only when there is some. In
                    ' "ab<color=#00FF00>cd</color>ef", "ab" at 0..1 is drawn here in textColor; a
                    ' tag at the start of the line, or right after an end tag, skips this.
                    If bt1 < bt2 Then
                        textBuff = t(cnt).Substring(bt1, bt2 - bt1)

                        '文字列の描画場所の長さを文字列の長さより長くする
                        Dim s As SizeF
                        s = g.MeasureString(textBuff, Font, 1000, sf)
                        r.Size = s
                        r.Size = New Size( _
                            CInt(r.Size.Width + 2), CInt(r.Size.Height) _
                            )

                        DrawColoredText(g, textBuff, Font, r, textColor, StringAlignment.Near, StringAlignment.Center, False)
                        ' MeasureString pads its result, so the x advance uses MeasureCharWidth's
                        ' tighter width plus 1 pixel, and the next run starts there at the same
                        ' top.
                        p = New PointF( _
                                    r.Left + MeasureCharWidth(g, Font, textBuff) + 1, r.Top _
                                    )
                        r.Location = p

                    End If

                    ' Both a ">" and an end tag after it are needed. If "</color>" is missing (t3
                    ' = -1) or comes before the ">", Exit While leaves the rest of the line
                    ' undrawn.
                    If t2 < t3 AndAlso t3 < t(cnt).Length Then
                        ' The run lies between ">" and the end tag: in the example, ">" at 16 and
                        ' "</color>" at 19 give Substring(17, 2) = "cd".
                        textBuff = t(cnt).Substring(t2 + 1, t3 - t2 - 1)

                        Dim c As Color
                        c = ColorTranslator.FromHtml("#" & Color2)
                        '文字列の描画場所の長さを文字列の長さより長くする
                        Dim s As SizeF
                        s = g.MeasureString(textBuff, Font, 1000, sf)
                        r.Size = s
                        r.Size = New Size( _
                            CInt(r.Size.Width + 2), CInt(r.Size.Height) _
                            )

                        DrawColoredText(g, textBuff, Font, r, c, StringAlignment.Near, StringAlignment.Center, False)
                        p = New PointF( _
                                    r.Left + MeasureCharWidth(g, Font, textBuff) + 1, r.Top _
                                    )
                        r.Location = p
                    Else
                        Exit While
                    End If

                    ' The next tag is searched from the end tag onward and bt1 moves past it; in
                    ' the example bt1 becomes 27 and no further tag is found.
                    bt2 = t(cnt).IndexOf(color1, t3)
                    bt1 = t3 + endTag.Length

                    ' With no tags left, the tail is drawn in textColor: "ef", from 27 to the end
                    ' of the 29-character line. A line that ends with "</color>" leaves bt1 equal
                    ' to the length, so nothing more is drawn.
                    If bt2 = -1 AndAlso bt1 < t(cnt).Length Then
                        textBuff = t(cnt).Substring(bt1, t(cnt).Length - bt1)
                        Dim s As SizeF
                        s = g.MeasureString(textBuff, Font, 1000, sf)
                        r.Size = s
                        r.Size = New Size( _
                            CInt(r.Size.Width + 2), CInt(r.Size.Height) _
                            )

                        DrawColoredText(g, textBuff, Font, r, textColor, StringAlignment.Near, StringAlignment.Center, False)
                        p = New PointF( _
                                    r.Left + MeasureCharWidth(g, Font, textBuff) + 1, r.Top _
                                    )
                        r.Location = p
                    End If


                End While


            Else

                ' A line without tags is drawn whole in one call, its rectangle widened by 1
                ' rather than 2.
                Dim textBuff As String
                textBuff = t(cnt)
                Dim s As SizeF
                s = g.MeasureString(textBuff, Font, 1000, sf)
                r.Size = s
                r.Size = New Size( _
                    CInt(r.Size.Width + 1), CInt(r.Size.Height) _
                    )

                DrawColoredText(g, textBuff, Font, r, textColor, StringAlignment.Near, StringAlignment.Center, False)

            End If

        Next

    End Sub

    ''' <summary>
    ''' The bytes must hold an image format GDI+ can read; otherwise the Bitmap constructor throws.
    ''' </summary>
    Public Function BytesToBitmap(ByRef bt() As Byte) As Bitmap
        Dim ms As MemoryStream
        ms = New MemoryStream(bt)
        Dim img As Bitmap
        img = New Bitmap(ms)
        ' The stream stays open: GDI+ reads the image from it for the bitmap's whole life.

        Return img
    End Function
    ''' <summary>
    ''' Measures the painted width of text from the region of one character range spanning the whole
    ''' string, laid out in a 500 by 100 box, and returns the width of that region's bounds. Unlike
    ''' MeasureString it includes no extra padding, which is what lets DrawMarkupText place runs
    ''' side by side. Text wider than the box wraps, so its width is capped by the box.
    ''' </summary>
    Public Function MeasureCharWidth( _
                ByRef g As Graphics, _
                ByRef fnt As Font, _
                ByVal text As String) As Single

        Dim Range(0) As CharacterRange
        Range(0) = New CharacterRange(0, text.Length())
        Dim sf As StringFormat
        sf = New StringFormat()
        sf.SetMeasurableCharacterRanges(Range)
        Dim rgn() As Region

        Dim rc As RectangleF
        rc = New RectangleF(0, 0, 500, 100)

        Dim sz As Single
        rgn = g.MeasureCharacterRanges(text, fnt, rc, sf)
        rc = rgn(0).GetBounds(g)
        sz = rc.Width
        rgn(0).Dispose()
        sf.Dispose()
        Return sz

    End Function

    ''' <summary>
    ''' Turns "h:m:s" into hours and minutes with unit words, dropping the seconds: "1:05:30" gives
    ''' "1時間05分", keeping the leading zero because the parts stay text. Any other number of
    ''' colon-separated parts gives the fixed invalid-data message.
    ''' </summary>
    Public Function FormatDuration(ByVal timeText As String) As String
        Dim st As String = timeText
        Dim parts() As String
        parts = st.Split(New Char() {":"c})

        Dim n As String
        If UBound(parts) = 2 Then
            n = parts(0) & "時間" & parts(1) & "分"
        Else
            n = "無効なデータ"
        End If

        Return n
    End Function

    ''' <summary>
    ''' Returns the 32-byte SHA-256 digest of the file at p. A missing or unreadable path throws
    ''' from the FileStream constructor, before the Try; once the file is open, Finally closes it
    ''' and releases the hasher even if hashing throws.
    ''' </summary>
    Public Function ComputeFileHash(ByVal p As String) As Byte()
        Dim fs As FileStream
        fs = New FileStream(p, FileMode.Open, FileAccess.Read)

        Dim sha As SHA256CryptoServiceProvider

        sha = New SHA256CryptoServiceProvider()
        Try
            Dim hash As Byte() = sha.ComputeHash(fs)
            Return hash
        Finally
            fs.Close()
            sha.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Header definitions for list columns, grouped by the name set with SetGroupName. Keys
    ''' "Header0", "Header1", ... come from a counter that never goes back, so they stay unique.
    ''' </summary>
    Public Class HeaderCollection


        ''' <summary>
        ''' entries holds every HeaderEntry under its "HeaderN" key. currentGroup is stamped on each
        ''' new entry, and checkImage and checkWidth are used only by AddImageHeader.
        ''' </summary>
        Private entries As Collection
        Private currentGroup As String
        Private keyCount As Integer
        Private checkImage As Bitmap

        'column幅計算のための情報
        Private checkWidth As Integer


        ''' <summary>
        ''' checkWidth defaults to 20 so image headers get a width even if SetCheckImage is never
        ''' called; checkImage stays Nothing until then.
        ''' </summary>
        Sub New()

            entries = New Collection() 'データ格納用コレクション
            keyCount = 0
            checkWidth = 20

        End Sub

        ''' <summary>
        ''' Stores the bitmap reference itself, and only image headers added afterwards pick up the
        ''' new bitmap and width.
        ''' </summary>
        Public Sub SetCheckImage(ByRef bmp As Bitmap, Optional ByVal checkWidth As Integer = 20)
            checkImage = bmp
            Me.checkWidth = checkWidth
        End Sub

        ''' <summary>
        ''' Entries added afterwards join group m; until this is called with non-empty text, every
        ''' Add method returns without adding.
        ''' </summary>
        Public Sub SetGroupName(ByVal m As String)
            currentGroup = m
        End Sub

        ''' <summary>
        ''' Uses the bitmap and width from SetCheckImage. Like every Add method, it adds
        ''' nothing while the group name from SetGroupName is empty.
        ''' </summary>
        Public Sub AddImageHeader()
            ' The entry is built before the empty-group check, so with an empty group it is simply
            ' discarded.
            Dim m As HeaderEntry
            m = New HeaderEntry()

            '空の時は処理を行わない
            If currentGroup = "" Then Exit Sub

            With m
                .GroupName = currentGroup '行名
                .Kind = HeaderEntry.HeaderKind.Image '列名の種類
                ' GroupIndex is the 1-based position within the group, so the third header added
                ' to a group gets 3. FindHeaders relies on these indexes running from 1 to n
                ' without gaps.
                .GroupIndex = CountHeaders(currentGroup) + 1
                .Alignment = StringAlignment.Center '列に表示する文字列の表示位置
                .ColumnWidth = Me.checkWidth
                .SetBitmap(checkImage)
            End With

            entries.Add(m, "Header" & keyCount)
            keyCount += 1
        End Sub

        Public Sub AddTextHeader(ByVal m As String, ByVal col As Integer, ByVal a1 As StringAlignment)
            Dim wFilt1 As HeaderEntry
            wFilt1 = New HeaderEntry()

            '空の時は処理を行わない
            If currentGroup = "" Then Exit Sub

            With wFilt1
                .GroupName = currentGroup '行名
                .Kind = HeaderEntry.HeaderKind.Text
                .GroupIndex = CountHeaders(currentGroup) + 1
                .CaptionAlignment = a1 '列に表示する文字列の表示位置
                .Caption = m
                .ColumnWidth = col
            End With

            entries.Add(wFilt1, "Header" & keyCount)
            keyCount += 1
        End Sub

        Public Sub AddBarHeader(ByVal m As String, ByVal col As Integer, ByVal a1 As StringAlignment)
            Dim m3 As HeaderEntry
            m3 = New HeaderEntry()

            '空の時は処理を行わない
            If currentGroup = "" Then Exit Sub

            With m3
                .GroupName = currentGroup '行名
                .Kind = HeaderEntry.HeaderKind.Bar
                .GroupIndex = CountHeaders(currentGroup) + 1
                .CaptionAlignment = a1 '列に表示する文字列の表示位置
                .Caption = m
                .ColumnWidth = col
                ' Plain bar headers fix MaxValue at 100 and SecondaryValue at 0;
                ' AddPercentBarHeader makes the same Bar kind but takes both values from its
                ' arguments.
                .MaxValue = 100
                .SecondaryValue = 0
            End With

            entries.Add(m3, "Header" & keyCount)
            keyCount += 1
        End Sub

        Public Sub AddImageOverlayHeader(ByVal m As String, ByVal col As Integer, ByRef img As Bitmap, ByVal a1 As StringAlignment, ByVal a2 As StringAlignment, ByVal txt_col As Integer)
            Dim wFilt1 As HeaderEntry
            wFilt1 = New HeaderEntry()

            '空の時は処理を行わない
            If currentGroup = "" Then Exit Sub

            With wFilt1
                .GroupName = currentGroup '行名
                .Kind = HeaderEntry.HeaderKind.ImageOverlay
                .GroupIndex = CountHeaders(currentGroup) + 1
                .Caption = m
                .ColumnWidth = col
                ' a1 and a2 go into the entry's two separate StringFormats, and txt_col is stored
                ' in MaxValue.
                .Alignment = a1

                .CaptionAlignment = a2
                .MaxValue = txt_col

                .SetBitmap(img)
            End With

            entries.Add(wFilt1, "Header" & keyCount)
            keyCount += 1
        End Sub

        Public Sub AddPercentBarHeader(ByVal m As String, ByVal col As Integer, ByVal a1 As StringAlignment, ByVal txt_col As Integer, ByVal txt_margin As Integer)
            Dim wFilt1 As HeaderEntry
            wFilt1 = New HeaderEntry()

            '空の時は処理を行わない
            If currentGroup = "" Then Exit Sub

            With wFilt1
                .GroupName = currentGroup '行名
                .Kind = HeaderEntry.HeaderKind.Bar
                .GroupIndex = CountHeaders(currentGroup) + 1
                .CaptionAlignment = a1 '列に表示する文字列の表示位置
                .Caption = m
                .ColumnWidth = col
                .MaxValue = txt_col
                .SecondaryValue = txt_margin
            End With

            entries.Add(wFilt1, "Header" & keyCount)
            keyCount += 1
        End Sub

        Public Sub AddSeparator(ByVal m As String)
            Dim wFilt1 As HeaderEntry
            wFilt1 = New HeaderEntry()

            '空の時は処理を行わない
            If currentGroup = "" Then Exit Sub

            With wFilt1
                .GroupName = currentGroup '行名
                .Kind = HeaderEntry.HeaderKind.Separator
                .GroupIndex = CountHeaders(currentGroup) + 1
                .Caption = m
            End With

            ' No ColumnWidth is set, so a separator keeps width 0.
            entries.Add(wFilt1, "Header" & keyCount)
            keyCount += 1
        End Sub

        ''' <summary>
        ''' Returns one group's headers ordered by GroupIndex and keyed "header1", "header2" and so
        ''' on. It first counts the group's entries, then for each index from 1 to that count scans
        ''' all entries for the match, so the cost grows with the count times the total entries. An
        ''' unknown name returns an empty Collection.
        ''' </summary>
        Public Function FindHeaders(ByVal hName As String) As Collection
            Dim TempCnt As Integer
            Dim mData As HeaderEntry
            Dim rtVal As Collection

            TempCnt = 0
            rtVal = New Collection()

            '総列数の取得
            For Each mData In entries
                If mData.GroupName = hName Then
                    TempCnt = TempCnt + 1
                End If
            Next

            '総列数分ループ
            For cnt As Integer = 1 To TempCnt

                '一致データ探索
                For Each Filt2 As HeaderEntry In entries
                    If Filt2.GroupName = hName AndAlso _
                        Filt2.GroupIndex = cnt Then

                        rtVal.Add(Filt2, "header" & cnt)
                        Exit For

                    End If
                Next

            Next

            Return rtVal
        End Function

        ''' <summary>
        ''' Counts entries whose GroupName equals hName exactly; the Add methods use this count + 1
        ''' as the next GroupIndex.
        ''' </summary>
        Public Function CountHeaders(ByVal hName As String) As Integer
            Dim tdc As Integer = 0

            For Each mData As HeaderEntry In entries
                If mData.GroupName = hName Then
                    tdc += 1
                End If
            Next

            Return tdc
        End Function

    End Class

    ''' <summary>
    ''' Keeps a Long as the UTF-16 text of its digits, encoded by EncodeBytes with dataname as the
    ''' key and placed in randomly chosen slots of a buffer filled with random bytes. indexdata
    ''' records, in order, which slot holds each encoded byte, and ReadValue gathers the bytes back
    ''' from those slots and decodes them. Each write draws new filler, salts and slots, so the
    ''' buffer changes even when the value does not.
    ''' </summary>
    Public Class LongValueCodec

        Private bytedata() As Byte
        Private indexdata() As Integer
        Private dataname As String

        ''' <summary>
        ''' RangeLimit is checked only by AddValue and MinimumValue only by AdjustValue; WriteValue
        ''' and the constructors store any value without clamping.
        ''' </summary>
        Private maxvalue As Long = 4294967296L
        Private minvalue As Long = 0

        Private onetimepw As String

        ''' <summary>
        ''' Adds m to the stored value and never lets the result rise above RangeLimit.
        ''' </summary>
        Public Sub AddValue(ByVal m As Long)

            ' Example: with 90 stored and RangeLimit 100, AddValue(20) stores 100.
            Dim crValue As Long

            crValue = ReadValue()

            If CLng(crValue + m) > maxvalue Then
                WriteValue(maxvalue)
            Else
                WriteValue(crValue + m)
            End If

        End Sub

        ''' <summary>
        ''' Subtracts m and clamps at MinimumValue: with 5 stored and minimum 0, AdjustValue(8)
        ''' stores 0. A negative m adds to the value and is not checked against RangeLimit.
        ''' </summary>
        Public Sub AdjustValue(ByVal m As Long)

            Dim crValue As Long

            crValue = ReadValue()

            If CLng(crValue - m) < minvalue Then
                WriteValue(minvalue)
            Else
                WriteValue(crValue - m)
            End If

        End Sub

        ''' <summary>
        ''' Reads the encoded bytes from the slots listed in indexdata, in their original order,
        ''' then decodes them with dataname and parses the digits with CLng.
        ''' </summary>
        Public Function ReadValue() As Long
            Dim secretbt() As Byte

            ReDim secretbt(0 To UBound(indexdata))

            For cnt As Integer = 0 To UBound(indexdata)
                secretbt(cnt) = bytedata(indexdata(cnt))
            Next

            '復号
            Dim vf() As Byte
            Dim rt As String
            Dim value As Long

            vf = Helpers.DecodeBytes(secretbt, dataname)
            rt = System.Text.Encoding.Unicode.GetString(vf)
            value = CLng(rt)
            Return value

        End Function

        Public Sub WriteValue(ByVal m As Long)
            Dim wrtsecret As Byte()

            '封入対象データから暗号化関数に入る部分までの処理
            For cnt As Integer = 0 To UBound(bytedata)
                ' Every byte is overwritten with filler first, so slots holding the previous value
                ' are not left behind.
                bytedata(cnt) = NextRandom(0, 255)
            Next

            ' Each character becomes two UTF-16 bytes and EncodeBytes doubles that: 12345 takes 20
            ' slots, and a 10-digit value takes 40.
            wrtsecret = System.Text.Encoding.Unicode.GetBytes(m.ToString())

            '暗号化関数に入る
            Dim secretdata() As Byte
            secretdata = EncodeBytes(wrtsecret, dataname)

            'データの追加数制限(配列宣言)
            ReDim indexdata(0 To UBound(secretdata))

            'データの埋込み位置、値の決定
            Dim i As Integer
            Dim pflg As Boolean
            Dim cnt2 As Integer
            Dim bpos As Integer 'byteposしたの略

            i = 0
            ' Picks a random slot and retries whenever an earlier byte already took it, so every
            ' slot in indexdata is distinct. The buffer must have at least as many slots as
            ' encoded bytes, or the loop retries without end, and retries become more frequent as
            ' the buffer fills.
            While i <= UBound(secretdata)
                pflg = False

                bpos = NextRandom(0, UBound(bytedata))

                If i > 0 Then
                    For cnt2 = 0 To i - 1
                        If indexdata(cnt2) = bpos Then
                            '既に使われているデータ
                            pflg = True
                            Exit For
                        End If
                    Next
                End If


                If pflg = True Then
                    '既に使われているため、最初からやり直し
                Else
                    bytedata(bpos) = secretdata(i)
                    indexdata(i) = bpos
                    i += 1

                End If

            End While


        End Sub
        ''' <summary>
        ''' maxsize is the buffer's upper bound, so the buffer holds maxsize + 1 bytes. It must fit
        ''' the encoded initial value and any later one, at 4 bytes per character. The initial value
        ''' is written immediately, with wrtname as the key.
        ''' </summary>
        Public Sub New(ByVal maxsize As Integer, ByRef wrtname As String, Optional ByVal first As Long = 0, Optional ByVal otpw As String = "")
            'データバイト長の制限
            ReDim bytedata(0 To maxsize)

            '暗号化キーデータを保存
            dataname = wrtname

            'マクロのセットあるなら
            onetimepw = otpw

            '初期値のセット
            WriteValue(first)

        End Sub

        ''' <summary>
        ''' Works like the other constructor with a fixed 251-byte buffer (0 To 250), which fits
        ''' values of up to 62 characters.
        ''' </summary>
        Public Sub New(ByRef wrtname As String, Optional ByVal first As Long = 0, Optional ByVal otpw As String = "")
            'データバイト長の制限
            ReDim bytedata(0 To 250)

            '暗号化キーデータを保存
            dataname = wrtname

            'マクロのセットあるなら
            onetimepw = otpw

            '初期値のセット
            WriteValue(first)
        End Sub

        ''' <summary>
        ''' Changing the limit leaves the stored value as it is; the new limit applies from the next
        ''' AddValue.
        ''' </summary>
        Public Property RangeLimit() As Long
            Get
                Return maxvalue
            End Get
            Set(ByVal Value As Long)
                Me.maxvalue = Value
            End Set

        End Property

        Public Property MinimumValue() As Long
            Get
                Return minvalue
            End Get
            Set(ByVal Value As Long)
                minvalue = Value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' プロパティで行数チェック可能なリスト
    ''' </summary>
    ''' <remarks></remarks>
    Public Class SortRecord

        ''' <summary>
        ''' Holds count+1 slots (indexes 0 to count) each of text, integer sort values and string
        ''' keys, starting as empty, 0 and "0". Reads outside 0..count return "" or 0, and writes
        ''' there are ignored.
        ''' </summary>
        Private TextList() As String
        Private sortValues() As Integer
        Private col As Integer
        Private listediting As String()


        Sub New(ByVal count As Integer)

            ReDim TextList(0 To count)
            ReDim sortValues(0 To count)
            ReDim listediting(0 To count)


            col = count
            For cnt As Integer = 0 To col
                Me.TextList(cnt) = ""
                Me.sortValues(cnt) = 0
                Me.listediting(cnt) = "0"
            Next
        End Sub

        Public Function GetMaxIndex() As Integer
            Return Me.col
        End Function

        ''' <summary>
        ''' Default property, so record(i) reads sort value i; RecordComparer uses it to break ties
        ''' between equal cells.
        ''' </summary>
        Default Public Property SortValue(ByVal index As Integer) As Integer
            Get

                If (0 <= index AndAlso index <= Me.col) Then
                    Return Me.sortValues(index)
                Else
                    Return 0
                End If

            End Get
            Set(ByVal Value As Integer)
                If (0 <= index AndAlso index <= Me.col) Then
                    Me.sortValues(index) = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Joins every cell, empty ones included, so a record built with count 3 always yields four
        ''' fields.
        ''' </summary>
        Public Function JoinCells(Optional ByVal gb As String = ";") As String
            Return String.Join(gb, TextList)
        End Function


        Public Function GetCell(ByVal cnt As Integer) As String

            If (0 <= cnt AndAlso cnt <= Me.col) Then
                Return Me.TextList(cnt)
            Else
                Return ""
            End If

        End Function

        Public Sub SetCell(ByVal cnt As Integer, ByVal Value As String)
            If (0 <= cnt AndAlso cnt <= Me.col) Then
                Me.TextList(cnt) = Value
            End If
        End Sub

        Public Function GetKey(ByVal cnt As Integer) As String

            If (0 <= cnt AndAlso cnt <= Me.col) Then
                Return Me.listediting(cnt)
            Else
                Return ""
            End If

        End Function

        Public Sub SetKey(ByVal cnt As Integer, ByVal Value As String)
            If (0 <= cnt AndAlso cnt <= Me.col) Then
                Me.listediting(cnt) = Value
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Compares two SortRecord objects using the column priorities and direction held in the
    ''' SortState passed in. The state is read on every comparison, so changes made to it take
    ''' effect at the next sort.
    ''' </summary>
    Public Class RecordComparer
        Implements System.Collections.IComparer

        Private list As SortState

        Public Sub New(ByRef list As SortState)
            Me.list = list
        End Sub
        ''' <summary>
        ''' Compares rows by the sort column at priority colmun, then by each later priority while
        ''' they are still equal. It stops when GetColumn returns -1. Numeric cells compare as
        ''' numbers, and others as culture-aware strings.
        ''' </summary>
        Private Sub compareCol( _
        ByRef x As SortRecord, _
        ByRef y As SortRecord, _
        ByRef iResult As Integer, _
        ByVal colmun As Integer _
        )

            Dim Index As Integer = -1

            Index = Me.list.GetColumn(colmun)
            ' -1 means no column at this priority, and iResult is left as it stands (0 if no
            ' column matched at all).
            If Index < 0 Then Exit Sub

            ' Numeric cells compare as numbers: "10" against "9" gives a positive result, where a
            ' string comparison would put "10" first.
            If IsNumeric(x.GetCell(Index)) AndAlso IsNumeric(y.GetCell(Index)) Then
                iResult = CDbl(x.GetCell(Index)).CompareTo(CDbl(y.GetCell(Index)))
            Else
                iResult = String.Compare(x.GetCell(Index), y.GetCell(Index))
            End If

            If iResult = 0 Then
                ' Equal cells fall back to the records' integer sort values for the same column, x
                ' minus y, so values 3 and 7 give -4.
                iResult = Integer.Parse(CStr(x(Index))) - Integer.Parse(CStr(y(Index)))
            End If


            If iResult = 0 Then
                ' Still equal, so the next priority is tried, recursing until GetColumn returns
                ' -1.
                compareCol(x, y, iResult, colmun + 1)
            End If

        End Sub
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
            Implements System.Collections.IComparer.Compare

            Dim wTextx As SortRecord
            Dim wTexty As SortRecord

            wTextx = CType(x, SortRecord)
            wTexty = CType(y, SortRecord)

            Dim iResult As Integer = 0

            ' Starts at priority 1, the primary column.
            compareCol(wTextx, wTexty, iResult, 1)

            ' Descending negates the whole result, tie-breaks included, so every key is reversed
            ' together.
            If Me.list.GetSortOrder() = SortOrder.Descending Then
                iResult = -iResult
            End If

            Return iResult

        End Function
    End Class

    ''' <summary>
    ''' Keeps the ordered list of columns chosen for sorting, with the first as the primary key, and
    ''' one direction that applies to all of them.
    ''' </summary>
    Public Class SortState

        Private orderList As SortOrder
        ''' <summary>
        ''' Column numbers are stored as items under keys "colN", so each column appears at most
        ''' once and can be found by key.
        ''' </summary>
        Private ySelectedColmun As Collection
        Private SortCount As Integer

        Public Function GetSortOrder() As SortOrder
            Return orderList
        End Function

        Public Sub ResetSort()
            Dim wTmp As String

            ' Empties the column list and returns to ascending; MaxSortColumns is kept.
            For Each Colm As Object In ySelectedColmun
                wTmp = CStr(Colm)
                ySelectedColmun.Remove("col" & wTmp)
            Next

            orderList = SortOrder.Ascending
        End Sub

        ''' <summary>
        ''' col is a 1-based priority. After SetSortColumn(2) then SetSortColumn(5) the list is 5,
        ''' 2: GetColumn(1) is 5, GetColumn(2) is 2 and GetColumn(3) is -1. Priorities past
        ''' MaxSortColumns (3 by default) also give -1, even when more columns are listed.
        ''' </summary>
        Public Function GetColumn(ByVal col As Integer) As Integer
            Dim Cnt2 As Integer
            Dim rt As Integer = -1

            If ySelectedColmun.Count > 0 AndAlso col <= ySelectedColmun.Count AndAlso col <= Me.SortCount Then

                Cnt2 = 1

                For Each Colm As Object In ySelectedColmun
                    Dim wTmp As String = CStr(Colm)

                    If Cnt2 = col Then

                        rt = CInt(wTmp)
                        Exit For

                    End If

                    Cnt2 += 1
                Next

            End If

            Return rt
        End Function

        ''' <summary>
        ''' col becomes the first sort key. Selecting the column that already sorts first flips
        ''' the order between ascending and descending.
        ''' </summary>
        Public Sub SetSortColumn(ByVal col As Integer)

            ' Choosing the primary column again only flips the direction; the list is unchanged.
            If ySelectedColmun.Count > 0 AndAlso CInt(ySelectedColmun(1)) = col Then
                If orderList = SortOrder.Ascending Then
                    orderList = SortOrder.Descending
                Else
                    orderList = SortOrder.Ascending
                End If
                Exit Sub
            End If

            ' Any earlier entry for col is dropped and col is inserted before item 1, so a column
            ' chosen again moves to the front: list 5, 2 with SetSortColumn(2) becomes 2, 5,
            ' ascending. Add with Before 1 needs an existing first item, hence the separate branch
            ' for an empty list.
            If ySelectedColmun.Contains("col" & col) Then
                ySelectedColmun.Remove("col" & col)
            End If
            If ySelectedColmun.Count > 0 Then
                ySelectedColmun.Add(col, "col" & col, 1)
            Else
                ySelectedColmun.Add(col, "col" & col)
            End If
            orderList = SortOrder.Ascending
        End Sub

        ''' <summary>
        ''' Caps how many priorities GetColumn reports; the list itself may hold more columns.
        ''' </summary>
        Public Property MaxSortColumns() As Integer
            Get
                Return SortCount
            End Get
            Set(ByVal Value As Integer)
                SortCount = Value
            End Set
        End Property

        Sub New()
            Me.ySelectedColmun = New Collection()
            Me.orderList = SortOrder.Ascending
            Me.SortCount = 3
        End Sub

    End Class

    ''' <summary>
    ''' Describes one column. Each entry owns two StringFormat objects: Alignment reads and writes
    ''' the one in alignFormat, and CaptionAlignment the one in capFormat, whose vertical alignment
    ''' starts centred.
    ''' </summary>
    Public Class HeaderEntry

        Private grpName As String
        Private capText As String
        Private grpIndex As Integer
        Private colWidth As Integer
        Private subValue As Integer
        Private maxVal As Integer
        Private capFormat As StringFormat
        Private alignFormat As StringFormat
        Private kindValue As HeaderKind
        Private bmp As Bitmap

        Sub New()
            capFormat = New StringFormat()
            alignFormat = New StringFormat()
            capFormat.LineAlignment = StringAlignment.Center

        End Sub
        ''' <summary>
        ''' Stores the reference it is given, not a copy.
        ''' </summary>
        Public Sub SetBitmap(ByRef bmp As Bitmap)
            Me.bmp = bmp
        End Sub
        Public Function GetImage() As Bitmap
            Return Me.bmp
        End Function
        Public Property Kind() As HeaderKind
            Get
                Return kindValue
            End Get
            Set(ByVal Value As HeaderKind)
                Me.kindValue = Value
            End Set
        End Property

        Public Property Alignment() As StringAlignment
            Get
                Return alignFormat.Alignment
            End Get
            Set(ByVal Value As StringAlignment)
                alignFormat.Alignment = Value
            End Set
        End Property

        Public Property CaptionAlignment() As StringAlignment
            Get
                Return capFormat.Alignment
            End Get
            Set(ByVal Value As StringAlignment)
                capFormat.Alignment = Value
            End Set
        End Property

        Public Property GroupName() As String
            Get
                Return grpName
            End Get
            Set(ByVal Value As String)
                grpName = Value
            End Set
        End Property

        Public Property Caption() As String
            Get
                Return capText
            End Get
            Set(ByVal Value As String)
                capText = Value
            End Set
        End Property

        Public Property GroupIndex() As Integer
            Get
                Return grpIndex
            End Get
            Set(ByVal Value As Integer)
                Me.grpIndex = Value
            End Set
        End Property

        Public Property ColumnWidth() As Integer
            Get
                Return colWidth
            End Get
            Set(ByVal Value As Integer)
                Me.colWidth = Value
            End Set
        End Property

        Public Property SecondaryValue() As Integer
            Get
                Return subValue
            End Get
            Set(ByVal Value As Integer)
                Me.subValue = Value
            End Set
        End Property

        Public Property MaxValue() As Integer
            Get
                Return maxVal
            End Get
            Set(ByVal Value As Integer)
                Me.maxVal = Value
            End Set
        End Property

        ''' <summary>
        ''' Set through Kind by the HeaderCollection Add methods; AddBarHeader and
        ''' AddPercentBarHeader both use Bar.
        ''' </summary>
        Public Enum HeaderKind As Integer
            Text = 0 'string
            Image = 1
            Bar = 2
            ImageOverlay = 3
            Separator = 4
        End Enum

    End Class

    ''' <summary>
    ''' Holds hours, minutes and seconds parsed from "h:m:s" text; FormatSeconds shifts them and
    ''' FormatTime prints them.
    ''' </summary>
    Public Class ClockTime
        Private wE_TimeH As Integer
        Private wE_TimeM As Integer
        Private wE_TimeS As Integer

        Public Sub ParseTime(ByVal timeText As String)
            Dim st As String = timeText
            Dim parts() As String
            parts = st.Split(New Char() {":"c})

            ' Only text with exactly two colons is taken; anything else keeps the previous time.
            ' Each part is converted to Integer implicitly, so a non-numeric part throws.
            If UBound(parts) = 2 Then
                Me.wE_TimeH = parts(0)
                Me.wE_TimeM = parts(1)
                Me.wE_TimeS = parts(2)
            End If
        End Sub

        ''' <summary>
        ''' Adds the seconds to the clock, carrying into minutes and hours, and returns the new
        ''' time as FormatTime does.
        ''' </summary>
        Public Function FormatSeconds(ByVal seconds As Long) As String
            Dim total As Long

            ' Example: 1:59:30 is 7170 seconds, plus 45 gives 7215, which splits into 2 hours, 0
            ' minutes and 15 seconds. Hours are not wrapped at 24.
            total = ((CLng(Me.wE_TimeH) * 60 + wE_TimeM) * 60 + wE_TimeS) + seconds
            Me.wE_TimeH = CInt(total \ 3600)
            Me.wE_TimeM = CInt((total \ 60) Mod 60)
            Me.wE_TimeS = CInt(total Mod 60)

            Return FormatTime()
        End Function

        Public Function FormatTime() As String
            Dim m As String

            ' No zero padding, so 2 hours, 0 minutes and 15 seconds prints as "2:0:15".
            m = Me.wE_TimeH & ":" & wE_TimeM & ":" & wE_TimeS

            Return m
        End Function

    End Class

End Module
