Imports System.IO
Imports System.Reflection
Imports Xunit

' Each test runs the service's own code in a fresh working folder, where the c:\ names are file
' names. Sonda.exe and KillALot.exe are started through the stand-ins of stubs/, which must be on
' LD_LIBRARY_PATH, LD_PRELOAD and PATH as the README says.
Public Class ServiceTests
    Implements IDisposable

    Private Const Begins As String = "c:\sonda\bin\begins.ini"
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The current directory is process-wide, so it is saved here and restored in Dispose, and the
    ''' assembly-wide setting that turns off parallel tests keeps two tests from moving it at once.
    ''' </summary>
    Private ReadOnly Home As String = Environment.CurrentDirectory
    ''' <summary>
    ''' Process ids that exist before the test let Started pick out only the programs that this test
    ''' launched.
    ''' </summary>
    Private ReadOnly Before As New List(Of Integer)
    Private ReadOnly Ini As New INIFiles(Begins)
    Private ReadOnly Standin As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "bin", "standin")

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        For Each p As Process In Process.GetProcesses()
            Before.Add(p.Id)
        Next
    End Sub

    ' Ends the watched programs that the test started, and waits until they are gone, so that the
    ' next test's list of processes does not meet one that is exiting.
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In Me.Started()
            p.Kill()
            p.WaitForExit()
        Next
        Environment.CurrentDirectory = Home
        Directory.Delete(Folder, True)
    End Sub

    Private Function Started() As List(Of Process)
        Dim found As New List(Of Process)
        For Each p As Process In Process.GetProcesses()
            ' A launched program shows its full c:\sonda\bin\ file name as its process name here,
            ' which is what the assertions compare against.
            If Not Before.Contains(p.Id) AndAlso p.ProcessName.StartsWith("c:\sonda\bin\") Then found.Add(p)
        Next
        Return found
    End Function

    Private Sub CallPrivate(ByVal service As Service, ByVal name As String)
        ' The tests reach the tick and the session handler through reflection because both are
        ' private.
        GetType(Service).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, Nothing)
    End Sub

    Private Function LogName() As String
        Return "c:\sonda\LogService\" & DateTime.Now.ToString("yyyyMMdd") & ".txt"
    End Function

    Private Function StartedNames() As List(Of String)
        Dim names As New List(Of String)
        For Each p As Process In Me.Started()
            names.Add(p.ProcessName)
        Next
        Return names
    End Function

    Private Sub WriteBegins(ByVal postInstall As String, ByVal stopService As String)
        File.WriteAllLines(Begins, {"[BEGINS]", "BEGINPOSTINSTALL=" & postInstall, "EXECUTEPOSTINSTALL=FALSE", "EXECUTEKILLALOT=TRUE", "EXECUTESONDA=TRUE", "STOPSERVICE=" & stopService})
    End Sub

    <Fact>
    Public Sub StartWritesTheLogFolderAndScriptAndResetsBegins()
        ' These two marker files make the constructor's CreateBegin delete the ini and write it
        ' again with BEGINPOSTINSTALL=FALSE, overriding the TRUE written next.
        File.WriteAllText("c:\sonda\bin\Begins.ini", "")
        File.WriteAllText("c:\sonda\bin\Watchdog.exe", "")
        Me.WriteBegins("TRUE", "TRUE")

        Dim service As New Service

        Assert.True(Directory.Exists("c:\sonda\LogService"))
        Assert.Contains("bin\PostInstall.exe", File.ReadAllText("c:\sonda\bin\AutoRunMe.cmd"))
        Assert.Equal("FALSE", Ini.GetString("BEGINS", "BEGINPOSTINSTALL", ""))
        Assert.Equal("FALSE", Ini.GetString("BEGINS", "STOPSERVICE", ""))
    End Sub

    <Fact>
    Public Sub TickOnAFreshFolderTakesThePostInstallBranch()
        Dim service As New Service
        ' The stand-in of CreateProcessAsUser runs no batch file, so a program takes the script's place.
        File.Copy(Standin, "c:\sonda\bin\AutoRunMe.cmd", True)

        ' On a fresh folder the constructor leaves no ini, so the first step of the tick creates
        ' one with BEGINPOSTINSTALL=TRUE; only the PostInstall pass then launches anything.
        Me.CallPrivate(service, "oTimer_Elapsed")

        Assert.Equal("TRUE", Ini.GetString("BEGINS", "BEGINPOSTINSTALL", ""))
        Assert.Equal("TRUE", Ini.GetString("BEGINS", "EXECUTEPOSTINSTALL", ""))
        Assert.Contains("PostInstall: Execute", File.ReadAllText(Me.LogName()))
        Assert.Equal({"c:\sonda\bin\AutoRunMe.cmd"}, Me.StartedNames())
    End Sub

    <Fact>
    Public Sub OverlappingTicksAfterAnUpdateStartSondaAndKillALotOnce()
        File.Copy(Standin, "c:\sonda\bin\Sonda.exe")
        File.Copy(Standin, "c:\sonda\bin\KillALot.exe")
        ' The test expects this flag file to make each tick rewrite the ini with
        ' BEGINPOSTINSTALL=FALSE, as the assertion on BEGINPOSTINSTALL below checks.
        File.WriteAllText("c:\sonda\update.flg", "")
        Me.WriteBegins("TRUE", "FALSE")
        Dim service As New Service

        Dim overlapping As New Threading.Thread(Sub() Me.CallPrivate(service, "oTimer_Elapsed"))
        overlapping.Start()
        ' Two ticks run at once; the guard lets only one into the loop, so each program must
        ' appear exactly once.
        Me.CallPrivate(service, "oTimer_Elapsed")
        overlapping.Join()

        Dim names As List(Of String) = Me.StartedNames()
        names.Sort()
        Assert.Equal({"c:\sonda\bin\KillALot", "c:\sonda\bin\Sonda"}, names)
        Assert.Equal("FALSE", Ini.GetString("BEGINS", "BEGINPOSTINSTALL", ""))
        Assert.Equal("TRUE", Ini.GetString("BEGINS", "EXECUTESONDA", ""))
        Assert.Equal("TRUE", Ini.GetString("BEGINS", "EXECUTEKILLALOT", ""))
    End Sub

    <Fact>
    Public Sub TickWithStopServiceStartsNothing()
        Me.WriteBegins("TRUE", "TRUE")
        Dim service As New Service

        ' STOPSERVICE=TRUE ends the tick before RefreshBegins, so EXECUTEKILLALOT keeps its
        ' written TRUE and no log file is created.
        Me.CallPrivate(service, "oTimer_Elapsed")

        Assert.Equal("FALSE", Ini.GetString("BEGINS", "EXECUTEPOSTINSTALL", ""))
        Assert.Equal("TRUE", Ini.GetString("BEGINS", "EXECUTEKILLALOT", ""))
        Assert.False(File.Exists(Me.LogName()))
    End Sub

    <Fact>
    Public Sub SessionEndResetsTheFlags()
        Me.WriteBegins("TRUE", "TRUE")
        Dim service As New Service

        ' A fresh service has not read the ini yet, so its BeginsPostInstall field is still
        ' "FALSE" and the reset runs despite BEGINPOSTINSTALL=TRUE in the file.
        Me.CallPrivate(service, "EventShutdown")

        For Each key As String In {"BEGINPOSTINSTALL", "EXECUTEKILLALOT", "EXECUTESONDA", "STOPSERVICE"}
            Assert.Equal("FALSE", Ini.GetString("BEGINS", key, ""))
        Next
        Assert.Equal("TRUE", Ini.GetString("BEGINS", "BEGINSONDA", ""))
    End Sub

    <Fact>
    Public Sub AFailedStartThrowsAndKeepsTheLastSession()
        Dim user As New processUser

        Assert.ThrowsAny(Of Exception)(Sub() user.StartProcessOnSession(1, "c:\sonda\bin\Sonda.exe"))
        Assert.ThrowsAny(Of Exception)(Sub() user.StartProcessOnActiveSession("c:\sonda\bin\Sonda.exe"))
        ' After both calls have thrown, the session id is still 0.
        Assert.Equal(0, user.SessionId)
    End Sub

End Class
