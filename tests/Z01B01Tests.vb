Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Starts the built Z01B01.exe under Mono as a user does, on query data of the SAP stand-in that
''' each test writes into its own temporary folder (the SAMPLE destination's relative folder
''' stubs/sample is taken from the working directory).
''' </summary>
Public Class Z01B01Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh folder named with a new GUID, so tests cannot see each other's files;
    ''' Dispose deletes it with all contents.
    ''' </summary>
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "Z01B01-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly outFolder As String = Path.Combine(work, "out")
    Private ReadOnly paramFile As String = Path.Combine(work, "param.txt")

    Public Sub New()
        Directory.CreateDirectory(outFolder)
        ' Nine cells make a header and two records; the Japanese value checks that text survives
        ' the stub's UTF-8 file and the program's output.
        WriteQuery("MATNR", "MAKTX", "MENGE", "M-0001", "Bolt M8", "120", "M-0002", "ワッシャー", "15")
        ' Five tab-joined entries; config:SAMPLE names the appSettings destination whose relative
        ' folder stubs/sample resolves under work, because Run starts the program there.
        WriteParams("WORKSPACE:", "QUERY:ZQ1", "USERGROUP:ZG", "VARIANT:", "config:SAMPLE" & vbLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(work, True)
    End Sub

    ''' <summary>Writes query ZG/ZQ1 with three fields: the names, then the records' values.</summary>
    Private Sub WriteQuery(ParamArray cells As String())
        Dim folder As String = Path.Combine(work, "stubs", "sample", "ZG")
        Directory.CreateDirectory(folder)
        ' Cells are taken three at a time, so 9 cells give 3 lines and any leftover cells past a
        ' multiple of three are dropped.
        Dim lines = Enumerable.Range(0, cells.Length \ 3).Select(Function(row) String.Join(vbTab, cells.Skip(row * 3).Take(3)))
        ' WriteAllLines overwrites, so a later call replaces the whole query rather than adding
        ' records.
        File.WriteAllLines(Path.Combine(folder, "ZQ1.txt"), lines)
    End Sub

    Private Sub WriteParams(ParamArray entries As String())
        File.WriteAllText(paramFile, String.Join(vbTab, entries))
    End Sub

    Private Function Run(ParamArray args As String()) As (ExitCode As Integer, Output As String)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Z01B01.exe")
        ' The exe path comes first and every argument is wrapped in double quotes so paths with
        ' blanks stay whole; UTF-8 decoding lets Japanese output be compared.
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {exe}.Concat(args).Select(Function(a) """" & a & """"))) With {
            .WorkingDirectory = work, .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Encoding.UTF8}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            ' Output is read to the end before waiting, so a full pipe cannot stall the child
            ' while the test waits for it to exit.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return (p.ExitCode, output)
        End Using
    End Function

    Private Function Out(name As String) As String
        Return Path.Combine(outFolder, name)
    End Function

    <Fact>
    Public Sub ExtractWritesTrimmedRecordsAndFieldNames()
        Dim result = Run(paramFile, outFolder)

        Assert.Equal(0, result.ExitCode)
        Assert.Contains("***** END   *****", result.Output)
        ' The stub pads each value to its field's longest value (MAKTX width 7, so "ワッシャー" gets 2
        ' blanks); the expected file holds the values without that padding, each followed by a
        ' tab, lines ending CRLF.
        Assert.Equal("M-0001" & vbTab & "Bolt M8" & vbTab & "120" & vbTab & vbCrLf &
                     "M-0002" & vbTab & "ワッシャー" & vbTab & "15" & vbTab & vbCrLf, File.ReadAllText(Out("ZQ1.dat")))
        Dim fieldLines As String() = File.ReadAllLines(Out("ZQ1_FLD.dat"))
        ' 29 lines, one per RSAQLDESC field; index 12 is FNAME, and the trailing tab yields the
        ' empty last cell.
        Assert.Equal(29, fieldLines.Length)
        Assert.Equal({"FIELD FNAME", "MATNR", "MAKTX", "MENGE", ""}, fieldLines(12).Split(ControlChars.Tab).Select(Function(v) v.Trim()))
        Assert.True(File.Exists(Out("ZQ1.OK")))
        Assert.True(File.Exists(Out("ZQ1.log")))
    End Sub

    <Fact>
    Public Sub RerunKeepsEarlierOutputsUnderStampedNames()
        ' The second run must move the first output aside under a name with a 12-digit stamp, not
        ' overwrite it.
        Assert.Equal(0, Run(paramFile, outFolder).ExitCode)
        Dim first As String = File.ReadAllText(Out("ZQ1.dat"))
        WriteQuery("MATNR", "MAKTX", "MENGE", "M-0003", "Nut", "7")

        Assert.Equal(0, Run(paramFile, outFolder).ExitCode)

        ' Single fails if no stamped file or more than one exists.
        Dim stamped As String = Directory.GetFiles(outFolder).Single(Function(f) Regex.IsMatch(Path.GetFileName(f), "^ZQ1\d{12}\.dat$"))
        Assert.Equal(first, File.ReadAllText(stamped))
        Assert.Equal("M-0003" & vbTab & "Nut" & vbTab & "7" & vbTab & vbCrLf, File.ReadAllText(Out("ZQ1.dat")))
    End Sub

    <Theory>
    <InlineData("one argument")>
    <InlineData("missing output folder")>
    <InlineData("missing parameter file")>
    <InlineData("four entries")>
    <InlineData("unknown entry")>
    Public Sub BadCallIsRefused(badCase As String)
        ' Valid arguments by default; each case breaks exactly one thing, either the arguments or
        ' the parameter file.
        Dim args As String() = {paramFile, outFolder}
        Select Case badCase
            Case "one argument" : args = {paramFile}
            Case "missing output folder" : args = {paramFile, Path.Combine(work, "none")}
            Case "missing parameter file" : args = {Path.Combine(work, "none.txt"), outFolder}
            Case "four entries" : WriteParams("WORKSPACE:", "QUERY:ZQ1", "USERGROUP:ZG", "config:SAMPLE")
            Case "unknown entry" : WriteParams("WORKSPACE:", "QUERY:ZQ1", "USERGROUP:ZG", "VARIANTE:", "config:SAMPLE")
        End Select

        ' A refused call ends with exit code 100 and leaves no OK marker.
        Assert.Equal(100, Run(args).ExitCode)
        Assert.False(File.Exists(Out("ZQ1.OK")))
    End Sub

    <Theory>
    <InlineData("NOWHERE", "ZQ1")>
    <InlineData("SAMPLE", "ZQ9")>
    Public Sub SapFailureIsReported(destination As String, query As String)
        ' NOWHERE is not in appSettings, so GetDestination throws; ZQ9 has no file, so Invoke
        ' throws RfcAbapClassException. Both must be reported the same way.
        WriteParams("WORKSPACE:", "QUERY:" & query, "USERGROUP:ZG", "VARIANT:", "config:" & destination)

        Dim result = Run(paramFile, outFolder)

        Assert.Equal(100, result.ExitCode)
        Assert.Contains("SAP への接続", result.Output)
        Assert.False(File.Exists(Out(query & ".dat")))
    End Sub

    <Fact>
    Public Sub MalformedListDataIsRefused()
        ' The value holds ";" and "123:", which inside LDATA look like a field separator and a
        ' length prefix, so the program should reject the list data and write nothing.
        WriteQuery("MATNR", "MAKTX", "MENGE", "M-0001", "Bolt;123:M8", "120")

        Assert.Equal(100, Run(paramFile, outFolder).ExitCode)
        Assert.False(File.Exists(Out("ZQ1.dat")))
        Assert.False(File.Exists(Out("ZQ1.OK")))
    End Sub
End Class
