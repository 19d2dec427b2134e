' The whole run, started as the README starts it: sample/run.sh builds the program, runs both
' cases of the sample project with DBF 1 in a temp folder and prints that folder last.
Public Class SampleRunTests
    <Fact>
    Sub SampleRunFinishesBothCasesWithTheirTotals()
        ' timeout ends the whole process group, the program included, should a message box wait.
        Dim info As New Diagnostics.ProcessStartInfo("timeout", "600 bash """ & MachineEfficiencyTests.Sample("run.sh") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Dim stdout, stderr As String
        Using p = Diagnostics.Process.Start(info)
            Dim errText = p.StandardError.ReadToEndAsync()
            stdout = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            stderr = errText.Result
            Assert.True(p.ExitCode = 0, "run.sh ended with " & p.ExitCode & ": " & stderr)
        End Using
        Dim lines = stdout.Trim().Split(ControlChars.Lf)
        Assert.StartsWith("results: " & Path.GetTempPath(), lines(lines.Length - 1))
        Dim dir = lines(lines.Length - 1).Substring(9)
        Try
            Dim stamps = ReadSjis(dir & "TimeStamp.csv")
            Assert.StartsWith("ESUM_計算終了,", stamps(stamps.Length - 1))

            ' 72 factors, category outer: electricity measured against calculated, city gas
            ' marked new (-999) and so 1 in every month.
            Dim hosei = ReadSjis(dir & "B_HOSEI.dat")
            Assert.Equal(72, hosei.Length)
            For m = 0 To 11
                Assert.InRange(Val(hosei(m)), 1.01, 2.0)
                Assert.Equal(1.0, Val(hosei(12 + m)))
            Next

            ' Three rows of 11 columns per case: all usage units, TEIKI empty, and empty or "－".
            Dim sene(1)(,) As Double
            For c = 0 To 1
                Dim rows = ReadSjis(dir & "SENE_" & c & ".dat")
                Assert.Equal(3, rows.Length)
                ReDim sene(c)(2, 10)
                For r = 0 To 2
                    Dim cols = rows(r).Split(","c)
                    Assert.Equal(11, cols.Length)
                    For k = 0 To 10
                        sene(c)(r, k) = Val(cols(k))
                        Assert.True(sene(c)(r, k) > 0, "SENE_" & c & " row " & r + 1 & " column " & k + 1 & ": " & cols(k))
                    Next
                Next
                ' Usage unit 2 ("－") is left out of row 2 only.
                Assert.True(sene(c)(1, 1) < sene(c)(0, 1))
                Assert.Equal(sene(c)(0, 1), sene(c)(2, 1))
            Next
            ' Case 1 has a lighting load and a fan power and a gas unit that use less: its lighting
            ' and air-conditioning totals are lower, the hot water ones the same.
            Assert.True(sene(1)(0, 9) < sene(0)(0, 9))
            Assert.True(sene(1)(0, 0) < sene(0)(0, 0))
            Assert.Equal(sene(0)(0, 3), sene(1)(0, 3), 6)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
