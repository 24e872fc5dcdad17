Imports System.Diagnostics
Imports System.IO

''' <summary>
''' Runs a screen's R scripts as its view model does: the scripts from My.Resources and the settings
''' file are written into a fresh folder, and Rscript is started there with the view model's
''' arguments.
''' </summary>
Public Module ScriptRunner

    ''' <summary>
    ''' A fresh folder that stands for the temp folder (ends with a separator); its name holds a
    ''' space, as a Windows user name can.
    ''' </summary>
    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "teresa run_" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Writes each script under its name, the settings text under settingsName, runs Rscript with
    ''' the arguments as the view model writes them (the script's path in folder and what follows
    ''' it) and returns the exit code.
    ''' </summary>
    Public Function Run(folder As String, scripts As Dictionary(Of String, Byte()), settingsName As String, settings As String, arguments As String) As Integer
        For Each script In scripts
            File.WriteAllBytes(folder & script.Key, script.Value)
        Next
        File.WriteAllText(folder & settingsName, settings, New Text.UTF8Encoding(False))
        Dim info As New ProcessStartInfo("Rscript", arguments)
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

    ''' <summary>Runs an R expression (test data that only R writes, such as shapefiles) and returns its output.</summary>
    Public Function RunR(expression As String) As String
        Dim info As New ProcessStartInfo("Rscript", "-e """ & expression.Replace("""", """") & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using proc As Process = Process.Start(info)
            Dim output As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>Writes a polygon shapefile of squares (x, y of the lower left corner, side) with a Name field.</summary>
    Public Sub WriteSquares(file As String, ParamArray squares As (Name As String, X As Double, Y As Double, Side As Double)())
        Dim polygons = String.Join(", ", squares.Select(Function(q, i) String.Format(Globalization.CultureInfo.InvariantCulture,
            "Polygons(list(Polygon(cbind(c({0}, {1}, {1}, {0}, {0}), c({2}, {2}, {3}, {3}, {2})))), '{4}')", q.X, q.X + q.Side, q.Y, q.Y + q.Side, i + 1)))
        RunR("library(sp); p <- SpatialPolygons(list(" & polygons & ")); " &
             "d <- SpatialPolygonsDataFrame(p, data.frame(Name = c('" & String.Join("', '", squares.Select(Function(q) q.Name)) & "'), row.names = 1:" & squares.Length & ")); " &
             "rgdal::writeOGR(d, '" & Path.GetDirectoryName(file) & "', '" & Path.GetFileNameWithoutExtension(file) & "', 'ESRI Shapefile')")
    End Sub

    ''' <summary>The records of a .dbf file as field name to trimmed text.</summary>
    Public Function ReadDbf(file As String) As List(Of Dictionary(Of String, String))
        Dim bytes As Byte() = IO.File.ReadAllBytes(file)
        Dim count As Integer = BitConverter.ToInt32(bytes, 4)
        Dim position As Integer = BitConverter.ToInt16(bytes, 8)
        Dim recordLength As Integer = BitConverter.ToInt16(bytes, 10)
        Dim fields As New List(Of (Name As String, Length As Integer))
        For f As Integer = 32 To position - 2 Step 32
            If bytes(f) = &HD Then Exit For
            fields.Add((Text.Encoding.ASCII.GetString(bytes, f, 11).TrimEnd(Chr(0)), bytes(f + 16)))
        Next
        Dim records As New List(Of Dictionary(Of String, String))
        For r As Integer = 0 To count - 1
            Dim offset As Integer = position + r * recordLength + 1
            Dim record As New Dictionary(Of String, String)
            For Each field In fields
                record(field.Name) = Text.Encoding.ASCII.GetString(bytes, offset, field.Length).Trim()
                offset += field.Length
            Next
            records.Add(record)
        Next
        Return records
    End Function

    ''' <summary>A number as the R scripts write it.</summary>
    Public Function Number(text As String) As Double
        Return Double.Parse(text, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The last line of a log that is not empty.</summary>
    Public Function LastLine(logFile As String) As String
        Return File.ReadAllLines(logFile).Last(Function(l) l.Trim() <> "")
    End Function

End Module
