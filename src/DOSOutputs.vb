Option Compare Text

''' <summary>
''' Class to simplify the use of the module that retrieves output 
''' from command line programs.
''' </summary>
Class DOSOutputs
    ''' <summary>
    ''' Define a delegate for the event.
    ''' </summary>
    Public Delegate Sub ReceiveOutputsEventHandler(ByRef CommandOutputs As String)
    ''' <summary>
    ''' Define the event.
    ''' </summary>
    Public Event ReceiveOutputs As ReceiveOutputsEventHandler

#Region "Private Code"
    Private Const NORMAL_PRIORITY_CLASS As Integer = &H20
    Private Const STARTF_USESTDHANDLES As Integer = &H100
    Private Const STARTF_USESHOWWINDOW As Integer = &H1

    Private mCommand As String          '  local copy of command line to execute
    Private mOutputs As String          '  Outputs produced by executing the command

    ' This structure is returned to us by CreateProcessA.  Contains useful information
    ' about the process we just created.  We must close the handles when we are finished
    ' with them.
    Private Structure PROCESS_INFORMATION
        Dim hProcess As Integer
        Dim hThread As Integer
        Dim dwProcessId As Integer
        Dim dwThreadID As Integer
    End Structure

    ' The SECURITY_ATTRIBUTES structure contains the security descriptor for an
    ' object and specifies whether the handle retrieved by specifying this
    ' structure is inheritable.  This structure provides security settings for
    ' objects created by various functions, such as CreateFile, CreatePipe,
    ' CreateProcess, RegCreateKeyEx, or RegSaveKeyEx.
    Private Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Integer
    End Structure

    ' The STARTUPINFO structure is used by the CreateProcess function to specify
    ' the main window properties if a new window is created for a new process.
    Private Structure STARTUPINFO
        Dim cb As Integer
        Dim lpReserved As Integer
        Dim lpDesktop As Integer
        Dim lpTitle As Integer
        Dim dwX As Integer
        Dim dwY As Integer
        Dim dwXSize As Integer
        Dim dwYSize As Integer
        Dim dwXCountChars As Integer
        Dim dwYCountChars As Integer
        Dim dwFillAttribute As Integer
        Dim dwFlags As Integer
        Dim wShowWindow As Short
        Dim cbReserved2 As Short
        Dim lpReserved2 As Integer
        Dim hStdInput As Integer
        Dim hStdOutput As Integer
        Dim hStdError As Integer
    End Structure

    ' Translated Win32 API functions needed to create the new process. 
    ' We communicate to/from the new process using anonymous pipes.
    Private Declare Function CreatePipe Lib "kernel32" (ByRef phReadPipe As Integer, _
                                                        ByRef phWritePipe As Integer, _
                                                        ByRef lpPipeAttributes As SECURITY_ATTRIBUTES, _
                                                        ByVal nSize As Integer) As Integer
    Private Declare Function ReadFile Lib "kernel32" (ByVal hFile As Integer, _
                                                        ByVal lpBuffer As String, _
                                                        ByVal nNumberOfBytesToRead As Integer, _
                                                        ByRef lpNumberOfBytesRead As Integer, _
                                                        ByVal lpOverlapped As Integer) As Integer
    Private Declare Function CreateProcessA Lib "kernel32" (ByVal lpApplicationName As Integer, _
                                                            ByVal lpCommandLine As String, _
                                                            ByRef lpProcessAttributes As SECURITY_ATTRIBUTES, _
                                                            ByRef lpThreadAttributes As SECURITY_ATTRIBUTES, _
                                                            ByVal bInheritHandles As Integer, _
                                                            ByVal dwCreationFlags As Integer, _
                                                            ByVal lpEnvironment As Integer, _
                                                            ByVal lpCurrentDirectory As Integer, _
                                                            ByRef lpStartupInfo As STARTUPINFO, _
                                                            ByRef lpProcessInformation As PROCESS_INFORMATION) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hHandle As Integer) As Integer
#End Region

