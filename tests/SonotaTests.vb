' Each step of module Sonota as RunCalculation calls it, on the inputs of SonotaInput (calendar
' "1_0": every month a code-2 day, a code-7 day and a code-0 day) with day hours 9 to 18. The
' expected values are worked by hand from those inputs.
Public Class SonotaTests
    Private Sub Prepare()
        WriteSonotaInputs(NewProject())
        Yflg = 0 : NEN = 2023 : RCNT = 2 : DTIME(1) = 9 : DTIME(2) = 18
        KW = 2 : MJ = 1 : GAS(1) = 2 : OIL(1) = 1 : DHC = 1 : ELE_A = 2 : TRNS = 1 : ETOTAL = 0
    End Sub

    Private Sub Eq(ByVal expected As Double, ByVal actual As Double)
        Assert.Equal(expected, actual, 6)
    End Sub

    ' Sum over the hours and days of month m for usage unit (or block) u.
    Private Function Tot(ByVal a(,,,) As Double, ByVal m As Integer, ByVal u As Integer) As Double
        For h = 1 To 24
            For d = 1 To 31
                Tot += a(h, d, m, u)
            Next
        Next
    End Function

    Private Function Tot(ByVal a(,,,,) As Double, ByVal k As Integer, ByVal m As Integer, ByVal u As Integer) As Double
        For h = 1 To 24
            For d = 1 To 31
                Tot += a(k, h, d, m, u)
            Next
        Next
    End Function

    ' Lighting, record 1 (unit 1): 1 an hour over hours 9-20 on the code-2 day, half on the code-7
    ' day, hours 11-15 halved by CON2A. Sockets, record 2 (unit 2): 24 over 24 hours less CLoad 0.25
    ' and, in months 7-9 (FST-FET), LGload 0.5, clamped at 0; the code-7 day has no profile and takes
    ' the floor CON1A; plus HUKA 6 over hours 19-24 on the code-2 day.
    <Fact>
    Sub LightingAndSockets()
        Prepare()
        照明コンセント計算()
        Assert.Equal(0, ERflg)
        Eq(11.25, LGM_D(1, 1)) : Eq(3, LGM_N(1, 1)) : Eq(0, LGM_D(1, 2))
        Eq(10, COM_D(1, 2)) : Eq(20, COM_N(1, 2)) : Eq(2.5, COM_D(7, 2)) : Eq(9.5, COM_N(7, 2)) : Eq(0, COM_D(1, 1))
        Eq(135, LGY_D(0)) : Eq(36, LGY_N(0)) : Eq(97.5, COY_D(0)) : Eq(208.5, COY_N(0))
        Eq(14.25, Tot(LGT_R, 1, 1)) : Eq(0, Tot(LGT_R, 1, 2)) : Eq(12, Tot(CON_R, 7, 2))
    End Sub

    ' Record 1 (unit 1): level 1 over hours 9-18 on the code-2 day and 9-12 on the code-7 day, 0.03
    ' in every other hour. Record 2 (unit 2, REG 2, TRS 2): 8.5 to 17.25 on the code-2 day, so hour 9
    ' is 0.515 and hour 18 is 0.2725; KAN0 keeps it without TRS.
    <Fact>
    Sub Ventilation()
        Prepare()
        換気計算()
        Assert.Equal(0, ERflg)
        Eq(14.48, KAM_D(1, 1)) : Eq(1.26, KAM_N(1, 1)) : Eq(37.55, KAM_D(5, 2)) : Eq(5.04, KAM_N(5, 2))
        Eq(624.36, KAY_D(0)) : Eq(75.6, KAY_N(0))
        Eq(42.59, Tot(KAN_R, 5, 2)) : Eq(1.03, KAN0(9, 1, 5, 2)) : Eq(0.545, KAN0(18, 1, 5, 2))
    End Sub

    ' Record 1 (unit 1, "0501", electric): COFS x LPP 100 x (60 - 15) / 1000 / GSU 0.9 x KW over
    ' hours 7-10, nothing in months 7-8 (FST 1, KDo-KSu). Record 2 (unit 2, "0202", gas): the yearly
    ' 240 shared by the code-2 and code-7 days, / GAS(1), over hours 18-21.
    <Fact>
    Sub HotWater()
        Prepare()
        給湯計算()
        Assert.Equal(0, ERflg)
        Eq(15, KYM_D(1, 1, 1)) : Eq(15, KYM_N(1, 1, 1)) : Eq(0, KYM_D(1, 7, 1)) : Eq(0, KYM_N(1, 8, 1)) : Eq(15, KYM_D(1, 9, 1))
        Eq(2.5, KYM_D(2, 1, 2)) : Eq(7.5, KYM_N(2, 1, 2)) : Eq(0, KYM_D(1, 1, 2))
        Eq(150, KYY_D(1, 0)) : Eq(150, KYY_N(1, 0)) : Eq(30, KYY_D(2, 0)) : Eq(90, KYY_N(2, 0))
        Eq(30, Tot(KYU_R, 1, 1, 1)) : Eq(10, Tot(KYU_R, 2, 1, 2))
    End Sub

    ' Record 1 (unit 1, "0501"): PP2 10 x JT 50 % in hours 17-19 (QR2 20 is excluded) of working
    ' days. Record 2 (unit 2, "0106"): gas 1 x GAS(1) = 2, half (HRT 50) as electricity / ELE_A and
    ' half as gas, plus JKAN x LO x PP1 (8, 4), a quarter in each of hours 11-14, less ventilation
    ' record 2 (FST) hour by hour: 2.125 - 2 on the code-2 day, 1.125 - 0.06 on the code-7 day.
    <Fact>
    Sub CookingAfterVentilation()
        Prepare()
        換気計算()
        調理計算()
        Assert.Equal(0, ERflg)
        Eq(20, CHM_D(1, 1, 1)) : Eq(10, CHM_N(1, 1, 1))
        Eq(4.76, CHM_D(1, 1, 2)) : Eq(0, CHM_N(1, 1, 2)) : Eq(1, CHM_D(2, 1, 2))
        Eq(297.12, CHY_D(1, 0)) : Eq(120, CHY_N(1, 0)) : Eq(12, CHY_D(2, 0))
        Eq(0.125, CHO_R(1, 11, 1, 3, 2)) : Eq(1.065, CHO_R(1, 13, 2, 3, 2)) : Eq(30, Tot(CHO_R, 1, 3, 1))
    End Sub

    ' The periods are dated in NEN (2023, a February of 28 days). Record 1 (unit 1): 120 a
    ' month x (1 + 0.05 x (day-weighted REYS - 23)), 0.9 in January, 0.95 in February (14 days at
    ' 21, 14 at 23), 1.05 in June, 1.1 in July, spread evenly over 24 hours. Record 2 (unit 2, one
    ' period all year at 23): 10 x REG 2 x SKD (3 in January) over hours 9-18.
    <Fact>
    Sub Refrigeration()
        Prepare()
        冷凍冷蔵計算()
        Assert.Equal(0, ERflg)
        Eq(45, REM_D(1, 1)) : Eq(63, REM_N(1, 1)) : Eq(47.5, REM_D(2, 1)) : Eq(66.5, REM_N(2, 1))
        Eq(52.5, REM_D(6, 1)) : Eq(77, REM_N(7, 1))
        Eq(60, REM_D(1, 2)) : Eq(0, REM_N(1, 2)) : Eq(20, REM_D(2, 2))
        Eq(882.5, REY_D(0)) : Eq(843.5, REY_N(0))
        Eq(114, Tot(REI_R, 2, 1)) : Eq(60, Tot(REI_R, 1, 2))
    End Sub

    ' Block 1: the yearly 2880 shared by the code-2 and code-7 days, over hours 7-18 (SR 6, RTM 18).
    ' Block 2: ELP1 x HT_T x ELP2 = 20 x JT 50 % in hours 18-21 of code-2 and code-7 days.
    <Fact>
    Sub Lifts()
        Prepare()
        昇降機計算()
        Assert.Equal(0, ERflg)
        Eq(200, ELM_D(1, 1)) : Eq(40, ELM_N(1, 1)) : Eq(20, ELM_D(1, 2)) : Eq(60, ELM_N(1, 2))
        Eq(2640, ELY_D(0)) : Eq(1200, ELY_N(0)) : Eq(320, Tot(ELV, 1, 0))
    End Sub

    ' The yearly 4800 / ELE_A shared by the code-2 and code-7 days (SKD 0.5 in February), over hours
    ' 15-22.
    <Fact>
    Sub WaterSupply()
        Prepare()
        給排水計算()
        Assert.Equal(0, ERflg)
        Eq(100, HAM_D(1, 0)) : Eq(100, HAM_N(1, 0)) : Eq(50, HAM_D(2, 0))
        Eq(1150, HAY_D(0)) : Eq(1150, HAY_N(0)) : Eq(200, Tot(HAI, 1, 0))
    End Sub

    ' Every calendar day: block 1 at 1 an hour in hours 7-18 (JTM 12), block 2 at 0.5 all day.
    <Fact>
    Sub VendingMachines()
        Prepare()
        自動販売機計算()
        Assert.Equal(0, ERflg)
        Eq(45, JHM_D(1, 0)) : Eq(27, JHM_N(1, 0)) : Eq(540, JHY_D(0)) : Eq(324, JHY_N(0)) : Eq(72, Tot(JHN, 1, 0))
    End Sub

    ' The steps in RunCalculation's order, with TRNS 1, add their electricity to ETOTAL: 300 + 477 +
    ' 699.96 + 417.12 + 1726 + 3840 + 2300 + 864. With TR 10, PA = ETOTAL / 87600 = 0.1212795 and the
    ' loss is TR x (1.7 + PA^2 x 11) / 1000 = 0.0186180 in every hour of every calendar day.
    <Fact>
    Sub TransformerLossFromAllSteps()
        Prepare()
        給湯計算() : 照明コンセント計算() : 換気計算() : 調理計算()
        冷凍冷蔵計算() : 昇降機計算() : 給排水計算() : 自動販売機計算()
        Eq(10624.08, ETOTAL)
        トランス損失計算()
        Assert.Equal(0, ERflg)
        Eq(0.018618, TRS(1, 3, 12, 0)) : Eq(0.558539, TRM_D(1, 0)) : Eq(0.781954, TRM_N(1, 0))
        Eq(6.702465, TRY_D(0)) : Eq(9.383451, TRY_N(0))
    End Sub
End Class
