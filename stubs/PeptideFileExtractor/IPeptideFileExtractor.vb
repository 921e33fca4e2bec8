' Stand-in for the PeptideFileExtractor DLL, an outside library that can't be had here: the
' interface that the PeptideFileExtractorConsole program drives.
Public Interface IPeptideFileExtractor
    Event EndTask()
    Event CurrentProgress(ByVal fractionDone As Double)
    Event CurrentStatus(ByVal taskString As String)

    Sub ProcessInputFile()
End Interface
