Imports System.IO
Imports Xunit

Public Class Shp2CrdTests

    ' Squares A (0,0)-(2,2) and B (2,0)-(4,2) over a 4 x 2 grid of 1 m cells: 1 2 3 4 / 5 6 7 8.
    Private Function Convert(withElevation As Boolean, ByRef folder As String) As List(Of Dictionary(Of String, String))
        folder = ScriptRunner.NewFolder()
        ' Squares A at (0,0) and B at (2,0), both with side 2, are written through R.
        ScriptRunner.WriteSquares(folder & "squares.shp", ("A", 0, 0, 2), ("B", 2, 0, 2))
        ' The grid's first data row is the top one, y 1 to 2, so each square covers two columns of
        ' both rows.
        File.WriteAllLines(folder & "dem.asc", {"ncols 4", "nrows 2", "xllcorner 0", "yllcorner 0", "cellsize 1", "NODATA_value -9999", "1 2 3 4", "5 6 7 8"})
        ' An empty fName.elevation runs the conversion without a grid.
        Dim settings As String = ScriptRunner.Settings("fName.polygons", folder & "squares.shp", "fName.elevation", If(withElevation, folder & "dem.asc", ""),
            "outputDir", folder.TrimEnd("/"c), "outputName", "points.shp")
        Assert.Equal(0, ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {
            {"interface_RS_functions.r", TeREsA.My.Resources.interface_RS_functions},
            {"Shp2Crd_module_script.r", TeREsA.My.Resources.Shp2Crd_module_script},
            {"DS_support_functions.r", TeREsA.My.Resources.DS_support_functions},
            {"MELRARIO_Lib.r", TeREsA.My.Resources.MELRARIO_Lib}},
            "shp2crd.Renviron", settings, """" & folder & "Shp2Crd_module_script.r"""))
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "shp2crd.log"))
        ' The points' attributes are read from the .dbf only after the log shows completion.
        Return ScriptRunner.ReadDbf(folder & "points.dbf")
    End Function

    <Fact>
    Public Sub PointsAtTheSquaresCentresWithTheirMeanElevation()
        Dim folder As String = Nothing
        Dim points = Convert(True, folder)
        Assert.Equal({"A", "B"}, points.Select(Function(p) p("Name")))
        ' Parsing and then ToString reduces any padding the .dbf adds to the plain centres: A at
        ' (1,1), B at (3,1).
        Assert.Equal({"1", "3"}, points.Select(Function(p) ScriptRunner.Number(p("X")).ToString()))
        Assert.Equal({"1", "1"}, points.Select(Function(p) ScriptRunner.Number(p("Y")).ToString()))
        ' A holds 1, 2, 5, 6; B holds 3, 4, 7, 8.
        Assert.Equal({"3.5", "5.5"}, points.Select(Function(p) ScriptRunner.Number(p("Z")).ToString(Globalization.CultureInfo.InvariantCulture)))
        Assert.True(File.Exists(folder & "points.shp"))
    End Sub

    <Fact>
    Public Sub WithoutElevationZIsEmpty()
        Dim folder As String = Nothing
        Dim points = Convert(False, folder)
        ' Both squares still give a point.
        Assert.Equal(2, points.Count)
        ' The shapefile driver writes a missing number as asterisks.
        Assert.All(points, Sub(p) Assert.StartsWith("*", p("Z")))
    End Sub

End Class
