''' <summary>
''' Run options: set from the main window before a worker starts and read by the workers.
''' </summary>
Friend Module AppSettings
    ''' <summary>
    ''' A positive value caps each disk's total at that many GiB on the progress bars; 0 = no cap.
    ''' </summary>
    Friend DiskCapGiB As Integer = 0
    Friend RequestedIncludeUnnamed As Boolean = False
    Friend RequestedIgnoreChecksumErrors As Boolean = False
    ''' <summary>
    ''' Keep blocks whose checksum or read failed instead of rejecting them.
    ''' </summary>
    Friend IgnoreChecksumErrors As Boolean = False
    ''' <summary>
    ''' Keep objects that no directory entry names.
    ''' </summary>
    Friend IncludeUnnamed As Boolean = False
End Module

''' <summary>
''' Options given on the command line, after the program name: "name value" or a bare "name".
''' Names compare without regard to case.
''' </summary>
Friend Module CommandLineOptions

    ''' <summary>
    ''' True when the option is given with a value; value receives the argument after the name.
    ''' </summary>
    Friend Function TryGetOptionValue(ByVal name As String, ByRef value As String) As Boolean
        Dim args() As String = Environment.GetCommandLineArgs()
        For i As Integer = 1 To args.Length - 2
            If String.Equals(args(i), name, StringComparison.OrdinalIgnoreCase) Then
                value = args(i + 1)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when the switch is given.
    ''' </summary>
    Friend Function HasSwitch(ByVal name As String) As Boolean
        Dim args() As String = Environment.GetCommandLineArgs()
        For i As Integer = 1 To args.Length - 1
            If String.Equals(args(i), name, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

End Module
