Imports System.IO
Imports Xunit

Public Class TrendAnalysisTests

    ''' <summary>
    ''' Ten yearly values, rising by 2 from 10.
    ''' </summary>
    Private Shared ReadOnly Rising As Double() = {10, 12, 14, 16, 18, 20, 22, 24, 26, 28}

    ' Writes one yearly series per station (from 2000, NaN left empty) and runs the trend scripts;
    ' returns the exit code.
    Private Function Run(method As String, level As String, stations As Dictionary(Of String, Double()), ByRef folder As String) As Integer
        folder = ScriptRunner.NewFolder()
        Dim input As String = folder & "input"
        Directory.CreateDirectory(input)
        For Each station In stations
            ' Each value is dated 1 January of 2000 + its index, and a NaN is written as an empty
            ' field.
            File.WriteAllLines(Path.Combine(input, station.Key & ".csv"),
                {"Date,Precipitation"}.Concat(station.Value.Select(Function(v, i) (2000 + i) & "-01-01," & If(Double.IsNaN(v), "", v.ToString()))))
        Next
        ' The level is passed through as text, so a value that is not a number reaches the script
        ' unchanged.
        Dim settings As String = ScriptRunner.Settings("inputDir", input, "outputDir", folder.TrimEnd("/"c), "sep.data", ",",
            "coord_file", "", "shape_file", "", "StationName", "all", "Pattern", "", "Type_Method", method,
            "Significance_Level", level, "Type_Data", "Precipitation", "Column_Data", "Precipitation",
            "Unit_Data", "mm/year", "Time_Interval", "Yearly", "North_South", "North")
        Return ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {
            {"MELRARIO_Lib.r", TeREsA.My.Resources.MELRARIO_Lib},
            {"Trend_Lib.r", TeREsA.My.Resources.Trend_Lib},
            {"Trend_Analysis_script.r", TeREsA.My.Resources.Trend_Analysis_script}},
            "Trend_Analysisi.Renviron", settings, """" & folder & "Trend_Analysis_script.r"" --vanilla")
    End Function

    ' Runs the trend scripts and returns the rows of Trend_Analysis.csv by station.
    Private Function Analyse(method As String, stations As Dictionary(Of String, Double()), ByRef folder As String, Optional level As String = "0.05") As Dictionary(Of String, String())
        ' A failed run fails the test here, so callers only read the table.
        Assert.Equal(0, Run(method, level, stations, folder))
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "Trend_Analysis.log"))
        ' Station,Method,Statistic,P_Value,Slope,Change_Year,Trend
        Return ScriptRunner.ReadTable(folder & "Trend_Analysis.csv").Skip(1).ToDictionary(Function(r) r(0))
    End Function

    <Fact>
    Public Sub MannKendallFindsTheRisingSeriesAndNotTheFlatOne()
        Dim folder As String = Nothing
        ' The gap series has nine equal values followed by three years with no value.
        Dim rows = Analyse("Mann-Kendall", New Dictionary(Of String, Double()) From {
            {"rising", Rising}, {"flat", {5, 7, 4, 6, 5, 7, 4, 6, 5, 6}},
            {"gap", {24, 24, 24, 24, 24, 24, 24, 24, 24, Double.NaN, Double.NaN, Double.NaN}}}, folder)
        ' S = 45 pairs all rising; Var(S) = 10*9*25/18 = 125; Z = 44/sqrt(125); Sen's slope 2.
        Assert.Equal("45", rows("rising")(2))
        ' Z uses S - 1 = 44, so 44 / 11.18 ≈ 3.94; its two-sided p is compared to six decimals.
        Assert.Equal(0.0000830, Number(rows("rising")(3)), 6)
        ' Every pairwise slope is 2, so their median is 2.
        Assert.Equal("2", rows("rising")(4))
        Assert.Equal("increasing", rows("rising")(6))
        ' The flat series' up and down swings give no significant trend at 0.05.
        Assert.Equal("no trend", rows("flat")(6))
        ' Years without a value are left out, not counted as 0.
        Assert.Equal({"0", "no trend"}, {rows("gap")(2), rows("gap")(6)})
        Assert.True(File.Exists(folder & "Trend_Analysis.pdf"))
    End Sub

    <Fact>
    Public Sub OtherTestsOnTheRisingSeries()
        Dim folder As String = Nothing
        Dim series = New Dictionary(Of String, Double()) From {{"rising", Rising}}
        ' Ranks equal: rho = 1.
        Dim rho = Analyse("Spearman's", series, folder)("rising")
        ' The verdict at the 0.05 default is increasing.
        Assert.Equal({"1", "increasing"}, {rho(2), rho(6)})
        ' 5 pairs, all increases: two-sided sign test p = 2 * 0.5^5 = 0.0625, not significant.
        Dim cox = Analyse("Cox-Stuart", series, folder)("rising")
        ' The halves 10 to 18 and 20 to 28 form 5 pairs, each rising by 10.
        Assert.Equal({"5", "0.0625", "no trend"}, {cox(2), cox(3), cox(6)})
        ' Linear Regression runs without a level: 0.05 gives its verdict.
        Dim regression = Analyse("Linear Regression", series, folder, "")("rising")
        ' The values lie exactly on a line with a slope of 2 per year.
        Assert.Equal(2.0, Number(regression(4)), 6)
        Assert.Equal("increasing", regression(6))
    End Sub

    <Fact>
    Public Sub SignificanceLevelThatIsNotANumberStops()
        Dim folder As String = Nothing
        ' The decimal comma must not be read as 0.01; the log quotes the rejected text.
        Assert.Equal(1, Run("Mann-Kendall", "0,01", New Dictionary(Of String, Double()) From {{"rising", Rising}}, folder))
        Assert.Contains("'0,01'", File.ReadAllText(folder & "Trend_Analysis.log"))
        Assert.Equal("PROCESS STOPPED", ScriptRunner.LastLine(folder & "Trend_Analysis.log"))
    End Sub

    <Fact>
    Public Sub PettittLocatesAStepChange()
        Dim folder As String = Nothing
        ' Years 2000 to 2005 hold 1 and 2006 to 2011 hold 5, so the change year is 2006.
        Dim rows = Analyse("Pettitt", New Dictionary(Of String, Double()) From {
            {"step", {1, 1, 1, 1, 1, 1, 5, 5, 5, 5, 5, 5}}}, folder)
        ' K = 6 * 6 = 36 at the step; p = 2 exp(-6 * 36^2 / (12^3 + 12^2)) = 0.0314.
        Assert.Equal({"36", "2006", "increasing"}, {rows("step")(2), rows("step")(5), rows("step")(6)})
        ' 6 x 1296 / 1872 ≈ 4.154, and 2 exp(-4.154) ≈ 0.0314, compared to four decimals.
        Assert.Equal(0.0314, Number(rows("step")(3)), 4)
    End Sub

End Class
