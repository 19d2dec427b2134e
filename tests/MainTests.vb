''' <summary>
''' Exercises shared helpers that read and write module state. Commadata and Commadata1 split a
''' comma list into DATA(1) to DCNT, with Commadata1 also expanding ranges. Cal_Month and Cal_MonthB
''' map month numbers according to Yflg. The VB_Round family rounds to a digit count. The test that
''' changes Yflg resets it in Finally, so other tests still see 0.
''' </summary>
Public Class MainTests
    Shared Function Fields() As String
        ' Joins DATA(1) through DATA(DCNT) with "|", leaving DATA(0) out, so an empty field shows
        ' as two bars side by side.
        Return String.Join("|", DATA, 1, DCNT)
    End Function

    <Fact>
    Sub CommadataKeepsEmptyFieldsAndTrailingComma()
        Commadata("")
        Assert.Equal(0, DCNT)
        Commadata("a,,b,")
        Assert.Equal(4, DCNT)
        ' "a,,b," gives four fields, because both the empty second field and the empty field after
        ' the trailing comma count.
        Assert.Equal("a||b|", Fields())
    End Sub

    <Fact>
    Sub Commadata1ExpandsRangesAndNegativesSkippingZero()
        Commadata1("B2-2,7")
        Assert.Equal("-2|-1|1|2|7", Fields())
        Commadata1("9,B1-1")
        Assert.Equal("9|-1|1", Fields())
    End Sub

    <Fact>
    Sub CalMonthMapsAprilToMarchBothWays()
        Try
            Yflg = 0
            Assert.Equal(1, Cal_Month(1))
            Assert.Equal(12, Cal_MonthB(12))
            Yflg = 1
            ' With Yflg 1, position 1 is April, so position 9 is December and position 10 is
            ' January, while Cal_MonthB maps the other way.
            Assert.Equal({4, 12, 1, 3}, {Cal_Month(1), Cal_Month(9), Cal_Month(10), Cal_Month(12)})
            Assert.Equal({1, 9, 10, 12}, {Cal_MonthB(4), Cal_MonthB(12), Cal_MonthB(1), Cal_MonthB(3)})
        Finally
            Yflg = 0
        End Try
    End Sub

    <Fact>
    Sub RoundingOnBothSigns()
        ' Halves round away from zero on both signs, so 2.5 gives 3 and -1.25 gives -1.3.
        Assert.Equal(1.3, VB_Round(1.25, 1))
        Assert.Equal(-1.3, VB_Round(-1.25, 1))
        Assert.Equal(3.0, VB_Round(2.5, 0))
        Assert.Equal(-1.2, VB_Round(-1.24, 1))
        ' RoundDown cuts toward zero on both signs, and RoundUp rounds upward, so -1.21 becomes
        ' -1.2.
        Assert.Equal(1.2, VB_RoundDown(1.29, 1))
        Assert.Equal(-1.2, VB_RoundDown(-1.29, 1))
        Assert.Equal(1.3, VB_RoundUp(1.21, 1))
        Assert.Equal(-1.2, VB_RoundUp(-1.21, 1))
    End Sub
End Class

' Expected values from the ideal-gas relations at 101.325 kPa: W = 0.622 pw / (p - pw) with the
' tabulated saturation pressures (2.339 kPa over water at 20 C, 0.4017 kPa over ice at -5 C), and
' h = 0.24 t + (597.3 + 0.441 t) W in kcal/kg. Saturated air has its wet bulb at its dry bulb.
Public Class PsychrometricTests
    <Fact>
    Sub HumidityRatioFromRelativeHumidity()
        Assert.InRange(GetPsychrometricValue("XDR", 20, 0.5), 7.24, 7.28)
        Assert.InRange(GetPsychrometricValue("XDR", -5, 1.0), 2.465, 2.485)
    End Sub

    <Fact>
    Sub EnthalpyFromDryBulbAndHumidity()
        Assert.InRange(GetPsychrometricValue("EDX", 26, 10.5), 12.58, 12.68)
    End Sub

    <Fact>
    Sub WetBulbInFittedRangeAndBothBisections()
        Assert.InRange(GetPsychrometricValue("WDX", 20, 7.26), 13.6, 13.9)
        For Each t In {40.0, -5.0}
            Dim x = GetPsychrometricValue("XDR", t, 1.0)
            Assert.InRange(GetPsychrometricValue("WDX", t, x), t - 0.05, t + 0.05)
        Next
    End Sub

    <Fact>
    Sub DryBulbFromSaturatedHumidityInFittedRangeAndAboveIt()
        For Each t In {20.0, 36.0}
            Dim x = GetPsychrometricValue("XDR", t, 1.0)
            Assert.InRange(GetPsychrometricValue("DXR", x, 1.0), t - 0.05, t + 0.05)
        Next
    End Sub
End Class
