Imports System.Reflection

''' <summary>
''' Each test drives a shown form in a temporary working folder that holds the shipped starting
''' state, where the form opens and rewrites its CSV files.
''' </summary>
Public Class ProtocolSAACTests
    Implements IDisposable

    ''' <summary>
    ''' Kept so Dispose can restore the working directory that every later test expects.
    ''' </summary>
    Private ReadOnly home As String = Environment.CurrentDirectory
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    ''' <summary>
    ''' The form is built here but shown only after the constructor has switched the working
    ''' directory.
    ''' </summary>
    Private ReadOnly form As New ProtocolSAAC

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        ' The shipped state files in the output folder are copied, so the run rewrites copies and
        ' never the originals.
        For Each name In {"SANcellModel.CSV", "ACcellModel.CSV"}
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), IO.Path.Combine(folder, name))
        Next
        ' The form and the assertions name the CSV files relatively, so this has to happen before
        ' Show.
        Environment.CurrentDirectory = folder
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form is disposed before its folder is deleted and the directory is restored.
        form.Dispose()
        Environment.CurrentDirectory = home
        IO.Directory.Delete(folder, True)
    End Sub

    Private Sub Run(stopWhen As Func(Of Boolean))
        ' With the shipped files present, a run must open no message box.
        Assert.Equal(0, FormDriver.Run(form.cbStart, form.Button1, stopWhen))
    End Sub

    <Fact>
    Public Sub StartRunsOneSweepFromTheShippedState()
        ' Never stopping lets the sweep run to its end.
        Run(Function() False)

        Assert.True(form.cbStart.Visible)
        ' The sweep stops between 800 and 800.1.
        Assert.InRange(form.sweepTime, 800.0, 800.1)
        AssertShowsFiniteNumbers(form.txtSAV, form.txtACV, form.txtNai, form.txtKi, form.txtsumQ)
        For i = 1 To 80
            Assert.True(form.SA(i).detected AndAlso form.AC(i).detected, "cell " & i & " fired")
            Assert.False(Double.IsNaN(form.SA(i).Vm) OrElse Double.IsNaN(form.AC(i).Vm), "cell " & i & " Vm")
        Next
    End Sub

    <Fact>
    Public Sub ProtocolSettingsReachTheRunAndDisconnectStopsTheJunction()
        form.txtGgapSA.Text = "45"
        form.txtGgapA.Text = "300"
        form.txtMaxRepeat.Text = "2"
        form.chkDisconnect.Checked = True
        Dim last As Double = 0
        Dim secondSweep As Boolean = False

        Run(Function()
                ' A sweep time that drops below the previous tick's value means the time has
                ' started over for a second sweep.
                secondSweep = secondSweep OrElse form.sweepTime < last
                last = form.sweepTime
                Return secondSweep
            End Function)

        Assert.True(secondSweep, "Repeat 2 starts a second sweep")
        For i = 1 To 79
            Assert.Equal(45.0, form.SA(i).Ggap)
        Next
        ' The last SA cell gets no gap conductance and carries no charge once Disconnect is
        ' checked.
        Assert.Equal(0.0, form.SA(80).Ggap)
        Assert.Equal(0.0, form.SA(80).sumQ)
        ' With no current from the SA chain, the identical atrial cells fire as one.
        For i = 1 To 80
            Assert.Equal(300.0, form.AC(i).Ggap)
            Assert.Equal(form.AC(80).time_over20, form.AC(i).time_over20)
        Next
    End Sub

    <Fact>
    Public Sub WriteCsvFileSavesTheStateThatTheNextStartLoads()
        ' The shipped text is captured before the run overwrites the file, so it can be compared
        ' with the backup.
        Dim shipped = IO.File.ReadAllText("SANcellModel.CSV")
        form.RBWrite.Checked = True
        Run(Function() form.sweepTime > 3)

        ' Writing moves the previous file to the backup unchanged.
        Assert.Equal(shipped, IO.File.ReadAllText("SANcellModel.CSV.bk"))
        Assert.True(IO.File.Exists("ACcellModel.CSV.bk"))
        Dim savedNai = form.SA(80).Nai
        Dim savedKi = form.AC(40).Ki

        form.RadioButton2.Checked = True
        Dim loadedAt As Double = -1
        Dim loadedNai, loadedKi As Double
        Run(Function()
                loadedAt = form.sweepTime
                loadedNai = form.SA(80).Nai
                loadedKi = form.AC(40).Ki
                ' Returning True on the first tick captures the values just after loading, while
                ' the sweep time is still zero.
                Return True
            End Function)

        Assert.Equal(0.0, loadedAt)
        ' The file holds values in "E" format, which keeps six digits after the point, so the
        ' saved value is rounded the same way before comparing.
        Assert.Equal(CDbl(Format(savedNai, "E")), loadedNai)
        Assert.Equal(CDbl(Format(savedKi, "E")), loadedKi)
    End Sub

    <Fact>
    Public Sub ResetEndsTheRunEarly()
        form.txtMaxRepeat.Text = "2"
        Run(Function() form.sweepTime > 5)

        Assert.True(form.cbStart.Visible)
        ' A sweep past 800 together with an atrial cell that never fired shows that Reset ended
        ' the run and not the sweep's own end.
        Assert.True(form.sweepTime > 800, "Reset pushed the sweep past its end")
        Assert.False(form.AC(1).detected, "the run went on until the atrial chain fired")
    End Sub

    <Fact>
    Public Sub EraseClearsThePlotsAndRedrawsTheAxes()
        ' Before the first Start there is nothing to erase.
        form.cbErase.PerformClick()
        Run(Function() form.sweepTime > 5)
        AssertEraseClearsThePlot(form.cbErase, form.PBpotential)
    End Sub

    <Fact>
    Public Sub VelocityComesFromTheInterpolatedMinus20mVCrossings()
        For i = 1 To 80
            ' -23 to -17 mV crosses -20 half a step (0.015 ms) before time_over20; -21 to -17 mV a
            ' quarter step.
            form.SA(i) = New SACellmodel With {.time_over20 = 10 + 0.4 * i, .previousVm = -23, .latestVm = -17}
            form.AC(i) = New ACellmodel With {.time_over20 = 42 + 1.2 * i, .previousVm = -21, .latestVm = -17}
        Next
        ' 160 covers the 80 SA cells followed by the 80 atrial cells.
        form.Nsaac = 160

        ' Reflection is needed because calVelocity is private.
        GetType(ProtocolSAAC).GetMethod("calVelocity", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, Nothing)

        ' 10 + 0.4 gives 10.4, and the crossing is 0.015 earlier.
        Assert.Equal(10.4 - 0.015, form.SA(1).time_20, 9)
        ' Entry 81 is atrial cell 1: 42 + 1.2 = 43.2, and its crossing is 0.0225 earlier.
        Assert.Equal(43.2 - 0.0225, form.cellTime(81), 9)
        Assert.Equal(0.1 * 40 / 0.4, form.velocity(2), 9)
        ' SA cell 80 crosses at 41.985 and atrial cell 1 at 43.1775, so the gap is 1.1925, which
        ' is 1.2 - 0.0075.
        Assert.Equal(0.1 * 120 / (1.2 - 0.0075), form.velocity(81), 9)
        ' Both atrial neighbours shift by the same 0.0225, so their gap stays 1.2.
        Assert.Equal(0.1 * 120 / 1.2, form.velocity(160), 9)
    End Sub

End Class
