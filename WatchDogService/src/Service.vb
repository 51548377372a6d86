Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Security
Imports System.IO

''' <summary>
''' Runs as a Windows service that, every ten seconds, finds which of KillALot, Sonda and the
''' post-install step are not running and starts the missing ones through processUser. Its state
''' lives in the BEGINS section of an ini file reached through VARS.PostInstall. The constructor and
''' each tick may rewrite that file whole, RefreshBegins records whether Sonda and KillALot are
''' running, and ReadStatus copies the flags back into the fields that steer the tick. The
''' post-install branch runs while BEGINPOSTINSTALL is TRUE and EXECUTEPOSTINSTALL is FALSE, and
''' Sonda and KillALot are started only once both are FALSE. When a session ends, the flags are
''' reset.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' These fields hold the ini values as text and are compared against the exact upper-case
    ''' "TRUE" or "FALSE", so a value such as "True" matches neither; ReadStatus refreshes the
    ''' Execute ones and BeginsPostInstall on each pass of the tick loop.
    ''' </summary>
    Private ExecuteKillALot As String = "FALSE"
    Private ExecuteSonda As String = "FALSE"
    Private ExecutePostInstall As String = "FALSE"
    ''' <summary>
    ''' Besides steering the tick, EventShutdown reads this field, so it decides whether a session
    ''' end resets the ini; it starts as "FALSE" until the first ReadStatus.
    ''' </summary>
    Private BeginsPostInstall As String = "FALSE"
    Private BeginsKillALot As String = "TRUE"
    Private BeginsSonda As String = "TRUE"
    ''' <summary>
    ''' Read from STOPSERVICE at the start of every tick, before the overlap guard, so even a
    ''' skipped tick updates it.
    ''' </summary>
    Private StopService As String = "FALSE"
    Private oTimer As System.Timers.Timer = Nothing
    ' 1 while a tick runs its loop, which takes longer than the timer's interval: later ticks skip it.
    Private Ticking As Integer = 0

    'UserService reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Punto de entrada principal del proceso
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' The service object is built, and its constructor runs, before Run hands it to the
        ' service control manager, so the file set-up below happens before OnStart.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Requerido por el Diseñador de componentes
    Private components As System.ComponentModel.IContainer

    ' NOTA: el Diseñador de componentes requiere el siguiente procedimiento
    ' Se puede modificar usando el Diseñador de componentes.  
    ' No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Service
        '
        Me.CanHandleSessionChangeEvent = True
        Me.ServiceName = "WatchDogService"

    End Sub

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        ' The log folder is made first, then the ini reset and the script, and the timer is
        ' created last but only started in OnStart, so no tick can run before the files exist.
        Me.FolderLog()
        Me.CreateBegin()
        Me.CreateRunMe()

        ' SessionEnding arrives on another thread than the timer, so EventShutdown can write the
        ' ini while a tick is also using it.
        AddHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf EventShutdown

        ' The interval is 10000 ms, and a tick's loop sleeps that long before it starts, so ticks
        ' overlap and rely on the Ticking guard.
        Me.oTimer = New System.Timers.Timer(10000)
        AddHandler oTimer.Elapsed, AddressOf oTimer_Elapsed
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. Your service will start 
        ' running here.
        oTimer.Start()
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your 
        ' service.
        oTimer.Stop()
    End Sub

    Protected Overrides Sub OnPause()
        oTimer.Start()
    End Sub

    Protected Overrides Sub OnShutdown()
        oTimer.Stop()
    End Sub

    ''' <summary>
    ''' One tick: it resets or creates the ini, lists the missing programs, reads STOPSERVICE, takes
    ''' the guard, waits ten seconds, and then handles each listed name in turn.
    ''' </summary>
    Private Sub oTimer_Elapsed()
        Me.WriteNewPostInstall()

        ' The list is taken once, before the wait, so a program that starts during the sleep is
        ' still handled; ExistProcess is checked again inside the loop for that reason.
        Dim oProcess As List(Of String) = Me.getListProcess()

        StopService = VARS.PostInstall.GetString("BEGINS", "STOPSERVICE", "FALSE")
        ' Exchange stores 1 and returns the old value, so only the tick that saw 0 goes on; the
        ' others leave after having already run the three steps above.
        If Interlocked.Exchange(Ticking, 1) = 1 Then Exit Sub
        Try

            ' The StopService exit comes after this wait and still passes through Finally, so the
            ' guard is held for the whole ten seconds even when nothing is started.
            System.Threading.Thread.Sleep(10000)
            If StopService = "TRUE" Then
                Exit Sub
            End If

            For Each sTarea As String In oProcess
                ' Both helpers run on every pass, so each task name sees flags written by the
                ' passes before it; for example, the PostInstall pass sees EXECUTEPOSTINSTALL only
                ' after BeginPostInstall sets it.
                Me.RefreshBegins()
                Me.ReadStatus()
                ' The post-install task runs only while no process whose name contains WMIC or
                ' PostInstall exists, which keeps a second copy from starting.
                If sTarea = "PostInstall" And ExecutePostInstall = "FALSE" And BeginsPostInstall = "TRUE" And Not Me.ExistProcess("WMIC") And Not Me.ExistProcess("PostInstall") Then
                    WriteLog("Inicio PostInstall")
                    Me.BeginPostInstall()
                    WriteLog("Fin PostInstall")
                ElseIf ExecutePostInstall = "FALSE" And BeginsPostInstall = "FALSE" Then
                    If sTarea = "Sonda" And Not Me.ExistProcess("Sonda") Then
                        Me.KillProgram("Sonda.exe")
                        Me.WriteLog("Inicio sonda")
                        BeginSonda()
                        System.Threading.Thread.Sleep(5000)
                    End If
                    If sTarea = "KillALot" And Not Me.ExistProcess("KillALot") Then
                        Me.KillProgram("KillALot.exe")
                        Me.WriteLog("Inicio KillALot")
                        Me.BeginKillALot()
                        System.Threading.Thread.Sleep(5000)
                    End If
                End If
            Next
        Catch ex As Exception
            Me.WriteLog("Error For: " & ex.ToString)
        Finally
            ' Resetting the guard in Finally means a thrown exception in the loop still lets the
            ' next tick run.
            Ticking = 0
        End Try

    End Sub

    Private Declare Function OpenWindowStation Lib "user32.dll" Alias "OpenWindowStationA" (ByVal lpszWinSta As String, ByVal fInherit As Boolean, ByVal dwDesiredAccess As Integer) As Integer

    Private Declare Function OpenDesktop Lib "user32.dll" Alias "OpenDesktopA" (ByVal lpszDesktop As String, ByVal dwFlags As Integer, ByVal fInherit As Boolean, ByVal dwDesiredAccess As Integer) As Integer

    Private Declare Function SetProcessWindowStation Lib "user32.dll" (ByVal hWinSta As Integer) As Integer

    Private Declare Function SetThreadDesktop Lib "user32.dll" (ByVal hDesktop As Integer) As Integer

    Public Sub MakeServiceInteractive()
        ' (WinSta0 & Default - these strings start with Capitals)
        Dim hwinsta, hdesk As Integer
        hwinsta = OpenWindowStation("WinSta0", False, 895)
        SetProcessWindowStation(hwinsta)
        hdesk = OpenDesktop("Default", 0, False, &H10000000)
        SetThreadDesktop(hdesk)
    End Sub

    ''' <summary>
    ''' Each GetString reads the whole file under the INIFiles lock, and a missing key yields
    ''' "FALSE".
    ''' </summary>
    Private Sub ReadStatus()
        Me.ExecutePostInstall = VARS.PostInstall.GetString("BEGINS", "EXECUTEPOSTINSTALL", "FALSE")
        Me.BeginsPostInstall = VARS.PostInstall.GetString("BEGINS", "BEGINPOSTINSTALL", "FALSE")
        Me.ExecuteKillALot = VARS.PostInstall.GetString("BEGINS", "EXECUTEKILLALOT", "FALSE")
        Me.ExecuteSonda = VARS.PostInstall.GetString("BEGINS", "EXECUTESONDA", "FALSE")
    End Sub

    ''' <summary>
    ''' Publishes into the ini whether a Sonda or KillALot process exists, matched by substring of
    ''' the process name, so ReadStatus then reads back the live state.
    ''' </summary>
    Private Sub RefreshBegins()
        If ExistProcess("Sonda") Then
            VARS.PostInstall.WriteString("BEGINS", "EXECUTESONDA", "TRUE")
        Else
            VARS.PostInstall.WriteString("BEGINS", "EXECUTESONDA", "FALSE")
        End If
        If Me.ExistProcess("KillALot") Then
            VARS.PostInstall.WriteString("BEGINS", "EXECUTEKILLALOT", "TRUE")
        Else
            VARS.PostInstall.WriteString("BEGINS", "EXECUTEKILLALOT", "FALSE")
        End If
    End Sub

    Private Sub KillProgram(ByVal program As String)
        Try
            Dim proceso As Process = System.Diagnostics.Process.Start(program)
            Me.WriteLog("Name kill Program: " & program)
            System.Threading.Thread.Sleep(1000)
            proceso.Kill()
        Catch ex As Exception
            Me.WriteLog("Error KillProgram")
        End Try
    End Sub

    ''' <summary>
    ''' The executable path is fixed, and failures from processUser are only logged, so the next
    ''' tick retries when KillALot is still missing.
    ''' </summary>
    Private Sub BeginKillALot()
        Try
            Dim pto As New processUser
            pto.StartProcessOnActiveSession("c:\sonda\bin\KillALot.exe")
            Me.WriteLog("KillALot: Execute")
        Catch ex As Exception
            Me.WriteLog("Error Open KillALot.exe " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The taskkill commands are started without waiting for them to finish, so the five-second
    ''' sleep gives them time before Sonda is launched again.
    ''' </summary>
    Private Sub BeginSonda()
        Try
            Shell("taskkill /F /IM curl.exe", AppWinStyle.NormalFocus)
            Shell("taskkill /F /IM fping.exe", AppWinStyle.NormalFocus)
            Shell("taskkill /F /IM dig.exe", AppWinStyle.NormalFocus)
            Shell("taskkill /F /IM Sonda.exe", AppWinStyle.NormalFocus)
            Shell("taskkill /F /IM dw20.exe", AppWinStyle.NormalFocus)
            Shell("taskkill /F /IM WerFault.exe", AppWinStyle.NormalFocus)
            System.Threading.Thread.Sleep(5000)
            ' The inner handler logs a failed launch separately from a failed taskkill; only the
            ' outer one also writes to the event log.
            Try
                Dim pt As New processUser
                pt.StartProcessOnActiveSession("c:\sonda\bin\Sonda.exe")
                Me.WriteLog("Sonda: Execute")
            Catch ex As Exception
                Me.WriteLog("Sonda: Error " & ex.ToString)
            End Try
        Catch ex As Exception
            Me.WriteLog("Sonda: Error " & ex.ToString)
            System.Diagnostics.EventLog.WriteEntry("WatchDogService", "Error TaskKill " & ex.Message)
        End Try
    End Sub

    Private Sub BeginPostInstall()
        Try
            Dim oProcess As New processUser
            oProcess.StartProcessOnActiveSession("c:\sonda\bin\AutoRunMe.cmd")
            ' EXECUTEPOSTINSTALL is set only when the launch call did not throw, and it stops
            ' later ticks from running the script again until something resets it.
            VARS.PostInstall.WriteString("BEGINS", "EXECUTEPOSTINSTALL", "TRUE")
            Me.WriteLog("PostInstall: Execute")
        Catch ex As Exception
            Me.WriteLog("PostInstall: Error " & ex.ToString)
            System.Diagnostics.EventLog.WriteEntry("WatchdogService", "Error WatchdogService " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The reset runs only when the last BeginsPostInstall read was FALSE; it restores
    ''' BEGINKILLALOT and BEGINSONDA to TRUE and every other key to FALSE.
    ''' </summary>
    Private Sub EventShutdown()
        If BeginsPostInstall = "FALSE" Then
            VARS.PostInstall.WriteString("BEGINS", "BEGINPOSTINSTALL", "FALSE")
            VARS.PostInstall.WriteString("BEGINS", "BEGINKILLALOT", "TRUE")
            VARS.PostInstall.WriteString("BEGINS", "BEGINSONDA", "TRUE")
            VARS.PostInstall.WriteString("BEGINS", "EXECUTEPOSTINSTALL", "FALSE")
            VARS.PostInstall.WriteString("BEGINS", "EXECUTEKILLALOT", "FALSE")
            VARS.PostInstall.WriteString("BEGINS", "EXECUTESONDA", "FALSE")
            VARS.PostInstall.WriteString("BEGINS", "STOPSERVICE", "FALSE")
        End If
    End Sub

    ''' <summary>
    ''' Returns True when any process other than WatchDogService has a name containing the given
    ''' text, so "Sonda" also matches longer names; an error while listing counts as not running.
    ''' </summary>
    Private Function ExistProcess(ByVal program As String) As Boolean
        Try
            Dim oProcess As Process() = Process.GetProcesses()
            For i As Integer = 0 To oProcess.Length - 1
                If oProcess(i) IsNot Nothing Then
                    If Not oProcess(i).ProcessName = "WatchDogService" Then
                        If oProcess(i).ProcessName.Contains(program) Then
                            Return True
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Builds the names to handle in a fixed order: KillALot, then Sonda, then PostInstall.
    ''' KillALot needs an exact process name, Sonda a substring, and PostInstall is left out while
    ''' any process name contains WMIC.
    ''' </summary>
    Private Function getListProcess() As List(Of String)
        Dim oProcess As New List(Of String)
        Dim KillALotNotRunning As Boolean = True
        Dim SondaNotRunning As Boolean = True
        Dim PostInstallNotRunning As Boolean = True
        Try
            Dim oP As Process() = Process.GetProcesses()
            For i As Integer = 0 To oP.Length - 1
                If oP(i) IsNot Nothing Then
                    ' The checks form one chain per process, so a process already matched as
                    ' KillALot is not tested for the other names.
                    If oP(i).ProcessName = "KillALot" Then
                        KillALotNotRunning = False
                    Else
                        If oP(i).ProcessName.Contains("Sonda") Then
                            SondaNotRunning = False
                        Else
                            If oP(i).ProcessName.Contains("WMIC") Then
                                PostInstallNotRunning = False
                            End If
                        End If
                    End If
                End If
            Next
            If KillALotNotRunning Then
                oProcess.Add("KillALot")
            End If

            If SondaNotRunning Then
                oProcess.Add("Sonda")
            End If

            If PostInstallNotRunning Then
                oProcess.Add("PostInstall")
            End If
        Catch ex As Exception
            ' On an error, the names added so far are returned, which can be an empty list, so the
            ' tick starts nothing.
            Me.WriteLog("Excepcion: " & ex.ToString)
        End Try
        Return oProcess
    End Function

    ''' <summary>
    ''' While both the ini and the update flag file exist, every tick rewrites the ini with
    ''' BEGINPOSTINSTALL=FALSE, which keeps the tick on the Sonda and KillALot branch.
    ''' </summary>
    Private Sub WriteNewPostInstall()
        Try
            If File.Exists(VARS.PostInstall.FileName) And File.Exists(VARS.PathUpdateFlag) Then
                'Pregunto si existe el begins
                'Si es true preguntó si existe el archivo flag
                Dim archivo As StreamWriter = System.IO.File.CreateText(VARS.PostInstall.FileName)
                archivo.WriteLine("[BEGINS]")
                archivo.WriteLine("BEGINPOSTINSTALL=FALSE")
                archivo.WriteLine("BEGINKILLALOT=TRUE")
                archivo.WriteLine("BEGINSONDA=TRUE")
                archivo.WriteLine("EXECUTEPOSTINSTALL=FALSE")
                archivo.WriteLine("EXECUTEKILLALOT=FALSE")
                archivo.WriteLine("EXECUTESONDA=FALSE")
                archivo.WriteLine("STOPSERVICE=FALSE")
                archivo.Close()
            Else
                ' A missing ini is created with BEGINPOSTINSTALL=TRUE, so a first run takes the
                ' post-install branch; an existing ini without the flag is left as it is.
                If Not File.Exists(VARS.PostInstall.FileName) Then
                    Dim archivo As StreamWriter = System.IO.File.CreateText(VARS.PostInstall.FileName)
                    archivo.WriteLine("[BEGINS]")
                    archivo.WriteLine("BEGINPOSTINSTALL=TRUE")
                    archivo.WriteLine("BEGINKILLALOT=TRUE")
                    archivo.WriteLine("BEGINSONDA=TRUE")
                    archivo.WriteLine("EXECUTEPOSTINSTALL=FALSE")
                    archivo.WriteLine("EXECUTEKILLALOT=FALSE")
                    archivo.WriteLine("EXECUTESONDA=FALSE")
                    archivo.WriteLine("STOPSERVICE=FALSE")
                    archivo.Close()
                End If
            End If
        Catch ex As Exception
            Me.WriteLog("Write PostInstall Excepcion: " & ex.ToString)
        End Try
    End Sub

    Private Sub FolderLog()
        If Not System.IO.Directory.Exists("c:\sonda\LogService") Then
            System.IO.Directory.CreateDirectory("c:\sonda\LogService")
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the script on every construction. It stops this service, runs PostInstall, turns
    ''' each line of QOE.ini after the first into an environment variable, retries the download from
    ''' SERVER1 and then SERVER2 every 30 pings until it works, and then kills helper programs,
    ''' starts the service and runs Sonda with the three variables.
    ''' </summary>
    Private Sub CreateRunMe()
        Dim cmd As New System.Text.StringBuilder
        cmd.AppendLine("@echo off")
        cmd.AppendLine("net stop WatchDogService")
        cmd.AppendLine("c:")
        cmd.AppendLine("cd c:\sonda\")
        cmd.AppendLine("bin\PostInstall.exe")
        cmd.AppendLine("for /f ""delims= skip=1"" %%x in (QOE.ini) do set %%x")
        cmd.AppendLine(": Try")
        cmd.AppendLine("start /MIN www.google.cl")
        cmd.AppendLine("wget -O data.bin %SERVER1%/%INSTALL%/data.bin")
        cmd.AppendLine("if errorlevel 1 (")
        cmd.AppendLine("c:\sonda\wget -O data.bin %SERVER2%/%INSTALL%/data.bin")
        cmd.AppendLine(")")
        cmd.AppendLine("if errorlevel 1 (")
        cmd.AppendLine("echo Failure Reason Given is %errorlevel%")
        cmd.AppendLine("ping -n 30 localhost")
        cmd.AppendLine("taskkill /F /IM iexplore.exe")
        cmd.AppendLine("GOTO TRY")
        cmd.AppendLine(")")
        cmd.AppendLine("taskkill /F /IM iexplore.exe")
        cmd.AppendLine("taskkill /F /IM curl.exe")
        cmd.AppendLine("taskkill /F /IM fping.exe")
        cmd.AppendLine("taskkill /F /IM wget.exe")
        cmd.AppendLine("taskkill /F /IM dw20.exe")
        cmd.AppendLine("net start WatchDogService")
        cmd.AppendLine("c:\sonda\bin\Sonda.exe %SERVER1% %SERVER2% %INSTALL%")
        cmd.AppendLine("ping -n 3 localhost")
        cmd.AppendLine("taskkill /F /IM dw20.exe")
        cmd.AppendLine("taskkill /F /IM WerFault.exe")
        cmd.AppendLine("net start WatchDogService")
        cmd.AppendLine("exit")
        Try
            ' A failed write is only logged, so an older script, if one exists, stays in place.
            System.IO.File.WriteAllText("c:\sonda\bin\AutoRunMe.cmd", cmd.ToString())
        Catch ex As Exception
            Me.WriteLog("CreateRunMe Excepcion: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' When both marker files exist, the ini is deleted and rewritten with BEGINPOSTINSTALL=FALSE
    ''' on each start of the service.
    ''' </summary>
    Private Sub CreateBegin()
        If (File.Exists("c:\sonda\bin\Begins.ini") And File.Exists("c:\sonda\bin\Watchdog.exe")) Then
            Me.DeleteArchive(VARS.PostInstall.FileName)
            Dim archivo As StreamWriter = System.IO.File.CreateText(VARS.PostInstall.FileName)
            archivo.WriteLine("[BEGINS]")
            archivo.WriteLine("BEGINPOSTINSTALL=FALSE")
            archivo.WriteLine("BEGINKILLALOT=TRUE")
            archivo.WriteLine("BEGINSONDA=TRUE")
            archivo.WriteLine("EXECUTEPOSTINSTALL=FALSE")
            archivo.WriteLine("EXECUTEKILLALOT=FALSE")
            archivo.WriteLine("EXECUTESONDA=FALSE")
            archivo.WriteLine("STOPSERVICE=FALSE")
            archivo.Close()
        End If
    End Sub

    ''' <summary>
    ''' Each call opens, appends to and closes the day's file, so nothing stays open between calls;
    ''' every error is swallowed, so logging never stops a tick.
    ''' </summary>
    Public Sub WriteLog(ByVal message As String)
        Try
            Dim sFecha As Date = System.DateTime.Now.TimeOfDay.ToString
            Dim nLog As New System.IO.FileStream(VARS.LogService & Me.GetStringNowDate() & ".txt", FileMode.Append, FileAccess.Write)
            Dim sEscribir As New System.IO.StreamWriter(nLog)
            sEscribir.Write(sFecha & " - " & message & vbCrLf)
            sEscribir.Close()
            nLog.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Function GetStringNowDate() As String
        Dim actualDate As DateTime = DateTime.Now
        ' Year, month and day are joined without separators, for example month 3 and day 14 give
        ' "03" and "14".
        Return actualDate.Year.ToString & Me.AddZero(actualDate.Month.ToString) & Me.AddZero(actualDate.Day.ToString)
    End Function

    ''' <summary>
    ''' Only one-character strings get a leading zero; anything longer is returned unchanged.
    ''' </summary>
    Private Function AddZero(ByVal Number As String) As String
        If Number.Length = 1 Then
            Return "0" & Number
        Else
            Return Number
        End If
    End Function

    ''' <summary>
    ''' Errors from Delete are swallowed, so the caller goes on to CreateText even if the old file
    ''' is still there.
    ''' </summary>
    Public Sub DeleteArchive(ByVal path As String)
        Try
            File.Delete(path)
        Catch ex As Exception

        End Try
    End Sub

End Class
