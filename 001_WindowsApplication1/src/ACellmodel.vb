' Simulates one cardiac cell as public state fields (membrane potential, channel and carrier state
' fractions, ion and SR calcium concentrations, troponin and crossbridge states, ATP) advanced by
' forward Euler. Preparedydt runs the steps in dependency order: free calcium from totals, then
' driving terms, currents and gate derivatives, dVmdt, SR fluxes, the sarcomere force balance, and
' concentration derivatives. dATPdt is written only by ATPConcentrations; EulerMethod then adds
' derivative times dt to each state. Ipip changes only in calculateIext, bath ions only in
' externalIon, and the gap-junction helpers return currents through ByRef arguments.
Imports System.Math

Public Class ACellmodel

#Region "Variables"
    'Parameters
    Public R As Double = 8.3143      'Gas constant  (J K-1 mol-1)
    Public T As Double = 273.15 + 37 'Temperature ((273.15+37) K)
    Public F As Double = 96.4867     'Faraday's constant (C mmol-1)
    ''' <summary>
    ''' Field initializers run once at construction, so RTF (about 8.3143*310.15/96.4867 = 26.73 mV)
    ''' and RTF2 (about 13.36 mV) keep these values even if R, T or F are reassigned later.
    ''' </summary>
    Public RTF As Double = R * T / F
    Public RTF2 As Double = R * T / F / 2

    'membrane potential
    Public ATPenergy As Double = 48 'kJ/mol

    'Capacitance
    Public originalCm As Double = 48
    Public originalGgap As Double = 60 * 10
    'for calculation of Extracellular potential    
    Public sumQ As Double = 0

    'Cell geometry
    Const SRaFactor As Double = 0.7
    Public Vi As Double = 5980 'micro metre cube
    ''' <summary>
    ''' With Vi = 5980 this gives Vrel = 5980/100*2*0.7 = 83.72 and Vup = 5980/100*5*0.7 = 209.3;
    ''' both are fixed at construction and do not follow later changes to Vi.
    ''' </summary>
    Public Vrel As Double = Vi / 100 * 2 * SRaFactor 'volume of the SR release compartment (um^3)
    Public Vup As Double = Vi / 100 * 5 * SRaFactor 'volume of the SR uptake compartment (um^3)
    Public Cm As Double = 48  'membrane capacitance (pF)

    Public Vm As Double
    Public dVmdt As Double
    Public previousVm As Double
    Public latestVm As Double
    Public time_over20 As Double
    Public time_20 As Double
    Public detected As Boolean = False

    'Nernst potential
    Public ENa As Double 'sodium Nernst potential (mV)
    Public EK As Double  'potassium Nernst potential (mV)
    Public ECa As Double 'calcium Nernst potential (mV)
    Public ENaCa As Double
    Public ENaK As Double
    Public GHKK As Double
    Public GHKNa As Double
    Public GHKCa As Double

    'Extracellular concentrations
    Public Ke As Double
    Public Nae As Double
    Public Cae As Double
    Public newKe As Double
    Public newNae As Double
    Public newCae As Double

    'Intracellular concentrations
    Public Ki As Double
    Public Nai As Double
    Public dKidt As Double
    Public dNaidt As Double
    Public totCa_cyt As Double
    Public dtotCa_cytdt As Double
    ''' <summary>
    ''' Not integrated directly: CaBuffer recomputes it from totCa_cyt at the start of every
    ''' Preparedydt.
    ''' </summary>
    Public Caf_cyt As Double 'Intracellular calcium concentration
    Public Ca_SRup As Double
    Public dCa_SRupdt As Double
    Public Caf_SRrel As Double
    Public totCa_SRrel As Double
    Public dtotCa_SRreldt As Double

    Public Ggap As Double
    Public IgapK As Double   'Gap current brought by Potassium ions
    Public IextK As Double

    Public KmCMDN As Double = 2.38 * 0.001 'half-saturation constant for calmodulin 
    Public CMDNalfa As Double = 100
    Public CMDNbeta As Double = 0.238
    Public KmCSQN As Double = 0.8   'CSQN half-saturation constant (mmol/l)
    Public BathDiffusion As Double = 0.002
    Public EGTAt As Double
    Public CMDNt As Double = 0.05      'calmodulin concentration (mmol/l)
    Public CSQNt As Double = 5         'CSQN concentration (mmol/l)
    Public TRPNf As Double
    Public CMDNf As Double
    Public CSQNf As Double

    'Capacitive and membrane currents
    Public Itot As Double
    Public ICanet As Double
    Public IKnet As Double
    Public INanet As Double
    Public ILB As Double

    'ATP concentration
    Public ATP As Double
    Public dATPdt As Double
    Public ATPbyINaK As Double
    Public ATPbyIsrCaPup As Double
    Public ATPbyCntr As Double
    Public SumATPbyPumps As Double
    Public SumATPbyCntr As Double
    Public ADP As Double
    Public alfaADP As Double = 0.0015
    Public effiADP As Double
    Public NucleotideTotal As Double = 5

    Public CellENGfromSumATPbyCntr As Double
    Public minL As Double
    Public maxL As Double

    'my variables
    'Sarcomere length
    Public length As Single
    Public ENGbyFLA As Double 'contraction
    Public SumENGbyFLA As Double
    Public CellENGbyFLA As Double
    Public StepSL As Double

    Public N, Denomi As Double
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
    Public MaxSRca As Double
    Public MaxRateOfRise As Double
    Public DeltaItot As Double
    Public HR As Double
    Public Datasize As Long
    ''' <summary>
    ''' Mery is sized from Nvar when the object is built; VB array bounds are upper indices, so Mery
    ''' has 72 slots (0..71) and LeadPotential has MemorySize+1. Changing Nvar or MemorySize
    ''' afterwards does not resize them.
    ''' </summary>
    Public Nvar As Long = 71

    Public Mery(Nvar) As Double
    Public MemorySize As Long = 400000
    Public EndAddress As Long
    Public LeadPotential(MemorySize) As Double
    Public temp As Double
    Public K As Integer
    Public maxtime(10) As Single

    'Constants
    Public Ipip As Double
    Public ampIpip As Double
    Public onset As Double = 50
    Public offset As Double = 53

    'Sodium current                                                                                       
    Public INa_Na As Double
    Public INa_K As Double
    Public INa As Double
    Public PNa As Double = 1561.5
    Public RGKNA As Double = 0.1
    Public kCO_Na As Double
    Public kOC_Na As Double
    Public kOI_Na As Double
    Public kIO_Na As Double
    Public kIR_Na As Double
    Public kRI_Na As Double
    Public kCR_Na As Double
    Public kRC_Na As Double
    Public C_Na As Double
    Public dC_Nadt As Double
    Public O_Na As Double
    Public dO_Nadt As Double
    Public I_Na As Double
    Public dI_Nadt As Double
    Public R_Na As Double
    Public kusIb_Na As Double
    Public kusIf_Na As Double
    Public us_Na As Double
    Public dus_Nadt As Double
    Public Denominator As Double
    ''' <summary>
    ''' Default step used by ATPConcentrations and externalIon; EulerMethod takes its own dt
    ''' argument instead.
    ''' </summary>
    Public dt As Double = 0.02

    'CaL current                                                                                       
    Public ICaL As Double 'L-type calcium current (pA pF-1)
    Public PCaL As Double 'L-type calcium channel permeability (dm s-1)
    Public maxPCaL As Double = 1585.5
    Public fPCaL As Double
    Public ICaLCa As Double 'Ca2+ component of L-type calcium current
    Public ICaLK As Double 'K+ component of L-type calcium current (pA pF-1)
    Public ICaLNa As Double 'Na+ component of L-type calcium current (pA pF-1)
    Public ICaLCainf As Double 'Steady-state open Ca2+ component of L-type calcium current (pA pF-1)
    Public ICaLKinf As Double 'Steady-state open K+ component of L-type calcium current (pA pF-1)
    Public ICaLNainf As Double 'Steady-state open Na+ component of L-type calcium current (pA pF-1)
    Public RCaLK As Double = 0.000733
    Public RCaLNa As Double = 0.000037
    Public SingleICaL As Double
    Public srkCabindsite As Double
    Public kOvC_CaL, kvCO_CaL, kIR_CaL, kRI_CaL, kOI_CaL, kIO_CaL, kvCR_CaL, kRvC_CaL, kslowb_CaL, kslowf_CaL, kCU_CaL, kUC_CaL, kCCaUCa_CaL, kUCaCCa_CaL, kCCCa_CaL, kCCaC_CaL, kUUCa_CaL, kUCaU_CaL, Vshift_CaL As Double
    Public vC_CaL, dvC_CaLdt, O_CaL, dO_CaLdt, I_CaL, dI_CaLdt, R_CaL, U_CaL, dU_CaLdt, UCa_CaL, dUCa_CaLdt, cC_CaL, dcC_CaLdt, CCa_CaL, us_CaL, dus_CaLdt As Double

    'CaT current 
    Public ICaTInf As Double
    Public ICaT As Single 'T-type calcium current (pA pF-1)
    ''' <summary>
    ''' Evaluated once at construction with Cm = 48, giving about 2.32; the same holds for maxGKr
    ''' (0.051975*48 = 2.4948), INaKmax (844.8) and INaCamax (326.88).
    ''' </summary>
    Public PCaT As Double = 111.4 / Cm
    Public dalfa_CaT As Double
    Public dbeta_CaT As Double
    Public falfa_CaT As Double
    Public fbeta_CaT As Double
    Public d_CaT As Double
    Public dd_CaTdt As Double
    Public f_CaT As Double
    Public df_CaTdt As Double

    'Sustained outward potassium current                                                                                          
    Public Ist As Double
    Public IstNa As Double
    Public IstK As Double
    Public IstNainf As Double
    Public PstNa As Double = 0 'membrane permeability PstNa (dm s-1 * 10-5)
    Public IstKinf As Single
    Public RstK As Double = 0 'rK+/ PstNa
    Public vShift_st As Double
    Public alfad_st, betad_st, alfaf_st, betaf_st, alfaus_st, betaus_st As Double
    Public d_st, f_st, us_st, dd_stdt, df_stdt, dus_stdt As Double

    'Steady state current
    Public Iha As Double
    Public IhaK As Double
    Public IhaNa As Double
    Public PKha As Double = 0
    Public PNaha As Double = 0
    Public alfaf_ha, betaf_ha, myuf_ha As Double
    Public Lamdaf_ha As Single
    Public vshift_ha As Double
    Public C1_ha, C2_ha, O1_ha, O2_ha, dC1_hadt, dC2_hadt, dO1_hadt, dO2_hadt As Double

    'IK1 current                                                   
    Public IK1 As Single
    Public maxGIK1 As Double = 18.382
    Public GIK1 As Double
    Public myu_Mg As Double
    Public lamda_Mg As Double
    Public fracB As Double
    Public fracO As Double
    Public bkspm_K1, aKspm_K1, O_K1, dO_K1dt As Double

    'IKr current                                      
    Public IKr As Double
    Public GKr As Double
    Public maxGKr As Double = 0.051975 * Cm
    Public y1_Kr As Double
    Public y2_Kr As Double
    Public y3_Kr As Double
    Public dy1_Krdt As Double
    Public dy2_Krdt As Double
    Public dy3_Krdt As Double
    Public alfay1_Kr, betay1_Kr, alfay2_Kr, betay2_Kr, alfay3_Kr, betay3_Kr As Double

    'IKs current                                                                                           
    Public IKs As Double
    Public IKsK As Single
    Public IKsNa As Double
    Public PIKsK As Double = 0.027
    Public RGIKsNa As Double = 0.04
    Public alfav_Ks, betav_Ks, alfac_Ks, betac_Ks As Double
    Public y1_Ks As Double, y2_Ks As Double, dy1_Ksdt As Double, dy2_Ksdt As Double

    'Transient outward potassium current                                                                                           
    Public IKto As Double
    Public ItoK As Double
    Public ItoNa As Double
    Public PK_Kto As Double = 0.012
    Public RPNa_Kto As Double = PK_Kto * 0.09
    Public y1_Kto As Double, y2_Kto As Double, dy1_Ktodt As Double, dy2_Ktodt As Double
    Public alfa1_Kto, beta1_Kto, alfa2_Kto, beta2_Kto As Double

    'IKACh current                                                                                           
    Public IKACh As Double
    Public ACh As Single
    Public newACh As Single
    Public GKACh As Double = 0.135
    Public O_ACh As Double
    Public dO_AChdt As Double
    Public alfa_ACh, beta_ACh As Double

    'IKATP current                                                                                           
    Public IKATP As Double
    Public N_KATP As Double = 309
    Public rKATP As Double, PoK_ATP As Double = 0.8

    'Na/K pump current                                                 
    Public INaK As Double
    Public INaKmax As Double = 17.6 * Cm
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
    Public proPiNa, proPiKk, proPeNa, proPeKk, alfa_NaK, beta_NaK, PXi_NaK, dPXi_NaKdt As Double
    Public Fouabain As Double = 1
    Public Couabain As Double

    'Na-Ca exchange 
    Public partition = 0.32
    Public INaCa As Double 'Na-Ca exchanger current
    Public INaCamax As Double = 6.81 * Cm
    Public KNaI = 8.75
    Public KNaO = 87.5
    Public KCaI = 0.00138
    Public KCaO = 1.38
    Public PNaO As Double
    Public PNaI As Double
    Public PCaO As Double
    Public PCaI As Double
    Public k2_NaCa As Double
    Public k1_NaCa As Double
    Public k4_NaCa As Double
    Public k3_NaCa As Double
    Public alfa_NaCa As Double
    Public beta_NaCa As Double
    Public PXi_NaCa As Double
    Public dPXi_NaCadt As Double

    'SERCA pump                                                    
    Public IsrCaPup As Double
    Public ISERCAMax As Double = 113750
    ''' <summary>
    ''' 0.0002*400 = 0.08 mM, the luminal half-saturation used for Xi_CaP in calculateSERCA.
    ''' </summary>
    Public KmsrCaPup As Double = 0.00020 * 400
    Public KmsrCaPcp As Double = 0.0008
    Public k_srCaP As Double = 0.01
    Public PXo_CaP As Double
    Public Xi_CaP As Double
    Public k1_CaP As Double
    Public k2_CaP As Double
    Public k3_CaP As Double
    Public k4_CaP As Double
    Public KmATP_CaP As Double = 0.1
    Public alfa_CaP As Double
    Public beta_CaP As Double
    Public dPXi_CaPdt As Double
    Public PXi_CaP As Double

    'Ryanodine receptor                                                       
    Public IrelRyR As Double

    Public PRyR As Double = 43400
    ''' <summary>
    ''' 1.5*10*10 = 150, the gain applied to the L-type open-channel flux in the RyR opening rate.
    ''' </summary>
    Public ActivationFactorRyR As Double = 1.5 * 10 * 10
    Public kOI_RyR As Single
    Public kCI_RyR As Double
    Public kIC_RyR As Double
    Public kCO_RyR As Double
    Public C_RyR As Double
    Public dC_RyRdt As Double
    Public O_RyR As Double
    Public dO_RyRdt As Double
    Public I_RyR As Double

    'Intracellular calcium concentration dynamics    
    'Sarcoplasmic reticulum calcium transfer current 
    Public srTransfer As Double = 270.2
    Public IsrTransfer As Double

    'Sarcoplasmic reticulum calcium leak current                                                   
    Public IsrLeak As Double
    Public GsrLeak As Double = 321.29999999999995

    'IKpl current                                                       
    Public IKpl As Double
    Public maxP_Kpl As Double = 0.005544 'Note that to compute the plateau potassium current density (in units of pA/pF), the parameter PK,pl has to be divided by the cell capacitance Cm
    Public P_Kpl As Double

    'IbNSC background current                                                     
    Public Ibnsc As Double
    Public IbnscNa As Double
    Public IbnscK As Double
    Public P_bnscNa As Double = 0.14
    Public P_bnscK As Double = P_bnscNa * 0.4 '40% of P_bnscNa
    Public P_bCa As Double = 0.00728 'cm s-1

    'IbCa current
    Public IbCa As Double

    'L-type calcium stimulated background current                                                    
    Public ILCCaNa As Double
    Public ILCCaK As Double
    Public ILCCa As Double
    Public PLCCa As Double = 0.04 'in units dm/s * 10-5

    'Extracellular stimulus current      
    Public Iext As Double

    'The Contraction
    Public TRPNt As Double = 0.07
    'Myofilament calcium buffering dynamics and effect of system dynamics on the isometric tension           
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
    Public a2_TRP As Double = bias * 0.0013
    Public a3_TRP As Double = 0.05
    Public a4_TRP As Double = bias * 0.04
    ''' <summary>
    ''' With bias = 3 the rates are a2 = b2 = 0.0039, a4 = 0.12 and a5 = 13500; a5 multiplies the
    ''' squared sliding velocity in Contraction.
    ''' </summary>
    Public a5_TRP As Double = bias * 9000 / 2
    Public b1_TRP As Double = 0.05
    Public b2_TRP As Double = bias * 0.0013
    Public b3_TRP As Double = 1560
    Public Q1, Q2, Q3, Q4, Q5, Q6 As Double

    'Myofilament interaction dynamics and effect of system dynamics on the half-sarcomere length             
    Public half_SL As Double
    Public tempHalf_SL As Double 'temporary value for half_SL
    Public limithalf_SL As Double = 1.17 'in micro meter
    Public x_SL As Double
    Public h_CB As Double
    Public dh_CBdt As Double
    Public ZeroForceEL As Double = 0.97
    Public limith_CB As Double = 0.005 '0.005 to 0.015
    Public SlidingRate As Double = 1.2
    Public Resolution As Double

    'Effect of system dynamics on the tension   
    Public Kf_Ec As Double = 140000
    ''' <summary>
    ''' 0.002*100000 = 200, the linear coefficient of the elastic force; Af_CB below is 1.8e6.
    ''' </summary>
    Public KfL_Ec As Double = 0.002 * 100000

    Public F_CB As Double
    Public Af_CB As Double = 0.18 * 10000000
    Public F_Ext As Double
    Public netF_new As Double
    Public netF_old As Double
    Public avlN_CB As Double

    Public CaTropC As Double
    Public F_Ec As Double 'Force of the elastic filament   
    Public maxF_CB As Double

