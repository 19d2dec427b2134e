' Builders for Kucho's inputs: Cal_Kucho_<c>.dat, Cal_Zone_<c>.dat and the globals Fuka and
' AirCond leave behind (TDAT, Fcnt, GDB, GAH). For any test that runs Kucho.空調運転計算.
Module KuchoInput
    ''' <summary>
    ''' Calendar year 2020, day hours 8 to 18, nr usage units, the sample COP and cooling-water
    ''' files, and room loads cleared for nz zones (Fcnt 1).
    ''' </summary>
    Sub KuchoGlobals(ByVal nz As Integer, ByVal nr As Integer)
        Yflg = 0 : NEN = 2020 : DTIME(1) = 8 : DTIME(2) = 18 : RCNT = nr : TRNS = 0
        CopFile = MachineEfficiencyTests.Sample("COP.dat")
        CdpFile = MachineEfficiencyTests.Sample("CDP.dat")
        MachineEfficiency.機器特性ファイル読込()
        MachineEfficiency.冷却水温度テーブル読込()
        ReDim TDAT(3, 24, 31, 12, nz), Fcnt(nz)
        For z = 1 To nz : Fcnt(z) = 1 : Next
    End Sub

    ''' <summary>Marks day d of month m as a calculated weekday for every zone, outdoor db (C) and x (g/kg).</summary>
    Sub KuchoDay(ByVal m As Integer, ByVal d As Integer, ByVal db As Double, ByVal x As Double)
        For h = 1 To 24
            For z = 1 To TDAT.GetUpperBound(4)
                TDAT(0, h, d, m, z) = 1 : TDAT(1, h, d, m, z) = 2
            Next
            GDB(h, d, m) = db : GAH(h, d, m) = x
        Next
    End Sub

    ''' <summary>
    ''' Writes Cal_Kucho_c.dat with one AC-1 unit per row {zone, cooling cap, heating cap,
    ''' cooling flow, heating flow, RN}: 1 machine, no fan, no outdoor air, cooling and heating
    ''' all hours of period 1, sensible room load only (column 55). Its coil load is then the
    ''' zone's TDAT(2) as long as it stays within the capacity. Cal_Zone_c.dat gets zones 1 to
    ''' nz: whole year in period 1, hours 1 to 24, room 26 C 50 %.
    ''' </summary>
    Sub WriteKucho(ByVal c As Integer, ByVal nz As Integer, ByVal ParamArray u()() As Double)
        Dim L As New Collections.Generic.List(Of String) From {CStr(u.Length), CStr(nz)}
        For i = 0 To u.Length - 1
            Dim p(60) As String
            For j = 1 To 60 : p(j) = "0" : Next
            p(4) = CStr(u(i)(1)) : p(5) = CStr(u(i)(2)) : p(6) = CStr(u(i)(3)) : p(7) = CStr(u(i)(4))
            p(21) = "31" : p(31) = "31" : p(41) = "31" : p(55) = "1" : p(58) = "1" : p(60) = "1"
            L.AddRange({CStr(i + 1), CStr(u(i)(0)), "AC-1", "-1"})
            For j = 1 To 60 : L.Add(p(j)) : Next
            For j = 1 To 12 : L.Add("0") : Next
            L.AddRange({"0", "0", "0", CStr(u(i)(5)), "", "1"})
        Next
        L.AddRange({"1", "5", "5", "10", "0", "0", "0", "0", "1"})
        For j = 1 To 120 : L.Add("0") : Next
        WriteSjis(ProjectPath & "Cal_Kucho_" & c & ".dat", L.ToArray())
        Dim zl(nz - 1) As String
        For z = 1 To nz
            zl(z - 1) = z & ",1,1,1,24,0,0,100,1/1,12/31,,,26,26,50,50,,,,,0,0,0,0,,,,,0,0,0,0"
        Next
        WriteSjis(ProjectPath & "Cal_Zone_" & c & ".dat", zl)
    End Sub
End Module
