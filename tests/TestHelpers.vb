' Shared set-up for the tests: the modules keep their state in globals, so every test starts
' from a fresh project folder and resets the flags the steps check.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestHelpers
    ''' <summary>
    ''' Makes an empty project folder, points ProjectPath at it and HerePath at the exe's folder,
    ''' as RunCalculation does, and clears the run flags.
    ''' </summary>
    Function NewProject() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "esum_" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(dir)
        ProjectPath = dir
        HerePath = Path.GetDirectoryName(GetType(Main).Assembly.Location) & "\"
        ERflg = 0
        Canceled = False
        DBF = 0
        CaseNo = 0
        CaseNam = "CASE0"
        Return dir
    End Function

    ''' <summary>Writes lines as Shift-JIS, the encoding every input file of the program uses.</summary>
    Sub WriteSjis(ByVal file As String, ByVal ParamArray lines() As String)
        IO.File.WriteAllLines(file, lines, Text.Encoding.GetEncoding("Shift-JIS"))
    End Sub

    Function ReadSjis(ByVal file As String) As String()
        Return IO.File.ReadAllLines(file, Text.Encoding.GetEncoding("Shift-JIS"))
    End Function
End Module
