Imports System.IO
Imports Xunit

Public Class DroughtAnalysisTests

    ' Monthly totals 2001-2010: A has 10 × (year − 2001) mm in every month of a year, B 5 mm more
    ' but 0 mm in February 2006.
    ' With coordinates, A stands at (1.02,1.02) and B at (9,3) in the 10 × 10 square of the shapefile.
    Private Function Analyse(index As String, aggregation As String, fixedPeriod As String, withMaps As Boolean, ByRef folder As String) As String()()
        folder = ScriptRunner.NewFolder()
        Dim input As String = folder & "input"
        Directory.CreateDirectory(input)
        For Each station In {("A", 0), ("B", 5)}
            Dim lines As New List(Of String) From {"Date,Precipitation"}
            For year As Integer = 2001 To 2010
                For month As Integer = 1 To 12
                    lines.Add(String.Format("{0}-{1:00}-01,{2}", year, month, If(station.Item1 = "B" AndAlso year = 2006 AndAlso month = 2, 0, 10 * (year - 2001) + station.Item2)))
                Next
            Next
            File.WriteAllLines(Path.Combine(input, station.Item1 & ".csv"), lines)
        Next
        If withMaps Then
            File.WriteAllLines(folder & "coords.csv", {"name,X,Y,Z", "A,1.02,1.02,100", "B,9,3,200"})
            ScriptRunner.WriteSquares(folder & "area.shp", ("Area", 0, 0, 10))
        End If
        Dim settings As String = ScriptRunner.Settings("inputDir", input, "outputDir", folder.TrimEnd("/"c),
            "coord_file", If(withMaps, folder & "coords.csv", ""), "shape_file", If(withMaps, folder & "area.shp", ""),
            "StationName", "all", "Pattern", "", "Column_Data", "Precipitation", "sep.data", ",", "Time_Interval", "Monthly") &
            String.Join(vbLf, {"North_South= ""North""", "Index= """ & index & """", "Month_Aggreg= """ & aggregation & """",
            "Fixed_Period= """ & fixedPeriod & """", "Year_Ini= ""2001""", "Year_Fin= ""2010""", "Period_Length= ""5""",
            "Netcdf= """ & If(withMaps, "YES", "NO") & """", "Plot_All= ""NO""", "Year_Ini_Plot= ""2006""", "Month_Ini_Plot= ""1""",
            "Year_Fin_Plot= ""2006""", "Month_Fin_Plot= ""3""", "Interpolation= ""Inverse Distance Weighting""", "IDP= ""3""", ""})
        Assert.Equal(0, ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {
            {"MELRARIO_Lib.r", TeREsA.My.Resources.MELRARIO_Lib},
            {"Drought_Lib.r", TeREsA.My.Resources.Drought_Lib},
            {"Drought_Analysis_script.r", TeREsA.My.Resources.Drought_Analysis_script}},
            "Drought_Analysisi.Renviron", settings, """" & folder & "Drought_Analysis_script.r"" --vanilla"))
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "Drought_Analysis.log"))
        Assert.True(File.Exists(folder & index & "_" & aggregation & ".pdf"))
        Return ScriptRunner.ReadTable(folder & index & "_" & aggregation & ".csv")
    End Function

    Private Function Value(table As String()(), month As String, column As Integer) As Double
        Return ScriptRunner.Number(table.First(Function(r) r(0) = month)(column))
    End Function

    <Fact>
    Public Sub SpiOfEachMonthFromTheGammaFittedToItsCalendarMonth()
        Dim folder As String = Nothing
        Dim table = Analyse("SPI", "1", "YES", False, folder)
        Assert.Equal({"Date", "A", "B"}, table(0))
        Assert.Equal(121, table.Length)
        ' A's reference for each month: 0, 10, ..., 90. One zero in ten: SPI(0) = Φ⁻¹(0.1).
        Assert.Equal(-1.2815516, Value(table, "2001-01", 1), 6)
        ' Non-zero values 10..90: Thom's A = ln 50 − mean(ln x) = 0.1870126, shape = (1 + √(1 + 4A/3)) / 4A
        ' = 2.831016, scale = 50 / shape; SPI(50) = Φ⁻¹(0.1 + 0.9 G(50)) = 0.3085226.
        Assert.Equal(0.3085226, Value(table, "2006-07", 1), 6)
    End Sub

    <Fact>
    Public Sub PercentOfNormalRainfallAnomalyAndDecilesAgainstTheReference()
        Dim folder As String = Nothing
        ' Two-month sums, reference the first five years: January 2006 holds 40 + 50; the January
        ' references 2002-2005 hold 10, 30, 50, 70 (2001 has no December before it): PN = 100 × 90 / 40.
        Dim pn = Analyse("PN", "2", "NO", False, folder)
        Assert.Equal(225, Value(pn, "2006-01", 1), 9)
        Assert.Equal("NA", pn(1)(1))
        ' Reference 0..90, mean 45; the five highest average 70, the five lowest 20.
        Dim rai = Analyse("RAI", "1", "YES", False, folder)
        Assert.Equal(3 * (50 - 45) / (70 - 45), Value(rai, "2006-07", 1), 9)
        Assert.Equal(-3 * (0 - 45) / (20 - 45), Value(rai, "2001-07", 1), 9)
        ' 50 reaches six of the ten reference values: sixth decile; 0 the first.
        Dim deciles = Analyse("Deciles", "1", "YES", False, folder)
        Assert.Equal(6, Value(deciles, "2006-07", 1))
        Assert.Equal(1, Value(deciles, "2001-07", 1))
    End Sub

    <Fact>
    Public Sub IdwMapsOfThePlotWindowInTheNetCdf()
        Dim folder As String = Nothing
        Dim table = Analyse("SPI", "1", "NO", True, folder)
        ' 100 × 100 cells of 0.1 over the square; three months, January to March 2006.
        Dim output = ScriptRunner.RunR("nc <- ncdf4::nc_open('" & folder & "SPI_1.nc'); v <- ncdf4::ncvar_get(nc, 'SPI'); " &
                                       "cat(sapply(nc$dim, function(d) d$len), v[11, 11, 1], v[51, 21, 1], v[51, 21, 2], sep = ';')").Split(";"c)
        Assert.Equal({"100", "100", "3"}, output.Take(3))
        ' B's 0 mm in February 2006, with no zero in its reference 2001-2005, is missing, and
        ' that month's map holds A's value alone.
        Assert.Equal("NA", table.First(Function(r) r(0) = "2006-02")(2))
        Assert.Equal(Value(table, "2006-02", 1), ScriptRunner.Number(output(5)), 5)
        Dim spiA As Double = Value(table, "2006-01", 1)
        Dim spiB As Double = Value(table, "2006-01", 2)
        ' A lies in the cell centred at (1.05, 1.05), which takes nearly A's value.
        Assert.Equal(spiA, ScriptRunner.Number(output(3)), 3)
        ' The cell centred at (5.05, 2.05): IDW with power 3 of A's and B's SPI.
        Dim weightA As Double = 1 / (4.03 ^ 2 + 1.03 ^ 2) ^ 1.5
        Dim weightB As Double = 1 / (3.95 ^ 2 + 0.95 ^ 2) ^ 1.5
        Assert.Equal((weightA * spiA + weightB * spiB) / (weightA + weightB), ScriptRunner.Number(output(4)), 5)
    End Sub

End Class
