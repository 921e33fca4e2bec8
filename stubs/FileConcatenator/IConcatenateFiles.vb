' Stand-in for the FileConcatenator DLL, an outside library that can't be had here: the interface
' that the PeptideFileExtractorConsole program drives.
Public Interface IConcatenateFiles
    Event EndTask()
    Event Progress(ByVal fractionDone As Double)

    Sub MakeCattedDTAsAndOUTs()
    Sub MakeCattedDTAsOnly()
End Interface
