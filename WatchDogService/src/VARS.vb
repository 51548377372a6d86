''' <summary>
''' Holds program-wide shared state: fixed paths under the c:\sonda tree, a server address, and
''' mutable flags that any code may read or change.
''' </summary>
Module VARS
    Public OK As Boolean = True
    Public Const SystemDir As String = "c:\sonda\"
    Public Const Runme As String = "c:\sonda\bin\AutoRunMe.cmd"
    Public ServerSEC As String = "http://server.example"
    Public reboot As Integer = 0
    Public LogService As String = "c:\sonda\LogService\"
    ''' <summary>
    ''' Built when the module is first used, from the same path as PathPostInstall; reassigning
    ''' PathPostInstall later does not re-point this instance.
    ''' </summary>
    Public PostInstall As New INIFiles("c:\sonda\bin\begins.ini")
    Public PathPostInstall As String = "c:\sonda\bin\begins.ini"
    Public PathUpdateFlag As String = "c:\sonda\update.flg"
    Public pathWatchDog As String = "c:\sonda\bin\WatchDog.exe"
End Module
