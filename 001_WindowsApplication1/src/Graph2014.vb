''' <summary>
''' Draws lines, points, rectangles and stacked bars into an off-screen bitmap the size of a
''' PictureBox, and copies that bitmap to the box when it paints. Each drawing method draws on g and
''' enables flushTimer; its Tick invalidates the box once and switches the timer off, so a burst of
''' calls within about 33 ms leads to one repaint. Data maps to pixels as GOriginX + UnitX × (x −
''' minX) and GOriginY + UnitY × (y − minY), and UnitY is negative so larger values sit higher.
''' DrawAxis clears everything, so it must come before the plots it should keep.
''' </summary>
Public Class Graph2014

    ''' <summary>
    ''' This is public, so callers can draw on the bitmap directly. Such drawing appears at the
    ''' box's next repaint.
    ''' </summary>
    Public g As Graphics
    Private minX, maxX, Xorigin As Double
    Private minY, maxY, Yorigin As Double
    ''' <summary>
    ''' These are the pixel coordinates of the data point (minX, minY), the lower left corner of the
    ''' plot area.
    ''' </summary>
    Private GOriginX, GOriginY As Integer
    Private GWidthX, GWidthY As Integer
    ''' <summary>
    ''' Pixels per data unit. UnitY is negative because pixel rows grow downward.
    ''' </summary>
    Private UnitX, UnitY As Double
    ''' <summary>
    ''' Its size is fixed at construction, so resizing the PictureBox later does not change it.
    ''' </summary>
    Private picImg As Bitmap
    Private PBorigin As PictureBox
    Private flushTimer As New Timer
    ''' <summary>
    ''' This rate gives a Tick interval of 1000 / 30, which is 33 ms once converted to Integer.
    ''' </summary>
    Private frameRate As Double = 30

    Public Sub New(ByRef PB As PictureBox, ByVal min_X As Double, ByVal max_X As Double, ByVal min_Y As Double, ByVal max_Y As Double)

        PBorigin = PB

        ' A Graphics for the box's window is used only to make a compatible bitmap and is disposed
        ' at once.
        Dim g_origin As Graphics = Graphics.FromHwnd(PB.Handle)
        picImg = New Bitmap(PB.ClientRectangle.Width, PB.ClientRectangle.Height, g_origin)
        g_origin.Dispose()

        flushTimer.Interval = 1000 / frameRate
        AddHandler PB.Paint, AddressOf Me.Paint
        AddHandler flushTimer.Tick, AddressOf Me.flushBuffer

        g = Graphics.FromImage(picImg)

        ' The plot area starts 10% in from the left and 10% up from the bottom and spans 85% of
        ' each side. A 400 × 300 box gives origin (40, 270) and a 340 × 255 area.
        GOriginX = PB.Width * 0.1
        GOriginY = PB.Height * 0.9
        GWidthX = PB.Width * 0.85
        GWidthY = PB.Height * 0.85

        minX = min_X
        maxX = max_X
        minY = min_Y
        maxY = max_Y

        ' With minX 0, maxX 10 and GWidthX 340, UnitX is 34 pixels per unit.
        UnitX = GWidthX / (maxX - minX)
        UnitY = -GWidthY / (maxY - minY)

    End Sub

    ''' <summary>
    ''' Clears the bitmap to white, then draws cyan grid lines with labels at minX, minX +
    ''' IntervalX, … up to maxX, and the same for Y. It then adds a black line at y = 0 and the
    ''' title. Both intervals must be positive, or the grid loops never end.
    ''' </summary>
    Public Sub DrawAxis(ByVal IntervalX As Double, ByVal IntervalY As Double, ByVal gTitle As String, ByVal FontSize As Integer)

        Dim pen_c As New Pen(Color.Cyan, 1)
        Dim pen_k As New Pen(Color.Black, 1)
        Dim fnt As New Font("Arial", FontSize)
        Dim brs As Brush = New SolidBrush(Color.Black)

        g.Clear(Color.White)

        Dim s As String

        Dim valueX As Double = minX
        Dim X, Y, X1, Y1 As Integer

        'X軸の罫線描画
        Do
            X = GOriginX + UnitX * (valueX - minX)
            Y = GOriginY
            X1 = X
            ' GOriginY + UnitY × (maxY − minY) is the top edge of the plot area, so each X grid
            ' line spans the full height.
            Y1 = GOriginY + UnitY * (maxY - minY)
            g.DrawLine(pen_c, X, Y, X1, Y1)
            s = valueX
            g.DrawString(s, fnt, brs, X - FontSize, Y + CInt(FontSize * 0.5))
            valueX = valueX + IntervalX
        Loop While valueX <= maxX

        Dim valueY As Double = minY
        'Y軸の罫線描画
        Do
            X = GOriginX
            Y = GOriginY + UnitY * (valueY - minY)
            X1 = GOriginX + UnitX * (maxX - minX)
            Y1 = Y
            g.DrawLine(pen_c, X, Y, X1, Y1)
            s = Format(valueY, "##.######")
            ' The label sits three font sizes left of the axis and is centred on its line.
            g.DrawString(s, fnt, brs, X - 3 * FontSize, Y - CInt(FontSize * 0.5))

            valueY = valueY + IntervalY
        Loop While valueY <= maxY

        'Y0の線描画
        valueY = 0.0#
        ' X and X1 still hold the left and right edges from the last Y grid line, so the zero line
        ' spans the full width. When 0 lies outside minY…maxY, the line falls outside the plot
        ' area.
        Y = GOriginY + UnitY * (valueY - minY)
        Y1 = Y
        g.DrawLine(pen_k, X, Y, X1, Y1)


        X = GOriginX
        Y = GOriginY + UnitY * (maxY - minY)
        g.DrawString(gTitle, fnt, brs, X, Y - CInt(FontSize * 0.5))
        pen_c.Dispose()
        pen_k.Dispose()
        fnt.Dispose()
        brs.Dispose()

        'バッファクリア
        flushTimer.Enabled = True


    End Sub

    Public Sub PlotLine(ByVal valueXL As Double, ByVal valueYL As Double, ByVal valueXR As Double, ByVal valueYR As Double, ByVal color As Pen)

        ' Any exception is ignored, so a failed call draws nothing and gives no sign.
        Try
            ' Every plot method maps coordinates this way without clipping, so values outside the
            ' axis ranges are drawn outside the plot area.
            Dim XL As Integer = GOriginX + UnitX * (valueXL - minX)
            Dim YL As Integer = GOriginY + UnitY * (valueYL - minY)
            Dim XR As Integer = GOriginX + UnitX * (valueXR - minX)
            Dim YR As Integer = GOriginY + UnitY * (valueYR - minY)

            g.DrawLine(color, XL, YL, XR, YR)

            'バッファクリア
            flushTimer.Enabled = True

        Catch ex As Exception

        End Try

    End Sub

    Public Sub PlotPoint(ByVal valueX As Double, ByVal valueY As Double, ByVal color As Pen)

        Try
            Dim X As Integer = GOriginX + UnitX * (valueX - minX)
            Dim Y As Integer = GOriginY + UnitY * (valueY - minY)

            ' The 1 × 1 bounding box starts at the mapped point, so the mark sits just right of
            ' and below it.
            g.DrawEllipse(color, X, Y, 1, 1)

            'バッファクリア
            flushTimer.Enabled = True

        Catch ex As Exception

        End Try



    End Sub

    Public Sub PlotFillPoint(ByVal valueX As Double, ByVal valueY As Double, ByVal color As SolidBrush, ByVal width As Integer)

        Try
            Dim X As Integer = GOriginX + UnitX * (valueX - minX)
            Dim Y As Integer = GOriginY + UnitY * (valueY - minY)

            ' The point is the top-left corner of the bounding box, so the circle's centre lies
            ' width / 2 pixels right of and below it.
            g.FillEllipse(color, X, Y, width, width)

            'バッファクリア
            flushTimer.Enabled = True

        Catch ex As Exception

        End Try



    End Sub

    Public Sub PlotRectangle(ByVal color As Pen, ByVal valueX As Double, ByVal valueY As Double, ByVal width As Double, ByVal height As Double)

        Try

            ' (valueX, valueY) is the top-left corner, and height runs downward, so the rectangle
            ' covers data Y from valueY − height up to valueY. With UnitX 34, a width of 2 is 68
            ' pixels.
            Dim X As Integer = GOriginX + UnitX * (valueX - minX)
            Dim Y As Integer = GOriginY + UnitY * (valueY - minY)
            Dim W As Integer = UnitX * width
            Dim H As Integer = -UnitY * height

            g.DrawRectangle(color, X, Y, W, H)

            'バッファクリア
            flushTimer.Enabled = True

        Catch ex As Exception

        End Try

    End Sub

    Public Sub Clear()

        g.Clear(Color.White)

        'バッファクリア
        flushTimer.Enabled = True

    End Sub

    Public Sub LogPlotPoint(ByVal valueX As Double, ByVal valueY As Double, ByVal minimumValue As Double, ByVal color As Pen)

        Dim X As Integer = GOriginX + UnitX * (valueX - minX)
        ' Y is placed log10(valueY / minimumValue) data units above the bottom edge, whatever minY
        ' is: minimumValue 0.001 and valueY 1 give 3 units. A ratio of zero or less cannot convert
        ' to Integer, and with no Try here the exception reaches the caller.
        Dim Y As Integer = GOriginY + UnitY * (Math.Log10(valueY / minimumValue))

        g.DrawEllipse(color, X, Y, 1, 1)

        'バッファクリア
        flushTimer.Enabled = True

    End Sub


    'プロットライン
    Public Sub PlotVerticalLine(ByVal valueX As Double, ByVal minY1 As Double, ByVal maxY1 As Double, ByVal color As Pen)

        ' The line always runs from the top edge to the bottom edge of the plot area, with a
        ' 3-pixel circle at its top end.
        Dim XU As Integer = GOriginX + UnitX * (valueX - minX)
        Dim YU As Integer = GOriginY + UnitY * (maxY - minY)
        Dim XD As Integer = GOriginX + UnitX * (valueX - minX)
        Dim YD As Integer = GOriginY + UnitY * (minY - minY)

        g.DrawLine(color, XU, YU, XD, YD)
        g.DrawEllipse(color, XU, YU, 3, 3)

        'バッファクリア
        flushTimer.Enabled = True

    End Sub

    Public Sub plotArea(ByVal valueX As Double, ByVal currentsArray() As Double, ByVal colorsArray() As Pen)
        plotArea(valueX, currentsArray, colorsArray, False, 0.0)
    End Sub

    ''' <summary>
    ''' With percent True the values are drawn as percentages of the sum of their absolute values.
    ''' </summary>
    Public Sub plotArea(ByVal valueX As Double, ByVal currentsArray() As Double, ByVal colorsArray() As Pen, ByVal percent As Boolean)
        plotArea(valueX, currentsArray, colorsArray, percent, 0.0)
    End Sub

    ''' <summary>
    ''' Draws one stacked vertical bar at valueX, one segment per value in its own pen. Positive
    ''' values stack upward from 0, and zero or negative ones stack downward. Values 3, -1, 2 give
    ''' segments 0 to 3, 0 to -1 and 3 to 5. As percentages they become 50, -16.7 and 33.3.
    ''' colorsArray needs at least as many pens as there are values.
    ''' </summary>
    Public Sub plotArea(ByVal valueX As Double, ByVal currentsArray() As Double, ByVal colorsArray() As Pen, ByVal percent As Boolean, ByVal total As Double)

        Dim x As Double = GOriginX + UnitX * (valueX - minX)
        Dim yu As Double
        ' These are the running tops of the positive and negative stacks; as locals they start at
        ' 0 on each call.
        Dim yd, buffer_yu As Double
        Dim buffer_yd As Double
        Dim i As Integer

        ' A nonzero total is used unchanged in place of the sum of absolute values.
        If (percent And total = 0) Then
            For i = 0 To currentsArray.Length - 1
                total = total + Math.Abs(currentsArray(i))
            Next
        End If

        For i = 0 To currentsArray.Length - 1

            If (Math.Sign(currentsArray(i)) = 1) Then
                yu = GOriginY + UnitY * (buffer_yu - minY)
                If (percent) Then
                    buffer_yu = buffer_yu + (currentsArray(i) / total * 100)
                Else
                    buffer_yu = buffer_yu + currentsArray(i)
                End If
                yd = GOriginY + UnitY * (buffer_yu - minY)
            Else
                yu = GOriginY + UnitY * (buffer_yd - minY)
                If (percent) Then
                    buffer_yd = buffer_yd + (currentsArray(i) / total * 100)
                Else
                    buffer_yd = buffer_yd + currentsArray(i)
                End If
                yd = GOriginY + UnitY * (buffer_yd - minY)
            End If

            g.DrawLine(colorsArray(i), CInt(x), CInt(yu), CInt(x), CInt(yd))

        Next

        'バッファクリア
        flushTimer.Enabled = True

    End Sub

    ''' <summary>
    ''' Handler for the box's Paint event, attached in the constructor. It draws the whole bitmap at
    ''' the box's top-left corner.
    ''' </summary>
    Public Sub Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        e.Graphics.DrawImage(picImg, 0, 0)
    End Sub

    ''' <summary>
    ''' Requests one repaint of the box but not of its child controls, then stops the timer until
    ''' the next drawing call enables it.
    ''' </summary>
    Private Sub flushBuffer(ByVal Sender As Object, ByVal e As EventArgs)
        PBorigin.Invalidate(False)
        flushTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' Turns a number into a colour from blue (low) to red or green (high), set on one Pen made at
    ''' construction. Every call returns that same Pen object, so a reference returned earlier
    ''' changes colour too.
    ''' </summary>
    Public Class GradientPen


        ''' <summary>
        ''' The first value passed to Pen replaces both bounds when it lies within ±1000000.
        ''' startCalibration restores these starting values.
        ''' </summary>
        Public minGradient As Double = 1000000.0
        Public maxGradient As Double = -1000000.0
        Private colorValue As Double
        Private currentPen As Pen

        Public Sub New(ByVal width As Integer)
            currentPen = New Pen(Color.Red, width)
        End Sub

        ''' <summary>
        ''' The range widens from the values seen. After 10 then 2, the value 6 gives Round(4 / 8 *
        ''' 255) = 128, colour (128, 0, 127). When min equals max, as for the first value, 0/0 gives
        ''' NaN, which is drawn blue like the minimum.
        ''' </summary>
        Public Function Pen(ByVal gradientVariable As Double) As Object

            If (gradientVariable >= maxGradient) Then
                maxGradient = gradientVariable
            End If
            If (gradientVariable < minGradient) Then
                minGradient = gradientVariable
            End If

            colorValue = Math.Round(((gradientVariable - minGradient) / (maxGradient - minGradient)) * 255)

            If (colorValue > 255) Then
                colorValue = 255
            ElseIf (colorValue < 0 OrElse Double.IsNaN(colorValue)) Then
                colorValue = 0
            End If

            currentPen.Color = Color.FromArgb(CInt(colorValue), 0, CInt(255 - colorValue))

            Return currentPen

        End Function

        Public Function PenRedBlue(ByVal gradientVariable As Double, ByVal min As Double, ByVal max As Double) As Object

            ' The range is fixed: min gives pure blue, max gives pure red, and values outside are
            ' clamped. With min 0, max 10 and value 2.5, Round(63.75) = 64 gives colour (64, 0,
            ' 191). min must differ from max.
            colorValue = Math.Round(((gradientVariable - min) / (max - min)) * 255)

            If (colorValue > 255) Then
                colorValue = 255
            ElseIf (colorValue < 0) Then
                colorValue = 0
            End If

            currentPen.Color = Color.FromArgb(CInt(colorValue), 0, CInt(255 - colorValue))

            Return currentPen

        End Function

        Public Function PenGreenBlue(ByVal gradientVariable As Double, ByVal min As Double, ByVal max As Double) As Object

            ' Uses the same scale as PenRedBlue, but green takes the place of red.
            colorValue = Math.Round(((gradientVariable - min) / (max - min)) * 255)

            If (colorValue > 255) Then
                colorValue = 255
            ElseIf (colorValue < 0) Then
                colorValue = 0
            End If

            currentPen.Color = Color.FromArgb(0, CInt(colorValue), CInt(255 - colorValue))

            Return currentPen

        End Function

        ''' <summary>
        ''' The next Pen call then starts a new range from its own value.
        ''' </summary>
        Public Sub startCalibration()
            minGradient = 1000000.0
            maxGradient = -1000000.0
        End Sub

    End Class


End Class
