''' <summary>
''' Hourly heat-source plant simulation for one case: serves Kucho's coil loads system by system.
''' </summary>
Module Netugen
    ''' <summary>
    ''' Reads Cal_Netugen, sizes -999 units in case 0 (later cases take Ndat_0), serves each
    ''' system's hourly loads with its units in order and shares the energies back to the
    ''' air-conditioning units and usage units. Any error sets ERflg = 1, while cancelling calls
    ''' Quit_ESUM without setting it.
    ''' </summary>
    Sub 熱源運転計算()
        ' With DBF of 2 or more no handler is set, so a runtime error reaches the caller
        ' instead of Err_Netugen.txt.
        If DBF < 2 Then
            On Error GoTo Err1
        End If

        Dim i, j, k, m, d, h, n, u, f, ICH, NTMP, NBLK, CHCNT, LCNT, IP, NDN, ICHAR As Integer
        Dim TMPL(,), SYSL(,), UNTL(,) As String
        Dim TMPD(,) As Double
        Dim DX(,) As Double
        Dim NCHR() As Integer
        Dim KLST(,), ULST(,,), NLST(,) As Integer
        Dim PKL(,) As Double
        Dim QL, QR, CAP, Q, E, FR, ELTOT As Double
        Dim EN(1, 6) As Double
        Dim QCOD() As String = {"QC", "QH"}
        Dim PCOD() As String = {"PC", "PH"}

        ' Allocated first, so Main and Syukei find them even when there is no system.
        ReDim NEM_D(1, 6, 12, KCNT), NEM_N(1, 6, 12, KCNT), NEY_D(1, 6, KCNT), NEY_N(1, 6, KCNT)
        ReDim NET_R(1, 6, 24, 31, 12, RCNT)
        ReDim PEM_D(1, 12, KCNT), PEM_N(1, 12, KCNT), PEY_D(1, KCNT), PEY_N(1, KCNT)
        ReDim PET_R(1, 24, 31, 12, RCNT)

        Form1.Visible = True
        Form1.Text = "熱源計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " 熱源計算条件データ読み込み中... "

        Application.DoEvents()
        If Canceled = True Then
            Quit_ESUM()
            Exit Sub
        End If

        ' One value per line, read by position: patterns of 10 lines, systems of 21 and units of
        ' 100. Every line is kept as text so the file can be written back as it was read.
        SR1 = New System.IO.StreamReader(ProjectPath & "Cal_Netugen_" & CaseNo & ".dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        NTMP = Val(SR1.ReadLine)
        NBLK = Val(SR1.ReadLine)
        ReDim TMPL(10, NBLK), TMPD(10, NBLK)
        For i = 1 To NBLK
            For j = 1 To 10
                TMPL(j, i) = SR1.ReadLine
                TMPD(j, i) = Val(TMPL(j, i))
            Next
        Next
        CHCNT = Val(SR1.ReadLine)
        ReDim SYSL(21, CHCNT)
        For i = 1 To CHCNT
            For j = 1 To 21
                SYSL(j, i) = SR1.ReadLine
            Next
        Next
        LCNT = Val(SR1.ReadLine)
        ReDim UNTL(100, LCNT), DX(100, LCNT), NCHR(LCNT)
        For i = 1 To LCNT
            For j = 1 To 100
                UNTL(j, i) = SR1.ReadLine
                DX(j, i) = Val(UNTL(j, i))
            Next
            ' Cases other than 0 replace -999 in lines 11, 31 and 5 with values from Ndat_0,
            ' which only a case 0 run fills (or Main, from NETUGEN_0.dat).
            If CaseNo <> 0 Then
                If DX(11, i) = -999 Then DX(11, i) = Ndat_0(1, i)
                If DX(31, i) = -999 Then DX(31, i) = Ndat_0(2, i)
                If DX(5, i) = -999 Then DX(5, i) = Ndat_0(3, i)
            End If
            NCHR(i) = MachineEfficiency.機器特性(UNTL(2, i))
        Next
        SR1.Close()

        ' KLST(n, system) lists the air-conditioning units (positions in Cal_Kucho), and
        ' ULST(n, mode, system) the heat-source units by position for cooling (0) and heating
        ' (1), taken from their unit numbers. Index 0 holds the count.
        ReDim KLST(KCNT, CHCNT), ULST(LCNT, 1, CHCNT), NLST(1, CHCNT), PKL(1, CHCNT)
        ReDim DTP(1, 24, 31, 12, CHCNT)
        For n = 1 To CHCNT
            Commadata1(SYSL(2, n))
            For j = 1 To DCNT
                KLST(0, n) += 1
                KLST(KLST(0, n), n) = Val(DATA(j))
            Next
            For ICH = 0 To 1
                Commadata1(SYSL(4 + ICH, n))
                For j = 1 To DCNT
                    For u = 1 To LCNT
                        If DX(1, u) = Val(DATA(j)) Then
                            ULST(0, ICH, n) += 1
                            ULST(ULST(0, ICH, n), ICH, n) = u
                            Exit For
                        End If
                    Next
                Next
            Next
            ' DTP keeps the system's hourly cooling (0) and heating (1) loads; PKL their peaks.
            For m = 1 To 12
                For d = 1 To 31
                    For h = 1 To 24
                        For ICH = 0 To 1
                            QL = 0
                            For j = 1 To KLST(0, n)
                                QL += AET(ICH, h, d, m, KLST(j, n))
                            Next
                            DTP(ICH, h, d, m, n) = QL
                            If PKL(ICH, n) < QL Then PKL(ICH, n) = QL
                        Next
                    Next
                Next
            Next
        Next

        ' Case 0 sizes -999 units from the peaks: machines become 1, and a capacity becomes the
        ' system's peak of that mode shared evenly by the units listed for it. Example: a
        ' cooling peak of 40 with two cooling units and 1 machine gives 20.
        If CaseNo = 0 Then
            For n = 1 To CHCNT
                For ICH = 0 To 1
                    For j = 1 To ULST(0, ICH, n)
                        u = ULST(j, ICH, n)
                        If DX(5, u) = -999 Then DX(5, u) = 1
                        If DX(11 + ICH * 20, u) = -999 Then DX(11 + ICH * 20, u) = PKL(ICH, n) / ULST(0, ICH, n) / DX(5, u)
                    Next
                Next
            Next
        End If

        SW3 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW3.WriteLine(CaseNam & " ESUM_熱源系統数," & CHCNT)
        SW3.WriteLine(CaseNam & " ESUM_熱源運転計算," & Date.Now)
        SW3.Close()

        ELTOT = 0
        For n = 1 To CHCNT
            Form1.Visible = True
            Form1.Text = "熱源計算　[Cal_ESUM]"
            Form1.TextBox1.Text = CaseNam & " 熱源運転計算中...  系統No." & n & "/" & CHCNT

            Application.DoEvents()
            If Canceled = True Then
                Quit_ESUM()
                Exit Sub
            End If

            ' The system's temperature pattern, found by its number; none found gives zeros.
            IP = 0
            For i = 1 To NBLK
                If TMPD(1, i) = Val(SYSL(3, n)) Then IP = i
            Next

            For m = 1 To 12
                For d = 1 To 31
                    For h = 1 To 24
                        If DTP(0, h, d, m, n) = 0 And DTP(1, h, d, m, n) = 0 Then Continue For
                        If h >= DTIME(1) And h <= DTIME(2) Then
                            NDN = 0
                        Else
                            NDN = 1
                        End If
                        DBO = GDB(h, d, m)
                        XGO = GAH(h, d, m)
                        HOO = AirCond.GetPsychrometricValue("EDX", DBO, XGO)
                        WBO = AirCond.GetPsychrometricValue("WDX", DBO, XGO)
                        TC = TMPD(2, IP)
                        TI = TMPD(3, IP)
                        TH = TMPD(4, IP)
                        TD = TMPD(5, IP)
                        TW = TMPD(6, IP)
                        TS = TMPD(7, IP)
                        If TW = -999 Then TW = MachineEfficiency.冷却塔出口温度(h, d, m)

                        ' Mode 0 is cooling (lines 11 to 14, "QC" and "PC"), mode 1 heating
                        ' (lines 31 to 34, "QH" and "PH"). Each unit takes up to capacity
                        ' times machines; a load past the last unit is left unserved.
                        For ICH = 0 To 1
                            QL = DTP(ICH, h, d, m, n)
                            If QL = 0 Then Continue For
                            ReDim EN(1, 6)
                            QR = QL
                            For j = 1 To ULST(0, ICH, n)
                                If QR <= 0 Then Exit For
                                u = ULST(j, ICH, n)
                                CAP = DX(11 + ICH * 20, u) * DX(5, u)
                                If CAP <= 0 Then Continue For
                                Q = Kucho.Fmin(QR, CAP)
                                XXQ = Q / CAP
                                ICHAR = NCHR(u)
                                f = DX(12 + ICH * 20, u)
                                EN(0, f) += Q * DX(13 + ICH * 20, u) * MachineEfficiency.機器効率(ICHAR, QCOD(ICH), h, d, m)
                                EN(1, 1) += Q * DX(14 + ICH * 20, u) * MachineEfficiency.機器効率(ICHAR, PCOD(ICH), h, d, m)
                                QR -= Q
                            Next
                            ELTOT += EN(0, 1) + EN(1, 1)

                            ' Each unit's share follows its own coil load. Example: 30 of 40
                            ' takes three quarters.
                            For j = 1 To KLST(0, n)
                                k = KLST(j, n)
                                FR = AET(ICH, h, d, m, k) / QL
                                If FR = 0 Then Continue For
                                For i = 0 To 1
                                    For f = 1 To 6
                                        E = EN(i, f) * FR
                                        If E = 0 Then Continue For
                                        NET_R(i, f, h, d, m, RN(k)) += E
                                        If NDN = 0 Then
                                            NEM_D(i, f, m, k) += E
                                            NEY_D(i, f, k) += E
                                        Else
                                            NEM_N(i, f, m, k) += E
                                            NEY_N(i, f, k) += E
                                        End If
                                    Next
                                Next
                            Next
                        Next

                        ' Pumps: each unit's water flow times line 6 while cooling (ADAT(4) >=
                        ' 0) or line 7 while heating, in kWh.
                        For j = 1 To KLST(0, n)
                            k = KLST(j, n)
                            If ADAT(7, h, d, m, k) = 0 Then Continue For
                            If ADAT(4, h, d, m, k) >= 0 Then ICH = 0 Else ICH = 1
                            E = ADAT(7, h, d, m, k) * Val(SYSL(6 + ICH, n))
                            ELTOT += E
                            PET_R(ICH, h, d, m, RN(k)) += E
                            If NDN = 0 Then
                                PEM_D(ICH, m, k) += E
                                PEY_D(ICH, k) += E
                            Else
                                PEM_N(ICH, m, k) += E
                                PEY_N(ICH, k) += E
                            End If
                        Next
                    Next
                Next
            Next
        Next

        ' Electricity, pumps included, counts toward the transformer load.
        If TRNS = 1 Then
            ETOTAL = ETOTAL + ELTOT
        End If

        SW3 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW3.WriteLine(CaseNam & " ESUM_熱源計算結果出力," & Date.Now)
        SW3.Close()

        ' Case 0 writes this file even without debug output, in the input's layout with the
        ' sized values in place; Main reads NETUGEN_0.dat back when a run starts at a later case.
        If CaseNo = 0 Or DBF = 1 Or DBF = 3 Then
            SW1 = New System.IO.StreamWriter(ProjectPath & "NETUGEN_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(NTMP)
            SW1.WriteLine(NBLK)
            For i = 1 To NBLK
                For j = 1 To 10
                    SW1.WriteLine(TMPL(j, i))
                Next
            Next
            SW1.WriteLine(CHCNT)
            For i = 1 To CHCNT
                For j = 1 To 21
                    SW1.WriteLine(SYSL(j, i))
                Next
            Next
            SW1.WriteLine(LCNT)
            For i = 1 To LCNT
                UNTL(5, i) = DX(5, i)
                UNTL(11, i) = DX(11, i)
                UNTL(31, i) = DX(31, i)
                For j = 1 To 100
                    SW1.WriteLine(UNTL(j, i))
                Next
            Next
            SW1.Close()
        End If

        ' Case 0 keeps its sized capacities and machines here, the twin of Kdat_0.
        If CaseNo = 0 Then
            ReDim Ndat_0(3, LCNT)
            For i = 1 To LCNT
                Ndat_0(1, i) = DX(11, i)
                Ndat_0(2, i) = DX(31, i)
                Ndat_0(3, i) = DX(5, i)
            Next
        End If

        ' The handler is switched off before leaving, so Err1 is reached only through an
        ' error.
        On Error GoTo 0
        Exit Sub
Err1:
        Save_Err_Point(HerePath & "Err_Netugen.txt", CaseNam & " Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description, 0, 0)
        ERflg = 1
    End Sub
End Module
