''' <summary>
''' Fills the shared GDB and GAH tables from fixed-column weather files and converts between
''' psychrometric quantities. The first routine reads one year's file, then, when Yflg is 1, adds
''' months 1 to 3 from the next year's file, using SR3, KishoPath, KNEN and the two arrays, all
''' declared outside this module. GetPsychrometricValue picks a conversion from a three-letter code,
''' scales its inputs and output by 1000 where the code has "X", and calls the closed-form fits
''' below. It falls back to bisection when an input is outside a fit's range.
''' </summary>
Module AirCond
    Sub 気象データ読込み()
        ' Each record is seven lines. The first line holds 24 three-character hourly fields, with
        ' month-index fields at columns 75 and 77. The second line holds 24 more fields. The
        ' remaining five lines are skipped.
        SR3 = New System.IO.StreamReader(KishoPath & KNEN & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        Dim SData As String
        Dim IYY As Integer
        Dim IMM As Integer
        Dim I As Integer
        While (Not (SR3.EndOfStream = True))
            SData = SR3.ReadLine()
            ' Val of a blank or non-numeric field gives 0, so such a record is stored at index 0.
            IYY = Val(Mid(SData, 75, 2))
            IMM = Val(Mid(SData, 77, 2))
            For I = 1 To 24
                ' GDB fields carry an offset of 500 and one decimal, so "523" becomes (523 - 500)
                ' / 10 = 2.3.
                GDB(I, IMM, IYY) = (Val(Mid(SData, (I - 1) * 3 + 1, 3)) - 500) / 10
            Next
            SData = SR3.ReadLine()
            For I = 1 To 24
                ' GAH fields have no offset, so "123" becomes 12.3.
                GAH(I, IMM, IYY) = Val(Mid(SData, (I - 1) * 3 + 1, 3)) / 10
            Next
            For I = 1 To 5
                SData = SR3.ReadLine()
            Next
        End While
        SR3.Close()
        If Yflg = 1 Then
            ' The & operator binds more loosely than +, so KNEN + 1 is added before it is joined
            ' into the file name.
            SR3 = New System.IO.StreamReader(KishoPath & KNEN + 1 & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
            While (Not (SR3.EndOfStream = True))
                SData = SR3.ReadLine()
                IYY = Val(Mid(SData, 75, 2))
                IMM = Val(Mid(SData, 77, 2))
                If IYY >= 1 And IYY <= 3 Then
                    For I = 1 To 24
                        GDB(I, IMM, IYY) = (Val(Mid(SData, (I - 1) * 3 + 1, 3)) - 500) / 10
                    Next
                End If
                ' The second line is still read when IYY is outside 1 to 3, which keeps the loop
                ' aligned on seven-line records.
                SData = SR3.ReadLine()
                If IYY >= 1 And IYY <= 3 Then
                    For I = 1 To 24
                        GAH(I, IMM, IYY) = Val(Mid(SData, (I - 1) * 3 + 1, 3)) / 10
                    Next
                End If

                For I = 1 To 5
                    SData = SR3.ReadLine()
                Next
            End While
            SR3.Close()
        End If
    End Sub

    ''' <summary>
    ''' Characters two and three of C3 name the inputs and character one names the result, using D,
    ''' X, E, R, W and similar letters. A code whose position two or three is "X" has that argument
    ''' divided by 1000 first. An unmatched code returns 0.
    ''' </summary>
    Function GetPsychrometricValue(C3 As String, AAA1 As Double, AAA2 As Double) As Double
        Dim FPSY0 As Double = 0
        Dim T1 As Double = AAA1
        Dim XA As Double = AAA2
        If Mid(C3, 2, 1) = "X" Then
            T1 /= 1000
        End If
        If Mid(C3, 3, 1) = "X" Then
            XA /= 1000
        End If

        Dim P1 As Double = T1
        Dim XA0 As Double = XA
        Select Case C3
            ' These codes give the arguments in the other order, so swapping them makes each pair,
            ' such as "RDX" and "RXD", reach the same case with P1 first.
            Case "RXD", "EXD", "DEX", "XED", "DRE", "DRX", "WXD", "XRD", "ERD"
                P1 = XA
                XA0 = T1
        End Select
        Select Case C3
            Case "PSW"
                FPSY0 = SaturationPressureWater(P1) : GoTo Final
            Case "PSI"
                FPSY0 = PSIF(P1) : GoTo Final
            Case "DPF", "DPX"
                ' P1 is divided by 1000 here in addition to any scaling from an "X" in position
                ' two.
                FPSY0 = DewPointFromHumidityRatio(P1 / 1000) : GoTo Final
            Case "DPH", "DHF"
                FPSY0 = SaturationTemperatureFromEnthalpy(P1) : GoTo Final
            Case "XSF"
                FPSY0 = SaturatedHumidityRatio(P1) : GoTo Final
            Case "XHF"
                FPSY0 = HumidityRatioFromEnthalpy(P1) : GoTo Final
            Case "RDX", "RXD"
                Dim PSW0 As Double
                ' Below 0 the ice fit PSIF is used instead of the water fit, as in every branch
                ' that needs a saturation pressure.
                If P1 >= 0 Then
                    PSW0 = SaturationPressureWater(P1)
                Else
                    PSW0 = PSIF(P1)
                End If
                Dim PX1 = PressureFromHumidityRatio(XA0)
                ' The result is the ratio of vapour pressure to saturation pressure, not a
                ' percentage.
                FPSY0 = PX1 / PSW0
                GoTo Final
            Case "EDX", "EXD"
                FPSY0 = EnthalpyFromTempAndHumidity(P1, XA0) : GoTo Final
            Case "DXE", "DEX"
                FPSY0 = DEXF(XA0, P1) : GoTo Final
            Case "XDE", "XED"
                FPSY0 = HumidityFromEnthalpyAndTemp(P1, XA0) : GoTo Final
            Case "DER", "DRE"
                Dim TW As Double, PSW As Double, PW As Double, PX As Double, RH As Double, TA As Double, TB As Double
                ' A fitted formula covers P1 from -5 to 30 with a ratio from 0.9 to 1. Other
                ' inputs are solved by bisection.
                If (P1 >= -5 And P1 <= 30) And (XA0 >= 0.9 And XA0 <= 1) Then
                    If P1 <> 2.253 Then
                        FPSY0 = DryBulbFromEnthalpyRatio(P1, XA0)
                    Else
                        FPSY0 = DryBulbFromEnthalpyRatioSimple(P1, XA0)
                    End If
                Else
                    ' The bracket is TW (low) to TA (high). Within -5 to 30, TA is the dry-bulb of
                    ' a state with the target ratio at the saturation temperature. Above 30 TW
                    ' starts at 40 and TA is capped at 100. Below -5 TW starts at -50.
                    If (P1 >= -5 And P1 <= 30) Then
                        TW = SaturationTemperatureFromEnthalpy(P1)
                        If TW >= 0 Then
                            PSW = SaturationPressureWater(TW)
                        Else
                            PSW = PSIF(TW)
                        End If
                        PW = PSW * XA0
                        PX = HumidityRatioFromPressure(PW)
                        TA = DEXF(P1, PX)
                    ElseIf P1 > 30 Then
                        TW = 40
                        TA = DEXF(P1, 0) : If TA > 100 Then TA = 100
                    Else
                        TW = -50
                        TA = DEXF(P1, 0)
                    End If
                    Do
                        TB = (TW + TA) / 2
                        ' The search stops once the bracket is 0.01 wide or the ratio is within
                        ' 0.0001 of the target.
                        If TA - TW <= 0.01 Then Exit Do
                        If TB >= 0 Then
                            PSW = SaturationPressureWater(TB)
                        Else
                            PSW = PSIF(TB)
                        End If
                        PX = HumidityFromEnthalpyAndTemp(TB, P1)
                        PW = PressureFromHumidityRatio(PX)
                        RH = PW / PSW
                        If Math.Abs(RH - XA0) <= 0.0001 Then Exit Do
                        ' A ratio above the target means TB is too cold for this enthalpy, so the
                        ' lower bound moves up.
                        If RH > XA0 Then
                            TW = TB
                        Else
                            TA = TB
                        End If
                    Loop
                    FPSY0 = TB
                End If
                GoTo Final
            Case "DXR", "DRX"
                Dim PW As Double, X1 As Double, TW As Double, TA As Double, TB As Double, PSW As Double
                ' The vapour pressure divided by the ratio gives the saturation pressure at the
                ' dry-bulb. Its humidity ratio X1 then selects the dew-point method.
                PW = PressureFromHumidityRatio(P1)
                PSW = PW / XA0
                X1 = HumidityRatioFromPressure(PSW)
                ' The fitted dew-point curve is used only for X1 from 0.001 to 0.035. Outside that
                ' range the saturation curve is bisected, over water from 30 to 100 and over ice
                ' from -50 to -15.
                If X1 >= 0.001 And X1 <= 0.035 Then
                    TB = DewPointFromHumidityRatio(X1)
                ElseIf X1 > 0.035 Then
                    TW = 30
                    TA = 100
                    Do
                        TB = (TW + TA) / 2
                        If TA - TW <= 0.01 Then Exit Do
                        PW = SaturationPressureWater(TB)
                        If Math.Abs(PW - PSW) <= 0.01 Then Exit Do
                        ' A saturation pressure above the target means TB is too high, so the
                        ' upper bound moves down.
                        If PW > PSW Then
                            TA = TB
                        Else
                            TW = TB
                        End If
                    Loop
                Else
                    TW = -50
                    TA = -15
                    Do
                        TB = (TW + TA) / 2
                        If TA - TW <= 0.01 Then Exit Do
                        PW = PSIF(TB)
                        If Math.Abs(PW - PSW) <= 0.01 Then Exit Do
                        If PW > PSW Then
                            TA = TB
                        Else
                            TW = TB
                        End If
                    Loop
                End If
                FPSY0 = TB
                GoTo Final
            Case "WDX", "WXD"
                Dim HX As Double, TB As Double, TW As Double, TA As Double, PX As Double, PW As Double, HX1 As Double, HX2 As Double
                ' HX is the enthalpy of the given state. Between 0 and 35 a fit gives the wet-bulb
                ' directly. Elsewhere TB is bisected until the saturated enthalpy at TB, less a
                ' correction for the moisture difference, matches HX within 0.005.
                HX = EnthalpyFromTempAndHumidity(P1, XA0)
                If P1 >= 0 And P1 <= 35 Then
                    TB = WetBulbFromEnthalpyAndHumidity(HX, XA0)
                Else
                    If P1 > 35 Then
                        TW = 12
                        TA = 100
                        Do
                            TB = (TW + TA) / 2
                            If TA - TW <= 0.01 Then Exit Do
                            PW = SaturationPressureWater(TB)
                            PX = HumidityRatioFromPressure(PW)
                            HX1 = EnthalpyFromTempAndHumidity(TB, PX)
                            HX2 = HX1 - TB * (PX - XA0)
                            If Math.Abs(HX - HX2) <= 0.005 Then Exit Do
                            If HX > HX2 Then
                                TW = TB
                            Else
                                TA = TB
                            End If
                        Loop
                    Else
                        TW = -50
                        TA = 0
                        Do
                            TB = (TW + TA) / 2
                            If TA - TW <= 0.01 Then Exit Do
                            PW = PSIF(TB)
                            PX = HumidityRatioFromPressure(PW)
                            HX1 = EnthalpyFromTempAndHumidity(TB, PX)
                            ' Below 0 the correction coefficient is -79.5 + 0.5 * TB instead of
                            ' TB.
                            HX2 = HX1 - (-79.5 + 0.5 * TB) * (PX - XA0)
                            If Math.Abs(HX - HX2) <= 0.005 Then Exit Do
                            If HX > HX2 Then
                                TW = TB
                            Else
                                TA = TB
                            End If
                        Loop
                    End If

                End If
                FPSY0 = TB
                GoTo Final
            Case "XDR", "XRD"
                Dim PSW As Double, PW As Double
                ' The humidity ratio at dry-bulb P1 is found by scaling the saturation pressure by
                ' the ratio XA0.
                If P1 >= 0 Then
                    PSW = SaturationPressureWater(P1)
                Else
                    PSW = PSIF(P1)
                End If
                PW = PSW * XA0
                FPSY0 = HumidityRatioFromPressure(PW)
                GoTo Final
            Case "EDR", "ERD"
                Dim PSW As Double, PW As Double
                If P1 >= 0 Then
                    PSW = SaturationPressureWater(P1)
                Else
                    PSW = PSIF(P1)
                End If
                PW = PSW * XA0
                ' The enthalpy at dry-bulb P1 uses the humidity ratio for ratio XA0.
                FPSY0 = EnthalpyFromTempAndHumidity(P1, HumidityRatioFromPressure(PW))
                GoTo Final
        End Select
Final:
        ' An "X" in position one scales the result by 1000, so "XDR" returns a humidity ratio
        ' times 1000.
        If Mid(C3, 1, 1) = "X" Then
            FPSY0 *= 1000
        End If
        Return FPSY0
    End Function

    Function CalcSpecificHeatOfAir(TT As Double) As Double
        Dim FCPX0 As Double
        '関数Cpa(x)
        Dim aa As Double = SaturationVaporPressure(TT)
        Dim ab As Double = SaturationPressureLogSlope(TT)
        Dim ac As Double = 597.3 + 0.441 * TT
        Dim ad As Double = 760 - aa
        ' cpa is 0.24 plus 0.622 times the derivative of aa*ac/(760 - aa). aa' is aa*ab because ab
        ' is the slope of ln aa, so this is the slope of the saturated enthalpy, multiplied by 1.2
        ' below.
        Dim cpa As Double = (aa * ab * ac * ad + aa * 0.441 * ad + aa * ac * aa * ab) / (ad * ad) * 0.622 + 0.24

        FCPX0 = 1.2 * cpa
        Return FCPX0
    End Function


    '=================================================
    '飽和水蒸気圧
    '@param T [℃]
    Function SaturationPressureWater(T As Double) As Double
        Dim PSWF0 As Double
        ' This is the exponential of a fifth-order polynomial in T, times 760.
        ' SaturationVaporPressure uses the same expression.
        PSWF0 = Math.Exp(((((6.18145E-12 * T - 3.429809E-09) * T + 1.113417E-06) * T - 0.0002986334) * T + 0.07265429) * T - 5.111336)
        PSWF0 *= 760
        Return PSWF0
    End Function

    '=================================================
    '飽和水蒸気圧
    '@param T [℃]
    Function PSIF(T As Double) As Double
        ' This has the same form as the water fit with different coefficients. Callers use it for
        ' temperatures below 0.
        PSIF = Math.Exp((((-6.42614E-09 * T + 9.63909E-07) * T - 0.0003069412) * T + 0.08233478) * T - 5.111472) * 760
    End Function

    '=================================================
    '@param T [℃]
    Function SaturatedHumidityRatio(T As Double) As Double
        ' The Math.Abs(T) term puts a kink at 0 so that one formula serves both sides of freezing.
        SaturatedHumidityRatio = Math.Exp((((2.406163E-09 * T + 1.404653E-06) * T - 0.0002874346) * T + 0.07788766) * T - 5.580079 - 0.00487304 * Math.Abs(T))
    End Function


    Function DewPointFromHumidityRatio(X As Double) As Double
        ' This is a polynomial in Math.Log(X) with a kink where Math.Log(X) equals -5.58015. X
        ' must be above 0.
        DewPointFromHumidityRatio = (((((-0.004687738 * Math.Log(X) - 0.1346113) * Math.Log(X) - 1.461462) * Math.Log(X) - 6.833415) * Math.Log(X) + 2.348375) * Math.Log(X) + 77.10049) + 0.8045291 * Math.Abs(Math.Log(X) + 5.58015)
    End Function


    '@return  X[kg/kg]
    Function HumidityRatioFromEnthalpy(H As Double) As Double
        ' Like the fits below, it adds a kink term at H = 2.253.
        HumidityRatioFromEnthalpy = ((((((2.459968E-12 * H - 2.183127E-10) * H + 7.038115E-09) * H - 8.6408E-08) * H - 5.057367E-07) * H + 3.98394E-05) * H + 0.0005312099) * H + 0.002379099 - 2.549837E-05 * Math.Abs(H - 2.253)
    End Function

    Function SaturationTemperatureFromEnthalpy(H As Double) As Double
        SaturationTemperatureFromEnthalpy = ((((((-3.175591E-09 * H + 3.111007E-07) * H - 1.128194E-05) * H + 0.0001571532) * H + 0.001196161) * H - 0.09913627) * H + 2.83559) * H - 5.902498 + 0.06304323 * Math.Abs(H - 2.253)
    End Function

    Function WetBulbFromEnthalpyAndHumidity(H As Double, X As Double) As Double
        ' The numerator and the X coefficient are both quartic or quintic in H. The formula is
        ' used only for dry-bulb 0 to 35.
        WetBulbFromEnthalpyAndHumidity = (((((2.766601E-07 * H - 4.048901E-05) * H + 0.002586479) * H - 0.09921376) * H + 2.897049) * H - 6.0524) / (1 + X * ((((1.107358E-06 * H - 0.0001433037) * H + 0.00733756) * H - 0.1948023) * H + 2.887669))
    End Function

    Function DryBulbFromEnthalpyRatio(H As Double, R As Double) As Double
        DryBulbFromEnthalpyRatio = ((0.261763 * H + 1.77114) * R + ((((1.03735E-06 * H - 8.01679E-05) * H + 0.00198978) * H - 0.00564373) * H - 1.16973) * H - 7.43944 - 0.0128788 * Math.Abs(H - 2.253)) * R + ((((((-3.16976E-09 * H + 3.10592E-07) * H - 1.23046E-05) * H + 0.000237208) * H - 0.00079491) * H - 0.093479) * H + 3.74365) * H - 0.23444 + 0.0759218 * Math.Abs(H - 2.253)
    End Function

    Function DryBulbFromEnthalpyRatioSimple(H As Double, R As Double) As Double
        ' As shown, the expression is identical to DryBulbFromEnthalpyRatio.
        DryBulbFromEnthalpyRatioSimple = ((0.261763 * H + 1.77114) * R + ((((1.03735E-06 * H - 8.01679E-05) * H + 0.00198978) * H - 0.00564373) * H - 1.16973) * H - 7.43944 - 0.0128788 * Math.Abs(H - 2.253)) * R + ((((((-3.16976E-09 * H + 3.10592E-07) * H - 1.23046E-05) * H + 0.000237208) * H - 0.00079491) * H - 0.093479) * H + 3.74365) * H - 0.23444 + 0.0759218 * Math.Abs(H - 2.253)
    End Function

    '@param T [℃]
    '@param  X [kg/kg]
    Function EnthalpyFromTempAndHumidity(T As Double, X As Double) As Double
        ' Enthalpy, dry-bulb and humidity ratio obey 1.2H = 0.288T + 727.344X. With T = 20 and X =
        ' 0.01, H = (5.76 + 7.27344) / 1.2 ≈ 10.861.
        EnthalpyFromTempAndHumidity = (0.288 * T + 0.727344 * X * 1000) / 1.2
    End Function

    '@param  X [kg/kg]
    Function DEXF(H As Double, X As Double) As Double
        ' This solves the same relation for T, so DEXF(10.861, 0.01) gives back about 20.
        DEXF = (1.2 * H - 0.727344 * X * 1000) / 0.288
    End Function

    '@return  X [kg/kg]
    '@param T [℃]
    Function HumidityFromEnthalpyAndTemp(T As Double, H As Double) As Double
        ' This solves the same relation for X, and its argument order is (T, H).
        HumidityFromEnthalpyAndTemp = (1.2 * H - 0.288 * T) / (0.727344 * 1000)
    End Function

    '@return  X [kg/kg]
    Function HumidityRatioFromPressure(P As Double) As Double
        ' This treats 760 as the total pressure. It is the inverse of PressureFromHumidityRatio,
        ' and P near 760 makes the result overflow.
        HumidityRatioFromPressure = 0.622 * P / (760 - P)
    End Function

    '@param  X [kg/kg]
    Function PressureFromHumidityRatio(X As Double) As Double
        ' For X = 0.01 the result is 760 * 0.01 / 0.632 ≈ 12.025, which maps back to 0.01 through
        ' HumidityRatioFromPressure.
        PressureFromHumidityRatio = 760 * X / (0.622 + X)
    End Function

    Function SaturationVaporPressure(T As Double) As Double
        Return Math.Exp(((((6.18145E-12 * T - 3.429809E-09) * T + 1.113417E-06) * T - 0.0002986334) * T + 0.07265429) * T - 5.111336) * 760
    End Function

    Function SaturationPressureLogSlope(T As Double) As Double
        ' This is the derivative of the exponent in SaturationVaporPressure, with each coefficient
        ' times its power, so it equals the slope of the log of that pressure.
        Return (((3.090725E-11 * T - 1.3719236E-08) * T + 3.340251E-06) * T - 0.0005972668) * T + 0.07265429
    End Function
End Module
