' Main's case-0 correction block (inline in RunCalculation), through RunInput's two runs.
Public Class CorrectionTests
    <Fact>
    Sub CaseZeroWritesMeasuredOverCalculatedAndALaterCaseReadsThemBack()
        Dim r = Both()
        ' Calculated electricity is unit 1's fan alone, 3 kW for 24 hours on day 1 of January to
        ' November, 72 a month: unit 2 has a 定期 number and is left out. Measured 72 m in months 1
        ' to 10 gives m; November measured 0 and December calculated 0 give 0. Category 2 is new:
        ' 1; categories 3 to 6 have nothing calculated: 0.
        Dim b = ReadSjis(r.Dir & "B_HOSEI_0.dat").Select(Function(s) Val(s)).ToArray()
        Assert.Equal(72, b.Length)
        For g = 1 To 12
            Assert.Equal(If(g <= 10, g, 0), b(g - 1), 9)
            Assert.Equal(1.0, b(11 + g))
            For h = 3 To 6 : Assert.Equal(0.0, b((h - 1) * 12 + g - 1)) : Next
        Next
        ' Case 1 alone reads B_HOSEI.dat (rewritten to 1/100 .. 72/100) back in the same order.
        For h = 1 To 6
            For g = 1 To 12 : Assert.Equal(((h - 1) * 12 + g) / 100, r.BhoseiB(h, g), 9) : Next
        Next
    End Sub
End Class
