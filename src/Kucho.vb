''' <summary>
''' Reads machine and zone settings for one case and groups machines that share a name and the same
''' PDAT(55) to PDAT(57) flags. For each group it builds an hourly net load from the zone loads in
''' TDAT over the zones its name lists. A second pass walks each group's operating hours and, per
''' machine, shares out the group load by capacity, adds fan heat, outdoor-air and humidification
''' load, clips the result to capacity and stores it in ADAT, with running totals in machine slot 0.
''' Settings given as -999 are then sized from the peaks, followed by pump flow, monthly and yearly
''' sums and the AET, AEM and AEY day and night totals. The order matters: groups, peaks and
''' outdoor-air amounts must exist before the hourly pass, and the sized PDAT(60), PDAT(6) and
''' PDAT(7) must exist before pump flow. Fmax, Fmin and Fdiv are small helpers for clamping and for
''' division that returns 0 on a zero divisor.
''' </summary>
Module Kucho
    Sub 空調運転計算()
        Dim NPROG As Integer, NKOY As Integer
        Dim OAQ_S As Double, OAQ_M As Double
        Dim NCS As Integer

        ' With DBF below 2, any runtime error jumps to Err1, which logs it and sets ERflg. With
        ' DBF of 2 or more no handler is installed, so exceptions propagate out of the routine.
        ' DBF of 1 or 3 also switches on the extra KF_CHECK, KF_, KS_, KF0_, KUCHO_ and
        ' Cal_Kucho1_ output files written further down.
        If DBF < 2 Then
            On Error GoTo Err1
        End If

        Dim i, j, k, NA, ICH, NCOL, NYCNT As Integer
        Dim IS1() As Integer
        Dim KIKINAM(), KIKINAM0() As String
        Dim PDAT(,), QC(,) As Double
        Dim IPRW() As Integer
        Dim QCX(12, 10) As Double
        Dim FCHR() As Double
        Dim XM2C As Integer
        Dim NO_N, NO_R, NO_G, NO_X, NCX, FACC, FACX, FECC As Double
        Dim FANQ(), FANW() As Double
        Dim STRX As String
        Dim KIKAN0(,,) As String
        Dim RDB3(,,), RAH3(,,) As Double
        Dim HRE(,), WRE(,) As Double
        Dim GB3(), GX3() As Double
        Dim NNCX, NKK, NNNCH, NSNO As Integer
        Dim FXA(2) As Double
        Dim AREA_T As Double
        Dim NTIME(,) As Integer
        Dim NSYSNO() As String
        Dim PDAT_G(,) As Double
        Dim NDCNTX As Integer
        Dim DATAX() As String
        Dim NN, HOUR_ON, NDT As Integer
        Dim hora_on(1) As Integer
        Dim NAME_on(1) As String
        Dim FEY(1) As Double
        Dim FEYH(1) As Double

        ' The form is shown again and DoEvents is pumped at every stage, so Canceled can change
        ' while the calculation runs. Each cancel check calls Quit_ESUM and leaves without setting
        ' ERflg here.
        Form1.Visible = True
        Form1.Text = "空調計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " 空調計算条件データ読み込み中... "

        Application.DoEvents()
        If Canceled = True Then
            Quit_ESUM()
            Exit Sub
        End If

        ' Cal_Kucho_<CaseNo>.dat is read one line at a time in Shift-JIS. It holds two counts,
        ' then a fixed block per machine (IS1, two names, IPRW, 60 PDAT values, 12 QC values, BN,
        ' ZN, FN, RN, TEIKI_A, FCHR), then nine scalars and a 10 by 12 QCX table. Every read
        ' advances one line, so adding or dropping a field shifts everything after it.
        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Kucho_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))

        ' The header counts use Val, so a blank line reads 0. The reads below without Val
        ' throw on blank or non-numeric lines.
        KCNT = Val(SR1.ReadLine)
        NYCNT = Val(SR1.ReadLine)

        ' The ADAT, AET, AEM and AEY arrays use machine index 0 as a whole-building total slot.
        ' That is why the hourly code writes both (..., NKK) and (..., 0). AET_R is sized by RCNT,
        ' which is held outside this routine, and is later indexed by RN(NKK), so every RN value
        ' must lie between 0 and RCNT.
        ReDim ADAT(15, 24, 31, 12, KCNT)
        ReDim AET(2, 24, 31, 12, KCNT)
        ReDim AEM_D(2, 12, KCNT), AEM_N(2, 12, KCNT)
        ReDim AEY_D(2, KCNT), AEY_N(2, KCNT)
        ReDim AET_R(2, 24, 31, 12, RCNT)

        ReDim TEIKI_A(KCNT)

        ReDim IS1(KCNT), KIKINAM(KCNT), PDAT(60, KCNT), KIKINAM0(KCNT), NCHRMC(KCNT)
        ReDim QC(12, KCNT), IPRW(KCNT)
        ReDim FANQ(KCNT), FANW(KCNT)
        ReDim BN(KCNT), ZN(KCNT), FN(KCNT), RN(KCNT), FCHR(KCNT)
        ' Zone arrays are bounded by NYCNT. Every zone number in the zone file and in the machine
        ' names must therefore lie between 0 and NYCNT.
        ReDim KIKAN0(4, 3, NYCNT), RDB3(2, 3, NYCNT), RAH3(2, 3, NYCNT)
        ReDim HRE(2, NYCNT), WRE(3, NYCNT), GB3(NYCNT), GX3(NYCNT)
        ReDim Kdaisu(KCNT)

        Dim kti, Y, Y2, I_1, MO, DY As Integer
        Dim TBS(,,,,) As Integer
        Dim PKV(,,) As Double
        Dim PKM(,,), PKD(,,), PKW(,,), PKH(,,) As Integer
        Dim MSUM(,,,,) As Double
        Dim YSUM(,,) As Double
        Dim ADAT1(,,,,), ADAT2(,,,,) As Double
        Dim DSUM(,,,) As Double
        Dim PKG(,,), PKS(,,) As Double
        Dim PKG_M(,,), PKG_D(,,), PKG_W(,,), PKG_H(,,) As Integer
        Dim PKS_M(,,), PKS_D(,,), PKS_W(,,), PKS_H(,,) As Integer
        Dim NDN As Integer
        Dim ITTX() As Integer
        Dim NT1, NNDAY As Integer
        Dim QR1, QR2 As Double
        Dim NUNIT, NOPM, NOPL As Integer
        Dim QCAP_T, FANV, QROOM, QFAN, QOA0, QOA, QOAX, QHUM, OARATE, QTOTAL, FANPOW, HEXPOW, XRATE, FANVOL, OAVOL, PUMPQ, FANVMAX As Double
        Dim NDAI1, NDAI2 As Integer
        Dim KNOLIST As String

        ' Machines are numbered 1 to KCNT in file order. Column 0 of PDAT is never read from the
        ' file; it is set later to the machine's group number.
        For i = 1 To KCNT
            IS1(i) = Val(SR1.ReadLine)
            KIKINAM(i) = SR1.ReadLine()
            KIKINAM0(i) = SR1.ReadLine()
            IPRW(i) = Val(SR1.ReadLine)
            For j = 1 To 60
                PDAT(j, i) = SR1.ReadLine()
            Next

            ' For any case other than 0, a -999 in PDAT(4), PDAT(5) or PDAT(60) is replaced from
            ' Kdat_0. Kdat_0 is filled at the end of this routine when CaseNo is 0, from the
            ' values that case sized.
            If CaseNo <> 0 Then
                If PDAT(4, i) = -999 Then PDAT(4, i) = Kdat_0(1, i)
                If PDAT(5, i) = -999 Then PDAT(5, i) = Kdat_0(2, i)
                If PDAT(60, i) = -999 Then PDAT(60, i) = Kdat_0(3, i)
            End If

            For j = 1 To 12
                QC(j, i) = SR1.ReadLine()
            Next
            ' FANQ and FANW hold PDAT(10) and PDAT(11) multiplied by PDAT(60), or -999 while
            ' either factor is unknown. The -999 entries are derived after the peak pass. Once
            ' PDAT(60) is settled, PDAT(10) and PDAT(11) are filled back by dividing these totals
            ' by it.
            If PDAT(10, i) = -999 Or PDAT(60, i) = -999 Then FANQ(i) = -999 Else FANQ(i) = PDAT(10, i) * PDAT(60, i)
            If PDAT(11, i) = -999 Or PDAT(60, i) = -999 Then FANW(i) = -999 Else FANW(i) = PDAT(11, i) * PDAT(60, i)
            BN(i) = SR1.ReadLine
            ZN(i) = SR1.ReadLine
            FN(i) = SR1.ReadLine
            RN(i) = SR1.ReadLine
            TEIKI_A(i) = SR1.ReadLine
            FCHR(i) = SR1.ReadLine
        Next

        ' XM2C picks how the group's net hourly load is formed from its positive and negative
        ' parts. NO_G divides into FANVMAX, NO_N and NO_R give the default PDAT(6) and PDAT(7),
        ' FACX scales zone area into OAQ_M, and FECC divides fan power into fan heat.
        XM2C = Val(SR1.ReadLine)

        NO_N = Val(SR1.ReadLine)
        NO_R = Val(SR1.ReadLine)
        NO_G = Val(SR1.ReadLine)
        NO_X = Val(SR1.ReadLine)
        NCX = Val(SR1.ReadLine)
        FACC = Val(SR1.ReadLine)
        FACX = Val(SR1.ReadLine)
        FECC = Val(SR1.ReadLine)

        ' QCX is read as 10 columns of 12 monthly values. A machine whose IPRW is not -1 uses
        ' column IPRW and is skipped in the hourly pass for any month where that entry is 0.
        For i = 1 To 10
            For j = 1 To 12
                QCX(j, i) = Val(SR1.ReadLine)
            Next
        Next

        SR1.Close()

        ' Cal_Zone_<CaseNo>.dat has one comma line per zone and is read to end of stream. Field 0
        ' is the zone number used as the index, so zones may come in any order and a repeated
        ' number overwrites the earlier row. A line needs 32 fields, 8 fixed ones and then 8 for
        ' each of three periods, or the field indexing throws.
        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Zone_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))

        Dim NSTR() As String
        Do While SR1.EndOfStream = False
            '読込み
            NSTR = SR1.ReadLine.Split(","c)
            NKOY = Val(NSTR(0))
            HRE(1, NKOY) = Val(NSTR(1))
            HRE(2, NKOY) = Val(NSTR(2))
            WRE(1, NKOY) = Val(NSTR(3))
            WRE(2, NKOY) = Val(NSTR(4))
            WRE(3, NKOY) = Val(NSTR(5))
            GB3(NKOY) = Val(NSTR(6))
            GX3(NKOY) = Val(NSTR(7))

            ' k is a running field cursor: period 1 reads fields 8 to 15, period 2 fields 16 to 23
            ' and period 3 fields 24 to 31. Each period supplies four KIKAN0 date texts, two RDB3
            ' values and two values paired with them.
            k = 7

            For i = 1 To 3
                For j = 1 To 4
                    k += 1
                    KIKAN0(j, i, NKOY) = NSTR(k)
                Next
                For j = 1 To 2
                    k += 1
                    RDB3(j, i, NKOY) = Val(NSTR(k))
                Next
                For j = 1 To 2
                    k += 1
                    ' The paired value is divided by 100 and passed with the matching RDB3 value
                    ' to GetPsychrometricValue with the "XDR" code. RAH3 therefore stores the
                    ' converted result, not the file value; a field of 50 goes in as 0.5.
                    RAH3(j, i, NKOY) = AirCond.GetPsychrometricValue("XDR", RDB3(j, i, NKOY), Val(NSTR(k)) / 100)
                Next
            Next
        Loop

        SR1.Close()

        ' Groups start empty: NNNCH is 0 and every group array gets a last bound of 0, then grows
        ' by one per new group through ReDim Preserve. ReDim Preserve can only change the last
        ' dimension, which is why the group index is always the last subscript.
        ReDim NSYSNO(0)
        NNNCH = 0
        ReDim PKV(20, 2, KCNT)
        ReDim PKM(20, 2, KCNT)
        ReDim PKD(20, 2, KCNT)
        ReDim PKW(20, 2, KCNT)
        ReDim PKH(20, 2, KCNT)
        ReDim MSUM(2, 1, 20, 12, KCNT)
        ReDim YSUM(6, 20, KCNT)
        ReDim ADAT1(2, 24, 31, 12, NNNCH)
        ReDim ADAT2(2, 24, 31, 12, NNNCH)
        ReDim DSUM(20, 31, 12, NNNCH)
        ReDim PKG(3, 2, NNNCH)
        ReDim PKG_M(3, 2, NNNCH)
        ReDim PKG_D(3, 2, NNNCH)
        ReDim PKG_W(3, 2, NNNCH)
        ReDim PKG_H(3, 2, NNNCH)
        ReDim PKS(3, 2, NNNCH)
        ReDim PKS_M(3, 2, NNNCH)
        ReDim PKS_D(3, 2, NNNCH)
        ReDim PKS_W(3, 2, NNNCH)
        ReDim PKS_H(3, 2, NNNCH)
        ReDim PDAT_G(60, NNNCH)
        ReDim NTIME(3, NNNCH)
        ReDim KIKAN(4, 3, NNNCH)
        ReDim RDB(2, 3, NNNCH)
        ReDim RAH(2, 3, NNNCH)
        ReDim TBS(4, 24, 31, 12, NNNCH)
        ReDim ITTX(NNNCH)

        ' TimeStamp.csv is opened in append mode and closed after each write, so the stamps of
        ' every run accumulate after earlier lines.
        SW3 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW3.WriteLine(CaseNam & " ESUM_空調負荷計算," & Date.Now)
        SW3.Close()

        ' First pass over machines: each machine either joins an existing group by jumping to
        ' NEXT_NNCX or starts a new group. A new group's hourly net load and peaks are built at
        ' once from its zones. Only the creating machine supplies zones, periods and mode digits;
        ' later members only add to the count and the capacity sums.
        For NNCX = 1 To KCNT
            Form1.Visible = True
            Form1.Text = "空調計算　[Cal_ESUM]"
            Form1.TextBox1.Text = CaseNam & " 空調負荷集計中...  機器No." & NNCX & "/" & KCNT

            Application.DoEvents()
            If Canceled = True Then
                Quit_ESUM()
                Exit Sub
            End If

            ' NCHRMC stores whatever MachineEfficiency.機器特性 returns for KIKINAM0. That value is
            ' passed back to 機器効率 in the hourly pass.
            NCHRMC(NNCX) = MachineEfficiency.機器特性(KIKINAM0(NNCX))

            ' A machine joins group i only when its name equals NSYSNO(i) and PDAT(55), PDAT(56)
            ' and PDAT(57) all match the group's. Example: A(1,0,0) and a second A(1,0,0) share
            ' group 1. A(0,1,0) then shares no flag with group 1 and opens group 2 under the same
            ' name. A(1,1,0) stops the run, because PDAT(55) is 1 in both it and group 1.
            For i = 1 To NNNCH
                If KIKINAM(NNCX) = NSYSNO(i) Then
                    If PDAT(55, NNCX) = PDAT_G(55, i) And PDAT(56, NNCX) = PDAT_G(56, i) And PDAT(57, NNCX) = PDAT_G(57, i) Then
                        '室内外気の運転モード等設定が同一
                        PDAT(0, NNCX) = i
                        PDAT_G(0, i) += 1
                        ' Only positive products are added, so a -999 or 0 in PDAT(4), PDAT(5) or
                        ' PDAT(60) leaves the machine out of PDAT_G(4) or PDAT_G(5). It still
                        ' counts in PDAT_G(0).
                        If PDAT(4, NNCX) > 0 And PDAT(60, NNCX) > 0 Then PDAT_G(4, i) += PDAT(4, NNCX) * PDAT(60, NNCX)
                        If PDAT(5, NNCX) > 0 And PDAT(60, NNCX) > 0 Then PDAT_G(5, i) += PDAT(5, NNCX) * PDAT(60, NNCX)
                        ' The tens digits of PDAT(21), PDAT(31) and PDAT(41) must equal the
                        ' group's. For example, 23 and 27 match because both give 2, but 23 and 13
                        ' do not. A mismatch logs the machine and period index to Err_Kucho.txt,
                        ' sets ERflg to 1 and ends the run.
                        For j = 0 To 2
                            If Int(PDAT(j * 10 + 21, NNCX) / 10) <> Int(PDAT_G(j * 10 + 21, i) / 10) Then
                                Save_Err_Point(HerePath & "Err_Kucho.txt", CaseNam & " 同一ゾーンで同一処理対象負荷の機器の運転ﾓｰﾄﾞは同一としてください。", NNCX, j)
                                ERflg = 1
                                Exit Sub
                            End If
                        Next

                        GoTo NEXT_NNCX
                    End If

                    For j = 55 To 57
                        If PDAT(j, NNCX) = 1 And PDAT_G(j, i) = 1 Then
                            Save_Err_Point(HerePath & "Err_Kucho.txt", CaseNam & " 同一ゾーンでは処理対象負荷は同一か重複しない負荷としてください。", NNCX, j)
                            ERflg = 1
                            Exit Sub
                        End If
                    Next

                End If
            Next
            ' No group accepted this machine, so it opens group NNNCH. Every group array grows
            ' here together and must stay in step, since all of them are read later with the same
            ' group index.
            NNNCH = NNNCH + 1
            ReDim Preserve ADAT1(2, 24, 31, 12, NNNCH)
            ReDim Preserve ADAT2(2, 24, 31, 12, NNNCH)
            ReDim Preserve DSUM(20, 31, 12, NNNCH)
            ReDim Preserve PKG(3, 2, NNNCH)
            ReDim Preserve PKG_M(3, 2, NNNCH)
            ReDim Preserve PKG_D(3, 2, NNNCH)
            ReDim Preserve PKG_W(3, 2, NNNCH)
            ReDim Preserve PKG_H(3, 2, NNNCH)
            ReDim Preserve PKS(3, 2, NNNCH)
            ReDim Preserve PKS_M(3, 2, NNNCH)
            ReDim Preserve PKS_D(3, 2, NNNCH)
            ReDim Preserve PKS_W(3, 2, NNNCH)
            ReDim Preserve PKS_H(3, 2, NNNCH)
            ReDim Preserve NSYSNO(NNNCH)
            ReDim Preserve NTIME(3, NNNCH)
            ReDim Preserve KIKAN(4, 3, NNNCH)
            ReDim Preserve RDB(2, 3, NNNCH)
            ReDim Preserve RAH(2, 3, NNNCH)
            ReDim Preserve TBS(4, 24, 31, 12, NNNCH)
            ReDim Preserve PDAT_G(60, NNNCH)
            ReDim Preserve ITTX(NNNCH)

            ' NTIME(1) starts at 24 and NTIME(2) and NTIME(3) at 0. This lets the zone loop below
            ' keep the earliest start hour and the latest end hours over the group's zones.
            NTIME(1, NNNCH) = 24
            NTIME(2, NNNCH) = 0
            NTIME(3, NNNCH) = 0
            ITTX(NNNCH) = 0

            ' A day no period covers counts as period 2.
            For MO = 1 To 12
                For DY = 1 To 31
                    TBS(0, 0, DY, MO, NNNCH) = 2
                Next
            Next

            ' PDAT(0) of the machine holds its group number, PDAT_G(0) the member count and
            ' PDAT_G(1) the first member. That first member's PDAT(17) and PDAT(50) later decide
            ' the group's outdoor-air total.
            PDAT(0, NNCX) = NNNCH
            NSYSNO(NNNCH) = KIKINAM(NNCX)
            PDAT_G(0, NNNCH) = 1
            PDAT_G(1, NNNCH) = NNCX
            If PDAT(4, NNCX) > 0 And PDAT(60, NNCX) > 0 Then PDAT_G(4, NNNCH) = PDAT(4, NNCX) * PDAT(60, NNCX) Else PDAT_G(4, NNNCH) = 0
            If PDAT(5, NNCX) > 0 And PDAT(60, NNCX) > 0 Then PDAT_G(5, NNNCH) = PDAT(5, NNCX) * PDAT(60, NNCX) Else PDAT_G(5, NNNCH) = 0

            ' The group keeps the creating machine's columns 21, 31 and 41 and its flags 55 to 57.
            ' Joining members are checked against these copies above.
            For j = 0 To 2
                PDAT_G(j * 10 + 21, NNNCH) = PDAT(j * 10 + 21, NNCX)
            Next

            PDAT_G(55, NNNCH) = PDAT(55, NNCX)
            PDAT_G(56, NNNCH) = PDAT(56, NNCX)
            PDAT_G(57, NNNCH) = PDAT(57, NNCX)

            ' Commadata is called with the machine name, and the DCNT entries it leaves in DATA
            ' are treated as zone numbers. Each zone then adds its loads into the same group
            ' slots. Val turns a text that does not start with a number into zone 0.
            Commadata(KIKINAM(NNCX))
            NDCNTX = DCNT
            ReDim DATAX(NDCNTX)
            For i = 1 To NDCNTX
                DATAX(i) = DATA(i)
            Next

            For NDT = 1 To NDCNTX
                NKOY = Val(DATAX(NDT))
                ' HOUR_ON encodes PDAT(55) and PDAT(56): 3 for both set, 1 for 55 only, 2 for 56
                ' only and 0 for neither. With the single name set to ｲﾝﾃﾘｱ below, the
                ' accumulation test passes only for 3 and 1. Zone loads are therefore summed only
                ' when PDAT(55) is 1.
                If PDAT(55, NNCX) = 1 And PDAT(56, NNCX) = 1 Then
                    HOUR_ON = 3
                Else
                    If PDAT(55, NNCX) = 1 Then
                        HOUR_ON = 1
                    Else
                        If PDAT(56, NNCX) = 1 Then
                            HOUR_ON = 2
                        Else
                            HOUR_ON = 0
                        End If
                    End If
                End If

                ' The comparison uses the raw WRE value, but the stored hour is rounded down for
                ' the start and up for the ends. Example: zones with WRE(1) of 8.5 and 7 give
                ' NTIME(1) of 8 and then 7. WRE(2) values of 17.5 and 18 give NTIME(2) of 18.
                If NTIME(1, NNNCH) > WRE(1, NKOY) Then
                    NTIME(1, NNNCH) = Int(WRE(1, NKOY))
                End If
                If NTIME(2, NNNCH) < WRE(2, NKOY) Then
                    NTIME(2, NNNCH) = Math.Ceiling(WRE(2, NKOY))
                End If
                If NTIME(3, NNNCH) < WRE(3, NKOY) Then
                    NTIME(3, NNNCH) = Math.Ceiling(WRE(3, NKOY))
                End If

                ' Period dates and indoor set points are copied for each zone in turn. With
                ' several zones, the last zone in the list decides KIKAN, RDB and RAH for the
                ' group.
                For i = 1 To 3
                    For j = 1 To 4
                        KIKAN(j, i, NNNCH) = KIKAN0(j, i, NKOY)
                    Next
                    For j = 1 To 2
                        RDB(j, i, NNNCH) = RDB3(j, i, NKOY)
                    Next
                    For j = 1 To 2
                        RAH(j, i, NNNCH) = RAH3(j, i, NKOY)
                    Next
                Next

                ' KIKAN(1..4, period) holds two start/end pairs of month/day text per period.
                ' Each covered day gets the period number in TBS(0, 0, day, month). A later
                ' period or zone overwrites an overlap, and a day no pair covers stays 2.
                For i = 1 To 3
                    For j = 1 To 4 Step 2
                        If KIKAN(j, i, NNNCH) <> "" Then
                            ' A start month not after the end month means the range does not cross
                            ' December. With Yflg 0 both ends fall in NEN. Otherwise months 1 to 3
                            ' belong to NEN + 1, so a range such as 3/1 to 5/31 starts in a later
                            ' year than it ends. It is then filled as 3/1 to 3/31 of NEN + 1 plus
                            ' 4/1 to 5/31 of NEN.
                            If Month(CDate(KIKAN(j, i, NNNCH))) <= Month(CDate(KIKAN(j + 1, i, NNNCH))) Then
                                If Yflg = 0 Then
                                    NN = DateDiff(DateInterval.Day, DateValue(NEN & "/" & KIKAN(j, i, NNNCH)), DateValue(NEN & "/" & KIKAN(j + 1, i, NNNCH)))
                                    For k = 0 To NN
                                        MO = Month(DateAdd(DateInterval.Day, k, DateValue(NEN & "/" & KIKAN(j, i, NNNCH))))
                                        DY = Day(DateAdd(DateInterval.Day, k, DateValue(NEN & "/" & KIKAN(j, i, NNNCH))))
                                        TBS(0, 0, DY, MO, NNNCH) = i
                                    Next
                                Else
                                    If Month(CDate(KIKAN(j, i, NNNCH))) <= 3 Then Y = NEN + 1 Else Y = NEN
                                    If Month(CDate(KIKAN(j + 1, i, NNNCH))) <= 3 Then Y2 = NEN + 1 Else Y2 = NEN
                                    If Y <= Y2 Then
                                        NN = DateDiff(DateInterval.Day, DateValue(Y & "/" & KIKAN(j, i, NNNCH)), DateValue(Y2 & "/" & KIKAN(j + 1, i, NNNCH)))
                                        For k = 0 To NN
                                            MO = Month(DateAdd(DateInterval.Day, k, DateValue(Y & "/" & KIKAN(j, i, NNNCH))))
                                            DY = Day(DateAdd(DateInterval.Day, k, DateValue(Y & "/" & KIKAN(j, i, NNNCH))))
                                            TBS(0, 0, DY, MO, NNNCH) = i
                                        Next
                                    Else
                                        NN = DateDiff(DateInterval.Day, DateValue(Y & "/" & KIKAN(j, i, NNNCH)), DateValue(Y & "/3/31"))
                                        For k = 0 To NN
                                            MO = Month(DateAdd(DateInterval.Day, k, DateValue(Y & "/" & KIKAN(j, i, NNNCH))))
                                            DY = Day(DateAdd(DateInterval.Day, k, DateValue(Y & "/" & KIKAN(j, i, NNNCH))))
                                            TBS(0, 0, DY, MO, NNNCH) = i
                                        Next
                                        NN = DateDiff(DateInterval.Day, DateValue(Y2 & "/4/1"), DateValue(Y2 & "/" & KIKAN(j + 1, i, NNNCH)))
                                        For k = 0 To NN
                                            MO = Month(DateAdd(DateInterval.Day, k, DateValue(Y2 & "/4/1")))
                                            DY = Day(DateAdd(DateInterval.Day, k, DateValue(Y2 & "/4/1")))
                                            TBS(0, 0, DY, MO, NNNCH) = i
                                        Next
                                    End If
                                End If
                            Else
                                ' A start month after the end month, such as 11/1 to 2/28, fills
                                ' from the start to 12/31 of NEN. It then fills 1/1 to the end in
                                ' NEN when Yflg is 0, or in NEN + 1 otherwise. The year only
                                ' affects day counts and date parsing, so a 2/29 end needs a leap
                                ' year; TBS itself is indexed by month and day.
                                NN = DateDiff(DateInterval.Day, DateValue(NEN & "/" & KIKAN(j, i, NNNCH)), DateValue(NEN & "/12/31"))
                                For k = 0 To NN
                                    MO = Month(DateAdd(DateInterval.Day, k, DateValue(NEN & "/" & KIKAN(j, i, NNNCH))))
                                    DY = Day(DateAdd(DateInterval.Day, k, DateValue(NEN & "/" & KIKAN(j, i, NNNCH))))
                                    TBS(0, 0, DY, MO, NNNCH) = i
                                Next
                                If Yflg = 0 Then
                                    Y = NEN
                                Else
                                    Y = NEN + 1
                                End If
                                NN = DateDiff(DateInterval.Day, DateValue(Y & "/1/1"), DateValue(Y & "/" & KIKAN(j + 1, i, NNNCH)))
                                For k = 0 To NN
                                    MO = Month(DateAdd(DateInterval.Day, k, DateValue(Y & "/1/1")))
                                    DY = Day(DateAdd(DateInterval.Day, k, DateValue(Y & "/1/1")))
                                    TBS(0, 0, DY, MO, NNNCH) = i
                                Next
                            End If
                        End If
                    Next
                Next

                ' Only one entry is set up, with NSNO = 1 and multiplier hora_on(1) = 1, so each
                ' flagged hour adds each zone's load exactly once.
                NSNO = 1
                NAME_on(1) = "ｲﾝﾃﾘｱ"
                hora_on(1) = 1

                For MO = 1 To 12
                    For DY = 1 To 31
                        For kti = 1 To 24
                            ' An hour counts only where the zone's TDAT(0) is 1. TBS(1) to TBS(4)
                            ' then record the month, day, TDAT(1) value and hour. Later day loops
                            ' test only TBS(1, 1, day, month), so a day whose hour 1 is not
                            ' flagged in any of the group's zones is not calculated.
                            If TDAT(0, kti, DY, MO, NKOY) = 1 Then
                                I_1 = TDAT(1, kti, DY, MO, NKOY)
                                TBS(1, kti, DY, MO, NNNCH) = MO
                                TBS(2, kti, DY, MO, NNNCH) = DY
                                TBS(3, kti, DY, MO, NNNCH) = I_1
                                TBS(4, kti, DY, MO, NNNCH) = kti
                                For i = 1 To NSNO
                                    ' Zone loads are scaled by Fcnt(NKOY). Positive values go to
                                    ' index 1 multiplied by HRE(1); negative values go to index 2
                                    ' as magnitudes multiplied by HRE(2). Example: TDAT(2) = -3,
                                    ' Fcnt = 2 and HRE(2) = 1.1 give FEY = -6 and add 6.6 to
                                    ' ADAT1(2) and DSUM(2). ADAT1 takes TDAT(2) and ADAT2 takes
                                    ' TDAT(3).
                                    FEY(i) = TDAT(2, kti, DY, MO, NKOY) * Fcnt(NKOY)
                                    FEYH(i) = TDAT(3, kti, DY, MO, NKOY) * Fcnt(NKOY)
                                    ' In VB, And binds tighter than Or. This reads as (HOUR_ON =
                                    ' 3) Or (HOUR_ON = 1 And the name contains ｲﾝﾃﾘｱ) Or (HOUR_ON
                                    ' = 2 And the name lacks it).
                                    If HOUR_ON = 3 Or HOUR_ON = 1 And InStr(NAME_on(i), "ｲﾝﾃﾘｱ") <> 0 Or HOUR_ON = 2 And InStr(NAME_on(i), "ｲﾝﾃﾘｱ") = 0 Then
                                        If InStr(NAME_on(i), "ｲﾝﾃﾘｱ") <> 0 Then
                                            FXA(1) = HRE(1, NKOY)
                                            FXA(2) = HRE(2, NKOY)
                                        Else
                                            FXA(1) = HRE(1, NKOY)
                                            FXA(2) = HRE(2, NKOY)
                                        End If
                                        If FEY(i) >= 0 Then
                                            ADAT1(1, kti, DY, MO, NNNCH) += FEY(i) * hora_on(i) * FXA(1)
                                            DSUM(1, DY, MO, NNNCH) += FEY(i) * hora_on(i) * FXA(1)
                                        Else
                                            ADAT1(2, kti, DY, MO, NNNCH) += Math.Abs(FEY(i)) * hora_on(i) * FXA(2)
                                            DSUM(2, DY, MO, NNNCH) += Math.Abs(FEY(i)) * hora_on(i) * FXA(2)
                                        End If
                                        If FEYH(i) >= 0 Then
                                            ADAT2(1, kti, DY, MO, NNNCH) += FEYH(i) * hora_on(i) * FXA(1)
                                            DSUM(1, DY, MO, NNNCH) += FEYH(i) * hora_on(i) * FXA(1)
                                        Else
                                            ADAT2(2, kti, DY, MO, NNNCH) += Math.Abs(FEYH(i)) * hora_on(i) * FXA(2)
                                            DSUM(2, DY, MO, NNNCH) += Math.Abs(FEYH(i)) * hora_on(i) * FXA(2)
                                        End If
                                    End If
                                Next i
                            End If
                        Next kti
                    Next DY
                Next MO
            Next NDT

            ' ITTX is 1 only when the group's earliest start is hour 0 and its latest end is 24.
            ' In the hourly pass it lets days whose TBS(3) value is 0 be calculated; otherwise
            ' those days are skipped.
            If NTIME(1, NNNCH) = 0 And NTIME(2, NNNCH) = 24 Then
                ITTX(NNNCH) = 1
            End If

            For i = 1 To 12
                For j = 1 To 31
                    If TBS(1, 1, j, i, NNNCH) <> 0 Then
                        For k = 1 To 24
                            ' XM2C 1 always nets the positive part minus the negative part. XM2C 2
                            ' uses the tens digit of the creating machine's PDAT(period * 10 +
                            ' 11): 1 keeps only the positive part, 2 only the negative part as a
                            ' negative number, 3 nets both, and any other digit gives 0. Example:
                            ' in period 3 with PDAT(41) = 27, the digit is 2, so parts of 5 and 4
                            ' yield -4.
                            Select Case XM2C
                                Case 1
                                    ADAT1(0, k, j, i, NNNCH) = ADAT1(1, k, j, i, NNNCH) - ADAT1(2, k, j, i, NNNCH)
                                    ADAT2(0, k, j, i, NNNCH) = ADAT2(1, k, j, i, NNNCH) - ADAT2(2, k, j, i, NNNCH)
                                Case 2
                                    If Int(PDAT(TBS(0, 0, j, i, NNNCH) * 10 + 11, NNCX) / 10) = 1 Then
                                        ADAT1(0, k, j, i, NNNCH) = ADAT1(1, k, j, i, NNNCH)
                                        ADAT2(0, k, j, i, NNNCH) = ADAT2(1, k, j, i, NNNCH)
                                    ElseIf Int(PDAT(TBS(0, 0, j, i, NNNCH) * 10 + 11, NNCX) / 10) = 2 Then
                                        ADAT1(0, k, j, i, NNNCH) = -ADAT1(2, k, j, i, NNNCH)
                                        ADAT2(0, k, j, i, NNNCH) = -ADAT2(2, k, j, i, NNNCH)
                                    ElseIf Int(PDAT(TBS(0, 0, j, i, NNNCH) * 10 + 11, NNCX) / 10) = 3 Then
                                        ADAT1(0, k, j, i, NNNCH) = ADAT1(1, k, j, i, NNNCH) - ADAT1(2, k, j, i, NNNCH)
                                        ADAT2(0, k, j, i, NNNCH) = ADAT2(1, k, j, i, NNNCH) - ADAT2(2, k, j, i, NNNCH)
                                    Else
                                        ADAT1(0, k, j, i, NNNCH) = 0
                                        ADAT2(0, k, j, i, NNNCH) = 0
                                    End If
                            End Select

                            ' Peaks are kept for three series: 1 is the sum of both parts, 2 is
                            ' ADAT1 alone and 3 is ADAT2 alone. Each is split by sign, with ICH 1
                            ' for positive and ICH 2 for zero or negative. PKG is the peak over
                            ' all calculated days. PKS counts only positive hours in period 1 and
                            ' negative hours in period 3. Both keep the month, day, TBS(3) value
                            ' and hour of the peak.
                            If ADAT1(0, k, j, i, NNNCH) + ADAT2(0, k, j, i, NNNCH) > 0 Then
                                ICH = 1
                            Else
                                ICH = 2
                            End If
                            If ICH = 1 And TBS(0, 0, j, i, NNNCH) = 1 Or ICH = 2 And TBS(0, 0, j, i, NNNCH) = 3 Then
                                If PKS(1, ICH, NNNCH) < Math.Abs(ADAT1(0, k, j, i, NNNCH) + ADAT2(0, k, j, i, NNNCH)) Then
                                    PKS(1, ICH, NNNCH) = Math.Abs(ADAT1(0, k, j, i, NNNCH) + ADAT2(0, k, j, i, NNNCH))
                                    PKS_M(1, ICH, NNNCH) = i
                                    PKS_D(1, ICH, NNNCH) = j
                                    PKS_W(1, ICH, NNNCH) = TBS(3, k, j, i, NNNCH)
                                    PKS_H(1, ICH, NNNCH) = k
                                End If
                            End If
                            If PKG(1, ICH, NNNCH) < Math.Abs(ADAT1(0, k, j, i, NNNCH) + ADAT2(0, k, j, i, NNNCH)) Then
                                PKG(1, ICH, NNNCH) = Math.Abs(ADAT1(0, k, j, i, NNNCH) + ADAT2(0, k, j, i, NNNCH))
                                PKG_M(1, ICH, NNNCH) = i
                                PKG_D(1, ICH, NNNCH) = j
                                PKG_W(1, ICH, NNNCH) = TBS(3, k, j, i, NNNCH)
                                PKG_H(1, ICH, NNNCH) = k
                            End If

                            If ADAT1(0, k, j, i, NNNCH) > 0 Then
                                ICH = 1
                            Else
                                ICH = 2
                            End If
                            If ICH = 1 And TBS(0, 0, j, i, NNNCH) = 1 Or ICH = 2 And TBS(0, 0, j, i, NNNCH) = 3 Then
                                If PKS(2, ICH, NNNCH) < Math.Abs(ADAT1(0, k, j, i, NNNCH)) Then
                                    PKS(2, ICH, NNNCH) = Math.Abs(ADAT1(0, k, j, i, NNNCH))
                                    PKS_M(2, ICH, NNNCH) = i
                                    PKS_D(2, ICH, NNNCH) = j
                                    PKS_W(2, ICH, NNNCH) = TBS(3, k, j, i, NNNCH)
                                    PKS_H(2, ICH, NNNCH) = k
                                End If
                            End If
                            If PKG(2, ICH, NNNCH) < Math.Abs(ADAT1(0, k, j, i, NNNCH)) Then
                                PKG(2, ICH, NNNCH) = Math.Abs(ADAT1(0, k, j, i, NNNCH))
                                PKG_M(2, ICH, NNNCH) = i
                                PKG_D(2, ICH, NNNCH) = j
                                PKG_W(2, ICH, NNNCH) = TBS(3, k, j, i, NNNCH)
                                PKG_H(2, ICH, NNNCH) = k
                            End If

                            If ADAT2(0, k, j, i, NNNCH) > 0 Then
                                ICH = 1
                            Else
                                ICH = 2
                            End If
                            If ICH = 1 And TBS(0, 0, j, i, NNNCH) = 1 Or ICH = 2 And TBS(0, 0, j, i, NNNCH) = 3 Then
                                If PKS(3, ICH, NNNCH) < Math.Abs(ADAT2(0, k, j, i, NNNCH)) Then
                                    PKS(3, ICH, NNNCH) = Math.Abs(ADAT2(0, k, j, i, NNNCH))
                                    PKS_M(3, ICH, NNNCH) = i
                                    PKS_D(3, ICH, NNNCH) = j
                                    PKS_W(3, ICH, NNNCH) = TBS(3, k, j, i, NNNCH)
                                    PKS_H(3, ICH, NNNCH) = k
                                End If
                            End If
                            If PKG(3, ICH, NNNCH) < Math.Abs(ADAT2(0, k, j, i, NNNCH)) Then
                                PKG(3, ICH, NNNCH) = Math.Abs(ADAT2(0, k, j, i, NNNCH))
                                PKG_M(3, ICH, NNNCH) = i
                                PKG_D(3, ICH, NNNCH) = j
                                PKG_W(3, ICH, NNNCH) = TBS(3, k, j, i, NNNCH)
                                PKG_H(3, ICH, NNNCH) = k
                            End If
                        Next
                    End If
                Next
            Next
NEXT_NNCX:
        Next

        ' A series with no qualifying hour in its period still has PKS_M at 0, so its PKS entries
        ' fall back to the whole-year PKG peak. PKS(2, ...) is what later sets FANVMAX.
        For NNCX = 1 To NNNCH
            For ICH = 1 To 2
                For k = 1 To 3
                    If PKS_M(k, ICH, NNCX) = 0 Then
                        PKS(k, ICH, NNCX) = PKG(k, ICH, NNCX)
                        PKS_M(k, ICH, NNCX) = PKG_M(k, ICH, NNCX)
                        PKS_D(k, ICH, NNCX) = PKG_D(k, ICH, NNCX)
                        PKS_W(k, ICH, NNCX) = PKG_W(k, ICH, NNCX)
                        PKS_H(k, ICH, NNCX) = PKG_H(k, ICH, NNCX)
                    End If
                Next
            Next
        Next

        ' Each KF_CHECK file is created empty with a header here. The hourly pass then appends one
        ' row per calculated machine hour, so without this truncation rows from an earlier run
        ' would remain.
        If DBF = 1 Or DBF = 3 Then
            For NKK = 1 To KCNT
                SW1 = New System.IO.StreamWriter(ProjectPath & "KF_CHECK_" & CaseNo & "_" & IS1(NKK) & ".csv", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
                SW1.WriteLine("月,日,時刻,外気エンタルピ(Kcal/kg),室内エンタルピ(Kcal/kg),室負荷(Mcal/h),ファン発熱(Mcal/h),最小外気負荷(Mcal/h),外気負荷(Mcal/h),加湿負荷(Mcal/h),空調負荷(Mcal/h)")
                SW1.Close()
            Next
        End If

        ' Second pass, per group. It fills PDAT(17), FANQ, FANW, QC and PDAT(18) before any hourly
        ' calculation, because the hourly pass reads all of them.
        For NNCX = 1 To NNNCH
            ' Outdoor-air totals are derived only when the group's first machine has PDAT(17) =
            ' -999. The GX3 values of the zones in the group name are summed into AREA_T. OAQ_S is
            ' AREA_T times that machine's PDAT(50), and OAQ_M is AREA_T times FACX. Example: zones
            ' with GX3 of 100 and 200 and PDAT(50) = 5 give OAQ_S = 1500.
            If PDAT(17, PDAT_G(1, NNCX)) = -999 Then
                Commadata(NSYSNO(NNCX))
                AREA_T = 0
                For i = 1 To DCNT
                    NKOY = Val(DATA(i))
                    AREA_T += GX3(NKOY)
                Next
                OAQ_S = AREA_T * PDAT(50, PDAT_G(1, NNCX))
                OAQ_M = AREA_T * FACX
            End If
            KNOLIST = ""
            For NKK = 1 To KCNT
                If PDAT(0, NKK) = NNCX Then
                    If KNOLIST = "" Then
                        KNOLIST = NKK
                    Else
                        KNOLIST = KNOLIST & "," & NKK
                    End If
                    NCOL = (NKK - 1) * 2 + 1
                    ' A -999 PDAT(17) gets a part of OAQ_S: by the machine's share of PDAT_G(4),
                    ' else by its share of PDAT_G(5), else evenly by member count. Example: OAQ_S
                    ' = 1200, PDAT(4) = 10, PDAT(60) = 2 and PDAT_G(4) = 60 give 1200 * 20 / 60 =
                    ' 400.
                    If PDAT(17, NKK) = -999 Then
                        If PDAT_G(4, NNCX) > 0 And PDAT(4, NKK) > 0 And PDAT(60, NKK) > 0 Then
                            PDAT(17, NKK) = OAQ_S * (PDAT(4, NKK) * PDAT(60, NKK)) / PDAT_G(4, NNCX)
                        ElseIf PDAT_G(5, NNCX) > 0 And PDAT(5, NKK) > 0 And PDAT(60, NKK) > 0 Then
                            PDAT(17, NKK) = OAQ_S * (PDAT(5, NKK) * PDAT(60, NKK)) / PDAT_G(5, NNCX)
                        Else
                            PDAT(17, NKK) = OAQ_S / PDAT_G(0, NNCX)
                        End If
                    End If

                    ' FANVMAX scales the larger of the two ADAT1-only peaks. Example: PKS(2, 1) =
                    ' 28.8 with NO_G = 10 gives 28.8 * 1000 / 2.88 = 10000.
                    FANVMAX = Fmax(PKS(2, 1, NNCX), PKS(2, 2, NNCX)) * 1000 / (0.288 * NO_G)

                    ' A -999 FANQ is filled in this order. It takes PDAT(17) when PDAT(55) is 0
                    ' and PDAT(57) is 1. Otherwise it takes FANVMAX shared by PDAT_G(4) share,
                    ' then by PDAT_G(5) share. It is 0 when PDAT(4) and PDAT(5) are both 0, and
                    ' otherwise FANVMAX split evenly over the members.
                    If FANQ(NKK) = -999 Then
                        If PDAT(55, NKK) = 0 And PDAT(57, NKK) = 1 Then
                            FANQ(NKK) = PDAT(17, NKK)
                        ElseIf PDAT_G(4, NNCX) > 0 And PDAT(4, NKK) > 0 And PDAT(60, NKK) > 0 Then
                            FANQ(NKK) = FANVMAX * (PDAT(4, NKK) * PDAT(60, NKK)) / PDAT_G(4, NNCX)
                        ElseIf PDAT_G(5, NNCX) > 0 And PDAT(5, NKK) > 0 And PDAT(60, NKK) > 0 Then
                            FANQ(NKK) = FANVMAX * (PDAT(5, NKK) * PDAT(60, NKK)) / PDAT_G(5, NNCX)
                        ElseIf PDAT(4, NKK) = 0 And PDAT(5, NKK) = 0 Then
                            FANQ(NKK) = 0
                        Else
                            FANQ(NKK) = FANVMAX / PDAT_G(0, NNCX)
                        End If
                    End If
                    ' Example: FANQ = 6000, PDAT(59) = 500 and PDAT(58) = 0.5 give FANW = 0.163 *
                    ' 100 * 0.5 / 0.5 = 16.3. PDAT(58) is used as a divisor here.
                    If FANW(NKK) = -999 Then
                        FANW(NKK) = 0.163 * (FANQ(NKK) / 60) * (PDAT(59, NKK) / 1000) / PDAT(58, NKK)
                    End If

                    ' Negative QC months act as multipliers of OAQ_M: QC = -1.5 with OAQ_M = 400
                    ' becomes 600. FANVOL here sums only the converted months. A negative PDAT(18)
                    ' becomes that sum divided by 12, so months that were already positive add
                    ' nothing to it. QC(month) later caps how far the outdoor-air amount may be
                    ' scaled up.
                    FANVOL = 0
                    For i = 1 To 12
                        If QC(i, NKK) < 0 Then
                            QC(i, NKK) = OAQ_M * Math.Abs(QC(i, NKK))
                            FANVOL += QC(i, NKK)
                        End If
                    Next
                    If PDAT(18, NKK) < 0 Then
                        PDAT(18, NKK) = FANVOL / 12
                    End If
                    ' A zero PDAT(17) stops the run when any of columns 22, 23, 32, 33, 42 or 43
                    ' is nonzero. These are the period * 10 + 12 and + 13 columns that select the
                    ' outdoor-air handling below. Several branches they lead to divide by
                    ' PDAT(17).
                    If PDAT(17, NKK) = 0 Then
                        If PDAT(22, NKK) <> 0 Or PDAT(32, NKK) <> 0 Or PDAT(42, NKK) <> 0 Or PDAT(23, NKK) <> 0 Or PDAT(33, NKK) <> 0 Or PDAT(43, NKK) <> 0 Then
                            Save_Err_Point(HerePath & "Err_Kucho.txt", CaseNam & " 系統No." & IS1(NKK) & "  全熱交換器又は外気冷房の設定があるが外気量が０となっています。" & vbLf & "(外気量自動計算時：在室人数＝０のため外気量＝０がとなっている)", NKK, IS1(NKK))
                            ERflg = 1
                            Exit Sub
                        End If
                    End If
                End If
            Next
        Next

        SW3 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW3.WriteLine(CaseNam & " ESUM_空調機器数," & KCNT)
        SW3.WriteLine(CaseNam & " ESUM_空調運転計算," & Date.Now)
        SW3.Close()

        ' Hourly pass, one group at a time. KNOLIST is rebuilt as the comma-joined numbers of the
        ' group's machines, for example "2,5,7".
        For NNCX = 1 To NNNCH
            KNOLIST = ""
            For NKK = 1 To KCNT
                If PDAT(0, NKK) = NNCX Then
                    If KNOLIST = "" Then
                        KNOLIST = NKK
                    Else
                        KNOLIST = KNOLIST & "," & NKK
                    End If
                End If
            Next

            Form1.Visible = True
            Form1.Text = "空調計算　[Cal_ESUM]"
            Form1.TextBox1.Text = CaseNam & " 空調運転計算中...  機器No." & NNCX & "/" & NNNCH

            Application.DoEvents()
            If Canceled = True Then
                Quit_ESUM()
                Exit Sub
            End If

            For i = 1 To 12
                For j = 1 To 31
                    If TBS(1, 1, j, i, NNCX) <> 0 Then
                        ' Only days marked in TBS(1, 1) are calculated, and days with TBS(3) = 0
                        ' only when ITTX is 1. Days with TBS(3) = 7 use NTIME(3) as their end hour
                        ' and are skipped when it is 0; all other days end at NTIME(2). NTIME(0)
                        ' holds the chosen end hour.
                        If ITTX(NNCX) = 0 And TBS(3, 1, j, i, NNCX) = 0 Then GoTo NEXT_DY
                        If TBS(3, 1, j, i, NNCX) = 7 Then
                            If NTIME(3, NNCX) = 0 Then GoTo NEXT_DY
                            NTIME(0, NNCX) = NTIME(3, NNCX)
                        Else
                            NTIME(0, NNCX) = NTIME(2, NNCX)
                        End If
                        ' NNDAY is the day's period: 1 to 3, or 2 where no period covered the day.
                        ' It picks the PDAT column block 21 to 24, 31 to 34 or 41 to 44 for every
                        ' machine that hour.
                        NNDAY = TBS(0, 0, j, i, NNCX)
                        For k = 1 To 24
                            ' The results are reset every hour. Outside the operating window the
                            ' machine loop is not entered, so ADAT keeps its initial zero for that
                            ' hour.
                            QROOM = 0
                            QFAN = 0
                            QOA = 0
                            QTOTAL = 0
                            QHUM = 0
                            FANVOL = 0
                            FANPOW = 0
                            OARATE = 0
                            HEXPOW = 0

                            ' The operating window runs from NTIME(1) to the day's end hour, both
                            ' inclusive. If the start is after the end, the window wraps past
                            ' midnight: start 22 and end 6 run hours 22 to 24 and 1 to 6.
                            If NTIME(1, NNCX) <= NTIME(0, NNCX) Then
                                If k >= NTIME(1, NNCX) And k <= NTIME(0, NNCX) Then NT1 = 1 Else NT1 = 0
                            Else
                                If k >= NTIME(1, NNCX) Or k <= NTIME(0, NNCX) Then NT1 = 1 Else NT1 = 0
                            End If
                            If NT1 <> 0 Then
                                ' Outdoor conditions come from GDB and GAH for this hour, and
                                ' indoor ones from RDB(1) and RAH(1) of the day's period. The
                                ' enthalpies HOO and HOR from the "EDX" calls drive the
                                ' outdoor-air load below.
                                DBO = GDB(k, j, i)
                                XGO = GAH(k, j, i)
                                HOO = AirCond.GetPsychrometricValue("EDX", DBO, XGO)
                                WBO = AirCond.GetPsychrometricValue("WDX", DBO, XGO)
                                DBR = RDB(1, TBS(0, 0, j, i, NNCX), NNCX)
                                XGR = RAH(1, TBS(0, 0, j, i, NNCX), NNCX)
                                HOR = AirCond.GetPsychrometricValue("EDX", DBR, XGR)
                                WBR = AirCond.GetPsychrometricValue("WDX", DBR, XGR)

                                ' NCS is column 5 when the tens digit of a member's period column
                                ' is 2, and column 4 otherwise. After this loop NCS holds the
                                ' choice of the last member in machine order. That single column
                                ' decides the group capacity QCAP_T used for every member this
                                ' hour.
                                For NKK = 1 To KCNT
                                    If PDAT(0, NKK) = NNCX Then
                                        NOPM = PDAT(TBS(0, 0, j, i, NNCX) * 10 + 11, NKK) Mod 10
                                        NOPL = PDAT(TBS(0, 0, j, i, NNCX) * 10 + 11, NKK) \ 10
                                        If NOPL = 2 Then
                                            NCS = 5
                                        Else
                                            NCS = 4
                                        End If
                                    End If
                                Next
                                NUNIT = PDAT_G(0, NNCX)
                                QCAP_T = PDAT_G(NCS, NNCX)
                                ' NDN is 0 for hours DTIME(1) to DTIME(2) inclusive and 1 outside
                                ' them. It is compared with the last digit of each member's period
                                ' column to find which members are off this hour.
                                If k >= DTIME(1) And k <= DTIME(2) Then
                                    NDN = 0
                                Else
                                    NDN = 1
                                End If
                                For NKK = 1 To KCNT
                                    If PDAT(0, NKK) = NNCX Then
                                        NOPM = PDAT(TBS(0, 0, j, i, NNCX) * 10 + 11, NKK) Mod 10
                                        ' A member is off when that digit is 0, when it is 2 or 5
                                        ' and NDN is 1, or when it is 3 or 6 and NDN is 0. Each
                                        ' off member lowers NUNIT and, if its product with
                                        ' PDAT(60) is positive, QCAP_T. Example: digit 2 with
                                        ' DTIME of 8 to 18 is off at hour 20.
                                        If NOPM = 0 Or NOPM = 2 And NDN = 1 Or NOPM = 3 And NDN = 0 Or NOPM = 5 And NDN = 1 Or NOPM = 6 And NDN = 0 Then
                                            NUNIT -= 1
                                            If PDAT(NCS, NKK) > 0 And PDAT(60, NKK) > 0 Then
                                                QCAP_T -= PDAT(NCS, NKK) * PDAT(60, NKK)
                                            End If
                                        End If
                                    End If
                                Next

                                ' Per machine, a machine writes nothing for the hour if it is
                                ' skipped. That happens when IPRW is not -1 and QCX(month, IPRW)
                                ' is 0, when the machine is off, or when its PDAT(NCS) is 0.
                                For NKK = 1 To KCNT
                                    ' AndAlso short-circuits, so QCX is not indexed when IPRW is
                                    ' -1.
                                    If IPRW(NKK) <> -1 AndAlso QCX(i, IPRW(NKK)) = 0 Then
                                        Continue For
                                    End If
                                    If PDAT(0, NKK) = NNCX Then
                                        NOPM = PDAT(TBS(0, 0, j, i, NNCX) * 10 + 11, NKK) Mod 10
                                        If NOPM = 0 Or NOPM = 2 And NDN = 1 Or NOPM = 3 And NDN = 0 Or NOPM = 5 And NDN = 1 Or NOPM = 6 And NDN = 0 Then
                                            Continue For
                                        End If
                                        NOPL = PDAT(TBS(0, 0, j, i, NNCX) * 10 + 11, NKK) \ 10
                                        If NOPL = 2 Then
                                            NCS = 5
                                        Else
                                            NCS = 4
                                        End If
                                        If PDAT(NCS, NKK) = 0 Then
                                            Continue For
                                        End If

                                        ' The group's net load is shared by capacity when QCAP_T
                                        ' and the machine's product are both positive. It is taken
                                        ' whole when NUNIT is 0 and split evenly otherwise.
                                        ' Example: ADAT1(0) = 30, PDAT(4) = 10, PDAT(60) = 2 and
                                        ' QCAP_T = 60 give QR1 = 10.
                                        If QCAP_T > 0 And PDAT(NCS, NKK) > 0 And PDAT(60, NKK) > 0 Then
                                            QR1 = ADAT1(0, k, j, i, NNCX) * (PDAT(NCS, NKK) * PDAT(60, NKK)) / QCAP_T
                                            QR2 = ADAT2(0, k, j, i, NNCX) * (PDAT(NCS, NKK) * PDAT(60, NKK)) / QCAP_T
                                        ElseIf NUNIT = 0 Then
                                            QR1 = ADAT1(0, k, j, i, NNCX)
                                            QR2 = ADAT2(0, k, j, i, NNCX)
                                        Else
                                            QR1 = ADAT1(0, k, j, i, NNCX) / NUNIT
                                            QR2 = ADAT2(0, k, j, i, NNCX) / NUNIT
                                        End If

                                        OARATE = 1
                                        ' With PDAT(1) = 2 there is no room load or fan heat:
                                        ' QROOM and QFAN stay 0 and only the outdoor-air part is
                                        ' calculated. A FANQ of 0 skips only the fan part, and
                                        ' QROOM is still set.
                                        If PDAT(1, NKK) <> 2 Then
                                            If FANQ(NKK) <> 0 Then
                                                ' Tens digit 4 gives a fixed volume. It is FANQ when
                                                ' the last digit is 4 or more, FANQ * PDAT(13) when
                                                ' PDAT(2) is 1, and FANQ otherwise.
                                                If Int(PDAT(TBS(0, 0, j, i, NNCX) * 10 + 11, NKK) / 10) = 4 Then
                                                    If NOPM >= 4 Then
                                                        FANVOL = FANQ(NKK)
                                                    ElseIf PDAT(2, NKK) = 1 Then
                                                        FANVOL = FANQ(NKK) * PDAT(13, NKK)
                                                    Else
                                                        FANVOL = FANQ(NKK)
                                                    End If
                                                ElseIf PDAT(2, NKK) = 1 Then
                                                    ' With PDAT(2) = 1 the volume follows QR1 and is
                                                    ' held between FANQ * PDAT(13) and FANQ; anything
                                                    ' above FANQ goes to ADAT(10). Example: QR1 = 14.4
                                                    ' and PDAT(14) = 10 give 14400 / 2.88 = 5000. With
                                                    ' FANQ = 4000 and PDAT(13) = 0.4, FANV is 4000 and
                                                    ' ADAT(10) gets 1000.
                                                    FANVOL = Math.Abs(QR1 * 1000) / (0.288 * PDAT(14, NKK))
                                                    FANV = Fmax(Fmin(FANQ(NKK), FANVOL), FANQ(NKK) * PDAT(13, NKK))
                                                    If FANVOL > FANV Then
                                                        ADAT(10, k, j, i, NKK) = FANVOL - FANV
                                                        ADAT(10, k, j, i, 0) = ADAT(10, k, j, i, 0) + FANVOL - FANV
                                                    End If
                                                    FANVOL = FANV
                                                Else
                                                    FANVOL = FANQ(NKK)
                                                End If
                                                ' XXQ is set to the volume ratio just before 機器効率 is
                                                ' called, and is not passed to it as an argument.
                                                ' The returned XXE scales FANW into FANPOW, and
                                                ' FANPOW / FECC * PDAT(12) becomes the fan heat.
                                                XXQ = FANVOL / FANQ(NKK)
                                                XXE = MachineEfficiency.機器効率(NCHRMC(NKK), "XQ", k, j, i)
                                                FANPOW = FANW(NKK) * XXE
                                                QFAN = FANPOW / FECC * PDAT(12, NKK)
                                            End If
                                            QROOM = QR1 + QR2
                                        End If

                                        QOA = 0
                                        ' QOA0 is the outdoor-air load at the full PDAT(17)
                                        ' amount. Example: PDAT(17) = 1000 and HOO - HOR = 5 give
                                        ' 1000 * 5 * 1.2 / 1000 = 6. When the period's +3 column
                                        ' is 1, the first hour of the window drops QOA0 if it has
                                        ' the same sign as QROOM.
                                        QOA0 = PDAT(17, NKK) * (HOO - HOR) * 1.2 / 1000
                                        If PDAT(NNDAY * 10 + 11 + 3, NKK) = 1 And k = NTIME(1, NNCX) Then
                                            If QROOM > 0 And QOA0 > 0 Or QROOM < 0 And QOA0 < 0 Then
                                                QOA0 = 0
                                            End If
                                        End If

                                        ' The period's +1 column selects the outdoor-air handling.
                                        ' 2 always applies the PDAT(19) reduction, 1 adjusts the
                                        ' amount to the room and fan load, and 0 only scales it up
                                        ' when the +2 column is 1. Any other value takes QOA0 as
                                        ' is. The +2 column allows the amount to rise above
                                        ' PDAT(17), up to QC(month).
                                        If PDAT(NNDAY * 10 + 11 + 1, NKK) = 2 Then
                                            QOA = QOA0 * (1 - PDAT(19, NKK))
                                        ElseIf PDAT(NNDAY * 10 + 11 + 1, NKK) = 1 Then
                                            ' OARATE is the multiple of QOA0 that would cancel
                                            ' QROOM + QFAN, and it is 0 when QOA0 is 0. Example:
                                            ' QROOM = 3, QFAN = 0 and QOA0 = -4 give OARATE = 0.75
                                            ' and XRATE = 0.25. With PDAT(19) = 0.5 the first
                                            ' branch is taken, and without the +2 column QOA = -4
                                            ' * 0.5 = -2. XRATE above PDAT(19) takes OARATE = 1 -
                                            ' PDAT(19).
                                            OARATE = Fdiv(-(QROOM + QFAN), QOA0)
                                            XRATE = 1 - OARATE
                                            If 0 <= XRATE And XRATE <= PDAT(19, NKK) Then
                                                If QOA0 > 0 Then
                                                    QOA = QOA0 * (1 - PDAT(19, NKK))
                                                ElseIf PDAT(NNDAY * 10 + 11 + 2, NKK) = 1 Then
                                                    ' The load still to offset after the reduced amount
                                                    ' is turned back into a volume and capped at
                                                    ' QC(month) - PDAT(17). Its load is then added to
                                                    ' the reduced one.
                                                    QOAX = -(QROOM + QFAN + QOA0 * (1 - PDAT(19, NKK)))
                                                    OAVOL = QOAX / ((HOO - HOR) * 1.2 / 1000)
                                                    If OAVOL > QC(i, NKK) - PDAT(17, NKK) Then
                                                        OAVOL = QC(i, NKK) - PDAT(17, NKK)
                                                    End If
                                                    QOA = QOA0 * (1 - PDAT(19, NKK)) + OAVOL * ((HOO - HOR) * 1.2 / 1000)
                                                Else
                                                    QOA = QOA0 * (1 - PDAT(19, NKK))
                                                End If
                                            ElseIf XRATE < 0 Then
                                                ' When the rate needed is above 1 and the +2 column
                                                ' is set, a positive QOA0 stays at rate 1. A rate up
                                                ' to QC(month) / PDAT(17) is used as is, a larger
                                                ' one is capped there, and anything else falls back
                                                ' to 1.
                                                If PDAT(NNDAY * 10 + 11 + 2, NKK) = 1 Then
                                                    If QOA0 > 0 Then
                                                        OARATE = 1
                                                        QOA = QOA0 * OARATE
                                                    ElseIf 1 <= OARATE And OARATE <= QC(i, NKK) / PDAT(17, NKK) Then
                                                        QOA = QOA0 * OARATE
                                                    ElseIf OARATE > QC(i, NKK) / PDAT(17, NKK) Then
                                                        OARATE = QC(i, NKK) / PDAT(17, NKK)
                                                        QOA = QOA0 * OARATE
                                                    Else
                                                        OARATE = 1
                                                        QOA = QOA0 * OARATE
                                                    End If
                                                Else
                                                    OARATE = 1
                                                    QOA = QOA0 * OARATE
                                                End If
                                            Else
                                                OARATE = 1 - PDAT(19, NKK)
                                                QOA = QOA0 * OARATE
                                            End If
                                        ElseIf PDAT(NNDAY * 10 + 11 + 1, NKK) = 0 Then
                                            If PDAT(NNDAY * 10 + 11 + 2, NKK) = 1 Then
                                                ' This is the same rate as in mode 1, with the sign
                                                ' moved to the divisor. Here rates below 1 are
                                                ' raised to 1 before the QC cap is tested.
                                                OARATE = Fdiv(QROOM + QFAN, -QOA0)
                                                If QOA0 > 0 Then
                                                    OARATE = 1
                                                    QOA = QOA0 * OARATE
                                                ElseIf 1 <= OARATE And OARATE <= QC(i, NKK) / PDAT(17, NKK) Then
                                                    QOA = QOA0 * OARATE
                                                ElseIf OARATE < 1 Then
                                                    OARATE = 1
                                                    QOA = QOA0 * OARATE
                                                ElseIf OARATE > QC(i, NKK) / PDAT(17, NKK) Then
                                                    OARATE = QC(i, NKK) / PDAT(17, NKK)
                                                    QOA = QOA0 * OARATE
                                                End If
                                            Else
                                                OARATE = 1
                                                QOA = QOA0 * OARATE
                                            End If
                                        Else
                                            OARATE = 1
                                            QOA = QOA0 * OARATE
                                        End If

                                        ' OAVOL turns QOA back into a volume with the same factor.
                                        ' QHUM, taken from the XGO - XGR difference, is kept only
                                        ' when it is 0 or negative. HEXPOW takes PDAT(20) for any
                                        ' hour with a nonzero QOA.
                                        OAVOL = QOA / ((HOO - HOR) * 1.2 / 1000)
                                        QHUM = (XGO - XGR) / 1000 * 1.2 * OAVOL * 597.3 / 1000
                                        If QHUM > 0 Then
                                            QHUM = 0
                                        End If
                                        If QOA <> 0 Then
                                            HEXPOW = PDAT(20, NKK)
                                        End If
                                        QTOTAL = QROOM + QFAN + QOA + QHUM

                                        ' Debug rows are appended in the header's column order:
                                        ' month, day, hour, HOO, HOR, QROOM, QFAN, QOA0, QOA, QHUM
                                        ' and QTOTAL. The file is reopened for every row.
                                        If DBF = 1 Or DBF = 3 Then
                                            SW1 = New System.IO.StreamWriter(ProjectPath & "KF_CHECK_" & CaseNo & "_" & IS1(NKK) & ".csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
                                            SW1.WriteLine(i & "," & j & "," & k & "," & HOO & "," & HOR & "," & QROOM & "," & QFAN & "," & QOA0 & "," & QOA & "," & QHUM & "," & QTOTAL)
                                            SW1.Close()
                                        End If

                                        ' The tens digit of the period column moves part of QTOTAL
                                        ' aside. Digit 1 moves a negative total to ADAT(12), and
                                        ' digit 2 moves a positive total to ADAT(11). Digit 4
                                        ' moves either sign and always leaves QTOTAL at 0. Slot 0
                                        ' of ADAT gathers the same amounts over all machines.
                                        If Int(PDAT(NNDAY * 10 + 11, NKK) / 10) = 1 Then
                                            If QTOTAL < 0 Then
                                                ADAT(12, k, j, i, NKK) = QTOTAL
                                                ADAT(12, k, j, i, 0) = ADAT(12, k, j, i, 0) + QTOTAL
                                                QTOTAL = 0
                                            End If
                                        ElseIf Int(PDAT(NNDAY * 10 + 11, NKK) / 10) = 2 Then
                                            If QTOTAL > 0 Then
                                                ADAT(11, k, j, i, NKK) = QTOTAL
                                                ADAT(11, k, j, i, 0) = ADAT(11, k, j, i, 0) + QTOTAL
                                                QTOTAL = 0
                                            End If
                                        ElseIf Int(PDAT(NNDAY * 10 + 11, NKK) / 10) = 4 Then
                                            If QTOTAL > 0 Then
                                                ADAT(11, k, j, i, NKK) = QTOTAL
                                                ADAT(11, k, j, i, 0) = ADAT(11, k, j, i, 0) + QTOTAL
                                            ElseIf QTOTAL < 0 Then
                                                ADAT(12, k, j, i, NKK) = QTOTAL
                                                ADAT(12, k, j, i, 0) = ADAT(12, k, j, i, 0) + QTOTAL
                                            End If
                                            QTOTAL = 0
                                        End If

                                        ' The capacity clip is skipped when the step above already
                                        ' filled ADAT(11) or ADAT(12) this hour. Excess over
                                        ' PDAT(4) * PDAT(60) goes to ADAT(13), and excess below
                                        ' -PDAT(5) * PDAT(60) goes to ADAT(14). Example: QTOTAL =
                                        ' 25, PDAT(4) = 10 and PDAT(60) = 2 give ADAT(13) = 5 and
                                        ' QTOTAL = 20.
                                        If PDAT(4, NKK) * PDAT(60, NKK) >= 0 And ADAT(11, k, j, i, NKK) = 0 Then
                                            If QTOTAL > PDAT(4, NKK) * PDAT(60, NKK) Then
                                                ADAT(13, k, j, i, NKK) = QTOTAL - PDAT(4, NKK) * PDAT(60, NKK)
                                                ADAT(13, k, j, i, 0) = ADAT(13, k, j, i, 0) + QTOTAL - PDAT(4, NKK) * PDAT(60, NKK)
                                                QTOTAL = PDAT(4, NKK) * PDAT(60, NKK)
                                            End If
                                        End If
                                        If PDAT(5, NKK) * PDAT(60, NKK) >= 0 And ADAT(12, k, j, i, NKK) = 0 Then
                                            If QTOTAL < -PDAT(5, NKK) * PDAT(60, NKK) Then
                                                ADAT(14, k, j, i, NKK) = QTOTAL + PDAT(5, NKK) * PDAT(60, NKK)
                                                ADAT(14, k, j, i, 0) = ADAT(14, k, j, i, 0) + QTOTAL + PDAT(5, NKK) * PDAT(60, NKK)
                                                QTOTAL = -PDAT(5, NKK) * PDAT(60, NKK)
                                            End If
                                        End If

                                        ' Slots 1 to 6, 8, 9 and 15 are assigned every calculated
                                        ' hour; slots 10 to 14 only when their case occurs. The
                                        ' power in slots 6 and 9 is scaled by FCHR.
                                        ADAT(1, k, j, i, NKK) = QROOM
                                        ADAT(1, k, j, i, 0) = ADAT(1, k, j, i, 0) + QROOM
                                        ADAT(2, k, j, i, NKK) = QFAN
                                        ADAT(2, k, j, i, 0) = ADAT(2, k, j, i, 0) + QFAN
                                        ADAT(3, k, j, i, NKK) = QOA
                                        ADAT(3, k, j, i, 0) = ADAT(3, k, j, i, 0) + QOA
                                        ADAT(4, k, j, i, NKK) = QTOTAL
                                        ADAT(4, k, j, i, 0) = ADAT(4, k, j, i, 0) + QTOTAL
                                        ADAT(5, k, j, i, NKK) = FANVOL
                                        ADAT(5, k, j, i, 0) = ADAT(5, k, j, i, 0) + FANVOL
                                        ADAT(6, k, j, i, NKK) = FANPOW * FCHR(NKK)
                                        ADAT(6, k, j, i, 0) = ADAT(6, k, j, i, 0) + FANPOW * FCHR(NKK)
                                        ADAT(8, k, j, i, NKK) = OARATE
                                        ADAT(8, k, j, i, 0) = ADAT(8, k, j, i, 0) + OARATE
                                        ADAT(9, k, j, i, NKK) = HEXPOW * FCHR(NKK)
                                        ADAT(9, k, j, i, 0) = ADAT(9, k, j, i, 0) + HEXPOW * FCHR(NKK)
                                        ADAT(15, k, j, i, NKK) = QHUM
                                        ADAT(15, k, j, i, 0) = ADAT(15, k, j, i, 0) + QHUM

                                        If ADAT(4, k, j, i, NKK) >= 0 Then
                                            ICH = 1
                                        Else
                                            ICH = 2
                                        End If
                                        ' Values under 1e-6 in magnitude are set to 0 before the
                                        ' peak test, which also keeps them out of the nonzero-hour
                                        ' counts later. PKV keeps the largest magnitude per slot,
                                        ' with ICH taken from the sign of the total in slot 4.
                                        For NA = 1 To 15
                                            If Math.Abs(ADAT(NA, k, j, i, NKK)) < 0.000001 Then
                                                ADAT(NA, k, j, i, NKK) = 0
                                            End If
                                            If PKV(NA, ICH, NKK) < Math.Abs(ADAT(NA, k, j, i, NKK)) Then
                                                PKV(NA, ICH, NKK) = Math.Abs(ADAT(NA, k, j, i, NKK))
                                                PKM(NA, ICH, NKK) = i
                                                PKD(NA, ICH, NKK) = j
                                                PKW(NA, ICH, NKK) = TBS(3, k, j, i, NNCX)
                                                PKH(NA, ICH, NKK) = k
                                            End If
                                        Next
                                        ' The slot 4 peak is then raised to include the clipped
                                        ' excess, so it reflects the load before the capacity
                                        ' limit. For example, ADAT(4) = 20 with ADAT(13) = 5
                                        ' records 25. This peak drives the sizing below.
                                        If ADAT(4, k, j, i, NKK) >= 0 Then
                                            ICH = 1
                                            If PKV(4, ICH, NKK) < Math.Abs(ADAT(4, k, j, i, NKK)) + Math.Abs(ADAT(13, k, j, i, NKK)) Then
                                                PKV(4, ICH, NKK) = Math.Abs(ADAT(4, k, j, i, NKK)) + Math.Abs(ADAT(13, k, j, i, NKK))
                                                PKM(4, ICH, NKK) = i
                                                PKD(4, ICH, NKK) = j
                                                PKW(4, ICH, NKK) = TBS(3, k, j, i, NNCX)
                                                PKH(4, ICH, NKK) = k
                                            End If
                                        Else
                                            ICH = 2
                                            If PKV(4, ICH, NKK) < Math.Abs(ADAT(4, k, j, i, NKK)) + Math.Abs(ADAT(14, k, j, i, NKK)) Then
                                                PKV(4, ICH, NKK) = Math.Abs(ADAT(4, k, j, i, NKK)) + Math.Abs(ADAT(14, k, j, i, NKK))
                                                PKM(4, ICH, NKK) = i
                                                PKD(4, ICH, NKK) = j
                                                PKW(4, ICH, NKK) = TBS(3, k, j, i, NNCX)
                                                PKH(4, ICH, NKK) = k
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
NEXT_DY:
                Next
            Next

            ' Sizing runs per member after the hourly pass, for settings that are still -999.
            ' PDAT(60) becomes the larger of Ceiling(PKV(4, 1) / PDAT(4) * 1.5) and Ceiling(PKV(4,
            ' 2) / PDAT(5) * 1.5), each side counted only when its PDAT is positive. Example:
            ' PKV(4, 1) = 25 and PDAT(4) = 10 give Ceiling(3.75) = 4. PDAT(60) is settled first
            ' because the fills below divide by it.
            For NKK = 1 To KCNT
                If PDAT(0, NKK) = NNCX Then
                    If PDAT(60, NKK) = -999 Then
                        If PDAT(4, NKK) > 0 Then
                            NDAI1 = Math.Ceiling(PKV(4, 1, NKK) / PDAT(4, NKK) * 1.5)
                        Else
                            NDAI1 = 0
                        End If
                        If PDAT(5, NKK) > 0 Then
                            NDAI2 = Math.Ceiling(PKV(4, 2, NKK) / PDAT(5, NKK) * 1.5)
                        Else
                            NDAI2 = 0
                        End If
                        PDAT(60, NKK) = NDAI1
                        If NDAI2 > PDAT(60, NKK) Then
                            PDAT(60, NKK) = NDAI2
                        End If
                    End If
                    ' If PDAT(4) and PDAT(60) were both -999, PDAT(60) came from the heating side
                    ' alone. PDAT(4) is then PKV(4, 1) / PDAT(60) * 1.5, or 0 when PDAT(60) came
                    ' out as 0.
                    If PDAT(4, NKK) = -999 Then
                        If PDAT(60, NKK) > 0 Then
                            PDAT(4, NKK) = PKV(4, 1, NKK) / PDAT(60, NKK) * 1.5
                        Else
                            PDAT(4, NKK) = 0
                        End If
                    End If
                    If PDAT(5, NKK) = -999 Then
                        If PDAT(60, NKK) > 0 Then
                            PDAT(5, NKK) = PKV(4, 2, NKK) / PDAT(60, NKK) * 1.5
                        Else
                            PDAT(5, NKK) = 0
                        End If
                    End If
                    ' The fan settings are filled back from the totals, PDAT(10) = FANQ / PDAT(60)
                    ' and PDAT(11) = FANW / PDAT(60). This is the inverse of the products formed
                    ' at load time.
                    If PDAT(10, NKK) = -999 Then
                        If PDAT(60, NKK) > 0 Then
                            PDAT(10, NKK) = FANQ(NKK) / PDAT(60, NKK)
                        Else
                            PDAT(10, NKK) = 0
                        End If
                    End If
                    If PDAT(11, NKK) = -999 Then
                        If PDAT(60, NKK) > 0 Then
                            PDAT(11, NKK) = FANW(NKK) / PDAT(60, NKK)
                        Else
                            PDAT(11, NKK) = 0
                        End If
                    End If
                    ' Defaults for PDAT(6) and PDAT(7) divide the now-known PDAT(4) and PDAT(5) by
                    ' NO_N and NO_R. They must be set before the pump loop, which reads PDAT(ICH +
                    ' 5).
                    If PDAT(1, NKK) = 0 Or PDAT(1, NKK) = 1 Then
                        If PDAT(6, NKK) = 0 Then
                            PDAT(6, NKK) = PDAT(4, NKK) / NO_N
                        End If
                        If PDAT(7, NKK) = 0 Then
                            PDAT(7, NKK) = PDAT(5, NKK) / NO_R
                        End If
                    ElseIf PDAT(1, NKK) = 2 Then
                        Continue For
                    End If
                End If
            Next

            ' Pump flow and sums for the group's days. ADAT(0) gets the day's TBS(3) value for
            ' every machine, not only this group's, so a later group overwrites it on the days
            ' they share.
            For i = 1 To 12
                For j = 1 To 31
                    If TBS(1, 1, j, i, NNCX) <> 0 Then
                        For k = 1 To 24
                            For NKK = 1 To KCNT
                                ADAT(0, k, j, i, NKK) = TBS(3, k, j, i, NNCX)
                                If PDAT(0, NKK) = NNCX Then
                                    If ADAT(4, k, j, i, NKK) <> 0 Then
                                        QTOTAL = ADAT(4, k, j, i, NKK)
                                        If QTOTAL > 0 Then
                                            ICH = 1
                                        Else
                                            ICH = 2
                                        End If
                                        ' With PDAT(3) = 1 the flow follows the load: |QTOTAL| /
                                        ' PDAT(16), held between PDAT(ICH + 5) * PDAT(60) *
                                        ' PDAT(15) and PDAT(ICH + 5) * PDAT(60). Otherwise the
                                        ' flow is that upper value. Example: QTOTAL = -8, PDAT(16)
                                        ' = 2, PDAT(7) = 1, PDAT(60) = 3 and PDAT(15) = 0.5 give
                                        ' 4, capped to 3. Only hours with a nonzero total get a
                                        ' flow.
                                        If PDAT(3, NKK) = 1 Then
                                            PUMPQ = Math.Abs(QTOTAL) / PDAT(16, NKK)
                                            PUMPQ = Fmax(Fmin(PDAT(ICH + 5, NKK) * PDAT(60, NKK), PUMPQ), PDAT(ICH + 5, NKK) * PDAT(60, NKK) * PDAT(15, NKK))
                                        Else
                                            PUMPQ = PDAT(ICH + 5, NKK) * PDAT(60, NKK)
                                        End If
                                        ADAT(7, k, j, i, NKK) = PUMPQ
                                        ADAT(7, k, j, i, 0) = ADAT(7, k, j, i, 0) + PUMPQ
                                        If PKV(7, ICH, NKK) < Math.Abs(ADAT(7, k, j, i, NKK)) Then
                                            PKV(7, ICH, NKK) = Math.Abs(ADAT(7, k, j, i, NKK))
                                            PKM(7, ICH, NKK) = i
                                            PKD(7, ICH, NKK) = j
                                            PKW(7, ICH, NKK) = TBS(3, k, j, i, NNCX)
                                            PKH(7, ICH, NKK) = k
                                        End If
                                    End If
                                    If k >= DTIME(1) And k <= DTIME(2) Then
                                        NDN = 0
                                    Else
                                        NDN = 1
                                    End If
                                    ' MSUM(0) and YSUM(0) count nonzero hours, split into day and
                                    ' night by NDN, with YSUM(3) for day and YSUM(4) for night.
                                    ' MSUM(1) and YSUM(1) sum values of 0 or more, and MSUM(2) and
                                    ' YSUM(2) sum negative values. YSUM(5) and YSUM(6) hold the
                                    ' non-negative sums by day and night.
                                    For NA = 1 To 15
                                        If ADAT(NA, k, j, i, NKK) <> 0 Then
                                            MSUM(0, NDN, NA, i, NKK) += 1
                                            YSUM(0, NA, NKK) += 1
                                            YSUM(NDN + 3, NA, NKK) += 1
                                        End If
                                        If ADAT(NA, k, j, i, NKK) >= 0 Then
                                            MSUM(1, NDN, NA, i, NKK) += ADAT(NA, k, j, i, NKK)
                                            YSUM(1, NA, NKK) += ADAT(NA, k, j, i, NKK)
                                            YSUM(NDN + 5, NA, NKK) += ADAT(NA, k, j, i, NKK)
                                        Else
                                            MSUM(2, NDN, NA, i, NKK) += ADAT(NA, k, j, i, NKK)
                                            YSUM(2, NA, NKK) += ADAT(NA, k, j, i, NKK)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    End If
                Next
            Next

            ' Each machine gets KF_<case>_<IS1>.dat. It holds five peak rows (month, day, TBS(3)
            ' value, hour, magnitude), monthly day and night sums, monthly day and night hour
            ' counts and an annual row. It ends with one row per calculated hour carrying slots 1
            ' to 15. In the peak rows, slots 11 to 15 appear once each instead of once per
            ' direction.
            If DBF = 1 Or DBF = 3 Then
                For NKK = 1 To KCNT
                    If PDAT(0, NKK) = NNCX Then
                        SW1 = New System.IO.StreamWriter(ProjectPath & "KF_" & CaseNo & "_" & IS1(NKK) & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
                        SW1.WriteLine("ピーク,室内負荷(冷房),室内負荷(暖房),ファン発熱(冷房),ファン発熱(暖房),外気負荷(冷房),外気負荷(暖房),空調負荷(冷房),空調負荷(暖房),ﾌｧﾝ風量(冷房),ﾌｧﾝ風量(暖房),ﾌｧﾝ動力(冷房),ﾌｧﾝ動力(暖房),ﾎﾟﾝﾌﾟ流量(冷房),ﾎﾟﾝﾌﾟ流量(暖房),外気負荷熱交換率(冷房),外気負荷熱交換率(暖房),全熱交換器動力(冷房),全熱交換器動力(暖房),ﾌｧﾝ未処理(冷房),ﾌｧﾝ未処理(暖房),空調未処理(冷房),空調未処理(暖房),空調能力不足(冷房),空調能力不足(暖房),加湿負荷")

                        STRX = "　月"
                        For NA = 1 To 10
                            STRX = STRX & "," & PKM(NA, 1, NKK) & "," & PKM(NA, 2, NKK)
                        Next
                        STRX = STRX & "," & PKM(11, 1, NKK) & "," & PKM(12, 2, NKK) & "," & PKM(13, 1, NKK) & "," & PKM(14, 2, NKK)
                        STRX = STRX & "," & PKM(15, 2, NKK)
                        SW1.WriteLine(STRX)

                        STRX = "　日"
                        For NA = 1 To 10
                            STRX = STRX & "," & PKD(NA, 1, NKK) & "," & PKD(NA, 2, NKK)
                        Next
                        STRX = STRX & "," & PKD(11, 1, NKK) & "," & PKD(12, 2, NKK) & "," & PKD(13, 1, NKK) & "," & PKD(14, 2, NKK)
                        STRX = STRX & "," & PKD(15, 2, NKK)
                        SW1.WriteLine(STRX)

                        STRX = "　曜日"
                        For NA = 1 To 10
                            STRX = STRX & "," & PKW(NA, 1, NKK) & "," & PKW(NA, 2, NKK)
                        Next
                        STRX = STRX & "," & PKW(11, 1, NKK) & "," & PKW(12, 2, NKK) & "," & PKW(13, 1, NKK) & "," & PKW(14, 2, NKK)
                        STRX = STRX & "," & PKW(15, 2, NKK)
                        SW1.WriteLine(STRX)

                        STRX = "　時"
                        For NA = 1 To 10
                            STRX = STRX & "," & PKH(NA, 1, NKK) & "," & PKH(NA, 2, NKK)
                        Next
                        STRX = STRX & "," & PKH(11, 1, NKK) & "," & PKH(12, 2, NKK) & "," & PKH(13, 1, NKK) & "," & PKH(14, 2, NKK)
                        STRX = STRX & "," & PKH(15, 2, NKK)
                        SW1.WriteLine(STRX)

                        STRX = "　負荷"
                        For NA = 1 To 10
                            STRX = STRX & "," & PKV(NA, 1, NKK) & "," & PKV(NA, 2, NKK)
                        Next
                        STRX = STRX & "," & PKV(11, 1, NKK) & "," & PKV(12, 2, NKK) & "," & PKV(13, 1, NKK) & "," & PKV(14, 2, NKK)
                        STRX = STRX & "," & PKV(15, 2, NKK)
                        SW1.WriteLine(STRX)

                        SW1.WriteLine("月,室内負荷(冷房)昼,夜,室内負荷(暖房)昼,夜, ファン発熱(冷房)昼,夜,ファン発熱(暖房)昼,夜, 外気負荷(冷房)昼,夜,外気負荷(暖房)昼,夜, 空調負荷(冷房)昼,夜,空調負荷(暖房)昼,夜, ﾌｧﾝ風量(冷房)昼,夜,ﾌｧﾝ風量(暖房)昼,夜, ﾌｧﾝ動力(冷房)昼,夜,ﾌｧﾝ動力(暖房)昼,夜, ﾎﾟﾝﾌﾟ流量(冷房)昼,夜,ﾎﾟﾝﾌﾟ流量(暖房)昼,夜, 外気負荷熱交換率(冷房)昼,夜,外気負荷熱交換率(暖房)昼,夜, 全熱交換器動力(冷房)昼,夜,全熱交換器動力(暖房)昼,夜, ﾌｧﾝ未処理(冷房)昼,夜, ﾌｧﾝ未処理(暖房)昼,夜, 空調未処理(冷房)昼,夜, 空調未処理(暖房), 空調能力不足(冷房)昼,夜, 空調能力不足(暖房)昼,夜, 加湿負荷昼,夜")
                        For i = 1 To 12
                            STRX = i
                            For NA = 1 To 10
                                STRX = STRX & "," & MSUM(1, 0, NA, i, NKK) & "," & MSUM(1, 1, NA, i, NKK) & "," & MSUM(2, 0, NA, i, NKK) & "," & MSUM(2, 1, NA, i, NKK)
                            Next
                            ' Slots 11 to 14 are written as positive and negative sums added into
                            ' one figure per day and night. Slot 15 is written only as its
                            ' negative sum, since QHUM is never positive.
                            STRX = STRX & "," & (MSUM(1, 0, 11, i, NKK) + MSUM(2, 0, 11, i, NKK)) & "," & (MSUM(1, 1, 11, i, NKK) + MSUM(2, 1, 11, i, NKK)) & "," & (MSUM(1, 0, 12, i, NKK) + MSUM(2, 0, 12, i, NKK)) & "," & (MSUM(1, 1, 12, i, NKK) + MSUM(2, 1, 12, i, NKK))
                            STRX = STRX & "," & (MSUM(1, 0, 13, i, NKK) + MSUM(2, 0, 13, i, NKK)) & "," & (MSUM(1, 1, 13, i, NKK) + MSUM(2, 1, 13, i, NKK)) & "," & (MSUM(1, 0, 14, i, NKK) + MSUM(2, 0, 14, i, NKK)) & "," & (MSUM(1, 1, 14, i, NKK) + MSUM(2, 1, 14, i, NKK))
                            STRX = STRX & "," & MSUM(2, 0, 15, i, NKK) & "," & MSUM(2, 1, 15, i, NKK)
                            SW1.WriteLine(STRX)
                        Next

                        SW1.WriteLine("月,室内負荷発生時間昼,夜, ファン発熱発生時間昼,夜, 外気負荷発生時間昼,夜, 空調負荷発生時間昼,夜, ﾌｧﾝ風量発生時間昼,夜, ﾌｧﾝ動力生時間昼,夜, ﾎﾟﾝﾌﾟ流量発生時間昼,夜, 外気負荷熱交換率発生時間昼,夜, 外気負荷熱交換率(暖房)昼,夜, 全熱交換器発生時間昼,夜, ﾌｧﾝ未処理発生時間(冷房)昼,夜, 空調未処理発生時間(冷房)昼,夜, 空調未処理発生時間(暖房), 空調能力不足発生時間(冷房)昼,夜, 空調能力不足発生時間(暖房)昼,夜, 加湿負荷発生時間昼,夜")
                        For i = 1 To 12
                            STRX = i
                            For NA = 1 To 10
                                STRX = STRX & "," & MSUM(0, 0, NA, i, NKK) & "," & MSUM(0, 1, NA, i, NKK)
                            Next
                            STRX = STRX & "," & MSUM(0, 0, 11, i, NKK) & "," & MSUM(0, 1, 11, i, NKK) & "," & MSUM(0, 0, 12, i, NKK) & "," & MSUM(0, 1, 12, i, NKK)
                            STRX = STRX & "," & MSUM(0, 0, 13, i, NKK) & "," & MSUM(0, 1, 13, i, NKK) & "," & MSUM(0, 0, 14, i, NKK) & "," & MSUM(0, 1, 14, i, NKK)
                            STRX = STRX & "," & MSUM(0, 0, 15, i, NKK) & "," & MSUM(0, 1, 15, i, NKK)
                            SW1.WriteLine(STRX)
                        Next

                        STRX = "年間"
                        For NA = 1 To 10
                            STRX = STRX & "," & YSUM(1, NA, NKK) & "," & YSUM(2, NA, NKK)
                        Next
                        ' After the one-figure sums for slots 11 to 14, the annual row adds
                        ' YSUM(0, 13) and YSUM(0, 14), the hour counts of capacity excess, before
                        ' the slot 15 sum.
                        STRX = STRX & "," & (YSUM(1, 11, NKK) + YSUM(2, 11, NKK)) & "," & (YSUM(1, 12, NKK) + YSUM(2, 12, NKK)) & "," & (YSUM(1, 13, NKK) + YSUM(2, 13, NKK)) & "," & (YSUM(1, 14, NKK) + YSUM(2, 14, NKK)) & "," & YSUM(0, 13, NKK) & "," & YSUM(0, 14, NKK)
                        STRX = STRX & "," & YSUM(2, 15, NKK)
                        SW1.WriteLine(STRX)

                        SW1.WriteLine("月,日,曜日,時刻,室負荷,ファン発熱,外気負荷,空調負荷,ﾌｧﾝ風量,ﾌｧﾝ動力,ﾎﾟﾝﾌﾟ流量,外気負荷熱交換率,全熱交換器動力,ﾌｧﾝ未処理,冷房未処理,暖房未処理,冷房能力不足,暖房能力不足, 加湿負荷")
                        For i = 1 To 12
                            For j = 1 To 31
                                If TBS(1, 1, j, i, NNCX) > 0 Then
                                    For k = 1 To 24
                                        STRX = TBS(1, k, j, i, NNCX) & "," & TBS(2, k, j, i, NNCX) & "," & TBS(3, k, j, i, NNCX) & "," & TBS(4, k, j, i, NNCX)
                                        For ICH = 1 To 15
                                            STRX = STRX & "," & ADAT(ICH, k, j, i, NKK)
                                        Next
                                        SW1.WriteLine(STRX)
                                    Next
                                End If
                            Next
                        Next
                        SW1.Close()

                        ' KS_<case>_<IS1>.dat keeps the group's three periods in zone-file order:
                        ' four date texts, two RDB values and two RAH values each. The RAH values
                        ' are already converted.
                        SW1 = New System.IO.StreamWriter(ProjectPath & "KS_" & CaseNo & "_" & IS1(NKK) & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
                        For i = 1 To 3
                            For j = 1 To 4
                                SW1.WriteLine(KIKAN(j, i, NNCX))
                            Next
                            For j = 1 To 2
                                SW1.WriteLine(RDB(j, i, NNCX))
                            Next
                            For j = 1 To 2
                                SW1.WriteLine(RAH(j, i, NNCX))
                            Next
                        Next
                        SW1.Close()
                    End If
                Next
            End If
8000:
        Next

        SW3 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW3.WriteLine(CaseNam & " ESUM_空調機器数," & NNNCH)
        SW3.WriteLine(CaseNam & " ESUM_空調計算結果出力," & Date.Now)
        SW3.Close()

        ' KF0 rows follow the calendar of group 1 and show the slot 0 power, ADAT(6) + ADAT(9),
        ' summed over all machines. ETOTAL accumulates the same sums whether or not the file is
        ' written, and it is not reset in this routine.
        If DBF = 1 Or DBF = 3 Then
            SW1 = New System.IO.StreamWriter(ProjectPath & "KF0_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine("月,日,曜日,時刻,電力(kW)")
        End If
        For i = 1 To 12
            For j = 1 To 31
                If TBS(1, 1, j, i, 1) > 0 Then
                    For k = 1 To 24
                        STRX = TBS(1, k, j, i, 1) & "," & TBS(2, k, j, i, 1) & "," & TBS(3, k, j, i, 1) & "," & TBS(4, k, j, i, 1)
                        STRX = STRX & "," & (ADAT(6, k, j, i, 0) + ADAT(9, k, j, i, 0))
                        ETOTAL = ETOTAL + ADAT(6, k, j, i, 0) + ADAT(9, k, j, i, 0)
                        If DBF = 1 Or DBF = 3 Then
                            SW1.WriteLine(STRX)
                        End If
                    Next
                End If
            Next
        Next
        If DBF = 1 Or DBF = 3 Then
            SW1.Close()
        End If

        ' Final aggregation. The form and the cancel check are refreshed only on every tenth
        ' group, counted by NPROG.
        For NNCX = 1 To NNNCH
            NPROG += 1
            If NPROG Mod 10 = 0 Then
                Form1.Visible = True
                Form1.Text = "空調計算　[Cal_ESUM]"
                Form1.TextBox1.Text = CaseNam & " 空調計算結果集計中...  機器No." & NNCX & "/" & NNNCH

                Application.DoEvents()
                If Canceled = True Then
                    Quit_ESUM()
                    Exit Sub
                End If
            End If

            For NKK = 1 To KCNT
                ' Kdaisu receives every machine's PDAT(60) on each group pass. Sizing is already
                ' finished, so the value is the same each time.
                Kdaisu(NKK) = PDAT(60, NKK)
                If PDAT(0, NKK) = NNCX Then
                    For MO = 1 To 12
                        For DY = 1 To 31
                            For kti = 1 To 24
                                ' The group's hours: TBS(1) is set where any of its zones has
                                ' a calculated hour.
                                If TBS(1, kti, DY, MO, NNCX) <> 0 Then
                                    ' AET(0) takes non-negative totals, AET(1) the magnitude of
                                    ' negative ones and AET(2) the power ADAT(6) + ADAT(9). Slot 0
                                    ' sums all machines.
                                    If ADAT(4, kti, DY, MO, NKK) >= 0 Then
                                        AET(0, kti, DY, MO, NKK) = ADAT(4, kti, DY, MO, NKK)
                                        AET(0, kti, DY, MO, 0) = AET(0, kti, DY, MO, 0) + ADAT(4, kti, DY, MO, NKK)
                                    Else
                                        AET(1, kti, DY, MO, NKK) = Math.Abs(ADAT(4, kti, DY, MO, NKK))
                                        AET(1, kti, DY, MO, 0) = AET(1, kti, DY, MO, 0) + Math.Abs(ADAT(4, kti, DY, MO, NKK))
                                    End If
                                    AET(2, kti, DY, MO, NKK) = ADAT(6, kti, DY, MO, NKK) + ADAT(9, kti, DY, MO, NKK)
                                    AET(2, kti, DY, MO, 0) = AET(2, kti, DY, MO, 0) + (ADAT(6, kti, DY, MO, NKK) + ADAT(9, kti, DY, MO, NKK))
                                End If
                            Next
                        Next
                    Next

                    ' Every hour of the year is folded in, not just the group's days; AET stays 0
                    ' on the other days. AET_R adds the machine's figures into slot RN(NKK). The
                    ' _D arrays take hours DTIME(1) to DTIME(2) and the _N arrays take the rest,
                    ' by month and by year.
                    For i = 1 To 12
                        For j = 1 To 31
                            For k = 1 To 24
                                For NA = 0 To 2
                                    AET_R(NA, k, j, i, RN(NKK)) = AET_R(NA, k, j, i, RN(NKK)) + AET(NA, k, j, i, NKK)
                                    If k >= DTIME(1) And k <= DTIME(2) Then
                                        AEM_D(NA, i, NKK) = AEM_D(NA, i, NKK) + AET(NA, k, j, i, NKK)
                                        AEM_D(NA, i, 0) = AEM_D(NA, i, 0) + AET(NA, k, j, i, NKK)
                                        AEY_D(NA, NKK) = AEY_D(NA, NKK) + AET(NA, k, j, i, NKK)
                                        AEY_D(NA, 0) = AEY_D(NA, 0) + AET(NA, k, j, i, NKK)
                                    Else
                                        AEM_N(NA, i, NKK) = AEM_N(NA, i, NKK) + AET(NA, k, j, i, NKK)
                                        AEM_N(NA, i, 0) = AEM_N(NA, i, 0) + AET(NA, k, j, i, NKK)
                                        AEY_N(NA, NKK) = AEY_N(NA, NKK) + AET(NA, k, j, i, NKK)
                                        AEY_N(NA, 0) = AEY_N(NA, 0) + AET(NA, k, j, i, NKK)
                                    End If
                                Next
                            Next
                        Next
                    Next
                End If
            Next
        Next

        ' KUCHO_<case>.dat is written for case 0, or when DBF is 1 or 3. It holds the group and
        ' machine counts, then per machine IS1, PDAT(0) to PDAT(60) with the sized values, the 12
        ' QC values and one line of yearly AEY day and night figures. The last line holds the slot
        ' 0 totals.
        If CaseNo = 0 Or DBF = 1 Or DBF = 3 Then
            SW1 = New System.IO.StreamWriter(ProjectPath & "KUCHO_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(NNNCH)
            SW1.WriteLine(KCNT)
            For i = 1 To KCNT
                SW1.WriteLine(IS1(i))
                For j = 0 To 60
                    SW1.WriteLine(PDAT(j, i))
                Next
                For j = 1 To 12
                    SW1.WriteLine(QC(j, i))
                Next
                SW1.WriteLine(AEY_D(0, i) & "," & AEY_D(1, i) & "," & AEY_D(2, i) & "," & AEY_N(0, i) & "," & AEY_N(1, i) & "," & AEY_N(2, i))
            Next
            SW1.WriteLine(AEY_D(0, 0) & "," & AEY_D(1, 0) & "," & AEY_D(2, 0) & "," & AEY_N(0, 0) & "," & AEY_N(1, 0) & "," & AEY_N(2, 0))
            SW1.Close()
        End If

        ' Cal_Kucho1_<case>.dat keeps only the three sized columns 4, 5 and 60 per machine.
        If DBF = 1 Or DBF = 3 Then
            SW1 = New System.IO.StreamWriter(ProjectPath & "Cal_Kucho1_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            For i = 1 To KCNT
                SW1.WriteLine(PDAT(4, i))
                SW1.WriteLine(PDAT(5, i))
                SW1.WriteLine(PDAT(60, i))
            Next
            SW1.Close()
        End If

        ' Case 0 saves its sized PDAT(4), PDAT(5) and PDAT(60) in Kdat_0. Later cases read these
        ' at load time to replace their own -999 entries in those columns.
        If CaseNo = 0 Then
            ReDim Kdat_0(3, KCNT)
            For i = 1 To KCNT
                Kdat_0(1, i) = PDAT(4, i)
                Kdat_0(2, i) = PDAT(5, i)
                Kdat_0(3, i) = PDAT(60, i)
            Next
        End If

        ' On the normal exit the handler is cleared before leaving, so Err1 is reached only by
        ' errors raised above.
        On Error GoTo 0
        Exit Sub
' The error exit is reached only when DBF is below 2. It closes SR1, logs the error number and
' text with zero point values, and sets ERflg to 1, as the input-check failures do.
Err1:
        SR1.Close()
        Save_Err_Point(HerePath & "Err_Kucho.txt", CaseNam & " Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description, 0, 0)
        ERflg = 1
    End Sub

    ''' <summary>
    ''' Returns the larger value, or A on a tie. It holds fan and pump flows at their lower bound
    ''' and picks the larger peak for FANVMAX.
    ''' </summary>
    Public Function Fmax(ByVal A As Double, ByVal B As Double) As Double
        If A >= B Then Return A Else Return B
    End Function

    ''' <summary>
    ''' Returns the smaller value, or A on a tie. It applies the upper bound to fan and pump flows.
    ''' </summary>
    Public Function Fmin(ByVal A As Double, ByVal B As Double) As Double
        If A <= B Then Return A Else Return B
    End Function

    ''' <summary>
    ''' Division that returns 0 for a zero divisor, so an hour with QOA0 = 0 gets OARATE 0 instead
    ''' of an infinite or undefined rate. In mode 1 that makes XRATE 1, so the hour goes to the
    ''' OARATE = 1 - PDAT(19) branch whenever PDAT(19) is below 1.
    ''' </summary>
    Public Function Fdiv(ByVal A As Double, ByVal B As Double) As Double
        If B = 0 Then Return 0 Else Return A / B
    End Function
End Module
