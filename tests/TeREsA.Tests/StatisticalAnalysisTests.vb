Imports System.IO
Imports Xunit

Public Class StatisticalAnalysisTests

    ' Two years (2019, 2020) of daily values: A_P always 1, B_P 2 in 2019 and 4 in 2020; C_T is
    ' not selected by the pattern. With gap, all of A_P's 2019 is missing.
    Private Function Analyse(station As String, column As String, ByRef folder As String, Optional gap As Boolean = False) As Integer
        folder = ScriptRunner.NewFolder()
        Dim input As String = folder & "input"
        Directory.CreateDirectory(input)
        ' 731 days from 1 January 2019 cover 2019 (365 days) and the leap year 2020 (366); with
        ' gap, the first 365 values are written empty.
        ScriptRunner.WriteDailySeries(Path.Combine(input, "A_P.csv"), "Precipitation", New DateTime(2019, 1, 1), Enumerable.Range(0, 731).Select(Function(d) If(gap AndAlso d < 365, Double.NaN, 1.0)))
        ' B_P's total is 365 x 2 + 366 x 4 = 2194.
        ScriptRunner.WriteDailySeries(Path.Combine(input, "B_P.csv"), "Precipitation", New DateTime(2019, 1, 1), Enumerable.Repeat(2.0, 365).Concat(Enumerable.Repeat(4.0, 366)))
        ' C_T has a Precipitation column too, but its name does not match *_P.csv, so its 9s must
        ' not appear in any table.
        ScriptRunner.WriteDailySeries(Path.Combine(input, "C_T.csv"), "Precipitation", New DateTime(2019, 1, 1), Enumerable.Repeat(9.0, 731))
        Dim settings As String = ScriptRunner.Settings("inputDir", input, "outputDir", folder.TrimEnd("/"c), "sep.data", ",",
            "coord_file", "", "shape_file", "", "StationName", station, "Pattern", "*_P.csv", "Type_Data", "Precipitation",
            "Column_Data", column, "Unit_Data", "mm/day", "Time_Interval", "Daily", "North_South", "North")
        Return ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {
            {"MELRARIO_Lib.r", TeREsA.My.Resources.MELRARIO_Lib},
            {"Statistical_Analysis_script.r", TeREsA.My.Resources.Statistical_Analysis_script}},
            "Statistical_Analysisi.Renviron", settings, """" & folder & "Statistical_Analysis_script.r"" --vanilla")
    End Function

    <Fact>
    Public Sub MeansYearlyTotalsAndSeasonsOfTheSelectedStations()
        Dim folder As String = Nothing
        Assert.Equal(0, Analyse("all", "Precipitation", folder))
        Dim stats = ScriptRunner.ReadTable(folder & "Statistics.csv")
        ' A header and the rows for A_P and B_P; C_T is left out.
        Assert.Equal(3, stats.Length)
        ' A_P has 731 values and 0 missing.
        Assert.Equal({"A_P", "731", "0"}, stats(1).Take(3))
        ' B_P's mean is 2194 / 731 ≈ 3.0014, compared to six decimals.
        Assert.Equal(2194.0 / 731, ScriptRunner.Number(stats(2)(5)), 6)
        ' The yearly values are totals: 365 and 366 for A_P, and 730 and 1464 for B_P; in the
        ' seasonal table, spring and summer span 92 days and autumn 91, so B_P's spring is (184 +
        ' 368) / 2 = 276.
        Assert.Equal({"Station,Year,Value", "A_P,2019,365", "A_P,2020,366", "B_P,2019,730", "B_P,2020,1464"}, File.ReadAllLines(folder & "Yearly_Values.csv"))
        ' Winter (Jan, Feb, Dec) totals: A_P 90 and 91, B_P 180 and 364; the table holds their means.
        Assert.Equal({"Station,Winter,Spring,Summer,Autumn", "A_P,90.5,92,92,91", "B_P,272,276,276,273"}, File.ReadAllLines(folder & "Seasonal_Values.csv"))
        Assert.True(File.Exists(folder & "Statistical_Analysis.pdf"))
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "Statistical_Analysis.log"))
    End Sub

    <Fact>
    Public Sub PeriodWithoutValuesIsMissingNotZero()
        Dim folder As String = Nothing
        Assert.Equal(0, Analyse("A_P", "Precipitation", folder, gap:=True))
        ' The empty 2019 gives NA, not 0.
        Assert.Equal({"Station,Year,Value", "A_P,2019,NA", "A_P,2020,366"}, File.ReadAllLines(folder & "Yearly_Values.csv"))
        ' Only 2020 counts: February 29 mm, winter 31 + 29 + 31 mm.
        Assert.Equal("29", ScriptRunner.ReadTable(folder & "Monthly_Values.csv")(1)(2))
        ' Row 1 is A_P and field 1 is Winter.
        Assert.Equal("91", ScriptRunner.ReadTable(folder & "Seasonal_Values.csv")(1)(1))
    End Sub

    <Fact>
    Public Sub StationNameKeepsOnlyThatStation()
        Dim folder As String = Nothing
        Assert.Equal(0, Analyse("B_P", "Precipitation", folder))
        Dim stats = ScriptRunner.ReadTable(folder & "Statistics.csv")
        ' Only the header and B_P's row remain.
        Assert.Equal(2, stats.Length)
        Assert.Equal("B_P", stats(1)(0))
    End Sub

    <Fact>
    Public Sub MissingColumnStopsNamingTheFile()
        Dim folder As String = Nothing
        ' No file has a Discharge column, so the run must stop.
        Assert.Equal(1, Analyse("all", "Discharge", folder))
        Dim log = File.ReadAllText(folder & "Statistical_Analysis.log")
        Assert.Contains("A_P.csv", log)
        Assert.Equal("PROCESS STOPPED", ScriptRunner.LastLine(folder & "Statistical_Analysis.log"))
    End Sub

End Class
