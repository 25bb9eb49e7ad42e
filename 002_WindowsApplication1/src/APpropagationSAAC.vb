' Simulates a one-dimensional strand of sinoatrial (SA) cells joined end to end to a strand of
' atrial (AC) cells through gap junctions, and plots the result. Start builds the graphs, creates
' the cell objects, loads their initial state from CSV files beside the executable (falling back
' to built-in resting values) and applies the form settings, in that order. Each loop step
' computes all coupling currents from the previous potentials, then advances every cell by one
' forward Euler step and records its first crossing above -20 mV. When the sweep ends or Stop is
' pressed, conduction velocities are derived from those crossing times, and the final state can be
' written back to the CSV files.
Imports System.IO
Public Class APpropagationSAAC

    Public RedPen As New Pen(Color.Red, 1)
    Public LimePen As New Pen(Color.Lime, 1)
    Public BluePen As New Pen(Color.Blue, 1)
    Public GreenPen As New Pen(Color.Green, 1)
    Public BlackPen As New Pen(Color.Black, 1)
    Public GreenYellowPen As New Pen(Color.GreenYellow, 1)
    Public LightCoralPen As New Pen(Color.LightCoral, 1)
    Public ChocolatePen As New Pen(Color.Chocolate, 1)
    Public MagentaPen As New Pen(Color.Magenta, 1)
    Public OlivePen As New Pen(Color.Olive, 1)
    Public VioletPen As New Pen(Color.Violet, 1)
    Public GrayPen As New Pen(Color.Gray, 1)
    Public DarkCyanPen As New Pen(Color.DarkCyan, 1)
    Public DarkMagentaPen As New Pen(Color.DarkMagenta, 1)
    Public OrangePen As New Pen(Color.Orange, 1)
    Public BlackPen2 As New Pen(Color.Black, 2)
    Public BlackPen4 As New Pen(Color.Black, 4)
    Public RedPen4 As New Pen(Color.Red, 4)
    Public cyanPen As New Pen(Color.Cyan, 1)
    Public yellowPen As New Pen(Color.Yellow, 1)
    Public ChocolatePen4 As New Pen(Color.Chocolate, 4)


    Public RedBrush As New SolidBrush(Color.Red)
    Public BlueBrush As New SolidBrush(Color.Blue)
    Public BlackBrush As New SolidBrush(Color.Black)
    Public GreenBrush As New SolidBrush(Color.Green)

    ''' <summary>
    ''' Maps a cell's Vm to a colour for the cell strip drawn in DrawCell.
    ''' </summary>
    Public gradient As New Graph2014.GradientPen(3)

    Dim graphCurrent As Graph2014
    Dim graphVm As Graph2014
    Dim graphArray As Graph2014
    Dim graphConc As Graph2014
    Dim graphImSA1 As Graph2014
    Dim graphImACNc As Graph2014
    Dim graphVelocity As Graph2014

    '描画する領域の設定(Axesを定義)
    'グラフ1
    Dim MinX1 As Double = 0
    ''' <summary>
    ''' The x range 0–800 is the simulated time span: the run loop stops once sweepTime reaches
    ''' MaxX1.
    ''' </summary>
    Dim MaxX1 As Double = 800
    Dim IntervalX1 As Double = 100
    Dim MinY1 As Double = -40

    Dim MaxY1 As Double = +40
    Dim IntervalY1 As Double = 10

    Dim MinY2 As Double = -90
    Dim MaxY2 As Double = +50
    Dim IntervalY2 As Double = 10

    'グラフ3
    Dim MinX3 As Double = 0
    ''' <summary>
    ''' The cell-strip graph uses one x unit per cell, so 0–80 holds 40 SA cells followed by 40
    ''' atrial cells.
    ''' </summary>
    Dim MaxX3 As Double = 80


    Dim IntervalX3 As Double = 1
    Dim MinY3 As Double = 0
    Dim MaxY3 As Double = 2
    Dim IntervalY3 As Double = 1

    Dim MinY4 As Double = 0
    Dim MaxY4 As Double = +15
    Dim IntervalY4 As Double = 1
    Dim MinX4 As Double = 0

    Dim MaxX4 As Double = 80
    Dim IntervalX4 As Double = 5

    Dim MinX5 As Double = MinX1
    Dim MaxX5 As Double = MaxX1

    ''' <summary>
    ''' The two Im graphs share graph 1's time axis but use a coarser tick spacing of 200.
    ''' </summary>
    Dim IntervalX5 As Double = IntervalX1 * 2
    Dim MinY5 As Double = -250
    Dim MaxY5 As Double = +100
    Dim intervalY5 As Double = 50

    Dim MinY6 As Double = -200
    Dim MaxY6 As Double = +150
    Dim intervalY6 As Double = 50
    Dim MinX7 As Double = 0
    ''' <summary>
    ''' The velocity graph's x axis is the cell index and its y axis is in cm/s.
    ''' </summary>
    Dim MaxX7 As Double = 80
    Dim IntervalX7 As Double = 5
    Dim MinY7 As Double = 0
    Dim MaxY7 As Double = 100
    Dim intervalY7 As Double = 10


    '計算ステップ
    Dim dt As Double = 0.02
    Dim MaxSweeps = 100000
    Public sweepTime As Double
    Dim TtoPlot As Double
    ''' <summary>
    ''' TtoPlot grows by dt on steps that do not plot and is reset after plotting, so points are
    ''' drawn roughly every 0.1/dt + 1 = 6 steps instead of every step.
    ''' </summary>
    Dim maxTP As Double = 0.1
    Dim ontime As Double
    Dim offtime As Double
    Dim Amplitude1 As Double
    Dim Amplitude2 As Double
    Dim FileName_SA As String = "SAnode.CSV"
    Dim FileName_AC As String = "ACnode.CSV"
    Dim Nvar As Integer = 119  'SA40, AC40
    Dim y(Nvar) As Double
    Dim ChartTime As Double = 0


    Public Nc_SA As Integer = 40
    Public SA(Nc_SA) As SACellmodel

    Public Nc_AC As Integer = 40
    Public AC(Nc_AC) As ACellmodel

    ''' <summary>
    ''' Indexed 1..Nsaac in calVelocity, with SA cells first and atrial cells after them, so there
    ''' is room for up to 200 cells in total.
    ''' </summary>
    Public cellTime(200) As Double
    Public Nsaac As Long
    Public velocity(200) As Double
    Dim cellLength As Double
    ''' <summary>
    ''' Per-cell lengths used by calVelocity: 40 for each SA cell and 120 for each atrial cell.
    ''' </summary>
    Public SAlength As Double = 40
    Public AClength As Double = 120
    ''' <summary>
    ''' Running total of the charge carried from the last SA cell into the first atrial cell, reset
    ''' at each Start.
    ''' </summary>
    Dim sumQ As Double
    ''' <summary>
    ''' Cm and Ggap are reapplied from these values by ReadForm at every Start, after the CSV load.
    ''' </summary>
    Dim originalCm_SA As Double = 32
    Dim originalGgap_SA As Double = 90
    Dim originalCm_AC As Double = 48
    Dim originalGgap_AC As Double = 60 * 10

    Private Sub cbStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbStart.Click
        ' Hiding Start stops a second run from being launched while DoEvents below keeps the form
        ' responsive.
        cbStart.Visible = False
        ChartTime = 0
        ' ChartTime was just set to 0, so every Start rebuilds the graphs, recreates the cells and
        ' reloads their initial state. The cells must exist before the CSV readers fill them.
        If ChartTime = 0 Then
            Call defineGraph()
            Call instanceCell()
            Call ReadCSV_SA()
            Call ReadCSV_AC()
        End If


        ' Runs after the CSV load so that the form values and the original Cm/Ggap override the
        ' loaded cells.
        Call ReadForm() '変更あり
        Nsaac = Nc_SA + Nc_AC
        Dim n As Integer
        Dim i As Integer
        Call DrawAxes()
        ' Clears the per-cell threshold detection so that calVelocity measures crossings from this
        ' run only.
        For n = 1 To Nc_SA
            SA(n).detected = False
            SA(n).time_over20 = 0
        Next
        For i = 1 To Nc_AC
            AC(i).detected = False
            AC(i).time_over20 = 0
        Next

        sumQ = 0 '変更
        sweepTime = 0
        Do While (sweepTime < MaxX1)
            ' Processes pending UI events, which lets Stop (Button1) end the loop and lets the
            ' plots repaint during the run.
            My.Application.DoEvents()

            ' The SA stimulus goes into SA cell 1. The second amplitude is applied to the last
            ' three atrial cells, 38–40, at the far end of the strand. Both use the same on/off
            ' window.
            Call calculateIinject(sweepTime, ontime, offtime, Amplitude1, SA(1).Ipip)
            Call calculateIinject(sweepTime, ontime, offtime, Amplitude2, AC(40).Ipip)
            Call calculateIinject(sweepTime, ontime, offtime, Amplitude2, AC(39).Ipip)
            Call calculateIinject(sweepTime, ontime, offtime, Amplitude2, AC(38).Ipip)

            Call Calculate()
            ' Plotting happens only once TtoPlot has accumulated maxTP, which keeps drawing cost
            ' down.
            If TtoPlot >= maxTP Then
                Call plotResults()
                Call DrawCell()
                TtoPlot = 0
            Else : TtoPlot += dt
            End If
            ' sweepTime advances after Calculate, so the crossing times recorded inside Calculate
            ' carry the time at the start of the step.
            sweepTime += dt
            ChartTime = ChartTime + dt
        Loop
        ' Velocities are computed even when Stop ended the sweep early.
        Call calVelocity()
        For i = 2 To Nsaac
            ' velocity(i) is the speed between cells i-1 and i, so it is plotted at x = i-1. For
            ' example, velocity(41) is plotted at x = 40, the SA/atrial boundary.
            graphVelocity.PlotFillPoint(i - 1, velocity(i), RedBrush, 6)
        Next
        ' velocity(20) is measured near the middle of the SA strand, and velocity(60) near the
        ' middle of the atrial strand (atrial cell 20).
        txtSAV.Text = Format(velocity(20), "##.## cm/s")
        txtACV.Text = Format(velocity(60), "##.## cm/s")


        ' Overwrites both state files with the final cell states, so the next Start resumes from
        ' them.
        If RBWrite.Checked = True Then Call WriteCSV_SA()
        If RBWrite.Checked = True Then Call WriteCSV_AC()

        txtNai.Text = Format(SA(Nc_SA).Nai, "##.###")
        txtKi.Text = Format(SA(Nc_SA).Ki, "###.###")
        txtsumQ.Text = Format(sumQ, "####.#")

        cbStart.Visible = True

    End Sub

    Private Sub calVelocity()
        Dim i As Integer
        Dim n As Long
        For i = 1 To Nc_SA
            ' Linearly interpolates the -20 mV crossing between the last sub-threshold Vm and the
            ' first supra-threshold Vm. Example: with previousVm -30, latestVm -10 and dt 0.02,
            ' the fraction is 0.5, so time_20 = time_over20 - 0.02 + 0.01.
            SA(i).time_20 = SA(i).time_over20 - dt + dt * (-20 - SA(i).previousVm) / (SA(i).latestVm - SA(i).previousVm)
            cellTime(i) = SA(i).time_20
        Next
        For i = 1 To Nc_AC
            AC(i).time_20 = AC(i).time_over20 - dt + dt * (-20 - AC(i).previousVm) / (AC(i).latestVm - AC(i).previousVm)
            cellTime(Nc_SA + i) = AC(i).time_20
        Next

        ' Starts at the SA length. From n = Nc_SA + 1 on, each pair uses the atrial length,
        ' including the SA40–AC1 pair.
        cellLength = SAlength
        For n = 2 To Nsaac
            If n > Nc_SA Then cellLength = AClength
            ' The 0.1 factor gives cm/s for lengths in µm and times in ms. Example: 40 µm crossed
            ' in 0.4 ms gives 0.1 * 40 / 0.4 = 10 cm/s.
            velocity(n) = 0.1 * cellLength / (cellTime(n) - cellTime(n - 1))
        Next
    End Sub
    Private Sub WriteCSV_SA()
        Dim FilePath As String = Application.StartupPath
        Dim fullpath As String = System.IO.Path.Combine(FilePath, FileName_SA)
        ' False overwrites any existing file instead of appending to it.
        Dim writer As New StreamWriter(fullpath, False)
        Dim n As Integer
        For n = 1 To Nc_SA
            ' Column 0 holds the cell object itself and is skipped when reading. Columns 1–50 must
            ' stay in the same order that ReadCSV_SA assigns them.
            writer.Write("{0:E},{1:E},{2:E},{3:E},{4:E},{5:E},{6:E},{7:E},{8:E},{9:E},{10:E},{11:E},{12:E},{13:E},{14:E},{15:E},{16:E},{17:E},{18:E},{19:E},{20:E},{21:E},{22:E},{23:E},{24:E},{25:E},{26:E},{27:E},{28:E},{29:E},{30:E},{31:E},{32:E},{33:E},{34:E},{35:E},{36:E},{37:E},{38:E},{39:E},{40:E},{41:E},{42:E},{43:E},{44:E},{45:E},{46:E},{47:E},{48:E},{49:E},{50:E},", SA(n), SA(n).Vm, SA(n).us_Na, SA(n).C_Na, SA(n).O_Na, SA(n).I_Na, SA(n).us_CaL, SA(n).O_CaL, SA(n).vC_CaL, SA(n).I_CaL, SA(n).U_CaL, SA(n).UCa_CaL, SA(n).cC_CaL, SA(n).d_CaT, SA(n).f_CaT, SA(n).d_st, SA(n).f_st, SA(n).us_st, SA(n).C1_ha, SA(n).C2_ha, SA(n).O1_ha, SA(n).O2_ha, SA(n).O_K1, SA(n).y1_Kr, SA(n).y2_Kr, SA(n).y3_Kr, SA(n).y1_Ks, SA(n).y2_Ks, SA(n).y1_Kto, SA(n).y2_Kto, SA(n).O_ACh, SA(n).PXi_NaCa, SA(n).PXi_NaK, SA(n).PXi_CaP, SA(n).C_RyR, SA(n).O_RyR, SA(n).TCa, SA(n).TCaCB, SA(n).TCB, SA(n).h_CB, SA(n).half_SL, SA(n).Ke, SA(n).Nae, SA(n).Cae, SA(n).ATP, SA(n).Ki, SA(n).Nai, SA(n).totCa_cyt, SA(n).totCa_SRrel, SA(n).Caf_SRrel, SA(n).Ca_SRup)
            writer.Write(vbCrLf)
        Next
        writer.Close()
    End Sub
    Private Sub WriteCSV_AC()
        Dim FilePath As String = Application.StartupPath
        Dim fullpath As String = System.IO.Path.Combine(FilePath, FileName_AC)
        Dim writer As New StreamWriter(fullpath, False)
        Dim n As Integer
        For n = 1 To Nc_AC
            ' Atrial rows have 42 state columns after column 0, in the order ReadCSV_AC reads
            ' them. This differs from the SA layout: there are no d_st/f_st/us_st, ha or ACh
            ' fields, and TRPNf is added.
            writer.Write("{0:E},{1:E},{2:E},{3:E},{4:E},{5:E},{6:E},{7:E},{8:E},{9:E},{10:E},{11:E},{12:E},{13:E},{14:E},{15:E},{16:E},{17:E},{18:E},{19:E},{20:E},{21:E},{22:E},{23:E},{24:E},{25:E},{26:E},{27:E},{28:E},{29:E},{30:E},{31:E},{32:E},{33:E},{34:E},{35:E},{36:E},{37:E},{38:E},{39:E},{40:E},{41:E},{42:E},", AC(n), AC(n).Vm, AC(n).us_Na, AC(n).C_Na, AC(n).O_Na, AC(n).I_Na, AC(n).us_CaL, AC(n).O_CaL, AC(n).vC_CaL, AC(n).I_CaL, AC(n).U_CaL, AC(n).UCa_CaL, AC(n).cC_CaL, AC(n).d_CaT, AC(n).f_CaT, AC(n).O_K1, AC(n).y1_Kr, AC(n).y2_Kr, AC(n).y3_Kr, AC(n).y1_Ks, AC(n).y2_Ks, AC(n).y1_Kto, AC(n).y2_Kto, AC(n).PXi_NaCa, AC(n).PXi_NaK, AC(n).PXi_CaP, AC(n).C_RyR, AC(n).O_RyR, AC(n).TRPNf, AC(n).TCa, AC(n).TCaCB, AC(n).TCB, AC(n).h_CB, AC(n).half_SL, AC(n).Ke, AC(n).Nae, AC(n).Cae, AC(n).ATP, AC(n).Ki, AC(n).Nai, AC(n).totCa_cyt, AC(n).totCa_SRrel, AC(n).Ca_SRup)
            writer.Write(vbCrLf)
        Next
        writer.Close()
    End Sub
    Private Sub ReadCSV_SA()
        Dim FilePath As String = Application.StartupPath
        Dim fullpath As String = System.IO.Path.Combine(FilePath, FileName_SA)
        Dim reader As StreamReader = Nothing
        Try

            Dim n As Integer
            reader = New StreamReader(fullpath)
            For n = 1 To Nc_SA
                ' Split replaces the preallocated array with the line's fields.
                Dim stCsv(50) As String
                ' Each field is converted to Double on assignment below, and a text that cannot be
                ' converted raises an InvalidCastException.
                stCsv = Split(reader.ReadLine, ",")
                SA(n).Vm = stCsv(1)
                SA(n).us_Na = stCsv(2)
                SA(n).C_Na = stCsv(3)
                SA(n).O_Na = stCsv(4)
                SA(n).I_Na = stCsv(5)
                SA(n).us_CaL = stCsv(6)
                SA(n).O_CaL = stCsv(7)
                SA(n).vC_CaL = stCsv(8)
                SA(n).I_CaL = stCsv(9)
                SA(n).U_CaL = stCsv(10)
                SA(n).UCa_CaL = stCsv(11)
                SA(n).cC_CaL = stCsv(12)
                SA(n).d_CaT = stCsv(13)
                SA(n).f_CaT = stCsv(14)
                SA(n).d_st = stCsv(15)
                SA(n).f_st = stCsv(16)
                SA(n).us_st = stCsv(17)
                SA(n).C1_ha = stCsv(18)
                SA(n).C2_ha = stCsv(19)
                SA(n).O1_ha = stCsv(20)
                SA(n).O2_ha = stCsv(21)
                SA(n).O_K1 = stCsv(22)
                SA(n).y1_Kr = stCsv(23)
                SA(n).y2_Kr = stCsv(24)
                SA(n).y3_Kr = stCsv(25)
                SA(n).y1_Ks = stCsv(26)
                SA(n).y2_Ks = stCsv(27)
                SA(n).y1_Kto = stCsv(28)
                SA(n).y2_Kto = stCsv(29)
                SA(n).O_ACh = stCsv(30)
                SA(n).PXi_NaCa = stCsv(31)
                SA(n).PXi_NaK = stCsv(32)
                SA(n).PXi_CaP = stCsv(33)
                SA(n).C_RyR = stCsv(34)
                SA(n).O_RyR = stCsv(35)
                SA(n).TCa = stCsv(36)
                SA(n).TCaCB = stCsv(37)
                SA(n).TCB = stCsv(38)
                SA(n).h_CB = stCsv(39)
                SA(n).half_SL = stCsv(40)
                SA(n).Ke = stCsv(41)
                SA(n).Nae = stCsv(42)
                SA(n).Cae = stCsv(43)
                SA(n).ATP = stCsv(44)
                SA(n).Ki = stCsv(45)
                SA(n).Nai = stCsv(46)
                SA(n).totCa_cyt = stCsv(47)
                SA(n).totCa_SRrel = stCsv(48)
                SA(n).Caf_SRrel = stCsv(49)
                SA(n).Ca_SRup = stCsv(50)
            Next
        Catch ex As System.Exception
            ' Any failure, such as a missing file, a bad value or too few lines, falls through to
            ' the defaults below. These defaults overwrite all SA cells, including rows that were
            ' already read successfully.
            If TypeOf ex Is FileNotFoundException Then
                MessageBox.Show("ファイル?が見つかりまUせんでした?。B")
            ElseIf TypeOf ex Is InvalidCastException OrElse _
                    TypeOf ex Is NullReferenceException Then
                MessageBox.Show("ファイルの形式が不正です" & ChrW(&H81) & "。B")
            Else
                MessageBox.Show(ex.Message)
            End If
            Dim n As Integer
            ' The same resting state is given to every SA cell, so the strand starts uniform.
            For n = 1 To Nc_SA
                SA(n).Vm = -59.9712112942936
                SA(n).us_Na = 0.0344642287551903
                SA(n).C_Na = 0.00226121207995763
                SA(n).O_Na = 0.0000395261155015815
                SA(n).I_Na = 0.921986586043834
                SA(n).us_CaL = 0.813870603250832
                SA(n).O_CaL = 0.000605101949876967
                SA(n).vC_CaL = 0.437601116758376
                SA(n).I_CaL = 0.55778166367865
                SA(n).U_CaL = 0.0495890125282116
                SA(n).UCa_CaL = 0.000135271748430735
                SA(n).cC_CaL = 0.127312941219539
                SA(n).d_CaT = 0.00190466924478167
                SA(n).f_CaT = 0.0456352016531766
                SA(n).d_st = 0.13376395831656
                SA(n).f_st = 0.319108656567219
                SA(n).us_st = 0.542986646350026
                SA(n).C1_ha = 0.999448037573957
                SA(n).C2_ha = 0.000508077691621167
                SA(n).O1_ha = 0.000041290576217986
                SA(n).O2_ha = 0.00000247175679383289
                SA(n).O_K1 = 0.397363677276551
                SA(n).y1_Kr = 0.578033804322097
                SA(n).y2_Kr = 0.644740367142839
                SA(n).y3_Kr = 0.859735717402154
                SA(n).y1_Ks = 0.271780917923823
                SA(n).y2_Ks = 0.176272995137349
                SA(n).y1_Kto = 0.00299803019642708
                SA(n).y2_Kto = 0.855189237449591
                SA(n).O_ACh = 0.0198352531955566
                SA(n).PXi_NaCa = 0.955983768483093
                SA(n).PXi_NaK = 0.644975156076689
                SA(n).PXi_CaP = 0.839741889009139
                SA(n).C_RyR = 0.0073583281314326
                SA(n).O_RyR = 0.0035292160881915
                SA(n).TCa = 0.132237169504377
                SA(n).TCaCB = 0.0207680241009334
                SA(n).TCB = 0.00313730913363329
                SA(n).h_CB = 0.00506381981151422
                SA(n).half_SL = 0.962379990000417
                SA(n).Ke = 5.4
                SA(n).Nae = 140.0
                SA(n).Cae = 1.8
                SA(n).ATP = 4.86338546118028
                SA(n).Ki = 142.251803316812
                SA(n).Nai = 4.95140579421772
                SA(n).totCa_cyt = 0.0027556004027566
                SA(n).totCa_SRrel = 6.76638847879939
                SA(n).Caf_SRrel = 1.06203870659193
                SA(n).Ca_SRup = 3.46318127053819
            Next
        Finally
            ' The reader is closed whether the load succeeded or fell back to defaults.
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
    End Sub
    Private Sub ReadCSV_AC()
        Dim FilePath As String = Application.StartupPath
        Dim fullpath As String = System.IO.Path.Combine(FilePath, FileName_AC)
        Dim reader As StreamReader = Nothing
        Try

            Dim n As Integer
            reader = New StreamReader(fullpath)
            ' Reads one line per atrial cell. Column 0 is ignored, matching WriteCSV_AC.
            For n = 1 To Nc_AC
                Dim stCsv(50) As String
                stCsv = Split(reader.ReadLine, ",")
                AC(n).Vm = stCsv(1)
                AC(n).us_Na = stCsv(2)
                AC(n).C_Na = stCsv(3)
                AC(n).O_Na = stCsv(4)
                AC(n).I_Na = stCsv(5)
                AC(n).us_CaL = stCsv(6)
                AC(n).O_CaL = stCsv(7)
                AC(n).vC_CaL = stCsv(8)
                AC(n).I_CaL = stCsv(9)
                AC(n).U_CaL = stCsv(10)
                AC(n).UCa_CaL = stCsv(11)
                AC(n).cC_CaL = stCsv(12)
                AC(n).d_CaT = stCsv(13)
                AC(n).f_CaT = stCsv(14)
                AC(n).O_K1 = stCsv(15)
                AC(n).y1_Kr = stCsv(16)
                AC(n).y2_Kr = stCsv(17)
                AC(n).y3_Kr = stCsv(18)
                AC(n).y1_Ks = stCsv(19)
                AC(n).y2_Ks = stCsv(20)
                AC(n).y1_Kto = stCsv(21)
                AC(n).y2_Kto = stCsv(22)
                AC(n).PXi_NaCa = stCsv(23)
                AC(n).PXi_NaK = stCsv(24)
                AC(n).PXi_CaP = stCsv(25)
                AC(n).C_RyR = stCsv(26)
                AC(n).O_RyR = stCsv(27)
                AC(n).TRPNf = stCsv(28)
                AC(n).TCa = stCsv(29)
                AC(n).TCaCB = stCsv(30)
                AC(n).TCB = stCsv(31)
                AC(n).h_CB = stCsv(32)
                AC(n).half_SL = stCsv(33)
                AC(n).Ke = stCsv(34)
                AC(n).Nae = stCsv(35)
                AC(n).Cae = stCsv(36)
                AC(n).ATP = stCsv(37)
                AC(n).Ki = stCsv(38)
                AC(n).Nai = stCsv(39)
                AC(n).totCa_cyt = stCsv(40)
                AC(n).totCa_SRrel = stCsv(41)
                AC(n).Ca_SRup = stCsv(42)

            Next

        Catch ex As System.Exception
            ' As in ReadCSV_SA, any exception replaces every atrial cell's state with the defaults
            ' below.
            If TypeOf ex Is FileNotFoundException Then
                MessageBox.Show("ファイルが見つかりませんでした。")
            ElseIf TypeOf ex Is InvalidCastException OrElse _
                    TypeOf ex Is NullReferenceException Then
                MessageBox.Show("ファイルの形式が不正です。")
            Else
                MessageBox.Show(ex.Message)
            End If

            Dim n As Integer
            ' Uniform atrial resting state used when the file cannot be loaded.
            For n = 1 To Nc_AC

                AC(n).Vm = -82.8
                AC(n).us_Na = 0.5667451
                AC(n).C_Na = 0.69559625
                AC(n).O_Na = 0.000071269
                AC(n).I_Na = 0.0878997
                AC(n).us_CaL = 0.999873411
                AC(n).O_CaL = 0.00000777
                AC(n).vC_CaL = 0.9890205
                AC(n).I_CaL = 0.0001553964
                AC(n).U_CaL = 0.037235517
                AC(n).UCa_CaL = 0.0005704985
                AC(n).cC_CaL = 0.372368287
                AC(n).d_CaT = 0.0000159744
                AC(n).f_CaT = 0.86422383
                AC(n).O_K1 = 0.61422141
                AC(n).y1_Kr = 0.0019106
                AC(n).y2_Kr = 0.2113425
                AC(n).y3_Kr = 0.96846802
                AC(n).y1_Ks = 0.108276985
                AC(n).y2_Ks = 0.02769158
                AC(n).y1_Kto = 0.00078473
                AC(n).y2_Kto = 0.999999147
                AC(n).PXi_NaCa = 0.992149405
                AC(n).PXi_NaK = 0.6055062
                AC(n).PXi_CaP = 0.4185431
                AC(n).C_RyR = 0.228638476
                AC(n).O_RyR = 0.00022071
                AC(n).TRPNf = 0.0064
                AC(n).TCa = 0.01833810672
                AC(n).TCaCB = 0.001437596
                AC(n).TCB = 0.00032507
                AC(n).h_CB = 0.004995192
                AC(n).half_SL = 0.96442
                AC(n).Ke = 5.4
                AC(n).Nae = 140.0
                AC(n).Cae = 1.8
                AC(n).ATP = 5.002
                AC(n).Ki = 142.19
                AC(n).Nai = 5.26
                AC(n).totCa_cyt = 0.000278
                AC(n).totCa_SRrel = 9.1325
                AC(n).Ca_SRup = 2.178
            Next
        Finally
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
    End Sub
    Private Sub instanceCell()
        Dim n As Integer
        ' Arrays are declared with upper bound Nc, and only indices 1..Nc are filled; index 0
        ' stays Nothing.
        For n = 1 To Nc_SA
            SA(n) = New SACellmodel
        Next
        For n = 1 To Nc_AC
            AC(n) = New ACellmodel
        Next
    End Sub

    Private Sub Calculate()

        Dim i As Integer

        ' All gap currents are computed from the potentials of the previous step before any cell
        ' advances, so the update order along the strand does not bias propagation.
        For i = 1 To Nc_SA - 1
            ' Cell i's coupling current toward cell i+1 comes from both cells' Vm and Ki, with
            ' cell i's Ggap, and is read back from IgapK.
            Call SA(i).Igapjunc(SA(i).IgapK, SA(i).Ggap, SA(i).Vm, SA(i + 1).Vm, SA(i).Ki, SA(i + 1).Ki)
        Next
        For i = 1 To Nc_AC - 1
            Call AC(i).Igapjunc(AC(i).IgapK, AC(i).Ggap, AC(i).Vm, AC(i + 1).Vm, AC(i).Ki, AC(i + 1).Ki)
        Next
        'AC1<-->SA40
        Call SA(Nc_SA).Igapjunc(SA(Nc_SA).IgapK, SA(Nc_SA).Ggap, SA(Nc_SA).Vm, AC(1).Vm, SA(Nc_SA).Ki, AC(1).Ki)
        'AC Nc_AC no connection
        AC(Nc_AC).IgapK = 0.0
        ' Dividing the current times dt by AC(1).F converts the charge passed this step before
        ' adding it to the total.
        sumQ = sumQ + SA(Nc_SA).IgapK * dt / AC(1).F

        ' SA cell 1 has no left neighbour, so only its own link contributes.
        SA(1).IextK = SA(1).IgapK
        For i = 2 To Nc_SA
            ' Each cell's external current combines the link on its left, held by cell i-1, with
            ' its own link on the right.
            Call SA(i).Iexternal(SA(i).IextK, SA(i - 1).IgapK, SA(i).IgapK)
        Next
        ' The first atrial cell's left link is stored on SA(Nc_SA), not on an atrial cell, so its
        ' combination is written inline here.
        AC(1).IextK = -SA(Nc_SA).IgapK + AC(1).IgapK
        For i = 2 To Nc_AC
            Call AC(i).Iexternal(AC(i).IextK, AC(i - 1).IgapK, AC(i).IgapK)
        Next

        For i = 1 To Nc_SA
            ' Preparedydt must run before EulerMethod so that the step uses this step's
            ' derivatives.
            Call SA(i).Preparedydt(dt)
            Call SA(i).EulerMethod(dt)
            ' Only the first upward crossing of -20 mV per run is recorded. Later beats leave
            ' time_over20 unchanged.
            If SA(i).detected = False Then
                If SA(i).Vm > -20.0 Then
                    SA(i).time_over20 = sweepTime
                    SA(i).latestVm = SA(i).Vm
                    SA(i).detected = True
                Else
                    ' Keeps the last sub-threshold Vm, which calVelocity needs for interpolation.
                    SA(i).previousVm = SA(i).Vm
                End If
            Else
            End If
        Next

        For i = 1 To Nc_AC
            Call AC(i).Preparedydt(dt)
            Call AC(i).EulerMethod(dt)
            If AC(i).detected = False Then
                If AC(i).Vm > -20.0 Then
                    AC(i).time_over20 = sweepTime
                    AC(i).latestVm = AC(i).Vm
                    AC(i).detected = True
                Else
                    AC(i).previousVm = AC(i).Vm
                End If
            Else
            End If
        Next


    End Sub
    Private Sub plotResults()
        ' Every fifth cell of each strand is plotted: SA cells in black and atrial cells in red,
        ' on the same potential axis.
        graphVm.PlotFillPoint(sweepTime, SA(1).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(5).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(10).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(15).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(20).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(25).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(30).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(35).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(40).Vm, BlackBrush, 2)

        graphVm.PlotFillPoint(sweepTime, AC(1).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(5).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(10).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(15).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(20).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(25).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(30).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(35).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(40).Vm, RedBrush, 2)
        ' The coupling current at the SA/atrial junction is plotted together with the last SA
        ' cell's Iha.
        graphCurrent.PlotFillPoint(sweepTime, SA(Nc_SA).IgapK, BlackBrush, 3)
        graphCurrent.PlotFillPoint(sweepTime, SA(Nc_SA).Iha, RedBrush, 2)
        graphImSA1.PlotFillPoint(sweepTime, SA(Nc_SA).IKr, BlueBrush, 3)
        graphImSA1.PlotFillPoint(sweepTime, SA(Nc_SA).ICaL, BlackBrush, 2)
        ' Iha is sampled at SA cells 10, 20, 30 and 40.
        graphImSA1.PlotFillPoint(sweepTime, SA(Nc_SA - 30).Iha, RedBrush, 3)
        graphImSA1.PlotFillPoint(sweepTime, SA(Nc_SA - 20).Iha, RedBrush, 3)
        graphImSA1.PlotFillPoint(sweepTime, SA(Nc_SA - 10).Iha, RedBrush, 3)
        graphImSA1.PlotFillPoint(sweepTime, SA(Nc_SA).Iha, RedBrush, 3)

        ' Atrial cell 1's currents are scaled by the last cell's Cm, which equals every atrial
        ' cell's Cm after ReadForm.
        graphImACNc.PlotFillPoint(sweepTime, AC(1).ICaL * AC(Nc_AC).Cm, BlackBrush, 3)
        graphImACNc.PlotFillPoint(sweepTime, AC(1).IKr * AC(Nc_AC).Cm, GreenBrush, 3)
        graphImACNc.PlotFillPoint(sweepTime, AC(1).IKpl * AC(Nc_AC).Cm, RedBrush, 3)
        graphImACNc.PlotFillPoint(sweepTime, AC(1).IK1 * AC(Nc_AC).Cm, BlueBrush, 3)
    End Sub
    Private Sub ReadForm()
        ' The text boxes are converted to Double implicitly, so non-numeric input throws here
        ' before the run starts.
        ontime = txtOnset.Text
        offtime = txtOffset.Text
        Amplitude1 = txtAmp1.Text
        Amplitude2 = txtAmp2.Text


        Dim n As Integer
        ' Resets Cm and Ggap on every SA cell and gives each a baseline sfbNSC of 0.1. The lines
        ' below then override the first 19 cells.
        For n = 1 To Nc_SA
            SA(n).Cm = originalCm_SA
            SA(n).Ggap = originalGgap_SA
            SA(n).sfbNSC = 0.1 '変更 ここまで
        Next
        ' sfbNSC stays at 1 for SA cells 1–15, then falls in steps of 0.2 (0.8, 0.6, 0.4, 0.2)
        ' over cells 16–19. Cells 20–40 keep 0.1.
        SA(1).sfbNSC = 1
        SA(2).sfbNSC = 1
        SA(3).sfbNSC = 1
        SA(4).sfbNSC = 1
        SA(5).sfbNSC = 1
        SA(6).sfbNSC = 1
        SA(7).sfbNSC = 1
        SA(8).sfbNSC = 1
        SA(9).sfbNSC = 1
        SA(10).sfbNSC = 1
        SA(11).sfbNSC = 1
        SA(12).sfbNSC = 1
        SA(13).sfbNSC = 1
        SA(14).sfbNSC = 1
        SA(15).sfbNSC = 1 '変更
        SA(16).sfbNSC = 0.8
        SA(17).sfbNSC = 0.6
        SA(18).sfbNSC = 0.4
        SA(19).sfbNSC = 0.2
        ' Atrial cells all get the same Cm and Ggap, which the atrial current plots rely on when
        ' scaling by AC(Nc_AC).Cm.
        For n = 1 To Nc_AC
            AC(n).Cm = originalCm_AC
            AC(n).Ggap = originalGgap_AC


        Next


    End Sub

    Public Sub calculateIinject(ByVal time As Double, ByVal ontime As Double, ByVal offtime As Double, ByVal Amp As Double, ByRef Iinject As Double)
        ' The window includes both ends. Example: with ontime 10 and offtime 12, the current is
        ' Amp at times 10 through 12 and 0 from 12.02 on.
        If time >= ontime And time <= offtime Then
            Iinject = Amp
        Else
            Iinject = 0
        End If
    End Sub


    Private Sub defineGraph()
        '描画する領域の設定(Axesを定義)
        '   Graph2014.New(Graphを表示するBox, 横軸の最小値, 横軸の最大値, 縦軸の最小値, 縦軸の最大値)
        '   以降,PlotPointやDrawAxisメソッドはこのAxesの設定について行われる
        graphCurrent = New Graph2014(PBcurrent, MinX1, MaxX1, MinY1, MaxY1)
        graphVm = New Graph2014(PBpotential, MinX1, MaxX1, MinY2, MaxY2)
        ' The cell strip's y range of 0–2 leaves room for the unit-height rectangles drawn at y =
        ' 1.
        graphArray = New Graph2014(pbArray, MinX3, MaxX3, MinY3, MaxY3)
        graphImSA1 = New Graph2014(pbIm1, MinX5, MaxX5, MinY5, MaxY5)
        graphImACNc = New Graph2014(pbImNc, MinX5, MaxX5, MinY6, MaxY6)
        graphVelocity = New Graph2014(pbVelocity, MinX7, MaxX7, MinY7, MaxY7)
    End Sub

    Private Sub DrawAxes()

        graphCurrent.DrawAxis(IntervalX1, IntervalY1, " ", 8)
        graphVm.DrawAxis(IntervalX1, IntervalY2, " ", 8)
        graphArray.DrawAxis(IntervalX3, IntervalY3, " ", 8)
        graphImSA1.DrawAxis(IntervalX5, intervalY5, "", 8)
        graphImACNc.DrawAxis(IntervalX5, intervalY6, "", 8)
        graphVelocity.DrawAxis(IntervalX7, intervalY7, "", 8)
        ' A thick vertical line at x = Nc_SA marks the boundary between the SA and atrial parts of
        ' the strip.
        graphArray.PlotLine(Nc_SA, MinY3, Nc_SA, MaxY3, ChocolatePen4)

    End Sub
    Private Sub DrawCell()
        Dim n As Integer
        For n = 1 To Nc_SA
            ' Cell n is drawn starting at x = n-1 with width 0.7, which leaves a gap between
            ' neighbours. Its colour comes from Vm, mapped with -80 and 10 as the gradient
            ' arguments.
            graphArray.PlotRectangle(gradient.PenGreenBlue(SA(n).Vm, -80.0, 10), n - 1, 1, 0.7, 1)
        Next
        For n = 1 To Nc_AC
            ' Atrial cells are offset by Nc_SA, so they sit to the right of the boundary line.
            graphArray.PlotRectangle(gradient.PenGreenBlue(AC(n).Vm, -80.0, 10), Nc_SA + n - 1, 1, 0.7, 1)
        Next
    End Sub


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Pushing sweepTime past MaxX1 makes the run loop exit at its next check, after the
        ' current step finishes.
        sweepTime = MaxX1 + 1
        ChartTime = (MaxSweeps + 1) * MaxX1
    End Sub

    Private Sub cbErase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbErase.Click
        ' Clears only the gap-current, potential and cell-strip plots. The two Im plots and the
        ' velocity plot keep their points. The graphs are built by the first Start; before it there
        ' is nothing to erase.
        If graphCurrent Is Nothing Then Exit Sub
        ' DrawAxes is called again below so that the cleared graphs get their axes back.
        graphCurrent.Clear()
        graphVm.Clear()
        graphArray.Clear()
        Call DrawAxes()
    End Sub

    ''' <summary>
    ''' End stops the whole application immediately, without waiting for a run in progress and
    ''' without writing the CSV files.
    ''' </summary>
    Private Sub BEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BEnd.Click
        End
    End Sub
End Class
