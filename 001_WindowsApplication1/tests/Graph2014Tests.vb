''' <summary>The plots and the colours that the cell strip is drawn in.</summary>
Public Class Graph2014Tests

    ''' <summary>
    ''' Each test gets a new instance, so calibration from one test never reaches another.
    ''' </summary>
    Private ReadOnly gradient As New Graph2014.GradientPen(3)

    Private Shared Sub AssertColour(red As Integer, green As Integer, blue As Integer, pen As Pen)
        ' The ARGB values are compared because a named colour is not Equal to the same colour
        ' built from its components.
        Assert.Equal(Color.FromArgb(red, green, blue).ToArgb(), pen.Color.ToArgb())
    End Sub

    <Fact>
    Public Sub FixedRangeColoursClampAtTheEnds()
        ' -35 is halfway between -80 and 10, since (-35 + 80) / 90 = 0.5, so green 128 and blue
        ' 127; values outside the range clamp to the end colours.
        AssertColour(0, 0, 255, gradient.PenGreenBlue(-100, -80, 10))
        AssertColour(0, 128, 127, gradient.PenGreenBlue(-35, -80, 10))
        AssertColour(0, 255, 0, gradient.PenGreenBlue(50, -80, 10))
        AssertColour(0, 0, 255, gradient.PenRedBlue(-100, -80, 10))
        AssertColour(255, 0, 0, gradient.PenRedBlue(50, -80, 10))
    End Sub

    <Fact>
    Public Sub PenWidensItsRangeFromTheValuesSeenUntilCalibrationStartsOver()
        ' The range becomes 2 to 10, so 6 sits at the midpoint and gives red 128 and blue 127.
        gradient.Pen(10)
        gradient.Pen(2)
        AssertColour(128, 0, 127, gradient.Pen(6))

        ' The old range is dropped; 4 and then 3 make 3 the minimum, which is pure blue.
        gradient.startCalibration()
        gradient.Pen(4)
        AssertColour(0, 0, 255, gradient.Pen(3))

        ' Rising values keep the first one as the minimum.
        gradient.startCalibration()
        gradient.Pen(2)
        gradient.Pen(10)
        AssertColour(128, 0, 127, gradient.Pen(6))
    End Sub

    <Fact>
    Public Sub PercentAreaStacksThePositiveSharesUpwardFromZero()
        Using box As New PictureBox With {.Width = 400, .Height = 300},
              image As New Bitmap(400, 300), canvas As Graphics = Graphics.FromImage(image)
            Dim graph As New Graph2014(box, 0, 10, -100, 100)
            ' The shares 3 and 1 stack as 75 % red and 25 % blue above zero.
            graph.plotArea(5, {3.0, 1.0}, {Pens.Red, Pens.Blue}, True)
            ' Paint is called straight onto a bitmap, so its pixels can be read without showing
            ' the box.
            graph.Paint(box, New PaintEventArgs(canvas, New Rectangle(0, 0, 400, 300)))

            ' x = 5 is pixel column 210; 50 % is row 79 (within 0..75 %) and 90 % row 28 (75..100 %).
            Assert.Equal(Color.Red.ToArgb(), image.GetPixel(210, 79).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), image.GetPixel(210, 28).ToArgb())
        End Using
    End Sub

End Class
