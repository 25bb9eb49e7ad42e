Imports System.Reflection

''' <summary>
''' Each test drives a shown form. The form keeps its state files in Application.StartupPath (the
''' runner's folder), so each test starts without them and removes what the run wrote.
''' </summary>
Public Class APpropagationSAACTests
    Implements IDisposable

    ''' <summary>
    ''' These SA fields are compared after a write-and-read round trip; the list is not the same as
    ''' the atrial list.
    ''' </summary>
    Private Shared ReadOnly savedSA As String() = {"Vm", "us_Na", "C_Na", "O_Na", "I_Na", "us_CaL", "O_CaL", "vC_CaL", "I_CaL", "U_CaL", "UCa_CaL", "cC_CaL", "d_CaT", "f_CaT", "d_st", "f_st", "us_st", "C1_ha", "C2_ha", "O1_ha", "O2_ha", "O_K1", "y1_Kr", "y2_Kr", "y3_Kr", "y1_Ks", "y2_Ks", "y1_Kto", "y2_Kto", "O_ACh", "PXi_NaCa", "PXi_NaK", "PXi_CaP", "C_RyR", "O_RyR", "TCa", "TCaCB", "TCB", "h_CB", "half_SL", "Ke", "Nae", "Cae", "ATP", "Ki", "Nai", "totCa_cyt", "totCa_SRrel", "Caf_SRrel", "Ca_SRup"}
    Private Shared ReadOnly savedAC As String() = {"Vm", "us_Na", "C_Na", "O_Na", "I_Na", "us_CaL", "O_CaL", "vC_CaL", "I_CaL", "U_CaL", "UCa_CaL", "cC_CaL", "d_CaT", "f_CaT", "O_K1", "y1_Kr", "y2_Kr", "y3_Kr", "y1_Ks", "y2_Ks", "y1_Kto", "y2_Kto", "PXi_NaCa", "PXi_NaK", "PXi_CaP", "C_RyR", "O_RyR", "TRPNf", "TCa", "TCaCB", "TCB", "h_CB", "half_SL", "Ke", "Nae", "Cae", "ATP", "Ki", "Nai", "totCa_cyt", "totCa_SRrel", "Ca_SRup"}
    ''' <summary>
    ''' These files live beside the runner and not in the working folder, so they have to be deleted
    ''' by name.
    ''' </summary>
    Private ReadOnly files As String() = {IO.Path.Combine(Application.StartupPath, "SAnode.CSV"), IO.Path.Combine(Application.StartupPath, "ACnode.CSV")}
    Private ReadOnly home As String = Environment.CurrentDirectory
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly form As New APpropagationSAAC

    Public Sub New()
        ' File.Delete does not throw when a file is missing, so this works whether or not an
        ' earlier run left the files.
        Array.ForEach(files, AddressOf IO.File.Delete)
        IO.Directory.CreateDirectory(folder)
        ' The working folder goes to a temporary folder so that anything the form writes by
        ' relative name lands there.
        Environment.CurrentDirectory = folder
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        ' The run's state files are removed so the next test starts without them.
        Array.ForEach(files, AddressOf IO.File.Delete)
        Environment.CurrentDirectory = home
        IO.Directory.Delete(folder, True)
    End Sub

    Private Function Run(stopWhen As Func(Of Boolean)) As Integer
        Return FormDriver.Run(form.cbStart, form.Button1, stopWhen)
    End Function

    ''' <summary>The named fields of every cell, read in the order the cells stand.</summary>
    Private Shared Function Fields(cells As Object(), names As String()) As Double(,)
        ' Row zero stays zero because the loop starts at cell 1, matching arrays whose cells stand
        ' from index 1.
        Dim values(cells.Length - 1, names.Length - 1) As Double
        For n = 1 To cells.Length - 1
            For k = 0 To names.Length - 1
                ' Reflection reads public fields by name and converts each to Double.
                values(n, k) = CDbl(cells(n).GetType().GetField(names(k)).GetValue(cells(n)))
            Next
        Next
        Return values
    End Function

    <Fact>
    Public Sub StartWithoutStateFilesRunsFromTheBuiltInState()
        ' Without state files, the run answers two message boxes.
        Assert.Equal(2, Run(Function() False))

        Assert.True(form.cbStart.Visible)
        AssertShowsFiniteNumbers(form.txtSAV, form.txtACV, form.txtNai, form.txtKi, form.txtsumQ)
        For i = 1 To 40
            Assert.True(form.SA(i).detected AndAlso form.AC(i).detected, "cell " & i & " fired")
        Next
    End Sub

    <Fact>
    Public Sub StimulusGoesIntoSACell1AndAtrialCells38To40()
        ' The stimulus window covers the whole stretch before the run is stopped.
        form.txtOnset.Text = "0"
        form.txtOffset.Text = "1000"
        form.txtAmp1.Text = "5"
        form.txtAmp2.Text = "-7"
        Run(Function() form.sweepTime > 1)

        ' Only SA cell 1 gets the first amplitude; cell 2 gets none.
        Assert.Equal(5.0, form.SA(1).Ipip)
        Assert.Equal(0.0, form.SA(2).Ipip)
        ' Atrial cell 37 stays unstimulated, just below the 38-to-40 block.
        Assert.Equal(0.0, form.AC(37).Ipip)
        For n = 38 To 40
            Assert.Equal(-7.0, form.AC(n).Ipip)
        Next
    End Sub

    <Fact>
    Public Sub InjectionWindowIncludesBothEnds()
        Dim current As Double
        ' 49.98 and 55.02 fall just outside the window, while 50 and 55 lie on its ends.
        For Each time In {49.98, 50, 55, 55.02}
            ' The result comes back through current, which the assertion reads.
            form.calculateIinject(time, 50, 55, 5, current)
            Assert.Equal(If(time >= 50 AndAlso time <= 55, 5.0, 0.0), current)
        Next
    End Sub

    <Fact>
    Public Sub WriteCsvFileIsReadBackFieldByField()
        form.RBWrite.Checked = True
        Run(Function() form.sweepTime > 1)
        ' The values are taken right after the run stops, before the next Start reloads anything.
        Dim written = Fields(form.SA, savedSA)
        Dim writtenAC = Fields(form.AC, savedAC)

        form.RadioButton2.Checked = True
        Dim loadedAt As Double = -1
        Dim loaded As Double(,) = Nothing, loadedAC As Double(,) = Nothing
        ' Once the state files exist, loading opens no message box.
        Assert.Equal(0, Run(Function()
                                loadedAt = form.sweepTime
                                loaded = Fields(form.SA, savedSA)
                                loadedAC = Fields(form.AC, savedAC)
                                Return True
                            End Function))

        Assert.Equal(0.0, loadedAt)
        For n = 1 To 40
            For k = 0 To savedSA.Length - 1
                ' "{0:E}" keeps six digits after the point, matching the precision the file
                ' stores.
                Assert.True(CDbl(String.Format("{0:E}", written(n, k))) = loaded(n, k), "SA(" & n & ")." & savedSA(k))
            Next
            For k = 0 To savedAC.Length - 1
                Assert.True(CDbl(String.Format("{0:E}", writtenAC(n, k))) = loadedAC(n, k), "AC(" & n & ")." & savedAC(k))
            Next
        Next
    End Sub

    <Fact>
    Public Sub AMalformedStateFileGivesEveryCellTheBuiltInState()
        ' The first row holds "cell" and fifty 1s, and the second row holds a non-numeric value.
        IO.File.WriteAllLines(files(0), {"cell" & String.Concat(Enumerable.Repeat(",1", 50)), "cell,abc"})
        ' The malformed file leads to two answered message boxes; the run stops as soon as time
        ' passes zero.
        Assert.Equal(2, Run(Function() form.sweepTime > 0))

        ' Ke is not changed by the run: cell 1 read 1 from the file, and the fallback overwrote it.
        For n = 1 To 40
            Assert.Equal(5.4, form.SA(n).Ke)
        Next
    End Sub

    <Fact>
    Public Sub ResetEndsTheRunEarlyAndEraseClearsThePlots()
        ' Before the first Start there is nothing to erase.
        form.cbErase.PerformClick()
        Run(Function() form.sweepTime > 5)
        Assert.True(form.cbStart.Visible)
        ' A sweep past 800 with an atrial cell that never fired shows that Reset ended the run
        ' early.
        Assert.True(form.sweepTime > 800, "Reset pushed the sweep past its end")
        Assert.False(form.AC(1).detected, "the run went on until the atrial chain fired")
        ' The plot check runs after a partial run, which has already drawn atrial points.
        AssertEraseClearsThePlot(form.cbErase, form.PBpotential)
    End Sub

    <Fact>
    Public Sub VelocityComesFromTheInterpolatedMinus20mVCrossings()
        For i = 1 To 40
            ' -30 to -10 mV crosses -20 half a step (0.01 ms) before time_over20; -25 to -5 mV a
            ' quarter step.
            form.SA(i) = New SACellmodel With {.time_over20 = 10 + 0.5 * i, .previousVm = -30, .latestVm = -10}
            form.AC(i) = New ACellmodel With {.time_over20 = 30 + 1.5 * i, .previousVm = -25, .latestVm = -5}
        Next
        ' 80 covers the 40 SA cells followed by the 40 atrial cells.
        form.Nsaac = 80

        ' Reflection is needed because calVelocity is private.
        GetType(APpropagationSAAC).GetMethod("calVelocity", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, Nothing)

        ' 10 + 0.5 gives 10.5, and the crossing is 0.01 earlier.
        Assert.Equal(10.5 - 0.01, form.SA(1).time_20, 9)
        ' Entry 41 is atrial cell 1: 30 + 1.5 = 31.5, and its crossing is 0.015 earlier.
        Assert.Equal(31.5 - 0.015, form.cellTime(41), 9)
        ' Both SA neighbours shift by 0.01, so their gap stays 0.5.
        Assert.Equal(0.1 * 40 / 0.5, form.velocity(2), 9)
        ' SA cell 40 crosses at 29.99 and atrial cell 1 at 31.485, so the gap is 1.495, which is
        ' 1.5 - 0.005.
        Assert.Equal(0.1 * 120 / (1.5 - 0.005), form.velocity(41), 9)
        ' Both atrial neighbours shift by the same 0.015, so their gap stays 1.5.
        Assert.Equal(0.1 * 120 / 1.5, form.velocity(80), 9)
    End Sub

End Class
