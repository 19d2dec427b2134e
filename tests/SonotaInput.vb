' Lines of a positional input file, one value a line, built from short runs of values.
Friend Class Lines
    Inherits List(Of String)

    ' One line per value; Nothing or "" gives a blank line.
    Sub A(ByVal ParamArray v() As Object)
        For Each x In v
            Add(Convert.ToString(x, Globalization.CultureInfo.InvariantCulture))
        Next
    End Sub

    Sub Rep(ByVal n As Integer, ByVal x As Object)
        For i = 1 To n
            A(x)
        Next
    End Sub

    ' 24 hourly values: x in hours h1 to h2, 0 in the others.
    Sub Hours(ByVal h1 As Integer, ByVal h2 As Integer, ByVal x As Double)
        For h = 1 To 24
            A(If(h >= h1 And h <= h2, x, 0))
        Next
    End Sub

    Sub Save(ByVal file As String)
        WriteSjis(file, ToArray())
    End Sub
End Class

Module SonotaInput
    ' Writes Cal_<step>_0.dat of every Sonota step into the project folder dir, and the calendar
    ' ZC1_0-2023.dat, where every month has a code-2 day, a code-7 day and a code-0 day. Records 1
    ' and 2 of each step belong to usage units 1 and 2; every record names calendar "1_0".
    Sub WriteSonotaInputs(ByVal dir As String)
        Dim cal(12) As String
        cal(0) = "0"
        For i = 1 To 12
            cal(i) = "3,2,7,0"
        Next
        WriteSjis(dir & "ZC1_0-2023.dat", cal)

        ' Lighting and sockets: FST, FET, R; records of LS, LE, RNO, LM, COFS x3, LRM x9, TRF, TRS,
        ' calendar, SKD x12, TEIKI, LGT/CON1/CON2 x33 each, CON1A, CON2A, CLoad, LGload.
        Dim f As New Lines
        f.A(7, 9, 1)
        f.A(0, 0, 1, 1200, 10, 0, 0, 1, 0.5, 0, 0, 0, 0, 0, 0, 0, 0, 0, "1_0") : f.Rep(12, 1) : f.A("")
        f.A(8, 100, 20) : f.Rep(8, "") : f.A(8, 100, 20) : f.Rep(85, "") : f.A(0, 0.5, 0, 0)
        f.A(0, 0, 2, 2400, 0, 10, 2.5, 0, 0, 0, 1, 0.5, 0.25, 1, 0, 0, 0, 0, "1_0") : f.Rep(12, 1) : f.A("")
        f.Rep(33, "") : f.A(0, 100, 24) : f.Rep(30, "") : f.A(18, 1, 24) : f.Rep(30, "") : f.A(10, 0, 0.25, 0.5)
        f.Save(dir & "Cal_Shomei_0.dat")

        ' Ventilation: R; records of LS, LE, RNO, LTM, G1, REG, LO x3, TRS, TRF, calendar, SKD x12,
        ' TEIKI, HRT x3.
        f = New Lines
        f.A(1, 0, 0, 1, 0, 0, 1, 0, 0, 0, 0, 0, "1_0") : f.Rep(12, 1) : f.A("", 8, 18, 12)
        f.A(0, 0, 2, 0, 0, 2, 0, 0, 0, 2, 0, "1_0") : f.Rep(12, 1) : f.A("", 8.5, 17.25, 0)
        f.Save(dir & "Cal_Kanki_0.dat")

        ' Hot water: water temperature x12, KDo, KSu, KA-KD x4, R; records of LS, LE, RNO, KKO, IUT,
        ' COFS x3, PP1-PP3, TEIKI, calendar, SKD x12, LPP, G1, G3, KAY, GSU, JT x24, FST.
        f = New Lines
        f.Rep(12, 15) : f.A(7, 8) : f.Rep(16, 0) : f.A(1)
        f.A(0, 0, 1, "0501", 0, 2, 1, 0, 0, 0, 0, "", "1_0") : f.Rep(12, 1) : f.A(100, 60, 0, 0, 0.9) : f.Hours(7, 10, 1) : f.A(1)
        f.A(0, 0, 2, "0202", 1, 0, 0, 0, 240, 0, 0, "", "1_0") : f.Rep(12, 1) : f.A(0, 0, 0, 21, 0) : f.Hours(18, 21, 1) : f.A(0)
        f.Save(dir & "Cal_Kyuto_0.dat")

        ' Cooking: 50 header lines with GASK(0) = 1, GASK(3) = 1, JKAN(3) = 1 and R = 1; records of
        ' LS, LE, RNO, KKO, PP1, COFS x3, HRT, PP2, QR1, QR2, LO x3, TRF, KICT, calendar, SKD x12,
        ' JT x24, FST, TEIKI.
        f = New Lines
        f.Rep(16, 0) : f.A(1) : f.Rep(8, 0) : f.A(1) : f.Rep(17, 0) : f.A(1) : f.Rep(5, 0) : f.A(1)
        f.A(0, 0, 1, "0501", 0, 0, 0, 0, 0, 10, 17, 20, 0, 0, 0, 0, 0, "1_0") : f.Rep(12, 1) : f.Hours(17, 20, 50) : f.A(0, "")
        f.A(0, 0, 2, "0106", 4, 0, 0, 0, 50, 0, 0, 0, 2, 1, 0, 0, 0, "1_0") : f.Rep(12, 1) : f.Hours(11, 14, 25) : f.A(2, "")
        f.Save(dir & "Cal_Chori_0.dat")

        ' Refrigeration: REY0; records of LS, LE, RNO, REY, SKD x12, REG, IREY x12, JT x24, TEIKI,
        ' then the periods: set 1 start, end, REYS; set 2 two starts and ends, REYS; set 3 likewise.
        f = New Lines
        f.A(1, 0, 0, 1, 120) : f.Rep(12, 1) : f.A(0) : f.Rep(36, 1)
        f.A("", "6/16", "9/15", 25, "2/15", "6/15", "9/16", "11/30", 23, "12/1", "2/14", 21)
        f.A(0, 0, 2, 10, 3) : f.Rep(11, 1) : f.A(2) : f.Rep(12, 1) : f.Hours(9, 18, 1)
        f.A("", "", "", 0, "1/1", "12/31", "", "", 23, "", "", 0)
        f.Save(dir & "Cal_Reizo_0.dat")

        ' Lifts: two blocks of ELV0, ELP0, LS, LE, ELP1, SR, RTM, LTM, HT_T, HT_R, ELP2, ELV1,
        ' calendar, SKD x12, JT x24.
        f = New Lines
        f.A(0, 0, 0, 0, 0, 6, 18, 0, 0, 0, 0, 2880, "1_0") : f.Rep(12, 1) : f.Hours(7, 18, 1)
        f.A(0, 0, 0, 0, 2, 17, 21, 0, 10, 0, 1, 0, "1_0") : f.Rep(12, 1) : f.Hours(18, 21, 50)
        f.Save(dir & "Cal_Shoko_0.dat")

        ' Water supply: yearly amount, calendar, SKD x12, JT x24.
        f = New Lines
        f.A(4800, "1_0", 1, 0.5) : f.Rep(10, 1) : f.Hours(15, 22, 1)
        f.Save(dir & "Cal_Kyuhai_0.dat")

        ' Vending machines: two blocks of ELV0, ELP0, HT_T, JHK, JTM, JTS, JTE, JT x24.
        f = New Lines
        f.A(0, 0, 1, 1, 12, 0, 1) : f.Rep(24, 100) : f.A(0, 0, 2, 1, 24, 0, 0.5) : f.Rep(24, 50)
        f.Save(dir & "Cal_Jihan_0.dat")

        ' Transformer: TR, K, TRF.
        f = New Lines
        f.A(10, 1, 1)
        f.Save(dir & "Cal_Trans_0.dat")
    End Sub
End Module
