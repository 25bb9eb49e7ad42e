''' <summary>
''' Drives the forms as a user would, and answers the message boxes that open on the way.
''' </summary>
Public Module FormDriver

    ''' <summary>
    ''' Runs the action while a timer answers every message box that opens and calls tick; returns
    ''' how many message boxes it answered.
    ''' </summary>
    Public Function Answered(action As Action, Optional tick As Action = Nothing) As Integer
        Dim count As Integer = 0
        Dim ticker As New Timer With {.Interval = 1}
        AddHandler ticker.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                    If box.Visible AndAlso box.Modal Then
                        box.Close()
                        count += 1
                    End If
                Next
                If tick IsNot Nothing Then tick()
            End Sub
        ticker.Start()
        Try
            action()
        Finally
            ticker.Dispose()
        End Try
        Return count
    End Function

    ''' <summary>Clicks Start, and Reset once stopWhen returns True during the run.</summary>
    Public Function Run(start As Button, reset As Button, stopWhen As Func(Of Boolean)) As Integer
        Dim stopped As Boolean = False
        Return Answered(AddressOf start.PerformClick,
                        Sub()
                            If Not stopped AndAlso stopWhen() Then
                                stopped = True
                                reset.PerformClick()
                            End If
                        End Sub)
    End Function

    ''' <summary>Asserts that each box shows a finite number, a velocity with its unit.</summary>
    Public Sub AssertShowsFiniteNumbers(ParamArray boxes As TextBox())
        For Each box In boxes
            Dim value = Double.Parse(box.Text.Replace("cm/s", ""))
            Assert.False(Double.IsNaN(value) OrElse Double.IsInfinity(value), box.Name & " shows " & box.Text)
        Next
    End Sub

    ''' <summary>
    ''' Asserts that the plot holds red (atrial) points, and that Erase removes them and redraws
    ''' the cyan grid.
    ''' </summary>
    Public Sub AssertEraseClearsThePlot(eraseButton As Button, plot As PictureBox)
        Assert.NotEqual(0, Pixels(plot, Color.Red))

        eraseButton.PerformClick()

        Assert.Equal(0, Pixels(plot, Color.Red))
        Assert.NotEqual(0, Pixels(plot, Color.Cyan))
    End Sub

    ''' <summary>How many pixels of the picture box, as it paints now, have the colour.</summary>
    Public Function Pixels(box As PictureBox, colour As Color) As Integer
        Dim count As Integer = 0
        Using image As New Bitmap(box.Width, box.Height)
            box.DrawToBitmap(image, New Rectangle(0, 0, box.Width, box.Height))
            For x = 0 To image.Width - 1
                For y = 0 To image.Height - 1
                    If image.GetPixel(x, y).ToArgb() = colour.ToArgb() Then count += 1
                Next
            Next
        End Using
        Return count
    End Function

End Module
