Imports System.IO

''' <summary>
''' Base of a folder processor: runs ProcessFolder on one folder, on every folder matching a
''' wildcard, or on a folder and its subfolders, and keeps the error code and the progress.
''' </summary>
Public MustInherit Class clsProcessFoldersBaseClass

    ''' <summary>
    ''' Each code is a distinct power of two. GetBaseClassErrorMessage matches mErrorCode exactly,
    ''' so any combined value falls to "Unknown error state".
    ''' </summary>
    Public Enum eProcessFoldersErrorCodes
        NoError = 0
        InvalidInputFolderPath = 1
        FilePathError = 2
        ParameterFileNotFound = 4
        InvalidParameterFile = 8
        LocalizedError = 16
    End Enum

    Protected mFileDate As String
    Protected mProgressStepDescription As String = String.Empty
    Protected mProgressPercentComplete As Double
    Private mShowMessages As Boolean = True
    ''' <summary>
    ''' Starts as NoError and only SetBaseClassErrorCode changes it in this class. Nothing here
    ''' resets it; ProcessFolder receives blnResetErrorCode for that purpose.
    ''' </summary>
    Private mErrorCode As eProcessFoldersErrorCodes

    Public Property ShowMessages() As Boolean
        Get
            Return mShowMessages
        End Get
        Set(ByVal Value As Boolean)
            mShowMessages = Value
        End Set
    End Property

    Public ReadOnly Property ErrorCode() As eProcessFoldersErrorCodes
        Get
            Return mErrorCode
        End Get
    End Property

    Public ReadOnly Property ProgressStepDescription() As String
        Get
            Return mProgressStepDescription
        End Get
    End Property

    Public ReadOnly Property ProgressPercentComplete() As Double
        Get
            Return mProgressPercentComplete
        End Get
    End Property

    Public MustOverride Function GetErrorMessage() As String

    ''' <summary>
    ''' The callers in this class pass True for blnResetErrorCode only for the starting folder of a
    ''' run, the first wildcard match, or a single folder without wildcards. Later folders therefore
    ''' get False, so an error code set by an earlier folder is kept.
    ''' </summary>
    Public MustOverride Function ProcessFolder(ByVal strInputFolderPath As String, ByVal strOutputFolderAlternatePath As String, ByVal strParameterFilePath As String, ByVal blnResetErrorCode As Boolean) As Boolean

    ''' <summary>
    ''' Makes both paths full; returns False when the input folder does not exist.
    ''' </summary>
    Protected Function CleanupFolderPaths(ByRef strInputFolderPath As String, ByRef strOutputFolderAlternatePath As String) As Boolean
        ' Trim runs before GetFullPath, so an input path of Nothing throws here. A relative path
        ' resolves against the working directory; for example, "data" run from /tmp/run gives
        ' /tmp/run/data.
        strInputFolderPath = Path.GetFullPath(strInputFolderPath.Trim)
        ' A blank or Nothing alternate path is left unchanged instead of being expanded. This also
        ' keeps GetFullPath from being called on an empty string, which would throw.
        If Not strOutputFolderAlternatePath Is Nothing AndAlso strOutputFolderAlternatePath.Trim.Length > 0 Then
            strOutputFolderAlternatePath = Path.GetFullPath(strOutputFolderAlternatePath.Trim)
        End If
        Return Directory.Exists(strInputFolderPath)
    End Function

    Protected Function GetBaseClassErrorMessage() As String
        Select Case mErrorCode
            Case eProcessFoldersErrorCodes.NoError
                Return ""
            Case eProcessFoldersErrorCodes.InvalidInputFolderPath
                Return "Invalid input folder path"
            Case eProcessFoldersErrorCodes.FilePathError
                Return "General file path error"
            Case eProcessFoldersErrorCodes.ParameterFileNotFound
                Return "Parameter file not found"
            Case eProcessFoldersErrorCodes.InvalidParameterFile
                Return "Invalid parameter file"
            Case eProcessFoldersErrorCodes.LocalizedError
                Return "Localized error"
            Case Else
                Return "Unknown error state"
        End Select
    End Function

    ''' <summary>
    ''' Processes the folder, then its subfolders down to intRecurseFoldersMaxLevels levels (every
    ''' level when 0). Each folder is processed even when an earlier one failed; returns False when
    ''' any failed.
    ''' </summary>
    Public Function ProcessAndRecurseFolders(ByVal strInputFolderPath As String, ByVal strOutputFolderAlternatePath As String, ByVal strParameterFilePath As String, ByVal intRecurseFoldersMaxLevels As Integer) As Boolean
        Return RecurseFolders(strInputFolderPath, strOutputFolderAlternatePath, strParameterFilePath, intRecurseFoldersMaxLevels, 0)
    End Function

    ''' <summary>
    ''' The walk is depth-first: a folder is processed before its subfolders, which come in the
    ''' order Directory.GetDirectories returns them.
    ''' </summary>
    Private Function RecurseFolders(ByVal strFolderPath As String, ByVal strOutputFolderAlternatePath As String, ByVal strParameterFilePath As String, ByVal intRecurseFoldersMaxLevels As Integer, ByVal intLevel As Integer) As Boolean
        ' Only the first folder resets the error code, so an earlier folder's error stays set
        Dim blnSuccess As Boolean = ProcessFolder(strFolderPath, strOutputFolderAlternatePath, strParameterFilePath, intLevel = 0)

        ' Example with intRecurseFoldersMaxLevels = 1: the root at level 0 passes 0 < 1, so its
        ' children run at level 1, where 1 < 1 fails and the descent stops. With 0 the level test
        ' is skipped and every depth is visited. Directory.Exists keeps GetDirectories from
        ' throwing on a missing folder.
        If Directory.Exists(strFolderPath) AndAlso (intRecurseFoldersMaxLevels = 0 OrElse intLevel < intRecurseFoldersMaxLevels) Then
            For Each strSubFolderPath As String In Directory.GetDirectories(strFolderPath)
                ' A failure below only clears blnSuccess; the loop goes on, so sibling folders are
                ' still processed.
                If Not RecurseFolders(strSubFolderPath, strOutputFolderAlternatePath, strParameterFilePath, intRecurseFoldersMaxLevels, intLevel + 1) Then
                    blnSuccess = False
                End If
            Next
        End If

        Return blnSuccess
    End Function

    ''' <summary>
    ''' A * or ? in the input path's last folder name processes every matching folder; otherwise
    ''' the folder itself.
    ''' </summary>
    Public Function ProcessFoldersWildcard(ByVal strInputFolderPath As String, ByVal strOutputFolderAlternatePath As String, ByVal strParameterFilePath As String) As Boolean
        Dim strFolderPath As String = Path.GetFullPath(strInputFolderPath).TrimEnd(Path.DirectorySeparatorChar)
        Dim strFolderName As String = Path.GetFileName(strFolderPath)
        Dim blnSuccess As Boolean = True

        If strFolderName.IndexOfAny(New Char() {"*"c, "?"c}) < 0 Then
            ' Without a wildcard, the original untrimmed path goes straight to ProcessFolder with
            ' the error code reset.
            Return ProcessFolder(strInputFolderPath, strOutputFolderAlternatePath, strParameterFilePath, True)
        End If

        Dim diParentFolder As New DirectoryInfo(Path.GetDirectoryName(strFolderPath))
        ' A search pattern in GetDirectories matches only direct children of the parent. A missing
        ' parent gives an empty array instead of an exception.
        Dim diMatches() As DirectoryInfo = If(diParentFolder.Exists, diParentFolder.GetDirectories(strFolderName), New DirectoryInfo() {})

        ' When nothing matches, ProcessFolder is never called, so the error code
        ' InvalidInputFolderPath (1) is set here.
        If diMatches.Length = 0 Then
            SetBaseClassErrorCode(eProcessFoldersErrorCodes.InvalidInputFolderPath)
            Return False
        End If

        For intIndex As Integer = 0 To diMatches.Length - 1
            ' Only the first match resets the error code, and each match is processed even after
            ' an earlier one has failed.
            If Not ProcessFolder(diMatches(intIndex).FullName, strOutputFolderAlternatePath, strParameterFilePath, intIndex = 0) Then
                blnSuccess = False
            End If
        Next

        Return blnSuccess
    End Function

    Protected Sub SetBaseClassErrorCode(ByVal eNewErrorCode As eProcessFoldersErrorCodes)
        mErrorCode = eNewErrorCode
    End Sub

    ''' <summary>
    ''' These overloads only store values and raise nothing, so callers must poll the two read-only
    ''' progress properties.
    ''' </summary>
    Protected Overloads Sub UpdateProgress(ByVal strProgressStepDescription As String)
        mProgressStepDescription = strProgressStepDescription
    End Sub

    Protected Overloads Sub UpdateProgress(ByVal dblPercentComplete As Double)
        mProgressPercentComplete = dblPercentComplete
    End Sub

    Protected Overloads Sub UpdateProgress(ByVal strProgressStepDescription As String, ByVal dblPercentComplete As Double)
        mProgressStepDescription = strProgressStepDescription
        mProgressPercentComplete = dblPercentComplete
    End Sub
End Class
