Imports System.IO
Imports Xunit

''' <summary>
''' Runs the elevation-band script on a tiny DEM and two square sub-basins, checking band areas,
''' elevations, glacier splits and the stop on a bad ID field.
''' </summary>
Public Class EBCTests

    ' 100 m cells; west square A (0,0)-(400,400) rises 1000, 1300, 1600, 1900 m from west to
    ' east, east square B (400,0)-(800,400) 1000 to 1300 m.
    Private Function Bands(idField As String, glacier As Boolean, ByRef folder As String) As Integer
        folder = ScriptRunner.NewFolder()
        Directory.CreateDirectory(folder & "out")
        ' ESRI ASCII grid of 8 × 4 cells of 100 m; every row repeats the same west-to-east
        ' elevations, so each column is uniform.
        File.WriteAllLines(folder & "dem.asc", {"ncols 8", "nrows 4", "xllcorner 0", "yllcorner 0", "cellsize 100", "NODATA_value -9999"}.Concat(Enumerable.Repeat("1000 1300 1600 1900 1000 1100 1200 1300", 4)))
        ScriptRunner.WriteSquares(folder & "basins.shp", ("A", 0, 0, 400), ("B", 400, 0, 400))
        ScriptRunner.WriteSquares(folder & "glacier.shp", ("G", 0, 0, 200))
        ' DELTA_Z_MAX = 400 caps each band's elevation span; the output names read below carry
        ' this 400.
        Dim settings As String = "MNT_FILENAME=""" & folder & "dem.asc""" & vbLf & "SBV_FILENAME=""" & folder & "basins.shp""" & vbLf &
            "SBV_ID_FIELD=""" & idField & """" & vbLf & "GLACIER_FILENAME=""" & If(glacier, folder & "glacier.shp", "") & """" & vbLf &
            "OUTPUT_NAME=""" & folder & "out""" & vbLf & "WRITE_SHAPE=1" & vbLf & "WRITE_PDF=1" & vbLf & "WRITE_PARA=1" & vbLf & "DELTA_Z_MAX=400" & vbLf
        Return ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {
            {"functions.r", TeREsA.My.Resources.functions}, {"EBC.r", TeREsA.My.Resources.EBC},
            {"MELRARIO_Lib.r", TeREsA.My.Resources.MELRARIO_Lib}}, ".Renviron", settings, """" & folder & "EBC.r""")
    End Function

    <Fact>
    Public Sub SubbasinsAreCutIntoBandsNoHigherThanDeltaZ()
        Dim folder As String = Nothing
        Assert.Equal(0, Bands("Name", False, folder))
        ' Each cell is 10 000 m²; A's 900 m span exceeds two bands of 400 m, so it gets three,
        ' split at 1300 and 1600 m.
        Dim polygons = ScriptRunner.ReadDbf(folder & "out/basins_400m_poly.dbf")
        ' A spans 900 m: three bands of 300 m holding 4, 4 and 8 cells; B spans 300 m: one band.
        Dim a = polygons.Where(Function(p) p("ID") = "A").OrderBy(Function(p) Number(p("BAND"))).ToArray()
        Assert.Equal({40000.0, 40000, 80000}, a.Select(Function(p) Number(p("AREA"))))
        ' Band 3 holds the 1600 and 1900 m columns, so its mean is 1750.
        Assert.Equal({1000.0, 1300, 1750}, a.Select(Function(p) Number(p("ZMEAN"))))
        Assert.Equal({1000.0, 1300, 1600}, a.Select(Function(p) Number(p("ZMIN"))))
        Assert.All(a, Sub(p) Assert.InRange(Number(p("ZMEAN")), Number(p("ZMIN")), Number(p("ZMAX"))))
        Dim b = polygons.Where(Function(p) p("ID") = "B").ToArray()
        ' B's 300 m span fits one band: 16 cells, and the mean of 1000, 1100, 1200 and 1300 is
        ' 1150.
        Assert.Equal(160000, Number(b.Single()("AREA")))
        Assert.Equal(1150, Number(b.Single()("ZMEAN")))
        Dim parameters = ScriptRunner.ReadTable(folder & "out/basins_400m_para.csv")
        ' Header plus four bands, three in A and one in B; their areas add up to all 32 cells.
        Assert.Equal(5, parameters.Length)
        Assert.Equal({"ID", "BAND", "ZMIN", "ZMAX", "ZMEAN", "AREA", "GLACIER", "X", "Y"}, parameters(0))
        Assert.Equal(320000, parameters.Skip(1).Sum(Function(r) Number(r(5))))
        Assert.True(File.Exists(folder & "out/basins_400EBC.log"))
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "out/EBC.log"))
    End Sub

    <Fact>
    Public Sub GlacierSplitsTheBandsItTouches()
        Dim folder As String = Nothing
        Assert.Equal(0, Bands("Name", True, folder))
        ' The glacier square (0,0)-(200,200) covers the two western columns in the lower two rows.
        Dim a = ScriptRunner.ReadDbf(folder & "out/basins_400m_poly.dbf").Where(Function(p) p("ID") = "A").ToArray()
        ' The glacier holds 2 cells of band 1 and 2 of band 2.
        Assert.Equal({"1:0:20000", "1:1:20000", "2:0:20000", "2:1:20000", "3:0:80000"},
                     a.Select(Function(p) Number(p("BAND")) & ":" & Number(p("GLACIER")) & ":" & Number(p("AREA"))).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub MissingIdFieldStops()
        Dim folder As String = Nothing
        ' The ID field CODE replaces Name, which the other tests use successfully; the run stops
        ' with exit code 1.
        Assert.Equal(1, Bands("CODE", False, folder))
        Assert.Equal("PROCESS STOPPED", ScriptRunner.LastLine(folder & "out/EBC.log"))
    End Sub

End Class
