''' <summary>
''' Form that steps a chain of Nc_SA SA cells joined end to end to Nc_AC AC cells with a fixed time
''' step dt. It plots membrane potentials and currents while running. After each sweep it computes
''' conduction velocity from the time each cell first rises above -20.
''' </summary>
Public Class ProtocolSAAC
    ''' <summary>
    ''' Pens and brushes are created with each form instance and shared by the plot methods; the
    ''' second Pen argument is the line width.
    ''' </summary>
    Public RedPen As New Pen(Color.Red, 1)
    Public LimePen As New Pen(Color.Lime, 1)
    Public BluePen As New Pen(Color.Blue, 1)
    Public GreenPen As New Pen(Color.Green, 1)
    Public BlackPen As New Pen(Color.Black, 1)
    Public GreenYellowPen As New Pen(Color.GreenYellow, 1)
    Public LightCoralPen As New Pen(Color.LightCoral, 1)
    Public ChocolatePen As New Pen(Color.Chocolate, 1)
    Public ChocolatePen3 As New Pen(Color.Chocolate, 3)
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
    Public ChocolateBrush As New SolidBrush(Color.Chocolate)

    '*****************************************
    Public gradient As New Graph2014.GradientPen(3)
    ''' <summary>
    ''' All graphs are built by defineGraph on the first Start click and stay Nothing before that,
    ''' which is why cbErase_Click tests graphCurrent first.
    ''' </summary>
    Private graphCurrent As Graph2014
    Private graphVm As Graph2014
    Private graphArray As Graph2014
    Private graphConc As Graph2014
    Private graphImSA1 As Graph2014
    Private graphImACNc As Graph2014

    Private graphVelocity As Graph2014

    ''' <summary>
    ''' Set 1: the X range 0 to 800 is both the time axis of the potential and current plots and the
    ''' length of one sweep, because cbStart_Click runs each sweep until sweepTime reaches MaxX1.
    ''' </summary>
    Private MinX1 As Double = 0
    Private MaxX1 As Double = 800
    Private IntervalX1 As Double = 100
    Private MinY1 As Double = -600
    Private MaxY1 As Double = 600
    Private IntervalY1 As Double = 100


    ''' <summary>
    ''' Y range of the potential graph; it shares the X range of set 1.
    ''' </summary>
    Private MinY2 As Double = -90
    Private MaxY2 As Double = 50
    Private IntervalY2 As Double = 10

    ''' <summary>
    ''' Set 3 lays out the cell strip: one X unit per cell, 160 = 80 SA + 80 AC, with each cell's
    ''' rectangle drawn at y = 1.
    ''' </summary>
    Private MinX3 As Double = 0
    Private MaxX3 As Double = 160
    Private IntervalX3 As Double = 1
    Private MinY3 As Double = 0
    Private MaxY3 As Double = 2
    Private IntervalY3 As Double = 1

    Private MinY4 As Double = 0
    Private MaxY4 As Double = 15
    Private IntervalY4 As Double = 1
    Private MinX4 As Double = 0
    Private MaxX4 As Double = 160
    Private IntervalX4 As Double = 10

    ''' <summary>
    ''' Set 5 copies the X range of set 1 and doubles its tick step to 200; graphImSA1 and
    ''' graphImACNc both use it.
    ''' </summary>
    Private MinX5 As Double = MinX1
    Private MaxX5 As Double = MaxX1
    Private IntervalX5 As Double = IntervalX1 * 2
    Private MinY5 As Double = -150
    Private MaxY5 As Double = 150
    Private intervalY5 As Double = 50


    ''' <summary>
    ''' Y range for graphImACNc, whose plotted currents are multiplied by Cm, hence the larger
    ''' scale.
    ''' </summary>
    Private MinY6 As Double = -5000
    Private MaxY6 As Double = 5000
    Private intervalY6 As Double = 1000

    ''' <summary>
    ''' Set 7 is the velocity graph: X is the cell index (points at 1 to Nsaac - 1), Y is the
    ''' velocity shown in the text boxes.
    ''' </summary>
    Private MinX7 As Double = 0
    Private MaxX7 As Double = 160
    Private IntervalX7 As Double = 10
    Private MinY7 As Double = 0
    Private MaxY7 As Double = 100
    Private intervalY7 As Double = 10


    ''' <summary>
    ''' dt is the Euler step, the sweep clock increment and the interval used when interpolating
    ''' threshold crossings. MaxRepeat has no declared type and is overwritten from txtMaxRepeat in
    ''' ReadForm.
    ''' </summary>
    Private dt As Double = 0.03
    Private MaxRepeat = 1
    Public sweepTime As Double

    ''' <summary>
    ''' TtoPlot counts time since the last plot. With dt = 0.03 and maxTP = 0.5 it reaches 0.51
    ''' after 17 increments, so plotting happens on every 18th step.
    ''' </summary>
    Private TtoPlot As Double, maxTP As Double = 0.5
    Private ontime, offtime, Amplitude1, Amplitude2 As Double

    '*****************************************
    Public Nc_SA As Integer = 80
    Public SA(80) As SACellmodel
    Public Nc_AC As Integer = 80
    Public AC(80) As ACellmodel
    ''' <summary>
    ''' Both file names are combined with Application.StartupPath before they are opened.
    ''' </summary>
    Private FileNameSA As String = "SANcellModel.CSV"
    Private FileNameAC As String = "ACcellModel.CSV"
    ''' <summary>
    ''' State names passed with each array to the CSV helpers called from cbStart_Click.
    ''' </summary>
    Private namesSA As String() = {"Vm", "us_Na", "C_Na", "O_Na", "I_Na", "us_CaL", "O_CaL", "vC_CaL", "I_CaL", "U_CaL", "UCa_CaL", "cC_CaL", "d_CaT", "f_CaT", "d_st", "f_st", "us_st", "C1_ha", "C2_ha", "O1_ha", "O2_ha", "O_ACh", "O_K1", "y1_Kr", "y2_Kr", "y3_Kr", "y1_Ks", "y2_Ks", "y1_Kto", "y2_Kto", "PXi_NaCa", "PXi_NaK", "PXi_CaP", "C_RyR", "O_RyR", "TRPNf", "TCa", "TCaCB", "TCB", "h_CB", "half_SL", "Ke", "Nae", "Cae", "ATP", "Ki", "Nai", "totCa_cyt", "totCa_SRrel", "Ca_SRup"}
    Private namesAC As String() = {"Vm", "us_Na", "C_Na", "O_Na", "I_Na", "us_CaL", "O_CaL", "vC_CaL", "I_CaL", "U_CaL", "UCa_CaL", "cC_CaL", "d_CaT", "f_CaT", "O_K1", "y1_Kr", "y2_Kr", "y3_Kr", "y1_Ks", "y2_Ks", "y1_Kto", "y2_Kto", "PXi_NaCa", "PXi_NaK", "PXi_CaP", "C_RyR", "O_RyR", "TRPNf", "TCa", "TCaCB", "TCB", "h_CB", "half_SL", "Ke", "Nae", "Cae", "ATP", "Ki", "Nai", "totCa_cyt", "totCa_SRrel", "Ca_SRup"}
    Private ChartTime As Double = 0
    ''' <summary>
    ''' cellTime(k) is the interpolated -20 crossing time of cell k along the whole chain: SA cells
    ''' at 1 to Nc_SA, AC cell i at Nc_SA + i. The bound 200 caps Nsaac.
    ''' </summary>
    Public cellTime(200) As Double
    Public Nsaac As Long
    ''' <summary>
    ''' velocity(k) is measured between chain cells k - 1 and k, so index 1 is never set.
    ''' </summary>
    Public velocity(200) As Double
    Private cellLength As Double
    ''' <summary>
    ''' Per-cell lengths used by calVelocity: pairs ending at an SA cell use SAlength, and pairs
    ''' ending at an AC cell use AClength.
    ''' </summary>
    Public SAlength As Double = 40
    Public AClength As Double = 120#
    ''' <summary>
    ''' Text-box values copied into every cell's Ggap by ReadForm.
    ''' </summary>
    Public ACGgap As Double
    Public SAGgap As Double
    '*******************************************************
    Public FirstDefinition As Boolean = True

    ''' <summary>
    ''' Runs the whole simulation inside the click handler: setup, then repeated sweeps of Calculate
    ''' with throttled plotting, then velocity and file output after each sweep.
    ''' </summary>
    Private Sub cbStart_Click(sender As System.Object, e As System.EventArgs) Handles cbStart.Click
        Dim i As Integer
        ' DoEvents inside the loop lets clicks through, so hiding the button keeps Start from
        ' re-entering while a run is in progress.
        cbStart.Visible = False

        ' Order matters here. Clear needs the graphs from defineGraph, and the CSV reads fill
        ' fields of the objects created by instanceCell.
        If FirstDefinition Then
            defineGraph()
            Clear()
            instanceCell()
            Call ReadCSV(FileNameSA, SA, namesSA)
            Call ReadCSV(FileNameAC, AC, namesAC)
        End If

        ' ReadForm runs after the state is loaded, so Cm and Ggap always come from the form, not
        ' the file.
        ReadForm()
        Nsaac = Nc_SA + Nc_AC

        ' Detection flags are cleared once per click, not per sweep. In later sweeps of the same
        ' run, a cell keeps the crossing it recorded earlier.
        For i = 1 To Nc_SA
            SA(i).detected = False
            SA(i).time_over20 = 0
        Next
        For i = 1 To Nc_AC
            AC(i).detected = False
            AC(i).time_over20 = 0
        Next

        ' Post-test loop, so at least one sweep runs even if ChartTime is already past the limit.
        ' ChartTime is not reset here, so a second Start click runs exactly one sweep.
        Do
            DrawAxes()
            ' sumQ accumulates only over the coming sweep.
            SA(Nc_SA).sumQ = 0.0#
            sweepTime = 0
            Do While (sweepTime < MaxX1)

                ' Keeps the window responsive and lets Button1_Click change sweepTime and
                ' ChartTime mid-sweep to stop the run.
                My.Application.DoEvents()
                Calculate()
                If TtoPlot >= maxTP Then
                    plotResults()
                    DrawCell()
                    TtoPlot = 0.0
                Else
                    TtoPlot += dt
                End If
                sweepTime += dt
                ChartTime = ChartTime + dt
            Loop

            '! calculate and plot cellTime & velocity
            calVelocity()
            For i = 2 To Nsaac
                graphVelocity.PlotFillPoint(i - 1, velocity(i), RedBrush, 6)
            Next

            ' Fixed indices: 40 is the pair SA(39)–SA(40), and with Nc_SA = 80, index 120 is the
            ' pair AC(39)–AC(40).
            txtSAV.Text = Format(velocity(40), "##.## cm/s")
            txtACV.Text = Format(velocity(120), "##.## cm/s")

            ' Saves the end-of-sweep state so the next run can start from it.
            If RBWrite.Checked Then
                Call CreateNewCsv(FileNameSA, 1, SA, 1, namesSA)
                Call WriteCsv(FileNameSA, sweepTime, SA, 1, namesSA)
                Call CreateNewCsv(FileNameAC, 1, AC, 1, namesAC)
                Call WriteCsv(FileNameAC, sweepTime, AC, 1, namesAC)
            End If

            txtNai.Text = Format(SA(Nc_SA).Nai, "##.###")
            txtKi.Text = Format(SA(Nc_SA).Ki, "###.###")
            txtsumQ.Text = Format(SA(Nc_SA).sumQ, "####.#")

        Loop While (ChartTime <= MaxX1 * MaxRepeat)
        cbStart.Visible = True
    End Sub


    ''' <summary>
    ''' Linear interpolation of each cell's -20 crossing from the two samples around it. Example:
    ''' previousVm = -30, latestVm = -10, time_over20 = 100.02, dt = 0.03 gives 100.02 - 0.03 + 0.03
    ''' × 0.5 = 100.005.
    ''' </summary>
    Private Sub calVelocity()
        Dim i As Long
        For i = 1 To Nc_SA
            ' When a crossing was recorded, latestVm > -20 ≥ previousVm, so the denominator is
            ' positive. A cell that never crossed keeps time_over20 = 0 from the reset.
            SA(i).time_20 = SA(i).time_over20 - dt + dt * (-20 - SA(i).previousVm) / (SA(i).latestVm - SA(i).previousVm)
            cellTime(i) = SA(i).time_20

        Next


        For i = 1 To Nc_AC
            AC(i).time_20 = AC(i).time_over20 - dt + dt * (-20 - AC(i).previousVm) / (AC(i).latestVm - AC(i).previousVm)
            cellTime(Nc_SA + i) = AC(i).time_20
        Next

        ' cellLength switches from SAlength to AClength at the first AC cell, so the junction pair
        ' (Nc_SA, Nc_SA + 1) uses AClength. Example: an SA pair 2 time units apart gives 0.1 × 40
        ' / 2 = 2.
        cellLength = SAlength
        For i = 2 To Nsaac
            If i > Nc_SA Then
                cellLength = AClength
            End If
            ' Equal neighbouring crossing times give a Double division by zero, which yields
            ' infinity rather than an exception.
            velocity(i) = 0.1 * cellLength / (cellTime(i) - cellTime(i - 1))
        Next
    End Sub

    ''' <summary>
    ''' Writes one row per SA cell in scientific notation, overwriting the file. Column 0 is filled
    ''' from the cell object itself and ReadCSV_SA skips it. Columns 1 to 50 follow the order
    ''' ReadCSV_SA reads, not the order of namesSA.
    ''' </summary>
    Private Sub WriteCSV_SA()
        Dim fpath As String
        'CSV書き込み
        fpath = IO.Path.Combine(Application.StartupPath, FileNameSA)
        Dim writer As IO.StreamWriter = New IO.StreamWriter(fpath, False)
        Dim i As Integer
        For i = 1 To Nc_SA
            writer.Write("{0:E},{1:E},{2:E},{3:E},{4:E},{5:E},{6:E},{7:E},{8:E},{9:E},{10:E},{11:E},{12:E},{13:E},{14:E},{15:E},{16:E},{17:E},{18:E},{19:E},{20:E},{21:E},{22:E},{23:E},{24:E},{25:E},{26:E},{27:E},{28:E},{29:E},{30:E},{31:E},{32:E},{33:E},{34:E},{35:E},{36:E},{37:E},{38:E},{39:E},{40:E},{41:E},{42:E},{43:E},{44:E},{45:E},{46:E},{47:E},{48:E},{49:E},{50:E},", SA(i), SA(i).Vm, SA(i).us_Na, SA(i).C_Na, SA(i).O_Na, SA(i).I_Na, SA(i).us_CaL, SA(i).O_CaL, SA(i).vC_CaL, SA(i).I_CaL, SA(i).U_CaL, SA(i).UCa_CaL, SA(i).cC_CaL, SA(i).d_CaT, SA(i).f_CaT, SA(i).d_st, SA(i).f_st, SA(i).us_st, SA(i).C1_ha, SA(i).C2_ha, SA(i).O1_ha, SA(i).O2_ha, SA(i).O_K1, SA(i).y1_Kr, SA(i).y2_Kr, SA(i).y3_Kr, SA(i).y1_Ks, SA(i).y2_Ks, SA(i).y1_Kto, SA(i).y2_Kto, SA(i).O_ACh, SA(i).PXi_NaCa, SA(i).PXi_NaK, SA(i).PXi_CaP, SA(i).C_RyR, SA(i).O_RyR, SA(i).TCa, SA(i).TCaCB, SA(i).TCB, SA(i).h_CB, SA(i).half_SL, SA(i).Ke, SA(i).Nae, SA(i).Cae, SA(i).ATP, SA(i).Ki, SA(i).Nai, SA(i).totCa_cyt, SA(i).totCa_SRrel, SA(i).Caf_SRrel, SA(i).Ca_SRup)

            ' Each row ends with a trailing comma before CrLf, so Split on read yields one extra
            ' empty element after the last value.
            writer.Write(ControlChars.CrLf)
        Next

        writer.Close()

    End Sub


    ''' <summary>
    ''' AC counterpart of WriteCSV_SA: columns 1 to 42 match the indices read in ReadCSV_AC, and
    ''' column 0 again holds the object itself.
    ''' </summary>
    Private Sub WriteCSV_AC()
        Dim fpath As String
        'CSV書き込み
        fpath = IO.Path.Combine(Application.StartupPath, FileNameAC)
        Dim writer As IO.StreamWriter = New IO.StreamWriter(fpath, False)
        Dim i As Integer

        For i = 1 To Nc_AC
            writer.Write("{0:E},{1:E},{2:E},{3:E},{4:E},{5:E},{6:E},{7:E},{8:E},{9:E},{10:E},{11:E},{12:E},{13:E},{14:E},{15:E},{16:E},{17:E},{18:E},{19:E},{20:E},{21:E},{22:E},{23:E},{24:E},{25:E},{26:E},{27:E},{28:E},{29:E},{30:E},{31:E},{32:E},{33:E},{34:E},{35:E},{36:E},{37:E},{38:E},{39:E},{40:E},{41:E},{42:E},", AC(i), AC(i).Vm, AC(i).us_Na, AC(i).C_Na, AC(i).O_Na, AC(i).I_Na, AC(i).us_CaL, AC(i).O_CaL, AC(i).vC_CaL, AC(i).I_CaL, AC(i).U_CaL, AC(i).UCa_CaL, AC(i).cC_CaL, AC(i).d_CaT, AC(i).f_CaT, AC(i).O_K1, AC(i).y1_Kr, AC(i).y2_Kr, AC(i).y3_Kr, AC(i).y1_Ks, AC(i).y2_Ks, AC(i).y1_Kto, AC(i).y2_Kto, AC(i).PXi_NaCa, AC(i).PXi_NaK, AC(i).PXi_CaP, AC(i).C_RyR, AC(i).O_RyR, AC(i).TRPNf, AC(i).TCa, AC(i).TCaCB, AC(i).TCB, AC(i).h_CB, AC(i).half_SL, AC(i).Ke, AC(i).Nae, AC(i).Cae, AC(i).ATP, AC(i).Ki, AC(i).Nai, AC(i).totCa_cyt, AC(i).totCa_SRrel, AC(i).Ca_SRup)

            writer.Write(ControlChars.CrLf)
        Next

        writer.Close()
    End Sub

    ''' <summary>
    ''' Reads Nc_SA rows in order, row i into SA(i). Text is assigned to numeric fields by implicit
    ''' conversion, so a non-numeric field throws, which lands in the Catch below.
    ''' </summary>
    Private Sub ReadCSV_SA()
        Dim fpath As String
        fpath = IO.Path.Combine(Application.StartupPath, FileNameSA)
        Dim reader As IO.StreamReader = Nothing
        Try
            reader = New IO.StreamReader(fpath)
            Dim i As Integer
            For i = 1 To Nc_SA
                ' The Split result replaces this array, so its size is whatever the line yields; a
                ' short line fails at the first missing index.
                Dim stCsv(50) As String
                stCsv = Split(reader.ReadLine(), ",")
                SA(i).Vm = stCsv(1)
                SA(i).us_Na = stCsv(2)
                SA(i).C_Na = stCsv(3)
                SA(i).O_Na = stCsv(4)
                SA(i).I_Na = stCsv(5)
                SA(i).us_CaL = stCsv(6)
                SA(i).O_CaL = stCsv(7)
                SA(i).vC_CaL = stCsv(8)
                SA(i).I_CaL = stCsv(9)
                SA(i).U_CaL = stCsv(10)
                SA(i).UCa_CaL = stCsv(11)
                SA(i).cC_CaL = stCsv(12)
                SA(i).d_CaT = stCsv(13)
                SA(i).f_CaT = stCsv(14)
                SA(i).d_st = stCsv(15)
                SA(i).f_st = stCsv(16)
                SA(i).us_st = stCsv(17)
                SA(i).C1_ha = stCsv(18)
                SA(i).C2_ha = stCsv(19)
                SA(i).O1_ha = stCsv(20)
                SA(i).O2_ha = stCsv(21)
                SA(i).O_K1 = stCsv(22)

                SA(i).y1_Kr = stCsv(23)
                SA(i).y2_Kr = stCsv(24)
                SA(i).y3_Kr = stCsv(25)
                SA(i).y1_Ks = stCsv(26)
                SA(i).y2_Ks = stCsv(27)
                SA(i).y1_Kto = stCsv(28)
                SA(i).y2_Kto = stCsv(29)
                SA(i).O_ACh = stCsv(30)
                SA(i).PXi_NaCa = stCsv(31)

                SA(i).PXi_NaK = stCsv(32)
                SA(i).PXi_CaP = stCsv(33)
                SA(i).C_RyR = stCsv(34)
                SA(i).O_RyR = stCsv(35)

                SA(i).TCa = stCsv(36)
                SA(i).TCaCB = stCsv(37)
                SA(i).TCB = stCsv(38)
                SA(i).h_CB = stCsv(39)

                SA(i).half_SL = stCsv(40)
                SA(i).Ke = stCsv(41)
                SA(i).Nae = stCsv(42)
                SA(i).Cae = stCsv(43)
                SA(i).ATP = stCsv(44)
                SA(i).Ki = stCsv(45)
                SA(i).Nai = stCsv(46)
                SA(i).totCa_cyt = stCsv(47)
                SA(i).totCa_SRrel = stCsv(48)
                SA(i).Caf_SRrel = stCsv(49)
                SA(i).Ca_SRup = stCsv(50)
            Next
        Catch ex As Exception
            If TypeOf ex Is IO.FileNotFoundException Then
                MessageBox.Show("ファイル?が見つかりまUせんでした?。B")
            ElseIf TypeOf ex Is InvalidCastException OrElse _
                   TypeOf ex Is NullReferenceException Then
                MessageBox.Show("ファイルの形式が不正です" & ChrW(&H81) & "。B")
            Else
                MessageBox.Show(ex.Message)
            End If

            ' The same constants go to every cell, so after a failed read the chain starts
            ' uniform.
            Dim j As Integer
            For j = 1 To Nc_SA
                SA(j).Vm = -59.9712112942936
                SA(j).us_Na = 0.0344642287551903
                SA(j).C_Na = 0.00226121207995763
                SA(j).O_Na = 0.0000395261155015815
                SA(j).I_Na = 0.921986586043834
                SA(j).us_CaL = 0.813870603250832
                SA(j).O_CaL = 0.000605101949876967
                SA(j).vC_CaL = 0.437601116758376
                SA(j).I_CaL = 0.55778166367865
                SA(j).U_CaL = 0.0495890125282116
                SA(j).UCa_CaL = 0.000135271748430735
                SA(j).cC_CaL = 0.127312941219539
                SA(j).d_CaT = 0.00190466924478167
                SA(j).f_CaT = 0.0456352016531766
                SA(j).d_st = 0.13376395831656
                SA(j).f_st = 0.319108656567219
                SA(j).us_st = 0.542986646350026
                SA(j).C1_ha = 0.999448037573957
                SA(j).C2_ha = 0.000508077691621167
                SA(j).O1_ha = 0.000041290576217986
                SA(j).O2_ha = 0.00000247175679383289
                SA(j).O_K1 = 0.397363677276551
                SA(j).y1_Kr = 0.578033804322097
                SA(j).y2_Kr = 0.644740367142839
                SA(j).y3_Kr = 0.859735717402154
                SA(j).y1_Ks = 0.271780917923823
                SA(j).y2_Ks = 0.176272995137349
                SA(j).y1_Kto = 0.00299803019642708
                SA(j).y2_Kto = 0.855189237449591
                SA(j).O_ACh = 0.0198352531955566
                SA(j).PXi_NaCa = 0.955983768483093
                SA(j).PXi_NaK = 0.644975156076689
                SA(j).PXi_CaP = 0.839741889009139
                SA(j).C_RyR = 0.0073583281314326
                SA(j).O_RyR = 0.0035292160881915
                SA(j).TCa = 0.132237169504377
                SA(j).TCaCB = 0.0207680241009334
                SA(j).TCB = 0.00313730913363329
                SA(j).h_CB = 0.00506381981151422

                SA(j).half_SL = 0.962379990000417
                SA(j).Ke = 5.4
                SA(j).Nae = 140.0
                SA(j).Cae = 1.8
                SA(j).ATP = 4.86338546118028
                SA(j).Ki = 142.251803316812
                SA(j).Nai = 4.95140579421772
                SA(j).totCa_cyt = 0.0027556004027566
                SA(j).totCa_SRrel = 6.76638847879939
                SA(j).Caf_SRrel = 1.06203870659193
                SA(j).Ca_SRup = 3.46318127053819

            Next

        Finally
            ' Runs on success and failure alike; reader stays Nothing if the file could not be
            ' opened.
            If reader IsNot Nothing Then
                reader.Close()
            End If
        End Try

    End Sub
 
    ''' <summary>
    ''' Same scheme as ReadCSV_SA for the AC cells, reading columns 1 to 42 and falling back to one
    ''' shared default state on any exception.
    ''' </summary>
    Private Sub ReadCSV_AC()
        Dim fpath As String
        fpath = IO.Path.Combine(Application.StartupPath, FileNameAC)
        Dim reader As IO.StreamReader = Nothing
        Try

            reader = New IO.StreamReader(fpath)
            Dim i As Integer
            For i = 1 To Nc_AC
                Dim stCsv(50) As String
                stCsv = Split(reader.ReadLine(), ",")
                AC(i).Vm = stCsv(1)
                AC(i).us_Na = stCsv(2)
                AC(i).C_Na = stCsv(3)
                AC(i).O_Na = stCsv(4)
                AC(i).I_Na = stCsv(5)
                AC(i).us_CaL = stCsv(6)
                AC(i).O_CaL = stCsv(7)
                AC(i).vC_CaL = stCsv(8)
                AC(i).I_CaL = stCsv(9)
                AC(i).U_CaL = stCsv(10)
                AC(i).UCa_CaL = stCsv(11)
                AC(i).cC_CaL = stCsv(12)
                AC(i).d_CaT = stCsv(13)
                AC(i).f_CaT = stCsv(14)
                AC(i).O_K1 = stCsv(15)
                AC(i).y1_Kr = stCsv(16)
                AC(i).y2_Kr = stCsv(17)
                AC(i).y3_Kr = stCsv(18)
                AC(i).y1_Ks = stCsv(19)
                AC(i).y2_Ks = stCsv(20)
                AC(i).y1_Kto = stCsv(21)
                AC(i).y2_Kto = stCsv(22)
                AC(i).PXi_NaCa = stCsv(23)

                AC(i).PXi_NaK = stCsv(24)
                AC(i).PXi_CaP = stCsv(25)
                AC(i).C_RyR = stCsv(26)
                AC(i).O_RyR = stCsv(27)
                AC(i).TRPNf = stCsv(28)
                AC(i).TCa = stCsv(29)
                AC(i).TCaCB = stCsv(30)
                AC(i).TCB = stCsv(31)
                AC(i).h_CB = stCsv(32)

                AC(i).half_SL = stCsv(33)
                AC(i).Ke = stCsv(34)
                AC(i).Nae = stCsv(35)
                AC(i).Cae = stCsv(36)
                AC(i).ATP = stCsv(37)
                AC(i).Ki = stCsv(38)
                AC(i).Nai = stCsv(39)
                AC(i).totCa_cyt = stCsv(40)
                AC(i).totCa_SRrel = stCsv(41)
                AC(i).Ca_SRup = stCsv(42)

            Next
        Catch ex As Exception
            If TypeOf ex Is IO.FileNotFoundException Then
                MessageBox.Show("ファイルが見つかりませんでした。")
            ElseIf TypeOf ex Is InvalidCastException OrElse _
                   TypeOf ex Is NullReferenceException Then
                MessageBox.Show("ファイルの形式が不正です。")
            Else
                MessageBox.Show(ex.Message)
            End If

            Dim j As Integer
            ' Every AC cell receives identical defaults, discarding any rows read before the
            ' failure.
            For j = 1 To Nc_AC

                AC(j).Vm = -82.8
                AC(j).us_Na = 0.5667451
                AC(j).C_Na = 0.69559625
                AC(j).O_Na = 0.000071269
                AC(j).I_Na = 0.0878997
                AC(j).us_CaL = 0.999873411
                AC(j).O_CaL = 0.00000777
                AC(j).vC_CaL = 0.9890205
                AC(j).I_CaL = 0.0001553964
                AC(j).U_CaL = 0.037235517
                AC(j).UCa_CaL = 0.0005704985
                AC(j).cC_CaL = 0.372368287
                AC(j).d_CaT = 0.0000159744
                AC(j).f_CaT = 0.86422383
                AC(j).O_K1 = 0.61422141
                AC(j).y1_Kr = 0.0019106
                AC(j).y2_Kr = 0.2113425
                AC(j).y3_Kr = 0.96846802
                AC(j).y1_Ks = 0.108276985
                AC(j).y2_Ks = 0.02769158
                AC(j).y1_Kto = 0.00078473
                AC(j).y2_Kto = 0.999999147
                AC(j).PXi_NaCa = 0.992149405
                AC(j).PXi_NaK = 0.6055062
                AC(j).PXi_CaP = 0.4185431
                AC(j).C_RyR = 0.228638476
                AC(j).O_RyR = 0.00022071
                AC(j).TRPNf = 0.0064
                AC(j).TCa = 0.01833810672
                AC(j).TCaCB = 0.001437596
                AC(j).TCB = 0.00032507
                AC(j).h_CB = 0.004995192
                AC(j).half_SL = 0.96442
                AC(j).Ke = 5.4
                AC(j).Nae = 140.0
                AC(j).Cae = 1.8
                AC(j).ATP = 5.002
                AC(j).Ki = 142.19
                AC(j).Nai = 5.26
                AC(j).totCa_cyt = 0.000278
                AC(j).totCa_SRrel = 9.1325
                AC(j).Ca_SRup = 2.178
            Next
        Finally
            If reader IsNot Nothing Then
                reader.Close()
            End If

        End Try

    End Sub
    ''' <summary>
    ''' Creates fresh cell objects from index 0 to each count, discarding all earlier state. It must
    ''' run before the CSV reads and ReadForm, which write into these objects.
    ''' </summary>
    Private Sub instanceCell()
        Dim i As Integer
        For i = 0 To Nc_SA
            SA(i) = New SACellmodel
        Next

        For i = 0 To Nc_AC
            AC(i) = New ACellmodel
        Next

    End Sub

    ''' <summary>
    ''' One time step. All coupling terms are computed from the current Vm of every cell before any
    ''' cell is integrated, so each cell advances from values taken at the same moment.
    ''' </summary>
    Private Sub Calculate()
        Dim i As Integer
        'gap junction 流出電流 Calculation
        For i = 1 To Nc_SA - 1
            ' Each cell i is paired with neighbour i + 1 using both cells' Vm and Ki. The last SA
            ' cell is paired with AC(1) below, and the last AC cell has no right neighbour.
            SA(i).Igapjunc(SA(i).IgapK, SA(i).Ggap, SA(i).Vm, SA(i + 1).Vm, SA(i).Ki, SA(i + 1).Ki)
        Next
        For i = 1 To Nc_AC - 1
            AC(i).Igapjunc(AC(i).IgapK, AC(i).Ggap, AC(i).Vm, AC(i + 1).Vm, AC(i).Ki, AC(i + 1).Ki)
        Next
        SA(Nc_SA).Igapjunc(SA(Nc_SA).IgapK, SA(Nc_SA).Ggap, SA(Nc_SA).Vm, AC(1).Vm, SA(Nc_SA).Ki, AC(1).Ki)
        ' The far end of the AC chain has no outgoing coupling current.
        AC(Nc_AC).IgapK = 0.0 'temporary
        ' Junction charge is taken from the SA–AC pair and scaled with F from AC(1).
        SA(Nc_SA).sumQ += SA(Nc_SA).IgapK * dt / AC(1).F 'mM/sec

        'goes to External module
        'SA node cell
        SA(1).IextK = SA(1).IgapK
        For i = 2 To Nc_SA
            ' Interior cells combine the current from the left neighbour with their own outgoing
            ' current.
            SA(i).Iexternal(SA(i).IextK, SA(i - 1).IgapK, SA(i).IgapK)
        Next

        'atrial cell
        AC(1).IextK = -SA(Nc_SA).IgapK + AC(1).IgapK
        For i = 2 To Nc_AC
            AC(i).Iexternal(AC(i).IextK, AC(i - 1).IgapK, AC(i).IgapK)
        Next

        'Calculation of SA membrane and intracellular potentials, and concentratins
        'SA node cell
        For i = 1 To Nc_SA
            SA(i).Preparedydt(dt)
            SA(i).EulerMethod(dt)
            ' Records only the first step in which Vm is above -20. Until then, previousVm holds
            ' the last sub-threshold value that calVelocity interpolates from.
            If Not SA(i).detected Then
                ' time_over20 gets sweepTime before this step's increment, which calVelocity's -dt
                ' term accounts for.
                If SA(i).Vm > -20.0 Then
                    SA(i).time_over20 = sweepTime
                    SA(i).latestVm = SA(i).Vm
                    SA(i).detected = True
                Else
                    SA(i).previousVm = SA(i).Vm
                End If
            Else
            End If
        Next

        'atrial cell
        For i = 1 To Nc_AC
            AC(i).Preparedydt(dt)
            AC(i).EulerMethod(dt)
            If Not AC(i).detected Then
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

    ''' <summary>
    ''' Indices are fixed up to 80, so both Nc_SA and Nc_AC must be 80. With smaller counts,
    ''' instanceCell leaves the higher slots empty.
    ''' </summary>
    Private Sub plotResults()
        'Potential
        graphVm.PlotFillPoint(sweepTime, SA(1).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(10).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(20).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(30).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(40).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(50).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(60).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(70).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(75).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(76).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(77).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(78).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(79).Vm, BlackBrush, 2)
        graphVm.PlotFillPoint(sweepTime, SA(80).Vm, BlackBrush, 2)


        'atrial cell
        graphVm.PlotFillPoint(sweepTime, AC(1).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(2).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(3).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(4).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(5).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(10).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(20).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(30).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(40).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(50).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(60).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(70).Vm, RedBrush, 2)
        graphVm.PlotFillPoint(sweepTime, AC(80).Vm, RedBrush, 2)

        graphCurrent.PlotFillPoint(sweepTime, SA(Nc_SA).IgapK, BlackBrush, 3)
        ' totIha is a running sum plotted after each addition, giving six cumulative curves. For
        ' example, the third point is Iha of SA(80) + SA(79) + SA(78).
        Dim totIha As Double = 0.0
        graphCurrent.PlotFillPoint(sweepTime, SA(Nc_SA).Ibnsc, RedBrush, 3)
        totIha = totIha + SA(80).Iha
        graphCurrent.PlotFillPoint(sweepTime, totIha, ChocolateBrush, 3)
        totIha = totIha + SA(79).Iha
        graphCurrent.PlotFillPoint(sweepTime, totIha, ChocolateBrush, 3)
        totIha = totIha + SA(78).Iha
        graphCurrent.PlotFillPoint(sweepTime, totIha, ChocolateBrush, 3)
        totIha = totIha + SA(77).Iha
        graphCurrent.PlotFillPoint(sweepTime, totIha, ChocolateBrush, 3)
        totIha = totIha + SA(76).Iha
        graphCurrent.PlotFillPoint(sweepTime, totIha, ChocolateBrush, 3)
        totIha = totIha + SA(75).Iha
        graphCurrent.PlotFillPoint(sweepTime, totIha, ChocolateBrush, 3)
        graphImSA1.PlotFillPoint(sweepTime, SA(Nc_SA).IKr, GreenBrush, 3)
        graphImSA1.PlotFillPoint(sweepTime, SA(Nc_SA).ICaL, BlackBrush, 3)
        graphImSA1.PlotFillPoint(sweepTime, SA(1).Iha, RedBrush, 3)

        ' AC(1)'s currents are scaled by the Cm of AC(Nc_AC), which ReadForm resets to its
        ' originalCm.
        graphImACNc.PlotFillPoint(sweepTime, AC(1).ICaL * AC(Nc_AC).Cm, BlackBrush, 3)
        graphImACNc.PlotFillPoint(sweepTime, AC(1).IKr * AC(Nc_AC).Cm, GreenBrush, 3)
        graphImACNc.PlotFillPoint(sweepTime, AC(1).IKpl * AC(Nc_AC).Cm, RedBrush, 3)
        graphImACNc.PlotFillPoint(sweepTime, AC(1).IK1 * AC(Nc_AC).Cm, BlueBrush, 3)
    End Sub



 
    ''' <summary>
    ''' Copies form values into the model. The text boxes are converted implicitly, so non-numeric
    ''' input throws inside the Start handler.
    ''' </summary>
    Private Sub ReadForm()

        MaxRepeat = CDbl(txtMaxRepeat.Text)
        ACGgap = txtGgapA.Text
        SAGgap = txtGgapSA.Text

        Dim i As Integer

        ' Every SA cell first gets its original Cm, the form's Ggap and a baseline sfbNSC of 0.1.
        ' The lines below then override cells 1 to 19.
        For i = 1 To Nc_SA
            SA(i).Cm = SA(i).originalCm
            SA(i).Ggap = SAGgap
            SA(i).sfbNSC = 0.1


        Next
        ' SA(Nc_SA).Ggap is the coupling Calculate uses between the last SA cell and AC(1), so
        ' zeroing it cuts the SA chain off from the AC chain.
        If chkDisconnect.Checked Then SA(Nc_SA).Ggap = 0.0 'disconnect node-atrial coupleing

        ' sfbNSC profile: 1.0 for cells 1 to 15, stepping down by 0.2 over cells 16 to 19, then
        ' the baseline 0.1 from cell 20 on.
        SA(1).sfbNSC = 1.0
        SA(2).sfbNSC = 1.0
        SA(3).sfbNSC = 1.0
        SA(4).sfbNSC = 1.0
        SA(5).sfbNSC = 1.0
        SA(6).sfbNSC = 1.0
        SA(7).sfbNSC = 1.0
        SA(8).sfbNSC = 1.0
        SA(9).sfbNSC = 1.0
        SA(10).sfbNSC = 1.0
        SA(11).sfbNSC = 1.0
        SA(12).sfbNSC = 1.0
        SA(13).sfbNSC = 1.0
        SA(14).sfbNSC = 1.0
        SA(15).sfbNSC = 1.0
        SA(16).sfbNSC = 0.8
        SA(17).sfbNSC = 0.6
        SA(18).sfbNSC = 0.4
        SA(19).sfbNSC = 0.2


        ' AC cells have no sfbNSC profile; only Cm and Ggap are reset.
        For i = 1 To Nc_AC
            AC(i).Cm = AC(i).originalCm
            AC(i).Ggap = ACGgap
        Next


    End Sub


    ''' <summary>
    ''' Sets Iinject to Amp when time is within [ontime, offtime], ends included, and to 0
    ''' otherwise. Example: ontime 10, offtime 12 gives Amp at 12 and 0 at 12.03.
    ''' </summary>
    Sub calculateIinject(time As Double, ontime As Double, offtime As Double, Amp As Double, ByRef Iinject As Double)

        If time >= ontime And time <= offtime Then
            Iinject = Amp
        Else
            Iinject = 0
        End If

    End Sub


    ''' <summary>
    ''' Binds each picture box to its axis ranges; the set-5 X range serves both membrane-current
    ''' graphs.
    ''' </summary>
    Private Sub defineGraph()
        graphCurrent = New Graph2014(PBcurrent, MinX1, MaxX1, MinY1, MaxY1)
        graphVm = New Graph2014(PBpotential, MinX1, MaxX1, MinY2, MaxY2)
        graphArray = New Graph2014(pbArray, MinX3, MaxX3, MinY3, MaxY3)
        graphImSA1 = New Graph2014(pbIm1, MinX5, MaxX5, MinY5, MaxY5)
        graphImACNc = New Graph2014(pbImNc, MinX5, MaxX5, MinY6, MaxY6)
        graphVelocity = New Graph2014(pbVelocity, MinX7, MaxX7, MinY7, MaxY7)

    End Sub

    ''' <summary>
    ''' Redraws axes on top of what is already plotted. The Chocolate line at x = Nc_SA marks the
    ''' border between the last SA rectangle and the first AC rectangle.
    ''' </summary>
    Private Sub DrawAxes()
        graphCurrent.DrawAxis(IntervalX1, IntervalY1, " ", 8)
        graphVm.DrawAxis(IntervalX1, IntervalY2, " ", 8)
        graphArray.DrawAxis(IntervalX3, IntervalY3, " ", 8)
        graphImSA1.DrawAxis(IntervalX5, intervalY5, "", 8)
        graphImACNc.DrawAxis(IntervalX5, intervalY6, "", 8)
        graphVelocity.DrawAxis(IntervalX7, intervalY7, "", 8)

        graphArray.PlotLine(Nc_SA, MinY3, Nc_SA, MaxY3, ChocolatePen4)

    End Sub

    ''' <summary>
    ''' The border line is drawn again because clearing graphArray removes it.
    ''' </summary>
    Private Sub Clear()
        graphCurrent.Clear()
        graphVm.Clear()
        graphArray.Clear()
        graphImSA1.Clear()
        graphImACNc.Clear()
        graphVelocity.Clear()

        graphArray.PlotLine(Nc_SA, MinY3, Nc_SA, MaxY3, ChocolatePen4)

    End Sub


    ''' <summary>
    ''' One rectangle per cell coloured from Vm on a -80 to 10 scale. SA(i) sits at x = i - 1 and
    ''' AC(i) continues at Nc_SA + i - 1, so AC(1) is at 80.
    ''' </summary>
    Private Sub DrawCell()
        Dim i As Integer
        For i = 1 To Nc_SA
            graphArray.PlotRectangle(gradient.PenGreenBlue(SA(i).Vm, -80, 10), i - 1, 1, 0.7, 1.0)
        Next
        For i = 1 To Nc_AC
            graphArray.PlotRectangle(gradient.PenGreenBlue(AC(i).Vm, -80, 10), Nc_SA + i - 1, 1, 0.7, 1.0)
        Next

    End Sub

    ''' <summary>
    ''' Stops a run by pushing both loop clocks past their limits. It can run mid-sweep only because
    ''' of DoEvents. The current step still finishes, and velocity and output code still run once
    ''' for the cut sweep.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        ' The inner loop exits at its next test, sweepTime < MaxX1.
        sweepTime = MaxX1 + 1
        ' Exceeds the outer limit MaxX1 × MaxRepeat by one full sweep length.
        ChartTime = (MaxRepeat + 1) * MaxX1
    End Sub

    Private Sub cbErase_Click(sender As System.Object, e As System.EventArgs) Handles cbErase.Click
        ' The graphs are built by the first Start; before it there is nothing to erase.
        If graphCurrent Is Nothing Then Exit Sub

        ' Only three graphs are cleared. DrawAxes then redraws axes on all six, so the other three
        ' keep their earlier points.
        graphCurrent.Clear()
        graphVm.Clear()
        graphArray.Clear()
        DrawAxes()

    End Sub

    ''' <summary>
    ''' End terminates the application at once, without returning from the running Start loop.
    ''' </summary>
    Private Sub BEnd_Click(sender As System.Object, e As System.EventArgs) Handles BEnd.Click
        End
    End Sub

    ''' <summary>
    ''' No Handles clause ties this empty method to any event in this class.
    ''' </summary>
    Private Sub Label6_Click(sender As System.Object, e As System.EventArgs)

    End Sub
End Class
