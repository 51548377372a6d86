' Starts an executable inside a Windows terminal-services session under that session's logged-on
' user token, for use from a service. Both public methods follow the same path: get the session's
' user token with WTSQueryUserToken, pass it to CreateProcessAsUser, then close every handle
' involved. The only state shared between calls is the process and session id of the most recent
' successful launch, exposed through the read-only properties.
Imports System.Runtime.InteropServices

Public Class processUser

 
    ''' <summary>
    ''' Passed ByRef as both the process and thread attributes. It is left at its zero defaults in
    ''' every call.
    ''' </summary>
    Private Structure SECURITY_ATTRIBUTES
        Public Length As Integer
        Public lpSecurityDescriptor As IntPtr
        Public bInheritHandle As Boolean
    End Structure

    ''' <summary>
    ''' Mirrors the Win32 field order. cb must hold the marshalled size before the call.
    ''' </summary>
    Private Structure STARTUPINFO
        Public cb As Integer
        Public lpReserved As String
        Public lpDesktop As String
        Public lpTitle As String
        Public dwX As Integer
        Public dwY As Integer
        Public dwXSize As Integer
        Public dwYSize As Integer
        Public dwXCountChars As Integer
        Public dwYCountChars As Integer
        Public dwFillAttribute As Integer
        Public dwFlags As Integer
        Public wShowWindow As Short
        Public cbReserved2 As Short
        Public lpReserved2 As IntPtr
        Public hStdInput As IntPtr
        Public hStdOutput As IntPtr
        Public hStdError As IntPtr
    End Structure

    ''' <summary>
    ''' Filled in by CreateProcessAsUser. The caller owns both handles and must close them.
    ''' </summary>
    Private Structure PROCESS_INFORMATION
        Public hProcess As IntPtr
        Public hThread As IntPtr
        Public dwProcessID As Integer
        Public dwThreadID As Integer
    End Structure
 
 
    ''' <summary>
    ''' SetLastError lets the parameterless Win32Exception read this call's error later.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="CreateProcessAsUser", CharSet:=CharSet.Unicode, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)> _
    Private Shared Function CreateProcessAsUser(ByVal hToken As IntPtr, ByVal lpApplicationName As String, ByVal lpCommandLine As String, ByRef lpProcessAttributes As SECURITY_ATTRIBUTES, ByRef lpThreadAttributes As SECURITY_ATTRIBUTES, ByVal bInheritHandle As Boolean, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As IntPtr, ByVal lpCurrentDirectory As String, ByRef lpStartupInfo As STARTUPINFO, ByRef lpProcessInformation As PROCESS_INFORMATION) As Boolean
    End Function

    ''' <summary>
    ''' On success the token handle belongs to the caller and is closed after use.
    ''' </summary>
    <DllImport("wtsapi32.dll", EntryPoint:="WTSQueryUserToken", ExactSpelling:=True)> _
    Private Shared Function WTSQueryUserToken(ByVal SessionId As Integer, ByRef phToken As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns 0xFFFFFFFF when no session is attached to the console. As an Integer that is -1.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="WTSGetActiveConsoleSessionId", ExactSpelling:=True)> _
    Private Shared Function WTSGetActiveConsoleSessionId() As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle", ExactSpelling:=True)> _
    Private Shared Function CloseHandle(ByVal lpObject As IntPtr) As Boolean
    End Function


    ''' <summary>
    ''' For Integer, Nothing is 0, so both properties read 0 until the first successful launch.
    ''' </summary>
    Private _ProcessId As Integer = Nothing
    Private _SessionId As Integer = Nothing

    Public Sub StartProcessOnSession(ByVal sessionId As Integer, ByVal fileName As String)
        Dim SA As New SECURITY_ATTRIBUTES
        Dim PI As New PROCESS_INFORMATION
        Dim SI As New STARTUPINFO


        Dim b As Boolean = False
        Dim hToken As IntPtr = IntPtr.Zero

        SI.cb = Marshal.SizeOf(SI)
        ' WTSQueryUserToken needs the SE_TCB_NAME privilege, normally held by LocalSystem. If it
        ' fails, nothing is started and ProcessId and SessionId keep their earlier values. They keep
        ' them too when CreateProcessAsUser fails, and then its error is thrown.
        If WTSQueryUserToken(sessionId, hToken) Then
            ' The name goes in as lpApplicationName with no command line, so no path search is
            ' done and no arguments are passed.
            b = CreateProcessAsUser(hToken, fileName, Nothing, SA, SA, False, 0&, IntPtr.Zero, Nothing, SI, PI)
            If b Then
                _ProcessId = PI.dwProcessID
                _SessionId = sessionId
            End If
            CloseHandle(hToken)
            ' Closing these handles does not stop the process. Only its id is kept. After a
            ' failure they are still zero.
            CloseHandle(PI.hProcess)
            CloseHandle(PI.hThread)
            ' CloseHandle is imported without SetLastError, so the error saved from
            ' CreateProcessAsUser is still the one reported here.
            If Not b Then Throw New System.ComponentModel.Win32Exception()
        End If
    End Sub


    ''' <summary>
    ''' Same steps as StartProcessOnSession, but the target is the session currently attached to the
    ''' physical console.
    ''' </summary>
    Public Sub StartProcessOnActiveSession(ByVal fileName As String)
        Dim SA As New SECURITY_ATTRIBUTES
        Dim PI As New PROCESS_INFORMATION
        Dim SI As New STARTUPINFO
        Dim SessionId As Integer = Nothing

        Dim b As Boolean = False
        Dim hToken As IntPtr = IntPtr.Zero

        SI.cb = Marshal.SizeOf(SI)
        SessionId = WTSGetActiveConsoleSessionId()

        ' With no console session, the method returns without starting anything and without an
        ' error.
        If Not SessionId = -1 Then
            If WTSQueryUserToken(SessionId, hToken) Then
                b = CreateProcessAsUser(hToken, fileName, Nothing, SA, SA, False, 0&, IntPtr.Zero, Nothing, SI, PI)
                If b Then
                    _ProcessId = PI.dwProcessID
                    _SessionId = SessionId
                End If
                CloseHandle(hToken)
                CloseHandle(PI.hProcess)
                CloseHandle(PI.hThread)
                If Not b Then Throw New System.ComponentModel.Win32Exception()
            End If
        End If
    End Sub

  
    ''' <summary>
    ''' Id of the last process started successfully. Its handle is already closed.
    ''' </summary>
    Public ReadOnly Property ProcessId As Integer
        Get
            Return _ProcessId
        End Get
    End Property

    Public ReadOnly Property SessionId As Integer
        Get
            Return _SessionId
        End Get
    End Property

End Class
