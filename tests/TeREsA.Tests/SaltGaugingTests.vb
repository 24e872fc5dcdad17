Imports System.IO
Imports Xunit

Public Class SaltGaugingTests

    ' A record every 10 s: background 100 uS/cm, then a triangular pulse from 100 s to 300 s
    ' peaking at 200 uS/cm; the parameter file names the records.
    Private Function Gauge(records As String(), ByRef folder As String) As Integer
        folder = ScriptRunner.NewFolder()
        Dim input As String = folder & "input"
        Directory.CreateDirectory(input)
        Dim lines As New List(Of String) From {"Time,EC"}
        ' 51 records from 0 s to 500 s; the value is 100 outside 100 s to 300 s and 200 at 200 s.
        For t As Integer = 0 To 500 Step 10
            lines.Add(t & "," & (100 + Math.Max(0, 100 - Math.Abs(t - 200))))
        Next
        File.WriteAllLines(Path.Combine(input, "g1.csv"), lines)
        ' Each name gets mass 1000 and factor 0.0005, whether or not the file exists in input.
        File.WriteAllLines(Path.Combine(input, "params.csv"), {"File,Mass,Factor"}.Concat(records.Select(Function(r) r & ",1000,0.0005")))
        Dim settings As String = ScriptRunner.Settings("sep.data", ",", "outputDir", folder.TrimEnd("/"c), "inputDir", input, "paramFile", "params.csv")
        Return ScriptRunner.Run(folder, New Dictionary(Of String, Byte()) From {
            {"MELRARIO_Lib.r", TeREsA.My.Resources.MELRARIO_Lib},
            {"SaltGauging_script.r", TeREsA.My.Resources.SaltGauging_script}},
            "SaltGaugingi.Renviron", settings, """" & folder & "SaltGauging_script.r"" --vanilla")
    End Function

    <Fact>
    Public Sub DischargeOfAKnownPulse()
        Dim folder As String = Nothing
        Assert.Equal(0, Gauge({"g1.csv"}, folder))
        ' Integral = 200 s * 100 uS/cm / 2 = 10000; Q = 1000 / (0.0005 * 10000) = 200 l/s.
        Assert.Equal({"g1.csv", "1000", "5e-04", "100", "10000", "200"}, ScriptRunner.ReadTable(folder & "SaltGauging.csv")(1))
        Assert.Equal("PROCESS COMPLETED", ScriptRunner.LastLine(folder & "SaltGauging.log"))
    End Sub

    <Fact>
    Public Sub MissingRecordStopsNamingIt()
        Dim folder As String = Nothing
        ' Only g1.csv is written, so g2.csv in the parameter file has no record.
        Assert.Equal(1, Gauge({"g1.csv", "g2.csv"}, folder))
        Assert.Contains("g2.csv", File.ReadAllText(folder & "SaltGauging.log"))
        Assert.Equal("PROCESS STOPPED", ScriptRunner.LastLine(folder & "SaltGauging.log"))
    End Sub

End Class
