' Reads the program's own command line: switches such as /I:C:\Data (name I, value C:\Data) and
' non-switch parameters.
Public Class clsParseCommandLine

    Private mSwitchNames As New List(Of String)
    Private mSwitchValues As New List(Of String)
    Private mNonSwitchParameters As New List(Of String)

    ''' <summary>
    ''' True when /? or /help was given.
    ''' </summary>
    Public ReadOnly Property NeedToShowHelp() As Boolean
        Get
            Return FindSwitch("?", False) >= 0 OrElse FindSwitch("help", False) >= 0
        End Get
    End Property

    Public ReadOnly Property NonSwitchParameterCount() As Integer
        Get
            Return mNonSwitchParameters.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns False when the command line has no arguments.
    ''' </summary>
    Public Function ParseCommandLine(ByVal chSwitchStartChar As Char, ByVal chSwitchParameterChar As Char) As Boolean
        Dim strArgs() As String = Environment.GetCommandLineArgs()
        Dim intCharIndex As Integer

        For intIndex As Integer = 1 To strArgs.Length - 1
            If strArgs(intIndex).StartsWith(chSwitchStartChar) Then
                ' The value is the text after the first parameter char, empty when there is none
                intCharIndex = strArgs(intIndex).IndexOf(chSwitchParameterChar)
                If intCharIndex < 0 Then
                    mSwitchNames.Add(strArgs(intIndex).Substring(1))
                    mSwitchValues.Add(String.Empty)
                Else
                    mSwitchNames.Add(strArgs(intIndex).Substring(1, intCharIndex - 1))
                    mSwitchValues.Add(strArgs(intIndex).Substring(intCharIndex + 1))
                End If
            Else
                mNonSwitchParameters.Add(strArgs(intIndex))
            End If
        Next

        Return strArgs.Length > 1
    End Function

    ''' <summary>
    ''' True when a switch is present whose name is not among strValidParameters.
    ''' </summary>
    Public Function InvalidParametersPresent(ByVal strValidParameters() As String, ByVal blnCaseSensitive As Boolean) As Boolean
        For Each strName As String In mSwitchNames
            If Array.FindIndex(strValidParameters, Function(strValid) String.Compare(strValid, strName, Not blnCaseSensitive) = 0) < 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function RetrieveValueForParameter(ByVal strName As String, ByRef strValue As String, ByVal blnCaseSensitive As Boolean) As Boolean
        Dim intIndex As Integer = FindSwitch(strName, blnCaseSensitive)

        If intIndex < 0 Then
            strValue = String.Empty
            Return False
        End If
        strValue = mSwitchValues(intIndex)
        Return True
    End Function

    Public Function RetrieveNonSwitchParameter(ByVal intIndex As Integer) As String
        Return mNonSwitchParameters(intIndex)
    End Function

    Private Function FindSwitch(ByVal strName As String, ByVal blnCaseSensitive As Boolean) As Integer
        Return mSwitchNames.FindIndex(Function(strSwitch) String.Compare(strSwitch, strName, Not blnCaseSensitive) = 0)
    End Function
End Class
