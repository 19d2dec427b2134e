' Computes hourly figures for several building sections, each from its own per-case text input
' file, and writes one summary file per section. Each public routine loads a day-type calendar
' through カレンダ読込み1 into the shared WW and MD arrays. It then builds or reads a 24-hour weight
' profile in JT and spreads daily, monthly or annual amounts over days and hours. Results go into
' 4-D hourly arrays and into monthly and yearly totals that are split by whether the hour lies in
' DTIME(1)..DTIME(2). When TRNS is 1 each routine adds its yearly total to ETOTAL, which トランス損失計算
' reads, and 調理計算 subtracts hourly values that 換気計算 stores in KAN0, so both of those must run
' first.
Option Strict Off
Option Explicit On

Module Sonota
    ''' <summary>
    ''' Pattern tables for 照明コンセント計算, one column per day class 1 to 3. Rows 0 to 10 hold five spans
    ''' as alternating breakpoint, value and breakpoint text. Each record refills them and
    ''' T_Fukaritu reads them.
    ''' </summary>
    Dim LGT(10, 3), CON1(10, 3), CON2(10, 3) As String
    ''' <summary>
    ''' Rebuilt by every カレンダ読込み1 call. WW(day, month) holds each day's calendar value and MD(0,
    ''' month) the day count. MD(1..3, month) count the days valued 2, the days valued 7 and the
    ''' days with any other value, and column 0 sums those counts over the months.
    ''' </summary>
    Dim WW(,), MD(,) As Integer
    ''' <summary>
    ''' Hourly weights for hours 1 to 24, shared by all routines, with JTL, JTL1 and JTL2 as their
    ''' sums. Each routine rewrites all 24 entries it reads before using them.
    ''' </summary>
    Dim JT(24), JT1(24), JT2(24), JTL, JTL1, JTL2 As Double

    ''' <summary>
    ''' Reads three header lines, then fixed-layout records until end of file. Per record it scales
    ''' LM by coefficients and day-class factors into three daily amounts (LPD, SKLD, HUKA) and
    ''' spreads each over the hours with the T_Fukaritu profiles. The results accumulate into LGT_R
    ''' and CON_R by RNO and into totals per record DT and in slot 0.
    ''' </summary>
    Public Sub 照明コンセント計算()

        ' With DBF of 2 or more no handler is installed, so a run-time error propagates to the
        ' caller instead of being logged to Err_Sonota.txt.
        If DBF < 2 Then
            On Error GoTo L0
        End If

        Dim M As Integer
        Dim I As Integer
        Dim DD As Integer
        Dim M2 As Integer
        Dim TRF As Double
        Dim TRS As Double
        Dim DT As Integer
        Dim LS As Integer
        Dim LE As Integer
        Dim RNO As Integer
        Dim FST, FET As Integer
        Dim LM As Double
        Dim COFS(3) As Double
        Dim LRM(3, 3) As Double
        Dim LGR, CRF As String
        Dim CON1A, R, CON2A, CLoad, LGload, LPD, SKLD, HUKA As Double
        Dim WF As Integer
        Dim SKD(12) As Double
        Dim LG, C1, C2 As Double

        ' Resets every result array. The record index is the last dimension, with slot 0 for the
        ' sum over records, because ReDim Preserve can only grow the last dimension.
        ReDim LGM_D(12, 0), LGM_N(12, 0), LGY_D(0), LGY_N(0), TEIKI_L(0)
        ' Hourly results by hour, day, month and RNO. RNO comes from each record, so an RNO above
        ' RCNT raises an index error.
        ReDim LGT_R(24, 31, 12, RCNT)
        ReDim COM_D(12, 0), COM_N(12, 0), COY_D(0), COY_N(0)
        ReDim CON_R(24, 31, 12, RCNT)

        Form1.Visible = True
        Form1.Text = "照明コンセント計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " 照明コンセントエネルギー使用量計算中... "
        ' DoEvents lets the form repaint and lets a cancel request set Canceled before any reading
        ' starts.
        System.Windows.Forms.Application.DoEvents()
        If Canceled Then
            Quit_ESUM()
            Exit Sub
        End If

        ' Layout: FST, FET, the multiplier R applied to every hourly figure, then the records, all
        ' decoded as Shift-JIS text.
        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Shomei_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        ' FST and FET bound the months, as returned by Cal_Month, in which LGload is also
        ' subtracted from C1.
        FST = Val(SR1.ReadLine)
        FET = Val(SR1.ReadLine)
        R = Val(SR1.ReadLine)

        ' DT counts records and becomes their slot in the totals. CRF remembers the last calendar
        ' loaded so that consecutive records naming the same one skip the reload.
        DT = 0
        CRF = ""
        Do Until SR1.EndOfStream = True
            DT = DT + 1

            ' Progress refresh and cancel check once every 10 records.
            If DT Mod 10 = 0 Then
                Form1.Visible = True
                Form1.Text = "照明コンセント計算　[Cal_ESUM]"
                Form1.TextBox1.Text = CaseNam & " 照明コンセントエネルギー使用量計算中... " & DT
                System.Windows.Forms.Application.DoEvents()
                If Canceled Then
                    Quit_ESUM()
                    Exit Sub
                End If
            End If

            ' Adds one slot per record to every per-record total while keeping the earlier slots.
            ReDim Preserve LGM_D(12, DT), LGM_N(12, DT), LGY_D(DT), LGY_N(DT)
            ReDim Preserve COM_D(12, DT), COM_N(12, DT), COY_D(DT), COY_N(DT), TEIKI_L(DT)

            LS = Val(SR1.ReadLine())
            LE = Val(SR1.ReadLine())
            ' RNO picks the slot in LGT_R and CON_R. LM is the base quantity that all three daily
            ' amounts scale.
            RNO = Val(SR1.ReadLine())
            LM = Val(SR1.ReadLine())

            ' COFS(1), COFS(2) and COFS(3) multiply LPD, SKLD and HUKA respectively.
            COFS(1) = Val(SR1.ReadLine())
            COFS(2) = Val(SR1.ReadLine())
            COFS(3) = Val(SR1.ReadLine())

            ' LRM is read column by column: rows 1 to 3 are the day classes (WF 1 to 3), and
            ' columns 1 to 3 hold the factors for LPD, SKLD and HUKA.
            LRM(1, 1) = Val(SR1.ReadLine())
            LRM(2, 1) = Val(SR1.ReadLine())
            LRM(3, 1) = Val(SR1.ReadLine())
            LRM(1, 2) = Val(SR1.ReadLine())
            LRM(2, 2) = Val(SR1.ReadLine())
            LRM(3, 2) = Val(SR1.ReadLine())
            LRM(1, 3) = Val(SR1.ReadLine())
            LRM(2, 3) = Val(SR1.ReadLine())
            LRM(3, 3) = Val(SR1.ReadLine())
            ' A zero factor becomes 1 so that it leaves the product unchanged instead of zeroing
            ' it. TRF scales LPD, and TRS scales SKLD and HUKA.
            TRF = Val(SR1.ReadLine())
            If TRF = 0 Then TRF = 1
            TRS = Val(SR1.ReadLine())
            If TRS = 0 Then TRS = 1
            ' LGR names this record's calendar. The twelve SKD values that follow are indexed by
            ' the calendar position M2.
            LGR = SR1.ReadLine
            For M2 = 1 To 12
                SKD(M2) = Val(SR1.ReadLine())
            Next
            ' Per-record text kept in slots 1..DT. Slot 0 later receives the record count.
            TEIKI_L(DT) = SR1.ReadLine

            ' Three blocks of 33 lines, for LGT, then CON1, then CON2. Each block holds eleven
            ' span entries for each of day classes 1, 2 and 3.
            For M2 = 1 To 3
                For I = 0 To 10
                    LGT(I, M2) = SR1.ReadLine
                Next
            Next
            For M2 = 1 To 3
                For I = 0 To 10
                    CON1(I, M2) = SR1.ReadLine
                Next
            Next
            For M2 = 1 To 3
                For I = 0 To 10
                    CON2(I, M2) = SR1.ReadLine
                Next
            Next
            ' CON1A is a floor applied to every JT1 hour. CON2A multiplies LG in hours 11 to 15.
            ' CLoad and LGload are subtracted from each C1 hour.
            CON1A = Val(SR1.ReadLine())
            CON2A = Val(SR1.ReadLine())
            CLoad = Val(SR1.ReadLine())
            LGload = Val(SR1.ReadLine())

            ' Reloads only when the record names a different calendar. Each load overwrites WW and
            ' MD.
            If CRF <> LGR Then
                Call カレンダ読込み1(LGR)
                CRF = LGR
            End If

            For M2 = 1 To 12
                ' M2 walks the calendar rows and the SKD positions. The month from Cal_Month
                ' indexes every result array.
                M = Cal_Month(M2)
                ' Days run to the calendar's own count, so a month with count 0 contributes
                ' nothing.
                For DD = 1 To MD(0, M2)

                    ' Calendar value 2 selects class 1, value 7 selects class 2, and any other
                    ' value selects class 3; the class picks the LRM row and the profile column.
                    ' Example: LM 1000, COFS(1) 10, LRM(1,1) 0.8 and TRF 1 give LPD =
                    ' 1000*10*0.8*1/1000 = 8.
                    If WW(DD, M2) = 2 Then
                        WF = 1
                        LPD = LM * COFS(1) * LRM(1, 1) * TRF / 1000
                        SKLD = LM * COFS(2) * LRM(1, 2) * TRS / 1000
                        HUKA = LM * COFS(3) * LRM(1, 3) * TRS / 1000
                        ' Zeroes and refills JT, JT1 and JT2 for this class, so it must run before
                        ' the floor and the sums below.
                        T_Fukaritu(WF)
                    ElseIf WW(DD, M2) = 7 Then
                        WF = 2
                        LPD = LM * COFS(1) * LRM(2, 1) * TRF / 1000
                        SKLD = LM * COFS(2) * LRM(2, 2) * TRS / 1000
                        HUKA = LM * COFS(3) * LRM(2, 3) * TRS / 1000
                        T_Fukaritu(WF)
                    Else
                        WF = 3
                        LPD = LM * COFS(1) * LRM(3, 1) * TRF / 1000
                        SKLD = LM * COFS(2) * LRM(3, 2) * TRS / 1000
                        HUKA = LM * COFS(3) * LRM(3, 3) * TRS / 1000
                        T_Fukaritu(WF)
                    End If

                    ' The floor is applied before summing, so it also enlarges JTL1 and shrinks
                    ' the share of the other hours.
                    For I = 1 To 24
                        If JT1(I) < CON1A Then
                            JT1(I) = CON1A
                        End If
                    Next

                    ' The sums are taken per day after the floor, so each profile's hourly shares
                    ' add up to 1.
                    JTL = 0 : JTL1 = 0 : JTL2 = 0
                    For I = 1 To 24
                        JTL = JTL + JT(I)
                        JTL1 = JTL1 + JT1(I)
                        JTL2 = JTL2 + JT2(I)
                    Next

                    ' Spreads each daily amount by profile share. Example: LPD 8, SKD 1, JT(I) 50
                    ' and JTL 1000 give LG = 0.4, which is then multiplied by CON2A for hours 11
                    ' to 15 and by R.
                    For I = 1 To 24
                        ' A profile summing to 0 or less gives 0 in every hour instead of dividing
                        ' by zero.
                        If JTL > 0 Then
                            LG = LPD * SKD(M2) * JT(I) / JTL
                            If I > 10 And I <= 15 Then LG = LG * CON2A
                            LG = LG * R
                            ' Negative values are clipped to 0 after all scaling.
                            If LG < 0 Then LG = 0
                        Else
                            LG = 0
                        End If
                        ' Added rather than assigned, so records sharing an RNO accumulate into
                        ' the same hourly slot.
                        LGT_R(I, DD, M, RNO) = LGT_R(I, DD, M, RNO) + LG
                        ' Hours DTIME(1) to DTIME(2) inclusive go to the _D totals and all others
                        ' to _N. Each value lands in this record's slot and in slot 0, monthly and
                        ' yearly.
                        If I >= DTIME(1) And I <= DTIME(2) Then
                            LGM_D(M, DT) = LGM_D(M, DT) + LG
                            LGM_D(M, 0) = LGM_D(M, 0) + LG
                            LGY_D(DT) = LGY_D(DT) + LG
                            LGY_D(0) = LGY_D(0) + LG
                        Else
                            LGM_N(M, DT) = LGM_N(M, DT) + LG
                            LGM_N(M, 0) = LGM_N(M, 0) + LG
                            LGY_N(DT) = LGY_N(DT) + LG
                            LGY_N(0) = LGY_N(0) + LG
                        End If

                        ' Example: with a share of 0.5, CLoad 0.2 and LGload 0.1 in a month from
                        ' FST to FET, C1 becomes 0.2 and is then multiplied by R. A negative
                        ' result clips to 0.
                        If JTL1 > 0 Then
                            C1 = SKLD * SKD(M2) * JT1(I) / JTL1

                            C1 = C1 - CLoad
                            If M >= FST And M <= FET Then C1 = C1 - LGload

                            C1 = C1 * R
                            If C1 < 0 Then C1 = 0
                        Else
                            C1 = 0
                        End If


                        ' C2 has no subtraction and no clip.
                        If JTL2 > 0 Then
                            C2 = HUKA * SKD(M2) * JT2(I) / JTL2
                            C2 = C2 * R
                        Else
                            C2 = 0
                        End If

                        ' C1 and C2 are summed into one hourly figure, and only the sum is kept.
                        CON_R(I, DD, M, RNO) = CON_R(I, DD, M, RNO) + C1 + C2
                        If I >= DTIME(1) And I <= DTIME(2) Then
                            COM_D(M, DT) = COM_D(M, DT) + C1 + C2
                            COM_D(M, 0) = COM_D(M, 0) + C1 + C2
                            COY_D(DT) = COY_D(DT) + C1 + C2
                            COY_D(0) = COY_D(0) + C1 + C2
                        Else
                            COM_N(M, DT) = COM_N(M, DT) + C1 + C2
                            COM_N(M, 0) = COM_N(M, 0) + C1 + C2
                            COY_N(DT) = COY_N(DT) + C1 + C2
                            COY_N(0) = COY_N(0) + C1 + C2
                        End If
                    Next I
                Next
            Next
        Loop

        SR1.Close()
        ' Slot 0 holds the number of records read, beside the per-record text in slots 1..DT.
        TEIKI_L(0) = DT

        ' With TRNS 1 all four yearly sums are added to ETOTAL for later use by トランス損失計算.
        If TRNS = 1 Then
            ETOTAL = ETOTAL + LGY_D(0) + LGY_N(0) + COY_D(0) + COY_N(0)
        End If

        ' Output: the record count, then DT+1 yearly lines starting with slot 0 (the sum), then 12
        ' monthly lines of slot-0 sums.
        If DBF = 1 Or DBF = 3 Then
            SW1 = New System.IO.StreamWriter(ProjectPath & "SHOMEI_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(DT)
            For M2 = 0 To DT
                SW1.WriteLine(LGY_D(M2) & "," & LGY_N(M2) & "," & COY_D(M2) & "," & COY_N(M2))
            Next
            For M2 = 1 To 12
                SW1.WriteLine(LGM_D(M2, 0) & "," & LGM_N(M2, 0) & "," & COM_D(M2, 0) & "," & COM_N(M2, 0))
            Next
            SW1.Close()
        End If

        ' The normal path leaves here, before the handler label.
        On Error GoTo 0
        Exit Sub
' Closes the input, appends one line to Err_Sonota.txt and sets ERflg. No result file is
' written for this part.
L0:
        SR1.Close()
        SW2 = New System.IO.StreamWriter(HerePath & "Err_Sonota.txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW2.WriteLine(CaseNam & " 照明ｺﾝｾﾝﾄ,照明コンセント計算" & ",Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description & ",0,0")
        SW2.Close()
        ' ERflg is only ever set to 1 in this module, never cleared, so it records that some
        ' section failed.
        ERflg = 1
    End Sub

    ''' <summary>
    ''' Builds JT, JT1 and JT2 from column WF of LGT, CON1 and CON2. In each column, entry 2i is a
    ''' span's start hour, 2i+1 its value and 2i+2 its end, which is also the next span's start.
    ''' Hour J covers the interval J-1..J, and a fractional breakpoint splits an hour between two
    ''' spans.
    ''' </summary>
    Sub T_Fukaritu(ByVal WF As Integer)

        Dim S, E As Double
        Dim SF, EF As Integer
        Dim SX, EX As Double
        Dim I As Integer
        Dim J As Integer

        ' Starts from zero so that hours outside every span stay 0.
        For I = 1 To 24
            JT(I) = 0.0
            JT1(I) = 0.0
            JT2(I) = 0.0
        Next

        ' Example: a span from 8.5 to 17.5 with value 100 adds 50 to JT(9), sets JT(10) through
        ' JT(17) to 100, and sets JT(18) to 50 for the half hour past 17.
        For I = 0 To 4
            S = Val(LGT(I * 2, WF))
            ' Int splits the breakpoint into the whole hour SF and its fraction SX.
            If Int(S) <> S Then
                SF = Int(S)
                SX = S - Int(S)
            Else
                SF = S
                SX = 0
            End If
            E = Val(LGT(I * 2 + 2, WF))
            If Int(E) <> E Then
                EF = Int(E)
                EX = E - Int(E)
            Else
                EF = E
                EX = 0
            End If
            ' Only the first hour adds, combining with the tail a previous span assigned there;
            ' later hours are assigned outright. If the end is not above the start, no hour is
            ' filled.
            For J = SF + 1 To EF
                If J = SF + 1 Then
                    JT(J) = JT(J) + Val(LGT(I * 2 + 1, WF)) * (1 - SX)
                Else
                    JT(J) = Val(LGT(I * 2 + 1, WF))
                End If

            Next
            ' The end fraction lands in the next hour by assignment, and the next span adds its
            ' (1-SX) part on top. At hour 24 there is no next hour, so that fraction is dropped.
            If EX <> 0 And EF <> 24 Then
                JT(EF + 1) = Val(LGT(I * 2 + 1, WF)) * EX
            End If
        Next


        ' Same span logic, filling JT1 from CON1.
        For I = 0 To 4
            S = Val(CON1(I * 2, WF))
            If Int(S) <> S Then
                SF = Int(S)
                SX = S - Int(S)
            Else
                SF = S
                SX = 0
            End If
            E = Val(CON1(I * 2 + 2, WF))
            If Int(E) <> E Then
                EF = Int(E)
                EX = E - Int(E)
            Else
                EF = E
                EX = 0
            End If
            For J = SF + 1 To EF
                If J = SF + 1 Then
                    JT1(J) = JT1(J) + Val(CON1(I * 2 + 1, WF)) * (1 - SX)
                Else
                    JT1(J) = Val(CON1(I * 2 + 1, WF))
                End If

            Next
            If EX <> 0 And EF <> 24 Then
                JT1(EF + 1) = Val(CON1(I * 2 + 1, WF)) * EX
            End If
        Next


        ' Same span logic, filling JT2 from CON2.
        For I = 0 To 4
            S = Val(CON2(I * 2, WF))
            If Int(S) <> S Then
                SF = Int(S)
                SX = S - Int(S)
            Else
                SF = S
                SX = 0
            End If
            E = Val(CON2(I * 2 + 2, WF))
            If Int(E) <> E Then
                EF = Int(E)
                EX = E - Int(E)
            Else
                EF = E
                EX = 0
            End If
            For J = SF + 1 To EF
                If J = SF + 1 Then
                    JT2(J) = JT2(J) + Val(CON2(I * 2 + 1, WF)) * (1 - SX)
                Else
                    JT2(J) = Val(CON2(I * 2 + 1, WF))
                End If

            Next
            If EX <> 0 And EF <> 24 Then
                JT2(EF + 1) = Val(CON2(I * 2 + 1, WF)) * EX
            End If
        Next

    End Sub

    ''' <summary>
    ''' Reads the multiplier R, then records until end of file. Each record gives REG, monthly
    ''' factors and an operating window in HRT. Every hour gets weight 1 inside the window and 0.03
    ''' outside, and REG times weight times SKD is the hourly figure. Results go into KAN_R by RNO
    ''' and the split totals; KAN0 also receives per-record values without TRS, TRF and R for 調理計算.
    ''' </summary>
    Public Sub 換気計算()
        Dim JTS As Double

        If DBF < 2 Then
            On Error GoTo L0
        End If

        Dim M, DD, I, J, M2, DT, LS, LE, RNO As Integer
        Dim LTM, G1, REG As Double
        Dim LO(3) As Double
        Dim LGR, CRF As String
        Dim TRF, TRS As Double
        Dim HRT(3) As Double
        Dim R As Double
        Dim WF As Integer
        Dim SKD(12) As Double
        Dim P1, P2, ST, ET, SX, EX As Double
        Dim S, E As Integer

        ' KAN0 starts with only slot 0 and grows per record below. Slot 0 sums over records and
        ' slot DT holds this record's values.
        ReDim KAM_D(12, 0), KAM_N(12, 0), KAY_D(0), KAY_N(0), TEIKI_K(0)
        ReDim KAN_R(24, 31, 12, RCNT), KAN0(24, 31, 12, 0)

        Form1.Visible = True
        Form1.Text = "換気計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " 換気エネルギー使用量計算中... "
        System.Windows.Forms.Application.DoEvents()
        If Canceled Then
            Quit_ESUM()
            Exit Sub
        End If

        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Kanki_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        R = Val(SR1.ReadLine())

        DT = 0
        CRF = ""
        Do Until SR1.EndOfStream = True
            DT = DT + 1

            If DT Mod 10 = 0 Then
                Form1.Visible = True
                Form1.Text = "換気計算　[Cal_ESUM]"
                Form1.TextBox1.Text = CaseNam & " 換気エネルギー使用量計算中... " & DT
                System.Windows.Forms.Application.DoEvents()
                If Canceled Then
                    Quit_ESUM()
                    Exit Sub
                End If
            End If

            ReDim Preserve KAM_D(12, DT), KAM_N(12, DT), KAY_D(DT), KAY_N(DT), TEIKI_K(DT)
            ' Only the last dimension grows, as ReDim Preserve requires.
            ReDim Preserve KAN0(24, 31, 12, DT)

            LS = Val(SR1.ReadLine())
            LE = Val(SR1.ReadLine())
            RNO = Val(SR1.ReadLine())
            LTM = Val(SR1.ReadLine())
            G1 = Val(SR1.ReadLine())
            REG = Val(SR1.ReadLine())
            LO(1) = Val(SR1.ReadLine())
            LO(2) = Val(SR1.ReadLine())
            LO(3) = Val(SR1.ReadLine())
            ' Zero becomes 1 for both factors. Here TRS is read before TRF, the reverse of the
            ' 照明コンセント計算 record.
            TRS = Val(SR1.ReadLine())
            If TRS = 0 Then TRS = 1
            TRF = Val(SR1.ReadLine())
            If TRF = 0 Then TRF = 1
            LGR = SR1.ReadLine
            ' The calendar is loaded before SKD is read in this layout.
            If CRF <> LGR Then
                Call カレンダ読込み1(LGR)
                CRF = LGR
            End If

            For M2 = 1 To 12
                SKD(M2) = Val(SR1.ReadLine())
            Next
            TEIKI_K(DT) = SR1.ReadLine

            ' HRT(1) starts the window for both day classes. HRT(2) ends it on days valued 2 and
            ' HRT(3) on days valued 7.
            HRT(1) = Val(SR1.ReadLine())
            HRT(2) = Val(SR1.ReadLine())
            HRT(3) = Val(SR1.ReadLine())

            For M2 = 1 To 12
                M = Cal_Month(M2)
                For DD = 1 To MD(0, M2)

                    ' Example with HRT(1) 8.5 and HRT(2) 18: hours 1 to 8 get 0.03, hour 9 gets
                    ' 0.5*0.03 + 0.5 = 0.515, hours 10 to 18 get 1, and hours 19 to 24 get 0.03
                    ' (EX 0 leaves only 0.03 at hour 19).
                    If WW(DD, M2) = 2 Then
                        WF = 1
                        ST = HRT(1)
                        If Int(ST) <> ST Then
                            S = Int(ST)
                            SX = ST - Int(ST)
                        Else
                            S = ST
                            SX = 0
                        End If
                        ET = HRT(2)
                        If Int(ET) <> ET Then
                            E = Int(ET)
                            EX = ET - Int(ET)
                        Else
                            E = ET
                            EX = 0
                        End If

                        ' The three loops fill hours 1..S, S+1..E and E+1..24, so every entry is
                        ' rewritten for this day.
                        For J = 1 To S
                            JT(J) = 0.03
                            JTS = JTS + JT(J)
                        Next
                        For J = S + 1 To E
                            If J = S + 1 Then
                                ' The first in-window hour blends the outside weight for the part
                                ' before the start with full weight for the rest.
                                JT(J) = SX * 0.03 + 1 * (1 - SX)
                            Else
                                JT(J) = 1
                            End If
                            JTS = JTS + JT(J)
                        Next

                        For J = E + 1 To 24
                            If J = E + 1 Then
                                ' The hour after the end blends full weight for the part past the
                                ' end with the outside weight for the rest. With E at 24 this loop
                                ' does not run.
                                JT(J) = EX * 1 + 0.03 * (1 - EX)
                            Else
                                JT(J) = 0.03
                            End If

                            JTS = JTS + JT(J)
                        Next

                    ElseIf WW(DD, M2) = 7 Then
                        WF = 2
                        ST = HRT(1)
                        If Int(ST) <> ST Then
                            S = Int(ST)
                            SX = ST - Int(ST)
                        Else
                            S = ST
                            SX = 0
                        End If
                        ET = HRT(3)
                        If Int(ET) <> ET Then
                            E = Int(ET)
                            EX = ET - Int(ET)
                        Else
                            E = ET
                            EX = 0
                        End If

                        For J = 1 To S
                            JT(J) = 0.03
                            JTS = JTS + JT(J)
                        Next
                        For J = S + 1 To E
                            If J = S + 1 Then
                                JT(J) = SX * 0.03 + 1 * (1 - SX)
                            Else
                                JT(J) = 1
                            End If
                            JTS = JTS + JT(J)
                        Next

                        For J = E + 1 To 24
                            If J = E + 1 Then
                                JT(J) = EX * 1 + 0.03 * (1 - EX)
                            Else
                                JT(J) = 0.03
                            End If

                            JTS = JTS + JT(J)
                        Next
                    Else
                        ' Days with any other calendar value get the outside weight all day.
                        WF = 3
                        For J = 1 To 24
                            JT(J) = 0.03
                        Next

                    End If

                    ' Example: REG 2, weight 1, SKD 1, TRS 1, TRF 1 and R 1 give 2 per in-window
                    ' hour and 0.06 per outside hour.
                    For I = 1 To 24
                        P1 = REG * JT(I) * SKD(M2) * TRS * TRF
                        ' P2 omits TRS, TRF and R and feeds only KAN0, which 調理計算 subtracts hour
                        ' by hour.
                        P2 = REG * JT(I) * SKD(M2)
                        P1 = P1 * R
                        KAN_R(I, DD, M, RNO) = KAN_R(I, DD, M, RNO) + P1
                        KAN0(I, DD, M, 0) = KAN0(I, DD, M, 0) + P2
                        KAN0(I, DD, M, DT) = KAN0(I, DD, M, DT) + P2
                        If I >= DTIME(1) And I <= DTIME(2) Then
                            KAM_D(M, DT) = KAM_D(M, DT) + P1
                            KAM_D(M, 0) = KAM_D(M, 0) + P1
                            KAY_D(DT) = KAY_D(DT) + P1
                            KAY_D(0) = KAY_D(0) + P1
                        Else
                            KAM_N(M, DT) = KAM_N(M, DT) + P1
                            KAM_N(M, 0) = KAM_N(M, 0) + P1
                            KAY_N(DT) = KAY_N(DT) + P1
                            KAY_N(0) = KAY_N(0) + P1
                        End If
                    Next I
                Next
            Next
        Loop

        SR1.Close()
        ' Slot 0 receives the record count.
        TEIKI_K(0) = DT

        If TRNS = 1 Then
            ' Both yearly sums are added to ETOTAL when TRNS is 1.
            ETOTAL = ETOTAL + KAY_D(0) + KAY_N(0)
        End If

        ' Output: the record count, DT+1 yearly pairs starting with slot 0, then 12 monthly pairs.
        If DBF = 1 Or DBF = 3 Then
            SW1 = New System.IO.StreamWriter(ProjectPath & "KANKI_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(DT)
            For M2 = 0 To DT
                SW1.WriteLine(KAY_D(M2) & "," & KAY_N(M2))
            Next
            For M2 = 1 To 12
                SW1.WriteLine(KAM_D(M2, 0) & "," & KAM_N(M2, 0))
            Next
            SW1.Close()
        End If
        On Error GoTo 0
        Exit Sub
L0:
        SR1.Close()
        SW2 = New System.IO.StreamWriter(HerePath & "Err_Sonota.txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        ' Writes the case name, two section labels, the error number and description, and two zero
        ' fields, as one comma-separated line.
        SW2.WriteLine(CaseNam & " 換気,換気計算" & ",Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description & ",0,0")
        SW2.Close()
        ERflg = 1
    End Sub

    ''' <summary>
    ''' Reads a monthly header, a month range KDo..KSu, four rows of regression coefficients and R,
    ''' then records until end of file. For each record the code KKO selects how a daily or annual
    ''' amount is derived. The amount is spread over hours by the record's weights and placed in one
    ''' of six slots chosen by KAY. Results accumulate into KYU, KYU_R and the split totals per
    ''' slot.
    ''' </summary>
    Public Sub 給湯計算()
        Dim ITM As Integer

        If DBF < 2 Then
            On Error GoTo L73
        End If

        Dim M, DD, I, J, M2, KDo, KSu, DT, LS, LE, RNO As Integer
        Dim KKO As String
        Dim IUT As Double
        Dim COFS(3) As Double
        Dim PP1, PP2, PP3 As Double
        Dim LGR, CRF As String
        Dim SKD(12) As Double
        Dim LPP, G1, G3, FST As Double
        Dim KAY As Integer
        Dim GSU, GDS, KWT As Double
        Dim AUT(31, 12) As Double
        Dim GWT(31, 12) As Double
        Dim LGLD, SGLD, K1 As Double
        Dim WF As Integer
        Dim KNP As Double
        Dim MONO As Integer
        Dim KA(4), KB(4), KC(4), KD(4) As Double

        ' The first dimension of each result is the slot chosen by KAY; hour, day, month and
        ' record index follow.
        ReDim KYU(6, 24, 31, 12, 0)
        ReDim KYM_D(6, 12, 0), KYM_N(6, 12, 0), KYY_D(6, 0), KYY_N(6, 0), TEIKI_U(0)
        ReDim KYU_R(6, 24, 31, 12, RCNT)

        Dim R As Double
        Dim KRTC() As Double
        Dim KRT(3), KRTF(2), KRTS(2), KRTX(2, 12), KNPT(2, 12) As Double

        ReDim KYUH(24, 31, 12)

        Form1.Visible = True
        Form1.Text = "給湯計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " 給湯エネルギー使用量計算中... "
        System.Windows.Forms.Application.DoEvents()
        If Canceled Then
            Quit_ESUM()
            Exit Sub
        End If


        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Kyuto_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        ' For each month 1 to 12 one value KWT is copied to every day of GWT, and AUT gets each
        ' day's 24-hour mean of GDB. Example: GDB hours summing to 480 give AUT 20.
        For M = 1 To 12
            KWT = Val(SR1.ReadLine())
            For J = 1 To 31
                GDS = 0
                For I = 1 To 24
                    GDS = GDS + GDB(I, J, M)
                Next I
                AUT(J, M) = GDS / 24
                GWT(J, M) = KWT
            Next
        Next
        ' For records whose FST is 1, months from KDo to KSu are skipped.
        KDo = Val(SR1.ReadLine())
        KSu = Val(SR1.ReadLine())

        ' Rows 1 to 4 of KA, KB, KC and KD feed the ITM formulas.
        For I = 1 To 4
            KA(I) = Val(SR1.ReadLine())
            KB(I) = Val(SR1.ReadLine())
            KC(I) = Val(SR1.ReadLine())
            KD(I) = Val(SR1.ReadLine())
        Next
        R = Val(SR1.ReadLine())

        DT = 0
        CRF = ""
        Do Until SR1.EndOfStream = True
            DT = DT + 1

            If DT Mod 10 = 0 Then
                Form1.Visible = True
                Form1.Text = "給湯計算　[Cal_ESUM]"
                Form1.TextBox1.Text = CaseNam & " 給湯エネルギー使用量計算中... " & DT
                System.Windows.Forms.Application.DoEvents()
                If Canceled Then
                    Quit_ESUM()
                    Exit Sub
                End If
            End If

            ReDim Preserve KYU(6, 24, 31, 12, DT)
            ReDim Preserve KYM_D(6, 12, DT), KYM_N(6, 12, DT), KYY_D(6, DT), KYY_N(6, DT), TEIKI_U(DT)

            LS = Val(SR1.ReadLine())
            LE = Val(SR1.ReadLine())
            RNO = Val(SR1.ReadLine())
            KKO = SR1.ReadLine
            IUT = Val(SR1.ReadLine())

            COFS(1) = Val(SR1.ReadLine())
            COFS(2) = Val(SR1.ReadLine())
            COFS(3) = Val(SR1.ReadLine())

            PP1 = Val(SR1.ReadLine())
            PP2 = Val(SR1.ReadLine())
            PP3 = Val(SR1.ReadLine())
            TEIKI_U(DT) = SR1.ReadLine
            LGR = SR1.ReadLine
            For M2 = 1 To 12
                SKD(M2) = Val(SR1.ReadLine())
            Next
            LPP = Val(SR1.ReadLine())
            G1 = Val(SR1.ReadLine())
            G3 = Val(SR1.ReadLine())
            ' A zero G3 becomes 1.
            If G3 = 0 Then G3 = 1
            ' KAY 1 or less writes slot 1 times KW; 21 writes slot 2 times MJ over GAS(1); 31
            ' writes slot 3 times MJ over OIL(1); 62 and 63 write slots 5 and 6 times MJ over DHC.
            ' Any other value leaves every slot 0.
            KAY = Val(SR1.ReadLine())
            GSU = Val(SR1.ReadLine())

            ' JTL sums the record's weights, and each hour receives JT(I)/JTL of the daily figure.
            JTL = 0
            For I = 1 To 24
                JT(I) = Val(SR1.ReadLine())
                JTL = JTL + JT(I)
            Next

            FST = Val(SR1.ReadLine())

            If CRF <> LGR Then
                Call カレンダ読込み1(LGR)
                CRF = LGR
            End If

            ' MONO counts the days valued 2 or 7 over the year. It is recomputed per record
            ' because the calendar may have changed.
            MONO = 0
            For I = 1 To 12
                MONO = MONO + (MD(1, I) + MD(2, I))
            Next


            ' KKO is compared as text. Codes listed in no Case fall to Case Else, which repeats
            ' the first formula.
            Select Case KKO
                Case "0501", "0603", "0706", "1216"

                    For M2 = 1 To 12
                        M = Cal_Month(M2)
                        ' GoTo 100 jumps to the month loop's Next, skipping the whole month.
                        If FST = 1 AndAlso (M >= KDo And M <= KSu) Then GoTo 100
                        For DD = 1 To MD(0, M2)

                            If WW(DD, M2) = 2 Then
                                WF = 1
                            ElseIf WW(DD, M2) = 7 Then
                                WF = 2
                            Else
                                WF = 3
                            End If

                            ' Example: COFS 2, LPP 100 and SKD 1 give LGLD 200. G1 60, GWT 15 and
                            ' G3 1 then give SGLD = 45*200/1000 = 9, and GSU 0.9 gives K1 10
                            ' before R. A GWT above G1 makes SGLD negative, which is clipped to 0.
                            LGLD = COFS(WF) * LPP * SKD(M2)
                            SGLD = (G1 - GWT(DD, M)) * LGLD * G3 / 1000
                            If SGLD < 0 Then SGLD = 0
                            ' A GSU of 0 or less gives 0 instead of a division error.
                            If GSU > 0 Then
                                K1 = SGLD / GSU
                            Else
                                K1 = 0
                            End If
                            K1 = K1 * R
                            If JTL > 0 Then
                                For I = 1 To 24
                                    ' ReDim clears all six slots each hour, so only the KAY slot
                                    ' is non-zero.
                                    ReDim KRTC(6)
                                    If KAY <= 1 Then
                                        KRTC(1) = K1 * JT(I) / JTL * KW
                                    ElseIf KAY = 21 Then
                                        KRTC(2) = K1 * JT(I) / JTL * MJ / GAS(1)
                                    ElseIf KAY = 31 Then
                                        KRTC(3) = K1 * JT(I) / JTL * MJ / OIL(1)
                                    ElseIf KAY = 62 Then
                                        KRTC(5) = K1 * JT(I) / JTL * MJ / DHC
                                    ElseIf KAY = 63 Then
                                        KRTC(6) = K1 * JT(I) / JTL * MJ / DHC
                                    End If
                                    For J = 1 To 6
                                        ' Each figure goes to KYU slot 0 and slot DT, to KYU_R by
                                        ' RNO, and to the split monthly and yearly totals.
                                        KYU(J, I, DD, M, 0) = KYU(J, I, DD, M, 0) + KRTC(J)
                                        KYU(J, I, DD, M, DT) = KYU(J, I, DD, M, DT) + KRTC(J)
                                        KYU_R(J, I, DD, M, RNO) = KYU_R(J, I, DD, M, RNO) + KRTC(J)
                                        If I >= DTIME(1) And I <= DTIME(2) Then
                                            KYM_D(J, M, DT) = KYM_D(J, M, DT) + KRTC(J)
                                            KYM_D(J, M, 0) = KYM_D(J, M, 0) + KRTC(J)
                                            KYY_D(J, DT) = KYY_D(J, DT) + KRTC(J)
                                            KYY_D(J, 0) = KYY_D(J, 0) + KRTC(J)
                                        Else
                                            KYM_N(J, M, DT) = KYM_N(J, M, DT) + KRTC(J)
                                            KYM_N(J, M, 0) = KYM_N(J, M, 0) + KRTC(J)
                                            KYY_N(J, DT) = KYY_N(J, DT) + KRTC(J)
                                            KYY_N(J, 0) = KYY_N(J, 0) + KRTC(J)
                                        End If
                                    Next
                                Next
                            End If
                        Next
100:
                    Next
                Case "0202", "0203", "0302", "0303", "0402", "0403"
                    ' The annual amount PP1*IUT*G3*R is shared across months by SKD and by each
                    ' month's days valued 2 or 7 over MONO. Example: K1 1200, SKD 1, 20 such days
                    ' and MONO 240 give KNP 100, then 5 per day before the hour split.
                    K1 = PP1 * IUT * G3
                    K1 = K1 * R

                    For M2 = 1 To 12
                        M = Cal_Month(M2)
                        If FST = 1 AndAlso (M >= KDo And M <= KSu) Then GoTo 200
                        KNP = K1 * SKD(M2) * (MD(1, M2) + MD(2, M2)) / MONO
                        For DD = 1 To MD(0, M2)
                            ' Any non-zero calendar day receives the per-day share, though the
                            ' divisor counts only days valued 2 or 7.
                            If WW(DD, M2) <> 0 Then

                                For I = 1 To 24
                                    ReDim KRTC(6)
                                    If JTL > 0 Then
                                        If KAY <= 1 Then
                                            ' In this Case slot 1 divides by ELE_A, and the fuel
                                            ' slots divide by their factor without MJ.
                                            KRTC(1) = KNP / (MD(1, M2) + MD(2, M2)) * JT(I) / JTL / ELE_A
                                        ElseIf KAY = 21 Then
                                            KRTC(2) = KNP / (MD(1, M2) + MD(2, M2)) * JT(I) / JTL / GAS(1)
                                        ElseIf KAY = 31 Then
                                            KRTC(3) = KNP / (MD(1, M2) + MD(2, M2)) * JT(I) / JTL / OIL(1)
                                        ElseIf KAY = 62 Then
                                            KRTC(5) = KNP / (MD(1, M2) + MD(2, M2)) * JT(I) / JTL / DHC
                                        ElseIf KAY = 63 Then
                                            KRTC(6) = KNP / (MD(1, M2) + MD(2, M2)) * JT(I) / JTL / DHC
                                        End If
                                        For J = 1 To 6
                                            KYU(J, I, DD, M, 0) = KYU(J, I, DD, M, 0) + KRTC(J)
                                            KYU(J, I, DD, M, DT) = KYU(J, I, DD, M, DT) + KRTC(J)
                                            KYU_R(J, I, DD, M, RNO) = KYU_R(J, I, DD, M, RNO) + KRTC(J)
                                            If I >= DTIME(1) And I <= DTIME(2) Then
                                                KYM_D(J, M, DT) = KYM_D(J, M, DT) + KRTC(J)
                                                KYM_D(J, M, 0) = KYM_D(J, M, 0) + KRTC(J)
                                                KYY_D(J, DT) = KYY_D(J, DT) + KRTC(J)
                                                KYY_D(J, 0) = KYY_D(J, 0) + KRTC(J)
                                            Else
                                                KYM_N(J, M, DT) = KYM_N(J, M, DT) + KRTC(J)
                                                KYM_N(J, M, 0) = KYM_N(J, M, 0) + KRTC(J)
                                                KYY_N(J, DT) = KYY_N(J, DT) + KRTC(J)
                                                KYY_N(J, 0) = KYY_N(J, 0) + KRTC(J)
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
200:
                    Next


                Case "0106", "2304", "2404", "0204", "0304", "0404", "0602", "0705", "1215", _
                    "1301", "1402", "1502", "1602", "1702", "1802", "1902", "2002", "2102", _
                    "2202", "9902", "0601", "0701", "0702", "0703", "0704", "0707", "1701"
                    ' ITM picks the coefficient row and formula: 3 for the long list, 1, 2 or 4
                    ' for the others.
                    Select Case KKO
                        Case "0106", "2304", "2404", "0204", "0304", "0404", "0602", "0705", "1215", _
                            "1301", "1402", "1502", "1602", "1702", "1802", "1902", "2002", "2102", _
                            "2202", "9902"
                            ITM = 3
                        Case "0601", "0701"
                            ITM = 1
                        Case "0702", "0703", "0704"
                            ITM = 2
                        Case "0707", "1701"
                            ITM = 4
                    End Select

                    For M2 = 1 To 12
                        M = Cal_Month(M2)
                        If FST = 1 AndAlso (M >= KDo And M <= KSu) Then GoTo 300
                        For DD = 1 To MD(0, M2)

                            If WW(DD, M2) = 2 Then
                                WF = 1
                            ElseIf WW(DD, M2) = 7 Then
                                WF = 2
                            Else
                                WF = 3
                            End If

                            ' ITM 1 uses the class COFS and AUT. ITM 2 and 3 add PP2 and a KD term
                            ' on AUT, with ITM 3 dividing COFS by 3. ITM 4 is IUT times KA(4).
                            ' Example for ITM 2: KA 10, KB 2, COFS 5, KC 1, PP2 3, KD 0.5 and AUT
                            ' 20 give 10+10+3+10 = 33.
                            If ITM = 1 Then
                                LGLD = KA(ITM) + KB(ITM) * COFS(WF) + KC(ITM) * AUT(DD, M)
                            ElseIf ITM = 2 Then
                                LGLD = KA(ITM) + KB(ITM) * COFS(WF) + KC(ITM) * PP2 + KD(ITM) * AUT(DD, M)
                            ElseIf ITM = 3 Then
                                LGLD = KA(ITM) + KB(ITM) * COFS(WF) / 3 + KC(ITM) * PP2 + KD(ITM) * AUT(DD, M)
                            ElseIf ITM = 4 Then
                                LGLD = IUT * KA(ITM)
                            Else
                                LGLD = 0
                            End If
                            ' Negative LGLD is clipped to 0.
                            If LGLD < 0 Then LGLD = 0
                            ' SKD enters here, and SGLD has no division by 1000 and no clip,
                            ' unlike the first formula.
                            SGLD = (G1 - GWT(DD, M)) * LGLD * SKD(M2) * G3

                            If JTL > 0 Then
                                ' K1 does not depend on the hour, so every hour recomputes the
                                ' same value.
                                For I = 1 To 24
                                    ReDim KRTC(6)
                                    If GSU > 0 Then
                                        K1 = SGLD / GSU
                                    Else
                                        K1 = 0
                                    End If
                                    K1 = K1 * R
                                    If KAY <= 1 Then
                                        KRTC(1) = K1 * JT(I) / JTL * KW
                                    ElseIf KAY = 21 Then
                                        KRTC(2) = K1 * JT(I) / JTL * MJ / GAS(1)
                                    ElseIf KAY = 31 Then
                                        KRTC(3) = K1 * JT(I) / JTL * MJ / OIL(1)
                                    ElseIf KAY = 62 Then
                                        KRTC(5) = K1 * JT(I) / JTL * MJ / DHC
                                    ElseIf KAY = 63 Then
                                        KRTC(6) = K1 * JT(I) / JTL * MJ / DHC
                                    End If
                                    For J = 1 To 6
                                        KYU(J, I, DD, M, 0) = KYU(J, I, DD, M, 0) + KRTC(J)
                                        KYU(J, I, DD, M, DT) = KYU(J, I, DD, M, DT) + KRTC(J)
                                        KYU_R(J, I, DD, M, RNO) = KYU_R(J, I, DD, M, RNO) + KRTC(J)
                                        If I >= DTIME(1) And I <= DTIME(2) Then
                                            KYM_D(J, M, DT) = KYM_D(J, M, DT) + KRTC(J)
                                            KYM_D(J, M, 0) = KYM_D(J, M, 0) + KRTC(J)
                                            KYY_D(J, DT) = KYY_D(J, DT) + KRTC(J)
                                            KYY_D(J, 0) = KYY_D(J, 0) + KRTC(J)
                                        Else
                                            KYM_N(J, M, DT) = KYM_N(J, M, DT) + KRTC(J)
                                            KYM_N(J, M, 0) = KYM_N(J, M, 0) + KRTC(J)
                                            KYY_N(J, DT) = KYY_N(J, DT) + KRTC(J)
                                            KYY_N(J, 0) = KYY_N(J, 0) + KRTC(J)
                                        End If
                                    Next
                                Next
                            End If
                        Next
300:
                    Next
                Case Else
                    ' Same daily formula and slot handling as the first Case.
                    For M2 = 1 To 12
                        M = Cal_Month(M2)
                        If FST = 1 AndAlso (M >= KDo And M <= KSu) Then GoTo 400
                        For DD = 1 To MD(0, M2)

                            If WW(DD, M2) = 2 Then
                                WF = 1
                            ElseIf WW(DD, M2) = 7 Then
                                WF = 2
                            Else
                                WF = 3
                            End If

                            LGLD = COFS(WF) * LPP * SKD(M2)
                            SGLD = (G1 - GWT(DD, M)) * LGLD * G3 / 1000
                            If SGLD < 0 Then SGLD = 0
                            If GSU > 0 Then
                                K1 = SGLD / GSU
                            Else
                                K1 = 0
                            End If
                            K1 = K1 * R
                            If JTL > 0 Then
                                For I = 1 To 24
                                    ReDim KRTC(6)
                                    If KAY <= 1 Then
                                        KRTC(1) = K1 * JT(I) / JTL * KW
                                    ElseIf KAY = 21 Then
                                        KRTC(2) = K1 * JT(I) / JTL * MJ / GAS(1)
                                    ElseIf KAY = 31 Then
                                        KRTC(3) = K1 * JT(I) / JTL * MJ / OIL(1)
                                    ElseIf KAY = 62 Then
                                        KRTC(5) = K1 * JT(I) / JTL * MJ / DHC
                                    ElseIf KAY = 63 Then
                                        KRTC(6) = K1 * JT(I) / JTL * MJ / DHC
                                    End If
                                    For J = 1 To 6
                                        KYU(J, I, DD, M, 0) = KYU(J, I, DD, M, 0) + KRTC(J)
                                        KYU(J, I, DD, M, DT) = KYU(J, I, DD, M, DT) + KRTC(J)
                                        KYU_R(J, I, DD, M, RNO) = KYU_R(J, I, DD, M, RNO) + KRTC(J)
                                        If I >= DTIME(1) And I <= DTIME(2) Then
                                            KYM_D(J, M, DT) = KYM_D(J, M, DT) + KRTC(J)
                                            KYM_D(J, M, 0) = KYM_D(J, M, 0) + KRTC(J)
                                            KYY_D(J, DT) = KYY_D(J, DT) + KRTC(J)
                                            KYY_D(J, 0) = KYY_D(J, 0) + KRTC(J)
                                        Else
                                            KYM_N(J, M, DT) = KYM_N(J, M, DT) + KRTC(J)
                                            KYM_N(J, M, 0) = KYM_N(J, M, 0) + KRTC(J)
                                            KYY_N(J, DT) = KYY_N(J, DT) + KRTC(J)
                                            KYY_N(J, 0) = KYY_N(J, 0) + KRTC(J)
                                        End If
                                    Next
                                Next
                            End If
                        Next
400:
                    Next
            End Select
        Loop

        SR1.Close()
        ' Slot 0 receives the record count.
        TEIKI_U(0) = DT

        ' Only slot 1 is added to ETOTAL.
        If TRNS = 1 Then
            ETOTAL = ETOTAL + KYY_D(1, 0) + KYY_N(1, 0)
        End If

        ' Output: the record count, DT+1 yearly lines and 12 monthly lines, each with the split
        ' pairs for slots 1, 2, 3, 5 and 6 in that order.
        If DBF = 1 Or DBF = 3 Then
            SW1 = New System.IO.StreamWriter(ProjectPath & "KYUTO_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(DT)
            For I = 0 To DT
                SW1.WriteLine(KYY_D(1, I) & "," & KYY_N(1, I) & "," & KYY_D(2, I) & "," & KYY_N(2, I) _
                              & "," & KYY_D(3, I) & "," & KYY_N(3, I) & "," & KYY_D(5, I) & "," & KYY_N(5, I) _
                              & "," & KYY_D(6, I) & "," & KYY_N(6, I))
            Next
            For M2 = 1 To 12
                SW1.WriteLine(KYM_D(1, M2, 0) & "," & KYM_N(1, M2, 0) & "," & KYM_D(2, M2, 0) & "," & KYM_N(2, M2, 0) _
                              & "," & KYM_D(3, M2, 0) & "," & KYM_N(3, M2, 0) & "," & KYM_D(5, M2, 0) & "," & KYM_N(5, M2, 0) _
                              & "," & KYM_D(6, M2, 0) & "," & KYM_N(6, M2, 0))
            Next
            SW1.Close()
        End If

        On Error GoTo 0
        Exit Sub
L73:
        SR1.Close()
        SW2 = New System.IO.StreamWriter(HerePath & "Err_Sonota.txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW2.WriteLine(CaseNam & " 給湯,給湯計算" & ",Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description & ",0,0")
        SW2.Close()
        ERflg = 1
    End Sub

    ''' <summary>
    ''' Reads three coefficient tables of four rows, GASK(0) and R, then records until end of file.
    ''' KKO chooses one of three derivations, each giving two hourly figures (slot 1 and slot 2)
    ''' that accumulate into CHO_R by RNO and into the split totals. The Case Else path subtracts
    ''' hourly values that 換気計算 stored in KAN0, so 換気計算 must have run with at least FST records.
    ''' </summary>
    Public Sub 調理計算()
        Dim GLD, ELX As Double

        If DBF < 2 Then
            On Error GoTo L33
        End If

        Dim M, DD, I, L, M2, DT, LS, LE, RNO As Integer
        Dim KKO As String
        Dim PP1 As Double
        Dim COFS(3) As Double
        Dim PP2, QR1, QR2 As Double
        Dim LO(3) As Double
        Dim TRF As Double
        Dim KICT As Integer
        Dim LGR, CRF As String
        Dim SKD(12) As Double
        Dim FST, ITM As Integer
        Dim QR, GL, K1, GSX, HRT, ETM As Double
        Dim WF As Integer

        Dim GASR(4), GS(4), ELS(4), OPR(4) As Double
        Dim GASK(4), ELE(4), OP(4), ELER(4) As Double
        Dim ELQ(4), QRS(4), JKAN(4), QRLD(4) As Double
        Dim EQ(3), EW(3) As Double

        ReDim CHM_D(2, 12, 0), CHM_N(2, 12, 0), CHY_D(2, 0), CHY_N(2, 0), TEIKI_C(0)
        ReDim CHO_R(2, 24, 31, 12, RCNT)

        Form1.Visible = True
        Form1.Text = "調理計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " 調理エネルギー使用量計算中... "
        System.Windows.Forms.Application.DoEvents()
        If Canceled Then
            Quit_ESUM()
            Exit Sub
        End If

        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Chori_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        ' Only row 4 of GASR, GS, ELS and OPR is used, by code 1211.
        For I = 1 To 4
            GASR(I) = Val(SR1.ReadLine())
            GS(I) = Val(SR1.ReadLine())
            ELS(I) = Val(SR1.ReadLine())
            OPR(I) = Val(SR1.ReadLine())
        Next
        ' GASK(0) is read alone before rows 1 to 4, and Case Else uses it as ETM.
        GASK(0) = Val(SR1.ReadLine())
        For I = 1 To 4
            GASK(I) = Val(SR1.ReadLine())
            ELE(I) = Val(SR1.ReadLine())
            OP(I) = Val(SR1.ReadLine())
            ELER(I) = Val(SR1.ReadLine())
        Next
        For I = 1 To 4
            ELQ(I) = Val(SR1.ReadLine())
            QRS(I) = Val(SR1.ReadLine())
            JKAN(I) = Val(SR1.ReadLine())
            QRLD(I) = Val(SR1.ReadLine())
        Next
        Dim R As Double = Val(SR1.ReadLine())

        Dim KRT() As Double
        Dim NDY, CNT, DS, DE, DSTP As Integer

        DT = 0
        CRF = ""
        Do Until SR1.EndOfStream = True
            DT = DT + 1

            If DT Mod 10 = 0 Then
                Form1.Visible = True
                Form1.Text = "調理計算　[Cal_ESUM]"
                Form1.TextBox1.Text = CaseNam & " 調理エネルギー使用量計算中... " & DT
                System.Windows.Forms.Application.DoEvents()
                If Canceled Then
                    Quit_ESUM()
                    Exit Sub
                End If
            End If

            ReDim Preserve CHM_D(2, 12, DT), CHM_N(2, 12, DT), CHY_D(2, DT), CHY_N(2, DT), TEIKI_C(DT)

            LS = Val(SR1.ReadLine())
            LE = Val(SR1.ReadLine())
            RNO = Val(SR1.ReadLine())
            KKO = SR1.ReadLine
            PP1 = Val(SR1.ReadLine())
            COFS(1) = Val(SR1.ReadLine())
            COFS(2) = Val(SR1.ReadLine())
            COFS(3) = Val(SR1.ReadLine())
            ' HRT is a percentage. At 100 the whole amount goes to QR; otherwise HRT/100 of it
            ' goes to QR (times ETM) and the rest to GL.
            HRT = Val(SR1.ReadLine())
            PP2 = Val(SR1.ReadLine())
            QR1 = Val(SR1.ReadLine())
            QR2 = Val(SR1.ReadLine())
            LO(1) = Val(SR1.ReadLine())
            LO(2) = Val(SR1.ReadLine())
            LO(3) = Val(SR1.ReadLine())
            TRF = Val(SR1.ReadLine())
            If TRF = 0 Then TRF = 1
            ' In the first Case KICT 1 or less fills slot 1 and 21 fills slot 2; other values
            ' leave both at 0.
            KICT = Val(SR1.ReadLine())
            LGR = SR1.ReadLine

            For I = 1 To 12
                SKD(I) = Val(SR1.ReadLine())
            Next I

            JTL = 0
            For I = 1 To 24
                JT(I) = Val(SR1.ReadLine())
                JTL = JTL + JT(I)
            Next I
            ' FST here is a record index into KAN0, and 0 or less skips the subtraction.
            FST = Val(SR1.ReadLine())
            TEIKI_C(DT) = SR1.ReadLine

            If CRF <> LGR Then
                Call カレンダ読込み1(LGR)
                CRF = LGR
            End If

            Select Case KKO
                Case "0501", "0603", "0706", "1216"

                    ' Slot 1 multiplies by KW again, so it equals PP2*TRF*R*SKD*JT(I)/100. JT is
                    ' used as a percentage here, not normalised by JTL.
                    K1 = PP2 * TRF / KW

                    K1 = K1 * R

                    For M2 = 1 To 12
                        M = Cal_Month(M2)
                        For DD = 1 To MD(0, M2)
                            ' Every non-zero calendar day gets the same hourly values inside the
                            ' QR1..QR2 window.
                            If WW(DD, M2) <> 0 Then
                                For I = 1 To 24
                                    ReDim KRT(3)
                                    If I >= QR1 And I < QR2 Then
                                        If KICT <= 1 Then
                                            KRT(1) = K1 * SKD(M2) * JT(I) / 100 * KW
                                        ElseIf KICT = 21 Then
                                            KRT(2) = K1 * SKD(M2) * JT(I) / 100 * MJ / GAS(1)
                                        End If
                                        For L = 1 To 2
                                            CHO_R(L, I, DD, M, RNO) = CHO_R(L, I, DD, M, RNO) + KRT(L)
                                            If I >= DTIME(1) And I <= DTIME(2) Then
                                                CHM_D(L, M, DT) = CHM_D(L, M, DT) + KRT(L)
                                                CHM_D(L, M, 0) = CHM_D(L, M, 0) + KRT(L)
                                                CHY_D(L, DT) = CHY_D(L, DT) + KRT(L)
                                                CHY_D(L, 0) = CHY_D(L, 0) + KRT(L)
                                            Else
                                                CHM_N(L, M, DT) = CHM_N(L, M, DT) + KRT(L)
                                                CHM_N(L, M, 0) = CHM_N(L, M, 0) + KRT(L)
                                                CHY_N(L, DT) = CHY_N(L, DT) + KRT(L)
                                                CHY_N(L, 0) = CHY_N(L, 0) + KRT(L)
                                            End If
                                        Next
                                    End If
                                Next I
                            End If
                        Next
                    Next
                Case "1211"

                    ' The value of the first two characters minus 8 gives 4 for 1211, so row 4 is
                    ' used.
                    ITM = Val(Left(KKO, 2)) - 8
                    ETM = GASR(ITM)

                    EQ(1) = COFS(1) * GS(ITM)
                    EQ(2) = COFS(1) * ELS(ITM)
                    EQ(3) = COFS(1) * OPR(ITM)

                    ' Example: EQ(2) 10, HRT 60 and ETM 0.9 give QR = 10*0.6*0.9 = 5.4 and GL =
                    ' 10*0.4 = 4.
                    If HRT = 100 Then
                        QR = EQ(2) * ETM
                        GL = 0
                    Else
                        QR = EQ(2) * HRT / 100 * ETM
                        GL = EQ(2) * (1 - HRT / 100)
                    End If

                    ' EW(1) and EW(2) apply to counted days; EW(3) applies to every other day.
                    EW(1) = EQ(1) + QR
                    EW(2) = GL
                    EW(3) = EQ(3)

                    EW(1) = EW(1) * R
                    EW(2) = EW(2) * R
                    EW(3) = EW(3) * R

                    For M2 = 1 To 12
                        M = Cal_Month(M2)
                        ' NDY is the month's count of days valued 2, scaled by SKD and rounded
                        ' half up. Example: 20 days and SKD 0.83 give Int(16.6 + 0.5) = 17.
                        NDY = Int(MD(1, M2) * SKD(M2) + 0.5)
                        ' For months 1, 4 and 9 the days are walked from the last day backward, so
                        ' the counted days are the last ones valued 2 rather than the first.
                        If M = 1 Or M = 4 Or M = 9 Then
                            DS = MD(0, M2)
                            DE = 1
                            DSTP = -1
                        Else
                            DS = 1
                            DE = MD(0, M2)
                            DSTP = 1
                        End If
                        CNT = 0
                        For DD = DS To DE Step DSTP
                            If WW(DD, M2) = 2 Then
                                CNT = CNT + 1
                            End If
                            If JTL > 0 Then
                                For I = 1 To 24
                                    ReDim KRT(2)
                                    ' Only the first NDY days valued 2 in walk order get EW(1) and
                                    ' EW(2). Every other day gets EW(3) on slot 1 and 0 on slot 2.
                                    If WW(DD, M2) = 2 And CNT <= NDY Then
                                        KRT(1) = EW(1) / ELE_A * JT(I) / JTL
                                        KRT(2) = EW(2) / GAS(1) * JT(I) / JTL
                                    Else
                                        KRT(1) = EW(3) / ELE_A * JT(I) / JTL
                                        KRT(2) = 0
                                    End If
                                    For L = 1 To 2
                                        CHO_R(L, I, DD, M, RNO) = CHO_R(L, I, DD, M, RNO) + KRT(L)
                                        If I >= DTIME(1) And I <= DTIME(2) Then
                                            CHM_D(L, M, DT) = CHM_D(L, M, DT) + KRT(L)
                                            CHM_D(L, M, 0) = CHM_D(L, M, 0) + KRT(L)
                                            CHY_D(L, DT) = CHY_D(L, DT) + KRT(L)
                                            CHY_D(L, 0) = CHY_D(L, 0) + KRT(L)
                                        Else
                                            CHM_N(L, M, DT) = CHM_N(L, M, DT) + KRT(L)
                                            CHM_N(L, M, 0) = CHM_N(L, M, 0) + KRT(L)
                                            CHY_N(L, DT) = CHY_N(L, DT) + KRT(L)
                                            CHY_N(L, 0) = CHY_N(L, 0) + KRT(L)
                                        End If
                                    Next
                                Next I
                            End If
                        Next DD
                    Next M2
                Case Else
                    ' One GASK(0) value serves as ETM for every code in this branch.
                    ETM = GASK(0)
                    ' Case Else also gives 3, so only 0702, 0703 and 0704 choose ITM 2.
                    Select Case KKO
                        Case "0106", "2304", "2404", "0204", "0304", "0404", "0602", "0705", "1215", _
                            "1301", "1402", "1502", "1602", "1702", "1802", "1902", "2002", "2102", _
                            "2202", "9902"
                            ITM = 3
                        Case "0203", "0303", "0403"
                            ITM = 3
                        Case "0702", "0703", "0704"
                            ITM = 2
                        Case Else
                            ITM = 3
                    End Select

                    For M2 = 1 To 12
                        M = Cal_Month(M2)
                        For DD = 1 To MD(0, M2)

                            If WW(DD, M2) = 2 Then
                                WF = 1
                            ElseIf WW(DD, M2) = 7 Then
                                WF = 2
                            Else
                                WF = 3
                            End If

                            ' GLD = GASK + ELE*COFS(WF) (divided by 3 for ITM 3) + OP*LO(WF). It
                            ' is clipped at 0, then scaled by GAS(1) and SKD.
                            If ITM = 2 Then
                                GLD = GASK(ITM) + ELE(ITM) * COFS(WF) + OP(ITM) * LO(WF)
                            ElseIf ITM = 3 Then
                                GLD = GASK(ITM) + ELE(ITM) * COFS(WF) / 3 + OP(ITM) * LO(WF)
                            End If
                            If GLD < 0 Then GLD = 0
                            GLD = GLD * GAS(1) * SKD(M2)

                            If HRT = 100 Then
                                QR = GLD * ETM
                                GL = 0
                            Else
                                QR = GLD * HRT / 100 * ETM
                                GL = GLD * (1 - HRT / 100)
                            End If

                            ' Slot 1 takes QR over ELE_A plus ELX; slot 2 takes GL over GAS(1).
                            K1 = QR / ELE_A
                            GSX = GL / GAS(1)

                            ' ELX divides by 1000 for ITM 2 but not for ITM 3. A negative ELX
                            ' becomes 0; otherwise it is scaled by SKD.
                            If ITM = 2 Then
                                ELX = (ELQ(ITM) + JKAN(ITM) * LO(WF)) * PP1 / 1000
                            ElseIf ITM = 3 Then
                                ELX = JKAN(ITM) * LO(WF) * PP1
                            End If
                            If ELX < 0 Then
                                ELX = 0
                            Else
                                ELX = ELX * SKD(M2)
                            End If

                            QR = QR * R
                            GL = GL * R
                            K1 = K1 * R
                            GSX = GSX * R
                            ELX = ELX * R

                            ' Only days valued 2 or 7 receive anything in this branch.
                            If WF <> 3 Then
                                If JTL > 0 Then
                                    For I = 1 To 24
                                        ReDim KRT(2)
                                        KRT(1) = (K1 + ELX) * JT(I) / JTL
                                        ' Subtracts the hourly value 換気計算 stored for its record
                                        ' FST on the same hour, day and month, then clips at 0. An
                                        ' FST beyond KAN0's last slot raises an index error.
                                        If FST > 0 Then
                                            KRT(1) = KRT(1) - KAN0(I, DD, M, FST)
                                        End If
                                        If KRT(1) < 0 Then KRT(1) = 0
                                        KRT(2) = GSX * JT(I) / JTL
                                        For L = 1 To 2
                                            CHO_R(L, I, DD, M, RNO) = CHO_R(L, I, DD, M, RNO) + KRT(L)
                                            If I >= DTIME(1) And I <= DTIME(2) Then
                                                CHM_D(L, M, DT) = CHM_D(L, M, DT) + KRT(L)
                                                CHM_D(L, M, 0) = CHM_D(L, M, 0) + KRT(L)
                                                CHY_D(L, DT) = CHY_D(L, DT) + KRT(L)
                                                CHY_D(L, 0) = CHY_D(L, 0) + KRT(L)
                                            Else
                                                CHM_N(L, M, DT) = CHM_N(L, M, DT) + KRT(L)
                                                CHM_N(L, M, 0) = CHM_N(L, M, 0) + KRT(L)
                                                CHY_N(L, DT) = CHY_N(L, DT) + KRT(L)
                                                CHY_N(L, 0) = CHY_N(L, 0) + KRT(L)
                                            End If
                                        Next
                                    Next I
                                End If
                            End If

                        Next
                    Next
            End Select
        Loop

        SR1.Close()
        ' Slot 0 receives the record count.
        TEIKI_C(0) = DT

        If TRNS = 1 Then
            ETOTAL = ETOTAL + CHY_D(1, 0) + CHY_N(1, 0)
        End If

        ' Output: the record count, DT+1 yearly lines and 12 monthly lines, each with the split
        ' pairs for slot 1 then slot 2.
        If DBF = 1 Or DBF = 3 Then
            SW1 = New System.IO.StreamWriter(ProjectPath & "CHORI_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(DT)
            For I = 0 To DT
                SW1.WriteLine(CHY_D(1, I) & "," & CHY_N(1, I) & "," & CHY_D(2, I) & "," & CHY_N(2, I))
            Next
            For M2 = 1 To 12
                SW1.WriteLine(CHM_D(1, M2, 0) & "," & CHM_N(1, M2, 0) & "," & CHM_D(2, M2, 0) & "," & CHM_N(2, M2, 0))
            Next
            SW1.Close()
        End If

        On Error GoTo 0
        Exit Sub
L33:
        SR1.Close()
        SW2 = New System.IO.StreamWriter(HerePath & "Err_Sonota.txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        ' Same line format as the other sections, with this section's labels.
        SW2.WriteLine(CaseNam & " 調理,調理計算" & ",Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description & ",0,0")
        SW2.Close()
        ERflg = 1
    End Sub

    ''' <summary>
    ''' Reads REY0, then records until end of file. Each record gives REY, monthly factors, hourly
    ''' weights and up to four date ranges in three groups, each group with a value in REYS. The
    ''' days per month covered by each group change the monthly amount by 5% per unit of
    ''' day-weighted REYS above 23. The monthly amount is spread evenly over every calendar day and
    ''' by hourly weight.
    ''' </summary>
    Public Sub 冷凍冷蔵計算()

        If DBF < 2 Then
            On Error GoTo L0
        End If

        Dim M, IKE, J, M2, DT, LS, LE, RNO As Integer
        Dim REY As Double
        Dim IREY(12) As Double
        Dim REG, REY0 As Double
        Dim REIZ(4, 3) As String
        Dim REYS(3) As Double
        Dim SEN, EST, SY, KTM As Integer
        Dim SM, NREY, REYM As Double
        Dim SKD(12) As Double
        Dim KE(,) As Integer
        Dim DD, I As Integer

        ReDim REM_D(12, 0), REM_N(12, 0), REY_D(0), REY_N(0), TEIKI_R(0)
        ReDim REI_R(24, 31, 12, RCNT)

        Form1.Visible = True
        Form1.Text = "その他計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " 冷凍冷蔵エネルギー使用量計算中... "
        System.Windows.Forms.Application.DoEvents()
        If Canceled Then
            Quit_ESUM()
            Exit Sub
        End If
        ' The fixed calendar 1_0 is loaded once for all records.
        Call カレンダ読込み1("1_0")
        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Reizo_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        REY0 = Val(SR1.ReadLine)

        DT = 0
        Do Until SR1.EndOfStream = True
            DT = DT + 1

            If DT Mod 10 = 0 Then
                Form1.Visible = True
                Form1.Text = "その他計算　[Cal_ESUM]"
                Form1.TextBox1.Text = CaseNam & " 冷凍冷蔵エネルギー使用量計算中... " & DT
                System.Windows.Forms.Application.DoEvents()
                If Canceled Then
                    Quit_ESUM()
                    Exit Sub
                End If
            End If

            ReDim Preserve REM_D(12, DT), REM_N(12, DT), REY_D(DT), REY_N(DT), TEIKI_R(DT)


            LS = Val(SR1.ReadLine())
            LE = Val(SR1.ReadLine())
            RNO = Val(SR1.ReadLine())
            REY = Val(SR1.ReadLine())
            For M2 = 1 To 12
                SKD(M2) = Val(SR1.ReadLine())
            Next
            REG = Val(SR1.ReadLine())
            ' A zero REG becomes 1.
            If REG = 0 Then REG = 1

            For M2 = 1 To 12
                IREY(M2) = Val(SR1.ReadLine())
            Next
            JTL = 0
            For I = 1 To 24
                JT(I) = Val(SR1.ReadLine())
                JTL = JTL + JT(I)
            Next I

            ' Group 1 has one start/end date pair, group 2 has two and group 3 has one, each group
            ' followed by its REYS. REIZ(3,1), (4,1), (3,3) and (4,3) are never read, so they stay
            ' blank and the loop skips them.
            TEIKI_R(DT) = SR1.ReadLine
            REIZ(1, 1) = SR1.ReadLine
            REIZ(2, 1) = SR1.ReadLine
            REYS(1) = SR1.ReadLine
            REIZ(1, 2) = SR1.ReadLine
            REIZ(2, 2) = SR1.ReadLine
            REIZ(3, 2) = SR1.ReadLine
            REIZ(4, 2) = SR1.ReadLine
            REYS(2) = SR1.ReadLine
            REIZ(1, 3) = SR1.ReadLine
            REIZ(2, 3) = SR1.ReadLine
            REYS(3) = SR1.ReadLine

            ' KE(group, month) counts the days of each month covered by each group's ranges,
            ' cleared per record.
            ReDim KE(3, 12)

            For M2 = 1 To 3
                ' IKE 1 and 3 select a pair's start, and IKE+1 is its end. Pairs with a blank
                ' start are skipped.
                For IKE = 1 To 4 Step 2
                    If REIZ(IKE, M2) <> "" Then
                        ' A start month not after the end month means the range stays within one
                        ' calendar year in month terms.
                        If Month(CDate(REIZ(IKE, M2))) <= Month(CDate(REIZ(IKE + 1, M2))) Then
                            ' With Yflg 0 both dates fall in year NEN, and each day from start to
                            ' end inclusive is counted in its month. Example: 7/20 to 8/10 gives
                            ' 12 July days and 10 August days.
                            If Yflg = 0 Then
                                SEN = DateDiff("d", DateValue(NEN & "/" & REIZ(IKE, M2)), DateValue(NEN & "/" & REIZ(IKE + 1, M2)))
                                For J = 0 To SEN
                                    EST = Month(DateAdd("d", J, DateValue(NEN & "/" & REIZ(IKE, M2))))
                                    KE(M2, EST) = KE(M2, EST) + 1
                                Next
                            Else
                                ' Otherwise a date in months 1 to 3 is placed in year NEN+1 and
                                ' any other in NEN.
                                If Month(CDate(REIZ(IKE, M2))) <= 3 Then
                                    SY = NEN + 1
                                Else
                                    SY = NEN
                                End If

                                If Month(CDate(REIZ(IKE + 1, M2))) <= 3 Then
                                    KTM = NEN + 1
                                Else
                                    KTM = NEN
                                End If
                                ' If the start still precedes the end, one run is counted.
                                ' Otherwise the range is split at 3/31 of the start year and 4/1
                                ' of the end year. Example: 2/1 to 5/31 counts February and March
                                ' of NEN+1, then April and May of NEN.
                                If SY <= KTM Then
                                    SEN = DateDiff("d", DateValue(SY & "/" & REIZ(IKE, M2)), DateValue(KTM & "/" & REIZ(IKE + 1, M2)))
                                    For J = 0 To SEN
                                        EST = Month(DateAdd("d", J, DateValue(SY & "/" & REIZ(IKE, M2))))
                                        KE(M2, EST) = KE(M2, EST) + 1
                                    Next
                                Else
                                    SEN = DateDiff("d", DateValue(SY & "/" & REIZ(IKE, M2)), DateValue(SY & "/3/31"))
                                    For J = 0 To SEN
                                        EST = Month(DateAdd("d", J, DateValue(SY & "/" & REIZ(IKE, M2))))
                                        KE(M2, EST) = KE(M2, EST) + 1
                                    Next
                                    SEN = DateDiff("d", DateValue(KTM & "/4/1"), DateValue(KTM & "/" & REIZ(IKE + 1, M2)))
                                    For J = 0 To SEN
                                        EST = Month(DateAdd("d", J, DateValue(KTM & "/4/1")))
                                        KE(M2, EST) = KE(M2, EST) + 1
                                    Next
                                End If
                            End If
                        Else
                            ' A start month after the end month counts from the start to 12/31 of
                            ' NEN, then from 1/1 to the end in NEN (Yflg 0) or NEN+1. Example:
                            ' 12/20 to 1/10 adds 12 December days and 10 January days.
                            SEN = DateDiff("d", DateValue(NEN & "/" & REIZ(IKE, M2)), DateValue(NEN & "/12/31"))
                            For J = 0 To SEN
                                EST = Month(DateAdd("d", J, DateValue(NEN & "/" & REIZ(IKE, M2))))
                                KE(M2, EST) = KE(M2, EST) + 1
                            Next

                            If Yflg = 0 Then
                                SY = NEN
                            Else
                                SY = NEN + 1
                            End If

                            SEN = DateDiff("d", DateValue(SY & "/1/1"), DateValue(SY & "/" & REIZ(IKE + 1, M2)))
                            For J = 0 To SEN
                                EST = Month(DateAdd("d", J, DateValue(SY & "/1/1")))
                                KE(M2, EST) = KE(M2, EST) + 1
                            Next
                        End If
                    End If
                Next
            Next

            For M2 = 1 To 12
                M = Cal_Month(M2)
                ' SM is the sum over groups of (REYS - 23) times that group's days. Example: 31
                ' days of group 1 with REYS 25 and no others give SM 62, an average of 2 and a
                ' factor of 1 + 0.05*2 = 1.10.
                SM = REYS(1) * KE(1, M) + REYS(2) * KE(2, M) + REYS(3) * KE(3, M) - 23 * (KE(1, M) + KE(2, M) + KE(3, M))
                ' KE is indexed by the month from Cal_Month, while SKD and IREY are indexed by the
                ' position M2.
                NREY = REY * SKD(M2) * IREY(M2) * REG * (1 + 0.05 * SM / (KE(1, M) + KE(2, M) + KE(3, M)))
                If JTL > 0 Then
                    For DD = 1 To MD(0, M2)
                        For I = 1 To 24
                            ' Divided equally over every day of the month whatever its calendar
                            ' value, then split by hour weight, then multiplied by REY0.
                            REYM = NREY / MD(0, M2) * JT(I) / JTL

                            REYM = REYM * REY0
                            REI_R(I, DD, M, RNO) = REI_R(I, DD, M, RNO) + REYM
                            If I >= DTIME(1) And I <= DTIME(2) Then
                                REM_D(M, DT) = REM_D(M, DT) + REYM
                                REM_D(M, 0) = REM_D(M, 0) + REYM
                                REY_D(DT) = REY_D(DT) + REYM
                                REY_D(0) = REY_D(0) + REYM
                            Else
                                REM_N(M, DT) = REM_N(M, DT) + REYM
                                REM_N(M, 0) = REM_N(M, 0) + REYM
                                REY_N(DT) = REY_N(DT) + REYM
                                REY_N(0) = REY_N(0) + REYM
                            End If
                        Next
                    Next

                End If
            Next M2
        Loop

        SR1.Close()
        ' Slot 0 receives the record count.
        TEIKI_R(0) = DT

        If TRNS = 1 Then
            ETOTAL = ETOTAL + REY_D(0) + REY_N(0)
        End If

        ' Output: the record count, DT+1 yearly pairs starting with slot 0, then 12 monthly pairs.
        If DBF = 1 Or DBF = 3 Then
            SW1 = New System.IO.StreamWriter(ProjectPath & "REIZO_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(DT)
            For M2 = 0 To DT
                SW1.WriteLine(REY_D(M2) & "," & REY_N(M2))
            Next
            For M2 = 1 To 12
                SW1.WriteLine(REM_D(M2, 0) & "," & REM_N(M2, 0))
            Next

            SW1.Close()
        End If

        On Error GoTo 0
        Exit Sub
L0:
        SR1.Close()
        SW2 = New System.IO.StreamWriter(HerePath & "Err_Sonota.txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW2.WriteLine(CaseNam & " 冷凍冷蔵,冷凍冷蔵計算" & ",Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description & ",0,0")
        SW2.Close()
        ERflg = 1
    End Sub


    ''' <summary>
    ''' Reads exactly two blocks with the same layout. Block 1 shares the annual amount ELV1 over
    ''' months by the count of days valued 2 or 7, then over non-zero calendar days and hours. Block
    ''' 2 applies a fixed hourly base ELP1*HT_T*ELP2 as an hourly percentage on days valued 2 or 7.
    ''' ELV slot 0 takes both blocks, and slots 1 and 2 take one block each.
    ''' </summary>
    Public Sub 昇降機計算()

        If DBF < 2 Then
            On Error GoTo L0
        End If

        Dim M, DD, J, M2, I As Integer
        Dim ELV0, ELP0, LS, LE, ELP1, SR, RTM, LTM, HT_T, HT_R, ELP2, ELV1 As Double
        Dim LGR, CRF As String
        Dim SKD(12) As Double
        Dim MONO, SS, SE As Integer
        Dim SX, SY, P1, P2, P3 As Double

        ' Fixed sizes: the last index is 0 for the sum and 1 or 2 for a block; nothing grows here.
        ReDim ELV(24, 31, 12, 2), ELM_D(12, 2), ELM_N(12, 2), ELY_D(2), ELY_N(2)

        Form1.Visible = True
        Form1.Text = "その他計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " 昇降機エネルギー使用量計算中... "
        System.Windows.Forms.Application.DoEvents()
        If Canceled Then
            Quit_ESUM()
            Exit Sub
        End If

        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Shoko_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        ' CRF lets block 2 skip the reload when it names the same calendar as block 1.
        CRF = ""
        For I = 1 To 2
            ELV0 = Val(SR1.ReadLine())
            ELP0 = Val(SR1.ReadLine())
            LS = Val(SR1.ReadLine())
            LE = Val(SR1.ReadLine())
            ELP1 = Val(SR1.ReadLine())
            SR = Val(SR1.ReadLine())
            RTM = Val(SR1.ReadLine())
            LTM = Val(SR1.ReadLine())
            HT_T = Val(SR1.ReadLine())
            HT_R = Val(SR1.ReadLine())
            ELP2 = Val(SR1.ReadLine())
            ELV1 = Val(SR1.ReadLine())
            LGR = SR1.ReadLine
            For M2 = 1 To 12
                SKD(M2) = Val(SR1.ReadLine())
            Next
            For M2 = 1 To 24
                JT(M2) = Val(SR1.ReadLine())
            Next


            If CRF <> LGR Then
                Call カレンダ読込み1(LGR)
                CRF = LGR
            End If


            ' MONO counts the days valued 2 or 7 over the year in the block's calendar.
            MONO = 0
            For M2 = 1 To 12
                MONO = MONO + MD(1, M2) + MD(2, M2)
            Next

            ' SR and RTM bound a window. The first hour after SR is scaled by the part past SR,
            ' and JTL sums hours SS+1..SE plus the partial hour after RTM. Example: SR 8.5, RTM
            ' 17.5 and all weights 10 give JT(9) 5, JT(18) 5 and JTL = 5 + 80 + 5 = 90.
            If Int(SR) <> SR Then
                SS = Int(SR)
                SX = SR - Int(SR)
            Else
                SS = SR
                SX = 0
            End If
            If Int(RTM) <> RTM Then
                SE = Int(RTM)
                SY = RTM - Int(RTM)
            Else
                SE = RTM
                SY = 0
            End If
            JTL = 0
            For J = SS + 1 To SE
                If J = SS + 1 Then
                    JT(J) = JT(J) * (1 - SX)
                End If
                JTL = JTL + JT(J)
            Next
            If SY <> 0 And SE <> 24 Then
                JT(SE + 1) = JT(SE + 1) * SY
                JTL = JTL + JT(SE + 1)
            End If


            If I = 1 Then
                P1 = ELV1
                For M2 = 1 To 12
                    M = Cal_Month(M2)
                    ' Each non-zero day then gets P2 divided by the month's count of days valued 2
                    ' or 7, split by JT/JTL.
                    P2 = P1 * SKD(M2) * (MD(1, M2) + MD(2, M2)) / MONO
                    For DD = 1 To MD(0, M2)
                        If WW(DD, M2) <> 0 Then
                            If JTL > 0 Then
                                For J = 1 To 24
                                    P3 = P2 / (MD(1, M2) + MD(2, M2)) * JT(J) / JTL
                                    ELV(J, DD, M, 0) = ELV(J, DD, M, 0) + P3
                                    ELV(J, DD, M, 1) = ELV(J, DD, M, 1) + P3
                                    If J >= DTIME(1) And J <= DTIME(2) Then
                                        ELM_D(M, 0) = ELM_D(M, 0) + P3
                                        ELY_D(0) = ELY_D(0) + P3
                                        ELM_D(M, 1) = ELM_D(M, 1) + P3
                                        ELY_D(1) = ELY_D(1) + P3
                                    Else
                                        ELM_N(M, 0) = ELM_N(M, 0) + P3
                                        ELY_N(0) = ELY_N(0) + P3
                                        ELM_N(M, 1) = ELM_N(M, 1) + P3
                                        ELY_N(1) = ELY_N(1) + P3
                                    End If
                                Next
                            End If
                        End If
                    Next DD
                Next M2
            ElseIf I = 2 Then
                ' JTL only gates this block, and JT is applied as a percentage of P3. Example: P3
                ' 10, SKD 1 and JT 50 give 5 for that hour.
                P3 = ELP1 * HT_T * ELP2
                For M2 = 1 To 12
                    M = Cal_Month(M2)
                    For DD = 1 To MD(0, M2)
                        If WW(DD, M2) = 2 Or WW(DD, M2) = 7 Then
                            If JTL > 0 Then
                                For J = 1 To 24
                                    P1 = P3 * SKD(M2) * JT(J) / 100
                                    ELV(J, DD, M, 0) = ELV(J, DD, M, 0) + P1
                                    ELV(J, DD, M, 2) = ELV(J, DD, M, 2) + P1
                                    If J >= DTIME(1) And J <= DTIME(2) Then
                                        ELM_D(M, 0) = ELM_D(M, 0) + P1
                                        ELY_D(0) = ELY_D(0) + P1
                                        ELM_D(M, 2) = ELM_D(M, 2) + P1
                                        ELY_D(2) = ELY_D(2) + P1
                                    Else
                                        ELM_N(M, 0) = ELM_N(M, 0) + P1
                                        ELY_N(0) = ELY_N(0) + P1
                                        ELM_N(M, 2) = ELM_N(M, 2) + P1
                                        ELY_N(2) = ELY_N(2) + P1
                                    End If
                                Next J
                            End If
                        End If
                    Next DD
                Next M2
            End If

        Next
        SR1.Close()

        If TRNS = 1 Then
            ' Both blocks, held in slot 0, are added to ETOTAL when TRNS is 1.
            ETOTAL = ETOTAL + ELY_D(0) + ELY_N(0)
        End If

        If DBF = 1 Or DBF = 3 Then
            ' The count line is fixed at 2, and the yearly lines are slots 0, 1 and 2.
            I = 2
            SW1 = New System.IO.StreamWriter(ProjectPath & "SHOKO_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(I)
            For M2 = 0 To I
                SW1.WriteLine(ELY_D(M2) & "," & ELY_N(M2))
            Next
            For M2 = 1 To 12
                SW1.WriteLine(ELM_D(M2, 0) & "," & ELM_N(M2, 0))
            Next
            SW1.Close()
        End If

        On Error GoTo 0
        Exit Sub
L0:
        SR1.Close()
        SW2 = New System.IO.StreamWriter(HerePath & "Err_Sonota.txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW2.WriteLine(CaseNam & " 昇降機,昇降機計算" & ",Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description & ",0,0")
        SW2.Close()
        ERflg = 1
    End Sub


    ''' <summary>
    ''' Reads one block: an annual amount divided by ELE_A, a calendar name, monthly factors and
    ''' hourly weights. The amount is shared over months by days valued 2 or 7, over non-zero days,
    ''' and over hours by weight. Only slot 0 of each result is used, and the output has no
    ''' record-count line.
    ''' </summary>
    Public Sub 給排水計算()

        If DBF < 2 Then
            On Error GoTo L0
        End If

        Dim M, DD, J, M2 As Integer
        Dim SKD(12) As Double
        Dim LGR As String
        Dim MONO As Integer
        Dim PT, P1, P2 As Double

        ReDim HAI(24, 31, 12, 0), HAM_D(12, 0), HAM_N(12, 0), HAY_D(0), HAY_N(0)

        Form1.Visible = True
        Form1.Text = "その他計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " 給排水エネルギー使用量計算中... "
        System.Windows.Forms.Application.DoEvents()
        If Canceled Then
            Quit_ESUM()
            Exit Sub
        End If

        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Kyuhai_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        ' Example: a value of 2400 with ELE_A 1 gives PT 2400. SKD 1, 20 days valued 2 or 7 in a
        ' month and MONO 240 then give P1 200, or 10 per day before the hour split.
        PT = Val(SR1.ReadLine()) / ELE_A
        LGR = SR1.ReadLine
        ' The calendar is loaded before the monthly factors are read, and MONO comes from it.
        Call カレンダ読込み1(LGR)
        MONO = 0
        For M2 = 1 To 12
            MONO = MONO + MD(1, M2) + MD(2, M2)
        Next M2


        For M2 = 1 To 12
            SKD(M2) = Val(SR1.ReadLine())
        Next
        JTL = 0
        For J = 1 To 24
            JT(J) = Val(SR1.ReadLine())
            JTL = JTL + JT(J)
        Next

        For M2 = 1 To 12
            M = Cal_Month(M2)
            P1 = PT * SKD(M2) * (MD(1, M2) + MD(2, M2)) / MONO
            For DD = 1 To MD(0, M2)
                ' Any non-zero calendar day receives the per-day share.
                If WW(DD, M2) <> 0 Then
                    If JTL > 0 Then
                        For J = 1 To 24
                            P2 = P1 / (MD(1, M2) + MD(2, M2)) * JT(J) / JTL
                            HAI(J, DD, M, 0) = HAI(J, DD, M, 0) + P2
                            If J >= DTIME(1) And J <= DTIME(2) Then
                                HAM_D(M, 0) = HAM_D(M, 0) + P2
                                HAY_D(0) = HAY_D(0) + P2
                            Else
                                HAM_N(M, 0) = HAM_N(M, 0) + P2
                                HAY_N(0) = HAY_N(0) + P2
                            End If
                        Next
                    End If
                End If
            Next
        Next

        SR1.Close()

        If TRNS = 1 Then
            ETOTAL = ETOTAL + HAY_D(0) + HAY_N(0)
        End If

        ' Output: the yearly pair, then 12 monthly pairs.
        If DBF = 1 Or DBF = 3 Then
            SW1 = New System.IO.StreamWriter(ProjectPath & "KYUHAI_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(HAY_D(0) & "," & HAY_N(0))
            For M2 = 1 To 12
                SW1.WriteLine(HAM_D(M2, 0) & "," & HAM_N(M2, 0))
            Next
            SW1.Close()
        End If

        On Error GoTo 0
        Exit Sub
L0:
        SR1.Close()
        SW2 = New System.IO.StreamWriter(HerePath & "Err_Sonota.txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW2.WriteLine(CaseNam & " 給排水,給排水計算" & ",Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description & ",0,0")
        SW2.Close()
        ERflg = 1
    End Sub

    ''' <summary>
    ''' Reads two blocks, each giving a base JHP = HT_T*JHK*JTE and 24 hourly percentages, applied
    ''' to every day of the fixed 1_0 calendar. Besides the split hourly totals it keeps, per block,
    ''' an annual sum in JHY and a weighted sum in JHC. JHC uses ELE_M for DTIME hours and ELE_N for
    ''' the rest.
    ''' </summary>
    Public Sub 自動販売機計算()

        If DBF < 2 Then
            On Error GoTo L0
        End If

        Dim M, DD, J, M2, I As Integer
        Dim ELV0, ELP0, HT_T, JHK, JTM, JTS, JTE As Double
        Dim ST, ET As Integer
        Dim JHP, JHS As Double
        Dim JHY(2), JHC(2) As Double

        ReDim JHN(24, 31, 12, 0), JHM_D(12, 0), JHM_N(12, 0), JHY_D(0), JHY_N(0)
        Form1.Visible = True
        Form1.Text = "その他計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " 自動販売機エネルギー使用量計算中... "
        System.Windows.Forms.Application.DoEvents()
        If Canceled Then
            Quit_ESUM()
            Exit Sub
        End If
        Call カレンダ読込み1("1_0")
        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Jihan_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        For I = 1 To 2
            ELV0 = Val(SR1.ReadLine())
            ELP0 = Val(SR1.ReadLine())
            HT_T = Val(SR1.ReadLine())
            JHK = Val(SR1.ReadLine())
            JTM = Val(SR1.ReadLine())
            JTS = Val(SR1.ReadLine())
            JTE = Val(SR1.ReadLine())
            JTL = 0
            For M2 = 1 To 24
                JT(M2) = Val(SR1.ReadLine())
                JTL = JTL + JT(M2)
            Next M2
            JHP = HT_T * JHK * JTE

            ' JTM 12 limits the hours to 7 through 18; any other value uses all 24.
            If JTM = 12 Then
                ST = 6
                ET = 18
            Else
                ST = 0
                ET = 24
            End If

            For M2 = 1 To 12
                M = Cal_Month(M2)
                For DD = 1 To MD(0, M2)
                    ' Every day is used whatever its calendar value.
                    For J = ST + 1 To ET

                        ' Example: JHP 2 and JT 25 give 0.5 for that hour on each day.
                        JHS = JHP * JT(J) / 100

                        JHN(J, DD, M, 0) = JHN(J, DD, M, 0) + JHS
                        JHY(I) = JHY(I) + JHS
                        If J >= DTIME(1) And J <= DTIME(2) Then
                            JHM_D(M, 0) = JHM_D(M, 0) + JHS
                            JHY_D(0) = JHY_D(0) + JHS
                            ' ELE_M is indexed by the calendar position M2, while the totals use
                            ' M.
                            JHC(I) = JHC(I) + JHS * ELE_M(M2)
                        Else
                            JHM_N(M, 0) = JHM_N(M, 0) + JHS
                            JHY_N(0) = JHY_N(0) + JHS
                            JHC(I) = JHC(I) + JHS * ELE_N
                        End If
                    Next J
                Next
            Next
        Next
        SR1.Close()

        If TRNS = 1 Then
            ETOTAL = ETOTAL + JHY_D(0) + JHY_N(0)
        End If

        ' Output: one line per block with its annual and weighted sums, then the yearly pair and
        ' 12 monthly pairs.
        If DBF = 1 Or DBF = 3 Then
            SW1 = New System.IO.StreamWriter(ProjectPath & "JIHAN_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            For M2 = 1 To 2
                SW1.WriteLine(JHY(M2) & "," & JHC(M2))
            Next
            SW1.WriteLine(JHY_D(0) & "," & JHY_N(0))
            For M2 = 1 To 12
                SW1.WriteLine(JHM_D(M2, 0) & "," & JHM_N(M2, 0))
            Next
            SW1.Close()
        End If

        On Error GoTo 0
        Exit Sub
L0:
        SR1.Close()
        SW2 = New System.IO.StreamWriter(HerePath & "Err_Sonota.txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW2.WriteLine(CaseNam & " 自動販売機,自動販売機計算" & ",Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description & ",0,0")
        SW2.Close()
        ERflg = 1
    End Sub


    ''' <summary>
    ''' Derives one constant hourly value from TR, K, TRF and the ETOTAL built by the other
    ''' routines, and assigns it to every hour of every day of the 1_0 calendar. It must therefore
    ''' run after every routine that adds to ETOTAL.
    ''' </summary>
    Public Sub トランス損失計算()

        If DBF < 2 Then
            On Error GoTo L0
        End If

        Dim TR, K, TRF, Tr1, PA, Tr2, F1, TR0 As Double
        Dim M, DD, J, M2 As Integer

        ReDim TRS(24, 31, 12, 0), TRM_D(12, 0), TRM_N(12, 0), TRY_D(0), TRY_N(0)
        Form1.Visible = True
        Form1.Text = "その他計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " トランス損失エネルギー使用量計算中... "
        System.Windows.Forms.Application.DoEvents()
        If Canceled Then
            Quit_ESUM()
            Exit Sub
        End If
        Call カレンダ読込み1("1_0")

        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Trans_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        TR = Val(SR1.ReadLine())
        K = Val(SR1.ReadLine())
        TRF = Val(SR1.ReadLine())
        ' All three inputs are read and the file is closed before any calculation.
        SR1.Close()

        ' TR 0 skips both the calculation and the output file.
        If TR = 0 Then
            GoTo 9000
        End If

        ' These lines reduce to Tr2 = 0.0017 + 0.011 * PA^2. Example: TR 100 and ETOTAL 438000
        ' give PA = 438000/876000 = 0.5 and Tr2 = 0.0017 + 0.00275 = 0.00445. With K 1 and TRF 1,
        ' each hour then gets 0.445.
        Tr1 = 1.7 * TR * 8760 / 1000
        PA = ETOTAL / (TR * 8760)
        Tr2 = (Tr1 + PA ^ 2 * 11 / 1000 * TR * 8760) / (TR * 8760)
        F1 = K * Tr2

        ' An ETOTAL of 0 or less leaves every result at 0, but the file is still written.
        If ETOTAL > 0 Then
            TR0 = TR * F1 * TRF
            For M2 = 1 To 12
                M = Cal_Month(M2)
                For DD = 1 To MD(0, M2)
                    For J = 1 To 24
                        ' Assigned rather than added, and the same value in every hour.
                        TRS(J, DD, M, 0) = TR0
                        If J >= DTIME(1) And J <= DTIME(2) Then
                            TRM_D(M, 0) = TRM_D(M, 0) + TR0
                            TRY_D(0) = TRY_D(0) + TR0
                        Else
                            TRM_N(M, 0) = TRM_N(M, 0) + TR0
                            TRY_N(0) = TRY_N(0) + TR0
                        End If
                    Next
                Next
            Next
        End If

        If DBF = 1 Or DBF = 3 Then
            SW1 = New System.IO.StreamWriter(ProjectPath & "TRANS_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(TRY_D(0) & "," & TRY_N(0))
            For M2 = 1 To 12
                SW1.WriteLine(TRM_D(M2, 0) & "," & TRM_N(M2, 0))
            Next
            ' The last line records the ETOTAL that was used.
            SW1.WriteLine(ETOTAL)
            SW1.Close()
        End If
9000:
        On Error GoTo 0
        Exit Sub
L0:
        SR1.Close()
        SW2 = New System.IO.StreamWriter(HerePath & "Err_Sonota.txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW2.WriteLine(CaseNam & " トランス損失,トランス損失計算" & ",Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description & ",0,0")
        SW2.Close()
        ERflg = 1
    End Sub

    ''' <summary>
    ''' Loads ZC&lt;CLno&gt;-&lt;NEN&gt;.dat into WW and MD, clearing both first. Each line holds a
    ''' day count followed by one comma-separated value per day, and days are tallied into MD by
    ''' value as 2, 7 or other. If the file is absent both arrays stay zero, so the callers' day
    ''' loops run zero times.
    ''' </summary>
    Public Sub カレンダ読込み1(ByVal CLno As String)

        Dim M2, DD, By As Integer
        Dim CLF As String

        ReDim WW(31, 12), MD(3, 12)

        If Yflg = 0 Then
            CLF = ProjectPath & "ZC" & CLno & "-" & NEN & ".dat"
            If Dir(CLF) <> "" Then
                SR3 = New System.IO.StreamReader(CLF, System.Text.Encoding.GetEncoding("Shift-JIS"))
                For M2 = 0 To 12
                    ' A line with fewer fields than its day count plus one raises an index error.
                    Dim cols As String() = SR3.ReadLine.Split(","c)
                    MD(0, M2) = Val(cols(0))
                    For DD = 1 To MD(0, M2)
                        WW(DD, M2) = Val(cols(DD))
                        If WW(DD, M2) = 2 Then
                            MD(1, M2) = MD(1, M2) + 1
                            MD(1, 0) = MD(1, 0) + 1
                        ElseIf WW(DD, M2) = 7 Then
                            MD(2, M2) = MD(2, M2) + 1
                            MD(2, 0) = MD(2, 0) + 1
                        Else
                            MD(3, M2) = MD(3, M2) + 1
                            MD(3, 0) = MD(3, 0) + 1
                        End If
                    Next
                Next M2
                SR3.Close()
            End If
        Else
            CLF = ProjectPath & "ZC" & CLno & "-" & NEN & ".dat"
            If Dir(CLF) <> "" Then
                SR3 = New System.IO.StreamReader(CLF, System.Text.Encoding.GetEncoding("Shift-JIS"))
                ' Otherwise 16 lines are read: the first four are skipped, and the next twelve
                ' become rows 1 to 12 (By = M2 - 3, so M2 4 is row 1). MD(0, 0) stays 0 in this
                ' branch.
                For M2 = 0 To 15
                    If M2 < 4 Then
                        SR3.ReadLine()
                    Else
                        By = M2 - 3
                        Dim cols As String() = SR3.ReadLine.Split(","c)
                        MD(0, By) = Val(cols(0))
                        For DD = 1 To MD(0, By)
                            WW(DD, By) = Val(cols(DD))
                            If WW(DD, By) = 2 Then
                                MD(1, By) = MD(1, By) + 1
                                MD(1, 0) = MD(1, 0) + 1
                            ElseIf WW(DD, By) = 7 Then
                                MD(2, By) = MD(2, By) + 1
                                MD(2, 0) = MD(2, 0) + 1
                            Else
                                MD(3, By) = MD(3, By) + 1
                                MD(3, 0) = MD(3, 0) + 1
                            End If
                        Next
                    End If
                Next M2
                SR3.Close()
            End If
        End If

    End Sub

End Module
