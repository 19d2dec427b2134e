' Sums a year of hourly, per-room energy results into yearly converted totals for eleven use
' categories and writes them to a case file. The one procedure first sorts each room into a class
' by its TEIKI text. It then walks month, day and hour, and for each hour totals every room's
' consumption by fuel and category into three accumulators: all rooms, rooms with empty TEIKI, and
' rooms with empty or "－" TEIKI. Those hourly totals are converted with a time-of-day electricity
' factor and fixed fuel factors and added to yearly sums. It reads shared module-level arrays and
' settings, reports progress and cancellation through Form1, and, when DBF is below 2, logs
' failures and sets ERflg.
Option Strict Off
Option Explicit On

Module Syukei
    Public Sub エネルギー使用量集計()
        'エネルギー使用量集計

        If DBF < 2 Then On Error GoTo ERR_PATCH

        ' With one As clause in VB.NET, all seven names are Integer. M is the month 1-12, D the
        ' month's slot from Cal_Month, i the day, H the hour and IR the room.
        Dim M, D, H, IR, i, j, k As Integer
        ' Correction factor per fuel (1-6) and month (1-12), read as IBC(fuel, M). It is refilled
        ' from Bhosei, or set to 1, for each room before that room's terms are added.
        Dim IBC(6, 12) As Double
        Dim SRE(6, 24, 31, 12, 11) As Double
        ' Yearly converted totals per category 1-11, with index 0 unused. SEM sums all rooms, SER
        ' only rooms with IEI = 1, and SEW rooms with IEI = 1 or 2. The three are written as the
        ' three output lines in that order.
        Dim SEM(11) As Double
        Dim SER(11) As Double
        Dim SEW(11) As Double
        ' Room class, indexed 1 to RCNT: 1 for empty TEIKI, 2 for "－", 0 for any other text. It
        ' decides both the correction factor and which accumulators a room feeds.
        Dim IEI(RCNT) As Integer

        ' Shows the progress window and yields to the message loop, so the label repaints and a
        ' cancel request can set Canceled before the long loops start.
        Form1.Visible = True
        Form1.Text = "エネルギー集計　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " 設備別エネルギー集計中... "
        System.Windows.Forms.Application.DoEvents()
        ' On cancel, Quit_ESUM runs and the sub returns before the SENE_ file is opened, so an
        ' earlier file for this case is not touched.
        If Canceled Then
            Quit_ESUM()
            Exit Sub
        End If

        ' The IBC values set in this pass are refilled per room inside the hour loop, so what this
        ' pass carries forward is IEI.
        For IR = 1 To RCNT

            If TEIKI(IR) = "" Or TEIKI(IR) = "－" Then
                For j = 1 To 6
                    For k = 1 To 12
                        IBC(j, k) = Bhosei(j, k)
                    Next
                Next
            Else
                For j = 1 To 6
                    For k = 1 To 12
                        IBC(j, k) = 1
                    Next
                Next
            End If
            ' Empty TEIKI gives class 1 and "－" gives class 2. Any other text gives class 0, which
            ' also means factor 1 in the hour loop.
            If TEIKI(IR) = "" Then
                IEI(IR) = 1
            Else
                If TEIKI(IR) = "－" Then
                    IEI(IR) = 2
                Else
                    IEI(IR) = 0
                End If
            End If

        Next

        ' Progress and cancellation are checked once per month, so a cancel takes effect at the
        ' next month boundary.
        For M = 1 To 12

            ' D is the month's index into the fourth dimension of the per-hour result arrays. M
            ' still selects the correction and electricity factors.
            D = Cal_Month(M)

            Form1.Visible = True
            Form1.Text = "エネルギー集計　[Cal_ESUM]"
            Form1.TextBox1.Text = CaseNam & " 設備別エネルギー集計中... " & M & "/12"
            System.Windows.Forms.Application.DoEvents()
            If Canceled Then
                Quit_ESUM()
                Exit Sub
            End If

            ' Day indices 1 to 31 are visited for every month, whatever the month's length.
            For i = 1 To 31

                For H = 1 To 24

                    ' Each array is declared with bounds, so a new zeroed array is created on
                    ' every pass. They hold one hour's totals over rooms, laid out as (fuel 1-6,
                    ' category 1-11). RS takes every room, RW only IEI = 1, and RO IEI = 1 or 2.
                    Dim ESR_RS(6, 11), ESR_RW(6, 11), ESR_RO(6, 11) As Double
                    For IR = 1 To RCNT

                        ' Rooms of class 1 or 2 get the monthly Bhosei factors. Class 0 rooms are
                        ' counted uncorrected with factor 1.
                        If IEI(IR) = 1 Or IEI(IR) = 2 Then
                            For j = 1 To 6
                                For k = 1 To 12
                                    IBC(j, k) = Bhosei(j, k)
                                Next
                            Next
                        Else
                            For j = 1 To 6
                                For k = 1 To 12
                                    IBC(j, k) = 1
                                Next
                            Next
                        End If

                        ' Category 1 is the per-fuel total. For electricity, AET_R(2), both PET_R
                        ' terms and NET_R all add in; other fuels take only their two NET_R terms.
                        ' Each fuel uses its own factor IBC(fuel, M).
                        ESR_RS(1, 1) = ESR_RS(1, 1) + (AET_R(2, H, i, D, IR) + PET_R(0, H, i, D, IR) + PET_R(1, H, i, D, IR) + NET_R(0, 1, H, i, D, IR) + NET_R(1, 1, H, i, D, IR)) * IBC(1, M)              '電力（厨房動力共用分を含む）
                        ESR_RS(2, 1) = ESR_RS(2, 1) + (NET_R(0, 2, H, i, D, IR) + NET_R(1, 2, H, i, D, IR)) * IBC(2, M)                                                                      '都市ガス
                        ESR_RS(3, 1) = ESR_RS(3, 1) + (NET_R(0, 3, H, i, D, IR) + NET_R(1, 3, H, i, D, IR)) * IBC(3, M)                                                                      'Ａ重油
                        ESR_RS(4, 1) = ESR_RS(4, 1) + (NET_R(0, 4, H, i, D, IR) + NET_R(1, 4, H, i, D, IR)) * IBC(4, M)                                                                      '液化石油ガス
                        ESR_RS(5, 1) = ESR_RS(5, 1) + (NET_R(0, 5, H, i, D, IR) + NET_R(1, 5, H, i, D, IR)) * IBC(5, M)                                                                      '液化天然ガス
                        ESR_RS(6, 1) = ESR_RS(6, 1) + (NET_R(0, 6, H, i, D, IR) + NET_R(1, 6, H, i, D, IR)) * IBC(6, M)                                                                      '灯油
                        ' Category 2 is LGT_R plus CON_R, and categories 10 and 11 record those
                        ' two parts separately, so for each hour category 2 equals 10 plus 11.
                        ESR_RS(1, 2) = ESR_RS(1, 2) + (LGT_R(H, i, D, IR) + CON_R(H, i, D, IR)) * IBC(1, M)
                        ESR_RS(1, 10) = ESR_RS(1, 10) + (LGT_R(H, i, D, IR)) * IBC(1, M)
                        ESR_RS(1, 11) = ESR_RS(1, 11) + (CON_R(H, i, D, IR)) * IBC(1, M)
                        ' Category 3 carries KAN_R under electricity only.
                        ESR_RS(1, 3) = ESR_RS(1, 3) + (KAN_R(H, i, D, IR)) * IBC(1, M)
                        ' Category 4 has no term for fuel 4, so slot (4, 4) stays zero.
                        ESR_RS(1, 4) = ESR_RS(1, 4) + KYU_R(1, H, i, D, IR) * IBC(1, M)                                                                                                      '電力給湯器電力消費量
                        ESR_RS(2, 4) = ESR_RS(2, 4) + KYU_R(2, H, i, D, IR) * IBC(2, M)                                                                                                      '都市ガス給湯器ガス消費量
                        ESR_RS(3, 4) = ESR_RS(3, 4) + KYU_R(3, H, i, D, IR) * IBC(3, M)                                                                                                      '重油給湯器重油消費量
                        ESR_RS(5, 4) = ESR_RS(5, 4) + KYU_R(5, H, i, D, IR) * IBC(5, M)                                                                                                      'ＬＰＧ給湯器ＬＰＧ消費量
                        ESR_RS(6, 4) = ESR_RS(6, 4) + KYU_R(6, H, i, D, IR) * IBC(6, M)                                                                                                      '灯油給湯器灯油消費量
                        ' Category 5 has only electricity and fuel 2 terms.
                        ESR_RS(1, 5) = ESR_RS(1, 5) + CHO_R(1, H, i, D, IR) * IBC(1, M)                                                                                              '電力蓄熱器消費量
                        ESR_RS(2, 5) = ESR_RS(2, 5) + CHO_R(2, H, i, D, IR) * IBC(2, M)                                                                                              '都市ガス蓄熱器消費量
                        ESR_RS(1, 6) = ESR_RS(1, 6) + REI_R(H, i, D, IR) * IBC(1, M)                                                                                                 '冷蔵庫消費量
                        ' Categories 7-9 read the shared index-0 series, not a per-room one, so
                        ' the same hourly value is added once per room, scaled by that room's
                        ' Yrate. For example, two rooms with Yrate 0.4 and 0.6 and factor 1
                        ' together add the value exactly once.
                        ESR_RS(1, 7) = ESR_RS(1, 7) + ELV(H, i, D, 0) * IBC(1, M) * Yrate(IR)                                                                                            '電気量（単位：kWh）
                        ESR_RS(1, 8) = ESR_RS(1, 8) + HAI(H, i, D, 0) * IBC(1, M) * Yrate(IR)
                        ESR_RS(1, 9) = ESR_RS(1, 9) + (JHN(H, i, D, 0) + TRS(H, i, D, 0)) * IBC(1, M) * Yrate(IR)

                        ' Same terms as above, added only for rooms with empty TEIKI.
                        If IEI(IR) = 1 Then

                            ESR_RW(1, 1) = ESR_RW(1, 1) + (AET_R(2, H, i, D, IR) + PET_R(0, H, i, D, IR) + PET_R(1, H, i, D, IR) + NET_R(0, 1, H, i, D, IR) + NET_R(1, 1, H, i, D, IR)) * IBC(1, M)    '電力（厨房動力共用分を含む）
                            ESR_RW(2, 1) = ESR_RW(2, 1) + (NET_R(0, 2, H, i, D, IR) + NET_R(1, 2, H, i, D, IR)) * IBC(2, M)                                                                      '都市ガス
                            ESR_RW(3, 1) = ESR_RW(3, 1) + (NET_R(0, 3, H, i, D, IR) + NET_R(1, 3, H, i, D, IR)) * IBC(3, M)                                                                      'Ａ重油
                            ESR_RW(4, 1) = ESR_RW(4, 1) + (NET_R(0, 4, H, i, D, IR) + NET_R(1, 4, H, i, D, IR)) * IBC(4, M)                                                                      '液化石油ガス
                            ESR_RW(5, 1) = ESR_RW(5, 1) + (NET_R(0, 5, H, i, D, IR) + NET_R(1, 5, H, i, D, IR)) * IBC(5, M)                                                                      '液化天然ガス
                            ESR_RW(6, 1) = ESR_RW(6, 1) + (NET_R(0, 6, H, i, D, IR) + NET_R(1, 6, H, i, D, IR)) * IBC(6, M)                                                                      '灯油
                            ESR_RW(1, 2) = ESR_RW(1, 2) + (LGT_R(H, i, D, IR) + CON_R(H, i, D, IR)) * IBC(1, M)
                            ESR_RW(1, 10) = ESR_RW(1, 10) + (LGT_R(H, i, D, IR)) * IBC(1, M)
                            ESR_RW(1, 11) = ESR_RW(1, 11) + (CON_R(H, i, D, IR)) * IBC(1, M)
                            ESR_RW(1, 3) = ESR_RW(1, 3) + (KAN_R(H, i, D, IR)) * IBC(1, M)
                            ESR_RW(1, 4) = ESR_RW(1, 4) + KYU_R(1, H, i, D, IR) * IBC(1, M)                                                                                                      '電力給湯器電力消費量
                            ESR_RW(2, 4) = ESR_RW(2, 4) + KYU_R(2, H, i, D, IR) * IBC(2, M)                                                                                                      '都市ガス給湯器ガス消費量
                            ESR_RW(3, 4) = ESR_RW(3, 4) + KYU_R(3, H, i, D, IR) * IBC(3, M)                                                                                                      '重油給湯器重油消費量
                            ESR_RW(5, 4) = ESR_RW(5, 4) + KYU_R(5, H, i, D, IR) * IBC(5, M)                                                                                                      'ＬＰＧ給湯器ＬＰＧ消費量
                            ESR_RW(6, 4) = ESR_RW(6, 4) + KYU_R(6, H, i, D, IR) * IBC(6, M)                                                                                                      '灯油給湯器灯油消費量
                            ESR_RW(1, 5) = ESR_RW(1, 5) + CHO_R(1, H, i, D, IR) * IBC(1, M)                                                                                              '電力蓄熱器消費量
                            ESR_RW(2, 5) = ESR_RW(2, 5) + CHO_R(2, H, i, D, IR) * IBC(2, M)                                                                                              '都市ガス蓄熱器消費量
                            ESR_RW(1, 6) = ESR_RW(1, 6) + REI_R(H, i, D, IR) * IBC(1, M)                                                                                                 '冷蔵庫消費量
                            ESR_RW(1, 7) = ESR_RW(1, 7) + ELV(H, i, D, 0) * IBC(1, M) * Yrate(IR)                                                                                            '電気量（単位：kWh）
                            ESR_RW(1, 8) = ESR_RW(1, 8) + HAI(H, i, D, 0) * IBC(1, M) * Yrate(IR)
                            ESR_RW(1, 9) = ESR_RW(1, 9) + (JHN(H, i, D, 0) + TRS(H, i, D, 0)) * IBC(1, M) * Yrate(IR)
                        End If

                        ' Same terms again, for rooms with empty or "－" TEIKI. Class 0 rooms reach
                        ' only ESR_RS.
                        If IEI(IR) = 1 Or IEI(IR) = 2 Then

                            ESR_RO(1, 1) = ESR_RO(1, 1) + (AET_R(2, H, i, D, IR) + PET_R(0, H, i, D, IR) + PET_R(1, H, i, D, IR) + NET_R(0, 1, H, i, D, IR) + NET_R(1, 1, H, i, D, IR)) * IBC(1, M)    '電力（厨房動力共用分を含む）
                            ESR_RO(2, 1) = ESR_RO(2, 1) + (NET_R(0, 2, H, i, D, IR) + NET_R(1, 2, H, i, D, IR)) * IBC(2, M)                                                                      '都市ガス
                            ESR_RO(3, 1) = ESR_RO(3, 1) + (NET_R(0, 3, H, i, D, IR) + NET_R(1, 3, H, i, D, IR)) * IBC(3, M)                                                                      'Ａ重油
                            ESR_RO(4, 1) = ESR_RO(4, 1) + (NET_R(0, 4, H, i, D, IR) + NET_R(1, 4, H, i, D, IR)) * IBC(4, M)                                                                      '液化石油ガス
                            ESR_RO(5, 1) = ESR_RO(5, 1) + (NET_R(0, 5, H, i, D, IR) + NET_R(1, 5, H, i, D, IR)) * IBC(5, M)                                                                      '液化天然ガス
                            ESR_RO(6, 1) = ESR_RO(6, 1) + (NET_R(0, 6, H, i, D, IR) + NET_R(1, 6, H, i, D, IR)) * IBC(6, M)                                                                      '灯油
                            ESR_RO(1, 2) = ESR_RO(1, 2) + (LGT_R(H, i, D, IR) + CON_R(H, i, D, IR)) * IBC(1, M)
                            ESR_RO(1, 10) = ESR_RO(1, 10) + (LGT_R(H, i, D, IR)) * IBC(1, M)
                            ESR_RO(1, 11) = ESR_RO(1, 11) + (CON_R(H, i, D, IR)) * IBC(1, M)
                            ESR_RO(1, 3) = ESR_RO(1, 3) + (KAN_R(H, i, D, IR)) * IBC(1, M)
                            ESR_RO(1, 4) = ESR_RO(1, 4) + KYU_R(1, H, i, D, IR) * IBC(1, M)                                                                                                      '電力給湯器電力消費量
                            ESR_RO(2, 4) = ESR_RO(2, 4) + KYU_R(2, H, i, D, IR) * IBC(2, M)                                                                                                      '都市ガス給湯器ガス消費量
                            ESR_RO(3, 4) = ESR_RO(3, 4) + KYU_R(3, H, i, D, IR) * IBC(3, M)                                                                                                      '重油給湯器重油消費量
                            ESR_RO(5, 4) = ESR_RO(5, 4) + KYU_R(5, H, i, D, IR) * IBC(5, M)                                                                                                      'ＬＰＧ給湯器ＬＰＧ消費量
                            ESR_RO(6, 4) = ESR_RO(6, 4) + KYU_R(6, H, i, D, IR) * IBC(6, M)                                                                                                      '灯油給湯器灯油消費量
                            ESR_RO(1, 5) = ESR_RO(1, 5) + CHO_R(1, H, i, D, IR) * IBC(1, M)                                                                                              '電力蓄熱器消費量
                            ESR_RO(2, 5) = ESR_RO(2, 5) + CHO_R(2, H, i, D, IR) * IBC(2, M)                                                                                              '都市ガス蓄熱器消費量
                            ESR_RO(1, 6) = ESR_RO(1, 6) + REI_R(H, i, D, IR) * IBC(1, M)                                                                                                 '冷蔵庫消費量
                            ESR_RO(1, 7) = ESR_RO(1, 7) + ELV(H, i, D, 0) * IBC(1, M) * Yrate(IR)                                                                                            '電気量（単位：kWh）
                            ESR_RO(1, 8) = ESR_RO(1, 8) + HAI(H, i, D, 0) * IBC(1, M) * Yrate(IR)
                            ESR_RO(1, 9) = ESR_RO(1, 9) + (JHN(H, i, D, 0) + TRS(H, i, D, 0)) * IBC(1, M) * Yrate(IR)
                        End If

                    Next

                    SRE(1, H, i, D, 1) = ESR_RS(1, 1)
                    SRE(2, H, i, D, 1) = ESR_RS(2, 1)
                    SRE(3, H, i, D, 1) = ESR_RS(3, 1)
                    SRE(4, H, i, D, 1) = ESR_RS(4, 1)
                    SRE(5, H, i, D, 1) = ESR_RS(5, 1)
                    SRE(6, H, i, D, 1) = ESR_RS(6, 1)
                    SRE(1, H, i, D, 2) = ESR_RS(1, 2)
                    SRE(1, H, i, D, 10) = ESR_RS(1, 10)
                    SRE(1, H, i, D, 11) = ESR_RS(1, 11)
                    SRE(1, H, i, D, 3) = ESR_RS(1, 3)
                    SRE(1, H, i, D, 4) = ESR_RS(1, 4)
                    SRE(2, H, i, D, 4) = ESR_RS(2, 4)
                    SRE(3, H, i, D, 4) = ESR_RS(3, 4)
                    SRE(5, H, i, D, 4) = ESR_RS(5, 4)
                    SRE(6, H, i, D, 4) = ESR_RS(6, 4)
                    SRE(1, H, i, D, 5) = ESR_RS(1, 5)
                    SRE(2, H, i, D, 5) = ESR_RS(2, 5)
                    SRE(1, H, i, D, 6) = ESR_RS(1, 6)
                    SRE(1, H, i, D, 7) = ESR_RS(1, 7)
                    SRE(1, H, i, D, 8) = ESR_RS(1, 8)
                    SRE(1, H, i, D, 9) = ESR_RS(1, 9)

                    ' Converts this hour's totals for each category and adds them to the yearly
                    ' sums. Electricity (fuel 1) takes a time-dependent factor; the other fuels
                    ' take fixed ones.
                    For j = 1 To 11

                        ' Hours DTIME(1) through DTIME(2), inclusive at both ends, use the monthly
                        ' factor ELE_M(M); all other hours use ELE_N. With DTIME = 8 and 22, hours
                        ' 8 and 22 take ELE_M(M), while hours 7 and 23 take ELE_N.
                        If H >= DTIME(1) And H <= DTIME(2) Then
                            SEM(j) = SEM(j) + ESR_RS(1, j) * ELE_M(M)
                            SER(j) = SER(j) + ESR_RW(1, j) * ELE_M(M)
                            SEW(j) = SEW(j) + ESR_RO(1, j) * ELE_M(M)
                        Else
                            SEM(j) = SEM(j) + ESR_RS(1, j) * ELE_N
                            SER(j) = SER(j) + ESR_RW(1, j) * ELE_N
                            SEW(j) = SEW(j) + ESR_RO(1, j) * ELE_N
                        End If

                        ' Fuel 2 uses GAS(1), fuel 3 OIL(1), and fuels 4, 5 and 6 all share DHC.
                        ' For example, with ESR_RS(1,1) = 10 and ESR_RS(2,1) = 5 in an hour inside
                        ' the DTIME window, SEM(1) grows by 10 × ELE_M(M) + 5 × GAS(1).
                        SEM(j) = SEM(j) + ESR_RS(2, j) * GAS(1) + ESR_RS(3, j) * OIL(1) + ESR_RS(4, j) * DHC + ESR_RS(5, j) * DHC + ESR_RS(6, j) * DHC
                        SER(j) = SER(j) + ESR_RW(2, j) * GAS(1) + ESR_RW(3, j) * OIL(1) + ESR_RW(4, j) * DHC + ESR_RW(5, j) * DHC + ESR_RW(6, j) * DHC
                        SEW(j) = SEW(j) + ESR_RO(2, j) * GAS(1) + ESR_RO(3, j) * OIL(1) + ESR_RO(4, j) * DHC + ESR_RO(5, j) * DHC + ESR_RO(6, j) * DHC

                    Next

                Next

            Next

        Next

        ' Creates or overwrites SENE_<CaseNo>.dat under ProjectPath in Shift-JIS. This is reached
        ' only when all twelve months ran without cancellation.
        SW1 = New System.IO.StreamWriter(ProjectPath & "SENE_" & CaseNo & ".dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
        ' Each line holds the eleven category totals in index order 1 to 11, comma separated: line
        ' one is SEM, line two SER, line three SEW. The & operator turns each Double into text
        ' using the current culture's format.
        SW1.WriteLine(SEM(1) & "," & SEM(2) & "," & SEM(3) & "," & SEM(4) & "," & SEM(5) & "," & SEM(6) & "," & SEM(7) & "," & SEM(8) & "," & SEM(9) & "," & SEM(10) & "," & SEM(11))
        SW1.WriteLine(SER(1) & "," & SER(2) & "," & SER(3) & "," & SER(4) & "," & SER(5) & "," & SER(6) & "," & SER(7) & "," & SER(8) & "," & SER(9) & "," & SER(10) & "," & SER(11))
        SW1.WriteLine(SEW(1) & "," & SEW(2) & "," & SEW(3) & "," & SEW(4) & "," & SEW(5) & "," & SEW(6) & "," & SEW(7) & "," & SEW(8) & "," & SEW(9) & "," & SEW(10) & "," & SEW(11))
        SW1.Close()

        ' Resets error handling and returns, so a normal run never falls into ERR_PATCH.
        On Error GoTo 0
        Exit Sub

' Reached only when the handler was armed. The SENE_ file may be missing or partly written at this
' point.
ERR_PATCH:
        ' Appends one comma-separated record to Err_Syukei.txt in HerePath, creating the file if
        ' absent. The record carries the error number and description and ends with two zero
        ' fields.
        SW2 = New System.IO.StreamWriter(HerePath & "Err_Syukei.txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW2.WriteLine("集計," & "エネルギー使用量集計," & "Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description & ",0,0")
        SW2.Close()
        ' ERflg = 1 tells the caller of the failure, since the sub itself returns normally after
        ' logging.
        ERflg = 1

    End Sub

End Module
