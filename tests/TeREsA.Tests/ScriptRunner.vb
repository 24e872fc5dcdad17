Imports System.Diagnostics
Imports System.IO

''' <summary>
''' Runs a screen's R scripts as its view model does: the scripts from My.Resources and the settings
''' file are written into a fresh folder, and Rscript is started there with the view model's
''' arguments.
''' </summary>
Public Module ScriptRunner

    ''' <summary>A fresh folder that stands for the temp folder (ends with a separator).</summary>
    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "teresa_" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Writes each script under its name, the settings text under settingsName, runs Rscript with
    ''' the arguments (the script's path in folder and what follows it) and returns the exit code.
    ''' </summary>
    Public Function Run(folder As String, scripts As Dictionary(Of String, Byte()), settingsName As String, settings As String, arguments As String) As Integer
        For Each script In scripts
            File.WriteAllBytes(folder & script.Key, script.Value)
        Next
        File.WriteAllText(folder & settingsName, settings, New Text.UTF8Encoding(False))
        Dim info As New ProcessStartInfo("Rscript", folder & arguments)
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using proc As Process = Process.Start(info)
            Dim output As String = proc.StandardOutput.ReadToEnd() & proc.StandardError.ReadToEnd()
            proc.WaitForExit()
            Console.WriteLine(output)
            Return proc.ExitCode
        End Using
    End Function

    ''' <summary>Settings text in the view models' form: one name = "value" line for each pair.</summary>
    Public Function Settings(ParamArray pairs As String()) As String
        Dim text As New Text.StringBuilder()
        For i As Integer = 0 To pairs.Length - 1 Step 2
            text.Append(pairs(i) & " = """ & pairs(i + 1) & """" & vbLf)
        Next
        Return text.ToString()
    End Function

    ''' <summary>Writes a daily station series (Date and one column) from a start date.</summary>
    Public Sub WriteDailySeries(file As String, column As String, start As DateTime, values As IEnumerable(Of Double))
        Dim lines As New List(Of String) From {"Date," & column}
        Dim day As DateTime = start
        For Each value In values
            lines.Add(day.ToString("yyyy-MM-dd") & "," & If(Double.IsNaN(value), "", value.ToString(Globalization.CultureInfo.InvariantCulture)))
            day = day.AddDays(1)
        Next
        IO.File.WriteAllLines(file, lines)
    End Sub

    ''' <summary>Reads a comma-separated output table as rows of fields, header first.</summary>
    Public Function ReadTable(file As String, Optional sep As Char = ","c) As String()()
        Return IO.File.ReadAllLines(file).Select(Function(l) l.Split(sep)).ToArray()
    End Function

    ''' <summary>The last line of a log that is not empty.</summary>
    Public Function LastLine(logFile As String) As String
        Return File.ReadAllLines(logFile).Last(Function(l) l.Trim() <> "")
    End Function

End Module
