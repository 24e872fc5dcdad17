Imports System.IO
Imports Xunit

''' <summary>
''' Feeds hourly series through the aggregation script and checks block sums, median, standard
''' deviation and the stop on a bad time step.
''' </summary>
Public Class DataAggregationTests

    ' Runs Aggregation_Data.r as DataAggregationViewModel.AggregateTimeSeries does.
    Private Function Aggregate(values As String(), timeStep As String, method As String, ByRef folder As String) As Integer
        folder = ScriptRunner.NewFolder()
        Dim lines As New List(Of String) From {"Date;Q"}
        For i As Integer = 0 To values.Length - 1
            ' Row i is stamped i hours after 2020-01-01 00:00; an empty value string leaves that
            ' hour missing.
            lines.Add(New DateTime(2020, 1, 1).AddHours(i).ToString("yyyy-MM-dd HH:mm") & ";" & values(i))
        Next
        File.WriteAllLines(folder & "series.csv", lines)
        ' Settings are written as quoted assignments, one per line; outputDir loses folder's
        ' trailing slash.
        Dim settings As String = "fName.data = """ & folder & "series.csv""" & vbLf &
            "time.step = """ & timeStep & """" & vbLf &
            "aggregation.method = """ & method & """" & vbLf &
            "sep.data = "";""" & vbLf &
            "outputDir = """ & folder.TrimEnd("/"c) & """" & vbLf &
            "outputName = ""out.csv""" & vbLf
        Return ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {{"Aggregation_Data.r", TeREsA.My.Resources.Aggregation_Data_module_script}},
                                "aggregationi.Renviron", settings, """" & folder & "Aggregation_Data.r"" --vanilla")
    End Function

    <Fact>
    Public Sub TwelveHourlyValuesSumToTwoSixHourBlocks()
        Dim folder As String = Nothing
        ' Six-hour blocks start at 00:00 and 06:00: 1+…+6 = 21 and 10+…+60 = 210.
        Dim code = Aggregate({"1", "2", "3", "4", "5", "6", "10", "20", "30", "40", "50", "60"}, "6", "Sum", folder)
        Assert.Equal(0, code)
        Dim out = File.ReadAllLines(folder & "out.csv")
        Assert.Equal({"Date;Q", "2020-01-01 00:00;21", "2020-01-01 06:00;210"}, out)
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "aggregation.log"))
    End Sub

    <Fact>
    Public Sub MedianAndStandardDeviationLeaveMissingValuesOut()
        Dim folder As String = Nothing
        ' The empty second value is missing, so the single four-hour block holds 1, 3 and 8.
        Dim values = {"1", "", "3", "8"}
        ' The median of 1, 3 and 8 is 3.
        Assert.Equal(0, Aggregate(values, "4", "Median", folder))
        Assert.Equal("2020-01-01 00:00;3", File.ReadAllLines(folder & "out.csv")(1))
        ' folder is reassigned by this second run; mean 4, squared deviations 9+1+16 = 26 over n−1
        ' = 2 give 13.
        Assert.Equal(0, Aggregate(values, "4", "StandardDeviation", folder))
        ' sd(1, 3, 8) = sqrt(13)
        Assert.Equal(Math.Sqrt(13), ScriptRunner.Number(File.ReadAllLines(folder & "out.csv")(1).Split(";"c)(1)), 6)
    End Sub

    <Fact>
    Public Sub TimeStepThatIsNotPositiveStops()
        Dim folder As String = Nothing
        ' A time step of −3 ends the run with exit code 1 and a log that mentions positive.
        Assert.Equal(1, Aggregate({"1", "2"}, "-3", "Sum", folder))
        Dim log = File.ReadAllText(folder & "aggregation.log")
        Assert.Contains("positive", log)
        Assert.Equal("PROCESS STOPPED", ScriptRunner.LastLine(folder & "aggregation.log"))
    End Sub

End Class
