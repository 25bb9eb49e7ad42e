''' <summary>
''' All model state lives in public fields. Preparedydt fills the derivative fields from the current
''' state, and EulerMethod then advances the state by one step. Calling the two alternately with the
''' same dt runs the simulation.
''' </summary>
Public Class SACellmodel
    Public Vi As Double = 2513.25
    Public SRsaFactor As Double = 0.03
    ''' <summary>
    ''' Computed once from Vi and SRsaFactor at construction, so changing either later leaves Vrel
    ''' and Vup as they were. With the defaults, Vrel = 1.50795 and Vup = 3.769875.
    ''' </summary>
    Public Vrel As Double = 0.02 * Vi * SRsaFactor
    Public Vup As Double = 0.05 * Vi * SRsaFactor
    Public Cm As Double
    ' Membrane Capacitance in F
    Public sfCm As Double
    Public Vm As Double
    Public dVmdt As Double
    Public previousVm As Double
    Public latestVm As Double
    ' Transmembrane Potential
    Public detected As Boolean = False
    Public time_over20, time_20 As Double
    ' Nerst Potentials and Current Correction Factors
    Public ENa As Double
    Public EK As Double
    Public ECa As Double
    Public ENaCa As Double
    Public ENaK As Double
    Public KCF As Double
    Public NaCF As Double
    Public CaCF As Double
    ' External and Internal Concentrations
    Public Ke, Nae, Cae, newKe, newNae, newCae As Double
    Public Ki, Nai As Double
    Public dKidt, dNaidt As Double
    Public totCa_cyt, dtotCa_cytdt As Double
    Public Caf_cyt As Double
    Public Ca_SRup, dCa_SRupdt As Double
    Public Caf_SRrel, totCa_SRrel, dtotCa_SRreldt As Double
    Public SumCabyRyR, SumCabyICaL As Double
    ' External Current
    Public Ggap, IgapK, IextK As Double
    ' Pipette Current
    Public Ipip As Double
    ' Total Current
    Public onset, offset, Itot, ICanet, IKnet, INanet, ILB As Double
    Public minL, maxL As Double
    Public length As Single
    ' SLS Measurement
    Public ENGbyFLA, SumENGbyFLA, CellENGbyFLA As Double
    Public StepSL, N, Denomi As Double
    ' Excel sheet
    Public MaxINa, MaxICaL, MaxICaT, MaxIha, MaxI, MaxIK1, MaxIKr, MaxIKs, MaxIst, MaxIto, MaxIKACh, MaxINaK, MaxINaCa As Double
    Public MaxIKATP, MaxILCCA, MaxItot, MaxIbNSC As Double
    Public MaxRateOfRise, DeltaItot, HR As Double
    Public Datasize As Long
    Public Nvar As Long = 71
    ''' <summary>
    ''' VB array bounds are upper indices, so Mery has 72 elements and LeadPotential 400001. Nvar
    ''' and MemorySize must stay declared before the arrays, because initialisers run in declaration
    ''' order.
    ''' </summary>
    Public Mery(Nvar) As Double, MemorySize As Long = 400000, EndAddress As Long
    Public LeadPotential(MemorySize) As Double
    Public temp As Double
    Public K As Integer
    Public maxtime(10) As Single
    Public Denominator As Double
    ' Super-Buffer Equations
    Public BathDiffusion As Double = 0.002
    Public KmEGTA As Double = 1.995E-08
    Public KmTRPN As Double = 0.0005
    Public KmCMDN As Double = 2.38 * 0.001
    Public CMDNalfa As Double = 100
    Public CMDNbeta As Double = 0.238
    Public KmCSQN As Double = 0.8
    Public EGTApip As Double
    Public EGTAdif As Double = 0.002
    Public EGTAt As Double
    Public TRPNt As Double = 0.007
    Public CMDNt As Double = 0.05
    Public CSQNt As Double = 10
    Public EGTAf, TRPNf, CMDNf, CSQNf, Tfree, TCa, TCaCB, TCB As Double
    Public dTCadt, dTCaCBdt, dTCBdt As Double
    ' Force Generation and Contraction by Sarcomere Length
    Public availableFrac As Double
    Public EffectiveF As Double = 20
    Public bias As Double = 3
    Public a1_TRP As Double = 39
    ''' <summary>
    ''' Like a4, a5 and b2, computed from bias only at construction. With bias 3: a2 = b2 = 0.0039,
    ''' a4 = 0.12, a5 = 27000.
    ''' </summary>
    Public a2_TRP As Double = bias * 0.0013
    Public a3_TRP As Double = 0.05
    Public a4_TRP As Double = bias * 0.04
    Public a5_TRP As Double = bias * 9000
    Public b1_TRP As Double = 0.05
    Public b2_TRP As Double = bias * 0.0013
    Public b3_TRP As Double = 1560
    Public Q1, Q2, Q3, Q4, Q5, Q6 As Double
    Public half_SL, tempHalf_SL As Double
    Public limithalf_SL As Double = 1.17
    Public x_SL, h_CB, dh_CBdt As Double
    Public ZeroForceEL As Double = 0.97
    Public limith_CB As Double = 0.005
    Public SlidingRate As Double = 1.2
    Public Resolution, F_Ec As Double
    Public Kf_Ec As Double = 140000
    Public KfL_Ec As Double = 200
    Public F_CB As Double
    Public Af_CB As Double = 1800000
    Public F_ext As Double
    Public ProductA, ProductB As Double
    Public tempf_CB, CaTropC As Double
    ' ATP Concentration in cell and effect of PApp
    Public ATP, dATPdt, ATPbyINaK, ATPbyIsrCaPup, ATPbyCntr As Double
    Public SumATPbyPumps, SumATPbyCntr As Double
    Public ADP As Double
    Public alfaADP As Double = 0.0015
    Public effiADP As Double = 1
    Public NucleotideTotal As Double = 5
    Public CellENGfromSumATPbyCntr As Double
    ' Sodium Current
    Public INa_Na, INa_K, INa As Double
    Public PNa As Double = 12
    Public RGKNA As Double = 0.1
    Public kCO_Na, kOC_Na, kOI_Na, kIO_Na, kIR_Na, kRI_Na, kCR_Na, kRC_Na, kusIb_Na, kusIf_Na As Double
    Public C_Na, dC_Nadt, O_Na, dO_Nadt, I_Na, dI_Nadt, R_Na, us_Na, dus_Nadt As Double
    Public ICaL, PCaL As Double
    Public fPCaL As Double = 1
    Public ICaLCa, ICaLK, ICaLNa, ICaLCainf, ICaLKinf, ICaLNainf As Double
    Public RCaLK As Double = 0.000733
    Public RCaLNa As Double = 0.000037
    Public SingleICaL, srkCabindsite, kOvC_CaL, kvCO_CaL, kIR_CaL, kRI_CaL, kOI_CaL, kIO_CaL As Double
    Public kvCR_CaL, kRvC_CaL, kslowb_CaL, kslowf_CaL, kCU_CaL, kUC_CaL, kCCaUCa_CaL, kUCaCCa_CaL, kCCCa_CaL As Double
    Public kCCaC_CaL, kUUCa_CaL, kUCaU_CaL As Double
    Public Vshift_CaL As Double = 0
    Public vC_CaL, dvC_CaLdt, O_CaL, dO_CaLdt, I_CaL, dI_CaLdt As Double
    Public R_CaL, U_CaL, dU_CaLdt, UCa_CaL, dUCa_CaLdt, cC_CaL, dcC_CaLdt, CCa_CaL, us_CaL, dus_CaLdt As Double
    Public ICaTInf As Double
    Public ICaT As Single
    Public PCaT As Double = 306
    Public dalfa_CaT, dbeta_CaT, falfa_CaT, fbeta_CaT, d_CaT, dd_CaTdt, f_CaT, df_CaTdt As Double
    Public Ist, IstNa, IstK, IstNainf As Double
    Public PstNa As Double = 0.236
    Public IstKinf As Single
    Public RstK As Double = 0.585
    Public vShift_st As Double = 0
    Public alfad_st, betad_st, alfaf_st, betaf_st, alfaus_st, betaus_st As Double
    Public d_st, f_st, us_st, dd_stdt, df_stdt, dus_stdt As Double
    Public Iha, IhaK, IhaNa As Double
    Public PKha As Double = 7.7286
    Public PNaha As Double = 1.821
    Public alfaf_ha, betaf_ha, myuf_ha As Double
    Public Lamdaf_ha As Single
    Public vshift_ha As Double = 0
    Public pO_ha As Double
    Public C1_ha, C2_ha, O1_ha, O2_ha, dC1_hadt, dC2_hadt, dO1_hadt, dO2_hadt As Double
    Public IK1 As Single
    Public GIK1 As Double = 0.1
    Public myu_Mg, lamda_Mg, fracB, fracO, bkspm_K1, aKspm_K1, O_K1, dO_K1dt As Double
    Public IKs As Double
    Public IKsK As Single
    Public IKsNa As Double
    Public PIKsK As Double = 0.0001
    Public RGIKsNa As Double = 0.04
    Public alfav_Ks, betav_Ks, alfac_Ks, betac_Ks As Double
    Public y1_Ks, y2_Ks, dy1_Ksdt, dy2_Ksdt As Double
    Public PK_Kto As Double = 0.0001
    Public PNa_Kto As Double = 0.000009
    Public Ito As Double
    Public ItoK, ItoNa As Double
    Public y1_Kto, y2_Kto, dy1_Ktodt, dy2_Ktodt, alfa1_Kto, beta1_Kto, alfa2_Kto, beta2_Kto As Double
    Public IKACh As Double
    Public ACh, newACh As Single
    Public GKACh As Double = 4.32
    Public O_ACh, dO_AChdt, alfa_ACh, beta_ACh As Double
    Public IKr, GKr As Double
    Public y1_Kr, y2_Kr, y3_Kr, dy1_Krdt, dy2_Krdt, dy3_Krdt, alfay1_Kr, betay1_Kr, alfay2_Kr, betay2_Kr, alfay3_Kr, betay3_Kr As Double
    Public IKATP As Double
    Public N_KATP As Double = 1000
    Public rKATP As Double
    Public PoK_ATP As Double = 0.8
    Public INaK As Double
    Public INaKMax As Double = 672
    Public KmNaintNaK As Double = 4.05
    Public KmKkintNaK As Double = 32.88
    Public KmNaextNaK As Double = 69.8
    Public KmKkextNaK As Double = 0.258
    Public nHNaNaK As Double = 1.06
    Public nHKkNaK As Double = 1.12
    Public ramdaNaK As Double = 0.82
    Public Naeff As Double
    Public k1_NaK As Double = 0.37
    Public k2_NaK As Double = 0.04
    Public k3_NaK As Double = 0.01
    Public k4_NaK As Double = 0.165
    Public KmATPNaK As Double = 0.094
    Public proPiNa, proPiKk, proPeNa, proPeKk As Double
    Public alfa_NaK As Double
    Public beta_NaK As Double
    Public PXi_NaK, dPXi_NaKdt, Fouabain, Couabain As Double
    ''' <summary>
    ''' Declared as Object, so the exchanger arithmetic using partition and the KNa and KCa
    ''' constants is resolved at run time.
    ''' </summary>
    Public partition As Object = 0.32
    Public INaCa As Double
    Public IMax_NaCa As Double = 217.92
    Public KNaI As Object = 8.75
    Public KNaO As Object = 87.5
    Public KCaI As Object = 0.00138
    Public KCaO As Object = 1.38
    Public PNaO, PNaI, PCaO, PCaI, k2_NaCa, k1_NaCa, k4_NaCa, k3_NaCa As Double
    Public alfa_NaCa, beta_NaCa, PXi_NaCa, dPXi_NaCadt, IsrCaPup As Double
    Public IsrCaPupMax As Double = 4875
    Public KmsrCaPup As Double = 0.08
    Public KmsrCaPcp As Double = 0.0008
    Public k_srCaP As Double = 0.01
    Public PXo_CaP, Xi_CaP, k1_CaP As Double
    Public k2_CaP, k3_CaP, k4_CaP As Double
    Public KmATP_CaP As Double = 0.1
    Public alfa_CaP, beta_CaP, dPXi_CaPdt, PXi_CaP, IrelRyR As Double
    Public PRyR As Double = 1860
    Public ActivationFactorRyR As Double = 3
    Public kOI_RyR As Single
    Public kCI_RyR, kIC_RyR, kCO_RyR, C_RyR, dC_RyRdt, O_RyR, dO_RyRdt As Double
    Public AsrTransfer As Double = 11.04
    Public IsrTransfer, IsrLeak As Double
    Public GsrLeak As Double = 13.77
    Public P_Kpl, IKpl, Ibnsc, IbnscNa, IbnscK As Double
    Public P_bnscNa As Double = 0.152
    Public P_bnscK As Double = 0.0608
    Public sfbNSC, IbCa As Double
    Public P_bCa As Double = 0.004
    Public ILCCaNa, ILCCaK, ILCCa As Double
    Public PLCCa As Double = 0.44

    ''' <summary>
    ''' Fields without initialisers start at zero. Concentrations, Cm, ATP and the gate fractions
    ''' must be set before Preparedydt, because the logs and divisions need nonzero Nai, Ki,
    ''' Caf_cyt, Ca_SRup, Caf_SRrel and ATP.
    ''' </summary>
    Sub New()

    End Sub

    '-------------------------------------------
    Sub Preparedydt(ByVal dt As Double)
        ' Order matters. CaBuffer sets Caf_cyt and Caf_SRrel for everything after it. NernstGHK
        ' sets the potentials and the KCF, NaCF and CaCF factors that every current uses.
        ' SRCadynamics reads SingleICaL and the L-type gates set in MembraneCurrent. Contraction
        ' sets CaTropC, which CellIonConc adds. Only derivatives are computed here; EulerMethod
        ' applies them.
        Call extConcentrations(dt)
        ' Call Subroutine
        CaBuffer()
        NernstGHK()
        MembraneCurrent()
        MembranePotential()
        SRCadynamics()
        Contraction()
        CellIonConc()
        ATPConc(dt)
    End Sub
    '------------------------------------------
    Sub extConcentrations(ByVal dt As Double)
    End Sub
    '-------------------------------------------
    Sub CaBuffer()
        'Subroutine to calculate cytosolic and SR Ca buffer
        '----------- Cytsolic calcium buffer ------------
        Dim a As Double = 1, b As Double = CMDNt - totCa_cyt + KmCMDN, c As Double = -KmCMDN * totCa_cyt
        ' Free Ca from total Ca with calmodulin buffering. totCa_cyt = f + CMDNt*f/(f+KmCMDN)
        ' rearranges to f^2 + b*f + c = 0. For totCa_cyt >= 0, c <= 0, so the discriminant is at
        ' least b^2 and the + root is the non-negative one; totCa_cyt = 0 gives 0. A negative
        ' total can make the discriminant negative and the result NaN.
        Caf_cyt = (-b + Math.Sqrt(b * b - 4 * a * c)) / (2 * a)
        '-------- SR calcium buffer -----------------------------------------
        a = 1
        b = CSQNt - totCa_SRrel + KmCSQN
        c = (-KmCSQN) * totCa_SRrel
        ' Same quadratic, with calsequestrin in the release compartment.
        Caf_SRrel = (-b + Math.Sqrt(b * b - 4 * a * c)) / (2 * a)
    End Sub
    '-------------------------------------------
    Sub NernstGHK()
        'Calculate Nernst potential for Na, K and Ca
        ENa = 26.725757487819564 * Math.Log(Nae / Nai)
        EK = 26.725757487819564 * Math.Log(Ke / Ki)
        ECa = 13.362878743909782 * Math.Log(Cae / Caf_cyt)
        ENaCa = 3 * ENa - 2 * ECa
        ENaK = -200
        ' <<<<<<<<<< GHK current Calculation >>>>>>>>>>>
        Denominator = 1 - Math.Exp(-Vm / 13.362878743909782)
        If Denominator = 0.0 Then
            CaCF = 1
        Else
            CaCF = (Vm / 13.362878743909782) / Denominator
        End If
        ' CaCF is positive when Caf_cyt exceeds Cae*exp(-Vm/13.36). At Vm = 0 it is Caf_cyt - Cae,
        ' so with more Ca outside, the Ca share of each current is negative (inward).
        CaCF = CaCF * (Caf_cyt - (Cae * Math.Exp(-Vm / 13.362878743909782)))
        Denominator = 1 - Math.Exp(-Vm / 26.725757487819564)
        If Denominator = 0.0 Then
            KCF = 1
        Else
            KCF = (Vm / 26.725757487819564) / Denominator
        End If
        KCF = KCF * (Ki - (Ke * Math.Exp(-Vm / 26.725757487819564)))

        ' Reuses the Denominator from the potassium step just above. It is the same divisor
        ' because Na and K are both monovalent, so no assignment to Denominator may come in
        ' between.
        If Denominator = 0.0 Then
            NaCF = 1
        Else
            NaCF = (Vm / 26.725757487819564) / Denominator
        End If
        NaCF = NaCF * (Nai - (Nae * Math.Exp(-Vm / 26.725757487819564)))
    End Sub
    '-------------------------------------------
    Sub MembraneCurrent()
        'Subroutine to calculate different membrane current
        calculateINa()
        calculateICaL()
        calculateICaT()
        calculateIst()
        calculateIha()
        calculateIK1()
        calculateIKr()
        calculateIKs()
        calculateIKto()
        calculateIKACh()
        calculateIKpl()
        calculateIbNSC()
        calculateIbCa()
        calculateIL_Ca()
        calculateIKATP()
        calculateNaK()
        calculateNaCa()
    End Sub
    '-------------------------------------------
    Sub Igapjunc(ByRef Igj As Double, ByVal gGap As Double, ByVal Vma As Double, ByVal Vmb As Double, ByVal Ka As Double, ByVal Kb As Double)
        ' Ka and Kb must be positive. E is the K Nernst potential between the two sides, and the
        ' result is returned through Igj.
        Dim E As Double = 26.725757487819564 * Math.Log(Ka / Kb)
        Igj = gGap * (Vma - Vmb + E)
    End Sub
    Sub Iexternal(ByRef Iext As Double, ByVal igja As Double, ByVal igjb As Double)
        Iext = -igja + igjb
    End Sub
    '-------------------------------------------
    Sub MembranePotential()
        'Calculate Dynamics Membrane Potential
        'Cellular Leakage Current
        ILB = IKpl + Ibnsc + IbCa + IKATP + ILCCa
        'Total Membrane Current
        Itot = INa + IK1 + ICaL + IKr + IKs + ICaT + Ist + Iha + Ito + ILB + IKACh + INaK + INaCa
        ' Cm has no default, so it must be set before the first step. At zero, the Double division
        ' yields infinity or NaN rather than an exception.
        dVmdt = -(Itot + IextK + Ipip) / Cm
    End Sub
    '-------------------------------------------
    Sub SRCadynamics()
        'Subroutine to calculate SR Ca dynamics
        calculateSERCA()
        calculateSRCatransfer()
        calculateRyR()
        calculateSRCaleak()
    End Sub
    '-------------------------------------------
    Sub Contraction()
        'Subroutine to calculate contraction dynamics
        Tfree = 1 - TCa - TCaCB - TCB
        ' Gaussian in half-sarcomere length, equal to 1 at limithalf_SL. At half_SL = 0.97,
        ' 20*0.04 = 0.8 and exp(-0.8) gives 0.449.
        availableFrac = 1 / Math.Exp(EffectiveF * ((half_SL - limithalf_SL) ^ 2))
        Q1 = a1_TRP * Caf_cyt * Tfree - b1_TRP * TCa
        Q2 = a2_TRP * TCa * availableFrac - b2_TRP * TCaCB
        Q3 = a3_TRP * TCaCB - b3_TRP * Caf_cyt * TCB
        ' (dh_CBdt)^2 raises detachment with sliding speed in either direction.
        Q4 = a4_TRP * TCB + a5_TRP * (dh_CBdt ^ 2) * TCB
        Q5 = a5_TRP * (dh_CBdt ^ 2) * TCaCB
        '-----------------------------------
        dTCadt = Q1 - Q2
        dTCaCBdt = Q2 - Q3 - Q5
        dTCBdt = Q3 - Q4
        '==================================  
        tempf_CB = Af_CB * TRPNt * (TCaCB + TCB)
        ' x_SL is held fixed through the search, so half-sarcomere length and crossbridge strain
        ' change together.
        x_SL = half_SL - h_CB
        tempHalf_SL = half_SL
        ' Elastic force is zero at half_SL = ZeroForceEL (0.97) and grows with the fifth power of
        ' the distance from it.
        F_Ec = Kf_Ec * (ZeroForceEL - tempHalf_SL) ^ 5 + KfL_Ec * (ZeroForceEL - tempHalf_SL)
        F_CB = tempf_CB * h_CB
        ProductA = F_ext + F_Ec - F_CB
        ' When ProductA is exactly zero neither branch runs and Resolution keeps its previous
        ' value, but the loop then exits before using it.
        If ProductA > 0 Then
            Resolution = 0.000005
        End If
        If ProductA < 0 Then
            Resolution = -0.000005
        End If
        ' Do...Loop While runs the body at least once. Each pass moves h_CB by 5e-6 with x_SL
        ' fixed, so tempHalf_SL moves by the same amount. The loop stops at the first sign change
        ' of the force balance or once tempHalf_SL passes limithalf_SL. A gap of 0.001 in h_CB
        ' takes 200 passes, and no pass count bounds the loop.
        Do
            ProductB = ProductA
            If ProductB = 0 Then Exit Do
            h_CB = h_CB + Resolution
            tempHalf_SL = x_SL + h_CB
            If tempHalf_SL > limithalf_SL Then Exit Do
            F_Ec = Kf_Ec * (ZeroForceEL - tempHalf_SL) ^ 5 + KfL_Ec * (ZeroForceEL - tempHalf_SL)
            F_CB = tempf_CB * h_CB
            ProductA = F_ext + F_Ec - F_CB
        Loop While (ProductA * ProductB > 0)
        ' Relaxes h_CB toward limith_CB (0.005) at 1.2 per ms. The next step's Q4 and Q5 read this
        ' rate.
        dh_CBdt = (-SlidingRate * (h_CB - limith_CB))
        half_SL = tempHalf_SL
        ' Ca released by troponin (Q3, Q5) minus Ca bound (Q1), scaled by TRPNt. It returns to the
        ' cytosol through dtotCa_cytdt.
        CaTropC = TRPNt * (Q3 + Q5 - Q1)
    End Sub
    '-------------------------------------------
    Sub CellIonConc()
        'Subroutine to calculate change in cell ion concentrations
        IKnet = IK1 + IKr + IKpl - 2 * INaK + IstK + IKACh + IKATP + INa_K + ICaLK + IhaK + IKsK + ItoK + IbnscK + ILCCaK
        INanet = INa_Na + 3 * INaK + 3 * INaCa + ICaLNa + IstNa + IhaNa + ItoNa + IKsNa + IbnscNa + ILCCaNa
        ICanet = ICaLCa + ICaT + IbCa - 2 * INaCa
        ' 96.4867 is the Faraday constant per mmol, and 2 is the Ca valence. RyR release and SR
        ' leak add to the cytosol; the SERCA pump removes from it.
        dtotCa_cytdt = (-(ICanet - IrelRyR + IsrCaPup - IsrLeak) / 2 / Vi / 96.4867) + CaTropC
        dtotCa_SRreldt = (IsrTransfer - IrelRyR) / 2 / Vrel / 96.4867
        dCa_SRupdt = (IsrCaPup - IsrTransfer - IsrLeak) / 2 / Vup / 96.4867
        ' IextK enters only the K balance, matching its place in dVmdt.
        dKidt = (-(IKnet + IextK) / Vi / 96.4867)
        dNaidt = (-(INanet) / Vi / 96.4867)
    End Sub
    '-------------------------------------------'
    Sub ATPConc(ByVal dt As Double)
        'Subroutine to calculate change in ATP concentration
        ADP = NucleotideTotal - ATP
        ' The pump term is divided by 4: by 2 for the Ca charge and by 2 again, giving one ATP per
        ' two Ca. INaK is divided only by F and Vi, giving one ATP per unit of net charge.
        ' Production scales with ADP = NucleotideTotal - ATP.
        dATPdt = (alfaADP * effiADP * ADP) - ((INaK / 96.4867 / Vi) + (IsrCaPup / 96.4867 / 4 / Vi) + (0.4 * TCaCB * TRPNt))

        ' These per-step amounts repeat the consumption terms of dATPdt times dt. They are
        ' totalled here, separately from the ATP update in EulerMethod.
        ATPbyINaK = (INaK / 96.4867 / Vi) * dt 'Mmolar 
        ATPbyIsrCaPup = IsrCaPup / 96.4867 / 4 / Vi * dt 'Ca has a charge of +2

        ATPbyCntr = (0.4 * TCaCB * TRPNt) * dt

        SumATPbyPumps = SumATPbyPumps + ATPbyINaK + ATPbyIsrCaPup
        SumATPbyCntr = SumATPbyCntr + ATPbyCntr
        ' minL and maxL move only when half_SL passes them, so both must be seeded (for example to
        ' the starting half_SL) before the run.
        If (half_SL < minL) Then
            minL = half_SL
        End If
        If (half_SL > maxL) Then
            maxL = half_SL
        End If
    End Sub
    '<<<<<< SUBROUTINES FOR EACH CURRENT >>>>>>
    Sub calculateINa()
        'Na current Formulation
        'Closed to Open state of the channel
        kCO_Na = 1 / (0.1027 * Math.Exp(Vm / -8) + 0.25 * Math.Exp(Vm / -50))
        kOC_Na = 1 / (26 * Math.Exp(Vm / 17) + 0.02 * Math.Exp(Vm / 800))
        'Open to non-conducting state of the channel
        kOI_Na = 1 / (0.8 * Math.Exp(Vm / -400))
        kIO_Na = 0.0000875
        'inactive to recovered state of the channel
        kIR_Na = 1 / (1300 * Math.Exp(Vm / 20) + 0.04 * Math.Exp(Vm / 800))
        kRI_Na = 1 / (0.0001027 * Math.Exp(Vm / -8) + 5 * Math.Exp(Vm / -400))
        'recovered to closed state of the channel
        kCR_Na = 0.01 / (1 + kIO_Na * kOC_Na * kRI_Na / kOI_Na / kCO_Na / kIR_Na)
        kRC_Na = 0.01 - kCR_Na
        kusIf_Na = 1 / ((9 * (10 ^ 9)) * Math.Exp(Vm / 5) + 8000 * Math.Exp(Vm / 100))
        kusIb_Na = 1 / (0.014 * Math.Exp(Vm / -5) + 4000 * Math.Exp(Vm / -100))
        R_Na = 1 - C_Na - O_Na - I_Na  ' I: inactivated, O: opended, C: closed, R: recovered states of the channel
        dC_Nadt = kOC_Na * O_Na + kRC_Na * R_Na - (kCO_Na + kCR_Na) * C_Na
        dO_Nadt = kCO_Na * C_Na + kIO_Na * I_Na - (kOC_Na + kOI_Na) * O_Na
        dI_Nadt = kOI_Na * O_Na + kRI_Na * R_Na - (kIO_Na + kIR_Na) * I_Na
        dus_Nadt = kusIf_Na * (1 - us_Na) - kusIb_Na * us_Na
        INa_Na = PNa * NaCF * (O_Na * us_Na)
        INa_K = RGKNA * PNa * KCF * (O_Na * us_Na)
        INa = INa_Na + INa_K
    End Sub
    '---------------------------------------------
    Sub calculateICaL()
        'L-Type Calcium Current Formulation
        'Closed to Open state of the channel
        kvCO_CaL = 1 / (0.27 * Math.Exp((Vm - Vshift_CaL) / -5.9) + 1.5 * Math.Exp((Vm - Vshift_CaL) / -65))
        kOvC_CaL = 1 / (480 * Math.Exp((Vm - Vshift_CaL) / 7) + 2.2 * Math.Exp((Vm - Vshift_CaL) / 65))
        kOI_CaL = 0.004
        kIO_CaL = 0.001
        'inactive to recovered state of the channel
        kIR_CaL = 1 / (2200000 * Math.Exp((Vm - Vshift_CaL) / 7.4) + 11 * Math.Exp((Vm - Vshift_CaL) / 100))
        kRI_CaL = 1 / (0.0018 * Math.Exp((Vm - Vshift_CaL) / -7.4) + 2 * Math.Exp((Vm - Vshift_CaL) / -100))
        'recovered to closed state of the channel
        kvCR_CaL = 0.04 / (1 + kIO_CaL * kOvC_CaL * kRI_CaL / kOI_CaL / kvCO_CaL / kIR_CaL)
        kRvC_CaL = 0.04 - kvCR_CaL
        'This equation is for slow voltage-dependent inactivation only
        kslowf_CaL = 1 / (250000 * Math.Exp(Vm / 9) + 58 * Math.Exp(Vm / 65))
        kslowb_CaL = 1 / (1800 * Math.Exp(Vm / -14) + 66 * Math.Exp(Vm / -65))
        R_CaL = 1 - vC_CaL - O_CaL - I_CaL
        dvC_CaLdt = kOvC_CaL * O_CaL + kRvC_CaL * R_CaL - (kvCO_CaL + kvCR_CaL) * vC_CaL
        dO_CaLdt = kIO_CaL * I_CaL + kvCO_CaL * vC_CaL - (kOI_CaL + kOvC_CaL) * O_CaL
        dI_CaLdt = kRI_CaL * R_CaL + kOI_CaL * O_CaL - (kIR_CaL + kIO_CaL) * I_CaL
        Denominator = 1 - Math.Exp(-Vm / 13.362878743909782)
        ' Covers Vm exactly zero, where the GHK quotient would be 0/0.
        If Denominator = 0.0 Then
            SingleICaL = 0.005063 * Cae * 12.63
        Else
            SingleICaL = (0.005063 * Cae * Vm * Math.Exp(-Vm / 13.362878743909782)) / Denominator
        End If
        ' While the channel is open, the binding site sees cytosolic free Ca plus 0.22 times the
        ' single-channel flux. The U and C transitions use this value weighted by O_CaL.
        srkCabindsite = Caf_cyt + 0.22 * SingleICaL
        kCU_CaL = 0.143
        kUC_CaL = 0.35
        kCCaUCa_CaL = 0.0003
        kUCaCCa_CaL = 0.35
        kCCCa_CaL = 6.954
        ' kUCaU_CaL below is derived from these constants, with kUUCa_CaL set equal to kCCCa_CaL,
        ' so the U-UCa-CCa-C cycle keeps equal forward and reverse rate products. Changing any of
        ' them changes kUCaU_CaL.
        kCCaC_CaL = 0.0042
        'On/Off Rate Constant for Ca attaching to the fast inactivation gate (109/Ms).
        kUUCa_CaL = kCCCa_CaL
        'Fast Inactivation Rate Constant (1/ms).

        kUCaU_CaL = kCCaC_CaL * kCU_CaL * kUCaCCa_CaL / kUC_CaL / kCCaUCa_CaL
        ' Reverse Fast Inactivation Rate Constant (1/ms).
        CCa_CaL = 1 - U_CaL - UCa_CaL - cC_CaL
        ' Fraction of Ca Channels in C-Ca State.
        dU_CaLdt = kCU_CaL * cC_CaL + kUCaU_CaL * UCa_CaL - (kUC_CaL + kUUCa_CaL * (srkCabindsite * O_CaL + Caf_cyt * (1 - O_CaL))) * U_CaL
        ' Change in U-type Gating Variable (1/ms) in R-U-UCa-CCa-C Model.
        dUCa_CaLdt = kUUCa_CaL * (srkCabindsite * O_CaL + Caf_cyt * (1 - O_CaL)) * U_CaL + kCCaUCa_CaL * CCa_CaL - (kUCaU_CaL + kUCaCCa_CaL) * UCa_CaL
        ' Change in UCa-type Gating Variable (1/ms) in R-U-UCa-CCa-C Model.
        dcC_CaLdt = kUC_CaL * U_CaL + kCCaC_CaL * CCa_CaL - (kCU_CaL + kCCCa_CaL * (srkCabindsite * O_CaL + Caf_cyt * (1 - O_CaL))) * cC_CaL
        ' Change in C-type Gating Variable (1/ms) in R-U-UCa-CCa-C Model.
        dus_CaLdt = kslowf_CaL * (1 - us_CaL) - kslowb_CaL * us_CaL
        ' Exponential Voltage- and Time-dependent Inactivation Variable (Dimensionless).
        PCaL = 960 * fPCaL
        ' Permeamility of CaL Channel (m/s).
        ICaLCainf = 2 * PCaL * CaCF
        'ICaLCa at Steady State.
        ICaLKinf = RCaLK * PCaL * KCF
        'ICaLK at Steady State.
        ICaLNainf = RCaLNa * PCaL * NaCF
        'ICaLNa at Steady State.
        ICaLCa = ICaLCainf * (O_CaL * (U_CaL + UCa_CaL) * us_CaL)
        ' Ca Part of L-type Calcium Current (amp/F).
        ICaLK = ICaLKinf * (O_CaL * (U_CaL + UCa_CaL) * us_CaL)
        ' K Part of L-type Calcium Current (amp/F).
        ICaLNa = ICaLNainf * (O_CaL * (U_CaL + UCa_CaL) * us_CaL)
        ' Na Part of L-type Calcium Current (amp/F).
        ICaL = ICaLCa + ICaLK + ICaLNa
        ' L-type Calcium Current (amp/F).
    End Sub
    '-----------------------------------------
    Sub calculateICaT()
        ' T-Type Calcium Current Formulation.
        dalfa_CaT = 1 / (0.019 * Math.Exp(Vm / -5.6) + 0.82 * Math.Exp(Vm / -250))
        ' Voltage-dependent Activation Rate of CaT Channels (1/ms).
        dbeta_CaT = 1 / (40 * Math.Exp(Vm / 6.3) + 1.5 * Math.Exp(Vm / 10000))
        '--- The way using alfa and beta is not understandabl---'
        falfa_CaT = 1 / (62000 * Math.Exp(Vm / 10.1) + 30 * Math.Exp(Vm / 3000))
        ' Voltage-dependent Inactivation Rate of CaT Channels (1/ms).
        fbeta_CaT = 1 / (0.0006 * Math.Exp(Vm / -6.7) + 1.2 * Math.Exp(Vm / -25))
        ' Voltage-dependent Inactivation Rate of CaT Channels (1/ms).
        dd_CaTdt = dalfa_CaT * (1 - d_CaT) - dbeta_CaT * d_CaT
        ' CaT Channel Activation Variable (Dimensionless).
        df_CaTdt = falfa_CaT * (1 - f_CaT) - fbeta_CaT * f_CaT
        ' CaT Channel Inactivation Variable (Dimensionless).
        ICaTInf = 2 * PCaT * CaCF
        ' Maximal Ca Ion Current (amp/F).
        ICaT = ICaTInf * d_CaT * f_CaT
        ' Final Form of CaT Equation (amp/F).
    End Sub
    '-----------------------------------------
    Sub calculateIst()
        ' Transient Outward Current formulation.
        alfad_st = 1 / (0.15 * Math.Exp((Vm - vShift_st) / -11) + 0.2 * Math.Exp((Vm - vShift_st) / -700))
        ' Voltage-dependent Rate Constant Alfad(1/ms).
        betad_st = 1 / (16 * Math.Exp((Vm - vShift_st) / 8) + 15 * Math.Exp((Vm - vShift_st) / 50))
        ' Voltage-dependent Rate Constant Betad(1/ms).
        alfaf_st = 1 / (3100 * Math.Exp((Vm - vShift_st) / 13) + 700 * Math.Exp((Vm - vShift_st) / 70))
        ' Voltage-dependent Rate Constant Alfaf(1/ms).
        betaf_st = 1 / (95 * Math.Exp((Vm - vShift_st) / -10) + 50 * Math.Exp((Vm - vShift_st) / -700)) + Caf_cyt * 2.5 / (1 + Math.Exp(Vm / -5))
        ' Voltage-dependent Rate Constant Betaf(1/ms).
        alfaus_st = 1 / (400000 * Math.Exp(Vm / 9) + 60 * Math.Exp(Vm / 65))
        ' Voltage-dependent Rate Constant Alfaus(1/ms).
        betaus_st = 1 / (700 * Math.Exp(Vm / -14) + 60 * Math.Exp(Vm / -65))
        ' Voltage-dependent Rate Constant Betaus(1/ms).
        dd_stdt = alfad_st * (1 - d_st) - betad_st * d_st
        df_stdt = alfaf_st * (1 - f_st) - betaf_st * f_st
        dus_stdt = alfaus_st * (1 - us_st) - betaus_st * us_st
        IstNainf = PstNa * NaCF
        ' Maximum Na Ion Current at Steady State (amp/F).
        IstKinf = RstK * PstNa * KCF
        ' Maximum K Ion Current at Steady State (amp/F).
        IstNa = IstNainf * (d_st * f_st * us_st)
        ' Na Ion Part of Transient Outward Current (amp/F).
        IstK = IstKinf * (d_st * f_st * us_st)
        ' K Ion Part of Transient Outward Current (amp/F).
        Ist = IstNa + IstK
        ' Transient Outward Current (amp/F).
    End Sub
    '-----------------------------------------------
    Sub calculateIha()
        'Sinoatrial Tissue Pacemaker Current Formulation.
        alfaf_ha = 1 / (3500 * Math.Exp((Vm - vshift_ha) / 16.8) + 0.3 * Math.Exp((Vm - vshift_ha) / 400))
        ' Forward Rate Constant From Open to Close States (1/ms).
        betaf_ha = 1 / (4 * Math.Exp((Vm - vshift_ha) / -14) + 2 * Math.Exp((Vm - vshift_ha) / -400))
        ' Backward Rate Constant From Open to Close States (1/ms).
        myuf_ha = 1 / (45000000 * Math.Exp((Vm - vshift_ha) / 8) + 500 * Math.Exp((Vm - vshift_ha) / 200))
        ' Forward Rate Constant From Close 1 to Close 2 States (1/ms).
        Lamdaf_ha = 1 / (10.5 * Math.Exp((Vm - vshift_ha) / -16.4) + 0.4 * Math.Exp((Vm - vshift_ha) / -400))
        ' Backward Rate Constant From Close 1 to Close 2 States (1/ms).
        dC1_hadt = Lamdaf_ha * C2_ha - myuf_ha * C1_ha
        dC2_hadt = myuf_ha * C1_ha + betaf_ha * O1_ha - (Lamdaf_ha + alfaf_ha) * C2_ha
        dO1_hadt = alfaf_ha * C2_ha + betaf_ha * O2_ha - (betaf_ha + alfaf_ha) * O1_ha
        ' (1 - C1 - C2 - O1 - O2) is a fifth state kept implicit. pO_ha = 1 - C1 - C2 counts O1,
        ' O2 and that state as conducting.
        dO2_hadt = alfaf_ha * O1_ha + betaf_ha * (1 - C1_ha - C2_ha - O1_ha - O2_ha) - (alfaf_ha + betaf_ha) * O2_ha
        pO_ha = 1 - C1_ha - C2_ha
        IhaK = PKha * KCF * pO_ha
        IhaNa = PNaha * NaCF * pO_ha
        Iha = IhaNa + IhaK
    End Sub
    Sub calculateIK1()
        'IK1 Formulation
        aKspm_K1 = 1 / (8000 * Math.Exp((Vm - EK - 97) / 8.5) + 7 * Math.Exp((Vm - EK - 97) / 300))
        bkspm_K1 = 1 / (0.00014 * Math.Exp((Vm - EK - 97) / -9.1) + 0.2 * Math.Exp((Vm - EK - 97) / -500))
        myu_Mg = 0.75 * Math.Exp(0.035 * (Vm - EK - 10)) / (1 + Math.Exp(0.015 * (Vm - EK - 140)))
        lamda_Mg = 3 * Math.Exp(-0.048 * (Vm - EK - 10)) * (1 + Math.Exp(0.064 * (Vm - EK - 38))) / (1 + Math.Exp(0.03 * (Vm - EK - 70)))
        ' fracB and fracO always sum to 1.
        fracB = myu_Mg / (myu_Mg + lamda_Mg)
        fracO = lamda_Mg / (myu_Mg + lamda_Mg)
        dO_K1dt = aKspm_K1 * (1 - O_K1) - bkspm_K1 * O_K1 * (fracO ^ 4)
        ' Overwrites the field default on each call. Ke = 5.4 gives 0.1; Ke = 10.8 gives 0.1 *
        ' 2^0.4 = 0.132.
        GIK1 = 0.1 * ((Ke / 5.4) ^ 0.4)
        ' IK1 is Single, so the result is rounded to about seven significant digits. The same
        ' holds for ICaT, IstKinf, IKsK, Lamdaf_ha and kOI_RyR.
        IK1 = GIK1 * (Vm - EK) * (fracO ^ 4 + (8 / 3) * (fracO ^ 3) * fracB + 2 * (fracO ^ 2) * (fracB ^ 2)) * O_K1
    End Sub
    '-----------------------------------------------
    Sub calculateIKs()
        'Slow Inward Rectifier Tail Current Formulation.
        alfav_Ks = 1 / (85 * Math.Exp(Vm / -10.5) + 370 * Math.Exp(Vm / -62))
        ' Voltage-dependent Time Constant Alfaav(1/ms).
        betav_Ks = 1 / (1450 * Math.Exp(Vm / 20) + 260 * Math.Exp(Vm / 100))
        ' Voltage-dependent Time Constant Alfaav(1/ms).
        alfac_Ks = Caf_cyt * 3.7
        ' Other Voltage-dependent Time Constant Alfaac(1/ms) of IKs Channels.
        betac_Ks = 0.004444
        ' Constant Time Constant Betaac (1/ms) of IKs Channels.
        dy1_Ksdt = alfav_Ks * (1 - y1_Ks) - betav_Ks * y1_Ks
        ' IKs Gating Variable for Activation Process, V-dependent (Dimensionless).
        dy2_Ksdt = alfac_Ks * (1 - y2_Ks) - betac_Ks * y2_Ks
        ' IKs Gating Variable for Inactivation Process, [Ca]i-dependent (Dimensionless).
        IKsK = PIKsK * KCF * (y1_Ks ^ 2) * (0.9 * y2_Ks + 0.1)
        ' K Ion Part of the IKs Current (amp/F).
        IKsNa = RGIKsNa * PIKsK * NaCF * (y1_Ks ^ 2) * (0.9 * y2_Ks + 0.1)
        ' Na Ion Part of the IKs Current (amp/F).
        IKs = IKsK + IKsNa
        ' Final Form of Slow Inward Rectifier Current (amp/F).
    End Sub
    '-------------------------------------------
    Sub calculateIKto()
        'Transient Outward Current, IKto, Formulation
        alfa1_Kto = 1 / (11 * Math.Exp(Vm / -28) + 0.2 * Math.Exp(Vm / -400))
        ' Forward Voltage-dependent Rate constant, alfa1(1/ms), of y1_Kto Gating Variable.
        beta1_Kto = 1 / (4.4 * Math.Exp(Vm / 16) + 0.2 * Math.Exp(Vm / 500))
        ' Backward Voltage-dependent Rate constant, beta1(1/ms), of y1_Kto Gating Variable.
        alfa2_Kto = 0.0038 * Math.Exp((Vm + 13.5) / -11.3) / (1 + 0.051335 * Math.Exp((Vm + 13.5) / -11.3))
        ' Forward Voltage-dependent Rate constant, alfa2(1/ms), of y2_Kto Gating Variable.
        beta2_Kto = 0.0038 * Math.Exp((Vm + 13.5) / 11.3) / (1 + 0.067083 * Math.Exp((Vm + 13.5) / 11.3))
        ' Backward Voltage-dependent Rate constant, beta2(1/ms), of y1_Kto Gating Variable.
        dy1_Ktodt = alfa1_Kto * (1 - y1_Kto) - beta1_Kto * y1_Kto
        dy2_Ktodt = alfa2_Kto * (1 - y2_Kto) - beta2_Kto * y2_Kto
        ItoK = PK_Kto * KCF * ((y1_Kto ^ 3) * y2_Kto)
        ' Portion of K+ Current Passing Through Kto Channels at Steady State (amp/F).
        ItoNa = PNa_Kto * NaCF * ((y1_Kto ^ 3) * y2_Kto)
        ' Portion of Na+ Current Passing Through Kto Channels at Steady State (amp/F).
        Ito = ItoK + ItoNa
        ' Transient Outward Current, IKto(amp/F).
    End Sub
    '-------------------------------------------
    Sub calculateIKACh()
        'ACh-dependent K Current Formulation
        If ACh = 0 Then
            alfa_ACh = 0.0002475
        Else
            alfa_ACh = 0.01232 / (1 + 0.0042 / ACh) + 0.0002475
        End If
        ' Voltage-dependent Activation Variable (1/ms).
        beta_ACh = 0.01 * Math.Exp(0.0133 * (Vm + 40))
        ' Voltage-dependent Deactivation Variable (1/ms).
        dO_AChdt = alfa_ACh * (1 - O_ACh) - beta_ACh * O_ACh
        ' ACh-dependent K Channels Gating Variable (Dimensionless).
        IKACh = GKACh * (Vm - EK) / (1 + Math.Exp((Vm + 20) / 20)) * O_ACh
    End Sub
    '-----------------------------------------------
    Sub calculateIKr()
        'Rapid Inward Rectifier Current, IKr, Formulation
        GKr = 0.11 * Math.Pow(Ke / 5.4, 0.2)
        ' IKr Maximal Conductance (nS/pF).
        alfay1_Kr = 1 / (20 * Math.Exp(Vm / -11.5) + 5 * Math.Exp(Vm / -300))
        ' Forward Voltage-dependent Rate constant, alfay1(1/ms), of y1_Kr Gating Variable.
        betay1_Kr = 1 / (160 * Math.Exp(Vm / 28) + 200 * Math.Exp(Vm / 1000)) + 1 / (2500 * Math.Exp(Vm / 20))
        ' Backward Voltage-dependent Rate constant, betay1(1/ms), of y1_Kr Gating Variable.
        alfay2_Kr = 1 / (200 * Math.Exp(Vm / -13) + 20 * Math.Exp(Vm / -300))
        ' Forward Voltage-dependent Rate constant, alfay2(1/ms), of y2_Kr Gating Variable.
        betay2_Kr = 1 / (1600 * Math.Exp(Vm / 28) + 2000 * Math.Exp(Vm / 1000)) + 1 / (10000 * Math.Exp(Vm / 20))
        ' Backward Voltage-dependent Rate constant, betay2(1/ms), of y2_Kr Gating Variable.
        alfay3_Kr = 1 / (10 * Math.Exp(Vm / 17) + 2.5 * Math.Exp(Vm / 300))
        ' Forward Voltage-dependent Rate constant, alfay3(1/ms), of y3_Kr Gating Variable.
        betay3_Kr = 1 / (0.35 * Math.Exp(Vm / -17) + 2 * Math.Exp(Vm / -150))
        ' Backward Voltage-dependent Rate constant, betay3(1/ms), of y3_Kr Gating Variable.
        dy1_Krdt = alfay1_Kr * (1 - y1_Kr) - betay1_Kr * y1_Kr
        ' IKr Fast Component Gating Variable for Activation Process (Dimensionless).
        dy2_Krdt = alfay2_Kr * (1 - y2_Kr) - betay2_Kr * y2_Kr
        ' IKr Slow Component Gating Variable for Activation Process (Dimensionless).
        dy3_Krdt = alfay3_Kr * (1 - y3_Kr) - betay3_Kr * y3_Kr
        ' IKr Gating Variable for Inactivation Process (Dimensionless).
        IKr = GKr * Cm * (Vm - EK) * (0.6 * y1_Kr + 0.4 * y2_Kr) * y3_Kr
        ' Rapid Inward Rectifier Current (uamp/pF).
    End Sub
    '-------------------------------------------------
    Sub calculateIKATP()
        'Physiological Concentrations of ATP- and ADP-dependent K Currents
        rKATP = 23.6 * Math.Pow(Ke, 0.24) / 1000
        ' ATP block: ATP = 0.1 halves the current, and ATP = 1 leaves 1/101 of it.
        IKATP = N_KATP * PoK_ATP * rKATP * (Vm - EK) / (1 + Math.Pow(ATP / 0.1, 2))
    End Sub
    '------------------------------------------------
    Sub calculateNaK()
        ' Na+-K+ ATPase Formulation
        proPiNa = 1 / (1 + (KmNaintNaK / Nai) ^ nHNaNaK * (1 + (Ki / KmKkintNaK) ^ nHKkNaK))
        ' Proportion of Na Channels at the Inside Locked Configuration (Dimensionless).
        proPiKk = 1 / (1 + (KmKkintNaK / Ki) ^ nHKkNaK * (1 + (Nai / KmNaintNaK) ^ nHNaNaK))
        ' Proportion of K Channels at the Inside Locked Configuration (Dimensionless).
        Naeff = Nae * Math.Exp(-ramdaNaK * Vm / 26.725757487819564)
        proPeNa = 1 / (1 + (KmNaextNaK / Naeff) ^ nHNaNaK * (1 + (Ke / KmKkextNaK) ^ nHKkNaK))
        ' Proportion of Na Channels at the Outside Locked Configuration (Dimensionless).
        proPeKk = 1 / (1 + (KmKkextNaK / Ke) ^ nHKkNaK * (1 + (Naeff / KmNaextNaK) ^ nHNaNaK))
        ' Proportion of K Channels at the Outside Locked Configuration (Dimensionless).
        alfa_NaK = k2_NaK * proPeNa + k4_NaK * proPeKk
        ' 1/(1 + KmATPNaK/ATP) needs ATP > 0, which the floor in EulerMethod keeps after each
        ' step. ATP = 0.094 halves the first term.
        beta_NaK = k1_NaK * proPiNa * (1 / (1 + KmATPNaK / ATP)) + k3_NaK * proPiKk
        dPXi_NaKdt = alfa_NaK * (1 - PXi_NaK) - beta_NaK * PXi_NaK
        ' Net of forward and reverse transitions, so INaK can change sign.
        INaK = INaKMax * (k1_NaK * proPiNa * PXi_NaK - k2_NaK * proPeNa * (1 - PXi_NaK))
    End Sub
    '----------------------------------------
    Sub calculateNaCa()
        ' Na+/Ca++ Exchanger Current (NaCa) Formulation
        PNaO = 1 / (1 + (KNaO / Nae) ^ 3 * (1 + Cae / KCaO))
        ' Permeability to Na at the Outside (Dimensionless).
        PNaI = 1 / (1 + (KNaI / Nai) ^ 3 * (1 + Caf_cyt / KCaI))
        ' Permeability to Na at the Inside (Dimensionless).
        PCaO = 1 / (1 + (KCaO / Cae) * (1 + (Nae / KNaO) ^ 3))
        ' Permeability to Ca at the Outside (Dimensionless).
        PCaI = 1 / (1 + KCaI / Caf_cyt * (1 + (Nai / KNaI) ^ 3))
        ' Permeability to Ca at the Inside (Dimensionless).
        k1_NaCa = Math.Exp((partition * Vm / 26.725757487819564)) * PNaI
        ' Closed Inward to Open State Transfer Rate Constant (1/ms).
        k2_NaCa = Math.Exp(((partition - 1) * Vm / 26.725757487819564)) * PNaO
        ' Open to Closed Outward State Transfer Rate Constant (1/ms).
        k3_NaCa = PCaI
        ' Closed Inward to Open State Transfer Rate Constant (1/ms).
        k4_NaCa = PCaO
        ' Open to Closed Outward State Transfer Rate Constant (1/ms).
        alfa_NaCa = k2_NaCa + k4_NaCa
        beta_NaCa = k1_NaCa + k3_NaCa
        dPXi_NaCadt = alfa_NaCa * (1 - PXi_NaCa) - beta_NaCa * PXi_NaCa
        ' Open Probability of the Channel (Dimensionless).
        INaCa = IMax_NaCa * (k1_NaCa * PXi_NaCa - k2_NaCa * (1 - PXi_NaCa))
        ' Na+/Ca++ Exchanger Current (amp/F).
    End Sub
    '---------------------------------------------
    Sub calculateSERCA()
        'Sarcoplasmic Reticulum Ca Pump (SERCA2A) Current, IsrCaPup, Formulation
        PXo_CaP = 1 / (1 + (KmsrCaPcp / Caf_cyt))
        'Open Probability of the Transporter's Cytoplasmic Side (Dimensionless).
        Xi_CaP = 1 / (1 + (KmsrCaPup / Ca_SRup))
        'Open Probability of the Transporter's SR Side (Dimensionless).
        k1_CaP = k_srCaP * Xi_CaP
        ' Xi_CaP divides by Ca_SRup and PXo_CaP by Caf_cyt, so both must be nonzero.
        k2_CaP = PXo_CaP
        k3_CaP = 1 - Xi_CaP
        k4_CaP = k_srCaP * (1 - PXo_CaP)
        alfa_CaP = k2_CaP + k4_CaP
        ' The ATP factor needs ATP > 0, as in calculateNaK.
        beta_CaP = k1_CaP + k3_CaP * (1 / (1 + KmATP_CaP / ATP))
        dPXi_CaPdt = alfa_CaP * (1 - PXi_CaP) - beta_CaP * PXi_CaP
        IsrCaPup = IsrCaPupMax * (k2_CaP * (1 - PXi_CaP) - k1_CaP * PXi_CaP)
        'SERCA2A Pump Current (amp/F)
    End Sub
    '-------------------------------------------
    Sub calculateRyR()
        'Ca Release from RyR, IrelRyR, Formulation
        kCO_RyR = (SingleICaL * O_CaL * (U_CaL + UCa_CaL) * us_CaL * ActivationFactorRyR) + (280000 * (Caf_cyt ^ 2))
        ' Maximum Rate of Transition from Closed to Open State (1/ms) in Ryanodine Receptor Channels.
        kOI_RyR = 0.08 / (1 + 0.36 / Caf_SRrel)
        ' Rate of Transition from Open to Inactivated State (1/ms) in Ryanodine Receptor Channels.
        kIC_RyR = (Caf_SRrel ^ 2) * 0.000377
        ' Rate of Transition from Inactivated to Closed State (1/ms) in Ryanodine Receptor Channels.
        kCI_RyR = 0.000849
        ' Rate of Transition from Closed to Inactivated State (1/ms) in Ryanodine Receptor Channels.
        dC_RyRdt = kIC_RyR * (1 - C_RyR - O_RyR) - (kCI_RyR + kCO_RyR) * C_RyR
        ' Change in RyR C-Type Gating Variable (Dimensionless).
        dO_RyRdt = kCO_RyR * C_RyR - kOI_RyR * O_RyR
        ' Change in RyR O-Type Gating Variable (Dimensionless).
        IrelRyR = (Caf_SRrel - Caf_cyt) * PRyR * O_RyR
    End Sub
    '------------------------------------------
    Sub calculateSRCatransfer()
        'Ca Transfer from Ca-Up to Ca-Release Nonuniform Compartments Formulation
        IsrTransfer = AsrTransfer * (Ca_SRup - Caf_SRrel)
    End Sub
    '-------------------------------------------
    Sub calculateSRCaleak()
        'Ca Leakage from SR into Cytosol Formulation
        IsrLeak = GsrLeak * (Ca_SRup - Caf_cyt)
    End Sub
    '-------------------------------------------
    Sub calculateIKpl()
        P_Kpl = 0.007
        ' Avoids 0/0 when Vm is exactly -3, where the quotient tends to 13.
        If Vm = -3 Then
            IKpl = P_Kpl * KCF * 13.0077
        Else
            IKpl = P_Kpl * KCF * (Vm + 3) / (1 - Math.Exp(-(Vm + 3) / 13))
        End If
    End Sub
    '-------------------------------------------
    Sub calculateIbNSC()
        '  Best for spontaneously beating cells 
        IbnscNa = P_bnscNa * sfbNSC * NaCF
        IbnscK = P_bnscK * sfbNSC * KCF
        Ibnsc = IbnscNa + IbnscK
    End Sub
    '-------------------------------------------
    Sub calculateIbCa()
        IbCa = 2 * P_bCa * CaCF
    End Sub
    '-------------------------------------------
    Sub calculateIL_Ca()
        ' Hill factor of order 3 with half activation at Caf_cyt = 0.0012. Caf_cyt = 0 gives an
        ' infinite ratio and a factor of 0 rather than an error.
        ILCCaNa = PLCCa * NaCF / (1 + (0.0012 / Caf_cyt) ^ 3)
        ILCCaK = PLCCa * KCF / (1 + (0.0012 / Caf_cyt) ^ 3)
        ILCCa = ILCCaNa + ILCCaK
    End Sub
    '-------------------------------------------
    Sub Energy()
        ' The net factor is Vi*48/1000. SumATPbyCntr = 1 with Vi = 2513.25 gives 120.636.
        CellENGfromSumATPbyCntr = SumATPbyCntr * Vi / 1.0E+15 * 48 * 1.0E+12

    End Sub
    '-------------------------------------------
    Sub EulerMethod(ByVal dt As Double)
        ' Use the derivatives for update the variables using Euler method
        Vm = Vm + dVmdt * dt

        us_Na = us_Na + dus_Nadt * dt
        C_Na = C_Na + dC_Nadt * dt
        O_Na = O_Na + dO_Nadt * dt
        I_Na = I_Na + dI_Nadt * dt

        us_CaL = us_CaL + dus_CaLdt * dt
        vC_CaL = vC_CaL + dvC_CaLdt * dt
        O_CaL = O_CaL + dO_CaLdt * dt
        I_CaL = I_CaL + dI_CaLdt * dt
        U_CaL = U_CaL + dU_CaLdt * dt
        UCa_CaL = UCa_CaL + dUCa_CaLdt * dt
        cC_CaL = cC_CaL + dcC_CaLdt * dt

        d_CaT = d_CaT + dd_CaTdt * dt
        f_CaT = f_CaT + df_CaTdt * dt

        d_st = d_st + dd_stdt * dt
        f_st = f_st + df_stdt * dt
        us_st = us_st + dus_stdt * dt

        C1_ha = C1_ha + dC1_hadt * dt
        C2_ha = C2_ha + dC2_hadt * dt
        O1_ha = O1_ha + dO1_hadt * dt
        O2_ha = O2_ha + dO2_hadt * dt

        O_K1 = O_K1 + dO_K1dt * dt

        y1_Kr = y1_Kr + dy1_Krdt * dt
        y2_Kr = y2_Kr + dy2_Krdt * dt
        y3_Kr = y3_Kr + dy3_Krdt * dt

        y1_Ks = y1_Ks + dy1_Ksdt * dt
        y2_Ks = y2_Ks + dy2_Ksdt * dt

        y1_Kto = y1_Kto + dy1_Ktodt * dt
        y2_Kto = y2_Kto + dy2_Ktodt * dt

        O_ACh = O_ACh + dO_AChdt * dt

        PXi_NaCa = PXi_NaCa + dPXi_NaCadt * dt
        PXi_NaK = PXi_NaK + dPXi_NaKdt * dt
        PXi_CaP = PXi_CaP + dPXi_CaPdt * dt

        C_RyR = C_RyR + dC_RyRdt * dt
        O_RyR = O_RyR + dO_RyRdt * dt

        totCa_cyt = totCa_cyt + dtotCa_cytdt * dt
        totCa_SRrel = totCa_SRrel + dtotCa_SRreldt * dt
        Ca_SRup = Ca_SRup + dCa_SRupdt * dt
        Ki = Ki + dKidt * dt
        Nai = Nai + dNaidt * dt

        TCa = TCa + dTCadt * dt
        TCaCB = TCaCB + dTCaCBdt * dt
        TCB = TCB + dTCBdt * dt

        ' Adds the relaxation rate on top of the change already made by the force-balance search
        ' in Contraction.
        h_CB = h_CB + dh_CBdt * dt

        ATP = ATP + dATPdt * dt
        ' The floor keeps ATP positive for the divisions in calculateNaK, calculateSERCA and
        ' calculateIKATP.
        If ATP < 0.0001 Then ATP = 0.0001
    End Sub
End Class