#End Region

    ''' <summary>
    ''' The window is open at both ends: with onset 50 and offset 53, Ipip is ampIpip only for 50
    ''' &lt; time &lt; 53 and 0 at exactly 50 or 53. Ipip is counted as a potassium current in both
    ''' dVmdt and dKidt.
    ''' </summary>
    Public Sub calculateIext(ByVal time As Double)
        If time > onset And time < offset Then
            Ipip = ampIpip
        Else
            Ipip = 0
        End If
    End Sub

    ''' <summary>
    ''' Four-state Markov sodium channel (C, O, I, R) with the R fraction taken as the remainder,
    ''' times a separate slow inactivation gate us_Na; current is Na and K GHK flux through the
    ''' O*us_Na fraction, with K permeability 0.1 of PNa.
    ''' </summary>
    Public Sub calculateINa()

        kCO_Na = 1 / (0.1027 * Exp(Vm / -8) + 0.25 * Exp(Vm / -50))
        kOC_Na = 1 / (26 * Exp(Vm / 17) + 0.02 * Exp(Vm / 800))
        kRI_Na = 1 / (0.0001027 * Exp(Vm / -8) + 5 * Exp(Vm / -400))
        kIR_Na = 1 / (1300 * Exp(Vm / 20) + 0.04 * Exp(Vm / 800))
        kOI_Na = 1 / (0.8 * Exp(Vm / -400))
        kIO_Na = 0.0000875
        ' kCR and kRC always sum to 0.01, split so that the product of rates around the C-O-I-R
        ' loop is the same in both directions: kRC/kCR = kIO*kOC*kRI/(kOI*kCO*kIR).
        kCR_Na = 0.01 / (1 + kIO_Na * kOC_Na * kRI_Na / kOI_Na / kCO_Na / kIR_Na)
        kRC_Na = 0.01 - kCR_Na

        kusIf_Na = 1 / (9000000000 * Exp(Vm / 5) + 8000 * Exp(Vm / 100))
        kusIb_Na = 1 / (0.014 * Exp(Vm / -5) + 4000 * Exp(Vm / -100))

        R_Na = 1 - C_Na - O_Na - I_Na
        dC_Nadt = (kOC_Na * O_Na + kRC_Na * R_Na) - (kCO_Na + kCR_Na) * C_Na
        dO_Nadt = (kCO_Na * C_Na + kIO_Na * I_Na) - (kOC_Na + kOI_Na) * O_Na
        dI_Nadt = (kOI_Na * O_Na + kRI_Na * R_Na) - (kIO_Na + kIR_Na) * I_Na
        dus_Nadt = kusIf_Na * (1 - us_Na) - kusIb_Na * us_Na
        INa_Na = PNa * GHKNa * (O_Na * us_Na)
        INa_K = RGKNA * PNa * GHKK * (O_Na * us_Na)
        INa = INa_Na + INa_K

    End Sub

    ''' <summary>
    ''' L-type calcium channel with three coupled parts: a voltage Markov scheme (vC, O, I, R), a
    ''' four-state calcium-binding scheme (U, UCa, CCa, cC), and a slow gate us_CaL. Only open
    ''' channels in U or UCa conduct. It also sets SingleICaL, which calculateRyR reads, so it must
    ''' run first.
    ''' </summary>
    Public Sub calculateICaL()

        kvCO_CaL = 1 / (0.27 * Exp((Vm - Vshift_CaL) / -5.9) + 1.5 * Exp((Vm - Vshift_CaL) / -65))
        kOvC_CaL = 1 / (480 * Exp((Vm - Vshift_CaL) / 7) + 2.2 * Exp((Vm - Vshift_CaL) / 65))
        kIR_CaL = 1 / (2200000 * Exp((Vm - Vshift_CaL) / 7.4) + 11 * Exp((Vm - Vshift_CaL) / 100))
        kRI_CaL = 1 / (0.0018 * Exp((Vm - Vshift_CaL) / -7.4) + 2 * Exp((Vm - Vshift_CaL) / -100))

        kOI_CaL = 0.004
        kIO_CaL = 0.001

        ' Same loop balance as in calculateINa, here with total 0.04: kRvC/kvCR equals
        ' kIO*kOvC*kRI/(kOI*kvCO*kIR).
        kvCR_CaL = 0.04 / (1 + kIO_CaL * kOvC_CaL * kRI_CaL / kOI_CaL / kvCO_CaL / kIR_CaL)
        kRvC_CaL = 0.04 - kvCR_CaL
        kslowf_CaL = 1 / (250000 * Exp(Vm / 9) + 58 * Exp(Vm / 65))
        kslowb_CaL = 1 / (1800 * Exp(Vm / -14) + 66 * Exp(Vm / -65))

        R_CaL = 1 - vC_CaL - O_CaL - I_CaL
        dvC_CaLdt = (kOvC_CaL * O_CaL + kRvC_CaL * R_CaL) - (kvCO_CaL + kvCR_CaL) * vC_CaL
        dO_CaLdt = (kvCO_CaL * vC_CaL + kIO_CaL * I_CaL) - (kOI_CaL + kOvC_CaL) * O_CaL
        dI_CaLdt = (kOI_CaL * O_CaL + kRI_CaL * R_CaL) - (kIR_CaL + kIO_CaL) * I_CaL


        ' Exp(0) is exactly 1, so Denominator is zero only when Vm is exactly 0; that 0/0 case is
        ' replaced by a constant factor.
        Denominator = 1 - Exp(-Vm / RTF2)
        If Denominator = 0 Then
            SingleICaL = 0.005063 * Cae * 12.63
        Else
            SingleICaL = 0.005063 * Cae * Vm * Exp(-Vm / RTF2) / Denominator
        End If

        ' Calcium seen by the binding site: open channels (weight O_CaL) see bulk free calcium
        ' plus 0.3 times the single-channel flux term, closed ones see bulk free calcium only.
        srkCabindsite = (Caf_cyt + 0.3 * SingleICaL)

        kCU_CaL = 0.143
        kUC_CaL = 0.35
        kCCaUCa_CaL = 0.0003
        kUCaCCa_CaL = 350 / 1000
        kCCCa_CaL = 6.954
        kCCaC_CaL = 4.2 / 1000
        kUUCa_CaL = kCCCa_CaL
        ' Chosen, with kUUCa equal to kCCCa, so that rates around the U-UCa-CCa-cC loop balance:
        ' kUCaCCa*kCCaC*kCU = kUC*kCCaUCa*kUCaU.
        kUCaU_CaL = kCCaC_CaL * kCU_CaL * kUCaCCa_CaL / kUC_CaL / kCCaUCa_CaL

        CCa_CaL = 1 - U_CaL - UCa_CaL - cC_CaL
        dU_CaLdt = (kCU_CaL * cC_CaL + kUCaU_CaL * UCa_CaL) - (kUC_CaL + kUUCa_CaL * (srkCabindsite * O_CaL + Caf_cyt * (1 - O_CaL))) * U_CaL
        dUCa_CaLdt = (kUUCa_CaL * (srkCabindsite * O_CaL + Caf_cyt * (1 - O_CaL)) * U_CaL + kCCaUCa_CaL * CCa_CaL) - (kUCaU_CaL + kUCaCCa_CaL) * UCa_CaL
        dcC_CaLdt = (kUC_CaL * U_CaL + kCCaC_CaL * CCa_CaL) - (kCU_CaL + kCCCa_CaL * (srkCabindsite * O_CaL + Caf_cyt * (1 - O_CaL))) * cC_CaL

        dus_CaLdt = kslowf_CaL * (1 - us_CaL) - kslowb_CaL * us_CaL

        ' Hill dependence on ATP with half-activation at 1.4 mM and coefficient 3: ATP = 1.4 gives
        ' 1585.5/2 = 792.75. EulerMethod keeps ATP at least 0.0001, so the division by ATP stays
        ' finite.
        PCaL = maxPCaL / (1 + (1.4 / ATP) ^ 3)
        ICaLCainf = 2 * PCaL * GHKCa
        ICaLKinf = RCaLK * PCaL * GHKK
        ICaLNainf = RCaLNa * PCaL * GHKNa
        ' The factor O_CaL*(U_CaL+UCa_CaL)*us_CaL is the conducting fraction; calculateRyR reuses
        ' the same product.
        ICaLCa = ICaLCainf * (O_CaL * (U_CaL + UCa_CaL) * us_CaL)
        ICaLK = ICaLKinf * (O_CaL * (U_CaL + UCa_CaL) * us_CaL)
        ICaLNa = ICaLNainf * (O_CaL * (U_CaL + UCa_CaL) * us_CaL)


        ICaL = ICaLCa + ICaLK + ICaLNa

    End Sub

    Public Sub calculateICaT()
        dalfa_CaT = 1 / (0.019 * Exp(Vm / -5.6) + 0.82 * Exp(Vm / -250))
        dbeta_CaT = 1 / (40 * Exp(Vm / 6.3) + 1.5 * Exp(Vm / 10000))
        falfa_CaT = 1 / (62000 * Exp(Vm / 10.1) + (30 * Exp(Vm / 3000)))
        fbeta_CaT = 1 / (0.0006 * Exp(Vm / -6.7) + 1.2 * Exp(Vm / -25))
        dd_CaTdt = (dalfa_CaT * (1 - d_CaT)) - (dbeta_CaT * d_CaT)
        df_CaTdt = (falfa_CaT * (1 - f_CaT)) - (fbeta_CaT * f_CaT)

        ' Factor 2 is the calcium valence, matching IbCa; d_CaT and f_CaT are Hodgkin-Huxley style
        ' gates relaxing by alpha(1-x) - beta*x.
        ICaTInf = 2 * PCaT * GHKCa

        ICaT = ICaTInf * d_CaT * f_CaT

    End Sub

    Public Sub calculateIst()

        alfad_st = 1 / (0.15 * Exp((Vm - vShift_st) / -11) + 0.2 * Exp((Vm - vShift_st) / -700))
        betad_st = 1 / (16 * Exp((Vm - vShift_st) / 8) + 15 * Exp((Vm - vShift_st) / 50))
        alfaf_st = 1 / ((3100 * Exp((Vm - vShift_st) / 13)) + (700 * Exp((Vm - vShift_st) / 70)))
        ' Inactivation recovery gains a calcium-dependent term, 2.5*Caf_cyt scaled by a voltage
        ' sigmoid centred at 0 mV.
        betaf_st = 1 / (95 * Exp((Vm - vShift_st) / -10) + 50 * Exp((Vm - vShift_st) / -700)) + ((Caf_cyt * 2.5) / (1 + Exp(Vm / -5)))
        alfaus_st = 1 / (400000 * Exp(Vm / 9) + 60 * Exp(Vm / 65))
        betaus_st = 1 / (700 * Exp(Vm / -14) + 60 * Exp(Vm / -65))

        dd_stdt = (alfad_st * (1 - d_st)) - (betad_st * d_st)
        df_stdt = (alfaf_st * (1 - f_st)) - (betaf_st * f_st)
        dus_stdt = (alfaus_st * (1 - us_st)) - (betaus_st * us_st)

        ' PstNa and RstK default to 0, so Ist stays zero until they are set even while its gates
        ' evolve.
        IstNainf = PstNa * GHKNa
        IstKinf = RstK * PstNa * GHKK

        IstNa = IstNainf * (d_st * f_st * us_st)
        IstK = IstKinf * (d_st * f_st * us_st)

        Ist = IstNa + IstK

    End Sub

    Public Sub calculateIha()

        alfaf_ha = 1 / (3500 * Exp((Vm - vshift_ha) / 16.8) + 0.3 * Exp((Vm - vshift_ha) / 400))
        betaf_ha = 1 / (4 * Exp((Vm - vshift_ha) / -14) + 2 * Exp((Vm - vshift_ha) / -400))
        myuf_ha = 1 / (45000000 * Exp((Vm - vshift_ha) / 8) + 500 * Exp((Vm - vshift_ha) / 200))
        Lamdaf_ha = 1 / (10.5 * Exp((Vm - vshift_ha) / -16.4) + 0.4 * Exp((Vm - vshift_ha) / -400))

        dC1_hadt = (Lamdaf_ha * C2_ha) - (myuf_ha * C1_ha)
        dC2_hadt = (myuf_ha * C1_ha + betaf_ha * O1_ha) - (Lamdaf_ha + alfaf_ha) * C2_ha
        dO1_hadt = (alfaf_ha * C2_ha + betaf_ha * O2_ha) - (betaf_ha + alfaf_ha) * O1_ha
        dO2_hadt = (alfaf_ha * O1_ha + betaf_ha * (1 - C1_ha - C2_ha - O1_ha - O2_ha)) - (alfaf_ha + betaf_ha) * O2_ha

        ' Conducting fraction is everything outside the two closed states, 1 - C1 - C2. PKha and
        ' PNaha default to 0, so Iha is zero until they are set.
        IhaK = PKha * GHKK * (1 - C1_ha - C2_ha)
        IhaNa = PNaha * GHKNa * (1 - C1_ha - C2_ha)
        Iha = IhaNa + IhaK

    End Sub

    Public Sub calculateIK1()
        ' All rates are written in Vm - EK, so the rectification follows the potassium reversal
        ' potential as Ki and Ke change.
        aKspm_K1 = 1 / (8000 * Exp((Vm - EK - 97) / 8.5) + 7 * Exp((Vm - EK - 97) / 300))
        bkspm_K1 = 1 / (0.00014 * Exp((Vm - EK - 97) / -9.1) + 0.2 * Exp((Vm - EK - 97) / -500))
        myu_Mg = 0.75 * Exp(0.035 * (Vm - EK - 10)) / (1 + Exp(0.015 * (Vm - EK - 140)))
        lamda_Mg = 3 * Exp(-0.048 * (Vm - EK - 10)) * (1 + Exp(0.064 * (Vm - EK - 38))) / (1 + Exp(0.03 * (Vm - EK - 70)))
        ' Magnesium-block fractions: fracB + fracO = 1 for any Vm, since both share the
        ' denominator myu_Mg + lamda_Mg.
        fracB = myu_Mg / (myu_Mg + lamda_Mg)
        fracO = lamda_Mg / (myu_Mg + lamda_Mg)

        dO_K1dt = aKspm_K1 * (1 - O_K1) - (bkspm_K1 * O_K1 * (fracO ^ 4))

        ' Conductance scales with external potassium: Ke = 5.4 gives maxGIK1 = 18.382, Ke = 10.8
        ' gives 18.382*2^0.4, about 24.26. IK1 is Single, so the result is stored in single
        ' precision.
        GIK1 = maxGIK1 * (Ke / 5.4) ^ 0.4
        ' Weighted sum of sub-conductance levels by the number of unblocked pores, times the
        ' polyamine gate O_K1, whose closing rate above also scales with fracO^4.
        IK1 = GIK1 * (Vm - EK) * ((fracO) ^ 4 + ((8 / 3) * fracO ^ 3 * fracB) + (2 * fracO ^ 2 * fracB ^ 2)) * O_K1

    End Sub

    Public Sub calculateIKr()
        alfay1_Kr = 1 / (20 * Exp(Vm / -11.5) + 5 * Exp(Vm / -300))
        betay1_Kr = 1 / (160 * Exp(Vm / 28) + 200 * Exp(Vm / 1000)) + 1 / ((2500 * Exp(Vm / 20)))
        alfay2_Kr = 1 / (200 * Exp(Vm / -13) + 20 * Exp(Vm / -300))
        betay2_Kr = 1 / (1600 * Exp(Vm / 28) + 2000 * Exp(Vm / 1000)) + 1 / ((10000 * Exp(Vm / 20)))
        alfay3_Kr = 1 / (10 * Exp(Vm / 17) + 2.5 * Exp(Vm / 300))
        betay3_Kr = 1 / (0.35 * Exp(Vm / -17) + 2 * Exp(Vm / -150))

        dy1_Krdt = alfay1_Kr * (1 - y1_Kr) - betay1_Kr * y1_Kr
        dy2_Krdt = alfay2_Kr * (1 - y2_Kr) - betay2_Kr * y2_Kr
        dy3_Krdt = alfay3_Kr * (1 - y3_Kr) - betay3_Kr * y3_Kr

        GKr = maxGKr * ((Ke / 5.4) ^ 0.2)
        ' Two activation gates weighted 0.6 and 0.4 share one inactivation gate y3; conductance
        ' scales as (Ke/5.4)^0.2.
        IKr = GKr * (Vm - EK) * ((0.6 * y1_Kr) + (0.4 * y2_Kr)) * y3_Kr

    End Sub

    Public Sub calculateIKs()

        alfav_Ks = 1 / (85 * Exp(Vm / -10.5) + 370 * Exp(Vm / -62))
        betav_Ks = 1 / (1450 * Exp(Vm / 20) + 260 * Exp(Vm / 100))
        ' Calcium gate opening rate is proportional to free cytosolic calcium; with Caf_cyt = 0
        ' the gate only closes.
        alfac_Ks = Caf_cyt * 3.7
        betac_Ks = 0.004444

        dy1_Ksdt = alfav_Ks * (1 - y1_Ks) - betav_Ks * y1_Ks
        dy2_Ksdt = alfac_Ks * (1 - y2_Ks) - betac_Ks * y2_Ks

        ' The factor 0.9*y2+0.1 leaves 10% of the voltage-gated current even with the calcium gate
        ' fully closed (y2 = 0 gives 0.1). Sodium uses the same gating at 0.04 of the potassium
        ' permeability.
        IKsK = PIKsK * GHKK * (y1_Ks ^ 2) * ((0.9 * y2_Ks) + 0.1)
        IKsNa = RGIKsNa * PIKsK * GHKNa * (y1_Ks ^ 2) * ((0.9 * y2_Ks) + 0.1)
        IKs = IKsK + IKsNa

    End Sub

    Public Sub calculateIKto()
        alfa1_Kto = 1 / (11 * Exp(Vm / -28) + 0.2 * Exp(Vm / -400))
        beta1_Kto = 1 / (4.4 * Exp(Vm / 16) + 0.2 * Exp(Vm / 500))
        alfa2_Kto = ((0.0038 * Exp((Vm + 13.5) / -11.3)) / (1 + (0.051335 * Exp((Vm + 13.5) / -11.3))))
        beta2_Kto = ((0.0038 * Exp((Vm + 13.5) / 11.3)) / (1 + (0.067083 * Exp((Vm + 13.5) / 11.3))))

        dy1_Ktodt = alfa1_Kto * (1 - y1_Kto) - beta1_Kto * y1_Kto
        dy2_Ktodt = alfa2_Kto * (1 - y2_Kto) - beta2_Kto * y2_Kto

        ' Three activation particles and one inactivation gate, with sodium permeability 0.09 of
        ' potassium (RPNa_Kto = 0.00108).
        ItoK = PK_Kto * GHKK * ((y1_Kto ^ 3) * y2_Kto)
        ItoNa = RPNa_Kto * GHKNa * ((y1_Kto ^ 3) * y2_Kto)
        IKto = ItoK + ItoNa

    End Sub

    Public Sub calculateIKACh()
        ' ACh = 0 is special-cased because 0.0042/ACh would divide by zero; at ACh = 0.0042 the
        ' rate is 0.01232/2 + 0.0002475 = 0.0064075.
        If ACh = 0 Then
            alfa_ACh = 0.0002475
        Else
            alfa_ACh = (0.01232 / (1 + 0.0042 / ACh)) + 0.0002475
        End If
        beta_ACh = 0.01 * Exp(0.0133 * (Vm + 40))

        dO_AChdt = alfa_ACh * (1 - O_ACh) - beta_ACh * O_ACh

        IKACh = GKACh * (Vm - EK) / (1 + Exp((Vm + 20) / 20)) * O_ACh

    End Sub

    Public Sub calculateIKATP()
        rKATP = 23.6 * (Ke ^ 0.24) / 1000

        ' Open fraction falls with ATP as 1/(1+(ATP/0.1)^2), so ATP = 0.1 halves it; at Ke = 5.4,
        ' rKATP is about 23.6*1.499/1000 = 0.0354.
        IKATP = N_KATP * PoK_ATP * rKATP * (Vm - EK) / (1 + ((ATP / 0.1) ^ 2))

    End Sub

    ''' <summary>
    ''' Two-state carrier model of the Na/K pump: PXi_NaK is one carrier state and relaxes at rates
    ''' built from the fractions of inner and outer sites loaded with Na or K. The current is the
    ''' forward minus the backward flux through the shared k1/k2 step.
    ''' </summary>
    Public Sub calculateNaK()
        proPiNa = 1 / (1 + ((KmNaintNaK / Nai) ^ nHNaNaK) * (1 + ((Ki / KmKkintNaK) ^ nHKkNaK)))
        proPiKk = 1 / (1 + ((KmKkintNaK / Ki) ^ nHKkNaK) * (1 + ((Nai / KmNaintNaK) ^ nHNaNaK)))

        ' Voltage dependence enters only here, as an effective external sodium scaled by
        ' exp(-0.82*Vm/RTF).
        Naeff = Nae * Exp(-ramdaNaK * Vm / RTF)
        proPeNa = 1 / (1 + ((KmNaextNaK / Naeff) ^ nHNaNaK) * (1 + ((Ke / KmKkextNaK) ^ nHKkNaK)))
        proPeKk = 1 / (1 + ((KmKkextNaK / Ke) ^ nHKkNaK) * (1 + ((Naeff / KmNaextNaK) ^ nHNaNaK)))

        alfa_NaK = (k2_NaK * proPeNa) + (k4_NaK * proPeKk)
        ' ATP gates only the k1 step, with half-effect at 0.094 mM.
        beta_NaK = (k1_NaK * proPiNa * (1 / (1 + (KmATPNaK / ATP)))) + (k3_NaK * proPiKk)
        dPXi_NaKdt = alfa_NaK * (1 - PXi_NaK) - beta_NaK * PXi_NaK

        ' Fouabain scales the whole current; CellIonConc counts each unit of INaK as 3 Na out and
        ' 2 K in.
        INaK = INaKmax * Fouabain * (k1_NaK * proPiNa * PXi_NaK - k2_NaK * proPeNa * (1 - PXi_NaK))

    End Sub

    Public Sub calculateNaCa()
        PNaO = 1 / (1 + (KNaO / Nae) ^ 3 * (1 + Cae / KCaO))
        PNaI = 1 / (1 + (KNaI / Nai) ^ 3 * (1 + Caf_cyt / KCaI))
        PCaO = 1 / (1 + KCaO / Cae * (1 + (Nae / KNaO) ^ 3))
        PCaI = 1 / (1 + KCaI / Caf_cyt * (1 + (Nai / KNaI) ^ 3))

        ' partition splits the voltage dependence between the two directions: 0.32 of Vm/RTF on
        ' the k1 side and -0.68 on the k2 side.
        k1_NaCa = Exp(partition * Vm / RTF) * PNaI
        k2_NaCa = Exp((partition - 1) * Vm / RTF) * PNaO
        k3_NaCa = PCaI
        k4_NaCa = PCaO

        alfa_NaCa = k2_NaCa + k4_NaCa
        beta_NaCa = k1_NaCa + k3_NaCa
        dPXi_NaCadt = alfa_NaCa * (1 - PXi_NaCa) - beta_NaCa * PXi_NaCa
        ' Same two-state carrier form as the pump; CellIonConc counts INaCa as 3 Na and -2 Ca.
        INaCa = INaCamax * (k1_NaCa * PXi_NaCa - k2_NaCa * (1 - PXi_NaCa))

    End Sub

    Public Sub calculateSERCA()
        ' Double division by zero gives Infinity rather than an error, so Caf_cyt = 0 makes
        ' PXo_CaP 0 and Ca_SRup = 0 makes Xi_CaP 0.
        PXo_CaP = 1 / (1 + KmsrCaPcp / Caf_cyt)
        Xi_CaP = 1 / (1 + KmsrCaPup / Ca_SRup)
        k1_CaP = k_srCaP * Xi_CaP
        k2_CaP = PXo_CaP
        k3_CaP = (1 - Xi_CaP)
        k4_CaP = k_srCaP * (1 - PXo_CaP)

        alfa_CaP = k2_CaP + k4_CaP
        ' ATP gates only the k3 path, with half-effect at 0.1 mM.
        beta_CaP = k1_CaP + k3_CaP * (1 / (1 + KmATP_CaP / ATP))

        dPXi_CaPdt = alfa_CaP * (1 - PXi_CaP) - beta_CaP * PXi_CaP
        ' Positive values mean net uptake from cytosol into the SR uptake compartment, as used in
        ' CellIonConc.
        IsrCaPup = ISERCAMax * (k2_CaP * (1 - PXi_CaP) - k1_CaP * PXi_CaP)

    End Sub

    Public Sub calculateRyR()
        ' Opening combines trigger calcium from L-type channels (same conducting product as
        ' calculateICaL, times 150) with a term in the square of free cytosolic calcium. It reads
        ' this step's SingleICaL, so SRCadynamics must follow MembraneCurrent.
        kCO_RyR = SingleICaL * O_CaL * (U_CaL + UCa_CaL) * us_CaL * ActivationFactorRyR + 2.8 * (10 ^ 5) * Caf_cyt ^ 2
        kOI_RyR = 0.1 / (1 + 0.36 / Caf_SRrel)
        kIC_RyR = (Caf_SRrel ^ 2) * 0.000377 'n = 2
        kCI_RyR = 0.000849

        I_RyR = 1 - C_RyR - O_RyR

        dC_RyRdt = (kIC_RyR * I_RyR) - (kCI_RyR + kCO_RyR) * C_RyR
        dO_RyRdt = kCO_RyR * C_RyR - kOI_RyR * O_RyR
        ' Release flux is proportional to the free calcium gradient from the release compartment
        ' to the cytosol; it reverses if cytosolic calcium exceeds Caf_SRrel.
        IrelRyR = PRyR * (Caf_SRrel - Caf_cyt) * O_RyR

    End Sub

    Public Sub calculateSRCatransfer()

        ' Moves calcium from the uptake to the release compartment in proportion to their
        ' concentration difference.
        IsrTransfer = srTransfer * (Ca_SRup - Caf_SRrel)

    End Sub

    Public Sub calculateSRCaleak()

        ' Leak runs from the uptake compartment straight to the cytosol, in proportion to the
        ' gradient.
        IsrLeak = GsrLeak * (Ca_SRup - Caf_cyt)

    End Sub

    Public Sub calculateIKpl()
        P_Kpl = maxP_Kpl * 1
        ' At Vm = -3 the factor (Vm+3)/(1-Exp(-(Vm+3)/13)) is 0/0, so a constant is used there.
        If Vm = -3 Then
            IKpl = P_Kpl * GHKK * 13.0077
        Else
            IKpl = P_Kpl * GHKK * (Vm + 3) / (1 - Exp(-(Vm + 3) / 13))
        End If

    End Sub

    Public Sub calculateIbNSC()

        ' Ungated background current: plain GHK flux with potassium permeability 0.4 of sodium
        ' (0.056).
        IbnscNa = P_bnscNa * GHKNa
        IbnscK = P_bnscK * GHKK
        Ibnsc = IbnscNa + IbnscK

    End Sub

    Public Sub calculateIbCa()
        IbCa = 2 * P_bCa * GHKCa
    End Sub

    Public Sub calculateIL_Ca()
        ' Activation by cytosolic calcium, Hill coefficient 3, half at 0.0012 mM: Caf_cyt = 0.0012
        ' gives half of PLCCa*GHK.
        ILCCaNa = PLCCa * GHKNa / (1 + (0.0012 / Caf_cyt) ^ 3)
        ILCCaK = PLCCa * GHKK / (1 + (0.0012 / Caf_cyt) ^ 3)

        ILCCa = ILCCaNa + ILCCaK

    End Sub

    ''' <summary>
    ''' Rapid-equilibrium buffering: free + Bt*free/(free+Km) = total rearranges to free^2 +
    ''' (Bt-total+Km)*free - Km*total = 0, and the positive root is taken. For total &gt;= 0, c
    ''' &lt;= 0 so the root is never negative; total = 0 gives exactly 0.
    ''' </summary>
    Public Sub CaBuffer()
        Dim a, b, c As Double

        a = 1
        b = CMDNt - totCa_cyt + KmCMDN
        c = -KmCMDN * totCa_cyt
        ' Calmodulin is the only cytosolic buffer solved here; troponin binding is integrated in
        ' Contraction and enters through CaTropC.
        Caf_cyt = (-b + Sqrt(b * b - 4 * a * c)) / (2 * a)


        a = 1
        b = CSQNt - totCa_SRrel + KmCSQN
        c = -KmCSQN * totCa_SRrel
        ' Same quadratic with calsequestrin sets free calcium in the release compartment from
        ' totCa_SRrel.
        Caf_SRrel = (-b + Sqrt(b * b - 4 * a * c)) / (2 * a)

    End Sub

    ''' <summary>
    ''' Returns the current through ByRef Igj, positive when side a is more positive: Vma = -80, Vmb
    ''' = -85 and equal K give 5*gGap.
    ''' </summary>
    Public Sub Igapjunc(ByRef Igj As Double, ByVal gGap As Double, ByVal Vma As Double, ByVal Vmb As Double, ByVal Ka As Double, ByVal Kb As Double)
        ' Equal K on both sides makes the log term 0, and the current is then purely ohmic. A
        ' zero concentration makes the log infinite.
        Igj = gGap * (Vma - Vmb + RTF * Log(Ka / Kb))

    End Sub

    Public Sub Iexternal(ByRef Iext As Double, ByVal igja As Double, ByVal igjb As Double)

        ' The parameter named Iext hides the field of the same name, so only the caller's variable
        ' is written; the class field Iext is not changed.
        Iext = -igja + igjb

    End Sub

    ''' <summary>
    ''' The order matters: CaBuffer supplies free calcium to NernstGHK; GHK terms feed the currents;
    ''' currents feed dVmdt; SRCadynamics needs this step's L-type state; Contraction sets CaTropC,
    ''' which CellIonConc uses. Ipip keeps whatever calculateIext last set.
    ''' </summary>
    Public Sub Preparedydt(ByVal sweeptime As Double)
        CaBuffer()
        NernstGHK()
        MembraneCurrent(sweeptime)
        MembranePotentials()
        SRCadynamics()
        Contraction()
        CellIonConc()

    End Sub


    Public Sub CellIonConc()

        ' Stoichiometry: the Na/K pump moves 2 K in and 3 Na out per unit current; the exchanger
        ' moves 3 Na per unit and carries -2 in the calcium balance.
        IKnet = INa_K + ICaLK + IK1 + IKr + IKsK + ItoK + IKpl + IKATP + IbnscK + ILCCaK - (2 * INaK)
        INanet = INa_Na + ICaLNa + ItoNa + IKsNa + IbnscNa + ILCCaNa + 3 * INaK + 3 * INaCa
        ICanet = ICaLCa + ICaT + IbCa - 2 * INaCa

        ' External currents IextK and Ipip are booked as potassium, matching their use in dVmdt.
        dKidt = (-(IKnet + IextK + Ipip) / Vi / F)
        dNaidt = -(INanet / Vi / F)
        ' Divided by 2 for the calcium valence; totCa_cyt covers free plus calmodulin-bound
        ' calcium, so net troponin release CaTropC is added separately.
        dtotCa_cytdt = (-(ICanet - IrelRyR + IsrCaPup - IsrLeak) / Vi / F / 2) + CaTropC
        ' Release compartment gains from transfer and loses to RyR release; its volume Vrel is
        ' used, while the uptake compartment below uses Vup.
        dtotCa_SRreldt = ((IsrTransfer - IrelRyR) / 2 / Vrel / F)
        dCa_SRupdt = (IsrCaPup - IsrTransfer - IsrLeak) / 2 / Vup / F

    End Sub

    Public Sub MembranePotentials()

        ILB = IKpl + Ibnsc + IbCa + IKATP + ILCCa
        ' Outward currents are positive, so the sum is negated in dVmdt; with Cm = 48, a net 48 pA
        ' gives dVmdt = -1.
        Itot = INa + ICaL + ICaT + IK1 + IKr + IKs + IKto + ILB + INaK + INaCa

        dVmdt = -(Itot + IextK + Ipip) / Cm
    End Sub

    Public Sub NernstGHK()
        ENa = RTF * Log(Nae / Nai)
        EK = RTF * Log(Ke / Ki)
        ' RTF2 is used for calcium because of its valence of 2; a zero Caf_cyt makes the log
        ' infinite.
        ECa = RTF2 * Log(Cae / Caf_cyt)

        ENaCa = 3 * ENa - 2 * ECa
        ENaK = -200

        ' GHK factor x/(1-e^-x) tends to 1 as Vm goes to 0, so the zero branch gives the exact
        ' limit; at Vm = 0, GHKK reduces to Ki - Ke.
        Denominator = 1 - Exp(-Vm / RTF2)
        If Denominator = 0 Then
            GHKCa = 1
        Else
            GHKCa = Vm / RTF2 / Denominator
        End If
        GHKCa *= (Caf_cyt - Cae * Exp(-Vm / RTF2))

        Denominator = 1 - Exp(-Vm / RTF)
        If Denominator = 0 Then
            GHKK = 1
        Else
            GHKK = Vm / RTF / Denominator
        End If
        GHKK *= (Ki - Ke * Exp(-Vm / RTF))

        ' Reuses the potassium Denominator, which is the same expression in Vm/RTF.
        If Denominator = 0 Then
            GHKNa = 1
        Else
            GHKNa = Vm / RTF / Denominator
        End If
        GHKNa *= (Nai - Nae * Exp(-Vm / RTF))

    End Sub

    Public Sub MembraneCurrent(ByVal sweeptime As Double)
        calculateINa()
        calculateICaL()
        calculateICaT()
        calculateIK1()
        calculateIKs()
        calculateIKto()
        calculateIKr()
        calculateIKpl()
        calculateIbNSC()
        calculateIbCa()
        calculateIL_Ca()
        calculateIKATP()
        calculateNaK()
        calculateNaCa()

    End Sub

    Public Sub SRCadynamics()

        calculateSERCA()
        calculateRyR()
        calculateSRCatransfer()
        calculateSRCaleak()

    End Sub

    ''' <summary>
    ''' Every integrated state is updated from derivatives computed before this call, so the update
    ''' order has no effect. ATPConcentrations scales its per-step tallies by the field dt, not by
    ''' this argument. half_SL and Caf_cyt are not integrated here.
    ''' </summary>
    Public Sub EulerMethod(ByVal dt As Double)

        Vm += dVmdt * dt

        us_Na += dus_Nadt * dt
        C_Na += dC_Nadt * dt
        O_Na += dO_Nadt * dt
        I_Na += dI_Nadt * dt


        us_CaL += dus_CaLdt * dt

        vC_CaL += dvC_CaLdt * dt
        O_CaL += dO_CaLdt * dt
        I_CaL += dI_CaLdt * dt

        U_CaL += dU_CaLdt * dt
        UCa_CaL += dUCa_CaLdt * dt
        cC_CaL += dcC_CaLdt * dt

        d_CaT += dd_CaTdt * dt
        f_CaT += df_CaTdt * dt

        O_K1 += dO_K1dt * dt

        y1_Kr += dy1_Krdt * dt
        y2_Kr += dy2_Krdt * dt
        y3_Kr += dy3_Krdt * dt

        y1_Ks += dy1_Ksdt * dt
        y2_Ks += dy2_Ksdt * dt
        y1_Kto += dy1_Ktodt * dt
        y2_Kto += dy2_Ktodt * dt

        PXi_NaCa += dPXi_NaCadt * dt
        PXi_NaK += dPXi_NaKdt * dt

        PXi_CaP += dPXi_CaPdt * dt
        C_RyR += dC_RyRdt * dt
        O_RyR += dO_RyRdt * dt

        totCa_cyt += dtotCa_cytdt * dt

        totCa_SRrel += dtotCa_SRreldt * dt
        Ca_SRup += dCa_SRupdt * dt

        Ki += dKidt * dt
        Nai += dNaidt * dt

        TCa += dTCadt * dt
        TCaCB += dTCaCBdt * dt
        TCB += dTCBdt * dt

        ' h_CB was already adjusted by the force-balance search in Contraction; this adds the
        ' relaxation toward limith_CB.
        h_CB += dh_CBdt * dt

        ATP += dATPdt * dt
        ' Floor keeps ATP positive so the divisions by ATP in calculateICaL, calculateNaK and
        ' calculateSERCA stay finite.
        If ATP < 0.0001 Then
            ATP = 0.0001
        End If

    End Sub

    ''' <summary>
    ''' Uses INaK, IsrCaPup and TCaCB from the latest Preparedydt, so it belongs between that call
    ''' and EulerMethod.
    ''' </summary>
    Public Sub ATPConcentrations()
        ADP = NucleotideTotal - ATP

        ' Production is proportional to ADP = 5 - ATP; consumption is one ATP per pump cycle, one
        ' per two calcium ions by SERCA (charge 2 each, hence /4), and 0.4 per crossbridge-bearing
        ' troponin.
        dATPdt = (alfaADP * effiADP * ADP) - (INaK / F / Vi + IsrCaPup / F / 4 / Vi + 0.4 * TCaCB * TRPNt)

        ATPbyINaK = INaK / F / Vi * dt
        ATPbyIsrCaPup = IsrCaPup / F / 4 / Vi * dt
        ATPbyCntr = (0.4 * TCaCB * TRPNt) * dt
        SumATPbyPumps += ATPbyINaK + ATPbyIsrCaPup
        SumATPbyCntr += ATPbyCntr

        ' minL and maxL only move outward from their current values, so they need seeding with a
        ' real length before the first call.
        If half_SL < minL Then
            minL = half_SL
        End If
        If half_SL > maxL Then
            maxL = half_SL
        End If

    End Sub


    Public Sub Energy()
        ' SumATPbyCntr (mM) times Vi/1e15 (litres) gives mmol; times 48 kJ/mol gives joules; times
        ' 1e12 gives picojoules.
        CellENGfromSumATPbyCntr = ((SumATPbyCntr * Vi / 1000000000000000.0#) * ATPenergy) * 1000000000000.0#

    End Sub

    Public Sub Contraction()
        'Myofilament calcium buffering dynamics and effect of system dynamics on the isometric tension   
        'calcium buffering by troponin                                                       
        Tfree = 1 - TCa - TCaCB - TCB

        ' Overlap factor peaks at 1 when half_SL = 1.17; at 0.97 it is exp(-20*0.04), about 0.449.
        availableFrac = (1 / (Exp(EffectiveF * (half_SL - limithalf_SL) ^ 2)))

        Q1 = a1_TRP * Caf_cyt * Tfree - b1_TRP * TCa
        Q2 = a2_TRP * TCa * availableFrac - b2_TRP * TCaCB
        Q3 = a3_TRP * TCaCB - b3_TRP * Caf_cyt * TCB
        ' The a5 terms detach crossbridges in proportion to the squared sliding velocity; Q5
        ' returns TCaCB directly to Tfree.
        Q4 = a4_TRP * TCB + a5_TRP * (dh_CBdt ^ 2) * TCB
        Q5 = a5_TRP * (dh_CBdt ^ 2) * TCaCB

        dTCadt = Q1 - Q2
        dTCaCBdt = Q2 - Q3 - Q5
        dTCBdt = Q3 - Q4

        avlN_CB = Af_CB * TRPNt * (TCaCB + TCB)
        F_CB = avlN_CB * h_CB
        x_SL = half_SL - h_CB
        'system dynamic effect on the isometric tension when sliding filament is locked in              
        tempHalf_SL = half_SL 'this temporary value  possibly change during loop
        ' Elastic force is zero at 0.97 and grows with the fifth power of the distance from that
        ' length.
        F_Ec = Kf_Ec * (ZeroForceEL - tempHalf_SL) ^ 5 + KfL_Ec * (ZeroForceEL - tempHalf_SL)

        netF_new = F_Ext + F_Ec - F_CB

        ' Step direction: positive net force means increasing h_CB raises F_CB and lowers F_Ec,
        ' driving the net toward zero. If the net is exactly zero the old Resolution is kept, but
        ' the loop exits immediately.
        If netF_new > 0 Then
            Resolution = 0.000005
        End If
        If netF_new < 0 Then
            Resolution = -0.000005
        End If

        ' Steps h_CB by 5e-6 with x_SL fixed until net force changes sign, hits zero, or the
        ' length passes limithalf_SL. In that last case tempHalf_SL is already past the limit and
        ' becomes half_SL.
        Do
            netF_old = netF_new
            If (netF_old = 0) Then
                Exit Do
            End If
            h_CB = h_CB + Resolution
            tempHalf_SL = x_SL + h_CB

            If (tempHalf_SL > limithalf_SL) Then
                Exit Do
            End If

            F_Ec = Kf_Ec * (ZeroForceEL - tempHalf_SL) ^ 5 + KfL_Ec * (ZeroForceEL - tempHalf_SL)
            F_CB = avlN_CB * h_CB

            netF_new = F_Ext + F_Ec - F_CB
        Loop While (netF_new * netF_old > 0)

        ' Crossbridge strain relaxes toward limith_CB at rate 1.2; Contraction reads this value on
        ' the next step through the a5 terms.
        dh_CBdt = -SlidingRate * (h_CB - limith_CB)
        half_SL = tempHalf_SL

        ' Net calcium returned to the cytosol by troponin: unbinding from TCaCB to TCB and
        ' velocity detachment, minus binding to free troponin. It is scaled by TRPNt.
        CaTropC = TRPNt * (Q3 + Q5 - Q1)

    End Sub

    Public Sub externalIon()

        ' First-order approach to the target bath values, using the field dt: 0.002*0.02 = 4e-5 of
        ' the gap per call, so Ke = 5.4 with newKe = 10.4 rises by 0.0002.
        Cae += BathDiffusion * dt * (newCae - Cae)
        Nae += BathDiffusion * dt * (newNae - Nae)
        Ke += BathDiffusion * dt * (newKe - Ke)

    End Sub

End Class
