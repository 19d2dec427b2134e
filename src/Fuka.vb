''' <summary>
''' Computes hourly room heat loads for one case and writes per-zone load summaries. It reads the
''' case parameter file into per-zone and per-room arrays, then walks the HASP deck, cutting it at
''' NAME and CONT records into one input file per room. For each room it builds a weather file with
''' day-type codes and runs HASP.exe. It folds the rows of Result.dat into the shared TDAT array and
''' adds any ventilation load. A final pass per zone splits TDAT into cooling and heating parts,
''' sums them by month and year, finds peaks and optionally writes files. Progress goes to Form1,
''' and the Canceled check between stages stops the run through Quit_ESUM.
''' </summary>
Module Fuka

    ''' <summary>
    ''' Fills the module-level TDAT array and Fcnt, then derives each zone's totals and peaks from
    ''' them. Failures are reported through ERflg and Err_Fuka.txt, not by a return value. Each
    ''' room's steps must run in order: split the deck, write the weather file, run HASP.exe, read
    ''' the results, then add ventilation load.
    ''' </summary>
    Public Sub 室内負荷計算()
        Dim WOS As Integer, WCK0 As Integer, Ddd As Integer

        ' With DBF below 2, runtime errors jump to the handler at the end, which logs the error
        ' and sets ERflg. With DBF of 2 or more, errors propagate to the caller.
        If DBF < 2 Then
            On Error GoTo 9100
        End If

        Dim i As Integer, j As Integer, k As Integer, kk As Integer
        Dim NNC As Integer, NROOM As Integer
        Dim RNUM() As Integer
        Dim ROOM(,) As String
        Dim CONT(,) As Integer
        Dim ZODNAM(,,,) As String
        Dim ZKSTP(,,,), ZKSTQ(,,,) As Double
        Dim ZNKNAM(,) As String
        Dim ZNENCD(,) As Integer
        Dim ZONEN(,,) As Double
        Dim ZKITYO() As Double
        Dim ZW5S(,), ZW5F(,), ZKANKI(,) As Double
        Dim KANCD(,) As Integer
        ' Razki(month, column) is a monthly multiplier table; the column is picked by each room's
        ' ZNENCD. Kanki(row, month) gives the ventilation factor; the row is picked by KANCD.
        Dim Razki(12, 10) As Double
        Dim Kanki(9, 12) As Double
        Dim NINION As Double

        Dim DSC1 As String
        Dim PathNENZ As String
        Dim DscKISHO As String
        Dim L As Integer, M, N, P As Integer, J5 As Integer
        Dim S5 As Integer
        Dim ZchDc(15) As Integer
        Dim ZchNG(31, 15) As Integer
        Dim DS() As String

        Dim FA1 As Double, FR1 As Double
        Dim O_SB As Double, O_SH As Double
        Dim Ddc As Double
        Dim DCNT As Integer
        Dim ZK0(31, 12) As Integer
        Dim ZKZ(,,) As Integer
        Dim NEN1 As Integer, NEN2 As Integer
        Dim KCF As Double
        Dim UNT As Integer

        Dim ERcnt As Long

        ' Shows progress and yields to the UI so that a cancel request can set Canceled before the
        ' long file work begins.
        Form1.Visible = True
        Form1.Text = "室内負荷計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " HASP計算条件データ読み込み中... "
        Application.DoEvents()
        If Canceled = True Then
            Quit_ESUM()
            Exit Sub
        End If

        ' The reads below must follow the file layout line for line, and one missing line shifts
        ' every later value. Val turns a blank or non-numeric line into 0, while the CONT value,
        ' read without Val, throws.
        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Fuka_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))

        '-----------------
        NNC = Val(SR1.ReadLine)
        NROOM = Val(SR1.ReadLine)

        ' Every zone reserves NROOM room slots, so the file must hold NROOM room blocks per zone,
        ' used or not. Index 0 is left unused because all loops start at 1.
        ReDim RNUM(NNC), ROOM(NROOM, NNC), CONT(NROOM, NNC), ZNKNAM(NROOM, NNC), ZNENCD(NROOM, NNC), ZONEN(3, NROOM, NNC), ZKANKI(NROOM, NNC), KANCD(NROOM, NNC), ZODNAM(4, 3, NROOM, NNC), ZKSTP(2, 3, NROOM, NNC), ZKSTQ(2, 3, NROOM, NNC)

        ' TDAT(slot, hour, day, month, zone): slot 0 is set to 1 where HASP gave a row, slot 1
        ' holds that row's L value, slot 2 the sensible sum and slot 3 the latent sum. ReDim
        ' without Preserve gives a zeroed array, so the sums below start from zero on each call.
        ReDim TDAT(3, 24, 31, 21, NNC)

        ' ZKZ keeps a season mark for each day of each zone. The output stage uses it to restrict
        ' the period peaks.
        ReDim ZKITYO(NNC), Fcnt(NNC), ZW5S(NROOM, NNC), ZW5F(NROOM, NNC), ZKZ(31, 12, NNC)

        '-----------------
        For i = 1 To NNC
            ' One zone record: its number, then NROOM room blocks, then ZKITYO and Fcnt.
            RNUM(i) = Val(SR1.ReadLine)

            For j = 1 To NROOM
                ROOM(j, i) = SR1.ReadLine
                CONT(j, i) = SR1.ReadLine

                ' Each room has three season blocks. Each block holds four date strings (two
                ' start/end pairs), two temperatures and two humidity values.
                For k = 1 To 3
                    For kk = 1 To 4
                        ' Date strings are month/day text that is later joined after a year and a
                        ' slash. An empty start entry means that pair is unused.
                        ZODNAM(kk, k, j, i) = SR1.ReadLine
                    Next kk

                    For kk = 1 To 2
                        ZKSTP(kk, k, j, i) = Val(SR1.ReadLine)
                    Next kk

                    For kk = 1 To 2
                        ' The humidity line is divided by 100 before the call, so 50 becomes 0.5.
                        ' It is converted with the matching ZKSTP value, so ZKSTP and ZKSTQ hold
                        ' paired indoor conditions for each season.
                        ZKSTQ(kk, k, j, i) = AirCond.GetPsychrometricValue("XDR", ZKSTP(kk, k, j, i), Val(SR1.ReadLine) / 100)
                    Next kk
                Next k

                ZNKNAM(j, i) = SR1.ReadLine
                ZNENCD(j, i) = Val(SR1.ReadLine)

                ' ZONEN(1) is the start hour. ZONEN(2) is the end hour used when L is 2, and
                ' ZONEN(3) is the end hour for any other L.
                ZONEN(1, j, i) = Val(SR1.ReadLine)
                ZONEN(2, j, i) = Val(SR1.ReadLine)
                ZONEN(3, j, i) = Val(SR1.ReadLine)

                ' A ZKANKI of 0 or less skips the ventilation load. A KANCD of 0 makes the factor
                ' 0.
                ZKANKI(j, i) = Val(SR1.ReadLine)
                KANCD(j, i) = Val(SR1.ReadLine)
                ' ZW5S scales sensible load in months 6 to 9 and ZW5F in months 7 to 10, so months
                ' 7 to 9 get both.
                ZW5S(j, i) = Val(SR1.ReadLine)
                ZW5F(j, i) = Val(SR1.ReadLine)

            Next j

            ' ZKITYO is subtracted from positive sensible loads in the output stage. Fcnt
            ' multiplies every output value of the zone.
            ZKITYO(i) = Val(SR1.ReadLine)
            Fcnt(i) = Val(SR1.ReadLine)

        Next i

        '-----------------

        For i = 1 To 10
            For j = 1 To 12
                ' The file lists all 12 months of one column before moving to the next column.
                Razki(j, i) = Val(SR1.ReadLine)
            Next j
        Next i

        '-----------------

        For i = 1 To 9
            For j = 1 To 12
                Kanki(i, j) = Val(SR1.ReadLine)
            Next j
        Next i

        '-----------------
        NINION = Val(SR1.ReadLine)

        SR1.Close()

        '-----------------

        SW3 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW3.WriteLine(CaseNam & " ESUM_HASP計算," & Date.Now)
        SW3.Close()

        '-----------------

        SR1 = New System.IO.StreamReader(ProjectPath & "HASP_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        SR2 = New System.IO.StreamReader(ProjectPath & "KISETU_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))

        ' Every deck line from a NAME record through its CONT record goes into input.dat, because
        ' the NAME line itself falls to the Else branch. The deck must begin with a NAME record so
        ' that SW1 is open before the first write.
        Do While SR1.EndOfStream = False
            DSC1 = SR1.ReadLine
            If Left(DSC1, 4) = "NAME" Then

                SW1 = New System.IO.StreamWriter(HerePath & "input.dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))

                ' The zone number runs from column 11 up to the next space. Example: "NAME      12
                ' ROOM-4 ..." has "12" at columns 11 and 12 and a space at 13, which gives a
                ' length of 2 and WOS = 12.
                WOS = Val(Mid(DSC1, 11, InStr(11, DSC1, " ") - 11))

                ' The room number follows "ROOM-" and must be followed by a space; otherwise the
                ' length becomes negative and Mid throws. "ROOM-4 " gives WCK0 = 4.
                i = InStr(DSC1, "ROOM-") + 5
                WCK0 = Val(Mid(DSC1, i, InStr(i, DSC1, " ") - i))

                Form1.Visible = True
                Form1.Text = "室内負荷計算　[Cal_ESUM]"
                Form1.TextBox1.Text = CaseNam & " HASP計算実行中... " & WOS & "/" & NNC & vbCrLf & "階-室No." & ROOM(WCK0, WOS)
                Application.DoEvents()
                If Canceled = True Then
                    Quit_ESUM()
                    Exit Sub
                End If

            End If

            ' The CONT line ends the room's deck. It is written and input.dat is closed before
            ' HASP.exe runs for this room.
            If Left(DSC1, 4) = "CONT" Then
                SW1.WriteLine(DSC1)
                SW1.Close()

                SW2 = New System.IO.StreamWriter(HerePath & "kikan.dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))

                ' The first line of each KISETU block is skipped, and the next three are copied to
                ' kikan.dat.
                DSC1 = SR2.ReadLine
                For i = 1 To 3
                    DSC1 = SR2.ReadLine
                    SW2.WriteLine(DSC1)
                Next i

                SW2.Close()

                ' ERflg is cleared for each room. It is set again only by the retry handler or the
                ' error handler.
                ERflg = 0

                '-----------------

                If Dir(HerePath & "kisho.dat") <> "" Then Kill(HerePath & "kisho.dat")
                If Dir(HerePath & "OUTPUT.dat") <> "" Then Kill(HerePath & "OUTPUT.dat")
                If Dir(HerePath & "RESULT.dat") <> "" Then Kill(HerePath & "RESULT.dat")
                If Dir(HerePath & "FILE10.dat") <> "" Then Kill(HerePath & "FILE10.dat")
                If Dir(HerePath & "FILE12.dat") <> "" Then Kill(HerePath & "FILE12.dat")


                ' With Yflg 0 the weather year is NEN alone. Otherwise months 1 to 3 of the next
                ' weather file are appended, and the ZC file carries three more rows for them.
                If Yflg = 0 Then

                    PathNENZ = ProjectPath & "ZC" & ZNKNAM(WCK0, WOS) & "-" & NEN & ".dat"

                    SR3 = New System.IO.StreamReader(PathNENZ, System.Text.Encoding.GetEncoding("Shift-JIS"))

                    Dim TxtLine() As String

                    ' Each ZC line is a count followed by that many day codes. For example,
                    ' "3,1,2,1" sets ZchDc to 3 and days 1 to 3 to 1, 2 and 1. Row 0 serves
                    ' records marked "-1", and rows 1 to 12 serve months.
                    For i = 0 To 12
                        TxtLine = SR3.ReadLine.Split(",")
                        ZchDc(i) = Val(TxtLine(0))
                        For j = 1 To ZchDc(i)
                            ZchNG(j, i) = Val(TxtLine(j))
                        Next j
                    Next i

                    SR3.Close()

                    '-----------------

                    SR3 = New System.IO.StreamReader(KishoPath & KNEN & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))

                    N = 0
                    ReDim DS(N)

                    Do While SR3.EndOfStream = False
                        DscKISHO = SR3.ReadLine
                        ' Blank weather lines are dropped. N counts the kept lines, and DS(0)
                        ' stays empty.
                        If DscKISHO <> "" Then

                            N = N + 1 : ReDim Preserve DS(N)
                            DS(N) = DscKISHO

                            ' The weather record carries the month in columns 75 and 76 and the
                            ' day in columns 77 and 78. "-1" in columns 73 and 74 selects code row
                            ' 0 instead of the month row.
                            P = Val(Mid(DS(N), 75, 2))
                            J5 = Val(Mid(DS(N), 77, 2))

                            If Mid(DS(N), 73, 2) = "-1" Then
                                S5 = ZchNG(J5, 0)
                            Else
                                S5 = ZchNG(J5, P)
                            End If

                            ' The Mid statement overwrites only column 79, so only the first
                            ' character of S5's text is stored. A code of 12 would be written as
                            ' "1".
                            Mid(DS(N), 79, 1) = S5

                        End If
                    Loop

                    SR3.Close()

                    SW2 = New System.IO.StreamWriter(HerePath & "kisho.dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
                    For i = 1 To N
                        SW2.WriteLine(DS(i))
                    Next i
                    SW2.WriteLine(Space(80))
                    SW2.Close()

                Else
                    Dim ZcdLine() As String

                    PathNENZ = ProjectPath & "ZC" & ZNKNAM(WCK0, WOS) & "-" & NEN & ".dat"

                    SR3 = New System.IO.StreamReader(PathNENZ, System.Text.Encoding.GetEncoding("Shift-JIS"))

                    ' Sixteen rows are read here: row 0, months 1 to 12, then rows 13 to 15 for
                    ' months 1 to 3 of the following year.
                    For i = 0 To 15
                        ZcdLine = SR3.ReadLine.Split(",")
                        ZchDc(i) = Val(ZcdLine(0))
                        For j = 1 To ZchDc(i)
                            ZchNG(j, i) = Val(ZcdLine(j))
                        Next j
                    Next i

                    SR3.Close()

                    '-----------------

                    SR3 = New System.IO.StreamReader(KishoPath & KNEN & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
                    N = 0 : ReDim DS(N)
                    Do While SR3.EndOfStream = False

                        DscKISHO = SR3.ReadLine
                        If DscKISHO <> "" Then

                            N = N + 1 : ReDim Preserve DS(N)
                            DS(N) = DscKISHO

                            P = Val(Mid(DS(N), 75, 2))
                            J5 = Val(Mid(DS(N), 77, 2))

                            If Mid(DS(N), 73, 2) = "-1" Then
                                S5 = ZchNG(J5, 0)
                            Else
                                S5 = ZchNG(J5, P)
                            End If

                            Mid(DS(N), 79, 1) = S5

                        End If

                    Loop

                    SR3.Close()

                    '-----------------

                    SR3 = New System.IO.StreamReader(KishoPath & KNEN + 1 & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
                    Do While SR3.EndOfStream = False

                        DscKISHO = SR3.ReadLine

                        ' Records marked "-1" are skipped. Reading stops at the first month above
                        ' 3, so this file must be in month order.
                        If Mid(DscKISHO, 73, 2) <> "-1" Then
                            If Val(Mid(DscKISHO, 75, 2)) > 3 Then Exit Do

                            If DscKISHO <> "" Then
                                N = N + 1 : ReDim Preserve DS(N)
                                DS(N) = DscKISHO

                                P = Val(Mid(DS(N), 75, 2))
                                J5 = Val(Mid(DS(N), 77, 2))

                                ' Appended January to March records take their codes from rows 13
                                ' to 15 (P + 12).
                                Mid(DS(N), 79, 1) = ZchNG(J5, P + 12)
                            End If

                        End If
                    Loop

190:

                    SR3.Close()

                End If

                SW2 = New System.IO.StreamWriter(HerePath & "kisho.dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
                For i = 1 To N
                    SW2.WriteLine(DS(i))
                Next i
                ' The kept weather lines are written in order, followed by an 80-space line.
                SW2.WriteLine(Space(80))
                SW2.Close()

                ' HASP.exe runs hidden, with HerePath (minus its trailing backslash) as the
                ' working directory so that it finds input.dat, kikan.dat and kisho.dat.
                ' WaitForExit blocks until the run ends, so Result.dat is complete before it is
                ' read.
                Dim ProcessInfo As ProcessStartInfo = New ProcessStartInfo()
                Dim Process As System.Diagnostics.Process

                ProcessInfo.FileName = HerePath & "HASP.exe"
                ProcessInfo.Arguments = ""
                ProcessInfo.CreateNoWindow = True
                ProcessInfo.UseShellExecute = False
                ProcessInfo.ErrorDialog = True
                ProcessInfo.ErrorDialogParentHandle = Form1.Handle
                ProcessInfo.Verb = "Open"
                ProcessInfo.WorkingDirectory = HerePath.TrimEnd("\"c)
                ProcessInfo.WindowStyle = ProcessWindowStyle.Hidden

                Process = Process.Start(ProcessInfo)
                Process.WaitForExit()
                Process.Close()

                ' Ddd counts HASP runs and is logged to the timestamp file after the deck ends.
                Ddd = Ddd + 1

                ' While Result.dat is being opened, a failure jumps to label 20, which resumes the
                ' same statement and so retries the open. Once ERcnt passes 100000, ERflg is set
                ' and control goes to 9000, which logs the room and ends the run. ERcnt starts
                ' at 0 for each room. With DBF of 2 or more no handler is set here and the
                ' exception propagates.
                ERcnt = 0
                If DBF < 2 Then
                    On Error GoTo 20
                End If

                SR3 = New System.IO.StreamReader(HerePath & "Result.dat", System.Text.Encoding.GetEncoding("Shift-JIS"))

                ' After this no handler is active, including the one at 9100. Later runtime errors
                ' therefore propagate to the caller until the next room sets the retry handler
                ' again.
                On Error GoTo 0


                '-----------------
                '熱負荷の計算
                '-----------------

                Dim ZRIYOU(), DKN() As String
                Dim IPK As Integer

                ' Result.dat has one header line. Columns 0 to 3 are month, day, L and hour, and
                ' columns 6 and 7 hold the sensible and latent load.
                If Yflg = 0 Then
                    '平年向け

                    SR3.ReadLine()

                    Do While SR3.EndOfStream = False

                        ZRIYOU = SR3.ReadLine.Split(",")

                        P = Val(ZRIYOU(0))
                        J5 = Val(ZRIYOU(1))
                        L = Val(ZRIYOU(2))
                        M = Val(ZRIYOU(3))  '時刻

                        FR1 = Val(ZRIYOU(6))    '負荷（顕熱）
                        FA1 = Val(ZRIYOU(7))    '負荷（潜熱）

                        ' Example: in July, FR1 = 100 with ZW5S = 0.9 and ZW5F = 0.8 gives 100 ×
                        ' 0.9 × 0.8 = 72.
                        If P >= 6 And P <= 9 Then
                            FR1 = FR1 * ZW5S(WCK0, WOS)
                        End If

                        If P >= 7 And P <= 10 Then
                            FR1 = FR1 * ZW5F(WCK0, WOS)
                        End If

                        O_SB = ZONEN(1, WCK0, WOS)

                        If L = 2 Then
                            O_SH = ZONEN(2, WCK0, WOS)
                        Else
                            O_SH = ZONEN(3, WCK0, WOS)
                        End If

                        ' Ddc weights the first and last operating hours. Example: O_SB = 8.5 with
                        ' M = 8 gives Ddc = 1 + (8 - 8.5) = 0.5, and O_SH = 17.5 with M = 18 gives
                        ' 1 + (17.5 - 18) = 0.5. Only the first matching case applies.
                        If M = VB_RoundDown(O_SB, 0) Then   '開始時刻
                            Ddc = 1.0 + (M - O_SB)
                        Else
                            If M = VB_RoundUp(O_SH, 0) Then '終了時刻
                                Ddc = 1.0 + (O_SH - M)
                            Else
                                ' Third case, example: ZONEN(1) = 8.5 and NINION = 1 give Int(7.5)
                                ' = 7. At M = 7, Ddc = 1 + (7 − 7.5) = 0.5.
                                If M = Int(ZONEN(1, WCK0, WOS) - NINION) Then
                                    Ddc = 1.0 + (M - (ZONEN(1, WCK0, WOS) - NINION))
                                Else
                                    Ddc = 1.0
                                End If
                            End If
                        End If

                        ' Slots 2 and 3 are added to, so every room of the same zone sums into the
                        ' same hour. Slot 1 keeps the L value of the last room written.
                        TDAT(0, M, J5, P, WOS) = 1.0
                        TDAT(1, M, J5, P, WOS) = L
                        TDAT(2, M, J5, P, WOS) = TDAT(2, M, J5, P, WOS) + FR1 * Razki(P, ZNENCD(WCK0, WOS)) * Ddc
                        TDAT(3, M, J5, P, WOS) = TDAT(3, M, J5, P, WOS) + FA1 * Razki(P, ZNENCD(WCK0, WOS)) * Ddc
                    Loop

                    SR3.Close()

                Else
                    '冬期暫定向け

                    SR3.ReadLine()

                    ' IPK drops leading rows until the first month of 4 or above. After that,
                    ' every row is taken, including later months 1 to 3. Start and end hours are
                    ' matched with VB_Round here, not with the round-down and round-up used in the
                    ' Yflg 0 branch.
                    IPK = 0

                    Do While SR3.EndOfStream = False

                        DKN = SR3.ReadLine.Split(",")

                        P = Val(DKN(0))
                        J5 = Val(DKN(1))
                        L = Val(DKN(2))
                        M = Val(DKN(3))

                        FR1 = Val(DKN(6))
                        FA1 = Val(DKN(7))

                        If P >= 6 And P <= 9 Then
                            FR1 = FR1 * ZW5S(WCK0, WOS)
                        End If
                        If P >= 7 And P <= 10 Then
                            FR1 = FR1 * ZW5F(WCK0, WOS)
                        End If

                        If IPK = 1 Or P >= 4 Then

                            O_SB = ZONEN(1, WCK0, WOS)

                            If L = 2 Then
                                O_SH = ZONEN(2, WCK0, WOS)
                            Else
                                O_SH = ZONEN(3, WCK0, WOS)
                            End If

                            If M = VB_Round(O_SB, 0) Then
                                Ddc = 1.0 + (M - O_SB)
                            Else
                                If M = VB_Round(O_SH, 0) Then
                                    Ddc = 1.0 + (O_SH - M)
                                Else
                                    If M = Int(ZONEN(1, WCK0, WOS) - NINION) Then
                                        Ddc = 1.0 + (M - (ZONEN(1, WCK0, WOS) - NINION))
                                    Else
                                        Ddc = 1.0
                                    End If
                                End If
                            End If

                            TDAT(0, M, J5, P, WOS) = 1.0
                            TDAT(1, M, J5, P, WOS) = L
                            TDAT(2, M, J5, P, WOS) = TDAT(2, M, J5, P, WOS) + FR1 * Razki(P, ZNENCD(WCK0, WOS)) * Ddc
                            TDAT(3, M, J5, P, WOS) = TDAT(3, M, J5, P, WOS) + FA1 * Razki(P, ZNENCD(WCK0, WOS)) * Ddc

                            IPK = 1

                        End If
                    Loop

                    SR3.Close()

                End If

9000:
                ' A room whose Result.dat could not be opened is logged by zone and room. Both
                ' deck readers are closed, and the jump to 9999 skips the remaining rooms and the
                ' whole output stage.
                If ERflg = 1 Then
                    Call Save_Err_Point(HerePath & "Err_Fuka.txt", CaseNam & " ｿﾞｰﾝNo." & RNUM(WOS) & " " & ROOM(WCK0, WOS) & "のHASP計算が異常終了しました。", WOS, WCK0)
                    SR1.Close()
                    SR2.Close()
                    GoTo 9999
                End If

                '-----------------

                ' Each room starts from its own marks: a day no range covers is season 2.
                For P = 1 To 12
                    For J5 = 1 To 31
                        ZK0(J5, P) = 2
                    Next J5
                Next P

                ' i is the season and j takes 1 and 3, pairing each start date with the date after
                ' it. Later seasons overwrite earlier ones on overlapping days. A start month
                ' later than the end month is treated as a range that wraps over the year end.
                For i = 1 To 3
                    For j = 1 To 4 Step 2
                        If ZODNAM(j, i, WCK0, WOS) <> "" Then
                            If Month(CDate(ZODNAM(j, i, WCK0, WOS))) <= Month(CDate(ZODNAM(j + 1, i, WCK0, WOS))) Then
                                If Yflg = 0 Then
                                    DCNT = DateDiff(DateInterval.Day, DateValue(NEN & "/" & ZODNAM(j, i, WCK0, WOS)), DateValue(NEN & "/" & ZODNAM(j + 1, i, WCK0, WOS)))
                                    For k = 0 To DCNT
                                        P = Month(DateAdd(DateInterval.Day, k, DateValue(NEN & "/" & ZODNAM(j, i, WCK0, WOS))))
                                        J5 = Day(DateAdd(DateInterval.Day, k, DateValue(NEN & "/" & ZODNAM(j, i, WCK0, WOS))))
                                        ZK0(J5, P) = i
                                    Next k
                                Else
                                    ' Example with Yflg not 0: "3/1" to "5/31" gives NEN1 = NEN +
                                    ' 1 and NEN2 = NEN. Since NEN1 > NEN2, the marks run 3/1 to
                                    ' 3/31 of NEN + 1 and 4/1 to 5/31 of NEN. ZK0 has no year, so
                                    ' the year only changes the day count, such as 29 February.
                                    If Month(CDate(ZODNAM(j, i, WCK0, WOS))) <= 3 Then
                                        NEN1 = NEN + 1
                                    Else
                                        NEN1 = NEN
                                    End If
                                    If Month(CDate(ZODNAM(j + 1, i, WCK0, WOS))) <= 3 Then
                                        NEN2 = NEN + 1
                                    Else
                                        NEN2 = NEN
                                    End If

                                    If NEN1 <= NEN2 Then
                                        DCNT = DateDiff(DateInterval.Day, DateValue(NEN1 & "/" & ZODNAM(j, i, WCK0, WOS)), DateValue(NEN2 & "/" & ZODNAM(j + 1, i, WCK0, WOS)))
                                        For k = 0 To DCNT
                                            P = Month(DateAdd(DateInterval.Day, k, DateValue(NEN1 & "/" & ZODNAM(j, i, WCK0, WOS))))
                                            J5 = Day(DateAdd(DateInterval.Day, k, DateValue(NEN1 & "/" & ZODNAM(j, i, WCK0, WOS))))
                                            ZK0(J5, P) = i
                                        Next k
                                    Else
                                        DCNT = DateDiff(DateInterval.Day, DateValue(NEN1 & "/" & ZODNAM(j, i, WCK0, WOS)), DateValue(NEN1 & "/3/31"))
                                        For k = 0 To DCNT
                                            P = Month(DateAdd(DateInterval.Day, k, DateValue(NEN1 & "/" & ZODNAM(j, i, WCK0, WOS))))
                                            J5 = Day(DateAdd(DateInterval.Day, k, DateValue(NEN1 & "/" & ZODNAM(j, i, WCK0, WOS))))
                                            ZK0(J5, P) = i
                                        Next k

                                        DCNT = DateDiff(DateInterval.Day, DateValue(NEN2 & "/4/1"), DateValue(NEN2 & "/" & ZODNAM(j + 1, i, WCK0, WOS)))
                                        For k = 0 To DCNT
                                            P = Month(DateAdd(DateInterval.Day, k, DateValue(NEN2 & "/4/1")))
                                            J5 = Day(DateAdd(DateInterval.Day, k, DateValue(NEN2 & "/4/1")))
                                            ZK0(J5, P) = i
                                        Next k
                                    End If
                                End If
                            Else
                                ' Wrapping range, example "11/1" to "2/28": days are marked from
                                ' 11/1 to 12/31, then from 1/1 to 2/28 of NEN1.
                                DCNT = DateDiff(DateInterval.Day, DateValue(NEN & "/" & ZODNAM(j, i, WCK0, WOS)), DateValue(NEN & "/12/31"))
                                For k = 0 To DCNT
                                    P = Month(DateAdd(DateInterval.Day, k, DateValue(NEN & "/" & ZODNAM(j, i, WCK0, WOS))))
                                    J5 = Day(DateAdd(DateInterval.Day, k, DateValue(NEN & "/" & ZODNAM(j, i, WCK0, WOS))))
                                    ZK0(J5, P) = i
                                Next k

                                If Yflg = 0 Then
                                    NEN1 = NEN
                                Else
                                    NEN1 = NEN + 1
                                End If

                                DCNT = DateDiff(DateInterval.Day, DateValue(NEN1 & "/1/1"), DateValue(NEN1 & "/" & ZODNAM(j + 1, i, WCK0, WOS)))
                                For k = 0 To DCNT
                                    P = Month(DateAdd(DateInterval.Day, k, DateValue(NEN1 & "/1/1")))
                                    J5 = Day(DateAdd(DateInterval.Day, k, DateValue(NEN1 & "/1/1")))
                                    ZK0(J5, P) = i
                                Next k
                            End If
                        End If
                    Next j
                Next i

                ' The zone keeps the marks of its last room, which gate its peaks below.
                For P = 1 To 12
                    For J5 = 1 To 31
                        ZKZ(J5, P, WOS) = ZK0(J5, P)
                    Next J5
                Next P

                '-----------------

                If ZKANKI(WCK0, WOS) > 0 Then

                    If DBF = 1 Or DBF = 3 Then
                        SW2 = New System.IO.StreamWriter(ProjectPath & "KANKI ROOM_" & CaseNo & "_" & ROOM(WCK0, WOS) & ".csv", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
                        SW2.WriteLine("月,日,曜日,時刻,外気温度,外気湿度,室内温度,室内湿度,外気ｴﾝﾀﾙﾋﾟ,室内ｴﾝﾀﾙﾋﾟ,換気量,補正係数,換気負荷")
                    End If

                    For P = 1 To 12
                        ' KCF comes from the Kanki row given by KANCD for the month. A KANCD of 0
                        ' makes every added term zero.
                        If KANCD(WCK0, WOS) = 0 Then
                            KCF = 0
                        Else
                            KCF = Kanki(KANCD(WCK0, WOS), P)
                        End If

                        For J5 = 1 To 31
                            ' A day is processed only if hour 1 has a HASP row with a non-zero L.
                            ' That hour's L picks the end hour for the whole day.
                            If TDAT(0, 1, J5, P, WOS) = 1.0 And TDAT(1, 1, J5, P, WOS) <> 0 Then

                                L = TDAT(1, 1, J5, P, WOS)

                                O_SB = ZONEN(1, WCK0, WOS)

                                If L = 2 Then
                                    O_SH = ZONEN(2, WCK0, WOS)
                                Else
                                    O_SH = ZONEN(3, WCK0, WOS)
                                End If

                                For M = 1 To 24

                                    ' The operating window is inclusive. When the start hour is
                                    ' later than the end hour it wraps past midnight: a start of
                                    ' 22 and an end of 6 cover hours 22 to 24 and 1 to 6.
                                    If O_SB <= O_SH Then
                                        If M >= VB_Round(O_SB, 0) And M <= VB_Round(O_SH, 0) Then
                                            UNT = 1
                                        Else
                                            UNT = 0
                                        End If
                                    Else
                                        If M >= VB_Round(O_SB, 0) Or M <= VB_Round(O_SH, 0) Then
                                            UNT = 1
                                        Else
                                            UNT = 0
                                        End If
                                    End If

                                    If UNT = 1 Then
                                        ' Outdoor values come from the GDB and GAH arrays for the
                                        ' hour. Indoor values use the first setpoint pair of the
                                        ' day's season mark in ZK0.
                                        DBO = GDB(M, J5, P)
                                        XGO = GAH(M, J5, P)
                                        HOO = AirCond.GetPsychrometricValue("EDX", DBO, XGO)
                                        WBO = AirCond.GetPsychrometricValue("WDX", DBO, XGO)

                                        DBR = ZKSTP(1, ZK0(J5, P), WCK0, WOS)
                                        XGR = ZKSTQ(1, ZK0(J5, P), WCK0, WOS)
                                        HOR = AirCond.GetPsychrometricValue("EDX", DBR, XGR)
                                        WBR = AirCond.GetPsychrometricValue("WDX", DBR, XGR)

                                        If M = VB_Round(O_SB, 0) Then
                                            Ddc = 1.0 + (M - O_SB)
                                        Else
                                            If M = VB_Round(O_SH, 0) Then
                                                Ddc = 1.0 + (O_SH - M)
                                            Else
                                                Ddc = 1.0
                                            End If
                                        End If

                                        ' Example: ZKANKI = 1000, KCF = 1, Razki = 1, HOO − HOR =
                                        ' 10 and Ddc = 1 add 1000 × 10 × 1.2 / 1000 = 12. A
                                        ' negative difference lowers the sensible sum.
                                        TDAT(2, M, J5, P, WOS) = TDAT(2, M, J5, P, WOS) + ZKANKI(WCK0, WOS) * KCF * Razki(P, ZNENCD(WCK0, WOS)) * (HOO - HOR) * 1.2 / 1000 * Ddc

                                        If DBF = 1 Or DBF = 3 Then
                                            DSC1 = P
                                            DSC1 = DSC1 & "," & J5
                                            DSC1 = DSC1 & "," & TDAT(1, M, J5, P, WOS)
                                            DSC1 = DSC1 & "," & M
                                            DSC1 = DSC1 & "," & GDB(M, J5, P)
                                            DSC1 = DSC1 & "," & GAH(M, J5, P)
                                            DSC1 = DSC1 & "," & ZKSTP(1, ZK0(J5, P), WCK0, WOS)
                                            DSC1 = DSC1 & "," & ZKSTQ(1, ZK0(J5, P), WCK0, WOS)
                                            DSC1 = DSC1 & "," & HOO
                                            DSC1 = DSC1 & "," & HOR
                                            DSC1 = DSC1 & "," & ZKANKI(WCK0, WOS)
                                            DSC1 = DSC1 & "," & KCF
                                            ' The logged load leaves out the Razki factor, so it
                                            ' can differ from the amount added to TDAT.
                                            DSC1 = DSC1 & "," & ZKANKI(WCK0, WOS) * KCF * (HOO - HOR) * 1.2 / 1000 * Ddc

                                            SW2.WriteLine(DSC1)
                                        End If
                                    End If

                                Next M
                            End If
                        Next J5
                    Next P

                    If DBF = 1 Or DBF = 3 Then
                        SW2.Close()
                    End If

                End If

            Else
                ' Every other deck line, the NAME line included, goes into the current room's
                ' input.dat.
                SW1.WriteLine(DSC1)

            End If
        Loop

        SR1.Close()
        SR2.Close()

        SW3 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW3.WriteLine(CaseNam & " ESUM_HASP計算室数," & Ddd)
        SW3.WriteLine(CaseNam & " ESUM_HASP結果出力," & Date.Now)
        SW3.Close()

        '-----------------
        For WOS = 1 To NNC

            Form1.Visible = True
            Form1.Text = "室内負荷計算　[Cal_ESUM]"
            Form1.TextBox1.Text = CaseNam & " 負荷計算結果出力中... " & WOS & "/" & NNC
            Application.DoEvents()
            If Canceled = True Then
                Quit_ESUM()
                Exit Sub
            End If

            Dim RKH(,,) As Double '冷房負荷(顕熱)
            Dim RKS(,,) As Double '冷房負荷(潜熱)
            Dim KCS(,,) As Double '暖房負荷(顕熱)
            Dim KCH(,,) As Double '暖房負荷(潜熱)

            Dim TKH(,) As Double    '月積算負荷, 冷暖別
            Dim TKS(,,) As Double   '月積算負荷, 冷暖別, 顕熱/潜熱
            Dim YCH() As Double  '年積算負荷, 冷暖別
            Dim YCS(,) As Double  '年積算負荷, 冷暖別, 顕熱/潜熱
            Dim PK1() As Double 'ピーク負荷[期間内]
            Dim PK2(,) As Double 'ピーク負荷[期間内]
            Dim PK1DN(), PK1WN(), PK1SN(), PK1MN() As Integer  'ピーク月日曜日時刻[期間内]
            Dim PK2DN(,), PK2WN(,), PK2SN(,), PK2MN(,) As Integer 'ピーク月日曜日時刻[期間内]

            Dim PS1() As Double 'ピーク負荷[通年]
            Dim PS2(,) As Double 'ピーク負荷[通年]
            Dim PS1DN(), PS1WN(), PS1SN(), PS1MN() As Integer  'ピーク月日曜日時刻[通年]
            Dim PS2DN(,), PS2WN(,), PS2SN(,), PS2MN(,) As Integer 'ピーク月日曜日時刻[通年]

            ' The per-zone arrays are reallocated, so totals and peaks start at zero for each
            ' zone.
            ReDim RKH(24, 31, 12), RKS(24, 31, 12), KCS(24, 31, 12), KCH(24, 31, 12), TKH(2, 12)
            ReDim PK1(2), YCH(2), PK1DN(2), PK1WN(2), PK1SN(2), PK1MN(2)
            ReDim TKS(2, 12, 1), PK2(2, 1), YCS(2, 1), PK2DN(2, 1), PK2WN(2, 1), PK2SN(2, 1), PK2MN(2, 1)

            ReDim PS1(2), PS1DN(2), PS1WN(2), PS1SN(2), PS1MN(2)
            ReDim PS2(2, 1), PS2DN(2, 1), PS2WN(2, 1), PS2SN(2, 1), PS2MN(2, 1)

            If DBF = 1 Or DBF = 3 Then
                SW2 = New System.IO.StreamWriter(ProjectPath & "ZF_" & CaseNo & "_" & RNUM(WOS) & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            End If

            For P = 1 To 12
                For J5 = 1 To 31
                    For M = 1 To 24

                        If TDAT(0, M, J5, P, WOS) = 1.0 Then
                            If TDAT(2, M, J5, P, WOS) > 0 Then
                                ' Positive sensible load is reduced by ZKITYO and floored at 0;
                                ' for example, 5 − 8 gives 0. This changes TDAT itself, so the
                                ' written files show the reduced value.
                                TDAT(2, M, J5, P, WOS) = TDAT(2, M, J5, P, WOS) - ZKITYO(WOS)
                                If TDAT(2, M, J5, P, WOS) < 0 Then TDAT(2, M, J5, P, WOS) = 0
                            End If

                            If DBF = 1 Or DBF = 3 Then
                                DSC1 = P
                                DSC1 = DSC1 & "," & J5
                                DSC1 = DSC1 & "," & TDAT(1, M, J5, P, WOS)
                                DSC1 = DSC1 & "," & M
                                DSC1 = DSC1 & "," & TDAT(2, M, J5, P, WOS) * Fcnt(WOS)
                                DSC1 = DSC1 & "," & TDAT(3, M, J5, P, WOS) * Fcnt(WOS)

                                SW2.WriteLine(DSC1)
                            End If

                            ' Sensible above 0 counts as cooling, and 0 or below counts as
                            ' heating. Latent of 0 or above counts as cooling. Example: a sensible
                            ' value of −3 with Fcnt = 2 gives KCS = 6.
                            If TDAT(2, M, J5, P, WOS) > 0 Then
                                RKH(M, J5, P) = TDAT(2, M, J5, P, WOS) * Fcnt(WOS)
                            Else
                                KCS(M, J5, P) = Math.Abs(TDAT(2, M, J5, P, WOS)) * Fcnt(WOS)
                            End If

                            If TDAT(3, M, J5, P, WOS) >= 0 Then
                                RKS(M, J5, P) = TDAT(3, M, J5, P, WOS) * Fcnt(WOS)
                            Else
                                KCH(M, J5, P) = Math.Abs(TDAT(3, M, J5, P, WOS)) * Fcnt(WOS)
                            End If

                            '年間負荷
                            TKH(1, P) = TKH(1, P) + RKH(M, J5, P) + RKS(M, J5, P)
                            TKH(2, P) = TKH(2, P) + KCS(M, J5, P) + KCH(M, J5, P)

                            YCH(1) = YCH(1) + RKH(M, J5, P) + RKS(M, J5, P)
                            YCH(2) = YCH(2) + KCS(M, J5, P) + KCH(M, J5, P)

                            TKS(1, P, 0) = TKS(1, P, 0) + RKH(M, J5, P)
                            TKS(1, P, 1) = TKS(1, P, 1) + RKS(M, J5, P)
                            TKS(2, P, 0) = TKS(2, P, 0) + KCS(M, J5, P)
                            TKS(2, P, 1) = TKS(2, P, 1) + KCH(M, J5, P)

                            YCS(1, 0) = YCS(1, 0) + RKH(M, J5, P)
                            YCS(1, 1) = YCS(1, 1) + RKS(M, J5, P)
                            YCS(2, 0) = YCS(2, 0) + KCS(M, J5, P)
                            YCS(2, 1) = YCS(2, 1) + KCH(M, J5, P)

                            ' Period peaks count only days marked season 1 for cooling and season
                            ' 3 for heating. The strict < keeps the earliest hour on ties, and a
                            ' zero load never becomes a peak.
                            If ZKZ(J5, P, WOS) = 1 Then
                                If PK1(1) < RKH(M, J5, P) + RKS(M, J5, P) Then
                                    PK1(1) = RKH(M, J5, P) + RKS(M, J5, P)
                                    PK1DN(1) = P
                                    PK1WN(1) = J5
                                    PK1SN(1) = TDAT(1, M, J5, P, WOS)
                                    PK1MN(1) = M
                                End If
                                If PK2(1, 0) < RKH(M, J5, P) Then
                                    PK2(1, 0) = RKH(M, J5, P)
                                    PK2DN(1, 0) = P
                                    PK2WN(1, 0) = J5
                                    PK2SN(1, 0) = TDAT(1, M, J5, P, WOS)
                                    PK2MN(1, 0) = M
                                End If
                                If PK2(1, 1) < RKS(M, J5, P) Then
                                    PK2(1, 1) = RKS(M, J5, P)
                                    PK2DN(1, 1) = P
                                    PK2WN(1, 1) = J5
                                    PK2SN(1, 1) = TDAT(1, M, J5, P, WOS)
                                    PK2MN(1, 1) = M
                                End If
                            End If

                            If ZKZ(J5, P, WOS) = 3 Then
                                If PK1(2) < KCS(M, J5, P) + KCH(M, J5, P) Then
                                    PK1(2) = KCS(M, J5, P) + KCH(M, J5, P)
                                    PK1DN(2) = P
                                    PK1WN(2) = J5
                                    PK1SN(2) = TDAT(1, M, J5, P, WOS)
                                    PK1MN(2) = M
                                End If
                                If PK2(2, 0) < KCS(M, J5, P) Then
                                    PK2(2, 0) = KCS(M, J5, P)
                                    PK2DN(2, 0) = P
                                    PK2WN(2, 0) = J5
                                    PK2SN(2, 0) = TDAT(1, M, J5, P, WOS)
                                    PK2MN(2, 0) = M
                                End If
                                If PK2(2, 1) < KCH(M, J5, P) Then
                                    PK2(2, 1) = KCH(M, J5, P)
                                    PK2DN(2, 1) = P
                                    PK2WN(2, 1) = J5
                                    PK2SN(2, 1) = TDAT(1, M, J5, P, WOS)
                                    PK2MN(2, 1) = M
                                End If
                            End If

                            ' Year-round peaks ignore the season marks. They serve as the fallback
                            ' below.
                            If PS1(1) < RKH(M, J5, P) + RKS(M, J5, P) Then
                                PS1(1) = RKH(M, J5, P) + RKS(M, J5, P)
                                PS1DN(1) = P
                                PS1WN(1) = J5
                                PS1SN(1) = TDAT(1, M, J5, P, WOS)
                                PS1MN(1) = M
                            End If
                            If PS2(1, 0) < RKH(M, J5, P) Then
                                PS2(1, 0) = RKH(M, J5, P)
                                PS2DN(1, 0) = P
                                PS2WN(1, 0) = J5
                                PS2SN(1, 0) = TDAT(1, M, J5, P, WOS)
                                PS2MN(1, 0) = M
                            End If
                            If PS2(1, 1) < RKS(M, J5, P) Then
                                PS2(1, 1) = RKS(M, J5, P)
                                PS2DN(1, 1) = P
                                PS2WN(1, 1) = J5
                                PS2SN(1, 1) = TDAT(1, M, J5, P, WOS)
                                PS2MN(1, 1) = M
                            End If
                            If PS1(2) < KCS(M, J5, P) + KCH(M, J5, P) Then
                                PS1(2) = KCS(M, J5, P) + KCH(M, J5, P)
                                PS1DN(2) = P
                                PS1WN(2) = J5
                                PS1SN(2) = TDAT(1, M, J5, P, WOS)
                                PS1MN(2) = M
                            End If
                            If PS2(2, 0) < KCS(M, J5, P) Then
                                PS2(2, 0) = KCS(M, J5, P)
                                PS2DN(2, 0) = P
                                PS2WN(2, 0) = J5
                                PS2SN(2, 0) = TDAT(1, M, J5, P, WOS)
                                PS2MN(2, 0) = M
                            End If
                            If PS2(2, 1) < KCH(M, J5, P) Then
                                PS2(2, 1) = KCH(M, J5, P)
                                PS2DN(2, 1) = P
                                PS2WN(2, 1) = J5
                                PS2SN(2, 1) = TDAT(1, M, J5, P, WOS)
                                PS2MN(2, 1) = M
                            End If

                        End If

                    Next M
                Next J5
            Next P

            If DBF = 1 Or DBF = 3 Then
                SW2.Close()
            End If

            ' A period peak whose month is still 0 was never set. In that case the year-round peak
            ' and its time replace it.
            For i = 1 To 2
                If PK1DN(i) = 0 Then
                    PK1(i) = PS1(i)
                    PK1DN(i) = PS1DN(i)
                    PK1WN(i) = PS1WN(i)
                    PK1SN(i) = PS1SN(i)
                    PK1MN(i) = PS1MN(i)
                End If

                For j = 0 To 1
                    If PK2DN(i, j) = 0 Then
                        PK2(i, j) = PS2(i, j)
                        PK2DN(i, j) = PS2DN(i, j)
                        PK2WN(i, j) = PS2WN(i, j)
                        PK2SN(i, j) = PS2SN(i, j)
                        PK2MN(i, j) = PS2MN(i, j)
                    End If
                Next j
            Next i

            '-----------------

            If DBF = 1 Or DBF = 3 Then
                ' Layout: a peak table (month, day, L value, hour, load), then monthly totals, the
                ' annual total, and hourly rows for each day that has data.
                SW2 = New System.IO.StreamWriter(ProjectPath & "ZFT_" & CaseNo & "_" & RNUM(WOS) & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
                SW2.WriteLine("ピーク,冷房,暖房,冷房(顕熱),暖房(顕熱),冷房(潜熱),暖房(潜熱)")

                DSC1 = "　月"
                DSC1 = DSC1 + "," & PK1DN(1)
                DSC1 = DSC1 + "," & PK1DN(2)
                DSC1 = DSC1 + "," & PK2DN(1, 0)
                DSC1 = DSC1 + "," & PK2DN(2, 0)
                DSC1 = DSC1 + "," & PK2DN(1, 1)
                DSC1 = DSC1 + "," & PK2DN(2, 1)
                SW2.WriteLine(DSC1)

                DSC1 = "　日"
                DSC1 = DSC1 + "," & PK1WN(1)
                DSC1 = DSC1 + "," & PK1WN(2)
                DSC1 = DSC1 + "," & PK2WN(1, 0)
                DSC1 = DSC1 + "," & PK2WN(2, 0)
                DSC1 = DSC1 + "," & PK2WN(1, 1)
                DSC1 = DSC1 + "," & PK2WN(2, 1)
                SW2.WriteLine(DSC1)

                DSC1 = "　曜日"
                DSC1 = DSC1 + "," & PK1SN(1)
                DSC1 = DSC1 + "," & PK1SN(2)
                DSC1 = DSC1 + "," & PK2SN(1, 0)
                DSC1 = DSC1 + "," & PK2SN(2, 0)
                DSC1 = DSC1 + "," & PK2SN(1, 1)
                DSC1 = DSC1 + "," & PK2SN(2, 1)
                SW2.WriteLine(DSC1)

                DSC1 = "　時"
                DSC1 = DSC1 + "," & PK1MN(1)
                DSC1 = DSC1 + "," & PK1MN(2)
                DSC1 = DSC1 + "," & PK2MN(1, 0)
                DSC1 = DSC1 + "," & PK2MN(2, 0)
                DSC1 = DSC1 + "," & PK2MN(1, 1)
                DSC1 = DSC1 + "," & PK2MN(2, 1)
                SW2.WriteLine(DSC1)

                DSC1 = "　負荷"
                DSC1 = DSC1 + "," & PK1(1)
                DSC1 = DSC1 + "," & PK1(2)
                DSC1 = DSC1 + "," & PK2(1, 0)
                DSC1 = DSC1 + "," & PK2(2, 0)
                DSC1 = DSC1 + "," & PK2(1, 1)
                DSC1 = DSC1 + "," & PK2(2, 1)
                SW2.WriteLine(DSC1)

                SW2.WriteLine("月,冷房,暖房,冷房(顕熱),暖房(顕熱),冷房(潜熱),暖房(潜熱)")

                For i = 1 To 12
                    DSC1 = i
                    DSC1 = DSC1 & "," & TKH(1, i)
                    DSC1 = DSC1 & "," & TKH(2, i)
                    DSC1 = DSC1 & "," & TKS(1, i, 0)
                    DSC1 = DSC1 & "," & TKS(2, i, 0)
                    DSC1 = DSC1 & "," & TKS(1, i, 1)
                    DSC1 = DSC1 & "," & TKS(2, i, 1)

                    SW2.WriteLine(DSC1)
                Next i

                DSC1 = "年間"
                DSC1 = DSC1 & "," & YCH(1)
                DSC1 = DSC1 & "," & YCH(2)
                DSC1 = DSC1 & "," & YCS(1, 0)
                DSC1 = DSC1 & "," & YCS(2, 0)
                DSC1 = DSC1 & "," & YCS(1, 1)
                DSC1 = DSC1 & "," & YCS(2, 1)

                SW2.WriteLine(DSC1)

                SW2.WriteLine("月,日,曜日,時刻,冷房,暖房,冷房顕熱HES,冷房潜熱HEL,暖房顕熱HSS,暖房潜熱HSL")

                For i = 1 To 12
                    For j = 1 To 31

                        ' All 24 hours of a day are written once hour 1 has data. Hours without a
                        ' HASP row print zeros.
                        If TDAT(0, 1, j, i, WOS) = 1.0 Then
                            For k = 1 To 24

                                DSC1 = i
                                DSC1 = DSC1 & "," & j
                                DSC1 = DSC1 & "," & TDAT(1, k, j, i, WOS)
                                DSC1 = DSC1 & "," & k
                                DSC1 = DSC1 & "," & RKH(k, j, i) + RKS(k, j, i)
                                DSC1 = DSC1 & "," & KCS(k, j, i) + KCH(k, j, i)
                                DSC1 = DSC1 & "," & RKH(k, j, i)
                                DSC1 = DSC1 & "," & RKS(k, j, i)
                                DSC1 = DSC1 & "," & KCS(k, j, i)
                                DSC1 = DSC1 & "," & KCH(k, j, i)
                                SW2.WriteLine(DSC1)
                            Next k
                        End If
                    Next j
                Next i

                SW2.Close()
            End If

            '-----------------

        Next WOS

9999:
        ' Both the normal end and the failed-room path arrive here. The jump skips the retry and
        ' error-handler code below.
        On Error GoTo 0
        Exit Sub

        '-------------------
20:
        ' Counts failed opens of Result.dat for the current room.
        ERcnt = ERcnt + 1

        ' After more than 100000 failures, ERflg is set and Resume 9000 leaves the handler. The
        ' code at 9000 then logs the room.
        If ERcnt > 100000 Then
            ERflg = 1 : Resume 9000
        End If

        ' Resume runs the failed open again straight away, with no delay between attempts.
        Resume

9100:
        ' Reached only while the 9100 handler is active. It logs the error number and text with
        ' zone and room 0, sets ERflg, and falls through to the end of the Sub.
        Call Save_Err_Point(HerePath & "Err_Fuka.txt", CaseNam & " Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description, 0, 0)
        ERflg = 1
    End Sub


End Module
