Imports System.IO
Imports Xunit

Public Class ReservoirRoutingTests

    ' Prismatic reservoir: volume 100000 m3 per metre from 0 to 20 m; outflow 2 m3/s per metre;
    ' hourly triangular inflow peaking at peak m3/s at hour 6; secondCurve, that curve chosen twice.
    Private Function Route(crest As String, initialLevel As String, peak As Double, ByRef folder As String, Optional secondCurve As Boolean = False) As Integer
        folder = ScriptRunner.NewFolder()
        ' Volume rises linearly to 2000000 m3 at 20 m, which is 100000 m3 per metre, the factor
        ' the balance check uses.
        File.WriteAllLines(folder & "volume.csv", {"Level,Volume", "0,0", "20,2000000"})
        ' 40 m3/s at 20 m is 2 m3/s per metre of level.
        File.WriteAllLines(folder & "q1.csv", {"Level,Discharge", "0,0", "20,40"})
        ' Rows for hours 0 to 48; inflow is 0 at hour 0, reaches peak at hour 6 and is 0 from hour
        ' 12 on, e.g. peak 50 at hour 3 gives 25.
        File.WriteAllLines(folder & "flood.csv", {"Time,F1"}.Concat(Enumerable.Range(0, 49).Select(Function(h) h & "," & peak * Math.Max(0, 1 - Math.Abs(h - 6) / 6.0))))
        ' Discharge_Curve_2 is empty unless secondCurve is set, and the Method line is appended
        ' after the pairs.
        Dim settings As String = ScriptRunner.Settings("Name_Dam", "D", "Height_Dam", crest, "Initial_Level", initialLevel, "Length_Dam", "10",
            "Water_Level_Curve", folder & "volume.csv", "Discharge_Curve_1", folder & "q1.csv", "Discharge_Curve_2", If(secondCurve, folder & "q1.csv", ""),
            "Hydrographs", folder & "flood.csv", "outputDir", folder.TrimEnd("/"c), "Coef_Discharge", "2.1") & "Method= ""Modified Puls""" & vbLf
        Return ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {{"Reservoir_Routing_script.r", TeREsA.My.Resources.Reservoir_Routing_script}},
            "Reservoir_Routing.Renviron", settings, """" & folder & "Reservoir_Routing_script.r"" --vanilla")
    End Function

    ' Rows of F1_Routing.csv as (time, inflow, level, outflow).
    Private Function Routed(folder As String) As Double()()
        ' The header is skipped and each field is parsed with the invariant culture.
        Return ScriptRunner.ReadTable(folder & "F1_Routing.csv").Skip(1).Select(Function(r) r.Select(Function(v) ScriptRunner.Number(v)).ToArray()).ToArray()
    End Function

    <Fact>
    Public Sub OutflowPeakIsLowerAndLaterAndVolumesBalance()
        Dim folder As String = Nothing
        Assert.Equal(0, Route("100", "0", 50, folder))
        Dim rows = Routed(folder)
        ' OrderByDescending then First picks the row with the largest inflow; ties keep the
        ' earlier row.
        Dim peakIn = rows.OrderByDescending(Function(r) r(1)).First()
        Dim peakOut = rows.OrderByDescending(Function(r) r(3)).First()
        ' Routing through storage must lower the peak and move it later.
        Assert.True(peakOut(3) < peakIn(1))
        Assert.True(peakOut(0) > peakIn(0))
        ' Trapezoidal inflow minus outflow volume equals the storage change.
        Dim balance As Double = 0
        For k As Integer = 1 To rows.Length - 1
            ' Trapezoid rule over each 3600 s step: the mean of the two inflows minus the mean of
            ' the two outflows, times the step.
            balance += 3600 * ((rows(k - 1)(1) + rows(k)(1)) - (rows(k - 1)(3) + rows(k)(3))) / 2
        Next
        ' Storage change is 100000 m3 per metre of level change, compared to the nearest whole
        ' number.
        Assert.Equal(100000 * (rows.Last()(2) - rows(0)(2)), balance, 0)
        Assert.Contains("crest overtopped: no", File.ReadAllText(folder & "Reservoir_Routing.log"))
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "Reservoir_Routing.log"))
    End Sub

    <Fact>
    Public Sub BothDischargeCurvesAndTheOverflowAboveTheCrestAddUp()
        Dim folder As String = Nothing
        ' A 3 m crest and a peak of 100 push the level above the crest, and the same curve is used
        ' twice as the second discharge curve.
        Assert.Equal(0, Route("3", "0", 100, folder, secondCurve:=True))
        Dim above = Routed(folder).Where(Function(r) r(2) > 3).ToArray()
        Assert.NotEmpty(above)
        For Each r In above
            ' The outflow is twice 2 m3/s per metre plus a weir of 2.1 x length 10 x head^1.5; a
            ' level of 4 m gives 16 + 21 = 37.
            Assert.Equal(2 * 2 * r(2) + 2.1 * 10 * (r(2) - 3) ^ 1.5, r(3), 3)
        Next
        Assert.Contains("crest overtopped: yes", File.ReadAllText(folder & "Reservoir_Routing.log"))
    End Sub

    <Fact>
    Public Sub InitialLevelOutsideTheCurveStops()
        Dim folder As String = Nothing
        ' The initial level of 25 m lies above the volume curve's top of 20 m.
        Assert.Equal(1, Route("100", "25", 50, folder))
        Assert.Equal("PROCESS STOPPED", ScriptRunner.LastLine(folder & "Reservoir_Routing.log"))
    End Sub

End Class
