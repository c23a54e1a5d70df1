Imports Xunit

' Each test starts the built sapRunner.exe under Mono, as a user does, on a model written into its
' own temporary folder. All of them share sapPath.dat beside the program, so they stay in this one
' class, whose tests xunit runs one at a time.
Public Class SapRunnerTests
    Implements IDisposable

    Private Shared ReadOnly Root As String = FindRoot(AppContext.BaseDirectory)
    Private Shared ReadOnly Program As String = IO.Path.Combine(Root, "src", "bin", "Debug", "net48", "sapRunner.exe")
    Private Shared ReadOnly Install As String = IO.Path.Combine(Root, "stubs", "SAP2000v18") & "/"
    ''' <summary>
    ''' xunit builds a new instance for each test, so every test gets a fresh empty folder, and
    ''' Dispose removes it.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Directory.CreateTempSubdirectory().FullName

    ' Two links over two steps. Each force row of the I end is followed by its J end, negated. The
    ' force M3 of L2 stays zero.
    Private Const Links As String = "
TABLE:  ""LINKS""
Link=L1
Link=L2
TABLE:  ""LINK DEFORMATIONS""
Link=L1 Case=TH Step=0.5 U1=1 U2=2 U3=3 R1=4 R2=5 R3=6
Link=L1 Case=TH Step=1 U1=7 U2=8 U3=9 R1=10 R2=11 R3=12
Link=L2 Case=TH Step=0.5 U1=1 U2=2 U3=3 R1=4 R2=5 R3=6
Link=L2 Case=TH Step=1 U1=7 U2=8 U3=9 R1=10 R2=11 R3=12
TABLE:  ""LINK FORCES""
Link=L1 Case=TH Step=0.5 P=10 V2=20 V3=30 T=40 M2=50 M3=60
Link=L1 Case=TH Step=0.5 P=-10 V2=-20 V3=-30 T=-40 M2=-50 M3=-60
Link=L1 Case=TH Step=1 P=70 V2=80 V3=90 T=100 M2=110 M3=120
Link=L1 Case=TH Step=1 P=-70 V2=-80 V3=-90 T=-100 M2=-110 M3=-120
Link=L2 Case=TH Step=0.5 P=11 V2=21 V3=31 T=41 M2=51 M3=0
Link=L2 Case=TH Step=0.5 P=-11 V2=-21 V3=-31 T=-41 M2=-51 M3=0
Link=L2 Case=TH Step=1 P=71 V2=81 V3=91 T=101 M2=111 M3=0
Link=L2 Case=TH Step=1 P=-71 V2=-81 V3=-91 T=-101 M2=-111 M3=0
TABLE:  ""MODAL PERIODS""
Case=MODAL Mode=1 Period=0.5
Case=MODAL Mode=2 Period=0.25
"

    Private Shared Function FindRoot(folder As String) As String
        Return If(IO.File.Exists(IO.Path.Combine(folder, "sapRunner.slnx")), folder, FindRoot(IO.Path.GetDirectoryName(folder.TrimEnd("/"c))))
    End Function

    ''' <summary>
    ''' Deletes recursively, because the runner writes its CSV files beside the model in this
    ''' folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

    ' Writes the model with the given case statuses, returns its path.
    Private Function Model(thStatus As Integer, modalStatus As Integer) As String
        Dim path = IO.Path.Combine(Folder, "model.s2k")
        IO.File.WriteAllText(path, "TABLE:  ""CASE STATUS""" & vbLf & "Case=TH Status=" & thStatus & vbLf & "Case=MODAL Status=" & modalStatus & vbLf & Links)
        Return path
    End Function

    ' Runs sapRunner with sapPath.dat naming installPath; returns all that it and the viewer printed.
    Private Function Run(installPath As String, ParamArray args As String()) As String
        ' Each run overwrites the sapPath.dat beside the program, so the installation seen is
        ' always the last one written.
        IO.File.WriteAllText(IO.Path.Combine(IO.Path.GetDirectoryName(Program), "sapPath.dat"), installPath)
        Dim info As New ProcessStartInfo("mono", {Program}.Concat(args)) With {.RedirectStandardOutput = True}
        ' MONO_IOMAP makes Mono ignore case and backslashes in file paths. LANG=C keeps the number
        ' format culture-neutral, so decimals print with a dot as the assertions expect.
        info.Environment("MONO_IOMAP") = "all"
        info.Environment("LANG") = "C"
        Using p = Process.Start(info)
            ' Output is read to the end before waiting, so a full pipe cannot stall the child
            ' process.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' Every field must parse as a number, so only data rows are passed here.
    ''' </summary>
    Private Shared Function Numbers(line As String) As Double()
        Return line.Split(";"c).Select(Function(x) Double.Parse(x, Globalization.CultureInfo.InvariantCulture)).ToArray
    End Function

    <Fact>
    Public Sub StopsWithAMessageWhenAnArgumentOrTheInstallationIsMissing()
        Assert.Contains("Usage: sapRunner.exe full-path-to-SAP-file", Run(Install))
        Assert.Contains("ERROR: SAP file not found.", Run(Install, IO.Path.Combine(Folder, "none.s2k")))
        Assert.Contains("ERROR: Cannot find SAP2000 installation.", Run(Folder & "/", Model(1, 1), "-m", "MODAL"))
        ' "-l" is the last argument, so no TH case name follows it.
        Assert.Contains("ERROR: Please specify the TH case name.", Run(Install, Model(1, 1), "-l"))
    End Sub

    <Fact>
    Public Sub WarnsAndStopsWhenTheModelLacksTheTHCase()
        Dim output = Run(Install, Model(1, 1), "-l", "XX")
        Dim warning = output.IndexOf("WARNING: TH case not found in the model. Running analysis...")
        ' InRange also fails when the warning is missing, because IndexOf then gives -1.
        Assert.InRange(warning, 0, output.IndexOf("ERROR: Cannot find TH loadcase."))
        Assert.EndsWith("Execution ended." & Environment.NewLine, output)
    End Sub

    <Fact>
    Public Sub WritesModalPeriodsAfterRunningTheAnalysis()
        Dim path = Model(1, 1)
        Assert.EndsWith("Execution ended." & Environment.NewLine, Run(Install, path, "-m", "MODAL"))
        ' Both cases start unanalysed, so periods exist only because the analysis ran. Frequency
        ' is 1/Period: 1/0.5 = 2 and 1/0.25 = 4.
        Assert.Equal({"Mode;Period;Frequency;", "1;0.5;2;", "2;0.25;4;"}, IO.File.ReadAllLines(path & "-PERIODS.csv"))
    End Sub

    <Fact>
    Public Sub DoesNotRunTheAnalysisAgainWhenTheTHCaseHasResults()
        ' The modal case is left unanalysed, so asking for its periods ends the run.
        Dim path = Model(4, 1)
        ' TH has status 4, so no analysis runs and MODAL keeps status 1, with no modal output.
        Dim output = Run(Install, path, "-l", "TH", "-m", "MODAL")
        Assert.EndsWith("ERROR: Cannot get modal periods. Exiting..." & Environment.NewLine & "Execution ended." & Environment.NewLine, output)
        Assert.False(IO.File.Exists(path & "-PERIODS.csv"))
    End Sub

    <Fact>
    Public Sub WritesLinkHistoriesWithTheIEndForcesAndOpensTheViewer()
        Dim path = Model(1, 1)
        Dim output = Run(Install, path, "-l", "TH")
        Assert.Contains("Execution ended.", output)
        ' 25 titles are Time plus 12 columns for each of the two links. The two data rows are
        ' steps 0.5 and 1. The viewer gets "hide 0" after the CSV path.
        Assert.Contains("SpringFilterGUI stand-in: " & path & "-LINKS.csv: 25 column titles, 2 data rows; arguments: hide 0", output)
        Dim lines = IO.File.ReadAllLines(path & "-LINKS.csv")
        Dim columns = {"U1-", "F1-", "U2-", "F2-", "U3-", "F3-", "R1-", "M1-", "R2-", "M2-", "R3-", "M3-"}
        Assert.Equal("Time;" & String.Join(";", {"L1", "L2"}.SelectMany(Function(link) columns.Select(Function(c) c & link))), lines(0))
        ' At step 0.5, L1 gives U1=1 then F1=P=10 from the I-end row, not -10 from its J end,
        ' through R3=6 and M3=60. L2 ends with M3=0.
        Assert.Equal({0.5, 1, 10, 2, 20, 3, 30, 4, 40, 5, 50, 6, 60, 1, 11, 2, 21, 3, 31, 4, 41, 5, 51, 6, 0}, Numbers(lines(1)))
        Assert.Equal({1, 7, 70, 8, 80, 9, 90, 10, 100, 11, 110, 12, 120, 7, 71, 8, 81, 9, 91, 10, 101, 11, 111, 12, 0}, Numbers(lines(2)))
        Assert.Equal(3, lines.Length)
    End Sub

    <Fact>
    Public Sub DropsTheColumnsOfADegreeOfFreedomWhoseForceStaysZero()
        Dim path = Model(1, 1)
        Run(Install, path, "-l", "TH")
        Dim all = IO.File.ReadAllLines(path & "-LINKS.csv")
        Run(Install, path, "-l", "TH", "-r")
        Dim kept = IO.File.ReadAllLines(path & "-LINKS.csv")
        ' With -r, only L2's rotation about axis 3 goes, since its M3 stays zero. Each line of the
        ' first run is cut before its second-to-last ';', dropping R3-L2 and M3-L2.
        Assert.Equal(all.Select(Function(line) line.Substring(0, line.LastIndexOf(";"c, line.LastIndexOf(";"c) - 1))), kept)
        Assert.EndsWith(";R2-L2;M2-L2", kept(0))
    End Sub
End Class
