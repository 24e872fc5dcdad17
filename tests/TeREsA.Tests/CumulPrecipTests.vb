Imports System.IO
Imports Xunit

''' <summary>
''' Runs the precipitation cumulation script on two ten-day daily series and checks its table, log
''' and exit code.
''' </summary>
Public Class CumulPrecipTests

    ' A: 1 to 10 mm from 2020-01-01; B: 2 mm a day, missing on 2020-01-05.
    Private Function Cumulate(dateStart As String, dateEnd As String, ByRef folder As String) As Integer
        folder = ScriptRunner.NewFolder()
        Dim input As String = folder & "input"
        Directory.CreateDirectory(input)
        ScriptRunner.WriteDailySeries(Path.Combine(input, "A.csv"), "Precipitation", New DateTime(2020, 1, 1), Enumerable.Range(1, 10).Select(Function(i) CDbl(i)))
        ' NaN makes 2020-01-05 missing for B.
        ScriptRunner.WriteDailySeries(Path.Combine(input, "B.csv"), "Precipitation", New DateTime(2020, 1, 1), {2, 2, 2, 2, Double.NaN, 2, 2, 2, 2, 2})
        Dim settings As String = ScriptRunner.Settings("log_file", folder & "Cumul_Precip.log", "inputDir", input,
            "outputDir", folder.TrimEnd("/"c), "StationName", "all", "Pattern", "", "Date_Start", dateStart, "Date_End", dateEnd,
            "sep.data", ",", "Column_Data", "Precipitation", "Unit_Data", "mm/day", "Time_Interval", "Daily")
        ' Each entry pairs a script file name with its embedded bytes; the exit code returned is 0
        ' for a completed run and 1 for a stopped one.
        Return ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {
            {"MELRARIO_Lib.r", TeREsA.My.Resources.MELRARIO_Lib},
            {"CumulPrecip_script.r", TeREsA.My.Resources.CumulPrecip_script}},
            "Cumul_Precipi.Renviron", settings, """" & folder & "CumulPrecip_script.r""  --vanilla")
    End Function

    <Fact>
    Public Sub CumulativeTotalsAtTheEndDateLeaveOutOtherDates()
        Dim folder As String = Nothing
        ' Sums restart at Date_Start: on 2020-01-03 A has 3 and B 2; by 2020-01-07 A reaches
        ' 3+4+5+6+7 = 25 and B 8, its missing day left out.
        Assert.Equal(0, Cumulate("2020-01-03", "2020-01-07", folder))
        Dim table = File.ReadAllLines(folder & "Cumul_Precip.csv")
        ' Header plus the dates 03 to 07 only.
        Assert.Equal(6, table.Length)
        Assert.Equal("2020-01-03,3,2", table(1))
        Assert.Equal("2020-01-07,25,8", table(5))
        Dim log = File.ReadAllText(folder & "Cumul_Precip.log")
        Assert.Contains("B: total 8 mm/day, 1 missing", log)
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "Cumul_Precip.log"))
    End Sub

    <Fact>
    Public Sub StartAfterEndStops()
        Dim folder As String = Nothing
        ' A start later than the end stops the run with exit code 1.
        Assert.Equal(1, Cumulate("2020-01-08", "2020-01-02", folder))
        Assert.Equal("PROCESS STOPPED", ScriptRunner.LastLine(folder & "Cumul_Precip.log"))
    End Sub

End Class
