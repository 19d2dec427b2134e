' Kucho as Main joins it, through RunInput's two runs: two units in one zone.
Public Class KuchoTests
    <Fact>
    Sub UnitsShareAZoneByCapacityAndLaterCasesTakeCaseZeroSizes()
        Dim r = Both()
        Assert.Equal({0, 0}, {r.ErrA, r.ErrB})
        ' Case 0: neither unit has both a capacity and a number of machines, so each takes half
        ' the load (1.5 of 3.0, -5.1 of -10.2). Then unit 1's capacities become its peak / 2
        ' machines * 1.5 and unit 2's machines ceiling(peak / 100 * 1.5).
        Dim k = ReadSjis(r.Dir & "KUCHO_0.dat")
        Dim sized = {1.125, 3.825, 2, 100, 100, 1}
        For i = 0 To 5
            Assert.Equal(sized(i), Val(k(75 * (i \ 3 + 1) - 72 + {4, 5, 60}(i Mod 3))), 9)
        Next
        For u = 1 To 2
            ' Year's cooling and heating in day hours: 10 days of 10 hours at 1.5, 10 hours at 5.1.
            Dim y = k(75 * u + 1).Split(","c)
            Assert.Equal(150, Val(y(0)), 9)
            Assert.Equal(51, Val(y(1)), 9)
        Next
        ' Case 1 holds -999 in unit 1's capacities and machines and in unit 2's machines. With
        ' Kdat_0 unit 1 has 2.25 of 102.25 Mcal/h, and takes that share of the 300 in day hours,
        ' also when the run starts at case 1 and Main reads Kdat_0 from KUCHO_0.dat.
        For u = 1 To 2
            Dim share = 300 * {2.25, 100}(u - 1) / 102.25
            Assert.Equal(share, r.AeyA(0, u), 9)
            Assert.Equal(share, r.AeyB(0, u), 9)
            For j = 1 To 3 : Assert.Equal(r.Kdat0A(j, u), r.Kdat0B(j, u), 9) : Next
        Next
    End Sub

    <Fact>
    Sub EachUnitCountsTheHoursOfItsOwnZones()
        NewProject()
        KuchoGlobals(2, 2)
        KuchoDay(7, 1, 32, 15)
        ' On 7/1 only zone 1, unit 1's, has results.
        For h = 1 To 24 : TDAT(0, h, 1, 7, 2) = 0 : Next
        TDAT(2, 10, 1, 7, 1) = 30
        WriteKucho(0, 2, {1, 100, 100, 0, 0, 1}, {2, 100, 100, 0, 0, 2})
        Kucho.空調運転計算()
        Assert.Equal(0, ERflg)
        Assert.Equal(30, AEY_D(0, 1), 9)
    End Sub

    <Fact>
    Sub OvernightZoneRunsFromItsStartPastMidnightToItsEnd()
        NewProject()
        KuchoGlobals(1, 1)
        KuchoDay(7, 1, 32, 15)
        TDAT(2, 3, 1, 7, 1) = 7 : TDAT(2, 10, 1, 7, 1) = 30 : TDAT(2, 23, 1, 7, 1) = 5
        WriteKucho(0, 1, {1, 100, 100, 0, 0, 1})
        ' The zone runs 22 to 6: hours 22 to 24 and 1 to 6, all outside the day hours 8 to 18.
        WriteSjis(ProjectPath & "Cal_Zone_0.dat", "1,1,1,22,6,0,0,100,1/1,12/31,,,26,26,50,50,,,,,0,0,0,0,,,,,0,0,0,0")
        Kucho.空調運転計算()
        Assert.Equal(0, ERflg)
        Assert.Equal({0.0, 12.0}, {AEY_D(0, 1), AEY_N(0, 1)})
    End Sub

    <Fact>
    Sub DayNoPeriodCoversRunsAsPeriodTwo()
        NewProject()
        KuchoGlobals(1, 1)
        KuchoDay(7, 1, 32, 15)
        TDAT(2, 10, 1, 7, 1) = 30
        WriteKucho(0, 1, {1, 100, 100, 0, 0, 1})
        ' Period 1 ends 6/30 and no period covers 7/1; period 2's mode 31 runs the unit.
        WriteSjis(ProjectPath & "Cal_Zone_0.dat", "1,1,1,1,24,0,0,100,1/1,6/30,,,26,26,50,50,,,,,0,0,0,0,,,,,0,0,0,0")
        Kucho.空調運転計算()
        Assert.Equal(0, ERflg)
        Assert.Equal(30, AEY_D(0, 1), 9)
    End Sub
End Class
