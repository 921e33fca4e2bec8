' Drives a per-folder run of the peptide file extractor. ProcessFolder validates the paths, loads
' optional XML settings and opens a daily append-mode log. It then scans the folder for .out
' files, concatenated _out.txt files or, when a name filter is set, .dta files, and builds a set
' of dataset names from them. Each dataset is either concatenated into a _dta.txt (the dta-only
' case) or handed to the extractor library, which runs on a worker thread while this thread polls
' until it finishes. The log writer is shared with a timer thread that flushes it, so all writer
' access goes through mLogFileLock, and the writer is closed in ProcessFolder's Finally block. A
' failure sets a local error code, which also sets the base error code to LocalizedError, and
' GetErrorMessage turns either code into text.
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Timers
Imports System.Windows.Forms

Imports FileConcatenator
Imports PeptideFileExtractor

''' <summary>
''' ProcessFolder and GetErrorMessage override members of clsProcessFoldersBaseClass, which also
''' supplies CleanupFolderPaths, UpdateProgress, the progress values and the base error code used
''' here.
''' </summary>
Public Class clsPeptideFileExtractorFolderProcessor
    Inherits clsProcessFoldersBaseClass

#Region "Constants and Enums"
    ''' <summary>
    ''' Name of the section that LoadParameterFileSettings requires in the XML parameter file; a
    ''' file without it is rejected as InvalidParameterFile.
    ''' </summary>
    Public Const XML_SECTION_OPTIONS As String = "PeptideFileExtractorFolderProcessor"

    ''' <summary>
    ''' Defaults applied by InitializeLocalVariables: the file gets Normal messages and below, the
    ''' console only Minimal ones, unless a parameter file overrides them.
    ''' </summary>
    Public Const DefaultFileLogLevel As eLogLevelConstants = eLogLevelConstants.NormalLogging
    Public Const DefaultScreenLogLevel As eLogLevelConstants = eLogLevelConstants.MinimalLogging

    ''' <summary>
    ''' Ordered levels: a message is emitted when its level is less than or equal to the configured
    ''' level, so a higher setting includes every lower-level message.
    ''' </summary>
    Public Enum eLogLevelConstants
        NoLogging = 0
        MinimalLogging = 1
        NormalLogging = 2
        VerboseLogging = 3
    End Enum

    ''' <summary>
    ''' GetErrorMessage maps each of these codes to text; setting any code other than NoError
    ''' through SetLocalErrorCode also sets the base code to LocalizedError.
    ''' </summary>
    Public Enum ePeptideFileExtractorFolderProcessor
        NoError = 0
        ErrorReadingInputFile = 1
        ErrorWritingOutputFile = 2
        ErrorInitializingPeptideFileExtractor = 4
        ErrorCreatingConcatenatedOutFile = 8
        ErrorRunningPeptideFileExtractor = 16
        UnspecifiedError = -1
    End Enum
#End Region

#Region "Structures"
    ''' <summary>
    ''' Extraction thresholds and output switches, copied into the extractor's StartupArguments for
    ''' each dataset.
    ''' </summary>
    Public Structure udtFileExtractorOptionsType
        Dim FHTXCorrThreshold As Double
        Dim SynXCorrThreshold As Double
        Dim MakeIRRFile As Boolean
        Dim MakeNLIFile As Boolean
    End Structure
#End Region

#Region "Classwide Variables"
    ''' <summary>
    ''' Created on the first message written to the file and then left running; its Elapsed event
    ''' fires on a thread-pool thread.
    ''' </summary>
    Private WithEvents mLogFileAutoFlushTimer As System.Timers.Timer
    Private mLogFileStreamWriter As StreamWriter
    ''' <summary>
    ''' Set after each write and cleared by the timer's flush, so the timer flushes only when
    ''' something new has been written.
    ''' </summary>
    Private mLogFileMessageWaiting As Boolean
    Private ReadOnly mLogFileLock As New Object       ' The flush timer runs on a pool thread; every use of the writer takes this lock
    Protected Const AUTO_FLUSH_INTERVAL_SECONDS As Integer = 10

    Private mDatasetNameFilter As String
    Private mFileExtractorOptions As udtFileExtractorOptionsType
    ''' <summary>
    ''' For .out datasets the check uses a non-empty _syn.txt; for dta-only datasets it uses a
    ''' non-empty _dta.txt.
    ''' </summary>
    Private mSkipIfExistingSynopsisFileFound As Boolean        ' If True, then skips folders if a valid synopsis file already exists

    Private mFileLogLevel As eLogLevelConstants
    Private mScreenLogLevel As eLogLevelConstants

    ''' <summary>
    ''' Declared WithEvents so the extractor's EndTask, CurrentProgress and CurrentStatus events
    ''' reach the handlers at the end of the class; assigning Nothing detaches them.
    ''' </summary>
    Private WithEvents mPeptideFileExtractor As PeptideFileExtractor.IPeptideFileExtractor
    ''' <summary>
    ''' Declared WithEvents so concatenation progress reaches the console while
    ''' MakeCattedDTAsAndOUTs or MakeCattedDTAsOnly runs.
    ''' </summary>
    Private WithEvents mConcatenator As FileConcatenator.IConcatenateFiles
    ''' <summary>
    ''' True while extraction runs; RunPeptideExtractionThreaded polls it, and it is cleared by the
    ''' extractor's EndTask handler or by the Finally block in RunPeptideExtraction.
    ''' </summary>
    Private mExtractionInProgress As Boolean
    ''' <summary>
    ''' Set on the worker thread when ProcessInputFile throws; read afterwards to decide whether the
    ''' dataset succeeded.
    ''' </summary>
    Private mExtractionError As Boolean
    ''' <summary>
    ''' Last 25% step printed by ReportProgressAtConsole; it is reset to 0 before each concatenation
    ''' or extraction so that the next task's progress starts fresh.
    ''' </summary>
    Private mMostRecentProgressDisplayed As Integer
    Private mExtractionThread As Thread
    Private mErrorMessage As String
    ''' <summary>
    ''' Kept in step with the base error code by SetLocalErrorCode.
    ''' </summary>
    Private mLocalErrorCode As ePeptideFileExtractorFolderProcessor
