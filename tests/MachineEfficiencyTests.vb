' Reads the shipped sample/COP.dat (1 AC-1, 2 HS-1, 3 HS-2) and sample/CDP.dat.
Public Class MachineEfficiencyTests
    ''' <summary>
    ''' Starts at the test assembly's folder and moves up one parent at a time until a "sample"
    ''' folder holding the named file is found; the loop has no other exit.
    ''' </summary>
    Shared Function Sample(ByVal name As String) As String
        Dim d = Path.GetDirectoryName(New Uri(GetType(MachineEfficiencyTests).Assembly.CodeBase).LocalPath)
        Do Until IO.File.Exists(Path.Combine(d, "sample", name))
            d = Path.GetDirectoryName(d)
        Loop
        Return Path.Combine(d, "sample", name)
    End Function

    ''' <summary>
    ''' Each test starts in a new project with both sample tables already loaded, so 機器効率 and
    ''' 冷却塔出口温度 can be called directly.
    ''' </summary>
    Sub New()
        NewProject()
        CopFile = Sample("COP.dat")
        CdpFile = Sample("CDP.dat")
        機器特性ファイル読込()
        冷却水温度テーブル読込()
    End Sub

    <Fact>
    Sub CopFileReaderFillsEveryRecordAndBothBlocks()
        機器特性ファイル読込()
        Assert.Equal(3, Mcnt)
        Assert.Equal(3, 機器特性("HS-2"))
        Assert.Equal({"TW", "35", "0.8", "TC"}, {QQ1(2, 0, 3), QQ(0, 2, 0, 3), QQ(2, 1, 0, 3), PP1(2, 0, 3)})
        Assert.Equal({"0.2", "TH", "1.1"}, {XX(1, 1, 0, 1), QQ1(2, 1, 2), QQ(1, 1, 1, 2)})
    End Sub

    <Fact>
    Sub QcAndPcInterpolateRowsThenColumns()
        ' 機器効率 reads the load ratio and cooling-water temperature from the globals XXQ and TW, so
        ' each test sets them before calling it.
        XXQ = 0.6
        TW = 30
        Assert.Equal(1.1, 機器効率(2, "QC", 1, 1, 1), 9)
        Assert.Equal(1.0, 機器効率(3, "QC", 1, 1, 1), 9)
        Assert.Equal(0.8, 機器効率(3, "PC", 1, 1, 1), 9)
        Assert.Equal(1.0, 機器効率(2, "PC", 1, 1, 1), 9)
    End Sub

    <Fact>
    Sub OutOfTableStopsAndAppendsToStopFile()
        ' The arguments are hour, day, month, so (13, 2, 8) shows up in the stop line as "8/2
        ' 13時".
        XXQ = 0.6
        TW = 40
        Assert.Equal(0.0, 機器効率(3, "QC", 13, 2, 8))
        XXQ = 1.5
        Assert.Equal(0.0, 機器効率(2, "QC", 14, 2, 8))
        Assert.Equal({"機器能力比 TW が効率ﾃｰﾌﾞﾙ範囲外のため運転できません。[8/2 13時 機器No.HS-2 TW=40]",
                      "機器能力比 XQ が効率ﾃｰﾌﾞﾙ範囲外のため運転できません。[8/2 14時 機器No.HS-1 XQ=1.5]"},
                     ReadSjis(ProjectPath & "NETU_STOP_0.txt"))
    End Sub

    <Fact>
    Sub XqInterpolatesAndGivesZeroOutside()
        XXQ = 0.5
        Assert.Equal(0.6, 機器効率(1, "XQ", 1, 1, 1), 9)
        ' Out-of-range XQ gives 0, and unlike QC it writes no stop line, as the final assert
        ' checks.
        XXQ = 0
        Assert.Equal(0.0, 機器効率(1, "XQ", 1, 1, 1))
        XXQ = 1.2
        Assert.Equal(0.0, 機器効率(1, "XQ", 1, 1, 1))
        Assert.False(IO.File.Exists(ProjectPath & "NETU_STOP_0.txt"))
    End Sub

    <Fact>
    Sub XqWithOnePointGivesItsValue()
        ' AC-1's table cut to its one point: quantity 1, value 0.5.
        Dim cop = ReadSjis(Sample("COP.dat"))
        cop(25) = cop(25).Replace("XQ,0,1,", "XQ,1,,")
        cop(27) = cop(27).Replace("XQ,0.2,1,", "XQ,0.5,,")
        ' The edited table goes into the project folder and CopFile is pointed at it, so the
        ' shipped sample is left unchanged.
        CopFile = ProjectPath & "COP.dat"
        WriteSjis(CopFile, cop)
        機器特性ファイル読込()
        XXQ = 0.3
        Assert.Equal(0.5, 機器効率(1, "XQ", 1, 1, 1))
    End Sub

    <Fact>
    Sub CoolingTowerOutletFromTable()
        Assert.Equal({30.0, 5.0}, {WBL(1), CTI(7)})
        Assert.Equal({"30", "35.2"}, {CTO(7, 0), CTO(7, 1)})
        ' 冷却塔出口温度 reads the wet bulb from the global WBO, so it is set before each call.
        WBO = 26
        Assert.Equal(31.04, 冷却塔出口温度(1, 1, 1), 9)
        WBO = -2
        Assert.Equal(1.92, 冷却塔出口温度(1, 1, 1), 9)
        WBO = 32
        Assert.Equal(37.28, 冷却塔出口温度(1, 1, 1), 9)
    End Sub
End Class
