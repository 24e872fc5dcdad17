Imports System.IO
Imports Xunit

Public Class IDFComputingTests

    ' Hourly rainfall from 2001: dry but for one shower a year, on 1 June at noon.
    Private Sub WriteSeries(file As String, showers As Double())
        Dim lines As New List(Of String) From {"Date,Rain"}
        Dim hour As New DateTime(2001, 1, 1)
        ' The loop covers showers.Length whole years from 2001, one hour per line, so each element
        ' of showers becomes that year's annual maximum.
        While hour.Year < 2001 + showers.Length
            ' Every hour but 1 June at 12:00 is 0, so a year's 1 h maximum and its 24 h total both
            ' equal its shower.
            lines.Add(hour.ToString("yyyy-MM-dd HH:mm") & "," & If(hour.Month = 6 AndAlso hour.Day = 1 AndAlso hour.Hour = 12, showers(hour.Year - 2001), 0))
            hour = hour.AddHours(1)
        End While
        IO.File.WriteAllLines(file, lines)
    End Sub

    Private Function Compute(folder As String) As Integer
        ' Duration and ReturnPeriod are written as R vectors, not as quoted pairs; the tests
        ' expect their nonzero entries to yield durations 1 and 24 h and return periods 10 and 100
        ' years.
        Dim settings As String = ScriptRunner.Settings("inputDir", folder & "input", "outputDir", folder.TrimEnd("/"c)) &
            "Duration = c(""1"", ""0"", ""0"", ""0"", ""0"", ""24"", ""0"", ""0"" ,0)" & vbLf &
            "ReturnPeriod = c(""0"", ""0"", ""10"", ""0"", ""0"", ""0"", ""100"", ""0"" , ""0"" , ""0"",0 )" & vbLf &
            ScriptRunner.Settings("sep.data", ",")
        Return ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {
            {"interface_RS_functions.r", TeREsA.My.Resources.interface_RS_functions},
            {"IDF_Computing_script.r", TeREsA.My.Resources.IDF_Computing_script}},
            "IDFi.Renviron", settings, """" & folder & "IDF_Computing_script.r"" --vanilla")
    End Function

    <Fact>
    Public Sub OneHourTenYearIntensityIsTheGumbelQuantileOfTheAnnualMaxima()
        Dim folder As String = ScriptRunner.NewFolder()
        Directory.CreateDirectory(folder & "input")
        Dim maxima As Double() = {10, 20, 15, 30, 25}
        WriteSeries(Path.Combine(folder & "input", "S1.csv"), maxima)
        Assert.Equal(0, Compute(folder))
        Dim table = ScriptRunner.ReadTable(folder & "S1_IDF.csv")
        Assert.Equal({"Duration", "T10", "T100"}, table(0))
        Assert.Equal({"1", "24"}, table.Skip(1).Select(Function(r) r(0)))
        Dim m As Double = maxima.Average()
        ' Sample standard deviation with n - 1: squared deviations 100, 0, 25, 100 and 25 sum to
        ' 250, and 250 / 4 = 62.5 gives s ≈ 7.906.
        Dim s As Double = Math.Sqrt(maxima.Sum(Function(x) (x - m) ^ 2) / (maxima.Length - 1))
        ' Gumbel scale by moments: sqrt(6) x 7.906 / pi ≈ 6.164.
        Dim alpha As Double = Math.Sqrt(6) * s / Math.PI
        ' The location is m minus Euler's constant times alpha, and T = 10 gives a non-exceedance
        ' of 0.9; here 20 - 3.558 + 6.164 x 2.250 ≈ 30.31.
        Dim expected As Double = m - 0.5772157 * alpha - alpha * Math.Log(-Math.Log(0.9))
        ' Compared to five decimal places.
        Assert.Equal(expected, ScriptRunner.Number(table(1)(1)), 5)
        ' The 24 h depths are the same showers, so the intensity is 24 times lower.
        Assert.Equal(expected / 24, ScriptRunner.Number(table(2)(1)), 5)
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "IDF_Computing.log"))
    End Sub

    <Fact>
    Public Sub DurationShorterThanTheTimeStepIsLeftOut()
        Dim folder As String = ScriptRunner.NewFolder()
        Directory.CreateDirectory(folder & "input")
        ' 730 daily values give a 24 h time step, so the 1 h duration asked for in the settings
        ' cannot be formed.
        ScriptRunner.WriteDailySeries(Path.Combine(folder & "input", "Daily.csv"), "Rain", New DateTime(2001, 1, 1),
            Enumerable.Range(0, 730).Select(Function(d) CDbl(d Mod 100)))
        Assert.Equal(0, Compute(folder))
        ' Only the 24 h row should remain under the header.
        Assert.Equal({"24"}, ScriptRunner.ReadTable(folder & "Daily_IDF.csv").Skip(1).Select(Function(r) r(0)))
        Assert.Contains("Daily: durations shorter than the time step (24 h) left out: 1 h", File.ReadAllText(folder & "IDF_Computing.log"))
    End Sub

    <Fact>
    Public Sub SeriesShorterThanTwoYearsStops()
        Dim folder As String = ScriptRunner.NewFolder()
        Directory.CreateDirectory(folder & "input")
        ' A single year of data must stop the run, and the log must name the file.
        WriteSeries(Path.Combine(folder & "input", "Short.csv"), {10})
        Assert.Equal(1, Compute(folder))
        Assert.Contains("Short.csv", File.ReadAllText(folder & "IDF_Computing.log"))
        Assert.Equal("PROCESS STOPPED", ScriptRunner.LastLine(folder & "IDF_Computing.log"))
    End Sub

End Class
