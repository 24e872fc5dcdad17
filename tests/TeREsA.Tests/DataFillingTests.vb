Imports System.Data
Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Runs the data-filling scripts on four stations and checks that a gap or an out-of-bound value in
''' A is rebuilt from the other selected stations.
''' </summary>
Public Class DataFillingTests

    ' Selected stations A (0,0), B (1,0) and C (0,3), unselected D (0,0.5), each with P at four
    ' dates around the view model's fixed period (2004-08-24 16:00 to 2004-08-27 16:00).
    Private Function Fill(valueA As String, ByRef folder As String) As String()()
        folder = ScriptRunner.NewFolder()
        Dim input As String = folder & "input"
        Directory.CreateDirectory(input)
        ' Station list saved below as selected_stations.xml: a Boolean Selected flag, then Name,
        ' X, Y and Z as text.
        Dim table As New DataTable("TextFileTable")
        table.Columns.Add(New DataColumn("Selected", GetType(Boolean)))
        For Each column In {"Name", "X", "Y", "Z"}
            table.Columns.Add(New DataColumn(column, GetType(String)))
        Next
        ' Tuples hold name, X, Y, the value on the 25th and 26th, and the value at 12:00 on the
        ' 24th and on the 27th.
        For Each station In {("A", "0", "0", "", "1"), ("B", "1", "0", "2", "2"), ("C", "0", "3", "6", "3"), ("D", "0", "0.5", "9", "9")}
            ' Only D is left unselected; every station gets Z = 100.
            table.Rows.Add(station.Item1 <> "D", station.Item1, station.Item2, station.Item3, "100")
            Dim value As String = If(station.Item1 = "A", valueA, station.Item4)
            ' A's value on the 25th is always empty, so that date is the gap; its value on the
            ' 26th is the one under test.
            File.WriteAllLines(Path.Combine(input, station.Item1 & ".csv"), {"Date;P", "2004-08-24 12:00;" & station.Item5,
                "2004-08-25 00:00;" & If(station.Item1 = "A", "", station.Item4), "2004-08-26 00:00;" & value, "2004-08-27 00:00;" & station.Item5})
        Next
        Dim dataSet As New DataSet()
        dataSet.Tables.Add(table)
        Using writer As New StreamWriter(folder & "selected_stations.xml", False)
            dataSet.WriteXml(writer)
        End Using
        ' The period runs from 2004-08-24 16:00 to 2004-08-27 16:00, so the 12:00 row on the 24th
        ' falls outside it.
        Dim settings As String = String.Join(vbLf, {
            "file_functions_repair = ""DF_functions_data_repair.R""", "file_functions_interface_RS = ""DF_functions_interface_RS.R""",
            "file_functions_analysis = ""DF_functions_preliminary_analysis.R""", "file_report_template = ""template_report.Rmd""",
            "log_file = """ & folder & "DF.log""", "file_station_coords = """ & folder & "stations.csv""", "inputDir = """ & input & """",
            "outputDir = """ & folder.TrimEnd("/"c) & """", "kNneighbors = 3 ", "kBoundary = data.frame(P=c(50,25,0),W=c(-100,20,40)) ",
            "date.start = as.POSIXct('2004-08-24 16:00:00',tz='GMT')", "date.end = as.POSIXct('2004-08-27 16:00:00',tz='GMT')",
            "kGenerateReports = 'True' ", "kBoundary = data.frame(P=c(50,25,0),W=c(-100,20,40))", "fName.dataset = ""filled.data.dsx""", ""})
        ' Exit code 0 is asserted here, so each test fails at this point if the run itself stops.
        Assert.Equal(0, ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {
            {"DF_functions_data_repair.r", TeREsA.My.Resources.DF_functions_data_repair},
            {"DF_functions_interface_RS.r", TeREsA.My.Resources.DF_functions_interface_RS},
            {"DF_functions_preliminary_analysis.r", TeREsA.My.Resources.DF_functions_preliminary_analysis},
            {"DF_main_analysis_repair_script.r", TeREsA.My.Resources.DF_main_analysis_repair_script}},
            "DF.Renviron", settings, """" & folder & "DF_main_analysis_repair_script.r"""))
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "DF.log"))
        ' Only the selected stations appear in the output dataset, in input order.
        Assert.Equal({"A", "B", "C"}, XDocument.Load(folder & "filled.data.dsx").Root.Elements("station").Select(Function(s) s.Attribute("name").Value))
        ' The data table is returned split on semicolons, header row first.
        Return ScriptRunner.ReadTable(folder & "filled.data.dst", ";"c)
    End Function

    ' The inverse-distance mean of B (1 away, 2) and C (3 away, 6); D, nearer, is not selected.
    Private ReadOnly Repaired As Double = (2 / 1 + 6 / 3) / (1 / 1 + 1 / 3)

    ''' <summary>
    ''' Repaired works out to (2 + 2) / (4/3) = 3, the value expected at A's gap on the 25th.
    ''' </summary>
    <Fact>
    Public Sub GapFilledFromTheOtherSelectedStationsByInverseDistance()
        Dim folder As String = Nothing
        Dim table = Fill("5", folder)
        Assert.Equal({"Date", "A.P", "B.P", "C.P"}, table(0))
        ' Three dates remain: the 12:00 row on the 24th precedes the period start.
        Assert.Equal({"2004-08-25 00:00", "2004-08-26 00:00", "2004-08-27 00:00"}, table.Skip(1).Select(Function(r) r(0)))
        Assert.Equal(Repaired, ScriptRunner.Number(table(1)(1)), 9)
        ' A value of 5 passes the bound checks and is kept as written.
        Assert.Equal("5", table(2)(1))
        Assert.StartsWith("A (P): 1 values repaired (1 missing, 0 out of bounds)", File.ReadAllText(folder & "A_report.txt"))
    End Sub

    <Fact>
    Public Sub ValueOutsideTheBoundaryIsRepairedLikeAGap()
        Dim folder As String = Nothing
        ' 70 on the 26th is counted out of bounds and rebuilt like the gap; B and C also hold 2
        ' and 6 that day, so it becomes 3 as well.
        Dim table = Fill("70", folder)
        Assert.Equal(Repaired, ScriptRunner.Number(table(2)(1)), 9)
        Assert.Contains("A (P): 2 values repaired (1 missing, 1 out of bounds), 0 left missing", File.ReadAllText(folder & "DF.log"))
    End Sub

End Class
