' Netugen through the program's own Kucho results: two AC units (zone 1 -> unit 1, usage unit 1;
' zone 2 -> unit 2, usage unit 2), one system with HS-1 then HS-2 for both modes.
' Coil loads: 7/1 10h 30 + 10, 7/1 20h 2 + 6 (night), 1/1 10h heating 20 + 5.
' Pump flows (m3/h) cooling/heating: unit 1 10/8, unit 2 6/4; pumps 0.05 and 0.04 kWh/m3.
Public Class NetugenTests
    Sub New()
        NewProject()
        KuchoGlobals(2, 2)
        KuchoDay(7, 1, 32, 15)
        KuchoDay(1, 1, 2, 3)
        TDAT(2, 10, 1, 7, 1) = 30 : TDAT(2, 10, 1, 7, 2) = 10
        TDAT(2, 20, 1, 7, 1) = 2 : TDAT(2, 20, 1, 7, 2) = 6
        TDAT(2, 10, 1, 1, 1) = -20 : TDAT(2, 10, 1, 1, 2) = -5
    End Sub

    ''' <summary>
    ''' Cal_Netugen_c.dat: pattern 1 (TW as given), system 1 serving units 1-2 with heat-source
    ''' units 1,2 in both modes, and one unit per row {code HS-n, machines, cooling capacity,
    ''' kind, main, auxiliary, heating capacity, kind, main, auxiliary}.
    ''' </summary>
    Shared Sub WriteNetugen(ByVal c As Integer, ByVal tw As Double, ByVal ParamArray u()() As Double)
        Dim L As New Collections.Generic.List(Of String) From {"1", "1", "1", "7", "12", "45", "40", CStr(tw), "7", "", "", "", "1", "1", "1-2", "1", "1,2", "1,2", "0.05", "0.04"}
        For j = 8 To 21 : L.Add("") : Next
        L.Add(CStr(u.Length))
        For i = 0 To u.Length - 1
            Dim x(100) As String
            x(1) = CStr(i + 1) : x(2) = "HS-" & u(i)(0) : x(5) = CStr(u(i)(1))
            For j = 0 To 3
                x(11 + j) = CStr(u(i)(2 + j)) : x(31 + j) = CStr(u(i)(6 + j))
            Next
            For j = 1 To 100 : L.Add(x(j)) : Next
        Next
        WriteSjis(ProjectPath & "Cal_Netugen_" & c & ".dat", L.ToArray())
    End Sub

    Sub RunCase(ByVal c As Integer)
        CaseNo = c : CaseNam = "CASE" & c
        WriteKucho(c, 2, {1, 100, 100, 10, 8, 1}, {2, 100, 100, 6, 4, 2})
        Kucho.空調運転計算()
        Assert.Equal(0, ERflg)
        Netugen.熱源運転計算()
        Assert.Equal(0, ERflg)
    End Sub

    <Fact>
    Sub ServesLoadsInOrderAndSharesEnergiesByUnitAndUsageUnit()
        ' HS-1 (2 x 10, electricity 0.25 and 0.02 per Mcal cooling; gas 0.1 and 0.01 heating),
        ' HS-2 (1 x 30, gas 0.1 and 0.03 cooling; electricity 0.3 heating). TW from the tower.
        WriteNetugen(0, -999, {1, 2, 10, 1, 0.25, 0.02, 10, 2, 0.1, 0.01}, {2, 1, 30, 2, 0.1, 0.03, 30, 1, 0.3, 0})
        TRNS = 1 : ETOTAL = 0
        RunCase(0)
        ' Kucho ran without fans, so ETOTAL holds Netugen's electricity alone.
        Assert.Equal(40, DTP(0, 10, 1, 7, 1), 9)
        Assert.Equal(25, DTP(1, 10, 1, 1, 1), 9)

        ' 7/1 10h, 40: HS-1 takes 20 (XQ 1: QC 1.0) = 5 kWh + 0.4 aux; HS-2 takes 20 (XQ 2/3,
        ' PC 0.5 + 0.5 XQ) = 2 * QC gas + 0.5 aux. Unit 1 takes 3/4, unit 2 1/4.
        Dim WBO0 = AirCond.GetPsychrometricValue("WDX", 32, 15)
        Dim TW0 = 24.8 + 1.04 * (WBO0 - 20)                   ' CDP rows 25/20, columns 20/25
        Dim QC2 = 1.0 + 0.02 * (TW0 - 25) - 0.25 * (2 / 3 - 0.2)  ' HS-2 QC over TW and XQ
        Assert.InRange(WBO0, 20, 25)
        Assert.Equal(3.75, NEM_D(0, 1, 7, 1), 9)
        Assert.Equal(2 * QC2 * 0.25, NEM_D(0, 2, 7, 2), 9)
        Assert.Equal(0.9 * 0.75, NEM_D(1, 1, 7, 1), 9)
        Assert.Equal(2 * QC2 * 0.75, NET_R(0, 2, 10, 1, 7, 1), 9)
        ' 20h (night), 8: HS-1 alone, XQ 0.4: QC 1.15, 8 * 0.25 * 1.15 = 2.3; aux 0.16. 1/4 : 3/4.
        Assert.Equal(2.3 * 0.75, NEM_N(0, 1, 7, 2), 9)
        Assert.Equal(0.16 * 0.25, NEM_N(1, 1, 7, 1), 9)
        Assert.Equal(2.3 * 0.75, NET_R(0, 1, 20, 1, 7, 2), 9)
        ' 1/1 10h heating, 25: HS-1 takes 20 (QH 1.0) = 2 gas + 0.2 aux; HS-2 5 = 1.5 kWh. 4/5 : 1/5.
        Assert.Equal(1.6, NEM_D(0, 2, 1, 1), 9)
        Assert.Equal(0.3, NEM_D(0, 1, 1, 2), 9)
        Assert.Equal(0.16, NEM_D(1, 1, 1, 1), 9)
        Assert.Equal(1.6 + 2 * QC2 * 0.75, NEY_D(0, 2, 1), 9)
        Assert.Equal(0, NEY_N(0, 2, 1), 9)
        ' Pumps: flow times line 6 (cooling) or 7 (heating).
        Assert.Equal(0.5, PEM_D(0, 7, 1), 9)
        Assert.Equal(0.3, PEM_N(0, 7, 2), 9)
        Assert.Equal(0.32, PEM_D(1, 1, 1), 9)
        Assert.Equal(0.16, PEY_D(1, 2), 9)
        Assert.Equal(0.5, PET_R(0, 20, 1, 7, 1), 9)
        Assert.Equal(0.16, PET_R(1, 10, 1, 1, 2), 9)
        ' Electricity: main 5 + 2.3 + 1.5, auxiliary 0.9 + 0.16 + 0.2, pumps 1.6 + 0.48.
        Assert.Equal(12.14, ETOTAL, 9)
    End Sub

    <Fact>
    Sub SizesInCaseZeroAndLaterCasesTakeItBackThroughMain()
        ' Peaks: cooling 40, heating 25, two units each: -999 machines become 1, and -999
        ' capacities 40 / 2 = 20 and 25 / 2 = 12.5. HS-1's heating 10 is kept.
        WriteNetugen(0, 30, {1, -999, -999, 1, 0.25, 0.02, 10, 2, 0.1, 0.01}, {2, 1, -999, 2, 0.1, 0.03, -999, 1, 0.3, 0})
        RunCase(0)
        Dim N0 = ReadSjis(ProjectPath & "NETUGEN_0.dat")
        Assert.Equal(235, N0.Length)
        Assert.Equal({"1", "20", "10", "20", "12.5"}, {N0(35 + 4), N0(35 + 10), N0(35 + 30), N0(135 + 10), N0(135 + 30)})

        ' Main reads NETUGEN_0.dat back when the first case is not 0, before the weather file
        ' (missing here) stops the run.
        Ndat_0 = Nothing
        Dim joken = Path.Combine(Path.GetDirectoryName(GetType(Main).Assembly.Location), "Cal_Joken.dat")
        Dim L As New Collections.Generic.List(Of String) From {"0", ProjectPath, "2020", "2020", ProjectPath & "nokisho", CopFile, CdpFile, "8", "18"}
        For j = 10 To 28 : L.Add("0") : Next
        L.AddRange({"1", "1", "2", "", "1", "", "1", "1"})
        For j = 1 To 92 : L.Add("0") : Next
        L.AddRange({"1", "1,CASE1"})
        WriteSjis(joken, L.ToArray())
        Try
            Assert.ThrowsAny(Of IOException)(Sub() RunCalculation())
        Finally
            File.Delete(joken)
        End Try
        Assert.Equal({20, 10, 1, 20, 12.5, 1}, {Ndat_0(1, 1), Ndat_0(2, 1), Ndat_0(3, 1), Ndat_0(1, 2), Ndat_0(2, 2), Ndat_0(3, 2)})

        ' Case 1 takes Ndat_0 only where its own input holds -999 (HS-2 heating is now 30).
        WriteNetugen(1, 30, {1, -999, -999, 1, 0.25, 0.02, 10, 2, 0.1, 0.01}, {2, 1, -999, 2, 0.1, 0.03, 30, 1, 0.3, 0})
        ERflg = 0 : DBF = 1
        RunCase(1)
        Dim N1 = ReadSjis(ProjectPath & "NETUGEN_1.dat")
        Assert.Equal({"1", "20", "20", "30"}, {N1(35 + 4), N1(35 + 10), N1(135 + 10), N1(135 + 30)})
    End Sub

    <Fact>
    Sub WithNoSystemAllResultArraysAreStillAllocated()
        KCNT = 2
        WriteSjis(ProjectPath & "Cal_Netugen_0.dat", "0", "0", "0", "0")
        Netugen.熱源運転計算()
        Assert.Equal(0, ERflg)
        Assert.Equal({1, 6, 12, 2}, {NEM_N.GetUpperBound(0), NEM_N.GetUpperBound(1), NEM_N.GetUpperBound(2), NEM_N.GetUpperBound(3)})
        Assert.Equal({1, 6, 24, 31, 12, 2}, {NET_R.GetUpperBound(0), NET_R.GetUpperBound(1), NET_R.GetUpperBound(2), NET_R.GetUpperBound(3), NET_R.GetUpperBound(4), NET_R.GetUpperBound(5)})
        Assert.Equal({2, 2, 1, 24, 31, 12, 2}, {NEY_D.GetUpperBound(2), PEY_N.GetUpperBound(1), PEM_D.GetUpperBound(0), PET_R.GetUpperBound(1), PET_R.GetUpperBound(2), PET_R.GetUpperBound(3), PET_R.GetUpperBound(4)})
        Assert.Equal(4, ReadSjis(ProjectPath & "NETUGEN_0.dat").Length)
    End Sub

    <Fact>
    Sub MissingInputIsLoggedAndStopsTheRun()
        Dim errf = Path.Combine(Path.GetDirectoryName(GetType(Main).Assembly.Location), "Err_Netugen.txt")
        File.Delete(errf)
        Try
            Netugen.熱源運転計算()
            Assert.Equal(1, ERflg)
            Assert.StartsWith("CASE0 Cal_ESUM Visual Basic 実行エラーNo.53 ", ReadSjis(errf)(0))
        Finally
            File.Delete(errf)
        End Try
    End Sub
End Class
