Imports System.IO
Imports Xunit

''' <summary>
''' Runs the frequency analysis script on daily series whose annual maxima are known, and checks its
''' Normal, Gumbel and Pearson III quantiles and its stop on a too-short record.
''' </summary>
Public Class FrequencyAnalysisTests

    ''' <summary>
    ''' Ten annual maxima: mean 19.6, sample standard deviation about 6.67.
    ''' </summary>
    Private Shared ReadOnly Maxima As Double() = {10, 20, 15, 30, 25, 12, 18, 22, 28, 16}

    ' One daily series per station from 2000: 1 mm a day and each year's maximum on 10 April.
    Private Function Analyse(stations As Dictionary(Of String, Double()), distribution As String, ByRef folder As String) As Integer
        folder = ScriptRunner.NewFolder()
        Dim input As String = folder & "input"
        Directory.CreateDirectory(input)
        For Each station In stations
            Dim values As New List(Of Double)
            Dim day As New DateTime(2000, 1, 1)
            ' One year per maximum: the series runs from 2000-01-01 to the last day of year 2000 +
            ' length − 1.
            While day.Year < 2000 + station.Value.Length
                ' Day 100 of each year carries that year's maximum; every other day is 1, below
                ' every maximum used here, so the annual maxima are exactly the listed values.
                values.Add(If(day.DayOfYear = 100, station.Value(day.Year - 2000), 1))
                day = day.AddDays(1)
            End While
            ScriptRunner.WriteDailySeries(Path.Combine(input, station.Key & ".csv"), "Q", New DateTime(2000, 1, 1), values)
        Next
        ' Distribution and ReturnPeriod are positional vectors in which 0 leaves a slot unused;
        ' return periods 10 and 100 plus AddReturnPeriod 20 yield rows 10, 20 and 100.
        Dim settings As String = "inputDir = """ & input & """" & vbLf & "outputDir = """ & folder.TrimEnd("/"c) & """" & vbLf &
            "sep.data = "","" " & vbLf & "StationName = ""all""" & vbLf & "Pattern = """"" & vbLf &
            "Distribution = c(" & distribution & " )" & vbLf &
            "ReturnPeriod = c(""0"", ""10"", ""0"", ""0"", ""100"", ""0"" , ""0"" , ""0"" )" & vbLf &
            ScriptRunner.Settings("AddReturnPeriod", "20", "Type_Data", "Discharge", "Column_Data", "Q",
                                  "Display_Data", "Peak discharge", "Unit_Data", "m3/s", "Time_Interval", "Daily")
        Return ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {
            {"MELRARIO_Lib.r", TeREsA.My.Resources.MELRARIO_Lib},
            {"Frequency_Analysis_script.r", TeREsA.My.Resources.Frequency_Analysis_script}},
            "Frequency_Analysisi.Renviron", settings, """" & folder & "Frequency_Analysis_script.r"" --vanilla")
    End Function

    <Fact>
    Public Sub GumbelAndNormalQuantilesOfTheAnnualMaxima()
        Dim folder As String = Nothing
        ' Normal fills the first Distribution slot and Gumbel the fourth; the output columns
        ' follow that order.
        Assert.Equal(0, Analyse(New Dictionary(Of String, Double()) From {{"S1", Maxima}},
                                """Normal"", ""0"", ""0"", ""Gumbel"", ""0"", ""0"" , ""0""", folder))
        Dim table = ScriptRunner.ReadTable(folder & "S1_Quantiles.csv")
        Assert.Equal({"ReturnPeriod", "Normal", "Gumbel"}, table(0))
        Assert.Equal({"10", "20", "100"}, table.Skip(1).Select(Function(r) r(0)))
        ' Method of moments: mean and sample standard deviation of the maxima.
        Dim m As Double = Maxima.Average()
        Dim s As Double = Math.Sqrt(Maxima.Sum(Function(x) (x - m) ^ 2) / (Maxima.Length - 1))
        Dim alpha As Double = Math.Sqrt(6) * s / Math.PI
        Dim u As Double = m - 0.5772157 * alpha
        ' 1.2815516 and 2.3263479 are the standard normal quantiles for 0.9 and 0.99, giving about
        ' 28.15 and 35.12 here.
        Assert.Equal(m + 1.2815515655446 * s, Number(table(1)(1)), 5)
        Assert.Equal(m + 2.3263478740408 * s, Number(table(3)(1)), 5)
        ' Gumbel by moments: alpha ≈ 5.20 and u ≈ 16.60, so the 10-year value is u + 2.2504 ×
        ' alpha ≈ 28.30.
        Assert.Equal(u - alpha * Math.Log(-Math.Log(0.9)), Number(table(1)(2)), 5)
        Assert.Equal(u - alpha * Math.Log(-Math.Log(0.99)), Number(table(3)(2)), 5)
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "Frequency_Analysis.log"))
    End Sub

    <Fact>
    Public Sub PearsonThreeQuantilesAreTheShiftedGammaOnes()
        Dim folder As String = Nothing
        Assert.Equal(0, Analyse(New Dictionary(Of String, Double()) From {{"S1", Maxima}},
                                """0"", ""0"", ""0"", ""0"", ""0"", ""PearsonIII"" , ""0""", folder))
        Dim n As Integer = Maxima.Length
        Dim m As Double = Maxima.Average()
        Dim s As Double = Math.Sqrt(Maxima.Sum(Function(x) (x - m) ^ 2) / (n - 1))
        ' Bias-adjusted sample skewness; these maxima give g ≈ 0.195.
        Dim g As Double = n * Maxima.Sum(Function(x) (x - m) ^ 3) / ((n - 1) * (n - 2) * s ^ 3)
        ' Gamma quantile for shape 4/g^2 and scale s*g/2, from R's qgamma.
        Dim expression As String = String.Format(Globalization.CultureInfo.InvariantCulture,
            "cat(format({0} + qgamma(c(0.9, 0.99), {1}, scale = {2}), digits = 15))", m - 2 * s / g, 4 / g ^ 2, s * g / 2)
        ' R prints both quantiles separated by a space, at 15 significant digits.
        Dim expected As String() = ScriptRunner.RunR(expression).Split(" "c)
        Dim table = ScriptRunner.ReadTable(folder & "S1_Quantiles.csv")
        ' Rows 1 and 3 are the 10- and 100-year periods, as in the Gumbel test.
        Assert.Equal(Number(expected(0)), Number(table(1)(1)), 4)
        Assert.Equal(Number(expected(1)), Number(table(3)(1)), 4)
    End Sub

    <Fact>
    Public Sub StationWithFewerThanThreeYearsStops()
        Dim folder As String = Nothing
        ' Short has only two years of maxima, so the run stops with exit code 1 and its log names
        ' that station.
        Assert.Equal(1, Analyse(New Dictionary(Of String, Double()) From {{"S1", Maxima}, {"Short", {5, 8}}},
                                """Normal"", ""0"", ""0"", ""0"", ""0"", ""0"" , ""0""", folder))
        Assert.Contains("Short", File.ReadAllText(folder & "Frequency_Analysis.log"))
        Assert.Equal("PROCESS STOPPED", ScriptRunner.LastLine(folder & "Frequency_Analysis.log"))
    End Sub

End Class
