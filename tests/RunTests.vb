' A whole small project, run through RunCalculation as CalESUM.exe runs it (in-process the host's
' command line "--port ..." gives DBF 0). One zone with one 100 m2 room, weekdays all year, day 1
' of January at 2 C 3 g/kg and of February to November at 32 C 18 g/kg: through the HASP stand-in
' a load of 3.0 Mcal/h each summer hour and -10.2 each January hour. Two AC-1 units (KuchoInput's
' WriteKucho: all 24 hours) share the zone: unit 1 (定期 "－", usage unit 1, 2 machines of fan
' 3 kW in all) with -999 capacities, unit 2 (定期 "T2", usage unit 3, 100 Mcal/h) with -999
' machines and fan. No heat-source system, no other equipment but vending: 1 kWh an hour, 7 to
' 18, every day. Usage units 1 to 3: 定期 "", "－", "T3" at Yrate 1, 10, 100. Day hours 8 to 17,
' ELE_M(m) = m, ELE_N = 0.5. Measured electricity 72 m in months 1 to 10, 0 in November, 5 in
' December; category 2 new (-999); the others 7.
Module RunInput
    Function NewRun(ByVal ParamArray cases() As Integer) As String
        Dim dir = NewProject()
        Dim j As New List(Of String) From {"0", dir, "2023", "2023", dir & "W", MachineEfficiencyTests.Sample("COP.dat"), MachineEfficiencyTests.Sample("CDP.dat"), "8", "17"}
        j.AddRange({"1", "1", "1", "1", "1", "1", "1", "1", "0.5"})
        j.AddRange(Enumerable.Repeat("0", 10))
        j.AddRange({"1", "1", "3", "", "1", "－", "10", "T3", "100", "0"})
        For m = 1 To 12
            j.Add(CStr(If(m <= 10, 72 * m, If(m = 11, 0, 5))))
            j.AddRange(Enumerable.Repeat("7", 5))
        Next
        j.AddRange({"0", "-999", "0", "0", "0", "0"})
        For m = 1 To 12 : j.Add(CStr(m)) : Next
        j.AddRange({"0", "0", CStr(cases.Length)})
        For Each c In cases : j.Add(c & ",CASE" & c) : Next
        WriteSjis(Exe("Cal_Joken.dat"), j.ToArray())

        Dim w As New List(Of String)
        For m = 1 To 11
            Dim tail = "23" & CStr(m).PadLeft(2) & " 10"
            w.Add(String.Concat(Enumerable.Repeat(If(m = 1, "520", "820"), 24)) & tail)
            w.Add(String.Concat(Enumerable.Repeat(If(m = 1, "030", "180"), 24)) & tail)
            For i = 1 To 5 : w.Add(New String("0"c, 72) & tail) : Next
        Next
        WriteSjis(dir & "W2023.dat", w.ToArray())
        WriteSjis(dir & "ZC1_0-2023.dat", Enumerable.Repeat("31" & String.Concat(Enumerable.Repeat(",2", 31)), 13).ToArray())

        For c = 0 To 1
            Dim f As New List(Of String) From {"1", "1", "1", "R1", "1", "1/1", "12/31"}
            For s = 1 To 3
                If s > 1 Then f.AddRange({"", ""})
                f.AddRange({"", "", "26", "26", "50", "50"})
            Next
            f.AddRange({"1_0", "1", "1", "24", "24", "0", "0", "1", "1", "0", "1"})
            f.AddRange(Enumerable.Repeat("1", 120))
            f.AddRange(Enumerable.Repeat("0", 109))
            WriteSjis(dir & "Cal_Fuka_" & c & ".dat", f.ToArray())
            WriteSjis(dir & "HASP_" & c & ".dat", "NAME      1 ROOM-1 ", "AREA      100", "CONT")
            WriteSjis(dir & "KISETU_" & c & ".dat", "ROOM-1", "1", "2", "3")

            WriteKucho(c, 1, {1, -999, -999, 0, 0, 1}, {1, 100, 100, 0, 0, 3})
            Dim k = ReadSjis(dir & "Cal_Kucho_" & c & ".dat")
            ' PDAT(j) of unit u is line 82 u - 77 + j (0-based), its 定期 line 82 u.
            Dim pu = {1, 1, 1, 2, 2, 2, 2}, pj = {10, 11, 60, 10, 11, 59, 60}, pv = {1000, 1.5, If(c = 0, 2, -999), -999, -999, 600, -999}
            For i = 0 To 6 : k(82 * pu(i) - 77 + pj(i)) = CStr(pv(i)) : Next
            k(82) = "－" : k(164) = "T2"
            WriteSjis(dir & "Cal_Kucho_" & c & ".dat", k)

            WriteSjis(dir & "Cal_Netugen_" & c & ".dat", "0", "0", "0", "0")
            For Each s In {"Shomei", "Kanki", "Kyuto", "Chori", "Reizo", "Shoko", "Kyuhai", "Trans"}
                WriteSjis(dir & "Cal_" & s & "_" & c & ".dat")
            Next
            WriteSjis(dir & "Cal_Jihan_" & c & ".dat", {"0", "0", "1", "1", "12", "0", "1"}.Concat(Enumerable.Repeat("100", 24)).Concat(Enumerable.Repeat("0", 31)).ToArray())
        Next
        Return dir
    End Function

    ''' <summary>A file beside CalESUM.exe (HerePath).</summary>
    Function Exe(ByVal name As String) As String
        Return Path.Combine(Path.GetDirectoryName(GetType(Main).Assembly.Location), name)
    End Function

    ''' <summary>The steps named in TimeStamp.csv, in order.</summary>
    Function Steps(ByVal dir As String) As String()
        Return ReadSjis(dir & "TimeStamp.csv").Select(Function(s) s.Split(","c)(0)).ToArray()
    End Function

    ''' <summary>
    ''' Cases 0 and 1 in one run, then, with Kdat_0 and Bhosei cleared and B_HOSEI.dat rewritten
    ''' to 1/100 .. 72/100, a run of case 1 alone; once for all the tests that read them.
    ''' </summary>
    Class Runs
        Public Dir As String
        Public Kdat0A(,), Kdat0B(,), AeyA(,), AeyB(,), BhoseiB(,) As Double
        Public ErrA, ErrB As Integer

        Sub New()
            Dir = NewRun(0, 1)
            Main.RunCalculation()
            ErrA = ERflg : Kdat0A = Kdat_0 : AeyA = AEY_D.Clone()
            Kdat_0 = Nothing
            Array.Clear(Bhosei, 0, Bhosei.Length)
            IO.File.Move(Dir & "B_HOSEI.dat", Dir & "B_HOSEI_0.dat")
            WriteSjis(Dir & "B_HOSEI.dat", Enumerable.Range(1, 72).Select(Function(n) CStr(n / 100)).ToArray())
            WriteSjis(Exe("Cal_Joken.dat"), ReadSjis(Exe("Cal_Joken.dat")).Reverse().Skip(3).Reverse().Concat({"1", "1,CASE1"}).ToArray())
            ERflg = 0
            Main.RunCalculation()
            ErrB = ERflg : Kdat0B = Kdat_0 : AeyB = AEY_D : BhoseiB = Bhosei.Clone()
        End Sub
    End Class

    Private _runs As Runs
    Function Both() As Runs
        If _runs Is Nothing Then _runs = New Runs()
        Return _runs
    End Function
