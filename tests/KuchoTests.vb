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
End Class
