' Stand-in for the FileConcatenator DLL, an outside library that can't be had here. It writes
' <dataset>_dta.txt and <dataset>_out.txt from a folder's <dataset>.*.dta and <dataset>.*.out
' files: each file's text after a separator line naming it, files in name order. The source
' files stay.
Imports System.IO

Public Class clsConcatenateFiles
    Implements IConcatenateFiles

    Public Event EndTask() Implements IConcatenateFiles.EndTask
    Public Event Progress(ByVal fractionDone As Double) Implements IConcatenateFiles.Progress

    Private mFolderPath As String
    Private mDatasetName As String

    Public Sub New(ByVal folderPath As String, ByVal datasetName As String)
        mFolderPath = folderPath
        mDatasetName = datasetName
    End Sub

    Public Sub MakeCattedDTAsAndOUTs() Implements IConcatenateFiles.MakeCattedDTAsAndOUTs
        Dim strDtaFiles() As String = FindFiles("dta")
        Dim strOutFiles() As String = FindFiles("out")
        Dim intTotal As Integer = strDtaFiles.Length + strOutFiles.Length

        ConcatenateFiles(strDtaFiles, "_dta.txt", 0, intTotal)
        ConcatenateFiles(strOutFiles, "_out.txt", strDtaFiles.Length, intTotal)
        RaiseEvent EndTask()
    End Sub

    Public Sub MakeCattedDTAsOnly() Implements IConcatenateFiles.MakeCattedDTAsOnly
        Dim strDtaFiles() As String = FindFiles("dta")

        ConcatenateFiles(strDtaFiles, "_dta.txt", 0, strDtaFiles.Length)
        RaiseEvent EndTask()
    End Sub

    Private Function FindFiles(ByVal strExtension As String) As String()
        Dim strFiles() As String = Directory.GetFiles(mFolderPath, mDatasetName & ".*." & strExtension)
        Array.Sort(strFiles, StringComparer.Ordinal)
        Return strFiles
    End Function

    ' Nothing is written when there are no files; Progress is raised after each file.
    Private Sub ConcatenateFiles(ByVal strFiles() As String, ByVal strSuffix As String, ByVal intFilesDone As Integer, ByVal intTotal As Integer)
        If strFiles.Length = 0 Then Exit Sub

        Using swOutFile As New StreamWriter(Path.Combine(mFolderPath, mDatasetName & strSuffix))
            For Each strFilePath As String In strFiles
                swOutFile.WriteLine(New String("="c, 35) & " """ & Path.GetFileName(strFilePath) & """ " & New String("="c, 34))
                swOutFile.WriteLine(File.ReadAllText(strFilePath).TrimEnd())
                swOutFile.WriteLine()

                intFilesDone += 1
                RaiseEvent Progress(intFilesDone / intTotal)
            Next
        End Using
    End Sub
End Class