End Module

Public Class RunTests
    Private Shared Function TheForm() As Form1
        Dim forms As Object = GetType(Main).Assembly.GetType("Cal_ESUM.My.MyProject").GetProperty("Forms", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Return forms.Form1
    End Function

    <Fact>
    Sub CancelStopsTheRunAtTheNextCheckAndANewRunDropsTheOldMarker()
        Dim dir = NewRun(0, 1)
        WriteSjis(Exe("Quit_ESUM.dat"), "old")
        Dim form = TheForm()
        Dim markerAtFuka As Boolean = True
        ' The message box is answered by closing every open form but Form1.
        Dim closer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToArray()
                                        If f IsNot form Then f.Close()
                                    Next
                                End Sub
        ' The 中止 button is pressed as Syukei of case 0 shows its first text, right before its
        ' first check.
        Dim watch As EventHandler = Sub()
                                        If form.TextBox1.Text = "CASE0 HASP計算条件データ読み込み中... " Then markerAtFuka = File.Exists(Exe("Quit_ESUM.dat"))
                                        If form.TextBox1.Text = "CASE0 設備別エネルギー集計中... " Then form.Button1.PerformClick() : closer.Start()
                                    End Sub
        AddHandler form.TextBox1.TextChanged, watch
        Try
            Main.RunCalculation()
        Finally
            RemoveHandler form.TextBox1.TextChanged, watch
            closer.Dispose()
        End Try

        Assert.False(markerAtFuka)
        Assert.Equal(1, ERflg)
        Assert.Equal("計算中止", ReadSjis(Exe("Quit_ESUM.dat")).Single())
        ' Neither SENE_0.dat nor anything of case 1.
        Assert.Equal("ESUM_エネルギー使用量集計", Steps(dir).Last())
        Assert.False(File.Exists(dir & "SENE_0.dat"))
    End Sub

    <Fact>
    Sub MissingInputOfAStepWritesItsErrorFileAndStopsTheRun()
        Dim dir = NewRun(0)
        File.Delete(dir & "Cal_Zone_0.dat")
        File.Delete(Exe("Err_Kucho.txt"))

        Main.RunCalculation()

        Assert.Equal(1, ERflg)
        Assert.StartsWith("CASE0 Cal_ESUM Visual Basic 実行エラーNo.53 ", ReadSjis(Exe("Err_Kucho.txt")).Single())
        Assert.Equal("CASE0 ESUM_空調エネルギー計算", Steps(dir).Last())
        Assert.False(File.Exists(dir & "KUCHO_0.dat"))
    End Sub
End Class
