' Room loads: Fuka writes the engine inputs, runs the HASP.exe stand-in beside the exe and sums its
' Result.dat into TDAT per zone. The stand-in gives area * 0.004 * (DB - 26) sensible and
' area * 0.0008 * (XG - 10.5) latent, per hour.
Public Class FukaTests

    ' One 7-line weather record, the same dry bulb and humidity all day.
    Private Shared Function Rec(ByVal yy As String, ByVal m As Integer, ByVal d As Integer, ByVal db As Double, ByVal xg As Double) As String()
        Dim tail = yy.PadLeft(2) & CStr(m).PadLeft(2) & CStr(d).PadLeft(2) & "0"
        Dim r(6) As String
        r(0) = String.Concat(Enumerable.Repeat(CStr(db * 10 + 500), 24)) & tail
        r(1) = String.Concat(Enumerable.Repeat(Format(xg * 10, "000"), 24)) & tail
        For i = 2 To 6 : r(i) = New String("0"c, 72) & tail : Next
        Return r
    End Function

    ' Case 0 with one zone (RNUM 5) of two rooms; roomLines(j) are the lines between NAME and CONT.
    Private Shared Sub WriteCase(ByVal dir As String, ByVal ParamArray roomLines() As String)
        Yflg = 0 : NEN = 2023 : KNEN = 2023 : KishoPath = dir & "W"
        WriteSjis(dir & "W2023.dat", Rec("-1", 12, 31, 40, 25).Concat(Rec("23", 1, 15, 2, 3)).Concat(Rec("23", 8, 1, 32, 18)).ToArray())
        ' Calendar A: January days are type 7, the other months type 2.
        WriteSjis(dir & "ZCA-2023.dat", Enumerable.Range(0, 13).Select(Function(i) "31," & String.Join(",", Enumerable.Repeat(If(i = 1, "7", "2"), 31))).ToArray())

        Dim f As New List(Of String) From {"1", "2", "5"}
        For j = 1 To 2
            ' Season 1 June to September (cooling peaks), season 3 December to March (heating peaks).
            f.AddRange({"室" & j, "1", "6/1", "9/30", "", "", "26", "26", "50", "50",
                        "", "", "", "", "0", "0", "0", "0", "12/1", "3/31", "", "", "22", "22", "40", "40",
                        "A", "1", "8", "18", "18", "0", "0", "1", "1"})
        Next
        f.AddRange({"0", "1"})
        f.AddRange(Enumerable.Repeat("1", 120))
        f.AddRange(Enumerable.Repeat("0", 109))
        WriteSjis(dir & "Cal_Fuka_0.dat", f.ToArray())

        Dim h As New List(Of String), k As New List(Of String)
        For j = 1 To roomLines.Length
            h.Add("NAME      1 ROOM-" & j & " ")
            If roomLines(j - 1) <> "" Then h.Add(roomLines(j - 1))
            h.Add("CONT")
            k.AddRange({"ROOM-" & j, "1", "2", "3"})
        Next
        WriteSjis(dir & "HASP_0.dat", h.ToArray())
        WriteSjis(dir & "KISETU_0.dat", k.ToArray())
        AirCond.気象データ読込み()
    End Sub

    Private Shared Function Row(ByVal lines() As String, ByVal head As String) As Double()
        Return lines.First(Function(s) s.StartsWith(head)).Split(","c).Skip(head.TrimEnd(","c).Split(","c).Length).Select(Function(s) Math.Round(Val(s), 4)).ToArray()
    End Function

    <Fact>
    Sub TwoRoomsAddIntoTheirZoneForSummerAndWinterDays()
        Dim dir = NewProject()
        DBF = 1
        WriteCase(dir, "AREA      100", "AREA      50")

        Fuka.室内負荷計算()

        Assert.Equal(0, ERflg)
        ' 150 m2: August 32 C, 18 g/kg gives 3.6 cooling and 0.9 latent; January 2 C, 3 g/kg
        ' gives 14.4 heating and 0.9 dehumidified.
        Assert.Equal(3.6, TDAT(2, 14, 1, 8, 1), 4)
        Assert.Equal(0.9, TDAT(3, 14, 1, 8, 1), 4)
        Assert.Equal(2.0, TDAT(1, 14, 1, 8, 1))
        Assert.Equal(-14.4, TDAT(2, 3, 15, 1, 1), 4)
        Assert.Equal(-0.9, TDAT(3, 3, 15, 1, 1), 4)
        Assert.Equal(7.0, TDAT(1, 3, 15, 1, 1))
        ' The warm-up day gives no loads.
        Assert.Equal(0.0, TDAT(0, 1, 31, 12, 1))

        Dim zf = ReadSjis(dir & "ZF_0_5.dat")
        Assert.Equal(48, zf.Length)
        Assert.Equal({3.6, 0.9}, Row(zf, "8,1,2,24,"))
        Assert.Equal({-14.4, -0.9}, Row(zf, "1,15,7,1,"))

        Dim zft = ReadSjis(dir & "ZFT_0_5.dat")
        ' Cooling peak in August (season 1), heating peak in January (season 3).
        Assert.Equal({8.0, 1, 8, 1, 8, 1}, Row(zft, "　月"))
        Assert.Equal({4.5, 15.3, 3.6, 14.4, 0.9, 0.9}, Row(zft, "　負荷"))
        Assert.Equal({108.0, 367.2, 86.4, 345.6, 21.6, 21.6}, Row(zft, "年間"))
    End Sub

    <Fact>
    Sub HalfHourStartAndEndCountHalfTheirHours()
        Dim dir = NewProject()
        WriteCase(dir, "AREA      100", "AREA      50")
        ' Both rooms run 8.5 to 17.5 on weekdays (ZONEN(1) and (2) of room j at 31 + 35 j).
        Dim f = ReadSjis(dir & "Cal_Fuka_0.dat")
        For j = 0 To 1
            f(31 + 35 * j) = "8.5" : f(32 + 35 * j) = "17.5"
        Next
        WriteSjis(dir & "Cal_Fuka_0.dat", f)

        Fuka.室内負荷計算()

        Assert.Equal({1.8, 3.6, 1.8}, {8, 9, 18}.Select(Function(h) Math.Round(TDAT(2, h, 1, 8, 1), 4)))
    End Sub

    <Fact>
    Sub EachRoomTakesItsOwnSeasonsAndEachZoneItsOwnPeaks()
        Dim dir = NewProject()
        DBF = 1
        WriteCase(dir, "AREA      100", "AREA      100")
        ' 5/1 at 35 C is hotter than 8/1 at 32 C.
        WriteSjis(dir & "W2023.dat", Rec("-1", 12, 31, 40, 25).Concat(Rec("23", 5, 1, 35, 18)).Concat(Rec("23", 8, 1, 32, 18)).ToArray())
        AirCond.気象データ読込み()
        ' Zone 2 (RNUM 6) is a copy of zone 1 whose room 1 cools 5/1 to 7/31, holds 24 C in
        ' season 2 and has 100 m3/h of ventilation (KANCD 1, Kanki(1, 8) = 1).
        Dim f = ReadSjis(dir & "Cal_Fuka_0.dat").ToList()
        Dim z2 = f.GetRange(2, 73)
        z2(0) = "6" : z2(3) = "5/1" : z2(4) = "7/31" : z2(15) = "24" : z2(32) = "100" : z2(33) = "1"
        f(0) = "2"
        f.InsertRange(75, z2)
        f(275) = "1"
        WriteSjis(dir & "Cal_Fuka_0.dat", f.ToArray())
        WriteSjis(dir & "HASP_0.dat", "NAME      1 ROOM-1 ", "AREA      100", "CONT", "NAME      2 ROOM-1 ", "AREA      100", "CONT")

        Fuka.室内負荷計算()

        Assert.Equal(0, ERflg)
        ' Zone 2's room holds 26 C on 5/1 (season 1) and 24 C on 8/1, which no range of its covers.
        Dim v = ReadSjis(dir & "KANKI ROOM_0_室1.csv").Skip(1).Select(Function(s) s.Split(","c)).ToArray()
        Assert.Equal({"26", "24"}, {"5", "8"}.Select(Function(m) v.First(Function(r) r(0) = m)(6)))
        ' Each zone's cooling peak lies in its own season 1.
        Assert.Equal(8.0, Row(ReadSjis(dir & "ZFT_0_5.dat"), "　月")(0))
        Assert.Equal(5.0, Row(ReadSjis(dir & "ZFT_0_6.dat"), "　月")(0))
    End Sub

    <Fact>
    Sub EngineRunWithoutResultEndsTheCase()
        Dim dir = NewProject()
        If File.Exists(HerePath & "Err_Fuka.txt") Then File.Delete(HerePath & "Err_Fuka.txt")
        ' The second block has no area: the engine writes no Result.dat, and the first room's
        ' Result.dat is removed before the second run.
        WriteCase(dir, "AREA      100", "")

        Fuka.室内負荷計算()

        Assert.Equal(1, ERflg)
        Dim err = ReadSjis(HerePath & "Err_Fuka.txt")
        Assert.Equal("CASE0 ｿﾞｰﾝNo.5 室2のHASP計算が異常終了しました。,1,2", err.Single())
        Assert.False(File.Exists(dir & "ZF_0_5.dat"))
    End Sub
End Class
