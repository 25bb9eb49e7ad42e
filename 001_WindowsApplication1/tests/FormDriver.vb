''' <summary>
''' Clicks a form's Start as a user would. While the run lasts, a timer answers every message box
''' that opens (the count is returned) and clicks Reset once stopWhen returns True.
''' </summary>
Public Module FormDriver

    Public Function Run(start As Button, reset As Button, stopWhen As Func(Of Boolean)) As Integer
        Dim answered As Integer = 0
        Dim stopped As Boolean = False
        Dim ticker As New Timer With {.Interval = 1}
        AddHandler ticker.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                    If box.Visible AndAlso box IsNot start.FindForm() Then
                        box.Close()
                        answered += 1
                    End If
                Next
                If Not stopped AndAlso stopWhen() Then
                    stopped = True
                    reset.PerformClick()
                End If
            End Sub
        ticker.Start()
        start.PerformClick()
        ticker.Dispose()
        Return answered
    End Function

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
