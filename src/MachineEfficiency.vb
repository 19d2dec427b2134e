''' <summary>
''' Loads two sets of tables from Shift-JIS text files into module-level arrays, then answers
''' per-call queries by piecewise-linear interpolation against current operating values. 機器特性ファイル読込
''' must run before 機器特性 and 機器効率: 機器特性 turns an equipment code into the index ICHAR, and 機器効率 reads
''' that equipment's tables, using Src_data to turn the variable names stored in the table headers
''' into live values. 冷却水温度テーブル読込 fills WBL, CTI and CTO, which 冷却塔出口温度 then interpolates at WBO.
''' Values outside a table are appended as a message to NETU_STOP_&lt;CaseNo&gt;.txt, and an unknown
''' equipment code shows WERR and ends the program.
''' </summary>
Module MachineEfficiency


    '************************************************************************
    Public Sub 機器特性ファイル読込()
        '************************************************************************

        '**既定の設定
        Dim BFF As String           '読込みバッファ
        Dim LLL As Integer          '燃料指定数(1～2)
        Dim III As Integer          '運転パターン(1～10)
        Dim KKK As Integer          '域(1～21)

        ' Each equipment block in CopFile is 55 lines: one header line, then for each of the two
        ' fuels (LLL = 0, 1) 27 lines made of 12 lines of QQ table, 12 lines of PP table and 3
        ' lines of XX data. The loop keeps reading whole blocks until the end of the stream, and
        ' Mcnt ends as the number of blocks read.
        Mcnt = 0
        ReDim QQ1(2, 1, 0)          'QQ1(  0 To 2, 0 To 1, 0 To 0) As String
        ReDim QQ(21, 10, 1, 0)      'QQ(   0 To 21, 0 To 10, 0 To 1, 0 To 0) As String
        ReDim PP1(2, 1, 0)          'PP1(  0 To 2, 0 To 1, 0 To 0) As String
        ReDim PP(21, 10, 1, 0)      'PP(   0 To 21, 0 To 10, 0 To 1, 0 To 0) As String
        ReDim XX(21, 1, 1, 0)       'XX(   0 To 21, 0 To 1, 0 To 1, 0 To 0) As String
        SR1 = New System.IO.StreamReader(CopFile, System.Text.Encoding.GetEncoding("Shift-JIS"))
        Do Until (SR1.EndOfStream)
            ' ReDim Preserve can resize only the last dimension, which is why the equipment index
            ' is the last subscript of every table. Mcnt starts at 1, so slot 0 of each table is
            ' never filled.
            Mcnt = Mcnt + 1                                                             '機器等の数に合わせてメモリ再取り
            ReDim Preserve Mcode(Mcnt)                                                  '機器記号
            ReDim Preserve QQ1(2, 1, Mcnt)                                              '変数 2:値 1:燃料指定数 0:機器数
            ReDim Preserve QQ(21, 10, 1, Mcnt)                                          '変数 1:少数点以下原単位テーブル 0:比例定数番号（１～１０）1:燃料指定数 0:機器数
            ReDim Preserve PP1(2, 1, Mcnt)                                              '変数 2:値 1:燃料指定数 0:機器数
            ReDim Preserve PP(21, 10, 1, Mcnt)                                          '変数 1:少数点以下消費ｴﾈﾙｷﾞｰ比例式 0:比例定数番号（１～１０）1:燃料指定数 0:機器数
            ReDim Preserve XX(21, 1, 1, Mcnt)                                           '変数 1:少数点以下消費ｴﾈﾙｷﾞｰ比例式 0:冷却水入口温度か出口目標温度か
            '************************
            BFF = SR1.ReadLine()
            Commadata(BFF)
            ' The first field of the block header becomes the equipment code that 機器特性 searches
            ' for.
            Mcode(Mcnt) = DATA(1)
            '************************
            '１行目（ヘッダー）読み込み
            For LLL = 0 To 1                                                            '燃料１，燃料２(LLL=0,1)の読み込み
                BFF = SR1.ReadLine()
                Commadata(BFF)
                ' Field 1 names the operating variable used later for interpolation across columns
                ' (AAA111 in 機器効率). Fields 2 to 22 become the column breakpoints in row 0 of QQ.
                QQ1(1, LLL, Mcnt) = DATA(1)
                For III = 1 To 21
                    QQ(III, 0, LLL, Mcnt) = DATA(III + 1)
                Next III
                ' The whole line is stored without splitting. For Src_data to match it, the line
                ' must be a bare variable name; otherwise 機器効率 gets -99999 and returns 1.
                QQ1(2, LLL, Mcnt) = SR1.ReadLine()
                For KKK = 1 To 10
                    BFF = SR1.ReadLine()
                    Commadata(BFF)
                    ' Each of rows 1 to 10 keeps field 1 in column 0 as the row key, which is
                    ' compared with AAA. Fields 2 to 22 hold the values for columns 1 to 21.
                    For III = 0 To 21
                        QQ(III, KKK, LLL, Mcnt) = DATA(III + 1)
                    Next III
                Next KKK
                '￥
                BFF = SR1.ReadLine()
                ' The PP table uses the same line layout as the QQ table above and is read the
                ' same way, with PP1 holding its two variable names.
                Commadata(BFF)
                PP1(1, LLL, Mcnt) = DATA(1)
                For III = 1 To 21
                    PP(III, 0, LLL, Mcnt) = DATA(III + 1)
                Next III
                PP1(2, LLL, Mcnt) = SR1.ReadLine()
                For KKK = 1 To 10
                    BFF = SR1.ReadLine()
                    Commadata(BFF)
                    For III = 0 To 21
                        PP(III, KKK, LLL, Mcnt) = DATA(III + 1)
                    Next III
                Next KKK
                ' Fields 2 to 22 become the XX breakpoints on XXQ in row 0. Column 0 of XX is
                ' never filled.
                BFF = SR1.ReadLine()                                                    '機器仕様の読み込み
                Commadata(BFF)
                For III = 1 To 21
                    XX(III, 0, LLL, Mcnt) = DATA(III + 1)
                Next III
                ' This line is read and thrown away. The following line holds the XX values that
                ' match the breakpoints.
                BFF = SR1.ReadLine()
                BFF = SR1.ReadLine()
                Commadata(BFF)
                For III = 1 To 21
                    XX(III, 1, LLL, Mcnt) = DATA(III + 1)
                Next III
            Next LLL                                                                    '*NEXT燃料指定(LLL=0,1)
        Loop
        SR1.Close()
    End Sub


    '************************************************************************
    Function 機器特性(ByVal CCC As String) As Integer
        '************************************************************************
        Dim cnt As Integer
        ' The search is linear and the first matching code wins, so a duplicate code later in the
        ' file can never be found. With Mcnt = 0 the loop body is skipped and control goes
        ' straight to the error.
        For cnt = 1 To Mcnt
            If CCC = Mcode(cnt) Then
                機器特性 = cnt
                Exit Function
            End If
        Next cnt
        機器特性 = 0
        ' WERR only shows the message; the End that follows stops the whole program, so the 0
        ' result never reaches a caller.
        WERR("機器特性ファイルに該当する機器 (" & CCC & ") が存在しません。")
        End
    End Function


    '************************************************************************
    Function 機器効率(ByVal ICHAR As Integer,
                  ByVal CCC As String, ByVal KKK As Integer, ByVal JJJ As Integer, ByVal III As Integer) As Double
        '************************************************************************

        '機器特性ファイルによる計算計算 ver.980305
        Dim AAA111, AAA As Double
        Dim FFF As Integer
        Dim FNUM As Integer

        Dim cnt, CNT2 As Integer                  'ただろカウント, 比例定数カウント
        Dim PPP, SSS As Double
        '画面から指定された機器効率比率による原単位、比例定数の１次元テーブル
        Dim QT(21) As Double                        '機器効率比による比例定数計算ノート
        Dim PT(21) As Double                        '電力比による比例定数計算ノート
        Dim XT(21) As Double                        '仕様による消費ｴﾈﾙｷﾞｰ基本単位

        機器効率 = 0.0#

        ' CCC picks the table and FFF picks the fuel (C gives 0, H gives 1). KKK, JJJ and III are
        ' used only inside the out-of-range message. The QQ and PP paths interpolate in two
        ' stages: first down the rows on AAA for each column, then across the columns on AAA111.
        ' The result starts at 0 and stays 0 on any out-of-range path that does not set it.
        Select Case CCC
            Case "QC", "QH"                                                             '原単位データ
                If CCC = "QC" Then FFF = 0 Else FFF = 1                                 'FFF:原単位ヘッダー
                ' A header name of "NON", or any name Src_data does not know, gives -99999 and so
                ' takes this early return of 1.
                AAA111 = Src_data(QQ1(1, FFF, ICHAR))
                If AAA111 = -99999 Then                                                     '主要な運転パラメータがＡＳＣなど(データが無い)の時
                    機器効率 = 1.0#                                                         '暫定的に計算に影響を及ぼさない様にする処置．
                    Exit Function
                End If
                AAA = Src_data(QQ1(2, FFF, ICHAR))          'AAA:比例定数選択用パラメータ
                If AAA = -99999 Then                        '主要な運転パラメータがＡＳＣなど(データが無い)の時,ビッグボスからのとばっちり！
                    機器効率 = 1.0#                         '暫定的に計算に影響を及ぼさない様にする処置．今後データが揃ったら
                    Exit Function                           '   何とかする所．あんまし良い方法ではない！
                End If
                ' When row 2 has no key, row 1 is used as it is and no row interpolation on AAA
                ' takes place. Its filled cells are packed into QT from index 1 up.
                If QQ(0, 2, FFF, ICHAR) = "" Then           '比例定数IIが指定されていない時：単純の比例式
                    FNUM = 0
                    For cnt = 1 To 21
                        If QQ(cnt, 1, FFF, ICHAR) <> "" Then
                            FNUM = FNUM + 1
                            QT(FNUM) = Val(QQ(cnt, 1, FFF, ICHAR))
                        End If
                    Next cnt
                Else
                    ' Row CNT2 is paired with row CNT2 - 1. Because the test starts at row 2, an
                    ' AAA below row 1's key extrapolates along the line through rows 1 and 2.
                    For CNT2 = 2 To 10

                        ' Hitting an empty key before AAA is covered means AAA is above every
                        ' filled row. In that case the stop is logged and 0 is returned.
                        If QQ(0, CNT2, FFF, ICHAR) = "" Then                        '比例定数が無いレベルの時、運転停止
                            機器効率 = 0.0#
                            SW3 = New System.IO.StreamWriter(ProjectPath & "NETU_STOP_" & CaseNo & ".txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))

                            SW3.WriteLine("機器能力比 " & _
                                QQ1(2, FFF, ICHAR) & " が効率ﾃｰﾌﾞﾙ範囲外のため運転できません。" & _
                                "[" & III & "/" & JJJ & " " & KKK & "時" & " 機器No." & Mcode(ICHAR) & " " & QQ1(2, FFF, ICHAR) & "=" & AAA & "]")


                            SW3.Close()
                            Exit Function
                        Else
                            '指定範囲以下の時 ----  Using QQ(0, CNT2, FFF, ICHAR)
                            If AAA <= Val(QQ(0, CNT2, FFF, ICHAR)) Then
                                ' In this path QT is indexed by column number and not packed. The
                                ' step at NET10 pairs QT(cnt) with QQ(cnt, 0) for cnt from 1 to
                                ' FNUM, so the filled columns must run from column 1 without gaps.
                                FNUM = 0                                                                   '比例定数データ数カウンタ
                                For cnt = 1 To 21                                                                       'パーセントデータの数だけ繰り返し
                                    If QQ(cnt, 0, FFF, ICHAR) <> "" Then                                                'パーセントデータがある時
                                        If Val(QQ(0, CNT2, FFF, ICHAR)) - Val(QQ(0, CNT2 - 1, FFF, ICHAR)) = 0 Then
                                            SSS = 0.0#
                                        Else
                                            ' Example: keys 50 and 100, column values 0.8 and 1.0,
                                            ' AAA = 75. SSS = 0.2 / 50 = 0.004 and PPP = 1.0 - 0.4
                                            ' = 0.6, so QT = 0.004 × 75 + 0.6 = 0.9. When two keys
                                            ' are equal, the slope is 0 and row CNT2's value is
                                            ' used.
                                            SSS = (Val(QQ(cnt, CNT2, FFF, ICHAR)) - Val(QQ(cnt, CNT2 - 1, FFF, ICHAR))) / (Val(QQ(0, CNT2, FFF, ICHAR)) - Val(QQ(0, CNT2 - 1, FFF, ICHAR)))  '直線の傾き求め
                                        End If
                                        PPP = Val(QQ(cnt, CNT2, FFF, ICHAR)) - SSS * Val(QQ(0, CNT2, FFF, ICHAR))    '切片（定数）求め
                                        FNUM = FNUM + 1
                                        QT(cnt) = SSS * AAA + PPP                                                       '原単位の計算
                                    End If
                                Next cnt
                                GoTo NET10
                            End If          'Using QQ(0, CNT2, FFF, ICHAR)
                        End If              'Using QQ(0, CNT2, FFF, ICHAR)

                    Next CNT2               'NEXT比例定数経済負荷順位
                    ' This point is reached only when all ten row keys are filled and AAA is above
                    ' row 10's key. After logging, control falls into NET10 with FNUM still 0, so
                    ' the result is QT(1), which is still 0.
                    SW3 = New System.IO.StreamWriter(ProjectPath & "NETU_STOP_" & CaseNo & ".txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
                    SW3.WriteLine("機器能力比 " & _
                                  QQ1(2, FFF, ICHAR) & " が効率ﾃｰﾌﾞﾙ範囲外のため運転できません。" & _
                                  "[" & III & "/" & JJJ & " " & KKK & "時" & " 機器No." & Mcode(ICHAR) & " " & QQ1(2, FFF, ICHAR) & "=" & AAA & "]")
                    SW3.Close()
                End If
NET10:
                ' In this second stage PPP holds the slope and SSS the intercept, the reverse of
                ' the first stage. The first column breakpoint at or above AAA111 sets the
                ' segment, and a value below column 2 extrapolates from columns 1 and 2.
                If FNUM > 1 Then                            '比例定数が複数ある場合
                    For cnt = 2 To FNUM                     'パーセントデータの数だけ繰り返し
                        If AAA111 <= Val(QQ(cnt, 0, FFF, ICHAR)) Then

                            If Val(QQ(cnt, 0, FFF, ICHAR)) - Val(QQ(cnt - 1, 0, FFF, ICHAR)) = 0 Then
                                PPP = 0.0#
                            Else
                                ' Example: breakpoints 50 and 100, QT values 0.9 and 1.1, AAA111 =
                                ' 80. PPP = 0.2 / 50 = 0.004 and SSS = 1.1 - 0.4 = 0.7, so the
                                ' result is 0.004 × 80 + 0.7 = 1.02.
                                PPP = (QT(cnt) - QT(cnt - 1)) / (Val(QQ(cnt, 0, FFF, ICHAR)) - Val(QQ(cnt - 1, 0, FFF, ICHAR)))  '直線の傾き求め
                            End If
                            SSS = QT(cnt) - PPP * Val(QQ(cnt, 0, FFF, ICHAR))        '切片（定数）求め
                            機器効率 = PPP * AAA111 + SSS
                            Exit Function
                        End If
                    Next cnt
                    ' AAA111 is above every column breakpoint. The message names the column
                    ' variable, and the result stays at its initial 0.
                    SW3 = New System.IO.StreamWriter(ProjectPath & "NETU_STOP_" & CaseNo & ".txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
                    SW3.WriteLine("機器能力比 " & _
                                  QQ1(1, FFF, ICHAR) & " が効率ﾃｰﾌﾞﾙ範囲外のため運転できません。" & _
                                  "[" & III & "/" & JJJ & " " & KKK & "時" & " 機器No." & Mcode(ICHAR) & " " & QQ1(1, FFF, ICHAR) & "=" & AAA111 & "]")
                    SW3.Close()
                Else                                        '比例定数が単一の場合
                    機器効率 = QT(1)
                End If

            ' This path repeats the QQ logic step for step, with PP, PP1 and PT in place of QQ,
            ' QQ1 and QT.
            Case "PC", "PH"                                                             '￥データ
                If CCC = "PC" Then FFF = 0 Else FFF = 1                                 'FFF:￥ヘッダー
                AAA111 = Src_data(PP1(1, FFF, ICHAR))
                If AAA111 = -99999 Then                                                     '主要な運転パラメータがＡＳＣなど(データが無い)の時
                    機器効率 = 1.0#                                                         '暫定的に計算に影響を及ぼさない様にする処置．
                    Exit Function
                End If
                AAA = Src_data(PP1(2, FFF, ICHAR))
                If AAA = -99999 Then                        '主要な運転パラメータがＡＳＣなど(データが無い)の時,ビッグボスからのとばっちり！
                    機器効率 = 1.0#                         '暫定的に計算に影響を及ぼさない様にする処置．今後データが揃ったら
                    Exit Function                           '   何とかする所．あんまし良い方法ではない！
                End If
                If PP(0, 2, FFF, ICHAR) = "" Then           '比例定数IIが指定されていない時：単純の比例式
                    FNUM = 0
                    For cnt = 1 To 21
                        If PP(cnt, 1, FFF, ICHAR) <> "" Then
                            FNUM = FNUM + 1
                            PT(FNUM) = Val(PP(cnt, 1, FFF, ICHAR))
                        End If
                    Next cnt
                Else
                    For CNT2 = 2 To 10

                        If PP(0, CNT2, FFF, ICHAR) = "" Then                        '比例定数が無いレベルの時、運転停止
                            機器効率 = 0.0#
                            SW3 = New System.IO.StreamWriter(ProjectPath & "NETU_STOP_" & CaseNo & ".txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))

                            SW3.WriteLine("機器能力比 " & _
                                PP1(2, FFF, ICHAR) & " が効率ﾃｰﾌﾞﾙ範囲外のため運転できません。" & _
                                "[" & III & "/" & JJJ & " " & KKK & "時" & " 機器No." & Mcode(ICHAR) & " " & PP1(2, FFF, ICHAR) & "=" & AAA & "]")

                            SW3.Close()
                            Exit Function
                        Else
                            '指定範囲以下の時 ----  Using PP(0, CNT2, FFF, ICHAR)
                            If AAA <= Val(PP(0, CNT2, FFF, ICHAR)) Then
                                FNUM = 0                                                                    '比例定数データ数カウンタ
                                For cnt = 1 To 21                                                                       'パーセントデータの数だけ繰り返し
                                    If PP(cnt, 0, FFF, ICHAR) <> "" Then                                                'パーセントデータがある時
                                        If Val(PP(0, CNT2, FFF, ICHAR)) - Val(PP(0, CNT2 - 1, FFF, ICHAR)) = 0 Then
                                            SSS = 0.0#
                                        Else
                                            SSS = (Val(PP(cnt, CNT2, FFF, ICHAR)) - Val(PP(cnt, CNT2 - 1, FFF, ICHAR))) / (Val(PP(0, CNT2, FFF, ICHAR)) - Val(PP(0, CNT2 - 1, FFF, ICHAR)))  '直線の傾き求め
                                        End If
                                        PPP = Val(PP(cnt, CNT2, FFF, ICHAR)) - SSS * Val(PP(0, CNT2, FFF, ICHAR))        '切片（定数）求め
                                        FNUM = FNUM + 1
                                        PT(cnt) = SSS * AAA + PPP                                                       '原単位の計算
                                    End If
                                Next cnt
                                GoTo NET30
                            End If          'Using Val(PP(0, CNT2, FFF, ICHAR))
                        End If              'Using Val(PP(0, CNT2, FFF, ICHAR))
                    Next CNT2
                    ' AAA is above row 10's key. As in the QQ path, control reaches NET30 with
                    ' FNUM = 0 and returns PT(1), which is still 0.
                    SW3 = New System.IO.StreamWriter(ProjectPath & "NETU_STOP_" & CaseNo & ".txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
                    SW3.WriteLine("機器能力比 " & _
                                  PP1(2, FFF, ICHAR) & " が効率ﾃｰﾌﾞﾙ範囲外のため運転できません。" & _
                                  "[" & III & "/" & JJJ & " " & KKK & "時" & " 機器No." & Mcode(ICHAR) & " " & PP1(2, FFF, ICHAR) & "=" & AAA & "]")
                    SW3.Close()
                End If
NET30:
                ' With a single filled column, PT(1) is returned and AAA111 is not used.
                If FNUM > 1 Then
                    For cnt = 2 To FNUM
                        If AAA111 <= Val(PP(cnt, 0, FFF, ICHAR)) Then
                            If Val(PP(cnt, 0, FFF, ICHAR)) - Val(PP(cnt - 1, 0, FFF, ICHAR)) = 0 Then
                                PPP = 0.0#
                            Else
                                PPP = (PT(cnt) - PT(cnt - 1)) / (Val(PP(cnt, 0, FFF, ICHAR)) - Val(PP(cnt - 1, 0, FFF, ICHAR)))  '直線の傾き求め
                            End If
                            SSS = PT(cnt) - PPP * Val(PP(cnt, 0, FFF, ICHAR))        '切片（定数）求め
                            機器効率 = PPP * AAA111 + SSS
                            Exit Function
                        End If
                    Next cnt
                    SW3 = New System.IO.StreamWriter(ProjectPath & "NETU_STOP_" & CaseNo & ".txt", True, System.Text.Encoding.GetEncoding("Shift-JIS"))
                    SW3.WriteLine("機器能力比 " & _
                                  PP1(1, FFF, ICHAR) & " が効率ﾃｰﾌﾞﾙ範囲外のため運転できません。" & _
                                  "[" & III & "/" & JJJ & " " & KKK & "時" & " 機器No." & Mcode(ICHAR) & " " & PP1(1, FFF, ICHAR) & "=" & AAA111 & "]")
                    SW3.Close()
                Else
                    機器効率 = PT(1)
                End If

            ' Only one interpolation stage is done here: row 0 of XX holds breakpoints and row 1
            ' holds values, both evaluated at the global XXQ and not at a Src_data lookup.
            Case "XPC", "XPH", "XP", "XQ"       '排出量直接入力 "XQ" added 2003/04/28
                If CCC = "XPC" Or CCC = "XP" Or CCC = "XQ" Then FFF = 0 Else FFF = 1    'FFF:排出量ヘッダー
                ' A non-positive XXQ short-circuits to 0 before any table is read.
                If XXQ <= 0 Then
                    機器効率 = 0.0#
                Else
                    ' With a single point, its value is returned without using XXQ.
                    If XX(2, 0, FFF, ICHAR) = "" Then               '排出量が内挿指定されていない場合
                        機器効率 = Val(XX(1, 1, FFF, ICHAR))
                        Exit Select
                    End If
                    For CNT2 = 2 To 21
                        ' An empty breakpoint ends the table. If XXQ is above every filled
                        ' breakpoint, the loop exits and the result is 0, with no log entry.
                        If XX(CNT2, 0, FFF, ICHAR) = "" Then                            '比例定数が無いレベルの時、運転停止
                            Exit For
                        Else
                            '指定範囲以下の時
                            If XXQ <= Val(XX(CNT2, 0, FFF, ICHAR)) Then
                                If Val(XX(CNT2, 0, FFF, ICHAR)) - Val(XX(CNT2 - 1, 0, FFF, ICHAR)) = 0 Then
                                    SSS = 0.0#
                                Else
                                    ' Example: breakpoints 10 and 20, values 5 and 9, XXQ = 15.
                                    ' SSS = 4 / 10 = 0.4 and PPP = 9 - 8 = 1, so the result is 0.4
                                    ' × 15 + 1 = 7. An XXQ below the first breakpoint extrapolates
                                    ' along the same segment.
                                    SSS = (Val(XX(CNT2, 1, FFF, ICHAR)) - Val(XX(CNT2 - 1, 1, FFF, ICHAR))) / (Val(XX(CNT2, 0, FFF, ICHAR)) - Val(XX(CNT2 - 1, 0, FFF, ICHAR)))  '直線の傾き求め
                                End If
                                PPP = Val(XX(CNT2, 1, FFF, ICHAR)) - SSS * Val(XX(CNT2, 0, FFF, ICHAR))       '切片（定数）求め
                                機器効率 = SSS * XXQ + PPP
                                Exit Function
                            End If
                        End If
                    Next CNT2
                    機器効率 = 0.0#
                End If

        End Select

    End Function


    '************************************************************************
    Function Src_data(ByVal CAG As String) As Double
        '************************************************************************
        Select Case CAG
            ' Maps a variable name read from a table header to the matching module-level value.
            ' "NON" and every unlisted name give -99999, which 機器効率 treats as no data.
            Case "TC" : Src_data = TC
            Case "TI" : Src_data = TI
            Case "TH" : Src_data = TH
            Case "TD" : Src_data = TD
            Case "TW" : Src_data = TW
            Case "TS" : Src_data = TS
            Case "DBO" : Src_data = DBO
            Case "WBO" : Src_data = WBO
            Case "XGO" : Src_data = XGO
            Case "HOO" : Src_data = HOO
            Case "DBR" : Src_data = DBR
            Case "WBR" : Src_data = WBR
            Case "XGR" : Src_data = XGR
            Case "HOR" : Src_data = HOR
            Case "XE" : Src_data = XXE
            ' All five XQ spellings share the single value XXQ.
            Case "XQ", "XQC", "XQH", "XQI", "XQR" : Src_data = XXQ
            Case "NON" : Src_data = -99999                          '運転ﾃﾞｰﾀ無しの戻り値
            Case Else       '尚、この他にXRフォームで設定するT2変数が存在する
                Src_data = -99999
        End Select

    End Function

    '************************************************************************
    Public Sub 冷却水温度テーブル読込()
        '************************************************************************
        '**既定の設定
        Dim BFF As String           '読込みバッファ
        Dim III As Integer          '運転パターン(1～10)
        Dim CNT As Integer

        ' The file is read as exactly seven comma-separated lines. Any lines after the seventh are
        ' ignored.
        SR1 = New System.IO.StreamReader(CdpFile, System.Text.Encoding.GetEncoding("Shift-JIS"))

        ' Column 0 of CTO is filled here and not from the file. It holds the breakpoints 0 to 30
        ' in steps of 5 that 冷却塔出口温度 uses for its second interpolation; they are read back with
        ' Val.
        CTO(1, 0) = 0
        CTO(2, 0) = 5
        CTO(3, 0) = 10
        CTO(4, 0) = 15
        CTO(5, 0) = 20
        CTO(6, 0) = 25
        CTO(7, 0) = 30

        For III = 1 To 7
            '１行目（ヘッダー）読み込み
            BFF = SR1.ReadLine()
            Commadata(BFF)
            ' Each line gives a row key WBL in field 1, a CTI value in field 2 and seven CTO
            ' values in fields 3 to 9.
            WBL(III) = Val(DATA(1))
            CTI(III) = Val(DATA(2))   '入口温度
            For CNT = 1 To 7
                CTO(CNT, III) = DATA(CNT + 2) '出口温度
            Next CNT
        Next III

        SR1.Close()
    End Sub

    '************************************************************************
    Public Function 冷却塔出口温度(ByVal KKK As Integer, ByVal JJJ As Integer, ByVal III As Integer) As Double
        '************************************************************************

        Dim CTO2(7) As Double                        '出口温度比例定数計算ノート
        Dim CNT As Integer
        Dim CNT2 As Integer
        Dim CNT3 As Integer
        Dim AAA As Double       '傾き
        Dim BBB As Double       '切片
        ' KKK, JJJ and III are not used. The first stage picks the first row CNT from 2 whose WBL
        ' is at or below WBO, and interpolates every filled CTO column between rows CNT - 1 and
        ' CNT at WBO. CNT2 counts the filled cells in that row.
        For CNT = 2 To 7
            If WBO >= WBL(CNT) Then
                CNT2 = 0                                                                   '比例定数データ数カウンタ
                For CNT3 = 1 To 7                                                                       'パーセントデータの数だけ繰り返し
                    If CTO(CNT3, CNT) <> "" Then                                                'パーセントデータがある時
                        CNT2 = CNT2 + 1
                        '同じ湿球温度の時は、傾き（AAA）を0とする
                        If WBL(CNT) - WBL(CNT - 1) = 0 Then
                            AAA = 0.0#
                        Else
                            AAA = (Val(CTO(CNT3, CNT)) - Val(CTO(CNT3, CNT - 1))) / (WBL(CNT) - WBL(CNT - 1))  '直線の傾き求め
                        End If
                        BBB = Val(CTO(CNT3, CNT)) - AAA * WBL(CNT)    '切片（定数）求め
                        ' Example: WBL values 20 and 25 with CTO 30 and 32, and WBO = 22. AAA = 2
                        ' / 5 = 0.4 and BBB = 32 - 10 = 22, so CTO2 = 0.4 × 22 + 22 = 30.8.
                        CTO2(CNT3) = AAA * WBO + BBB                                                        '原単位の計算
                    End If
                Next CNT3
                GoTo NET20
            End If
        Next CNT
        ' No row met the test, so rows 6 and 7 are used and extrapolated to WBO.
        CNT2 = 0                                                                   '比例定数データ数カウンタ
        For CNT3 = 1 To 7                                                                       'パーセントデータの数だけ繰り返し
            If CTO(CNT3, 7) <> "" Then                                                  'パーセントデータがある時
                CNT2 = CNT2 + 1
                '同じ湿球温度の時は、傾き（AAA）を0とする
                If WBL(7) - WBL(6) = 0 Then
                    AAA = 0.0#
                Else
                    AAA = (Val(CTO(CNT3, 7)) - Val(CTO(CNT3, 6))) / (WBL(7) - WBL(6))  '直線の傾き求め
                End If
                BBB = Val(CTO(CNT3, 7)) - AAA * WBL(7)    '切片（定数）求め
                CTO2(CNT3) = AAA * WBO + BBB                                                        '原単位の計算
            End If
        Next CNT3

NET20:
        ' The second stage interpolates the CTO2 values against the column breakpoints in CTO(*,
        ' 0), again at WBO. The first breakpoint at or above WBO sets the segment.
        For CNT = 2 To CNT2                                                         'パーセントデータの数だけ繰り返し
            If WBO <= Val(CTO(CNT, 0)) Then
                '同じ湿球温度の時は、傾き（AAA）を0とする
                If Val(CTO(CNT, 0)) - Val(CTO(CNT - 1, 0)) = 0 Then
                    AAA = 0.0#
                Else
                    ' Example: CTO2 values 28 and 30 at breakpoints 5 and 10, and WBO = 7. AAA = 2
                    ' / 5 = 0.4 and BBB = 30 - 4 = 26, so the result is 0.4 × 7 + 26 = 28.8.
                    AAA = (CTO2(CNT) - CTO2(CNT - 1)) / (Val(CTO(CNT, 0)) - Val(CTO(CNT - 1, 0)))  '直線の傾き求め
                End If
                BBB = CTO2(CNT) - AAA * Val(CTO(CNT, 0))   '切片（定数）求め
                冷却塔出口温度 = AAA * WBO + BBB          '原単位の計算
                Exit Function
            End If
        Next CNT
        ' WBO is above every breakpoint up to CNT2, so the last two filled columns are
        ' extrapolated.
        If Val(CTO(CNT2, 0)) - Val(CTO(CNT2 - 1, 0)) = 0 Then
            AAA = 0.0#
        Else
            AAA = (CTO2(CNT2) - CTO2(CNT2 - 1)) / (Val(CTO(CNT2, 0)) - Val(CTO(CNT2 - 1, 0)))  '直線の傾き求め
        End If
        BBB = CTO2(CNT2) - AAA * Val(CTO(CNT2, 0))     '切片（定数）求め
        冷却塔出口温度 = AAA * WBO + BBB          '原単位の計算

    End Function


    '************************************************************************
    Public Sub WERR(ByVal [Mes] As String)
        '************************************************************************
        ' （名  称） ： エラーメッセージの表示と強制終了
        ' （機  能） ： MsgBoxを利用しメッセージを表示し、強制終了
        ' （形  式） ： WERR([Mes] As String)
        ' （備  考） ： なし
        '************************************************************************
        MsgBox([Mes], vbExclamation, "原単位管理ﾂｰﾙ")
    End Sub

End Module