#End Region

#Region "Properties"
    ''' <summary>
    ''' Optional prefix for the file searches. Trailing asterisks are trimmed before it is combined
    ''' with a wildcard and an extension, and a non-empty value is also what enables the .dta
    ''' fallback search.
    ''' </summary>
    Public Property DatasetNameFilter() As String
        Get
            Return mDatasetNameFilter
        End Get
        Set(ByVal Value As String)
            mDatasetNameFilter = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the last text passed to SetErrorMessage; resetting the local error code does not clear
    ''' it.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return mErrorMessage
        End Get
    End Property

    Public ReadOnly Property LocalErrorCode() As ePeptideFileExtractorFolderProcessor
        Get
            Return mLocalErrorCode
        End Get
    End Property

    ''' <summary>
    ''' The structure is returned by value, so changing a field of the returned copy has no effect
    ''' until the copy is assigned back.
    ''' </summary>
    Public Property FileExtractorOptions() As udtFileExtractorOptionsType
        Get
            Return mFileExtractorOptions
        End Get
        Set(ByVal value As udtFileExtractorOptionsType)
            mFileExtractorOptions = value
        End Set
    End Property

    ''' <summary>
    ''' InitializeLogFile reads this when it opens the log, so a change to whether the file is
    ''' opened takes effect at the next ProcessFolder; LogChange compares every message against the
    ''' stored value.
    ''' </summary>
    Public Property FileLogLevel() As eLogLevelConstants
        Get
            Return mFileLogLevel
        End Get
        Set(ByVal Value As eLogLevelConstants)
            mFileLogLevel = Value
        End Set
    End Property

    Public Property ScreenLogLevel() As eLogLevelConstants
        Get
            Return mScreenLogLevel
        End Get
        Set(ByVal Value As eLogLevelConstants)
            mScreenLogLevel = Value
        End Set
    End Property

    Public Property SkipIfExistingSynopsisFileFound() As Boolean
        Get
            Return mSkipIfExistingSynopsisFileFound
        End Get
        Set(ByVal Value As Boolean)
            mSkipIfExistingSynopsisFileFound = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Loads the default options; LoadParameterFileSettings may later overwrite the log levels.
    ''' </summary>
    Public Sub New()
        mFileDate = "October 25, 2007"
        InitializeLocalVariables()
    End Sub

    ''' <summary>
    ''' Runs on the timer's pool thread, hence the lock: it must not flush while another thread is
    ''' writing, or while ProcessFolder is closing the writer and setting it to Nothing.
    ''' </summary>
    Private Sub AutoFlushLogTimerTimerHandler(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles mLogFileAutoFlushTimer.Elapsed
        SyncLock mLogFileLock
            If Not mLogFileStreamWriter Is Nothing AndAlso mLogFileMessageWaiting Then
                mLogFileStreamWriter.Flush()
                mLogFileMessageWaiting = False
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds a relative file name, one per calendar day, in the form
    ''' PeptideFileExtractorLog_YYYY-MM-DD.txt with zero-padded month and day, so all runs on the
    ''' same day append to the same file in the current directory.
    ''' </summary>
    Private Function ConstructLogFilePath() As String
        Dim dtNow As Date
        Dim strLogFilePath As String

        Try
            dtNow = Date.Now()
            With dtNow
                strLogFilePath = "PeptideFileExtractorLog_" & .Year.ToString & "-" & .Month.ToString("00") & "-" & .Day.ToString("00") & ".txt"
            End With
        Catch ex As Exception
            If strLogFilePath Is Nothing OrElse strLogFilePath.Length = 0 Then
                strLogFilePath = "PeptideFileExtractorLog.txt"
            End If
        End Try

        Return strLogFilePath

    End Function

    ''' <summary>
    ''' Shared so that callers can obtain the defaults without an instance: an FHT threshold of 0.0,
    ''' a synopsis threshold of 1.5, and both IRR and NLI files enabled.
    ''' </summary>
    Public Shared Function DefaultFileExtractorOptions() As udtFileExtractorOptionsType
        Dim udtOptions As udtFileExtractorOptionsType

        udtOptions.FHTXCorrThreshold = 0.0
        udtOptions.SynXCorrThreshold = 1.5
        udtOptions.MakeIRRFile = True
        udtOptions.MakeNLIFile = True

        Return udtOptions
    End Function

    ''' <summary>
    ''' Returns the text before _out.txt; for example, MyData_out.txt gives MyData. A name that does
    ''' not match returns an empty string, which ProcessOutFilesAddDataset ignores.
    ''' </summary>
    Private Function ExtractDatasetNameFromConcatenatedOutFile(ByVal strFileName As String) As String
        ' Static, so the compiled regex is built once and then reused across calls.
        Static reConcatenatedOutFile As Regex

        If reConcatenatedOutFile Is Nothing Then
            reConcatenatedOutFile = New Regex("(.+)_out.txt", RegexOptions.Compiled Or RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        End If

        Dim reMatch As Match
        Dim strDatasetName As String = String.Empty

        reMatch = reConcatenatedOutFile.Match(strFileName)
        If reMatch.Success AndAlso reMatch.Captures.Count > 0 Then
            strDatasetName = reMatch.Groups(1).Value
        End If

        Return strDatasetName
    End Function

    ''' <summary>
    ''' This wrapper and the dta one share one cached regex, which is rebuilt whenever the requested
    ''' extension differs from the last one used.
    ''' </summary>
    Private Function ExtractDatasetNameFromOutFile(ByVal strFileName As String) As String
        Return ExtractDatasetNameFromDtaOrOutFile(strFileName, "out")
    End Function

    Private Function ExtractDatasetNameFromDtaFile(ByVal strFileName As String) As String
        Return ExtractDatasetNameFromDtaOrOutFile(strFileName, "dta")
    End Function

    ''' <summary>
    ''' Takes the run of non-dot characters just before the pattern number.number.digit.extension;
    ''' for Sample1.1000.1002.2.out the result is Sample1. The match is not anchored, so for
    ''' A.B.100.101.2.out the attempt starting at A fails on B and the result is B.
    ''' </summary>
    Private Function ExtractDatasetNameFromDtaOrOutFile(ByVal strFileName As String, ByVal strExtension As String) As String
        Static reOutFile As Regex
        Static reOutFileExtension As String = String.Empty

        ' The cached pattern embeds the extension, so a call with a different extension replaces
        ' both the regex and the remembered extension.
        If reOutFile Is Nothing OrElse reOutFileExtension <> strExtension Then
            reOutFile = New Regex("([^.]+)\.\d+\.\d+\.\d\." & strExtension, RegexOptions.Compiled Or RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
            reOutFileExtension = String.Copy(strExtension)
        End If

        Dim reMatch As Match
        Dim strDatasetName As String = String.Empty

        reMatch = reOutFile.Match(strFileName)
        If reMatch.Success AndAlso reMatch.Captures.Count > 0 Then
            strDatasetName = reMatch.Groups(1).Value
        End If

        Return strDatasetName
    End Function


    ''' <summary>
    ''' Local codes are reported only when the base code is LocalizedError or NoError; any other
    ''' base code is described by the base class instead.
    ''' </summary>
    Public Overrides Function GetErrorMessage() As String
        ' Returns "" if no error

        Dim strErrorMessage As String

        If MyBase.ErrorCode = eProcessFoldersErrorCodes.LocalizedError Or _
           MyBase.ErrorCode = eProcessFoldersErrorCodes.NoError Then
            Select Case mLocalErrorCode
                Case ePeptideFileExtractorFolderProcessor.ErrorCreatingConcatenatedOutFile
                    strErrorMessage = "Error creating concatenated Out file"
                Case ePeptideFileExtractorFolderProcessor.ErrorInitializingPeptideFileExtractor
                    strErrorMessage = "Error intitializing the Peptide File Extractor DLL"
                Case ePeptideFileExtractorFolderProcessor.ErrorReadingInputFile
                    strErrorMessage = "Error reading input file"
                Case ePeptideFileExtractorFolderProcessor.ErrorRunningPeptideFileExtractor
                    strErrorMessage = "Error running peptide file extractor"
                Case ePeptideFileExtractorFolderProcessor.ErrorWritingOutputFile
                    strErrorMessage = "Error writing output file"
                Case ePeptideFileExtractorFolderProcessor.NoError
                    strErrorMessage = ""
                Case ePeptideFileExtractorFolderProcessor.UnspecifiedError
                    strErrorMessage = "Unspecified localized error"
                Case Else
                    ' This shouldn't happen
                    strErrorMessage = "Unknown error state"
            End Select
        Else
            strErrorMessage = MyBase.GetBaseClassErrorMessage
        End If

        Return strErrorMessage
    End Function

    ''' <summary>
    ''' Uses the current culture's short-date and long-time formats, so the log's date column
    ''' depends on the machine's regional settings.
    ''' </summary>
    Private Function GetTimeStamp() As String
        With Date.Now
            Return .ToShortDateString & " " & .ToLongTimeString
        End With
    End Function

    Private Sub InitializeLocalVariables()
        mLocalErrorCode = ePeptideFileExtractorFolderProcessor.NoError

        mDatasetNameFilter = String.Empty

        mFileExtractorOptions = DefaultFileExtractorOptions()
        mSkipIfExistingSynopsisFileFound = False

        mFileLogLevel = DefaultFileLogLevel
        mScreenLogLevel = DefaultScreenLogLevel
    End Sub

    ''' <summary>
    ''' Called once per ProcessFolder before any dataset is processed. When file logging is off it
    ''' returns True without opening anything, so later LogChange calls fall back to the console.
    ''' </summary>
    Private Function InitializeLogFile() As Boolean
        ' Opens the log file for writing
        ' If the text file already exists, then new data is simply appended to the log file

        Dim strLogFilePath As String
        Dim blnLogFileExists As Boolean
        Dim blnSuccess As Boolean
        Dim intRetryCount As Integer
        Dim objStream As FileStream

        strLogFilePath = ConstructLogFilePath()
        ' Checked before opening because FileMode.Append creates a missing file, and the header
        ' row must be written only for a new file.
        blnLogFileExists = File.Exists(strLogFilePath)

        blnSuccess = False
        intRetryCount = 0
        If FileLogLevel > eLogLevelConstants.NoLogging Then
            ' Tries up to five times with a one-second pause, for example while another process
            ' holds the file. After the fifth failure it records an error and returns False, which
            ' stops ProcessFolder before the folder is scanned.
            Do While Not blnSuccess And intRetryCount < 5
                Try
                    ' Append positions writes at the end of an existing file; FileShare.Read lets
                    ' other programs read the log while it is open.
                    objStream = New FileStream(strLogFilePath, FileMode.Append, FileAccess.Write, FileShare.Read)
                    mLogFileStreamWriter = New StreamWriter(objStream)
                    blnSuccess = True
                Catch ioExc As Exception
                    mLogFileStreamWriter = Nothing
                    If Not objStream Is Nothing Then
                        objStream.Close()
                        objStream = Nothing
                    End If
                    intRetryCount += 1

                    ' Sleep for 1 second to allow the file to become unlocked
                    System.Threading.Thread.Sleep(1000)
                End Try
            Loop

            If blnSuccess Then
                If Not blnLogFileExists Then
                    SyncLock mLogFileLock
                        ' Tab-separated header; LogChange writes the timestamp, the folder or file
                        ' name, the category, the old value and the new value in this order.
                        mLogFileStreamWriter.WriteLine("Date" & ControlChars.Tab & _
                       "FolderName" & ControlChars.Tab & _
                       "MessageType" & ControlChars.Tab & _
                       "Message" & ControlChars.Tab & _
                       "Details")
                    End SyncLock
                End If
            Else
                SetErrorMessage("Error in InitializeLogFile: Error creating log file")
            End If
        Else
            ' No logging is enabled
            blnSuccess = True
        End If

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Builds the extractor's startup arguments from the current options and first makes sure a
    ''' concatenated _out.txt exists. Returns False with ErrorCreatingConcatenatedOutFile if
    ''' concatenation leaves that file absent, or with ErrorInitializingPeptideFileExtractor if
    ''' anything throws.
    ''' </summary>
    Private Function InitializePeptideFileExtractor(ByVal strSourceFolderPath As String, ByVal strRootFileName As String, ByVal strDestinationFolderPath As String) As Boolean
        ' Creates the PeptideFileExtractor object

        Dim blnSuccess As Boolean

        Try
            Dim udtArgs As PeptideFileExtractor.clsPeptideFileExtractor.StartupArguments
            udtArgs = New PeptideFileExtractor.clsPeptideFileExtractor.StartupArguments(strSourceFolderPath, strRootFileName)

            With udtArgs
                .ExpandMultiORF = True
                .FilterEFS = False

                .FHTXCorrThreshold = mFileExtractorOptions.FHTXCorrThreshold
                .SynXCorrThreshold = mFileExtractorOptions.SynXCorrThreshold
                .MakeIRRFile = mFileExtractorOptions.MakeIRRFile
                .MakeNLIFile = mFileExtractorOptions.MakeNLIFile

                .DestinationDirectory = strDestinationFolderPath
            End With

            ' When only individual .out files exist, the concatenator builds the combined file.
            ' Assigning it to the WithEvents field routes its progress to the console while it
            ' runs, and setting the field to Nothing afterwards detaches the handlers.
            If Not udtArgs.CatOutFileExists Then
                Console.WriteLine("Concatenated _out.txt file not found for " & strRootFileName & "; creating it now")
                mMostRecentProgressDisplayed = 0
                mConcatenator = New clsConcatenateFiles(strSourceFolderPath, strRootFileName)
                mConcatenator.MakeCattedDTAsAndOUTs()
                mConcatenator = Nothing

                ' Checked again after concatenation; if the file is still missing, the dataset
                ' fails without an extractor being created.
                If Not udtArgs.CatOutFileExists Then
                    blnSuccess = False
                    SetLocalErrorCode(ePeptideFileExtractorFolderProcessor.ErrorCreatingConcatenatedOutFile)
                    Return blnSuccess
                End If
            End If

            ' Assigning to the WithEvents field attaches the progress and EndTask handlers before
            ' ProcessInputFile runs.
            mPeptideFileExtractor = New PeptideFileExtractor.clsPeptideFileExtractor(udtArgs)
            blnSuccess = True
        Catch ex As Exception
            SetLocalErrorCode(ePeptideFileExtractorFolderProcessor.ErrorInitializingPeptideFileExtractor)
            blnSuccess = False
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Returns True when no path is given. Only the two log levels are read from the file; a file
    ''' that LoadSettings cannot load leaves the settings unchanged and still returns True.
    ''' </summary>
    Private Function LoadParameterFileSettings(ByVal strParameterFilePath As String) As Boolean

        Try

            If strParameterFilePath Is Nothing OrElse strParameterFilePath.Length = 0 Then
                ' No parameter file specified; nothing to load
                Return True
            End If

            ' Falls back to a file of the same name beside the executing assembly, so a bare file
            ' name works whatever the current directory is.
            If Not File.Exists(strParameterFilePath) Then
                ' See if strParameterFilePath points to a file in the same directory as the application
                strParameterFilePath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location), Path.GetFileName(strParameterFilePath))
                If Not File.Exists(strParameterFilePath) Then
                    ' Recorded as a base-class error, so GetErrorMessage uses the base text for
                    ' it.
                    SetBaseClassErrorCode(eProcessFoldersErrorCodes.ParameterFileNotFound)
                    Return False
                End If
            End If

            Dim objSettingsFile As New XmlSettingsFileAccessor()

            If objSettingsFile.LoadSettings(strParameterFilePath) Then
                If Not objSettingsFile.SectionPresent(XML_SECTION_OPTIONS) Then
                    If ShowMessages Then
                        MessageBox.Show("The node '<section name=""" & XML_SECTION_OPTIONS & """> was not found in the parameter file: " & strParameterFilePath, "Invalid File", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                    SetBaseClassErrorCode(eProcessFoldersErrorCodes.InvalidParameterFile)
                    Return False
                End If

                ' The current level is passed as the default, so a missing entry keeps it; the
                ' value is read as a Short and then cast to the enum.
                FileLogLevel = CType(objSettingsFile.GetParam(XML_SECTION_OPTIONS, "FileLogLevel", CShort(FileLogLevel)), eLogLevelConstants)
                ScreenLogLevel = CType(objSettingsFile.GetParam(XML_SECTION_OPTIONS, "ScreenLogLevel", CShort(ScreenLogLevel)), eLogLevelConstants)

            End If

        Catch ex As Exception
            ' In interactive mode the error is shown and False is returned; otherwise it is
            ' rethrown, wrapped, so callers that show no message boxes still see the exception.
            If ShowMessages Then
                MessageBox.Show("Error in LoadParameterFileSettings:" & ControlChars.NewLine & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                Throw New System.Exception("Error in LoadParameterFileSettings", ex)
            End If
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Defaults to NormalLogging, which the default file level records and the default screen level
    ''' does not.
    ''' </summary>
    Private Overloads Sub LogChange(ByVal strFileName As String, ByVal strCategory As String, ByVal strOldValue As String, ByVal strNewValue As String)
        LogChange(strFileName, strCategory, strOldValue, strNewValue, eLogLevelConstants.NormalLogging)
    End Sub

    ''' <summary>
    ''' With the default levels (file Normal, screen Minimal), a Normal message goes to the file, or
    ''' nowhere when the log is closed. A Minimal message goes to the file when the log is open and
    ''' falls back to the console otherwise.
    ''' </summary>
    Private Overloads Sub LogChange(ByVal strFileName As String, ByVal strCategory As String, ByVal strOldValue As String, ByVal strNewValue As String, ByVal eLogLevel As eLogLevelConstants)
        Dim strLogText As String

        strLogText = strFileName & ControlChars.Tab & strCategory & ControlChars.Tab & strOldValue & ControlChars.Tab & strNewValue

        If eLogLevel <= mFileLogLevel AndAlso Not mLogFileStreamWriter Is Nothing Then
            ' Send the message to the log
            SyncLock mLogFileLock
                mLogFileStreamWriter.WriteLine(GetTimeStamp() & ControlChars.Tab & strLogText)

                mLogFileMessageWaiting = True
            End SyncLock

            ' The flush timer is created lazily on the first file write, with a ten-second
            ' interval; buffered lines reach disk at the next tick or when the writer is closed.
            If mLogFileAutoFlushTimer Is Nothing Then
                mLogFileAutoFlushTimer = New System.Timers.Timer(AUTO_FLUSH_INTERVAL_SECONDS * 1000)
                mLogFileAutoFlushTimer.Start()
            End If

        ElseIf eLogLevel <= mScreenLogLevel Then
            ' Log the message to the screen
            Console.WriteLine(strLogText)
        End If


    End Sub

    ''' <summary>
    ''' Each failed setup step records a base error code and jumps to Finally; blnSuccess keeps its
    ''' default of False. The writer is closed in Finally, so the next call reopens the log.
    ''' </summary>
    Public Overrides Function ProcessFolder(ByVal strInputFolderPath As String, ByVal strOutputFolderAlternatePath As String, ByVal strParameterFilePath As String, ByVal blnResetErrorCode As Boolean) As Boolean
        ' Returns True if success, False if failure

        Dim diFolderInfo As System.IO.DirectoryInfo
        Dim blnSuccess As Boolean

        If blnResetErrorCode Then
            SetLocalErrorCode(ePeptideFileExtractorFolderProcessor.NoError)
        End If

        Try
            If strInputFolderPath Is Nothing OrElse strInputFolderPath.Length = 0 Then
                Console.WriteLine("Input folder name is empty")
                SetBaseClassErrorCode(eProcessFoldersErrorCodes.InvalidInputFolderPath)
                Exit Try
            End If

            If Not CleanupFolderPaths(strInputFolderPath, strOutputFolderAlternatePath) Then
                SetBaseClassErrorCode(eProcessFoldersErrorCodes.FilePathError)
                Exit Try
            End If

            If Not LoadParameterFileSettings(strParameterFilePath) Then
                Exit Try
            End If

            Try
                diFolderInfo = New System.IO.DirectoryInfo(strInputFolderPath)

                ' Opened only after the settings are loaded, because the parameter file can change
                ' FileLogLevel.
                blnSuccess = InitializeLogFile()
                If blnSuccess Then

                    'Obtain a list of all filenames in the selected folder
                    'Count the number of .Out and .Dta files present
                    blnSuccess = ProcessOutOrDtaFilesInFolder(diFolderInfo.FullName)
                End If

            Catch ex As Exception
                If ShowMessages Then
                    MessageBox.Show("Error calling ProcessOutOrDtaFilesInFolder" & ControlChars.NewLine & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    Throw New System.Exception("Error calling ProcessOutOrDtaFilesInFolder", ex)
                End If
            End Try

        Catch ex As Exception
            If ShowMessages Then
                MessageBox.Show("Error in ProcessFolder:" & ControlChars.NewLine & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                Throw New System.Exception("Error in ProcessFolder", ex)
            End If
        Finally
            ' Held while closing so the flush timer cannot use the writer mid-close. Monitor locks
            ' are re-entrant, so the nested SyncLock inside LogChange on this same thread does not
            ' block. The status line reaches the file only when the file level is Verbose.
            SyncLock mLogFileLock
                If Not mLogFileStreamWriter Is Nothing Then
                    LogChange(Path.GetFileName(strInputFolderPath), "Status", "Processing complete", strInputFolderPath, eLogLevelConstants.VerboseLogging)
                    mLogFileStreamWriter.Close()
                    mLogFileStreamWriter = Nothing
                End If
            End SyncLock
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Uses the Hashtable as a set of names: empty names from non-matching files are dropped, and
    ''' so are the duplicates produced by the many files of one dataset.
    ''' </summary>
    Private Sub ProcessOutFilesAddDataset(ByRef htDatasetNames As Hashtable, ByVal strDatasetName As String)

        If Not strDatasetName Is Nothing AndAlso strDatasetName.Length > 0 Then
            If Not htDatasetNames.Contains(strDatasetName) Then
                ' Dataset name not present in hash table; add it now
                htDatasetNames.Add(strDatasetName, "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects dataset names from .out files, then from concatenated _out.txt files, and sends
    ''' them to extraction. Only when both searches find nothing and a filter is set does it look
    ''' for .dta files and send those names to concatenation instead. When no dataset is found it
    ''' returns False without setting an error code.
    ''' </summary>
    Private Function ProcessOutOrDtaFilesInFolder(ByVal strInputFolderPath As String) As Boolean
        ' Returns True if success, False if an error

        Dim htDatasetNames As Hashtable
        Dim blnSuccess As Boolean
        Dim blnFilesToBeProcessed As Boolean

        Try
            blnFilesToBeProcessed = False
            htDatasetNames = New Hashtable

            ' Parse the folder contents, populating a hash table with the dataset names present
            Dim fiFileInfo As System.IO.FileInfo
            Dim diFolderInfo As System.IO.DirectoryInfo
            Dim aryFiles() As System.IO.FileInfo
            Dim strDatasetName As String
            Dim strFileSpec As String

            diFolderInfo = New System.IO.DirectoryInfo(strInputFolderPath)

            ' First look for .Out files
            If mDatasetNameFilter.Length > 0 Then
                ' For example, a filter of Sample* becomes Sample*.out; the trim keeps a trailing
                ' asterisk from being doubled.
                strFileSpec = mDatasetNameFilter.TrimEnd("*"c) & "*.out"
            Else
                strFileSpec = "*.out"
            End If

            aryFiles = diFolderInfo.GetFiles(strFileSpec)
            For Each fiFileInfo In aryFiles
                strDatasetName = ExtractDatasetNameFromOutFile(fiFileInfo.Name)
                ProcessOutFilesAddDataset(htDatasetNames, strDatasetName)
            Next fiFileInfo

            ' Now look for Concatenated Out files
            If mDatasetNameFilter.Length > 0 Then
                strFileSpec = mDatasetNameFilter.TrimEnd("*"c) & "*_out.txt"
            Else
                strFileSpec = "*_out.txt"
            End If

            aryFiles = diFolderInfo.GetFiles(strFileSpec)
            For Each fiFileInfo In aryFiles
                strDatasetName = ExtractDatasetNameFromConcatenatedOutFile(fiFileInfo.Name)
                ProcessOutFilesAddDataset(htDatasetNames, strDatasetName)
            Next fiFileInfo

            ' Requires a filter: without one, a folder that holds only .dta files yields no
            ' datasets.
            If htDatasetNames.Count = 0 AndAlso mDatasetNameFilter.Length > 0 Then
                ' Still haven't found any datasets; check for .dta files
                ' Note: If a Concatenated Out file was found, then we won't bother looking for Dta files in any given dataset folder
                strFileSpec = mDatasetNameFilter.TrimEnd("*"c) & "*.dta"

                aryFiles = diFolderInfo.GetFiles(strFileSpec)
                For Each fiFileInfo In aryFiles
                    strDatasetName = ExtractDatasetNameFromDtaFile(fiFileInfo.Name)
                    ProcessOutFilesAddDataset(htDatasetNames, strDatasetName)
                Next fiFileInfo

                ' Set even when no .dta names were found; in that case the Count check below still
                ' prevents any processing.
                blnFilesToBeProcessed = True
            End If

            If htDatasetNames.Count > 0 Then
                If blnFilesToBeProcessed Then
                    blnSuccess = ProcessDtaFilesForDataset(strInputFolderPath, htDatasetNames)
                Else
                    blnSuccess = ProcessOutFilesForDataset(strInputFolderPath, htDatasetNames)
                End If
            End If

        Catch ex As Exception
            SetErrorMessage("Error in ProcessOutOrDtaFilesInFolder: " & ex.Message)
            blnSuccess = False
        End Try

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Each dataset that is not skipped is concatenated into a _dta.txt in DTA-only mode.
    ''' blnSuccess becomes True on every pass, so the method returns True whenever the table holds
    ''' at least one name.
    ''' </summary>
    Private Function ProcessDtaFilesForDataset(ByVal strInputFolderPath As String, ByRef htDatasetNames As Hashtable) As Boolean
        ' Returns True if success, False if an error

        Dim strDatasetName As String
        Dim strConcatenatedDtaFilePath As String
        Dim blnSuccess As Boolean

        Dim objEnumerator As System.Collections.IDictionaryEnumerator


        blnSuccess = False
        objEnumerator = htDatasetNames.GetEnumerator()
        Do While objEnumerator.MoveNext

            ' Concatenate the Dta files together to produce the _Dta.Txt
            strDatasetName = CType(objEnumerator.Key, String)

            ' Emptying strDatasetName marks the dataset as skipped for the step below.
            If mSkipIfExistingSynopsisFileFound Then
                ' See if a concatenated Dta file already exists
                ' If it does, and if it's size is non-zero, then skip this dataset
                strConcatenatedDtaFilePath = Path.Combine(strInputFolderPath, strDatasetName & "_dta.txt")

                If File.Exists(strConcatenatedDtaFilePath) Then
                    ' Check the file size
                    Dim fiConcatenatedOutFile As System.IO.FileInfo
                    fiConcatenatedOutFile = New System.IO.FileInfo(strConcatenatedDtaFilePath)

                    If fiConcatenatedOutFile.Length > 0 Then
                        LogChange(strDatasetName, "Status", "Concatenated Dta file found; skipping dataset", strConcatenatedDtaFilePath)
                        strDatasetName = String.Empty
                    End If
                End If
            End If

            If strDatasetName.Length > 0 Then
                ' Concatenated Dta file not found; create it now
                Console.WriteLine("Concatenated _dta.txt file not found for " & strDatasetName & "; creating it now")
                mMostRecentProgressDisplayed = 0
                mConcatenator = New clsConcatenateFiles(strInputFolderPath, strDatasetName)
                mConcatenator.MakeCattedDTAsOnly()
                mConcatenator = Nothing
                blnSuccess = True
            Else
                blnSuccess = True
            End If

            If Not blnSuccess Then Exit Do
        Loop

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Hashtable enumeration order is unspecified, so the datasets are processed in no set order.
    ''' The loop stops at the first dataset whose extraction fails, and later datasets are left
    ''' unprocessed.
    ''' </summary>
    Private Function ProcessOutFilesForDataset(ByVal strInputFolderPath As String, ByRef htDatasetNames As Hashtable) As Boolean
        ' Returns True if success, False if an error

        Dim strDatasetName As String
        Dim strCombinedSynopsysFilePath As String
        Dim blnSuccess As Boolean

        Dim objEnumerator As System.Collections.IDictionaryEnumerator

        blnSuccess = False
        objEnumerator = htDatasetNames.GetEnumerator()
        Do While objEnumerator.MoveNext

            strDatasetName = CType(objEnumerator.Key, String)

            If mSkipIfExistingSynopsisFileFound Then
                ' See if a synopsis file already exists
                ' If it does, and if it's size is non-zero, then skip this dataset
                strCombinedSynopsysFilePath = Path.Combine(strInputFolderPath, strDatasetName & "_syn.txt")

                If File.Exists(strCombinedSynopsysFilePath) Then
                    ' Check the file size
                    Dim fiCombinedSynFile As System.IO.FileInfo
                    fiCombinedSynFile = New System.IO.FileInfo(strCombinedSynopsysFilePath)

                    If fiCombinedSynFile.Length > 0 Then
                        LogChange(strDatasetName, "Status", "Synopsis file found; skipping dataset", strCombinedSynopsysFilePath)
                        strDatasetName = String.Empty
                    End If
                End If
            End If

            If strDatasetName.Length > 0 Then
                ' Process this dataset
                blnSuccess = ProcessOutFilesForDataset(strInputFolderPath, strDatasetName)
            Else
                blnSuccess = True
            End If

            If Not blnSuccess Then Exit Do
        Loop

        Return blnSuccess

    End Function

    ''' <summary>
    ''' The input folder is used as both source and destination. The dataset succeeds when
    ''' initialization works and the worker thread does not set mExtractionError.
    ''' </summary>
    Private Function ProcessOutFilesForDataset(ByVal strInputFolderPath As String, ByVal strDatasetName As String) As Boolean
        ' Returns True if success; false if failure

        Dim blnSuccess As Boolean

        Try
            Console.WriteLine()
            Console.WriteLine("Parsing .Out files for " & strDatasetName)
            ' Logged at MinimalLogging so that it appears at the lowest non-zero file level.
            LogChange(Path.GetFileName(strInputFolderPath), "Status", "Processing Out Files for Dataset", strDatasetName, eLogLevelConstants.MinimalLogging)

            blnSuccess = InitializePeptideFileExtractor(strInputFolderPath, strDatasetName, strInputFolderPath)

            If blnSuccess Then
                Try
                    ' Reset before each dataset so that an error from a previous dataset cannot
                    ' fail this one.
                    mExtractionError = False
                    mMostRecentProgressDisplayed = 0
                    If True Then
                        ' Run the PeptideFileExtractor in a separate thread
                        ' This has been shown to reduce the likelihood of an "out of memory" error while running the .Dll
                        ' (most typically encountered with large _dta.txt files (over 200 MB in size)

                        RunPeptideExtractionThreaded()
                    Else
                        ' Run the PeptideFileExtractor in this thread
                        RunPeptideExtraction()
                    End If

                    blnSuccess = Not mExtractionError
                Catch ex As Exception
                    SetErrorMessage("Exception while extracting files: " & ex.Message)
                    SetLocalErrorCode(ePeptideFileExtractorFolderProcessor.ErrorRunningPeptideFileExtractor)
                    blnSuccess = False
                Finally
                    ' Unload mPeptideFileExtractor
                    mPeptideFileExtractor = Nothing
                    ' The extractor reference is dropped and a full collection is forced after
                    ' every dataset, so memory held for one large dataset is reclaimed before the
                    ' next one starts.
                    GC.Collect()

                    ' This next statement is supposedly not needed, but just to be safe, I'm going call it too
                    GC.WaitForPendingFinalizers()
                End Try
            End If

        Catch ex As Exception
            SetErrorMessage("Error in ProcessOutFilesForDataset: " & ex.Message)
            blnSuccess = False
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Prints a line when ten seconds have passed since the last one, when progress reaches the
    ''' next 25% mark, or when the display is forced. For example, with the marker at 0 and 30%
    ''' reported, the marker steps to 25 and then 50 and a line prints; a later 40% prints nothing
    ''' until ten seconds pass, while 75% prints at once.
    ''' </summary>
    Protected Sub ReportProgressAtConsole(ByVal blnForceProgressDisplay As Boolean)
        Const PROGRESS_REPORT_INTERVAL_SECONDS As Double = 10

        ' Static and initially DateTime.MinValue, so on the first call the elapsed time is far
        ' above the interval and a line prints.
        Static dtLastStatusUpdateTime As DateTime

        Dim intPercentComplete As Integer
        Dim dblElapsedTime As Double
        Dim strStatusMessage As String

        ' Synchronize the stored Percent complete
        intPercentComplete = CInt(Math.Floor(mProgressPercentComplete))

        ' A drop of more than 25 points below the marker, such as the marker at 75 and a new
        ' report of 10, resets the marker to 0 and forces a line.
        If intPercentComplete < mMostRecentProgressDisplayed - 25 Then
            mMostRecentProgressDisplayed = 0
            blnForceProgressDisplay = True
        End If

        ' Limit the progress to 1 update every PROGRESS_REPORT_INTERVAL_SECONDS seconds, unless progress has advanced by 25% or the display is forced
        dblElapsedTime = DateTime.Now.Subtract(dtLastStatusUpdateTime).TotalSeconds

        If dblElapsedTime >= PROGRESS_REPORT_INTERVAL_SECONDS OrElse intPercentComplete >= mMostRecentProgressDisplayed + 25 OrElse blnForceProgressDisplay Then
            ' A forced display does not move the marker, so the next 25% step is still measured
            ' from where the marker was.
            If Not blnForceProgressDisplay Then
                Do While mMostRecentProgressDisplayed < intPercentComplete
                    mMostRecentProgressDisplayed += 25
                Loop
            End If

            ' Strips a trailing ellipsis so the appended text does not double it; for example,
            ' Reading... becomes Reading ... 42% done.
            strStatusMessage = ProgressStepDescription.Trim
            If strStatusMessage.EndsWith("...") Then
                strStatusMessage = strStatusMessage.Substring(0, strStatusMessage.Length - 3)
            End If
            strStatusMessage &= " ... " & Math.Round(ProgressPercentComplete, 0).ToString & "% done"

            Console.WriteLine(strStatusMessage)
            dtLastStatusUpdateTime = DateTime.Now
        End If

    End Sub

    ''' <summary>
    ''' Runs on the worker thread started by RunPeptideExtractionThreaded. Exceptions are caught
    ''' here because the caller's Try block cannot catch them on that thread, so failure is reported
    ''' through mExtractionError.
    ''' </summary>
    Protected Sub RunPeptideExtraction()
        Try
            mExtractionInProgress = True
            mExtractionError = False
            mPeptideFileExtractor.ProcessInputFile()
        Catch ex As Exception
            SetErrorMessage("Exception while extracting files: " & ex.Message)
            SetLocalErrorCode(ePeptideFileExtractorFolderProcessor.ErrorRunningPeptideFileExtractor)
            mExtractionError = True
        Finally
            mExtractionInProgress = False
        End Try
    End Sub

    ''' <summary>
    ''' Starts RunPeptideExtraction on a new thread and blocks, joining in 250 ms slices, until the
    ''' thread ends or mExtractionInProgress turns False. The flag is set before Start so that the
    ''' loop cannot see False before the worker has set it.
    ''' </summary>
    Protected Sub RunPeptideExtractionThreaded()
        Const CHECK_THREAD_INTERVAL_MSEC As Integer = 250

        mExtractionInProgress = True

        mExtractionThread = New Thread(AddressOf RunPeptideExtraction)
        mExtractionThread.Start()

        Do While mExtractionThread.ThreadState <> Threading.ThreadState.Aborted AndAlso _
                 mExtractionThread.ThreadState <> Threading.ThreadState.Stopped AndAlso _
                 mExtractionInProgress
            ' Pause a moment, then check again
            If mExtractionThread.Join(CHECK_THREAD_INTERVAL_MSEC) Then
                ' Thread has terminated
                Exit Do
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Replaces whatever local code was set before.
    ''' </summary>
    Private Overloads Sub SetLocalErrorCode(ByVal eNewErrorCode As ePeptideFileExtractorFolderProcessor)
        SetLocalErrorCode(eNewErrorCode, False)
    End Sub

    ''' <summary>
    ''' With blnLeaveExistingErrorCodeUnchanged set, an earlier local error wins over a later one.
    ''' Clearing to NoError resets the base code only if it was LocalizedError, so a base-class
    ''' error such as FilePathError survives the reset.
    ''' </summary>
    Private Overloads Sub SetLocalErrorCode(ByVal eNewErrorCode As ePeptideFileExtractorFolderProcessor, ByVal blnLeaveExistingErrorCodeUnchanged As Boolean)

        If blnLeaveExistingErrorCodeUnchanged AndAlso mLocalErrorCode <> ePeptideFileExtractorFolderProcessor.NoError Then
            ' An error code is already defined; do not change it
        Else
            mLocalErrorCode = eNewErrorCode

            If eNewErrorCode = ePeptideFileExtractorFolderProcessor.NoError Then
                If MyBase.ErrorCode = eProcessFoldersErrorCodes.LocalizedError Then
                    MyBase.SetBaseClassErrorCode(eProcessFoldersErrorCodes.NoError)
                End If
            Else
                MyBase.SetBaseClassErrorCode(eProcessFoldersErrorCodes.LocalizedError)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores the text for ErrorMessage and logs it at MinimalLogging; with the default levels it
    ''' reaches the file when the log is open and the console otherwise.
    ''' </summary>
    Private Sub SetErrorMessage(ByVal strErrorMessage As String)
        mErrorMessage = String.Copy(strErrorMessage)
        LogChange("N/A", "Error", mErrorMessage, String.Empty, eLogLevelConstants.MinimalLogging)
    End Sub

    ''' <summary>
    ''' Forces a final line at 100% and clears mExtractionInProgress, which also ends the polling
    ''' loop in RunPeptideExtractionThreaded.
    ''' </summary>
    Private Sub mPeptideFileExtractor_EndTask() Handles mPeptideFileExtractor.EndTask
        UpdateProgress("Processing complete", 100)
        ReportProgressAtConsole(True)
        mExtractionInProgress = False
    End Sub

    ''' <summary>
    ''' fractionDone is scaled by 100, so 0.42 becomes 42 percent; the console line is then
    ''' throttled by ReportProgressAtConsole.
    ''' </summary>
    Private Sub mPeptideFileExtractor_CurrentProgress(ByVal fractionDone As Double) Handles mPeptideFileExtractor.CurrentProgress
        UpdateProgress(100 * fractionDone)
        ReportProgressAtConsole(False)
    End Sub

    ''' <summary>
    ''' Changes only the step description; the next progress line prints it.
    ''' </summary>
    Private Sub mPeptideFileExtractor_CurrentStatus(ByVal taskString As String) Handles mPeptideFileExtractor.CurrentStatus
        UpdateProgress(taskString)
    End Sub

    ''' <summary>
    ''' Forces a line at 100% but leaves mExtractionInProgress alone, because concatenation runs on
    ''' the calling thread.
    ''' </summary>
    Private Sub mConcatenator_EndTask() Handles mConcatenator.EndTask
        UpdateProgress("Concatenation process complete", 100)
        ReportProgressAtConsole(True)
    End Sub

    ''' <summary>
    ''' Sets both the description and the percentage, so the line reads Concatenating DTAs and OUTs
    ''' ... N% done.
    ''' </summary>
    Private Sub mConcatenator_Progress(ByVal fractionDone As Double) Handles mConcatenator.Progress
        UpdateProgress("Concatenating DTAs and OUTs", 100 * fractionDone)
        ReportProgressAtConsole(False)
    End Sub
End Class
