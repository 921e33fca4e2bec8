' Stand-in for the PeptideFileExtractor DLL, an outside library that can't be had here. It reads
' <root>_out.txt (the concatenated SEQUEST .out files) and writes the synopsis file <root>_syn.txt
' and the first-hits file <root>_fht.txt, tab-separated, to the destination folder. FilterEFS,
' MakeIRRFile and MakeNLIFile are kept as given; no other files are written.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Makes one pass over the concatenated lines and keeps state for each block. Each separator line
''' sets the scan and charge columns, resets the first-hit flag and clears the pending protein
''' count, while lines before any separator are skipped. Each hit line builds a row prefix and uses
''' XCorr to decide whether the row goes to the synopsis file and, only for a block's first hit, to
''' the first-hits file. When ExpandMultiORF is set, up to the hit's +N following protein lines
''' repeat that row with their own reference.
''' </summary>
Public Class clsPeptideFileExtractor
    Implements IPeptideFileExtractor

    Public Structure StartupArguments
        Public ExpandMultiORF As Boolean
        Public FilterEFS As Boolean
        Public FHTXCorrThreshold As Double
        Public SynXCorrThreshold As Double
        Public MakeIRRFile As Boolean
        Public MakeNLIFile As Boolean
        Public DestinationDirectory As String
        Friend SourceFolderPath As String
        Friend RootFileName As String

        Public Sub New(ByVal sourceFolderPath As String, ByVal rootFileName As String)
            Me.SourceFolderPath = sourceFolderPath
            Me.RootFileName = rootFileName
        End Sub

        Friend ReadOnly Property CatOutFilePath() As String
            Get
                Return Path.Combine(SourceFolderPath, RootFileName & "_out.txt")
            End Get
        End Property

        ' Looked up each time it is read.
        Public ReadOnly Property CatOutFileExists() As Boolean
            Get
                Return File.Exists(CatOutFilePath)
            End Get
        End Property
    End Structure

    Public Event EndTask() Implements IPeptideFileExtractor.EndTask
    Public Event CurrentProgress(ByVal fractionDone As Double) Implements IPeptideFileExtractor.CurrentProgress
    Public Event CurrentStatus(ByVal taskString As String) Implements IPeptideFileExtractor.CurrentStatus

    Private Const HEADER_LINE As String = "Scan" & vbTab & "Charge" & vbTab & "Rank" & vbTab & "MH" & vbTab & "XCorr" & vbTab & "DeltCn" & vbTab & "Sp" & vbTab & "Ions" & vbTab & "Reference" & vbTab & "Peptide"

    ' A separator line of the concatenated file names the .out file: Dataset.StartScan.EndScan.Charge.out
    Private Shared ReadOnly reSeparator As New Regex("^=+ ""[^""]*\.(\d+)\.\d+\.(\d+)\.out"" =+$")
    ' #.  Rank/Sp  Id#  (M+H)+  deltCn  XCorr  Sp  Ions  Reference  [+N]  Peptide
    Private Shared ReadOnly reHit As New Regex("^\s*\d+\.\s+(\d+)\s*/\s*\d+\s+\d+\s+(\S+)\s+(\S+)\s+(\S+)\s+(\S+)\s+(\d+/\d+)\s+(\S+)\s+(?:\+(\d+)\s+)?(\S+)\s*$")
    Private Shared ReadOnly reProtein As New Regex("^\s+(\S+)\s*$")

    Private mArgs As StartupArguments

    Public Sub New(ByVal args As StartupArguments)
        mArgs = args
    End Sub

    Public Sub ProcessInputFile() Implements IPeptideFileExtractor.ProcessInputFile
        RaiseEvent CurrentStatus("Reading " & Path.GetFileName(mArgs.CatOutFilePath))
        Dim strLines() As String = File.ReadAllLines(mArgs.CatOutFilePath)

        Using swSyn As New StreamWriter(Path.Combine(mArgs.DestinationDirectory, mArgs.RootFileName & "_syn.txt")), _
              swFht As New StreamWriter(Path.Combine(mArgs.DestinationDirectory, mArgs.RootFileName & "_fht.txt"))
            swSyn.WriteLine(HEADER_LINE)
            swFht.WriteLine(HEADER_LINE)

            Dim strScanCharge As String = Nothing
            Dim blnFirstHit As Boolean
            Dim strHit As String = Nothing
            Dim strPeptide As String = Nothing
            Dim intExtraProteins As Integer
            Dim blnWriteSyn As Boolean, blnWriteFht As Boolean
            Dim WriteRow As Action(Of String) = Sub(strReference As String)
                                                    Dim strRow As String = strHit & vbTab & strReference & vbTab & strPeptide
                                                    If blnWriteSyn Then swSyn.WriteLine(strRow)
                                                    If blnWriteFht Then swFht.WriteLine(strRow)
                                                End Sub

            For intIndex As Integer = 0 To strLines.Length - 1
                Dim reMatch As Match = reSeparator.Match(strLines(intIndex))
                If reMatch.Success Then
                    strScanCharge = reMatch.Groups(1).Value & vbTab & reMatch.Groups(2).Value
                    blnFirstHit = True
                    intExtraProteins = 0
                    RaiseEvent CurrentProgress(intIndex / strLines.Length)
                    Continue For
                End If
                If strScanCharge Is Nothing Then Continue For

                reMatch = reHit.Match(strLines(intIndex))
                If reMatch.Success Then
                    Dim dblXCorr As Double = Double.Parse(reMatch.Groups(4).Value, CultureInfo.InvariantCulture)
                    ' Scan, charge, rank, (M+H)+, XCorr, deltCn, Sp and ions
                    strHit = strScanCharge & vbTab & reMatch.Groups(1).Value & vbTab & reMatch.Groups(2).Value & vbTab & reMatch.Groups(4).Value & vbTab & reMatch.Groups(3).Value & vbTab & reMatch.Groups(5).Value & vbTab & reMatch.Groups(6).Value
                    strPeptide = reMatch.Groups(9).Value
                    blnWriteSyn = dblXCorr >= mArgs.SynXCorrThreshold
                    blnWriteFht = blnFirstHit AndAlso dblXCorr >= mArgs.FHTXCorrThreshold
                    blnFirstHit = False
                    intExtraProteins = If(mArgs.ExpandMultiORF AndAlso reMatch.Groups(8).Success, Integer.Parse(reMatch.Groups(8).Value), 0)
                    WriteRow(reMatch.Groups(7).Value)
                    Continue For
                End If

                ' The proteins that the hit's "+N" counts, one a line under it
                reMatch = reProtein.Match(strLines(intIndex))
                If intExtraProteins > 0 AndAlso reMatch.Success Then
                    intExtraProteins -= 1
                    WriteRow(reMatch.Groups(1).Value)
                End If
            Next
        End Using

        RaiseEvent CurrentProgress(1)
        RaiseEvent EndTask()
    End Sub
End Class
