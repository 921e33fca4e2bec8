' Reads the command-line switches, uses them to set up clsPeptideFileExtractorFolderProcessor,
' runs it once over an input folder, and returns the result as the process exit code. Main first
' resets the module-level option fields. SetOptionsUsingCommandLineParameters then overwrites
' those fields from the parsed switches. Main cleans up the dataset name filter and input folder,
' copies every option onto a new processor, and calls ProcessAndRecurseFolders or
' ProcessFoldersWildcard depending on /S. ShowProgramHelp runs instead when parsing fails, help is
' requested, or no dataset name or input folder was given, and /Q silences every message box.
Imports PeptideFileExtractor

Module modMain

	Public Const PROGRAM_DATE As String = "November 30, 2007"

	Private mInputFolderPath As String

	Private mAlternateOutputFolderPath As String
	Private mParameterFilePath As String

	''' <summary>
	''' The processor receives these values; the help text describes 0 as no logging, 1 as minimal,
	''' 2 as normal and 3 as verbose.
	''' </summary>
	Private mFileLogLevel As clsPeptideFileExtractorFolderProcessor.eLogLevelConstants
	Private mScreenLogLevel As clsPeptideFileExtractorFolderProcessor.eLogLevelConstants

	Private mRecurseFolders As Boolean
	Private mRecurseFoldersMaxLevels As Integer

	Private mDatasetNameFilter As String

	''' <summary>
	''' Main sets this to DefaultFileExtractorOptions, and /Fht and /Syn overwrite only the two
	''' XCorr thresholds.
	''' </summary>
	Private mFileExtractorOptions As clsPeptideFileExtractorFolderProcessor.udtFileExtractorOptionsType
	Private mSkipIfExistingSynopsisFileFound As Boolean
	''' <summary>
	''' Set by /Q: it hides all message boxes, and errors from parsing or help are rethrown so that
	''' Main's handler returns -1.
	''' </summary>
	Private mQuietMode As Boolean

	''' <summary>
	''' Returns 0 on success, -1 when help was shown or an exception reached this handler, and
	''' otherwise the processor's ErrorCode as an integer.
	''' </summary>
	Function Main() As Integer
		' This function returns 0 if no error, error code if an error

		Dim objParseCommandLine As New clsParseCommandLine
		Dim blnProceed As Boolean

		Dim objPeptideFileExtractor As clsPeptideFileExtractorFolderProcessor

		Dim intReturnCode As Integer
		Dim intBackslashIndex As Integer

		intReturnCode = 0
		mInputFolderPath = String.Empty

		mAlternateOutputFolderPath = String.Empty
		mParameterFilePath = String.Empty
		mRecurseFolders = False
		mRecurseFoldersMaxLevels = 0

		Try
			blnProceed = False

			mDatasetNameFilter = String.Empty
			mFileExtractorOptions = clsPeptideFileExtractorFolderProcessor.DefaultFileExtractorOptions()
			mSkipIfExistingSynopsisFileFound = False

			mFileLogLevel = clsPeptideFileExtractorFolderProcessor.eLogLevelConstants.NormalLogging
			mScreenLogLevel = clsPeptideFileExtractorFolderProcessor.eLogLevelConstants.MinimalLogging

			' Parse the command line options
			If objParseCommandLine.ParseCommandLine("/"c, ":"c) AndAlso SetOptionsUsingCommandLineParameters(objParseCommandLine) Then
				blnProceed = True
			End If

			' Guards against Nothing, because both values are read through Length below.
			If mDatasetNameFilter Is Nothing Then mDatasetNameFilter = String.Empty
			If mInputFolderPath Is Nothing Then mInputFolderPath = String.Empty

			' And binds tighter than OrElse, so help appears only when both the filter and the
			' folder are empty, or when parsing failed, or when help was requested.
			If Not blnProceed OrElse _
			   objParseCommandLine.NeedToShowHelp OrElse _
			   mDatasetNameFilter.Length <= 0 And mInputFolderPath.Length <= 0 Then
				ShowProgramHelp()
				intReturnCode = -1
			Else
				' Initialize the options

				If mDatasetNameFilter = "\" Then
					' A lone backslash leaves the filter empty and does not add anything to the
					' folder path.
					mDatasetNameFilter = String.Empty
				End If

				' Look for backslashes in mDatasetNameFilter
				' If found, update mInputFolderPath with the text before the backslash, and update mDatasetNameFilter with the text after
				intBackslashIndex = mDatasetNameFilter.LastIndexOf("\")
				' Splits at the last backslash. For example, C:\Data\MyDataset_out.txt with no /I
				' gives index 7, folder C:\Data and filter MyDataset_out.txt.
				If intBackslashIndex >= 0 Then
					If intBackslashIndex = 0 Then
						If mInputFolderPath.Length = 0 Then
							' A leading backslash, as in \MyDataset, means the root of the drive
							' the executable runs from, unless /I already gave a folder, which is
							' kept.
							mInputFolderPath = System.IO.Path.GetPathRoot(System.Reflection.Assembly.GetExecutingAssembly().Location)
						End If
					Else
						Dim strNewFolderPath As String = mDatasetNameFilter.Substring(0, intBackslashIndex)

						If mInputFolderPath.Length = 0 Then
							mInputFolderPath = String.Copy(strNewFolderPath)
						Else
							' The folder part is relative to /I. For example, /I:D:\Root with
							' Sub\Ds gives folder D:\Root\Sub and filter Ds.
							mInputFolderPath = System.IO.Path.Combine(mInputFolderPath, strNewFolderPath)
						End If
					End If

					mDatasetNameFilter = mDatasetNameFilter.Substring(intBackslashIndex + 1)
				End If

				' Remove _out.txt from mDatasetNameFilter if present
				If mDatasetNameFilter.ToLower.EndsWith("_out.txt".ToLower) Then
					' The match ignores case, so MyDataset_OUT.txt becomes MyDataset.
					mDatasetNameFilter = mDatasetNameFilter.Substring(0, mDatasetNameFilter.Length - "_out.txt".Length)
				End If

				If mInputFolderPath.Length = 0 Then
					' With no folder from /I or from the filter, the executable's own folder is
					' used.
					mInputFolderPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
				End If

				objPeptideFileExtractor = New clsPeptideFileExtractorFolderProcessor
				objPeptideFileExtractor.ShowMessages = Not mQuietMode

				With objPeptideFileExtractor
					.DatasetNameFilter = mDatasetNameFilter
					.FileExtractorOptions = mFileExtractorOptions
					.SkipIfExistingSynopsisFileFound = mSkipIfExistingSynopsisFileFound

					.FileLogLevel = mFileLogLevel
					.ScreenLogLevel = mScreenLogLevel

				End With

				' These paths go to the processing calls, so they are made non-Nothing first.
				If mAlternateOutputFolderPath Is Nothing Then mAlternateOutputFolderPath = String.Empty
				If mParameterFilePath Is Nothing Then mParameterFilePath = String.Empty

				If mRecurseFolders Then
					' On failure in recursive mode, the ErrorCode becomes the exit code and no
					' message box is shown.
					If objPeptideFileExtractor.ProcessAndRecurseFolders(mInputFolderPath, mAlternateOutputFolderPath, mParameterFilePath, mRecurseFoldersMaxLevels) Then
						intReturnCode = 0
					Else
						intReturnCode = CInt(objPeptideFileExtractor.ErrorCode)
					End If
				Else
					If objPeptideFileExtractor.ProcessFoldersWildcard(mInputFolderPath, mAlternateOutputFolderPath, mParameterFilePath) Then
						intReturnCode = 0
					Else
						intReturnCode = CInt(objPeptideFileExtractor.ErrorCode)
						' If the call fails but ErrorCode is 0, the exit code stays 0 and no
						' message is shown.
						If intReturnCode <> 0 Then
							If Not mQuietMode Then
								MsgBox("Error while processing: " & objPeptideFileExtractor.GetErrorMessage(), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "Error")
							End If
						End If
					End If
				End If

			End If

		Catch ex As Exception
			If Not mQuietMode Then
				MsgBox("Error occurred: " & vbCrLf & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "Error")
			End If
			' Exceptions from option parsing or help display in quiet mode also land here.
			intReturnCode = -1
		End Try

		Return intReturnCode

	End Function

	''' <summary>
	''' Fills the module-level option fields from the parsed switches. It returns False for unknown
	''' switches, and Main then shows help.
	''' </summary>
	Private Function SetOptionsUsingCommandLineParameters(ByVal objParseCommandLine As clsParseCommandLine) As Boolean
		' Returns True if no problems; otherwise, returns false

		Dim strValue As String
		' Only these switch names are accepted; any other switch makes the function return False
		' straight away.
		Dim strValidParameters() As String = New String() {"I", "D", "K", "Fht", "Syn", "P", "S", "L", "M", "Q"}

		Try
			' Make sure no invalid parameters are present
			If objParseCommandLine.InvalidParametersPresent(strValidParameters, False) Then
				' /Q still applies to the syntax shown for an invalid switch
				mQuietMode = objParseCommandLine.RetrieveValueForParameter("Q", strValue, False)
				Return False
			Else
				With objParseCommandLine
					' Query objParseCommandLine to see if various parameters are present
					If .RetrieveValueForParameter("I", strValue, False) Then mInputFolderPath = strValue
					If .RetrieveValueForParameter("P", strValue, False) Then mParameterFilePath = strValue

					If .NonSwitchParameterCount > 0 Then
						' Only the first non-switch argument is used. It may carry a folder prefix
						' or the _out.txt suffix, which Main strips.
						mDatasetNameFilter = .RetrieveNonSwitchParameter(0)		' Assume the first non-switch parameter is the dataset name (or the dataset name filter)
					End If

					' /K acts only as a flag, and any value given after it is ignored.
					If .RetrieveValueForParameter("K", strValue, False) Then mSkipIfExistingSynopsisFileFound = True

					If .RetrieveValueForParameter("Fht", strValue, False) Then
						' A non-numeric value is ignored, and a failed conversion keeps the
						' default threshold.
						If IsNumeric(strValue) Then
							Try
								mFileExtractorOptions.FHTXCorrThreshold = CDbl(strValue)
							Catch ex As Exception
								' Leave FHTXCorrThreshold unchanged
							End Try
						End If
					End If

					If .RetrieveValueForParameter("Syn", strValue, False) Then
						If IsNumeric(strValue) Then
							Try
								mFileExtractorOptions.SynXCorrThreshold = CDbl(strValue)
							Catch ex As Exception
								' Leave SynXCorrThreshold unchanged
							End Try
						End If
					End If

					If .RetrieveValueForParameter("S", strValue, False) Then
						mRecurseFolders = True
						' /S:2 turns on recursion with a limit of 2. A bare /S turns on recursion
						' and keeps the level of 0 that Main set.
						If IsNumeric(strValue) Then mRecurseFoldersMaxLevels = CInt(strValue)
					End If

					If .RetrieveValueForParameter("L", strValue, False) Then
						If IsNumeric(strValue) Then
							Try
								' The number is cast straight to the enum, so /L:3 selects the
								' value 3, which the help text calls verbose.
								mFileLogLevel = CType(CInt(strValue), clsPeptideFileExtractorFolderProcessor.eLogLevelConstants)
							Catch ex As Exception
								' Leave mFileLogLevel unchanged
							End Try
						Else
							' A bare /L, or one with a non-numeric value, resets file logging to
							' normal instead of keeping the earlier value.
							mFileLogLevel = clsPeptideFileExtractorFolderProcessor.eLogLevelConstants.NormalLogging
						End If
					End If

					If .RetrieveValueForParameter("M", strValue, False) Then
						If IsNumeric(strValue) Then
							Try
								mScreenLogLevel = CType(CInt(strValue), clsPeptideFileExtractorFolderProcessor.eLogLevelConstants)
							Catch ex As Exception
								' Leave mScreenLogLevel unchanged
							End Try
						Else
							' A bare /M resets screen logging to minimal, which is the default
							' Main sets.
							mScreenLogLevel = clsPeptideFileExtractorFolderProcessor.eLogLevelConstants.MinimalLogging
						End If
					End If

					' Quiet mode is set last, so the message boxes in this function's handler
					' still depend on whether an earlier call set it.
					If .RetrieveValueForParameter("Q", strValue, False) Then mQuietMode = True
				End With
				Return True
			End If


		Catch ex As Exception
			' In quiet mode the error is wrapped and rethrown to Main. Otherwise a message box is
			' shown, the function ends without a Return and so yields False, and Main then shows
			' help.
			If mQuietMode Then
				Throw New System.Exception("Error parsing the command line parameters", ex)
			Else
				MsgBox("Error parsing the command line parameters: " & vbCrLf & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "Error")
			End If
		End Try

	End Function

	''' <summary>
	''' Builds the syntax text with the current default thresholds and shows it in a message box
	''' unless quiet mode is on.
	''' </summary>
	Private Sub ShowProgramHelp()

		Dim strMessage As String
		Dim udtDefaultFileExtractorOptions As clsPeptideFileExtractorFolderProcessor.udtFileExtractorOptionsType
		Dim strFHTXCorr As String, strSynXCorr As String

		udtDefaultFileExtractorOptions = clsPeptideFileExtractorFolderProcessor.DefaultFileExtractorOptions()

		' Formats with at least one decimal and at most two; for example, 2 becomes 2.0 and 1.25
		' stays 1.25.
		strFHTXCorr = udtDefaultFileExtractorOptions.FHTXCorrThreshold.ToString("0.0#")
		strSynXCorr = udtDefaultFileExtractorOptions.SynXCorrThreshold.ToString("0.0#")

		Try

			strMessage = "This program will process the Sequest .Out or _out.txt files in a folder to create the Synopsis and First Hits files.  If processing .Out files, then the concatenated _out.txt file file will also be created." & vbCrLf & vbCrLf

			' The program name shown is the file name of the running executable.
			strMessage &= "Program syntax:" & vbCrLf & System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)
			strMessage &= " [DatasetName] [/I:InputFolderPath] [/K] [/Fht:" & strFHTXCorr & "] /[Syn:" & strSynXCorr & "] [/S:[MaxLevel]] [/L:FileLogLevel] [/M:ScreenLogLevel] [/Q]" & vbCrLf & vbCrLf

			strMessage &= "You can optionally define a dataset name to match by providing it directly after the Program Name.  If not provided, then the dataset name (or dataset names) will be auto-determined based on the .Out files present in the current directory, or in the folder defined by /I" & vbCrLf

			strMessage &= "Use /I to change the input folder path from the current folder to an alternate folder, or the starting folder if recursing subfolders." & vbCrLf

			strMessage &= "The optional /K switch will instruct the program to skip datasets for which an existing _syn.txt file is found." & vbCrLf & vbCrLf

			strMessage &= "The /Fht and /Syn filters can be used to customize the minimum XCorr threshold for including results in the First-Hits and Synopsis files, respectively.  If not provided, the default values of " & strFHTXCorr & " and " & strSynXCorr & " will be used." & vbCrLf & vbCrLf

			strMessage &= "Use /S to process all valid files in the input folder and subfolders. Include a number after /S (like /S:2) to limit the level of subfolders to examine." & vbCrLf

			strMessage &= "Use /L and /M to specify the log level for logging to files and logging to the screen.  A higher log level means more verbose logging.  Values are 0=no logging, 1=minimal, 2=normal, and 3=verbose logging." & vbCrLf
			strMessage &= "The optional /Q switch will suppress all error messages." & vbCrLf & vbCrLf

			strMessage &= "Program written by Jordan Sample for the Example Research Laboratory in 2007" & vbCrLf
			strMessage &= "PeptideFileExtractor and FileConcatenator DLLs written by Casey Sample" & vbCrLf
			strMessage &= "Copyright 2007, Example Research Institute.  All Rights Reserved." & vbCrLf & vbCrLf

			strMessage &= "E-mail: developer@lab.example or support@lab.example" & vbCrLf
			strMessage &= "Website: http://www.lab.example/ or http://research.lab.example/staff/"

			' In quiet mode the text is built but never displayed.
			If Not mQuietMode Then
				MsgBox(strMessage, MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "Syntax")
			End If

		Catch ex As Exception
			' In quiet mode the failure is rethrown, and Main's handler turns it into exit code
			' -1.
			If mQuietMode Then
				Throw New System.Exception("Error displaying the program syntax", ex)
			Else
				MsgBox("Error displaying the program syntax: " & vbCrLf & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "Error")

			End If
		End Try

	End Sub

End Module
