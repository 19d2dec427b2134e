''' <summary>
''' Holds the shared state of an energy-use calculation and drives it in a fixed order.
''' RunCalculation reads the command line and Cal_Joken.dat into module fields. For each case it
''' then calls the load, air-conditioning, heat-source, hot-water and other equipment routines,
''' checking ERflg after every call and stopping on any nonzero value. Case number 0 sums the public
''' monthly and yearly result arrays into per-category totals and writes correction factors to
''' B_HOSEI.dat; any other case reads that file back before the final aggregation. Helper routines
''' split comma lists into DATA, round values and map loop months to calendar months according to
''' Yflg.
''' </summary>
Module Main
    ''' <summary>
    ''' Checked after each Application.DoEvents call in RunCalculation; when True the run stops
    ''' through Quit_ESUM.
    ''' </summary>
    Public Canceled As Boolean = False
    ''' <summary>
    ''' DBF comes from DATA(1) of the command line: 2 or 3 selects a fixed working folder, any other
    ''' value selects the executable's folder, and below 2 enables the error trap in the correction
    ''' step. CaseCount is the number of entries in CaseNum and CaseName.
    ''' </summary>
    Public DBF, CaseCount As Integer
    ''' <summary>
    ''' Filled from index 1; index 0 is left unused. A nonzero CaseNum(1) is what triggers reading
    ''' KUCHO_0.dat and NETUGEN_0.dat.
    ''' </summary>
    Public CaseNum() As Integer
    Public CaseName() As String
    ''' <summary>
    ''' The case currently being processed; CaseNo = 0 selects computing the correction factors
    ''' rather than reading them.
    ''' </summary>
    Public CaseNo As Integer
    Public CaseNam As String
    ''' <summary>
    ''' One set of readers and writers is reused for every file opened in this module, and Quit_ESUM
    ''' closes all six.
    ''' </summary>
    Public SR1, SR2, SR3 As System.IO.StreamReader
    Public SW1, SW2, SW3 As System.IO.StreamWriter
    ''' <summary>
    ''' ProjectPath is joined directly to file names such as TimeStamp.csv, so the value read from
    ''' Cal_Joken.dat must already end with a path separator; HerePath gets its trailing backslash
    ''' added in code.
    ''' </summary>
    Public HerePath, ProjectPath, KishoPath, CopFile, CdpFile As String
    ''' <summary>
    ''' Yflg = 1 makes Cal_Month and Cal_MonthB shift months by three.
    ''' </summary>
    Public Yflg, NEN, KNEN As Integer
    Public KW, MJ, KG, ELE_A, ELE_D, ELE_N, CGS, DHC, GENYU, CO2_E_D, CO2_E_N, CO2_G, CO2_O, CO2_D As Double
    Public YUKA, YUKA1, YUKA2 As Double 'ESUM2用 YUKA-面積 YUKA1-エリア内部 YUKA2-外周（南北又は東西）
    ''' <summary>
    ''' Entries 1..RCNT pair with TEIKI entries. Yrate(0) is read separately and scales the index-0
    ''' elevator, ventilation, water and transformer totals in the correction step.
    ''' </summary>
    Public Yrate() As Double
    Public DTIME(2) As Integer
    ''' <summary>
    ''' Only GAS(1) and OIL(1) are set here; ELE_M(1..12) holds twelve monthly values read from
    ''' Cal_Joken.dat.
    ''' </summary>
    Public GAS(2), OIL(2), ELE_M(12) As Double
    Public GDB(24, 31, 12), GAH(24, 31, 12), DBO, XGO, HOO, WBO, DBR, XGR, HOR, WBR As Double
    Public WBL(7), CTI(7) As Double
    Public CTO(7, 7) As String
    Public NCHRMC() As Integer
    Public Mcnt As Integer
    Public Mcode() As String
    Public QQ1(,,) As String
    Public QQ(,,,) As String
    Public PP(,,,) As String
    Public XX(,,,) As String
    Public PP1(,,) As String
    ''' <summary>
    ''' Indexed (category 1..6, loop month 1..12). It is computed in case 0 or read from B_HOSEI.dat
    ''' as 72 lines, category-major.
    ''' </summary>
    Public Bhosei(6, 12) As Double
    Public TC, TH, TI, TW, TD, TS, TA As Double
    Public XA, HA, WA As Double
    Public XXQ, XXE As Double
    ''' <summary>
    ''' KCNT is read from KUCHO_0.dat and also bounds the air-conditioning loop in the correction
    ''' step.
    ''' </summary>
    Public BCNT, ZCNT, RCNT, KCNT As Integer
    Public TEIKI() As String
    Public GFLG, TRNS As Integer
    Public BN(), ZN(), FN(), RN() As Integer
    Public TDAT(,,,,) As Double
    Public Fcnt() As Integer
    Public ADAT(,,,,) As Double
    Public KIKAN(,,) As String
    Public RDB(,,), RAH(,,) As Double
    Public DTP(,,,,) As Double
    Public Kdaisu() As Integer
    ''' <summary>
    ''' Row i keeps LX(4), LX(5) and LX(60) of KUCHO_0.dat entry i in slots 1..3; slot 0 and column
    ''' 0 stay unused.
    ''' </summary>
    Public Kdat_0(,) As Double
    ''' <summary>
    ''' Row i keeps DX(11), DX(31) and DX(5) of NETUGEN_0.dat entry i in slots 1..3.
    ''' </summary>
    Public Ndat_0(,) As Double
    ''' <summary>
    ''' Reset to 0 at the start of each case.
    ''' </summary>
    Public ETOTAL As Double
    ' 空調負荷計算結果
    Public AET(,,,,) As Double '空調負荷計算結果(室ごとの時刻別)
    Public AEM_D(,,), AEM_N(,,), AEY_D(,), AEY_N(,) As Double '空調負荷計算結果(室ごとの月別・年間)
    Public AET_R(,,,,) As Double '空調負荷計算結果(利用単位ごとの時刻別)
    Public TEIKI_A() As String
    ' 換気扇計算結果
    Public PEM_D(,,), PEM_N(,,), PEY_D(,), PEY_N(,) As Double '換気扇計算結果(室ごとの月別・年間)
    Public PET_R(,,,,) As Double '換気扇計算結果(利用単位ごとの時刻別)
    ' 熱源運転計算結果
    Public NEM_D(,,,), NEM_N(,,,), NEY_D(,,), NEY_N(,,) As Double '熱源ユニットごと 第２添字:0-冷房，1-中間，2-暖房

    Public NET_R(,,,,,) As Double '熱源運転時刻別集計結果 第１添字:0-主電動機消費量，1-補機消費量 第２添字:0-冷房,1-中間,2-暖房
    ' 冷凍冷蔵計算結果
    Public LGM_D(,), LGM_N(,), LGY_D(), LGY_N(), LGT_R(,,,) As Double
    ''' <summary>
    ''' Like TEIKI_K, TEIKI_U, TEIKI_C and TEIKI_R, element 0 holds the entry count as text, read
    ''' through Val. Entries equal to "" or "－" are the ones added into the correction totals.
    ''' </summary>
    Public TEIKI_L() As String
    ' 冷凍機計算結果
    Public COM_D(,), COM_N(,), COY_D(), COY_N() As Double
    Public CON_R(,,,) As Double
    Public KAN0(,,,) As Double '少数第３位数まで
    Public KAM_D(,), KAM_N(,), KAY_D(), KAY_N() As Double
    Public KAN_R(,,,) As Double
    Public TEIKI_K() As String
    ' 給湯・厨房設備計算結果
    Public KYU(,,,,) As Double
    Public KYM_D(,,), KYM_N(,,), KYY_D(,), KYY_N(,) As Double
    Public KYU_R(,,,,) As Double
    Public KYUH(,,) As Double
    Public TEIKI_U() As String
    ' 調理・給茶設備計算結果
    Public CHM_D(,,), CHM_N(,,), CHY_D(,), CHY_N(,) As Double
    Public CHO_R(,,,,) As Double
    Public TEIKI_C() As String
    ' 冷凍冷蔵設備計算結果
    Public REM_D(,), REM_N(,), REY_D(), REY_N() As Double
    Public REI_R(,,,) As Double
    Public TEIKI_R() As String
    ' 昇降機計算結果
    Public ELV(,,,) As Double
    Public ELM_D(,), ELM_N(,), ELY_D(), ELY_N() As Double
    ' 換気計算結果
    Public HAI(,,,) As Double
    Public HAM_D(,), HAM_N(,), HAY_D(), HAY_N() As Double
    ' 給排水計算結果
    Public JHN(,,,) As Double
    Public JHM_D(,), JHM_N(,), JHY_D(), JHY_N() As Double
    ' 変圧器損失計算結果
    Public TRS(,,,) As Double
    Public TRM_D(,), TRM_N(,), TRY_D(), TRY_N() As Double
    ''' <summary>
    ''' Filled by Commadata and Commadata1 from index 1 up to DCNT; index 0 is not filled by either.
    ''' </summary>
    Public DATA() As String
    ''' <summary>
    ''' ERflg is set to 1 by Quit_ESUM and by the L0 handler, and any nonzero value ends the case
    ''' loop.
    ''' </summary>
    Public DCNT, ERflg As Integer

    <STAThread>
    Sub Main()
        RunCalculation()
    End Sub

    <STAThread>
    Sub RunCalculation()
        Dim Buff, LineBuff, LineBuff1 As String, KuchoCnt, KuchoNo, TmptnCnt, BlockCnt, CHCNT, LCnt As Integer
        Dim tempstr1() As String
        Dim i, j, k, d, e, G, H As Integer
        ' Accumulates totals as (loop month 1..12 or 0 for the year, category 1..6). Category 4
        ' only receives heat-source values from the air-conditioning sum.
        Dim Jikan(12, 8) As Double
        ' Measured values read from Cal_Joken.dat, indexed (category, loop month); column 0 holds
        ' one value per category.
        Dim JYEL(6, 12) As Double
        ' Scratch buffers: LX holds the 61 table lines of one KUCHO_0.dat entry, and DX holds the
        ' 100 lines of one NETUGEN_0.dat entry.
        Dim LX(60) As Double
        Dim DX(100) As Double
        '----------------------------
        '　　　　Cal_ESUM計算
        '----------------------------
        Buff = Command()
        Commadata(Buff)    '---Commadata call---
        Form1.Visible = True
        Form1.Text = "ESUM計算　[Cal_ESUM]"
        Form1.TextBox1.Text = CaseNam & " ESUM計算条件データ読み込み中... "
        Application.DoEvents()
        If Canceled Then
            Quit_ESUM()
            Exit Sub
        End If

        ' DBF decides which folder holds Cal_Joken.dat and the Quit_ESUM.dat marker.
        DBF = Val(DATA(1))
        If DBF = 2 Or DBF = 3 Then
            HerePath = "D:\41.SampleOffice\014.省エネポテンシャル推計ツール\省エネポテンシャル推計ツールV2.0\省エネポテンシャル推計ツールV2.00_20220123(給湯計算改善)\Calculate\"
        Else
            HerePath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\"
        End If
        ChDir(HerePath)
        ' Removes any stop marker left by an earlier Quit_ESUM, so the marker only ever reflects
        ' the current run.
        If Dir(HerePath & "Quit_ESUM.dat") <> "" Then
            Kill(HerePath & "Quit_ESUM.dat")
        End If
        Form1.Show()
        Form1.Top = 20
        ' Anchors the form at the top-right corner by subtracting its width from the primary
        ' screen width.
        Form1.Left = Screen.PrimaryScreen.Bounds.Width - Form1.Width
        Form1.Text = "エネルギー使用量計算　[Cal_ESUM]"
        SR1 = New System.IO.StreamReader(HerePath & "Cal_Joken.dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
        Yflg = Val(SR1.ReadLine)        '-----中間期/暖房期---
        ProjectPath = SR1.ReadLine        '-----データセットファイル---
        ' TimeStamp.csv is opened in append mode and closed after each entry, so the log survives
        ' a stop in any later step.
        SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW1.WriteLine("ESUM_計算条件読み込み" & "," & Now)
        SW1.Close()
        NEN = Val(SR1.ReadLine)         '---貴社集計年度---
        KNEN = Val(SR1.ReadLine)        '---RUN期間---
        KishoPath = SR1.ReadLine     '-----気象データ格納先---
        CopFile = SR1.ReadLine          '-----COPファイル格納先---
        CdpFile = SR1.ReadLine     '-----Cdpファイル格納先---
        DTIME(1) = Val(SR1.ReadLine)    '---時刻集計---
        DTIME(2) = Val(SR1.ReadLine)
        KW = Val(SR1.ReadLine)       '---単位換算用---
        MJ = Val(SR1.ReadLine)
        KG = Val(SR1.ReadLine)
        GAS(1) = Val(SR1.ReadLine)      '---Ｋ1（A重油）--
        OIL(1) = Val(SR1.ReadLine)      '---Ｋ２（灯油）---
        DHC = Val(SR1.ReadLine)         '---ＤＨＣＰ換算---
        ELE_A = Val(SR1.ReadLine)       '---一次エネ換算---
        ELE_D = Val(SR1.ReadLine)
        ELE_N = Val(SR1.ReadLine)
        CGS = Val(SR1.ReadLine)         '-----CGS蒸気---
        GENYU = Val(SR1.ReadLine)       'ガソリン・軽油
        CO2_E_D = Val(SR1.ReadLine)      '-----CO2排出係数(電力)昼間---
        CO2_E_N = Val(SR1.ReadLine)      '-----CO2排出係数(電力)夜間---
        CO2_G = Val(SR1.ReadLine)        '-----CO2排出係数(ガス)---
        CO2_O = Val(SR1.ReadLine)        '-----CO2排出係数(油)---
        CO2_D = Val(SR1.ReadLine)        '-----CO2排出係数(地域熱供給)---
        YUKA = Val(SR1.ReadLine)        '全面積
        YUKA1 = Val(SR1.ReadLine)       'エリア内部面積
        YUKA2 = Val(SR1.ReadLine)        'エリア外周面積(南北又は東西)

        BCNT = Val(SR1.ReadLine)         'BL...ZON（利用単位）の数
        ZCNT = Val(SR1.ReadLine)         'BL...ZON（利用単位）の数
        RCNT = Val(SR1.ReadLine)         '定期NO.の数
        ' ReDim to RCNT gives indices 0..RCNT, which leaves room for Yrate(0).
        ReDim TEIKI(RCNT), Yrate(RCNT)

        ' Reads RCNT pairs of lines (TEIKI, then Yrate). For example, RCNT = 2 consumes four
        ' lines, and the fifth becomes Yrate(0).
        For j = 1 To RCNT      'XX(61)=0.5/5.5
            TEIKI(j) = SR1.ReadLine  '定期NO.
            Yrate(j) = Val(SR1.ReadLine)  'XX(61)
        Next j
        Yrate(0) = Val(SR1.ReadLine) '割合特殊値
        ' Reads 72 lines month-major, six categories per month, then six more lines for column 0.
        ' These go through implicit conversion rather than Val, so a non-numeric line raises an
        ' error instead of becoming 0.
        For i = 1 To 12
            For j = 1 To 6
                JYEL(j, i) = SR1.ReadLine()
            Next
        Next
        For j = 1 To 6
            JYEL(j, 0) = SR1.ReadLine()
        Next
        For i = 1 To 12
            ELE_M(i) = Val(SR1.ReadLine())
        Next
        GFLG = Val(SR1.ReadLine)        '-----顕熱カウント---
        TRNS = Val(SR1.ReadLine)        '-----トランス損失---
        ' Each case line must be "number,name"; element 1 of the split needs at least one comma on
        ' the line.
        CaseCount = Val(SR1.ReadLine)   '--CASE No.の数--
        ReDim CaseNum(CaseCount), CaseName(CaseCount)
        For i = 1 To CaseCount
            tempstr1 = SR1.ReadLine.Split(","c)
            CaseNum(i) = Val(tempstr1(0))
            CaseName(i) = tempstr1(1)
        Next i
        SR1.Close()
        '------------------------------------------------------------
        If CaseNum(1) <> 0 Then
            SR1 = New System.IO.StreamReader(ProjectPath & "KUCHO_0.dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
            KuchoCnt = Val(SR1.ReadLine)       '---KUCHO条件数---
            KCNT = Val(SR1.ReadLine)       '---KUCHO条件数---
            ReDim Kdat_0(3, KCNT)
            ' Each entry spans 75 lines: one number, 61 table lines (LX(0..60)) and 13 skipped
            ' lines. Only three table values are kept.
            For i = 1 To KCNT     '----KUCHO---
                KuchoNo = Val(SR1.ReadLine)   '---KUCHO条件数---
                For j = 0 To 60         'L変換テーブル
                    LX(j) = Val(SR1.ReadLine)
                Next j
                Kdat_0(1, i) = LX(4)
                Kdat_0(2, i) = LX(5)
                Kdat_0(3, i) = LX(60)
                For j = 1 To 13
                    Buff = SR1.ReadLine
                Next j
            Next i

            SR1.Close()

            SR1 = New System.IO.StreamReader(ProjectPath & "NETUGEN_0.dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
            ' Skips BlockCnt blocks of 10 lines and CHCNT blocks of 21 lines before reaching the
            ' LCnt line. For example, BlockCnt = 2 and CHCNT = 3 skip 20 + 63 lines.
            TmptnCnt = Val(SR1.ReadLine)         '---TMPTN数の読み込み---
            BlockCnt = Val(SR1.ReadLine)         '---TMPTN数の読み込み---（使わない）
            For i = 1 To BlockCnt
                For j = 1 To 10
                    LineBuff = SR1.ReadLine
                Next
            Next i
            CHCNT = Val(SR1.ReadLine)         '---変数MCHによるループ回数------
            For i = 1 To CHCNT
                For j = 1 To 21
                    LineBuff1 = SR1.ReadLine
                Next
            Next i
            LCnt = Val(SR1.ReadLine)       '---ＬＣＮＴ
            ReDim Ndat_0(3, LCnt)


            ' Each entry spans exactly 100 lines into DX(1..100); DX(0) is never filled.
            For i = 1 To LCnt
                For j = 1 To 100         'D変換テーブル
                    DX(j) = Val(SR1.ReadLine)
                Next j
                Ndat_0(1, i) = DX(11)
                Ndat_0(2, i) = DX(31)
                Ndat_0(3, i) = DX(5)
            Next i

            SR1.Close()
        End If
        For e = 1 To CaseCount
            CaseNo = CaseNum(e)
            CaseNam = CaseName(e)
            ETOTAL = 0.0
            '気象データ読込についてはCASE1回目に一度のみ行う。機器特性ファイル読込（MachineEfficiency.機器特性ファイル読込）も一度のみ
            If e = 1 Then
                Call AirCond.気象データ読込み()
                Call MachineEfficiency.機器特性ファイル読込()
                Call MachineEfficiency.冷却水温度テーブル読込()
            End If

            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(CaseNam & " " & "ESUM_室内負荷計算" & "," & Now)
            SW1.Close()
            '室内負荷計算
            Call Fuka.室内負荷計算()
            ' Returns immediately, so the remaining cases and the final "計算終了" timestamp are
            ' skipped.
            If ERflg <> 0 Then Exit Sub

            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(CaseNam & " " & "ESUM_空調エネルギー計算" & "," & Now)
            SW1.Close()
            '空調運転計算　AIR_CON
            Call Kucho.空調運転計算()
            If ERflg <> 0 Then Exit Sub

            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(CaseNam & " " & "ESUM_熱源エネルギー計算" & "," & Now)
            SW1.Close()
            '熱源運転計算
            Call Netugen.熱源運転計算()
            If ERflg <> 0 Then Exit Sub

            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(CaseNam & " " & "ESUM_給湯計算" & "," & Now)
            SW1.Close()
            '給湯計算
            Call Sonota.給湯計算()
            If ERflg <> 0 Then Exit Sub

            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(CaseNam & " " & "ESUM_照明コンセント計算" & "," & Now)
            SW1.Close()
            '照明コンセント計算
            Call Sonota.照明コンセント計算()
            If ERflg <> 0 Then Exit Sub

            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(CaseNam & " " & "ESUM_換気計算" & "," & Now)
            SW1.Close()
            '換気計算
            Call Sonota.換気計算()
            If ERflg <> 0 Then Exit Sub

            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(CaseNam & " " & "ESUM_調理計算" & "," & Now)
            SW1.Close()
            '調理計算
            Call Sonota.調理計算()
            If ERflg <> 0 Then Exit Sub

            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(CaseNam & " " & "ESUM_冷凍冷蔵計算" & "," & Now)
            SW1.Close()
            '冷凍冷蔵計算
            Call Sonota.冷凍冷蔵計算()
            If ERflg <> 0 Then Exit Sub

            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(CaseNam & " " & "ESUM_昇降機計算" & "," & Now)
            SW1.Close()
            '昇降機計算
            Call Sonota.昇降機計算()
            If ERflg <> 0 Then Exit Sub

            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(CaseNam & " " & "ESUM_給排水計算" & "," & Now)
            SW1.Close()
            '給排水計算
            Call Sonota.給排水計算()
            If ERflg <> 0 Then Exit Sub

            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(CaseNam & " " & "ESUM_自動販売機計算" & "," & Now)
            SW1.Close()
            '自動販売機計算
            Call Sonota.自動販売機計算()
            If ERflg <> 0 Then Exit Sub

            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine(CaseNam & " " & "ESUM_トランス損失計算" & "," & Now)
            SW1.Close()
            'トランス損失計算
            Call Sonota.トランス損失計算()
            If ERflg <> 0 Then Exit Sub


            '***********************************************************************
            '--補正係数ファイル作成--
            '-----(CASE No  00の場合）
            '***********************************************************************
            If CaseNo = 0 Then
                If DBF < 2 Then
                    On Error GoTo L0  'ERの場合は中断する
                End If

                SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
                SW1.WriteLine(CaseNam & " " & "ESUM_補正係数計算" & "," & Now)
                SW1.Close()

                Form1.Visible = True
                Form1.Text = "実績値補正　[Cal_ESUM]"
                Form1.TextBox1.Text = CaseNam & " " & "実績値補正係数計算中... "
                System.Windows.Forms.Application.DoEvents()
                If Canceled Then
                    Quit_ESUM()
                    Exit Sub
                End If
                '-----空調----
                For k = 1 To KCNT      '---AIR_CON---
                    If TEIKI_A(k) = "" Or TEIKI_A(k) = "－" Then
                        For i = 1 To 12
                            d = Cal_Month(i)
                            Jikan(i, 1) = Jikan(i, 1) + AEM_D(2, d, k) + AEM_N(2, d, k) 'dampA
                            ' Column 1 also takes both first-index slices (0 and 1) of the fan
                            ' arrays and of the heat-source arrays at second index 1.
                            Jikan(i, 1) = Jikan(i, 1) + (PEM_D(0, d, k) + PEM_D(1, d, k)) + (PEM_N(0, d, k) + PEM_N(1, d, k))
                            Jikan(i, 1) = Jikan(i, 1) + (NEM_D(0, 1, d, k) + NEM_D(1, 1, d, k)) + (NEM_N(0, 1, d, k) + NEM_N(1, 1, d, k))
                            ' Columns 2..6 take the heat-source arrays at second index 2..6
                            ' respectively, summing first-index slices 0 and 1.
                            Jikan(i, 2) = Jikan(i, 2) + (NEM_D(0, 2, d, k) + NEM_D(1, 2, d, k)) + (NEM_N(0, 2, d, k) + NEM_N(1, 2, d, k))
                            Jikan(i, 3) = Jikan(i, 3) + (NEM_D(0, 3, d, k) + NEM_D(1, 3, d, k)) + (NEM_N(0, 3, d, k) + NEM_N(1, 3, d, k))
                            Jikan(i, 4) = Jikan(i, 4) + (NEM_D(0, 4, d, k) + NEM_D(1, 4, d, k)) + (NEM_N(0, 4, d, k) + NEM_N(1, 4, d, k))
                            Jikan(i, 5) = Jikan(i, 5) + (NEM_D(0, 5, d, k) + NEM_D(1, 5, d, k)) + (NEM_N(0, 5, d, k) + NEM_N(1, 5, d, k))
                            Jikan(i, 6) = Jikan(i, 6) + (NEM_D(0, 6, d, k) + NEM_D(1, 6, d, k)) + (NEM_N(0, 6, d, k) + NEM_N(1, 6, d, k))
                        Next i
                        ' Row 0 repeats the same sums from the yearly arrays, with no month
                        ' mapping.
                        Jikan(0, 1) = Jikan(0, 1) + AEY_D(2, k) + AEY_N(2, k) 'dampA
                        Jikan(0, 1) = Jikan(0, 1) + (PEY_D(0, k) + PEY_D(1, k)) + (PEY_N(0, k) + PEY_N(1, k))
                        Jikan(0, 1) = Jikan(0, 1) + (NEY_D(0, 1, k) + NEY_D(1, 1, k)) + (NEY_N(0, 1, k) + NEY_N(1, 1, k))
                        Jikan(0, 2) = Jikan(0, 2) + (NEY_D(0, 2, k) + NEY_D(1, 2, k)) + (NEY_N(0, 2, k) + NEY_N(1, 2, k))
                        Jikan(0, 3) = Jikan(0, 3) + (NEY_D(0, 3, k) + NEY_D(1, 3, k)) + (NEY_N(0, 3, k) + NEY_N(1, 3, k))
                        Jikan(0, 4) = Jikan(0, 4) + (NEY_D(0, 4, k) + NEY_D(1, 4, k)) + (NEY_N(0, 4, k) + NEY_N(1, 4, k))
                        Jikan(0, 5) = Jikan(0, 5) + (NEY_D(0, 5, k) + NEY_D(1, 5, k)) + (NEY_N(0, 5, k) + NEY_N(1, 5, k))
                        Jikan(0, 6) = Jikan(0, 6) + (NEY_D(0, 6, k) + NEY_D(1, 6, k)) + (NEY_N(0, 6, k) + NEY_N(1, 6, k))
                    End If
                Next k
                '------照明----
                For k = 1 To Val(TEIKI_L(0))
                    If TEIKI_L(k) = "" Or TEIKI_L(k) = "－" Then
                        For i = 1 To 12
                            d = Cal_Month(i)
                            ' Lighting and the COM arrays share the same unit index k and feed
                            ' only category 1.
                            Jikan(i, 1) = Jikan(i, 1) + (LGM_D(d, k) + COM_D(d, k)) + (LGM_N(d, k) + COM_N(d, k))
                        Next i
                        Jikan(0, 1) = Jikan(0, 1) + (LGY_D(k) + COY_D(k)) + (LGY_N(k) + COY_N(k))
                    End If
                Next k
                '------コンセント----
                For k = 1 To Val(TEIKI_K(0))
                    If TEIKI_K(k) = "" Or TEIKI_K(k) = "－" Then
                        For i = 1 To 12
                            d = Cal_Month(i)
                            Jikan(i, 1) = Jikan(i, 1) + KAM_D(d, k) + KAM_N(d, k)
                        Next i
                        Jikan(0, 1) = Jikan(0, 1) + KAY_D(k) + KAY_N(k)
                    End If
                Next k
                '------厨房----
                For k = 1 To Val(TEIKI_U(0))
                    If TEIKI_U(k) = "" Or TEIKI_U(k) = "－" Then
                        For i = 1 To 12
                            d = Cal_Month(i)
                            Jikan(i, 1) = Jikan(i, 1) + KYM_D(1, d, k) + KYM_N(1, d, k) 'Q
                            Jikan(i, 2) = Jikan(i, 2) + KYM_D(2, d, k) + KYM_N(2, d, k) 'P
                            Jikan(i, 3) = Jikan(i, 3) + KYM_D(3, d, k) + KYM_N(3, d, k) 'W
                            Jikan(i, 5) = Jikan(i, 5) + KYM_D(5, d, k) + KYM_N(5, d, k) 'K
                            Jikan(i, 6) = Jikan(i, 6) + KYM_D(6, d, k) + KYM_N(6, d, k) 'L
                        Next i
                        Jikan(0, 1) = Jikan(0, 1) + KYY_D(1, k) + KYY_N(1, k)
                        Jikan(0, 2) = Jikan(0, 2) + KYY_D(2, k) + KYY_N(2, k)
                        Jikan(0, 3) = Jikan(0, 3) + KYY_D(3, k) + KYY_N(3, k)
                        Jikan(0, 5) = Jikan(0, 5) + KYY_D(5, k) + KYY_N(5, k)
                        Jikan(0, 6) = Jikan(0, 6) + KYY_D(6, k) + KYY_N(6, k)
                    End If
                Next k
                '-----給茶----
                For k = 1 To Val(TEIKI_C(0))
                    If TEIKI_C(k) = "" Or TEIKI_C(k) = "－" Then
                        For i = 1 To 12
                            d = Cal_Month(i)
                            Jikan(i, 1) = Jikan(i, 1) + CHM_D(1, d, k) + CHM_N(1, d, k)
                            Jikan(i, 2) = Jikan(i, 2) + CHM_D(2, d, k) + CHM_N(2, d, k)
                        Next i
                        Jikan(0, 1) = Jikan(0, 1) + CHY_D(1, k) + CHY_N(1, k)
                        Jikan(0, 2) = Jikan(0, 2) + CHY_D(2, k) + CHY_N(2, k)
                    End If
                Next k
                '-----冷凍設備----
                For k = 1 To Val(TEIKI_R(0))
                    If TEIKI_R(k) = "" Or TEIKI_R(k) = "－" Then
                        For i = 1 To 12
                            d = Cal_Month(i)
                            Jikan(i, 1) = Jikan(i, 1) + REM_D(d, k) + REM_N(d, k)
                        Next i
                        Jikan(0, 1) = Jikan(0, 1) + REY_D(k) + REY_N(k)
                    End If
                Next k

                ' Items stored at unit index 0 are added once per month, scaled by Yrate(0).
                For i = 1 To 12
                    d = Cal_Month(i)
                    Jikan(i, 1) = Jikan(i, 1) + (ELM_D(d, 0) + ELM_N(d, 0) + HAM_D(d, 0) + HAM_N(d, 0) + JHM_D(d, 0) + JHM_N(d, 0) + TRM_D(d, 0) + TRM_N(d, 0)) * Yrate(0)
                Next i
                Jikan(0, 1) = Jikan(0, 1) + (ELY_D(0) + ELY_N(0) + HAY_D(0) + HAY_N(0) + JHY_D(0) + JHY_N(0) + TRY_D(0) + TRY_N(0)) * Yrate(0)


                ' If JYEL(H,0) is -999, the whole category gets factor 1.0. Otherwise each month's
                ' factor is measured/computed, or 0 when either value is 0. For example, JYEL(1,3)
                ' = 1200 and Jikan(3,1) = 1000 give Bhosei(1,3) = 1.2.
                For H = 1 To 6
                    If JYEL(H, 0) = -999 Then  '--新設の場合--
                        For G = 1 To 12
                            Bhosei(H, G) = 1.0
                        Next G
                    Else  '--既設の場合--
                        For G = 1 To 12
                            If Jikan(G, H) <> 0 Then
                                If JYEL(H, G) = 0 Then
                                    Bhosei(H, G) = 0.0
                                Else
                                    Bhosei(H, G) = JYEL(H, G) / Jikan(G, H)
                                End If
                            Else
                                Bhosei(H, G) = 0.0
                            End If
                        Next G
                    End If
                Next H


                SW2 = New System.IO.StreamWriter(ProjectPath & "B_HOSEI.dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
                For H = 1 To 6
                    For G = 1 To 12
                        SW2.WriteLine(Bhosei(H, G))
                    Next G
                Next H
                SW2.Close()
                ' Ends the error trap, so errors in later steps are no longer routed to L0.
                On Error GoTo 0  'ONエラールーチンを解除
            Else
                SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
                SW1.WriteLine("ESUM_補正係数読み込み" & "," & Now)
                SW1.Close()
                SR1 = New System.IO.StreamReader(ProjectPath & "B_HOSEI.dat", System.Text.Encoding.GetEncoding("Shift-JIS"))
                For H = 1 To 6
                    For G = 1 To 12
                        Bhosei(H, G) = Val(SR1.ReadLine)
                    Next G
                Next H
                SR1.Close()
            End If


            SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            SW1.WriteLine("ESUM_エネルギー使用量集計" & "," & Now)
            SW1.Close()
            'エネルギー集計プログラムのコール
            Call Syukei.エネルギー使用量集計()
            If ERflg <> 0 Then Exit Sub


        Next e
        '計算終了
        SW1 = New System.IO.StreamWriter(ProjectPath & "TimeStamp.csv", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW1.WriteLine("ESUM_計算終了" & "," & Now)
        SW1.Close()
        ' Keeps normal completion from falling into the L0 handler.
        Exit Sub
' Appends one line in the same Mes,row,column layout that Save_Err_Point writes, with both
' position fields set to 0.
L0:
        SW2 = New System.IO.StreamWriter(HerePath & "Err_Sonota.txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW2.WriteLine("月集計,実績値補正係数計算,Cal_ESUM Visual Basic 実行エラーNo." & Err.Number & " " & Err.Description & ",0,0")
        SW2.Close()
        ERflg = 1
    End Sub
    ''' <summary>
    ''' Shows a message, closes every shared stream, writes the Quit_ESUM.dat marker to HerePath and
    ''' sets ERflg = 1 so the caller's checks stop the run.
    ''' </summary>
    Sub Quit_ESUM()
        MsgBox("プログラムが中断されました。")
        ' Some streams may be Nothing or already closed, and Close would then raise; Resume Next
        ' lets the remaining closes still run.
        On Error Resume Next
        SW1.Close()
        SW2.Close()
        SW3.Close()
        SR1.Close()
        SR2.Close()
        SR3.Close()
        On Error GoTo 0

        SW1 = New System.IO.StreamWriter(HerePath & "Quit_ESUM.dat", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW1.WriteLine("計算中止")
        SW1.Close()
        ERflg = 1
    End Sub
    ''' <summary>
    ''' Appends a single line Mes,RR,CC to the named file, creating it if absent.
    ''' </summary>
    Sub Save_Err_Point(ByVal Filnam As String, ByVal Mes As String, ByVal RR As Integer, ByVal CC As Integer)
        SW2 = New System.IO.StreamWriter(Filnam, True, System.Text.Encoding.GetEncoding("Shift-JIS"))
        SW2.WriteLine(Mes & "," & RR & "," & CC)
        SW2.Close()
    End Sub
    ''' <summary>
    ''' Rounds half away from zero: 1.25 at 1 digit gives Int(12.5 + 0.5) / 10 = 1.3, and -1.25
    ''' gives Fix(-12.5 - 0.5) / 10 = -1.3. Zero takes the else branch: Fix(-0.5) = 0.
    ''' </summary>
    Public Function VB_Round(ByVal dValue As Double, ByVal iDigits As Integer) As Double
        Dim iwork As Double = 10 ^ iDigits
        If dValue > 0 Then
            Return Int(dValue * iwork + 0.5) / iwork
        Else
            Return Fix(dValue * iwork - 0.5) / iwork
        End If
    End Function

    ''' <summary>
    ''' Truncates toward zero: 1.29 gives Int(12.9) / 10 = 1.2, and -1.29 gives Fix(-12.9) / 10 =
    ''' -1.2.
    ''' </summary>
    Public Function VB_RoundDown(ByVal dValue As Double, ByVal iDigits As Integer) As Double
        Dim iwork As Double = 10 ^ iDigits
        If dValue > 0 Then
            Return Int(dValue * iwork) / iwork
        Else
            Return Fix(dValue * iwork) / iwork
        End If

    End Function

    ''' <summary>
    ''' Both branches apply Math.Ceiling, so values move toward positive infinity for either sign:
    ''' 1.21 gives 1.3, and -1.21 gives Ceiling(-12.1) / 10 = -1.2.
    ''' </summary>
    Public Function VB_RoundUp(ByVal dValue As Double, ByVal iDigits As Integer) As Double
        Dim iwork As Double = 10 ^ iDigits
        If dValue > 0 Then
            Return Math.Ceiling(dValue * iwork) / iwork
        Else
            Return Math.Ceiling(dValue * iwork) / iwork
        End If

    End Function

    ''' <summary>
    ''' Splits on every comma into DATA(1..DCNT), keeping empty fields. For example, "a,b," gives
    ''' DATA(1) = "a", DATA(2) = "b", DATA(3) = "" with DCNT = 3. Empty input leaves DCNT = 0 and
    ''' only DATA(0).
    ''' </summary>
    Public Sub Commadata(ByVal A As String)
        '------カンマ区切りデータをDATA(n)に代入。DCNT--> 代入された数---------
        'Buffに入力された内容
        'B200,O7,03,19,2000,1,2,0,0,0,4,1,1,1,社事務所＠＠＠,1,0,
        Dim I, P As Integer
        DCNT = 0
        ReDim DATA(0)
        P = 1
        If A = "" Then Exit Sub
        For I = 1 To Len(A)
            If Mid(A, I, 1) = "," Then
                DCNT = DCNT + 1
                ReDim Preserve DATA(DCNT)
                DATA(DCNT) = Mid(A, P, I - P)
                P = I + 1
            End If
        Next I
        DCNT = DCNT + 1
        ReDim Preserve DATA(DCNT)
        DATA(DCNT) = Mid(A, P, I - P)
    End Sub
    ''' <summary>
    ''' Parses comma-separated numbers and "low-high" ranges into DATA, expanding each range. A
    ''' leading B makes a value negative, and 0 is never emitted inside a range. Unlike Commadata,
    ''' DATA is not reset first, and empty input leaves it as it was.
    ''' </summary>
    Public Sub Commadata1(ByVal A As String)
        '------カンマ区切りデータをDATA(n)に代入。DCNT--> 代入された数---------
        'Buffに入力された内容
        'A2001-1,A4040-5,
        Dim IL, IU, I, J, P, M As Integer
        Dim A1 As String
        DCNT = 0
        P = 1
        M = 0
        If A = "" Then Exit Sub
        For I = 1 To Len(A)
            ' A hyphen stores the lower bound at once and sets M = 1, so the next comma or the end
            ' of the string is treated as the upper bound.
            If Mid(A, I, 1) = "-" Then
                DCNT = DCNT + 1
                ReDim Preserve DATA(DCNT)
                A1 = Mid(A, P, I - P)
                If Left(A1, 1) = "B" Then
                    IL = -Val(Mid(A1, 2))
                Else
                    IL = Val(A1)
                End If
                DATA(DCNT) = IL
                P = I + 1
                M = 1
            ElseIf Mid(A, I, 1) = "," Then
                If M = 1 Then
                    A1 = Mid(A, P, I - P)
                    IL = Val(DATA(DCNT))
                    If Left(A1, 1) = "B" Then
                        IU = -Val(Mid(A1, 2))
                    Else
                        IU = Val(A1)
                    End If
                    ' Starts at IL + 1 because the lower bound is already stored. For example,
                    ' "3-5" yields 3, 4, 5, and "B2-2" yields -2, -1, 1, 2 because J = 0 is
                    ' skipped.
                    For J = IL + 1 To IU
                        If J = 0 Then
                        Else
                            DCNT = DCNT + 1
                            ReDim Preserve DATA(DCNT)
                            DATA(DCNT) = J
                        End If
                    Next J
                Else
                    DCNT = DCNT + 1
                    ReDim Preserve DATA(DCNT)
                    A1 = Mid(A, P, I - P)
                    If Left(A1, 1) = "B" Then
                        IL = -Val(Mid(A1, 2))
                    Else
                        IL = Val(A1)
                    End If
                    DATA(DCNT) = IL
                End If
                P = I + 1
                M = 0
            End If
        Next I
        ' The final token has no trailing comma, so it is handled here the same way: as a range
        ' upper bound when M = 1, or otherwise as a single value.
        If M = 1 Then
            A1 = Mid(A, P, I - P)
            IL = Val(DATA(DCNT))
            If Left(A1, 1) = "B" Then
                IU = -Val(Mid(A1, 2))
            Else
                IU = Val(A1)
            End If
            For J = IL + 1 To IU
                If J = 0 Then
                Else
                    DCNT = DCNT + 1
                    ReDim Preserve DATA(DCNT)
                    DATA(DCNT) = J
                End If
            Next J
        Else
            DCNT = DCNT + 1
            ReDim Preserve DATA(DCNT)
            A1 = Mid(A, P, I - P)
            If Left(A1, 1) = "B" Then
                IL = -Val(Mid(A1, 2))
            Else
                IL = Val(A1)
            End If
            DATA(DCNT) = IL
        End If
    End Sub

    ''' <summary>
    ''' Maps loop position 1..12 to a calendar month. With Yflg = 1, A = 1 gives 4 and A = 10 gives
    ''' 13 - 12 = 1; any other Yflg returns A unchanged.
    ''' </summary>
    Function Cal_Month(ByVal A As Integer) As Integer
        Dim B As Integer
        If Yflg = 1 Then
            B = A + 3
            If B > 12 Then
                B = B - 12
            End If
        Else
            B = A
        End If
        Cal_Month = B
    End Function
    ''' <summary>
    ''' Inverse of Cal_Month. With Yflg = 1, A = 4 gives 1 and A = 2 gives -1 + 12 = 11.
    ''' </summary>
    Function Cal_MonthB(ByVal A As Integer) As Integer
        Dim B As Integer
        If Yflg = 1 Then
            B = A - 3
            If B < 1 Then
                B = B + 12
            End If
        Else
            B = A
        End If
        Cal_MonthB = B
    End Function
End Module
