''' <summary>
''' Holds every state variable, rate constant, current and parameter of one cell model as public
''' fields, and advances that state by forward Euler steps. Each step, the caller runs
''' Preparedydt(dt) to compute derivatives from the current state, then EulerMethod(dt) to add each
''' derivative times dt to its variable. Preparedydt runs fixed stages in order: free Ca buffering,
''' then reversal potentials and GHK driving factors, then every membrane current and dVm/dt, then
''' SR Ca fluxes, contraction, ion-concentration derivatives and ATP balance. The stages pass
''' results only through shared fields, so each stage depends on fields written by the earlier ones.
''' Contraction also moves h_CB and half_SL directly while computing, and Energy converts the
''' accumulated crossbridge ATP use into energy on request.
''' </summary>
Public Class SACellmodel

    'Constant
    'PHDKK.comm
    'universal constants

    Public R As Double = 8.3143 'gas constant
    Public T As Double = 310.15 'absolute temperature
    Public F As Double = 96.4867 'Faraday constant
    ''' <summary>
    ''' With the initial R, T and F this is about 26.73, the voltage scale for monovalent ions in
    ''' the Nernst and GHK terms. It is computed once from the fields above at construction, so
    ''' later changes to R, T or F do not update it.
    ''' </summary>
    Public RTF As Double = R * T / F
    ''' <summary>
    ''' Half of RTF (about 13.36), the scale used for divalent Ca2+ in ECa, CaCF and SingleICaL.
    ''' </summary>
    Public RTF2 As Double = R * T / F / 2
    Public ATPenergy As Double = 48
    Public sumQ As Double = 0
    Public Nc As Integer = 80

    'SACell.comm
    'Cytoplasmic space

    Public originalCm As Double = 32
    Public originalGgap As Double = 90
    Public Vi As Double = 2513.25 'Cytosolic volume (uL/cm2)
    Public SRsaFactor As Double = 0.03
    ''' <summary>
    ''' Evaluated once at construction: 0.02 * 2513.25 * 0.03 = 1.50795. Changing Vi or SRsaFactor
    ''' afterwards leaves it unchanged.
    ''' </summary>
    Public Vrel As Double = 0.02 * Vi * SRsaFactor 'volume of junctional SR (uL/cm2)
    ''' <summary>
    ''' Evaluated once at construction: 0.05 * 2513.25 * 0.03 = 3.769875. It divides the NSR flux
    ''' balance in CellIonConc.
    ''' </summary>
    Public Vup As Double = 0.05 * Vi * SRsaFactor 'volume of SR releasable (uL/cm2)
    Public Cm As Double
    Public sfCm As Double
    Public Vm As Double
    Public dVmdt As Double
    Public previousVm As Double
    Public latestVm As Double
    Public detected As Boolean = False
    Public time_over20 As Double
    Public time_20 As Double
    Public ENa As Double 'nernst potentials
    Public EK As Double
    Public ECa As Double
    Public ENaCa As Double
    Public ENaK As Double
    Public KCF As Double
    Public NaCF As Double
    Public CaCF As Double

    Public Ke As Double
    Public Nae As Double
    Public Cae As Double
    Public newKe As Double
    Public newNae As Double
    Public newCae As Double
    Public Ki As Double
    Public Nai As Double
    Public dKidt As Double
    Public dNaidt As Double
    Public totCa_cyt As Double
    Public dtotCa_cytdt As Double
    Public Caf_cyt As Double

    Public Ca_SRup As Double
    Public dCa_SRupdt As Double
    Public Caf_SRrel As Double
    Public totCa_SRrel As Double
    Public dtotCa_SRreldt As Double

    Public SumCabyRyR As Double
    Public SumCabyICaL As Double

    Public Ggap As Double
    Public IgapK As Double
    Public IextK As Double
    Public Ipip As Double
    Public onset As Double
    Public offset As Double

    Public Itot As Double
    Public ICanet As Double
    Public IKnet As Double
    Public INanet As Double
    Public ILB As Double
    Public minL As Double
    Public maxL As Double
    Public length As Single
    Public ENGbyFLA As Double
    Public SumENGbyFLA As Double
    Public CellENGbyFLA As Double
    Public StepSL As Double
    Public N As Double
    Public Denomi As Double

    Public MaxINa As Double
    Public MaxICaL As Double
    Public MaxICaT As Double
    Public MaxIha As Double
    Public MaxI As Double
    Public MaxIK1 As Double
    Public MaxIKr As Double
    Public MaxIKs As Double
    Public MaxIst As Double
    Public MaxIto As Double
    Public MaxIKACh As Double
    Public MaxINaK As Double
    Public MaxINaCa As Double
    Public MaxIKATP As Double
    Public MaxILCCA As Double
    Public MaxItot As Double
    Public MaxIbNSC As Double
    Public MaxRateOfRise As Double
    Public DeltaItot As Double
    Public HR As Double

    Public Datasize As Long
    Public Nvar As Long = 71
    ''' <summary>
    ''' A VB array bound is the upper index, so this holds Nvar + 1 = 72 elements (0 to 71). The
    ''' size is fixed by Nvar's value at construction.
    ''' </summary>
    Public Mery(Nvar) As Double

    '* Memory size for the variableArray based on double
    Public MemorySize As Long = 400000
    Public EndAddress As Long

    ''' <summary>
    ''' 400001 elements (indices 0 to MemorySize), sized from MemorySize at construction.
    ''' </summary>
    Public LeadPotential(MemorySize) As Double

    Public temp As Double
    Public K As Integer
    Public maxtime(10) As Single 'The actual length of maxtime(10) can be specified only in module of form1.

    Public Denominator As Double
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
    Public EGTAf As Double
    Public TRPNf As Double
    Public CMDNf As Double
    Public CSQNf As Double
    Public Tfree As Double
    Public TCa As Double
    Public TCaCB As Double
    Public TCB As Double
    Public dTCadt As Double
    Public dTCaCBdt As Double
    Public dTCBdt As Double
    Public availableFrac As Double
    Public EffectiveF As Double = 20
    Public bias As Double = 3
    Public a1_TRP As Double = 39
    ''' <summary>
    ''' Like a4_TRP, a5_TRP and b2_TRP, this is scaled by bias once at construction (3 * 0.0013 =
    ''' 0.0039). Changing bias later does not rescale these rates.
    ''' </summary>
    Public a2_TRP As Double = bias * 0.0013
    Public a3_TRP As Double = 0.05
    Public a4_TRP As Double = bias * 0.04
    ''' <summary>
    ''' a5_TRP = 3 * 9000 = 27000. In Contraction it multiplies dh_CBdt squared, so crossbridge
    ''' detachment grows with sliding speed.
    ''' </summary>
    Public a5_TRP As Double = bias * 9000
    Public b1_TRP As Double = 0.05
    Public b2_TRP As Double = bias * 0.0013
    Public b3_TRP As Double = 1560
    Public Q1 As Double
    Public Q2 As Double
    Public Q3 As Double
    Public Q4 As Double
    Public Q5 As Double
    Public Q6 As Double
    Public half_SL As Double
    Public tempHalf_SL As Double
    ''' <summary>
    ''' Upper bound for the half-sarcomere length. Contraction stops its length search beyond this
    ''' value, and availableFrac peaks here.
    ''' </summary>
    Public limithalf_SL As Double = 1.17
    Public x_SL As Double
    Public h_CB As Double
    Public dh_CBdt As Double
    ''' <summary>
    ''' The elastic force F_Ec in Contraction is zero when the half-sarcomere length equals this
    ''' value. It is positive below this length and negative above it.
    ''' </summary>
    Public ZeroForceEL As Double = 0.97
    Public limith_CB As Double = 0.005
    Public SlidingRate As Double = 1.2
    Public Resolution As Double
    Public F_Ec As Double
    Public Kf_Ec As Double = 140000
    Public KfL_Ec As Double = 200
    Public F_CB As Double
    Public Af_CB As Double = 1800000
    Public F_ext As Double
    Public ProductA As Double
    Public ProductB As Double
    Public tempf_CB As Double
    Public CaTropC As Double
    Public ATP As Double
    Public dATPdt As Double
    Public ATPbyINaK As Double
    Public ATPbyIsrCaPup As Double
    Public ATPbyCntr As Double
    Public SumATPbyPumps As Double
    Public SumATPbyCntr As Double
    Public ADP As Double
    Public alfaADP As Double = 0.0015
    Public effiADP As Double = 1
    Public NucleotideTotal As Double = 5
    Public CellENGfromSumATPbyCntr As Double
    'SACellModel.vb
    'CONSTANTS
    'Fast sodium channel
    Public INa_Na As Double
    Public INa_K As Double
    Public INa As Double
    Public PNa As Double = 12
    Public RGKNA As Double = 0.1
    Public kCO_Na As Double  'Na channel state variables rate constants
    Public kOC_Na As Double
    Public kOI_Na As Double
    Public kIO_Na As Double
    Public kIR_Na As Double
    Public kRI_Na As Double
    Public kCR_Na As Double
    Public kRC_Na As Double
    Public kusIb_Na As Double
    Public kusIf_Na As Double
    Public C_Na As Double         'Na channel state variables
    Public dC_Nadt As Double
    Public O_Na As Double
    Public dO_Nadt As Double
    Public I_Na As Double
    Public dI_Nadt As Double
    Public R_Na As Double
    Public us_Na As Double
    Public dus_Nadt As Double

    'L-type calcium channel
    Public ICaL As Double
    Public PCaL As Double
    Public fPCaL As Double = 1
    Public ICaLCa As Double
    Public ICaLK As Double
    Public ICaLNa As Double
    Public ICaLCainf As Double     'Nernst CFs
    Public ICaLKinf As Double
    Public ICaLNainf As Double
    Public RCaLK As Double = 0.000733
    Public RCaLNa As Double = 0.000037
    Public SingleICaL As Double
    Public srkCabindsite As Double 'local Ca concentration near the inner mouth of LCC
    Public kOvC_CaL As Double
    Public kvCO_CaL As Double
    Public kIR_CaL As Double      'rate constants for voltage dependent inactivation transitions
    Public kRI_CaL As Double
    Public kOI_CaL As Double
    Public kIO_CaL As Double
    Public kvCR_CaL As Double
    Public kRvC_CaL As Double
    Public kslowb_CaL As Double
    Public kslowf_CaL As Double
    Public kCU_CaL As Double      'rate constants for Ca-dependent inactivation transitions
    Public kUC_CaL As Double
    Public kCCaUCa_CaL As Double
    Public kUCaCCa_CaL As Double
    Public kCCCa_CaL As Double
    Public kCCaC_CaL As Double
    Public kUUCa_CaL As Double
    Public kUCaU_CaL As Double
    Public Vshift_CaL As Double = 0
    Public vC_CaL As Double
    Public dvC_CaLdt As Double
    Public O_CaL As Double
    Public dO_CaLdt As Double
    Public I_CaL As Double
    Public dI_CaLdt As Double
    Public R_CaL As Double
    Public U_CaL As Double ' CaChannel State Variable
    Public dU_CaLdt As Double
    Public UCa_CaL As Double
    Public dUCa_CaLdt As Double
    Public cC_CaL As Double
    Public dcC_CaLdt As Double
    Public CCa_CaL As Double
    Public us_CaL As Double
    Public dus_CaLdt As Double

    'T-type calcium channel (Few-state model)
    Public ICaTInf As Double
    Public ICaT As Single
    Public PCaT As Double = 306
    Public dalfa_CaT As Double     ' dalfa......D1, falfa......D2
    Public dbeta_CaT As Double
    Public falfa_CaT As Double
    Public fbeta_CaT As Double
    Public d_CaT As Double
    Public dd_CaTdt As Double
    Public f_CaT As Double
    Public df_CaTdt As Double

    'Sustained channel (few-state modeling)
    Public Ist As Double
    Public IstNa As Double
    Public IstK As Double
    Public IstNainf As Double     'Nernst CFs
    Public PstNa As Double = 0.236
    Public IstKinf As Single
    Public RstK As Double = 0.585         'IstK/IstNa
    Public vShift_st As Double = 0
    Public alfad_st As Double
    Public betad_st As Double
    Public alfaf_st As Double
    Public betaf_st As Double
    Public alfaus_st As Double
    Public betaus_st As Double
    Public d_st As Double
    Public f_st As Double
    Public us_st As Double
    Public dd_stdt As Double
    Public df_stdt As Double
    Public dus_stdt As Double

    'Hyperpolarization-activated cation channel. (Few-state)
    Public Iha As Double
    Public IhaK As Double
    Public IhaNa As Double
    Public PKha As Double = 23.1858
    Public PNaha As Double = 5.463
    Public alfaf_ha As Double
    Public betaf_ha As Double
    Public myuf_ha As Double
    Public Lamdaf_ha As Single
    Public vshift_ha As Double = 0
    Public pO_ha As Double  'Open probability
    Public C1_ha As Double
    Public C2_ha As Double
    Public O1_ha As Double
    Public O2_ha As Double
    Public dC1_hadt As Double
    Public dC2_hadt As Double
    Public dO1_hadt As Double
    Public dO2_hadt As Double
    Public fracB As Double
    Public fracO As Double
    'New K1  (RDP98)
    Public GIK1 As Double = 0.1
    Public aKspm_K1 As Double
    Public bkspm_K1 As Double
    Public myu_Mg As Double
    Public lamda_Mg As Double

    Public O_K1 As Double
    Public dO_K1dt As Double

    Public IK1 As Single

    ' sustained outward current
    Public IKs As Double
    Public IKsK As Single
    Public IKsNa As Double    'Nernst CFs
    Public PIKsK As Double = 0.0001    'IKsK/IKsNa
    Public RGIKsNa As Double = 0.04
    Public alfav_Ks As Double
    Public betav_Ks As Double
    Public alfac_Ks As Double
    Public betac_Ks As Double
    Public y1_Ks As Double
    Public y2_Ks As Double
    Public dy1_Ksdt As Double
    Public dy2_Ksdt As Double

    'transient outward K-current
    Public Ito As Double          'transient outward current
    Public ItoK As Double         'transient outward K+ current
    Public ItoNa As Double        'transient outward Na+ current
    Public PK_Kto As Double = 0.0001       'maximum K+ permeabilities of Kto channel
    Public PNa_Kto As Double = 0.000009      'maximum Na+ permeabilities of Kto channel
    Public y1_Kto As Double
    Public y2_Kto As Double
    Public dy1_Ktodt As Double
    Public dy2_Ktodt As Double
    Public alfa1_Kto As Double
    Public beta1_Kto As Double
    Public alfa2_Kto As Double
    Public beta2_Kto As Double

    'Acetyl-choline activated K+ current
    Public IKACh As Double        'Acetyl-choline-gated K+ current(uA/cm2)
    Public ACh As Single          'Concentration
    Public newACh As Single       'newly input ACh conc. while FC point
    Public GKACh As Double = 4.32        'maximum K+ ACh channel conductance (ms/cm2)
    Public O_ACh As Double        'probability of the open state of the K+ACh channel
    Public dO_AChdt As Double
    Public alfa_ACh As Double     'activating rate constant
    Public beta_ACh As Double     'deactivating rate constant

    'Fast channel
    Public IKr As Double          'rapid component of delayed rectifier K+ current (uA/cm2)
    Public GKr As Double          'maximum K+ conductance (ms/cm2)
    Public y1_Kr As Double        ' dimensionless activation gate
    Public y2_Kr As Double        ' dimensionless activation gate
    Public y3_Kr As Double        'dimensionless inactivation gate
    Public dy1_Krdt As Double     ' time derivative of y
    Public dy2_Krdt As Double     ' time derivative of y
    Public dy3_Krdt As Double     ' time derivative of y
    Public alfay1_Kr As Double    ' rate constant
    Public betay1_Kr As Double    ' rate constant
    Public alfay2_Kr As Double    ' rate constant
    Public betay2_Kr As Double    ' rate constant
    Public alfay3_Kr As Double    ' rate constant
    Public betay3_Kr As Double    ' rate constant

    Public IKATP As Double
    Public N_KATP As Double = 1000
    Public rKATP As Double
    Public PoK_ATP As Double = 0.8    'ATP-sensitive K current
    Public INaK As Double
    Public INaKMax As Double = 672
    Public KmNaintNaK As Double = 4.05
    Public KmKkintNaK As Double = 32.88
    Public KmNaextNaK As Double = 69.8
    Public KmKkextNaK As Double = 0.258
    Public nHNaNaK As Double = 1.06
    Public nHKkNaK As Double = 1.12
    Public ramdaNaK As Double = 0.82
    Public Naeff As Double  'Concentration of external Na + influenced by the membrane potential
    Public k1_NaK As Double = 0.37
    Public k2_NaK As Double = 0.04
    Public k3_NaK As Double = 0.01 'rate constant of deocclusion
    Public k4_NaK As Double = 0.165 'rate constant of occlusion
    Public KmATPNaK As Double = 0.094
    Public proPiNa As Double  'probability of the E1 state with internal Na
    Public proPiKk As Double  'probability of the E2 state with internal K
    Public proPeNa As Double  'probability of the E1 state with external Na
    Public proPeKk As Double  'probability of the E2 state with external K
    Public alfa_NaK As Double
    Public beta_NaK As Double

    Public PXi_NaK As Double
    Public dPXi_NaKdt As Double
    Public Fouabain As Double    'Fouabain concentration
    Public Couabain As Double    'Fouabain effect coefficient
    Public partition As Object = 0.32
    Public INaCa As Double
    Public IMax_NaCa As Double = 217.92
    Public KNaI As Object = 8.75  'cytosolic Na dissociation constant
    Public KNaO As Object = 87.5  'extracellular Na dissociation
    Public KCaI As Object = 0.00138   'cytosolic Ca dissociation
    Public KCaO As Object = 1.38   'extracellular Ca dissociation
    Public PNaO As Double
    Public PNaI As Double
    Public PCaO As Double
    Public PCaI As Double
    Public k2_NaCa As Double
    Public k1_NaCa As Double
    Public k4_NaCa As Double
    Public k3_NaCa As Double
    Public alfa_NaCa As Double  'activating rate constant(k2+k4)
    Public beta_NaCa As Double  'deactivating rate constant(k1+k3)
    Public PXi_NaCa As Double
    Public dPXi_NaCadt As Double
    Public IsrCaPup As Double
    Public IsrCaPupMax As Double = 4875
    Public KmsrCaPup As Double = 0.08
    Public KmsrCaPcp As Double = 0.0008
    Public k_srCaP As Double = 0.01
    Public PXo_CaP As Double
    Public Xi_CaP As Double
    Public k1_CaP As Double    'rate constant of deocclusion
    Public k2_CaP As Double
    Public k3_CaP As Double
    Public k4_CaP As Double  'rate constant of occlusion
    Public KmATP_CaP As Double = 0.1
    Public alfa_CaP As Double
    Public beta_CaP As Double
    Public dPXi_CaPdt As Double
    Public PXi_CaP As Double

    ' SR
    ' Ca release
    Public IrelRyR As Double  'SR release current
    Public PRyR As Double = 1860 'maximum permeability of RyRs in the jSR membrane
    Public ActivationFactorRyR As Double = 3
    Public kOI_RyR As Single
    Public kCI_RyR As Double
    Public kIC_RyR As Double
    Public kCO_RyR As Double
    Public C_RyR As Double
    Public dC_RyRdt As Double
    Public O_RyR As Double
    Public dO_RyRdt As Double
    ' Ca transfer from NSR to JSR store
    Public AsrTransfer As Double = 11.04     'time constant of SR Ca transfer
    Public IsrTransfer As Double    'SR Ca transfer current
    ' Ca leak from the NSR into the Cytosol
    Public IsrLeak As Double  'SR leak current
    Public GsrLeak As Double = 13.77  'SR leak conductance
    ' Pump current Ipl
    Public P_Kpl As Double
    Public IKpl As Double
    'background nonspecific currents
    Public Ibnsc As Double
    Public IbnscNa As Double
    Public IbnscK As Double
    Public P_bnscNa As Double = 0.152
    Public P_bnscK As Double = 0.0608
    Public sfbNSC As Double  'ie.: Icl1, Icl2... low-affinity chloride currents
    'background calcium current
    Public IbCa As Double
    Public P_bCa As Double = 0.004
    'Ca-sensitive leak current
    Public ILCCaNa As Double
    Public ILCCaK As Double
    Public ILCCa As Double
    Public PLCCa As Double = 0.44

    ''' <summary>
    ''' The calls must stay in this order because each stage reads fields written by earlier ones.
    ''' Apart from Contraction, which moves h_CB and half_SL, the state variables are not changed
    ''' here; EulerMethod applies the derivatives afterwards.
    ''' </summary>
    Public Sub Preparedydt(ByVal dt As Double)
        extConcentrations(dt)
        ' Must run first, because NernstGHK, the currents and the SR fluxes all read Caf_cyt and
        ' Caf_SRrel.
        CaBuffer()
        ' Produces EK, KCF, NaCF and CaCF, which every current calculator reads, so it must
        ' precede MembraneCurrent.
        NernstGHK()
        MembraneCurrent()
        MembranePotential()
        ' Runs after MembraneCurrent because calculateRyR reads SingleICaL and the L-type gate
        ' states written in calculateICaL.
        SRCadynamics()
        ' Produces CaTropC, which CellIonConc adds to the cytosolic Ca derivative, so it must
        ' precede CellIonConc.
        Contraction()
        CellIonConc()
        ' Reads INaK, IsrCaPup and TCaCB from this step, so it comes last.
        ATPConc(dt)
    End Sub

    Public Sub extConcentrations(ByVal dt As Double)
    End Sub

    ''' <summary>
    ''' Finds the free Ca for a single rapid-equilibrium buffer by solving total = free +
    ''' Bt*free/(Km + free), i.e. free^2 + (Bt - total + Km)*free - Km*total = 0, and taking the
    ''' positive root. Only calmodulin is used in the cytosol and calsequestrin in the jSR. Troponin
    ''' is handled kinetically in Contraction. Example: totCa_cyt = 0.0005 gives b = 0.05188, c =
    ''' -1.19e-6 and free Ca of about 2.3e-5.
    ''' </summary>
    Public Sub CaBuffer()
        Dim a, b, c As Double
        a = 1
        b = (CMDNt - totCa_cyt) + KmCMDN
        c = (-KmCMDN) * totCa_cyt
        ' For a non-negative total, c <= 0, so the discriminant is at least b*b and this root is
        ' never negative.
        Caf_cyt = ((-1 * b) + Math.Sqrt((b * b) - (4 * a * c))) / (2 * a)


        a = 1
        b = CSQNt - totCa_SRrel + KmCSQN
        c = (-KmCSQN) * totCa_SRrel

        ' Same quadratic with CSQNt = 10 and KmCSQN = 0.8, applied to the junctional SR total.
        Caf_SRrel = ((-1 * b) + Math.Sqrt((b * b) - (4 * a * c))) / (2 * a)
    End Sub

    Public Sub NernstGHK()

        ' The log of a concentration ratio requires both concentrations to be positive. A zero
        ' internal concentration makes the potential infinite.
        ENa = RTF * Math.Log(Nae / Nai)
        EK = RTF * Math.Log(Ke / Ki)
        ECa = RTF2 * Math.Log(Cae / Caf_cyt)
        ' Reversal potential for a 3 Na : 1 Ca exchange. ECa is already scaled by RTF2, so 2*ECa
        ' is the Ca term.
        ENaCa = 3 * ENa - 2 * ECa
        ENaK = -200

        ' GHK factor (Vm/RTF2)/(1 - exp(-Vm/RTF2)). Its limit as Vm goes to 0 is 1, so an exact Vm
        ' of 0, which would give 0/0, is set to 1. Example: at Vm = 0, CaCF becomes Caf_cyt - Cae.
        Denominator = 1 - Math.Exp(-Vm / RTF2)
        If Denominator = 0 Then
            CaCF = 1
        Else
            CaCF = Vm / RTF2 / Denominator
        End If
        ' Multiplies by the GHK concentration term, so CaCF changes sign where inside and
        ' voltage-weighted outside Ca balance.
        CaCF = CaCF * (Caf_cyt - Cae * Math.Exp(-Vm / RTF2))

        ' Monovalent version of the same factor, computed with RTF.
        Denominator = 1 - Math.Exp(-Vm / RTF)
        If Denominator = 0 Then
            KCF = 1
        Else
            KCF = Vm / RTF / Denominator
        End If
        KCF = KCF * (Ki - Ke * Math.Exp(-Vm / RTF))

        ' Reuses the Denominator from the K+ factor, which is valid because the Na+ factor uses
        ' the same RTF scale.
        If Denominator = 0 Then
            NaCF = 1
        Else
            NaCF = Vm / RTF / Denominator
        End If
        NaCF = NaCF * (Nai - Nae * Math.Exp(-Vm / RTF))

    End Sub

    ''' <summary>
    ''' Each calculator reads only the state variables, Cm, ATP, ACh and the NernstGHK outputs, and
    ''' writes its own rates, derivatives and currents. None reads a value another one writes here,
    ''' so their order in this list does not change the results.
    ''' </summary>
    Public Sub MembraneCurrent()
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

    ''' <summary>
    ''' Gap-junction current gGap*(Vma - Vmb + RTF*ln(Ka/Kb)). Example: with Ka = Kb the log term is
    ''' 0, so Vma = -60, Vmb = -50 and gGap = 1 give Igj = -10.
    ''' </summary>
    Public Sub Igapjunc(ByRef Igj As Double, ByVal gGap As Double, ByVal Vma As Double, ByVal Vmb As Double, ByVal Ka As Double, ByVal Kb As Double)
        Igj = gGap * (Vma - Vmb + RTF * Math.Log(Ka / Kb))

    End Sub

    ''' <summary>
    ''' Net external current is the current entering from side b minus the current leaving to side
    ''' a.
    ''' </summary>
    Public Sub Iexternal(ByRef Iext As Double, ByVal igja As Double, ByVal igjb As Double)
        Iext = -igja + igjb
    End Sub

    ''' <summary>
    ''' Outward currents are positive, so a positive total makes dVmdt negative. IextK and Ipip are
    ''' added as extra applied currents. Cm must be nonzero. Example: total current 32 with Cm = 32
    ''' gives dVmdt = -1.
    ''' </summary>
    Public Sub MembranePotential()
        ILB = IKpl + Ibnsc + IbCa + IKATP + ILCCa
        Itot = INa + IK1 + ICaL + IKr + IKs + ICaT + Ist + Iha + Ito + ILB + IKACh + INaK + INaCa
        dVmdt = -(Itot + IextK + Ipip) / Cm
    End Sub

    ''' <summary>
    ''' These four fluxes depend only on the state, Caf values and SingleICaL, so their internal
    ''' order is free.
    ''' </summary>
    Public Sub SRCadynamics()
        calculateSERCA()
        calculateSRCatransfer()
        calculateRyR()
        calculateSRCaleak()
    End Sub

    ''' <summary>
    ''' Updates troponin and crossbridge state, then finds the half-sarcomere length at which
    ''' external and elastic forces balance crossbridge force. It searches by stepping h_CB in fixed
    ''' increments while x_SL, the part of the length not due to h_CB, stays fixed.
    ''' </summary>
    Public Sub Contraction()

        ' The four troponin fractions sum to 1, so the free fraction is the remainder.
        Tfree = 1 - TCa - TCaCB - TCB

        ' Equals exp(-EffectiveF*(half_SL - 1.17)^2), which is 1 at 1.17 and falls on either side.
        ' Example: half_SL = 0.97 gives exp(-20*0.04) = exp(-0.8), about 0.449.
        availableFrac = 1 / Math.Exp(EffectiveF * ((half_SL - limithalf_SL) ^ 2))

        ' Q1 is Ca binding to free troponin minus unbinding. Q2 is crossbridge attachment, limited
        ' by availableFrac. Q3 is Ca release from attached units.
        Q1 = a1_TRP * Caf_cyt * Tfree - b1_TRP * TCa
        Q2 = a2_TRP * TCa * availableFrac - b2_TRP * TCaCB
        Q3 = a3_TRP * TCaCB - b3_TRP * Caf_cyt * TCB
        ' Q4 and Q5 add detachment proportional to the squared sliding rate from the previous
        ' step's dh_CBdt, so faster sliding detaches more crossbridges.
        Q4 = a4_TRP * TCB + a5_TRP * dh_CBdt ^ 2 * TCB
        Q5 = a5_TRP * dh_CBdt ^ 2 * TCaCB

        dTCadt = Q1 - Q2
        dTCaCBdt = Q2 - Q3 - Q5
        dTCBdt = Q3 - Q4

        ' Crossbridge stiffness per unit h_CB: 1800000 * 0.007 = 12600 times the attached
        ' fraction.
        tempf_CB = Af_CB * TRPNt * (TCaCB + TCB)

        ' x_SL stays fixed during the search, so the length changes only through h_CB (tempHalf_SL
        ' = x_SL + h_CB).
        x_SL = half_SL - h_CB
        tempHalf_SL = half_SL

        ' The fifth-power term dominates far from ZeroForceEL, and the linear term sets the slope
        ' near it.
        F_Ec = Kf_Ec * (ZeroForceEL - tempHalf_SL) ^ 5 + KfL_Ec * (ZeroForceEL - tempHalf_SL)

        F_CB = tempf_CB * h_CB
        ' Force-balance residual. Raising h_CB lengthens the sarcomere, which lowers F_Ec, and
        ' raises F_CB, so the residual falls as h_CB grows.
        ProductA = F_ext + F_Ec - F_CB

        ' The step takes the sign of the residual, so each step moves toward balance. If the
        ' residual is exactly 0, the loop below exits before any step.
        If ProductA > 0 Then Resolution = 0.000005
        If ProductA < 0 Then Resolution = -0.000005

        ' Steps h_CB by 5e-6 until the residual changes sign (ProductA*ProductB <= 0). The loop
        ' also stops at the first step that takes tempHalf_SL above 1.17, and that value is what
        ' half_SL receives.
        Do
            ProductB = ProductA
            If ProductB = 0 Then Exit Do
            h_CB = h_CB + Resolution
            tempHalf_SL = x_SL + h_CB
            If tempHalf_SL > limithalf_SL Then Exit Do 'a condition limited to >1.17
            F_Ec = Kf_Ec * (ZeroForceEL - tempHalf_SL) ^ 5 + KfL_Ec * (ZeroForceEL - tempHalf_SL)
            F_CB = tempf_CB * h_CB
            ProductA = F_ext + F_Ec - F_CB
        Loop While ProductA * ProductB > 0

        ' Relaxes h_CB toward 0.005 at rate 1.2. Example: h_CB = 0.015 gives -1.2*0.01 = -0.012.
        ' EulerMethod integrates this on top of the search step above.
        dh_CBdt = -SlidingRate * (h_CB - limith_CB)

        half_SL = tempHalf_SL
        ' Net Ca returned to the cytosol by troponin: release via Q3 and Q5 minus binding via Q1,
        ' scaled by total troponin. CellIonConc adds this to dtotCa_cytdt.
        CaTropC = TRPNt * (Q3 + Q5 - Q1)
    End Sub

    Public Sub CellIonConc()
        ' The Na/K pump moves 2 K+ inward per cycle, hence -2*INaK. Each channel's K+ component is
        ' added with its own sign.
        IKnet = IK1 + IKr + IKpl - 2 * INaK + IstK + IKACh + IKATP + INa_K + ICaLK + IhaK + IKsK + ItoK + IbnscK + ILCCaK
        ' The weights 3 reflect 3 Na+ per cycle of both the Na/K pump and the Na/Ca exchanger.
        INanet = INa_Na + 3 * INaK + 3 * INaCa + ICaLNa + IstNa + IhaNa + ItoNa + IKsNa + IbnscNa + ILCCaNa
        ' The exchanger moves 1 Ca2+ against 3 Na+. The -2*INaCa term puts that Ca flux on the
        ' same scale as the divalent Ca currents.
        ICanet = ICaLCa + ICaT + IbCa - 2 * INaCa
        ' Ion Concentrations
        dtotCa_cytdt = -((ICanet - IrelRyR + IsrCaPup - IsrLeak) / 2 / Vi / F) + CaTropC
        ' The jSR gains Ca from NSR transfer and loses it through RyR release, scaled by the small
        ' volume Vrel.
        dtotCa_SRreldt = (IsrTransfer - IrelRyR) / 2 / Vrel / F
        ' The NSR gains Ca from SERCA and loses it through transfer to the jSR and leak to the
        ' cytosol.
        dCa_SRupdt = (IsrCaPup - IsrTransfer - IsrLeak) / 2 / Vup / F
        ' IextK is treated as pure K+ current entering the K+ balance.
        dKidt = -(IKnet + IextK) / Vi / F
        dNaidt = -INanet / Vi / F
    End Sub
    ''' <summary>
    ''' ATP is regenerated in proportion to ADP. It is consumed once per Na/K pump cycle, once per
    ''' two Ca pumped by SERCA, and by attached crossbridges.
    ''' </summary>
    Public Sub ATPConc(ByVal dt As Double)
        'INaK, IsrCaPup plus TCaCB
        'Ignore consumption by L-type and T-type Ca channels, NSC current, background Ca current and the leakage current through the ryanodine receptors.
        ADP = NucleotideTotal - ATP
        ' IsrCaPup is divided by 4: by 2 for Ca valence and by 2 more for two Ca per ATP.
        dATPdt = (alfaADP * effiADP * ADP) - (INaK / F / Vi + IsrCaPup / F / 4 / Vi + 0.4 * TCaCB * TRPNt)
        ATPbyINaK = INaK / F / Vi * dt
        ATPbyIsrCaPup = IsrCaPup / F / 4 / Vi * dt
        ATPbyCntr = 0.4 * TCaCB * TRPNt * dt
        ' These running totals only grow here and are never reset in this class. They accumulate
        ' across every step.
        SumATPbyPumps = SumATPbyPumps + ATPbyINaK + ATPbyIsrCaPup
        SumATPbyCntr = SumATPbyCntr + ATPbyCntr
        ' minL and maxL start at 0 unless set, so minL only moves once half_SL drops below its
        ' starting value.
        If half_SL < minL Then minL = half_SL
        If half_SL > maxL Then maxL = half_SL
    End Sub
    ''' <summary>
    ''' Four-state Markov model (C, O, I, R), with R taken as the remainder, plus a separate slow
    ''' gate us_Na. Conduction is proportional to O_Na*us_Na.
    ''' </summary>
    Public Sub calculateINa()

        kCO_Na = 1 / (0.1027 * Math.Exp(Vm / -8) + 0.25 * Math.Exp(Vm / -50))
        kOC_Na = 1 / (26 * Math.Exp(Vm / 17) + 0.02 * Math.Exp(Vm / 800))
        kRI_Na = 1 / (0.0001027 * Math.Exp(Vm / -8) + 5 * Math.Exp(Vm / -400))
        kIR_Na = 1 / (1300 * Math.Exp(Vm / 20) + 0.04 * Math.Exp(Vm / 800))
        ' Equal to 1.25*exp(Vm/400), which is 1.25 at Vm = 0.
        kOI_Na = 1 / (0.8 * Math.Exp(Vm / -400))
        kIO_Na = 0.0000875
        ' kCR_Na and kRC_Na always sum to 0.01. Their ratio kRC/kCR equals
        ' kRI*kIO*kOC/(kOI*kCO*kIR), so the C-R-I-O cycle satisfies detailed balance at every
        ' voltage.
        kCR_Na = 0.01 / (1 + kIO_Na * kOC_Na * kRI_Na / kOI_Na / kCO_Na / kIR_Na)
        kRC_Na = 0.01 - kCR_Na
        kusIf_Na = 1 / (9000000000.0# * Math.Exp(Vm / 5) + 8000 * Math.Exp(Vm / 100))
        kusIb_Na = 1 / (0.014 * Math.Exp(Vm / -5) + 4000 * Math.Exp(Vm / -100))

        ' R_Na has no derivative of its own. Deriving it from the other three keeps the four
        ' fractions summing to 1.
        R_Na = 1 - C_Na - O_Na - I_Na
        dC_Nadt = kOC_Na * O_Na + kRC_Na * R_Na - (kCO_Na + kCR_Na) * C_Na
        dO_Nadt = kCO_Na * C_Na + kIO_Na * I_Na - (kOC_Na + kOI_Na) * O_Na
        dI_Nadt = kOI_Na * O_Na + kRI_Na * R_Na - (kIO_Na + kIR_Na) * I_Na
        dus_Nadt = kusIf_Na * (1 - us_Na) - kusIb_Na * us_Na

        Dim openFraction As Double = O_Na * us_Na
        INa_Na = PNa * NaCF * openFraction
        ' The K+ component uses the same open fraction, with permeability scaled by RGKNA (0.1).
        INa_K = RGKNA * PNa * KCF * openFraction
        INa = INa_Na + INa_K

    End Sub

    ''' <summary>
    ''' Voltage gating uses the same four-state cycle as INa, with total C-R rate 0.04 and detailed
    ''' balance. There is a slow gate us_CaL and a separate four-state Ca-inactivation cycle driven
    ''' by Ca sensed near the channel.
    ''' </summary>
    Public Sub calculateICaL()
        kvCO_CaL = 1 / (0.27 * Math.Exp((Vm - Vshift_CaL) / -5.9) + 1.5 * Math.Exp((Vm - Vshift_CaL) / -65))
        kOvC_CaL = 1 / (480 * Math.Exp((Vm - Vshift_CaL) / 7) + 2.2 * Math.Exp((Vm - Vshift_CaL) / 65))
        kOI_CaL = 0.004
        kIO_CaL = 0.001
        kIR_CaL = 1 / (2200000 * Math.Exp((Vm - Vshift_CaL) / 7.4) + 11 * Math.Exp((Vm - Vshift_CaL) / 100))
        kRI_CaL = 1 / (0.0018 * Math.Exp((Vm - Vshift_CaL) / -7.4) + 2 * Math.Exp((Vm - Vshift_CaL) / -100))
        ' As in calculateINa, kvCR and kRvC sum to 0.04, and their ratio enforces detailed balance
        ' around the vC-R-I-O cycle.
        kvCR_CaL = 0.04 / (1 + kIO_CaL * kOvC_CaL * kRI_CaL / kOI_CaL / kvCO_CaL / kIR_CaL)
        kRvC_CaL = 0.04 - kvCR_CaL
        'Ca-independent inactivation
        kslowf_CaL = 1 / (250000 * Math.Exp(Vm / 9) + 58 * Math.Exp(Vm / 65))
        kslowb_CaL = 1 / (1800 * Math.Exp(Vm / -14) + 66 * Math.Exp(Vm / -65))

        R_CaL = 1 - vC_CaL - O_CaL - I_CaL 'where vC_CaL......Vm- Voltage Dep.
        dvC_CaLdt = kOvC_CaL * O_CaL + kRvC_CaL * R_CaL - (kvCO_CaL + kvCR_CaL) * vC_CaL
        dO_CaLdt = kIO_CaL * I_CaL + kvCO_CaL * vC_CaL - (kOI_CaL + kOvC_CaL) * O_CaL
        dI_CaLdt = kRI_CaL * R_CaL + kOI_CaL * O_CaL - (kIR_CaL + kIO_CaL) * I_CaL
        Denominator = 1 - Math.Exp(-Vm / RTF2)
        ' An exact Vm of 0 would make the GHK expression 0/0, so a fixed factor 12.63 replaces
        ' Vm*exp/Denominator there.
        If Denominator = 0 Then
            SingleICaL = 0.005063 * Cae * 12.63
        Else
            SingleICaL = (0.005063) * Cae * (Vm) * Math.Exp(-Vm / RTF2) / Denominator
        End If
        srkCabindsite = Caf_cyt + 0.22 * SingleICaL
        ' 0.22 is an arbitary
        'Ca-dependent inactivation

        kCU_CaL = 0.143
        kUC_CaL = 0.35
        kCCaUCa_CaL = 0.0003
        kUCaCCa_CaL = 0.35
        kCCCa_CaL = 6.954

        kCCaC_CaL = 0.0042
        kUUCa_CaL = kCCCa_CaL
        ' With kUUCa = kCCCa, this choice makes the U-UCa-CCa-C cycle satisfy detailed balance:
        ' 0.0042*0.143*0.35/(0.35*0.0003), about 2.002.
        kUCaU_CaL = kCCaC_CaL * kCU_CaL * kUCaCCa_CaL / kUC_CaL / kCCaUCa_CaL
        CCa_CaL = 1 - U_CaL - UCa_CaL - cC_CaL

        ' An open channel senses the elevated local Ca and a closed one senses bulk Ca. Example:
        ' O_CaL = 0.2, srkCabindsite = 0.01 and Caf_cyt = 0.0001 give 0.00208.
        Dim caSensed As Double = srkCabindsite * O_CaL + Caf_cyt * (1 - O_CaL)
        dU_CaLdt = kCU_CaL * cC_CaL + kUCaU_CaL * UCa_CaL - (kUC_CaL + kUUCa_CaL * caSensed) * U_CaL
        dUCa_CaLdt = kUUCa_CaL * caSensed * U_CaL + kCCaUCa_CaL * CCa_CaL - (kUCaU_CaL + kUCaCCa_CaL) * UCa_CaL
        dcC_CaLdt = kUC_CaL * U_CaL + kCCaC_CaL * CCa_CaL - (kCU_CaL + kCCCa_CaL * caSensed) * cC_CaL

        'based on whole cell voltage
        dus_CaLdt = kslowf_CaL * (1 - us_CaL) - kslowb_CaL * us_CaL 'where us_CaL......Vm- Voltage Dep.

        PCaL = 960 * fPCaL
        ICaLCainf = 2 * PCaL * CaCF ' Nernst CFs
        ICaLKinf = RCaLK * PCaL * KCF
        ICaLNainf = RCaLNa * PCaL * NaCF

        ' Only U and UCa count as conducting Ca states. Channels in C or CCa are treated as
        ' Ca-inactivated and carry no current.
        Dim openFraction As Double = O_CaL * (U_CaL + UCa_CaL) * us_CaL
        ICaLCa = ICaLCainf * openFraction
        ICaLK = ICaLKinf * openFraction
        ICaLNa = ICaLNainf * openFraction

        ICaL = ICaLCa + ICaLK + ICaLNa

    End Sub
    ''' <summary>
    ''' Two Hodgkin-Huxley gates, activation d and inactivation f, scale a Ca-only GHK current. ICaT
    ''' is declared Single, so the product is rounded to single precision.
    ''' </summary>
    Public Sub calculateICaT()

        dalfa_CaT = 1 / (0.019 * Math.Exp(Vm / -5.6) + 0.82 * Math.Exp(Vm / -250))
        dbeta_CaT = 1 / (40 * Math.Exp(Vm / 6.3) + 1.5 * Math.Exp(Vm / 10000))
        falfa_CaT = 1 / (62000 * Math.Exp(Vm / 10.1) + 30 * Math.Exp(Vm / 3000))
        fbeta_CaT = 1 / (0.0006 * Math.Exp(Vm / -6.7) + 1.2 * Math.Exp(Vm / -25))
        dd_CaTdt = dalfa_CaT * (1 - d_CaT) - dbeta_CaT * d_CaT
        df_CaTdt = falfa_CaT * (1 - f_CaT) - fbeta_CaT * f_CaT
        ICaTInf = 2 * PCaT * CaCF
        ICaT = ICaTInf * d_CaT * f_CaT

    End Sub
    Public Sub calculateIst()
        alfad_st = 1 / (0.15 * Math.Exp((Vm - vShift_st) / -11) + 0.2 * Math.Exp((Vm - vShift_st) / -700))
        betad_st = 1 / (16 * Math.Exp((Vm - vShift_st) / 8) + 15 * Math.Exp((Vm - vShift_st) / 50))
        alfaf_st = 1 / (3100 * Math.Exp((Vm - vShift_st) / 13) + 700 * Math.Exp((Vm - vShift_st) / 70))
        ' The added term speeds inactivation with cytosolic Ca and is half-maximal in voltage at
        ' Vm = 0. Unlike the other rates, it ignores vShift_st.
        betaf_st = 1 / (95 * Math.Exp((Vm - vShift_st) / -10) + 50 * Math.Exp((Vm - vShift_st) / -700)) + Caf_cyt * 2.5 / (1 + Math.Exp(Vm / -5))
        alfaus_st = 1 / (400000 * Math.Exp(Vm / 9) + 60 * Math.Exp(Vm / 65))
        betaus_st = 1 / (700 * Math.Exp(Vm / -14) + 60 * Math.Exp(Vm / -65))

        dd_stdt = alfad_st * (1 - d_st) - betad_st * d_st
        df_stdt = alfaf_st * (1 - f_st) - betaf_st * f_st
        dus_stdt = alfaus_st * (1 - us_st) - betaus_st * us_st

        IstNainf = PstNa * NaCF
        IstKinf = RstK * PstNa * KCF
        Dim gateProduct As Double = d_st * f_st * us_st
        IstNa = IstNainf * gateProduct
        IstK = IstKinf * gateProduct
        Ist = IstNa + IstK
    End Sub
    ''' <summary>
    ''' Four tracked states plus a fifth implied as the remainder 1 - C1 - C2 - O1 - O2, which feeds
    ''' dO2_hadt. Every state except C1 and C2 counts as open. Lamdaf_ha is Single, so that rate is
    ''' rounded to single precision.
    ''' </summary>
    Public Sub calculateIha()
        alfaf_ha = 1 / (3500 * Math.Exp((Vm - vshift_ha) / 16.8) + 0.3 * Math.Exp((Vm - vshift_ha) / 400))
        betaf_ha = 1 / (4 * Math.Exp((Vm - vshift_ha) / -14) + 2 * Math.Exp((Vm - vshift_ha) / -400))
        myuf_ha = 1 / (45000000 * Math.Exp((Vm - vshift_ha) / 8) + 500 * Math.Exp((Vm - vshift_ha) / 200))
        Lamdaf_ha = 1 / (10.5 * Math.Exp((Vm - vshift_ha) / -16.4) + 0.4 * Math.Exp((Vm - vshift_ha) / -400))
        dC1_hadt = Lamdaf_ha * C2_ha - myuf_ha * C1_ha
        dC2_hadt = myuf_ha * C1_ha + betaf_ha * O1_ha - (Lamdaf_ha + alfaf_ha) * C2_ha
        dO1_hadt = alfaf_ha * C2_ha + betaf_ha * O2_ha - (betaf_ha + alfaf_ha) * O1_ha
        dO2_hadt = alfaf_ha * O1_ha + betaf_ha * (1 - C1_ha - C2_ha - O1_ha - O2_ha) - (alfaf_ha + betaf_ha) * O2_ha
        pO_ha = 1 - C1_ha - C2_ha
        IhaK = PKha * KCF * pO_ha
        IhaNa = PNaha * NaCF * pO_ha
        Iha = IhaNa + IhaK
    End Sub
    ''' <summary>
    ''' Every voltage term is relative to EK, so shifting external K+ shifts the whole rectification
    ''' curve. Mg2+ block enters as the open and blocked fractions of each subunit.
    ''' </summary>
    Public Sub calculateIK1()
        '* IK1 is only IKr with Mg blocking
        aKspm_K1 = 1 / (8000 * Math.Exp((Vm - EK - 97) / 8.5) + 7 * Math.Exp((Vm - EK - 97) / 300))
        bkspm_K1 = 1 / (0.00014 * Math.Exp((Vm - EK - 97) / -9.1) + 0.2 * Math.Exp((Vm - EK - 97) / -500))

        myu_Mg = 0.75 * Math.Exp(0.035 * (Vm - EK - 10)) / (1 + Math.Exp(0.015 * (Vm - EK - 140)))
        lamda_Mg = 3 * Math.Exp(-0.048 * (Vm - EK - 10)) * (1 + Math.Exp(0.064 * (Vm - EK - 38))) / (1 + Math.Exp(0.03 * (Vm - EK - 70)))
        fracB = myu_Mg / (myu_Mg + lamda_Mg)
        ' fracO + fracB = 1 by construction.
        fracO = lamda_Mg / (myu_Mg + lamda_Mg)

        dO_K1dt = aKspm_K1 * (1 - O_K1) - bkspm_K1 * O_K1 * fracO ^ 4
        ' Overwrites the field each call. At Ke = 5.4 this is exactly 0.1.
        GIK1 = 0.1 * (Ke / 5.4) ^ 0.4
        ' Weights conductance sublevels by the Mg block pattern. Example: fracO = 1 gives 1, and
        ' fracO = 0.5 gives 0.0625*(1 + 8/3 + 2), about 0.354.
        IK1 = GIK1 * (Vm - EK) * (fracO ^ 4 + 8 / 3 * fracO ^ 3 * fracB + 2 * fracO ^ 2 * fracB ^ 2) * O_K1
    End Sub
    ''' <summary>
    ''' y1_Ks is a voltage gate and y2_Ks a Ca gate with Ca-proportional opening. Through 0.9*y2 +
    ''' 0.1, 10% of the current remains with y2 at 0. IKsK is Single.
    ''' </summary>
    Public Sub calculateIKs()
        alfav_Ks = 1 / (85 * Math.Exp(Vm / -10.5) + 370 * Math.Exp(Vm / -62))
        betav_Ks = 1 / (1450 * Math.Exp(Vm / 20) + 260 * Math.Exp(Vm / 100))
        alfac_Ks = Caf_cyt * 3.7
        betac_Ks = 0.004444
        dy1_Ksdt = alfav_Ks * (1 - y1_Ks) - betav_Ks * y1_Ks
        dy2_Ksdt = alfac_Ks * (1 - y2_Ks) - betac_Ks * y2_Ks

        IKsK = PIKsK * KCF * y1_Ks ^ 2 * (0.9 * y2_Ks + 0.1)
        IKsNa = RGIKsNa * PIKsK * NaCF * y1_Ks ^ 2 * (0.9 * y2_Ks + 0.1)
        IKs = IKsK + IKsNa

    End Sub
    ''' <summary>
    ''' Current is proportional to y1^3 * y2, with a K+ and a smaller Na+ component sharing the same
    ''' gates.
    ''' </summary>
    Public Sub calculateIKto()

        alfa1_Kto = 1 / (11 * Math.Exp(Vm / -28) + 0.2 * Math.Exp(Vm / -400))
        beta1_Kto = 1 / (4.4 * Math.Exp(Vm / 16) + 0.2 * Math.Exp(Vm / 500))
        alfa2_Kto = 0.0038 * Math.Exp((Vm + 13.5) / -11.3) / (1 + 0.051335 * Math.Exp((Vm + 13.5) / -11.3))
        beta2_Kto = 0.0038 * Math.Exp((Vm + 13.5) / 11.3) / (1 + 0.067083 * Math.Exp((Vm + 13.5) / 11.3))

        dy1_Ktodt = alfa1_Kto * (1 - y1_Kto) - beta1_Kto * y1_Kto
        dy2_Ktodt = alfa2_Kto * (1 - y2_Kto) - beta2_Kto * y2_Kto

        Dim gateProduct As Double = y1_Kto ^ 3 * y2_Kto
        ItoK = PK_Kto * KCF * gateProduct
        ItoNa = PNa_Kto * NaCF * gateProduct
        Ito = ItoK + ItoNa
    End Sub
    Public Sub calculateIKACh()

        ' A zero concentration is handled separately to avoid dividing by zero, leaving only the
        ' basal rate. Example: ACh = 0.0042 gives 0.01232/2 + 0.0002475 = 0.0064075.
        If ACh = 0 Then
            alfa_ACh = 0.0002475
        Else
            alfa_ACh = (0.01232 / (1 + 0.0042 / ACh)) + 0.0002475
        End If
        beta_ACh = 0.01 * Math.Exp(0.0133 * (Vm + 40))

        dO_AChdt = alfa_ACh * (1 - O_ACh) - beta_ACh * O_ACh
        ' The factor 1/(1 + exp((Vm + 20)/20)) halves the current at Vm = -20 and suppresses it at
        ' depolarized potentials.
        IKACh = GKACh * (Vm - EK) / (1 + Math.Exp((Vm + 20) / 20)) * O_ACh

    End Sub
    Public Sub calculateIKr()
        'PHDKK.vb
        GKr = 0.11 * (Ke / 5.4) ^ 0.2
        'maximum K+ conductance

        alfay1_Kr = 1 / (20 * Math.Exp(Vm / -11.5) + 5 * Math.Exp(Vm / -300))
        betay1_Kr = 1 / (160 * Math.Exp(Vm / 28) + 200 * Math.Exp(Vm / 1000)) + 1 / (2500 * Math.Exp(Vm / 20))
        alfay2_Kr = 1 / (200 * Math.Exp(Vm / -13) + 20 * Math.Exp(Vm / -300))
        betay2_Kr = 1 / (1600 * Math.Exp(Vm / 28) + 2000 * Math.Exp(Vm / 1000)) + 1 / (10000 * Math.Exp(Vm / 20))
        alfay3_Kr = 1 / (10 * Math.Exp(Vm / 17) + 2.5 * Math.Exp(Vm / 300))
        betay3_Kr = 1 / (0.35 * Math.Exp(Vm / -17) + 2 * Math.Exp(Vm / -150))

        dy1_Krdt = alfay1_Kr * (1 - y1_Kr) - betay1_Kr * y1_Kr
        dy2_Krdt = alfay2_Kr * (1 - y2_Kr) - betay2_Kr * y2_Kr
        dy3_Krdt = alfay3_Kr * (1 - y3_Kr) - betay3_Kr * y3_Kr

        ' Activation combines a faster and a slower gate weighted 0.6 and 0.4, times inactivation
        ' gate y3.
        IKr = GKr * Cm * (Vm - EK) * (0.6 * y1_Kr + 0.4 * y2_Kr) * y3_Kr

    End Sub

    Public Sub calculateIKATP()
        rKATP = 23.6 * Ke ^ 0.24 / 1000
        ' ATP inhibition 1/(1 + (ATP/0.1)^2): ATP = 0.1 halves the current and ATP = 1 leaves
        ' 1/101 of it.
        IKATP = N_KATP * PoK_ATP * rKATP * (Vm - EK) / (1 + (ATP / 0.1) ^ 2) 'added reference to ATP

    End Sub

    ''' <summary>
    ''' Two-state pump cycle: PXi_NaK is the inward-facing fraction. Forward rates use the binding
    ''' probabilities on each side and the ATP saturation factor. The current is forward flux minus
    ''' backward flux.
    ''' </summary>
    Public Sub calculateNaK()

        proPiNa = 1 / (1 + (KmNaintNaK / Nai) ^ nHNaNaK * (1 + (Ki / KmKkintNaK) ^ nHKkNaK))
        proPiKk = 1 / (1 + (KmKkintNaK / Ki) ^ nHKkNaK * (1 + (Nai / KmNaintNaK) ^ nHNaNaK))
        ' Voltage enters only through this effective external Na, weighted by ramdaNaK = 0.82.
        Naeff = Nae * Math.Exp(-ramdaNaK * Vm / RTF)
        proPeNa = 1 / (1 + (KmNaextNaK / Naeff) ^ nHNaNaK * (1 + (Ke / KmKkextNaK) ^ nHKkNaK))
        proPeKk = 1 / (1 + (KmKkextNaK / Ke) ^ nHKkNaK * (1 + (Naeff / KmNaextNaK) ^ nHNaNaK))
        alfa_NaK = k2_NaK * proPeNa + k4_NaK * proPeKk
        ' ATP/(ATP + KmATPNaK) in reciprocal form. EulerMethod keeps ATP at 0.0001 or above, so
        ' KmATPNaK/ATP stays finite.
        beta_NaK = k1_NaK * proPiNa * (1 / (1 + KmATPNaK / ATP)) + k3_NaK * proPiKk
        dPXi_NaKdt = alfa_NaK * (1 - PXi_NaK) - beta_NaK * PXi_NaK

        INaK = INaKMax * (k1_NaK * proPiNa * PXi_NaK - k2_NaK * proPeNa * (1 - PXi_NaK))

    End Sub
    ''' <summary>
    ''' Two-state exchanger cycle like the Na/K pump. Binding probabilities for each ion on each
    ''' side feed the transition rates, and the current is forward minus backward flux.
    ''' </summary>
    Public Sub calculateNaCa()

        PNaO = 1 / (1 + ((KNaO / Nae) ^ 3) * (1 + Cae / KCaO))
        PNaI = 1 / (1 + ((KNaI / Nai) ^ 3) * (1 + Caf_cyt / KCaI))
        PCaO = 1 / (1 + ((KCaO / Cae) * (1 + (Nae / KNaO) ^ 3)))
        PCaI = 1 / (1 + ((KCaI / Caf_cyt) * (1 + (Nai / KNaI) ^ 3)))

        ' partition (0.32) splits the voltage dependence: k1 grows with exp(0.32*Vm/RTF) and k2
        ' with exp(-0.68*Vm/RTF). Both equal their binding probabilities at Vm = 0.
        k1_NaCa = (Math.Exp(partition * Vm / RTF)) * PNaI
        k2_NaCa = (Math.Exp((partition - 1) * Vm / RTF)) * PNaO
        k3_NaCa = PCaI
        k4_NaCa = PCaO
        alfa_NaCa = k2_NaCa + k4_NaCa
        beta_NaCa = k1_NaCa + k3_NaCa
        dPXi_NaCadt = alfa_NaCa * (1 - PXi_NaCa) - beta_NaCa * PXi_NaCa

        INaCa = IMax_NaCa * (k1_NaCa * PXi_NaCa - k2_NaCa * (1 - PXi_NaCa))

    End Sub

    ''' <summary>
    ''' Two-state SERCA cycle: PXo_CaP is cytosolic Ca binding and Xi_CaP is NSR-side Ca occupancy,
    ''' which slows uptake as the NSR fills. Uptake is forward minus backward flux, and ATP gates
    ''' only the k3 path.
    ''' </summary>
    Public Sub calculateSERCA()
        PXo_CaP = 1 / (1 + KmsrCaPcp / Caf_cyt)
        Xi_CaP = 1 / (1 + KmsrCaPup / Ca_SRup)
        k1_CaP = k_srCaP * Xi_CaP
        k2_CaP = PXo_CaP
        k3_CaP = 1 - Xi_CaP
        k4_CaP = k_srCaP * (1 - PXo_CaP)
        alfa_CaP = k2_CaP + k4_CaP
        beta_CaP = k1_CaP + k3_CaP * (1 / (1 + KmATP_CaP / ATP))
        dPXi_CaPdt = alfa_CaP * (1 - PXi_CaP) - beta_CaP * PXi_CaP
        IsrCaPup = IsrCaPupMax * (k2_CaP * (1 - PXi_CaP) - k1_CaP * PXi_CaP)

    End Sub

    Public Sub calculateRyR()

        ' The opening rate combines Ca entering through open L-type channels (the same open
        ' fraction as ICaL, times SingleICaL and ActivationFactorRyR) with a term quadratic in
        ' cytosolic Ca.
        kCO_RyR = SingleICaL * O_CaL * (U_CaL + UCa_CaL) * us_CaL * ActivationFactorRyR + 280000 * Caf_cyt ^ 2
        ' Inactivation rises with jSR free Ca, with half-maximum at 0.36. kOI_RyR is Single, so it
        ' is rounded.
        kOI_RyR = 0.08 / (1 + 0.36 / Caf_SRrel)
        kIC_RyR = Caf_SRrel ^ 2 * 0.000377 '   where kIC_RyR is dependent on Caf_SRrel    'i.e.,JSR Ca conc.
        kCI_RyR = 0.000849

        ' The inactivated fraction is the remainder 1 - C - O, which feeds recovery at a rate
        ' quadratic in jSR Ca.
        dC_RyRdt = kIC_RyR * (1 - C_RyR - O_RyR) - (kCI_RyR + kCO_RyR) * C_RyR
        dO_RyRdt = kCO_RyR * C_RyR - kOI_RyR * O_RyR 'SingleICaL; unitary current through the open LCC channel

        ' Release is proportional to the open fraction and to the free-Ca gradient from jSR to
        ' cytosol. It reverses if cytosolic Ca exceeds jSR Ca.
        IrelRyR = (Caf_SRrel - Caf_cyt) * PRyR * O_RyR 'release current

    End Sub

    Public Sub calculateSRCatransfer()
        ' Linear in the NSR-to-jSR difference. NSR Ca is not buffered here, while jSR Ca uses its
        ' free value.
        IsrTransfer = AsrTransfer * (Ca_SRup - Caf_SRrel)
    End Sub

    Public Sub calculateSRCaleak()
        ' Linear leak from the NSR to the cytosol, driven by the concentration difference.
        IsrLeak = GsrLeak * (Ca_SRup - Caf_cyt)
    End Sub

    Public Sub calculateIKpl()
        'Calculate the background K current
        'Set the value for the background K+ permeabilty
        P_Kpl = 0.007
        ' An exact Vm of -3 would make the expression 0/0, so a fixed factor replaces it there.
        If Vm = -3 Then
            IKpl = P_Kpl * KCF * 13.0077
        Else
            IKpl = P_Kpl * KCF * (Vm + 3) / (1 - Math.Exp(-(Vm + 3) / 13))
        End If
    End Sub
    Public Sub calculateIbNSC()
        ' Scaled by sfbNSC. While sfbNSC is 0, its default, both components are zero.
        IbnscNa = P_bnscNa * sfbNSC * NaCF
        IbnscK = P_bnscK * sfbNSC * KCF
        Ibnsc = IbnscNa + IbnscK
    End Sub
    Public Sub calculateIbCa()
        ' Calculate the background Ca current

        IbCa = 2 * P_bCa * CaCF

    End Sub
    Public Sub calculateIL_Ca()

        ' Ca activation with Hill coefficient 3 and half-activation at 0.0012. Example: Caf_cyt =
        ' 0.0012 gives a factor of 1/2.
        ILCCaNa = PLCCa * NaCF / (1 + (0.0012 / Caf_cyt) ^ 3)
        ILCCaK = PLCCa * KCF / (1 + (0.0012 / Caf_cyt) ^ 3)
        ILCCa = ILCCaNa + ILCCaK

    End Sub

    Public Sub Energy()
        ' Reduces to SumATPbyCntr*Vi*ATPenergy/1000. Example: a sum of 1 gives 2513.25*0.048,
        ' about 120.6.
        CellENGfromSumATPbyCntr = SumATPbyCntr * Vi / 10 ^ 15 * ATPenergy * (10 ^ 12)
    End Sub
    ''' <summary>
    ''' Forward Euler step using derivatives from the preceding Preparedydt call, which must use the
    ''' same dt. Every update reads derivatives computed from the old state, so the order of lines
    ''' here does not matter. Only ATP is clamped, and Nae, Ke, Cae and half_SL are not integrated
    ''' here.
    ''' </summary>
    Public Sub EulerMethod(ByVal dt As Double)

        'Membrane potential
        Vm = Vm + dVmdt * dt
        'Na channel state variable
        us_Na = us_Na + dus_Nadt * dt
        C_Na = C_Na + dC_Nadt * dt
        O_Na = O_Na + dO_Nadt * dt
        I_Na = I_Na + dI_Nadt * dt

        'L-Type calcium channel state variable
        us_CaL = us_CaL + dus_CaLdt * dt
        vC_CaL = vC_CaL + dvC_CaLdt * dt
        O_CaL = O_CaL + dO_CaLdt * dt
        I_CaL = I_CaL + dI_CaLdt * dt
        U_CaL = U_CaL + dU_CaLdt * dt
        UCa_CaL = UCa_CaL + dUCa_CaLdt * dt
        cC_CaL = cC_CaL + dcC_CaLdt * dt

        'T-Type calcium channel state variable
        d_CaT = d_CaT + dd_CaTdt * dt
        f_CaT = f_CaT + df_CaTdt * dt

        'Sustained channel state variable
        d_st = d_st + dd_stdt * dt
        f_st = f_st + df_stdt * dt
        us_st = us_st + dus_stdt * dt

        'Hyperpolarization-activated cation channel state variable
        C1_ha = C1_ha + dC1_hadt * dt
        C2_ha = C2_ha + dC2_hadt * dt
        O1_ha = O1_ha + dO1_hadt * dt
        O2_ha = O2_ha + dO2_hadt * dt

        'Inward rectifier K+ current
        O_K1 = O_K1 + dO_K1dt * dt
        'Fast channel K+ state variable
        y1_Kr = y1_Kr + dy1_Krdt * dt
        y2_Kr = y2_Kr + dy2_Krdt * dt
        y3_Kr = y3_Kr + dy3_Krdt * dt

        'Slow time-dependent channel state variable
        y1_Ks = y1_Ks + dy1_Ksdt * dt
        y2_Ks = y2_Ks + dy2_Ksdt * dt

        'Transient outward current
        y1_Kto = y1_Kto + dy1_Ktodt * dt
        y2_Kto = y2_Kto + dy2_Ktodt * dt

        'Acetylcholine-activated K+ current
        O_ACh = O_ACh + dO_AChdt * dt

        'Sodium-calcium pump
        PXi_NaCa = PXi_NaCa + dPXi_NaCadt * dt

        'Sodium-potassium pump
        PXi_NaK = PXi_NaK + dPXi_NaKdt * dt

        'SR Ca pump
        PXi_CaP = PXi_CaP + dPXi_CaPdt * dt

        'Ca release from RyRs
        C_RyR = C_RyR + dC_RyRdt * dt
        O_RyR = O_RyR + dO_RyRdt * dt

        'Intracellular calcium ion concentration
        totCa_cyt = totCa_cyt + dtotCa_cytdt * dt
        totCa_SRrel = totCa_SRrel + dtotCa_SRreldt * dt
        Ca_SRup = Ca_SRup + dCa_SRupdt * dt

        Ki = Ki + dKidt * dt
        Nai = Nai + dNaidt * dt

        '******************************************************************
        ' TnCL Ca binding to thin filament regulatory units

        TCa = TCa + dTCadt * dt
        TCaCB = TCaCB + dTCaCBdt * dt
        TCB = TCB + dTCBdt * dt
        '******************************************************************
        ' Half-sarcomere length
        h_CB = h_CB + dh_CBdt * dt
        ATP = ATP + dATPdt * dt
        ' The floor keeps the ATP divisions in calculateNaK and calculateSERCA finite and stops
        ' ATP from going negative.
        If ATP < 0.0001 Then ATP = 0.0001
        '*********************************************************
    End Sub

End Class
