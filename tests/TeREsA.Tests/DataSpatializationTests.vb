Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Runs the spatialization script from a two-station dataset onto two square polygons, either one
''' value per polygon (Thiessen) or one per grid cell (IDW).
''' </summary>
Public Class DataSpatializationTests

    ' Squares A (0,0)-(10,10) and B (10,0)-(20,10); station S1 at (2,5) and S2 at (18,5) with P on
    ' three days from 2000-01-01.
    Private Function Spatialize(method As String, gridSize As Integer, aggregate As Boolean, dateStart As String, outputName As String, ByRef folder As String) As Integer
        folder = ScriptRunner.NewFolder()
        ' Each tuple gives a square's name, lower-left X and Y, and side length.
        ScriptRunner.WriteSquares(folder & "squares.shp", ("A", 0, 0, 10), ("B", 10, 0, 10))
        File.WriteAllLines(folder & "stations.dsx", {"<?xml version=""1.0""?>", "<dataset>",
            "<station name=""S1"" X=""2"" Y=""5"" Z=""100""><series sensor=""P"" unit=""mm"" interpolation=""none""/></station>",
            "<station name=""S2"" X=""18"" Y=""5"" Z=""200""><series sensor=""P"" unit=""mm"" interpolation=""none""/></station>", "</dataset>"})
        ' Columns are named station.sensor, matching the dsx station names and their P series.
        File.WriteAllLines(folder & "stations.dst", {"Date;S1.P;S2.P", "2000-01-01 00:00;1;10", "2000-01-02 00:00;2;20", "2000-01-03 00:00;3;30"})
        ' With aggregate, outputs take polygon names from the Name field; without it, cells are
        ' named by index.
        Dim settings As String = String.Join(vbLf, {
            "fName.polygons = """ & folder & "squares.shp""", "fName.dataset = """ & folder & "stations.dsx""", "kEPSG.data = NULL",
            "fName.elevation = """"", "kEPSG.elevation = NULL", "date.start = """ & dateStart & """", "date.end = """"",
            "interpol.methods = c(P=""" & method & """, T=""No interpolation"", ETP=""No interpolation"")",
            "use.elevation = c(P=as.logical(""False""), T=as.logical(""False""), ETP=as.logical(""False""))",
            "gridsize = " & gridSize, "kAggregate = as.logical(""" & aggregate & """)", "vs.names = """ & If(aggregate, "Name", "[Index]") & """",
            "outputDir = """ & folder.TrimEnd("/"c) & """", "outputName = """ & outputName & """", ""})
        ' The exit code is returned to each test: 0 on completion, 1 when stopped.
        Return ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {
            {"interface_RS_functions.r", TeREsA.My.Resources.interface_RS_functions},
            {"DS_module_script.r", TeREsA.My.Resources.DS_module_script},
            {"preliminary_analysis_functions.r", TeREsA.My.Resources.preliminary_analysis_functions},
            {"DS_support_functions.r", TeREsA.My.Resources.DS_support_functions}},
            ".Renviron", settings, """" & folder & "DS_module_script.r""")
    End Function

    <Fact>
    Public Sub ThiessenGivesEachPolygonItsNearerStationsValues()
        Dim folder As String = Nothing
        ' Gridsize 1 with aggregation gives one value per polygon, written as a dsx/dst pair.
        Assert.Equal(0, Spatialize("Thiessen", 1, True, "", "polygons.dsx", folder))
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "spatialization.log"))
        Dim stations = XDocument.Load(folder & "polygons.dsx").Root.Elements("station")
        Assert.Equal({"A", "B"}, stations.Select(Function(s) s.Attribute("name").Value))
        Assert.Equal({"Thiessen", "Thiessen"}, stations.Select(Function(s) s.Element("series").Attribute("interpolation").Value))
        ' Polygon stations take the square centres, X 5 and 15.
        Assert.Equal({"5", "15"}, stations.Select(Function(s) s.Attribute("X").Value))
        ' The Thiessen divide between S1 at x=2 and S2 at x=18 is x=10, the squares' shared edge,
        ' so A copies S1 (1, 2, 3) and B copies S2 (10, 20, 30).
        Assert.Equal({"Date;A.P;B.P", "2000-01-01 00:00;1;10", "2000-01-02 00:00;2;20", "2000-01-03 00:00;3;30"},
                     File.ReadAllLines(folder & "polygons.dst"))
    End Sub

    <Fact>
    Public Sub InverseDistanceSquaredAtEachCellFromTheStartDate()
        Dim folder As String = Nothing
        ' Gridsize 10 makes one cell per square; the start 2-1-2000 is read day first, so output
        ' begins on 2000-01-02.
        Assert.Equal(0, Spatialize("IDW | exponent = 2", 10, False, "2-1-2000 0:0", "cells.csv", folder))
        Dim table = ScriptRunner.ReadTable(folder & "cells.csv", ";"c)
        Assert.Equal({"Date", "1.P", "2.P"}, table(0))
        Assert.Equal({"2000-01-02 00:00", "2000-01-03 00:00"}, table.Skip(1).Select(Function(r) r(0)))
        ' Cell 1 is centred at (5,5): 3 from S1 and 13 from S2.
        Dim expected As Double = (2 / 9 + 20 / 169) / (1 / 9 + 1 / 169)
        ' Squared distances 9 and 169 weight S1's 2 and S2's 20 on 2000-01-02, giving about 2.91.
        Assert.Equal(expected, ScriptRunner.Number(table(1)(1)), 9)
        ' Cell listing after its header: index, centre X and Y, Z as NA, sensor, unit and method.
        Assert.Equal({"1;5;5;NA;P;mm;IDW | exponent = 2", "2;15;5;NA;P;mm;IDW | exponent = 2"}, File.ReadAllLines(folder & "cells.txt").Skip(1))
    End Sub

    <Fact>
    Public Sub DatesOutsideTheSeriesStop()
        Dim folder As String = Nothing
        ' A start in 2030 lies past the last date, 2000-01-03, so the run stops with exit code 1.
        Assert.Equal(1, Spatialize("Thiessen", 1, True, "1-1-2030 0:0", "polygons.dsx", folder))
        Assert.Contains("ERROR: No values from 2030-01-01", File.ReadAllText(folder & "spatialization.log"))
        Assert.Equal("PROCESS STOPPED", ScriptRunner.LastLine(folder & "spatialization.log"))
    End Sub

End Class
