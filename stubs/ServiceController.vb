' STAND-IN: the Windows service control manager, which this machine lacks. GALNORA Controller (001)
' compiles this file in place of the framework's System.ServiceProcess.ServiceController, with only
' what fMain uses. It hands on to mono-service, Linux's host for such services:
'   Start            runs mono-service --debug on MT2CAservice.exe (path in GALNORA_SERVICE_EXE,
'                    default ../../../../../002_GALNORA/src/bin/Debug/net48/MT2CAservice.exe from
'                    the exe's folder), with the lock file GALNORA_SERVICE_LOCK (default
'                    /tmp/<ServiceName>.lock)
'   Status           from the lock file: its pid alive is Running (Paused after Pause until
'                    Continue), StartPending until the lock file appears after Start, else Stopped
'   Stop/Pause/Continue  SIGTERM, SIGUSR1, SIGUSR2 to that pid
'   ExecuteCommand   mono-service has no channel for custom commands: InvalidOperationException
Imports System.IO

Namespace Global.System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    Public Class ServiceController
        Inherits System.ComponentModel.Component

        Public Property ServiceName As String = ""
        Private stato As ServiceControllerStatus = ServiceControllerStatus.Stopped
        Private inPausa As Boolean
        Private avvio As Process

        Private ReadOnly Property LockFile As String
            Get
                Dim f As String = Environment.GetEnvironmentVariable("GALNORA_SERVICE_LOCK")
                If String.IsNullOrEmpty(f) Then f = Path.Combine(Path.GetTempPath(), ServiceName & ".lock")
                Return f
            End Get
        End Property

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return stato
            End Get
        End Property

        Public ReadOnly Property CanStop As Boolean
            Get
                Return stato = ServiceControllerStatus.Running OrElse stato = ServiceControllerStatus.Paused
            End Get
        End Property

        Public ReadOnly Property CanPauseAndContinue As Boolean
            Get
                Return CanStop
            End Get
        End Property

        ''' <summary>Il pid scritto da mono-service nel file di lock, se il processo è vivo; altrimenti 0.</summary>
        Private Function PidServizio() As Integer
            Try
                Dim pid As Integer = CInt(File.ReadAllText(LockFile).Trim())
                If Directory.Exists("/proc/" & pid) Then Return pid
            Catch ex As Exception
            End Try
            Return 0
        End Function

        Public Sub Refresh()
            If PidServizio() <> 0 Then
                avvio = Nothing
                stato = If(inPausa, ServiceControllerStatus.Paused, ServiceControllerStatus.Running)
            ElseIf avvio IsNot Nothing AndAlso Not avvio.HasExited Then
                stato = ServiceControllerStatus.StartPending
            Else
                avvio = Nothing
                inPausa = False
                stato = ServiceControllerStatus.Stopped
            End If
        End Sub

        Public Sub Start()
            Dim exe As String = Environment.GetEnvironmentVariable("GALNORA_SERVICE_EXE")
            If String.IsNullOrEmpty(exe) Then exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../002_GALNORA/src/bin/Debug/net48/MT2CAservice.exe")
            exe = Path.GetFullPath(exe)
            If Not File.Exists(exe) Then Throw New InvalidOperationException("Servizio non trovato: " & exe)
            If File.Exists(LockFile) Then File.Delete(LockFile)
            Dim info As New ProcessStartInfo("mono-service", String.Format("--debug -l:""{0}"" -d:""{1}"" ""{2}""", LockFile, Path.GetDirectoryName(exe), exe))
            info.UseShellExecute = False
            avvio = Process.Start(info)
            inPausa = False
            stato = ServiceControllerStatus.StartPending
        End Sub

        Private Sub Segnale(ByVal nome As String)
            Dim pid As Integer = PidServizio()
            If pid = 0 Then Throw New InvalidOperationException("Il servizio " & ServiceName & " non è in esecuzione")
            Using k As Process = Process.Start("kill", "-s " & nome & " " & pid)
                k.WaitForExit()
            End Using
        End Sub

        Public Sub [Stop]()
            Segnale("TERM")
            ' il processo termina dopo OnStop
            Dim limite As Date = Date.Now.AddSeconds(30)
            Do While PidServizio() <> 0 AndAlso Date.Now < limite
                Threading.Thread.Sleep(100)
            Loop
            inPausa = False
        End Sub

        Public Sub Pause()
            Segnale("USR1")
            inPausa = True
        End Sub

        Public Sub [Continue]()
            Segnale("USR2")
            inPausa = False
        End Sub

        Public Sub ExecuteCommand(ByVal command As Integer)
            Throw New InvalidOperationException("mono-service non ha un canale per i comandi personalizzati (" & command & ")")
        End Sub

        Public Sub Close()
            avvio = Nothing
        End Sub
    End Class

End Namespace
