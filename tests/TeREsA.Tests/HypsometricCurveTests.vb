Imports System.IO
Imports Xunit

Public Class HypsometricCurveTests

    ' Runs the script on an input file named name with the given content, cells of 10 m x 10 m.
    Private Function Curve(name As String, content As String(), column As String, removeNull As String, ByRef folder As String) As Integer
        ' Each call makes a new folder and hands it back through ByRef, so a second call in the
        ' same test points folder at a fresh run and earlier outputs must be read first.
        folder = ScriptRunner.NewFolder()
        File.WriteAllLines(folder & name, content)
        ' A 10 m x 10 m cell gives each point or grid cell an area of 100, which is the unit
        ' behind every area the tests expect.
        Dim settings As String = ScriptRunner.Settings("dem_path", folder & name, "output_dir", folder.TrimEnd("/"c),
            "basin_name", "B", "cell_size_X", "10", "cell_size_Y", "10", "remove_null", removeNull, "sep.data", ",", "altitude_col", column)
        Return ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {
            {"MELRARIO_Lib.r", TeREsA.My.Resources.MELRARIO_Lib},
            {"Hypsometric_Curve_Computing_script.r", TeREsA.My.Resources.Hypsometric_Curve_Computing_script}},
            "Hypsometric_Curve.Renviron", settings, """" & folder & "Hypsometric_Curve_Computing_script.r""")
    End Function

    <Fact>
    Public Sub AreaAndShareAboveEachElevationOfPoints()
        Dim folder As String = Nothing
        ' Four points at 100 each give an area of 400, and the elevations 100, 200, 200 and 300
        ' give the mean of 200.
        Assert.Equal(0, Curve("points.csv", {"X,Y,Z", "0,0,100", "10,0,200", "20,0,200", "30,0,300"}, "Z", "1", folder))
        ' At 200 the two points at 200 and the one at 300 count, so 3 x 100 = 300 and the share is
        ' 300 / 400 = 0.75.
        Assert.Equal({"Elevation,Area_Above,Share_Above", "100,400,1", "200,300,0.75", "300,100,0.25"}, File.ReadAllLines(folder & "B_Hypsometric_Curve.csv"))
        Assert.Contains("area 400, elevation min 100, mean 200, max 300", File.ReadAllText(folder & "Hypsometric_Curve.log"))
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "Hypsometric_Curve.log"))
    End Sub

    <Fact>
    Public Sub RasterNoDataCellIsLeftOut()
        Dim folder As String = Nothing
        ' The 2 x 2 grid has one cell at -9999, so only the cells 100, 200 and 300 should count.
        Assert.Equal(0, Curve("dem.asc", {"ncols 2", "nrows 2", "xllcorner 0", "yllcorner 0", "cellsize 10", "NODATA_value -9999", "100 200", "-9999 300"}, "Z", "1", folder))
        Dim raster = File.ReadAllLines(folder & "B_Hypsometric_Curve.csv")
        ' The second run's three points hold the same elevations as the grid's valid cells, so
        ' both tables must match line for line.
        Assert.Equal(0, Curve("points.csv", {"Z", "100", "200", "300"}, "Z", "1", folder))
        Assert.Equal(File.ReadAllLines(folder & "B_Hypsometric_Curve.csv"), raster)
    End Sub

    <Fact>
    Public Sub MissingElevationColumnStops()
        Dim folder As String = Nothing
        ' The header has H but no Z column, so the run must end with exit code 1.
        Assert.Equal(1, Curve("points.csv", {"X,Y,H", "0,0,100"}, "Z", "1", folder))
        Assert.Equal("PROCESS STOPPED", ScriptRunner.LastLine(folder & "Hypsometric_Curve.log"))
    End Sub

End Class
