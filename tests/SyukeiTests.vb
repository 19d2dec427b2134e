' Syukei as Main joins it: SENE_0.dat of RunInput's first run.
Public Class SyukeiTests
    <Fact>
    Sub SeneRowsWeighDayAndNightHoursAndApplyCorrections()
        Dim r = Both()
        Dim rows = ReadSjis(r.Dir & "SENE_0.dat").Select(Function(s) s.Split(","c).Select(Function(x) Val(x)).ToArray()).ToArray()
        ' Unit 2's fan as case 0 sized it (1 machine).
        Dim fan2 = Val(ReadSjis(r.Dir & "KUCHO_0.dat")(150 - 72 + 11))
        ' Rows: all usage units, 定期 "" only, "" and "－". Bhosei(1, m) of case 0 is m up to
        ' October, then 0; usage unit 3 ("T3") is not corrected.
        Dim want(2, 10) As Double
        For m = 1 To 12
            Dim b = If(m <= 10, m, 0)
            ' Vending, column 9: 31 days of 10 day hours at ELE_M(m) = m and 2 night hours at
            ' ELE_N = 0.5; usage units 1, 2, 3 weigh it by Yrate 1, 10, 100.
            Dim v = 31 * (10 * m + 2 * 0.5)
            want(0, 8) += v * (11 * b + 100) : want(1, 8) += v * b : want(2, 8) += v * 11 * b
            ' Fans, column 1: 24 hours of day 1, unit 1 (usage unit 1) 3 kW, unit 2 (usage unit 3).
            If m <= 11 Then
                Dim f = 10 * m + 14 * 0.5
                want(0, 0) += f * (3 * b + fan2) : want(1, 0) += f * 3 * b : want(2, 0) += f * 3 * b
            End If
        Next
        For i = 0 To 2
            Assert.Equal(11, rows(i).Length)
            For c = 0 To 10 : Assert.Equal(want(i, c), rows(i)(c), 6) : Next
        Next
    End Sub
End Class
