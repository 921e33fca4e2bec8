' Runs the built program under mono with /Q, as a user would, on folders that the tests write.
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' The exe is expected in the test assembly's base directory, and every test runs it as a
    ''' separate process rather than calling its classes.
    ''' </summary>
    Private Shared ReadOnly ExePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PeptideFileExtractorConsole.exe")
    Private mOutput As String

    Private Function Run(ByVal strWorkingFolder As String, ByVal strArgs As String) As Integer
        ' The exe path is quoted so that spaces in it survive. /Q is appended to every run, after
        ' the test's own switches.
        Dim psi As New Diagnostics.ProcessStartInfo("mono", """" & ExePath & """ " & strArgs & " /Q")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.WorkingDirectory = strWorkingFolder
        Using objProcess As Diagnostics.Process = Diagnostics.Process.Start(psi)
            ' Standard output is read asynchronously before the wait begins, so a full output pipe
            ' cannot block the child and turn the 60-second wait into a timeout.
            Dim tskOutput As Threading.Tasks.Task(Of String) = objProcess.StandardOutput.ReadToEndAsync()
            Dim blnExited As Boolean = objProcess.WaitForExit(60000)
            ' A hung process is killed before the assertion fails, so it does not outlive the
            ' test.
            If Not blnExited Then objProcess.Kill()
            Assert.True(blnExited, "the program did not end")
            mOutput = tskOutput.Result
            ' The exit code is what the OS reports. Under mono on Unix only the low 8 bits
            ' survive, so -1 arrives as 255.
            Return objProcess.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' Every folder that NewFolder creates goes here, parents before their children. xUnit disposes
    ''' the class after each test, and Dispose then deletes them.
    ''' </summary>
    Private mFolders As New Collections.Generic.List(Of String)

    Private Function NewFolder(Optional ByVal strParent As String = Nothing, Optional ByVal strName As String = Nothing) As String
        ' The folder gets a unique temp name unless strName is given. strParent lets a test nest
        ' folders for the recursion and wildcard cases.
        Dim strPath As String = Path.Combine(If(strParent, Path.GetTempPath()), If(strName, "pfe" & Guid.NewGuid().ToString("N")))
        Directory.CreateDirectory(strPath)
        mFolders.Add(strPath)
        Return strPath
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each strPath As String In mFolders
            ' The Exists check is needed because deleting a parent first has already removed the
            ' children listed after it.
            If Directory.Exists(strPath) Then Directory.Delete(strPath, True)
        Next
    End Sub

    ' A hit line of the .out table; strReference may carry "+N", with the N proteins as lines after it.
    Private Shared Function Hit(ByVal intRank As Integer, ByVal strXCorr As String, ByVal strReference As String) As String
        ' The columns follow the header written by WriteOut: the rank appears twice (as "#." and
        ' as Rank/Sp), then (M+H)+ 1570.7784, deltCn 0.0000, the given XCorr, Sp 812.4 and ions
        ' 16/26. The reference is padded to 20 characters, and the peptide contains the rank.
        Return String.Format("  {0}.   {0} /  1       1234  1570.7784  0.0000  {1}  812.4  16/26   {2,-20}  K.PEPT{0}DEK.A", intRank, strXCorr, strReference)
    End Function

    Private Shared Sub WriteOut(ByVal strFolder As String, ByVal strName As String, ByVal ParamArray strHits() As String)
        ' The text mirrors an .out file: the file name, the mass line, a blank line, the column
        ' titles and dashes, then the hits. Lines are joined with LF only, and a final LF ends the
        ' file.
        File.WriteAllText(Path.Combine(strFolder, strName & ".out"),
            " " & strName & ".out" & vbLf & " (M+H)+ mass = 1570.7760 ~ 0.0260 (+2), fragment tol = 1.0000, MONO/MONO" & vbLf & vbLf &
            "  #   Rank/Sp      Id#     (M+H)+    deltCn   XCorr    Sp    Ions   Reference             Peptide" & vbLf &
            " ---  --------  --------  ---------  ------  ------   ----   ----   ---------             -------" & vbLf &
            String.Join(vbLf, strHits) & vbLf)
    End Sub

    ' Sample1: scan 1000 with a 3.2 hit on two proteins and a 1.2 hit; scan 1001 with a 1.0 hit
    Private Shared Function WriteSample1(ByVal strFolder As String) As String
        ' The bare "      PROT_C" line follows the "+1" hit, so it is that hit's second protein.
        ' The rank 2 hit has XCorr 1.2, below the default synopsis cut of 1.5.
        WriteOut(strFolder, "Sample1.1000.1000.2", Hit(1, "3.2211", "PROT_A         +1"), "      PROT_C", Hit(2, "1.2000", "PROT_B"))
        ' The charge is the file name's last number, here 3, so rows for scan 1001 carry charge 3.
        WriteOut(strFolder, "Sample1.1001.1001.3", Hit(1, "1.0000", "PROT_D"))
        Return strFolder
    End Function

    ''' <summary>
    ''' Columns 3 (MH) and 9 (Peptide) are dropped and the rest are joined with spaces. A row then
    ''' reads, for example, "1000 2 1 3.2211 0.0000 812.4 16/26 PROT_A".
    ''' </summary>
    Private Shared Function ReadRows(ByVal strFolder As String, ByVal strFileName As String) As String()
        Dim strLines() As String = File.ReadAllLines(Path.Combine(strFolder, strFileName))
        ' The first line must be the header; it is skipped before rows are compared.
        Assert.StartsWith("Scan" & vbTab & "Charge" & vbTab & "Rank", strLines(0))
        ' Scan, charge, rank, XCorr, deltCn, Sp, ions and reference
        Return strLines.Skip(1).Select(Function(strLine) String.Join(" ", strLine.Split(ControlChars.Tab).Where(Function(strField, intIndex) intIndex <> 3 AndAlso intIndex <> 9))).ToArray()
    End Function

    <Fact>
    Public Sub DatasetIsConcatenatedThenItsSynopsisAndFirstHitsWritten()
        Dim strFolder As String = WriteSample1(NewFolder())
        ' There is a .dta only for scan 1000, so that its content can be found in the concatenated
        ' dta file.
        File.WriteAllText(Path.Combine(strFolder, "Sample1.1000.1000.2.dta"), "1570.7760 2" & vbLf & "175.1190 120.5" & vbLf)

        ' An exit code of 0 stands for NoError, in the same way that 1, 2 and 4 in later tests
        ' match the error codes.
        Assert.Equal(0, Run(strFolder, "Sample1 /I:" & strFolder))

        Assert.Contains("Concatenating DTAs and OUTs ... 100% done", mOutput)
        Dim strOut As String = File.ReadAllText(Path.Combine(strFolder, "Sample1_out.txt"))
        ' The separator is 35 equals signs, the quoted file name, then 34 equals signs. The
        ' extractor's reSeparator reads scan 1001 and charge 3 from this line.
        Assert.Contains("=================================== ""Sample1.1001.1001.3.out"" ==================================", strOut)
        ' Files are concatenated in name order, so scan 1000 comes before scan 1001.
        Assert.True(strOut.IndexOf("Sample1.1000.1000.2.out""") < strOut.IndexOf("Sample1.1001.1001.3.out"""))
        Assert.Contains("175.1190 120.5", File.ReadAllText(Path.Combine(strFolder, "Sample1_dta.txt")))
        ' The source .out files remain after concatenation.
        Assert.True(File.Exists(Path.Combine(strFolder, "Sample1.1000.1000.2.out")))

        ' Synopsis: XCorr of at least 1.5; a "+1" hit gets a row for each of its proteins
        Assert.Equal({"1000 2 1 3.2211 0.0000 812.4 16/26 PROT_A", "1000 2 1 3.2211 0.0000 812.4 16/26 PROT_C"}, ReadRows(strFolder, "Sample1_syn.txt"))
        ' First hits: the first hit of each .out, every XCorr by default
        Assert.Equal({"1000 2 1 3.2211 0.0000 812.4 16/26 PROT_A", "1000 2 1 3.2211 0.0000 812.4 16/26 PROT_C", "1001 3 1 1.0000 0.0000 812.4 16/26 PROT_D"}, ReadRows(strFolder, "Sample1_fht.txt"))
    End Sub

    <Fact>
    Public Sub WithoutDatasetNameEveryDatasetIsProcessed()
        Dim strFolder As String = WriteSample1(NewFolder())
        Dim strSample2 As String = NewFolder()
        WriteOut(strSample2, "Sample2.5.5.2", Hit(1, "2.5000", "PROT_E"))
        Assert.Equal(0, Run(strSample2, "Sample2 /I:" & strSample2))
        ' Sample2_out.txt is made in a separate folder and moved in. The second run therefore
        ' finds two datasets with an _out.txt, but none of Sample2's .out files.
        File.Move(Path.Combine(strSample2, "Sample2_out.txt"), Path.Combine(strFolder, "Sample2_out.txt"))

        ' With no dataset name given, both Sample1 and Sample2 get a synopsis.
        Assert.Equal(0, Run(strFolder, "/I:" & strFolder))

        Assert.Equal(2, ReadRows(strFolder, "Sample1_syn.txt").Length)
        Assert.Equal({"5 2 1 2.5000 0.0000 812.4 16/26 PROT_E"}, ReadRows(strFolder, "Sample2_syn.txt"))
    End Sub

    <Fact>
    Public Sub DatasetWithOnlyDtaFilesGetsItsConcatenatedDtaFile()
        Dim strFolder As String = NewFolder()
        ' With only a .dta file present, the dta file is written but there is no _out.txt, and so
        ' no synopsis.
        File.WriteAllText(Path.Combine(strFolder, "Sample3.7.7.2.dta"), "1000.5 2" & vbLf & "147.11 80.1" & vbLf)

        Assert.Equal(0, Run(strFolder, "Sample3 /I:" & strFolder))

        Assert.Contains("""Sample3.7.7.2.dta""", File.ReadAllText(Path.Combine(strFolder, "Sample3_dta.txt")))
        Assert.False(File.Exists(Path.Combine(strFolder, "Sample3_syn.txt")))
    End Sub

    <Fact>
    Public Sub SkipSwitchSkipsDatasetsWhoseOutputIsNotEmpty()
        Dim strFolder As String = WriteSample1(NewFolder())
        WriteOut(strFolder, "Sample2.5.5.2", Hit(1, "2.5000", "PROT_E"))
        ' Sample1 has a non-empty synopsis and Sample2 an empty one. With /K, Sample1 is skipped
        ' entirely, including its concatenation (so no Sample1_out.txt), while Sample2 is
        ' processed.
        File.WriteAllText(Path.Combine(strFolder, "Sample1_syn.txt"), "kept")
        File.WriteAllText(Path.Combine(strFolder, "Sample2_syn.txt"), "")
        Dim strDtaFolder As String = NewFolder()
        File.WriteAllText(Path.Combine(strDtaFolder, "Sample3.7.7.2.dta"), "1000.5 2" & vbLf)
        ' A non-empty _dta.txt makes /K skip a dta-only dataset too.
        File.WriteAllText(Path.Combine(strDtaFolder, "Sample3_dta.txt"), "kept")

        Assert.Equal(0, Run(strFolder, "/I:" & strFolder & " /K"))
        Assert.Equal(0, Run(strDtaFolder, "Sample3 /I:" & strDtaFolder & " /K"))

        Assert.Equal("kept", File.ReadAllText(Path.Combine(strFolder, "Sample1_syn.txt")))
        Assert.False(File.Exists(Path.Combine(strFolder, "Sample1_out.txt")))
        Assert.Single(ReadRows(strFolder, "Sample2_syn.txt"))
        Assert.Equal("kept", File.ReadAllText(Path.Combine(strDtaFolder, "Sample3_dta.txt")))
    End Sub

    <Fact>
    Public Sub ThresholdSwitchesChooseTheHitsWritten()
        Dim strFolder As String = WriteSample1(NewFolder())

        ' /Syn:1.1 admits the rank 2 hit with XCorr 1.2 into the synopsis. /Fht:2 keeps scan
        ' 1000's first hit at 3.2 but drops scan 1001's first hit at 1.0.
        Assert.Equal(0, Run(strFolder, "Sample1 /I:" & strFolder & " /Fht:2 /Syn:1.1"))

        ' Rows keep the file's order: both proteins of the "+1" hit, then the rank 2 hit.
        Assert.Equal({"PROT_A", "PROT_C", "PROT_B"}, ReadRows(strFolder, "Sample1_syn.txt").Select(Function(strRow) strRow.Split(" "c).Last()))
        Assert.Equal({"PROT_A", "PROT_C"}, ReadRows(strFolder, "Sample1_fht.txt").Select(Function(strRow) strRow.Split(" "c).Last()))
    End Sub

    <Fact>
    Public Sub RecursionGoesDownToTheLevelGiven()
        Dim strRoot As String = NewFolder()
        Dim strLevel1 As String = WriteSample1(NewFolder(strRoot, "A"))
        ' Sample1 lies at level 1 (A) and at level 2 (A/B) below the root.
        Dim strLevel2 As String = WriteSample1(NewFolder(strLevel1, "B"))

        ' /S:1 processes A but not A/B; /S with no value then reaches level 2 as well.
        Assert.Equal(0, Run(strRoot, "/I:" & strRoot & " /S:1"))
        Assert.True(File.Exists(Path.Combine(strLevel1, "Sample1_syn.txt")))
        Assert.False(File.Exists(Path.Combine(strLevel2, "Sample1_syn.txt")))

        Assert.Equal(0, Run(strRoot, "/I:" & strRoot & " /S"))
        Assert.True(File.Exists(Path.Combine(strLevel2, "Sample1_syn.txt")))
    End Sub

    <Fact>
    Public Sub WildcardAndDatasetPathChooseTheFolders()
        Dim strRoot As String = NewFolder()
        Dim strRun1 As String = WriteSample1(NewFolder(strRoot, "Run1"))
        Dim strRun2 As String = WriteSample1(NewFolder(strRoot, "Run2"))
        Dim strOther As String = WriteSample1(NewFolder(strRoot, "Other"))

        ' Run* matches Run1 and Run2 but not Other.
        Assert.Equal(0, Run(strRoot, "/I:" & Path.Combine(strRoot, "Run*")))
        Assert.True(File.Exists(Path.Combine(strRun1, "Sample1_syn.txt")))
        Assert.True(File.Exists(Path.Combine(strRun2, "Sample1_syn.txt")))
        Assert.False(File.Exists(Path.Combine(strOther, "Sample1_syn.txt")))
        ' A pattern that matches no folder: InvalidInputFolderPath
        Assert.Equal(1, Run(strRoot, "/I:" & Path.Combine(strRoot, "None*")))

        ' Other\Sample1_out.txt (the backslash doubled for the argument line): the folder joins /I
        ' and the _out.txt is trimmed
        Assert.Equal(0, Run(strRoot, "Other\\Sample1_out.txt /I:" & strRoot))
        Assert.True(File.Exists(Path.Combine(strOther, "Sample1_syn.txt")))
    End Sub

    <Fact>
    Public Sub UnknownSwitchShowsTheSyntaxAndEndsWithMinusOne()
        Dim strFolder As String = WriteSample1(NewFolder())

        ' /? is read the same way: no switch of the program's own
        Assert.Equal(255, Run(strFolder, "Sample1 /I:" & strFolder & " /Z"))
        ' An unknown switch stops the program before any processing, so no synopsis appears.
        Assert.False(File.Exists(Path.Combine(strFolder, "Sample1_syn.txt")))
    End Sub

    <Fact>
    Public Sub LogLevelsComeFromTheSwitchesOrTheParameterFile()
        Dim strFolder As String = WriteSample1(NewFolder())
        Dim strLogPattern As String = "PeptideFileExtractorLog_*.txt"

        ' /L:0 leaves no log file, while /M:1 still prints the processing message to the console.
        Assert.Equal(0, Run(strFolder, "Sample1 /I:" & strFolder & " /L:0 /M:1"))
        Assert.Empty(Directory.GetFiles(strFolder, strLogPattern))
        Assert.Contains("Processing Out Files for Dataset", mOutput)

        ' The shipped parameter file: FileLogLevel 2, ScreenLogLevel 1
        Assert.Equal(0, Run(strFolder, "Sample1 /I:" & strFolder & " /L:3 /M:0 /P:PeptideFileExtractorSettings.xml"))
        ' Single() requires exactly one log file. It holds the processing message but not
        ' "Processing complete", so the parameter file's levels took effect over /L:3 and /M:0.
        Dim strLog As String = File.ReadAllText(Directory.GetFiles(strFolder, strLogPattern).Single())
        Assert.Contains("Processing Out Files for Dataset", strLog)
        Assert.DoesNotContain("Processing complete", strLog)
    End Sub

    <Fact>
    Public Sub MissingParameterFileOrInputFolderEndsWithItsErrorCode()
        Dim strFolder As String = WriteSample1(NewFolder())

        ' ParameterFileNotFound
        Assert.Equal(4, Run(strFolder, "Sample1 /I:" & strFolder & " /P:missing.xml"))
        ' FilePathError
        Assert.Equal(2, Run(strFolder, "Sample1 /I:" & Path.Combine(strFolder, "missing")))
        ' Neither failing run gets as far as writing a synopsis.
        Assert.False(File.Exists(Path.Combine(strFolder, "Sample1_syn.txt")))
    End Sub
End Class
