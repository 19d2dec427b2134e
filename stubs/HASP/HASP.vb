' Stand-in for the outside room load engine HASP.exe, which can't be had here. It is not that
' engine: a plain steady-state balance so that Fuka can run, with loads that follow the weather
' and the room. Fuka starts it in HerePath after writing there:
'   input.dat  one room block of HASP_<case>.dat, NAME line to CONT line. The stand-in takes the
'              floor area in m2 from column 11 of a line starting with "AREA"; without that line
'              it writes no RESULT.dat and exits with 1.
'   kisho.dat  7-line weather records, line 1 dry bulb T*10+500, line 2 humidity g/kg*10, in 24
'              fields of 3 characters; columns 73-74 the year or "-1" (warm-up day), 75-76 month,
'              77-78 day, 79 day type. A blank line ends it.
'   kikan.dat  the season lines; not used here, as the set point is the same all year.
' It writes RESULT.dat, the name Fuka deletes before each run (Fuka opens it as Result.dat, which
' Windows and MONO_IOMAP=all find whatever the case): a header line, then for every day that is not
' a warm-up day 24 rows
' month,day,day type,hour,outdoor dry bulb,outdoor humidity,sensible,latent (Mcal/h, + cooling),
' sensible = area * UA * (outdoor - indoor dry bulb), latent = area * XA * (outdoor - indoor humidity).
Module Engine
    Const TIN As Double = 26.0   ' indoor dry bulb, C
    Const XIN As Double = 10.5   ' indoor humidity, g/kg (26 C, 50 %)
    Const UA As Double = 0.004   ' sensible load, Mcal/h per m2 and K
    Const XA As Double = 0.0008  ' latent load, Mcal/h per m2 and g/kg

    Function Main() As Integer
        Dim sjis = Text.Encoding.GetEncoding("Shift-JIS")
        Dim area As Double = -1
        For Each s In File.ReadAllLines("input.dat", sjis)
            If s.StartsWith("AREA") Then area = Val(Mid(s, 11))
        Next
        If area < 0 Then
            Console.Error.WriteLine("input.dat: no AREA line")
            Return 1
        End If

        Dim w = File.ReadAllLines("kisho.dat", sjis)
        Dim rows As New List(Of String) From {"MONTH,DAY,TYPE,HOUR,DB,XG,SENSIBLE,LATENT"}
        For i = 0 To w.Length - 2 Step 7
            If Trim(w(i)) = "" Then Exit For
            If Mid(w(i), 73, 2) <> "-1" Then
                For h = 1 To 24
                    Dim db = (Val(Mid(w(i), h * 3 - 2, 3)) - 500) / 10
                    Dim xg = Val(Mid(w(i + 1), h * 3 - 2, 3)) / 10
                    rows.Add(Val(Mid(w(i), 75, 2)) & "," & Val(Mid(w(i), 77, 2)) & "," & Val(Mid(w(i), 79, 1)) & "," & h & "," & db & "," & xg & "," &
                             Math.Round(area * UA * (db - TIN), 4) & "," & Math.Round(area * XA * (xg - XIN), 4))
                Next
            End If
        Next
        File.WriteAllLines("RESULT.dat", rows, sjis)
        Return 0
    End Function
End Module