#Region "Properties"

    Public Property CommandLine() As String
        Get
            CommandLine = mCommand
        End Get
        Set(ByVal value As String)
            mCommand = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing until a command has produced output.
    ''' </summary>
    Public ReadOnly Property Outputs() As Object
        Get
            Outputs = mOutputs
        End Get
    End Property

#End Region

    Public Function ExecuteCommand(Optional ByRef CommandLine As String = "") As String

        Dim ReadPipe As Integer
        Dim WritePipe As Integer
        Dim Retval As Integer
        Dim ProcInfo As PROCESS_INFORMATION
        Dim sa As SECURITY_ATTRIBUTES
        Dim Buffer As String
        Dim bytesRead As Integer

        Dim si As STARTUPINFO
        Buffer = Space(256)

        ' An empty argument reuses the previous command. A non-empty one replaces it for later
        ' calls too.
        If Len(CommandLine) > 0 Then
            mCommand = CommandLine
        End If

        '  Do we have a command to execute?
        If Len(mCommand) = 0 Then
            MsgBox("Linea di Comando Vuota", MsgBoxStyle.Critical)
            ' In this case the function returns Nothing and mOutputs keeps its old value.
            Exit Function
        End If
        '  Initialize security attributes structure
        With sa
            ' Three Integers give 12 bytes.
            .nLength = Len(sa)
            ' Inheritable handles, together with bInheritHandles = 1 in CreateProcessA, let the
            ' child receive the pipe handles.
            .bInheritHandle = 1
            .lpSecurityDescriptor = 0
        End With

        Retval = CreatePipe(ReadPipe, WritePipe, sa, 0)
        If Retval = 0 Then
            MsgBox("CreatePipe failed. Error: " & Err.LastDllError, MsgBoxStyle.Critical)
            Exit Function
        End If

        With si
            ' Sixteen Integers and two Shorts give 68 bytes.
            .cb = Len(si)
            ' STARTF_USESHOWWINDOW with wShowWindow left at 0 (SW_HIDE) keeps the console window
            ' hidden. STARTF_USESTDHANDLES makes the hStd fields take effect.
            .dwFlags = STARTF_USESTDHANDLES Or STARTF_USESHOWWINDOW
            ' point the output from the new process to our WritePipe
            .hStdOutput = WritePipe
            ' send the errors to the same place as the output.
            .hStdError = WritePipe
        End With
        ' With no application name, the first token of the command line is resolved through the
        ' usual search order.
        Retval = CreateProcessA(0,
                                mCommand,
                                sa,
                                sa,
                                1,
                                NORMAL_PRIORITY_CLASS,
                                0&, 0&,
                                si,
                                ProcInfo)

        ' Only a return of exactly 1 counts as success.
        If Retval <> 1 Then
            MsgBox("File o comando non trovato", MsgBoxStyle.Critical)
            CloseHandle(ReadPipe)
            CloseHandle(WritePipe)
            Exit Function
        End If

        ' Close this copy of the write end only after the child has inherited it; while it stays
        ' open, reads never reach end of pipe.
        Retval = CloseHandle(WritePipe)

        ' Reset here so text from an earlier run is not carried over.
        mOutputs = ""

        Do
            '  bytesRead will contain number of characters placed in buffer
            Retval = ReadFile(ReadPipe, Buffer, Len(Buffer), bytesRead, 0)

            ' Accumulate all of the outputs
            mOutputs = mOutputs & Left(Buffer, bytesRead)
            ' Listeners get each chunk as it arrives, and it has already been added to mOutputs.
            ' Because an expression is passed ByRef, a handler that changes the argument alters
            ' only a temporary copy.
            RaiseEvent ReceiveOutputs(Left(Buffer, bytesRead))
        Loop While Retval

        '  Close the process and the thread handles, then close the pipe
        '  handle.
        Retval = CloseHandle(ProcInfo.hProcess)
        Retval = CloseHandle(ProcInfo.hThread)
        Retval = CloseHandle(ReadPipe)

        ' This is the same text that Outputs exposes afterwards.
        ExecuteCommand = mOutputs

    End Function

End Class
