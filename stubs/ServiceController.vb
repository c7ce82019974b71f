' STAND-IN: the Windows service control manager, which this machine lacks. GALNORA Controller (001)
' compiles this file in place of the framework's System.ServiceProcess.ServiceController, with only
' what fMain uses. It hands on to the service host stand-in (stubs/Servizio/ServiceHostStandIn.exe):
'   Start            runs mono ServiceHostStandIn.exe (path in GALNORA_SERVICE_HOST, default
'                    ../../../../../stubs/Servizio/bin/Debug/net48/ServiceHostStandIn.exe from the
'                    exe's folder) on MT2CAservice.exe (path in GALNORA_SERVICE_EXE, default
'                    ../../../../../002_GALNORA/src/bin/Debug/net48/MT2CAservice.exe), with the lock
'                    file GALNORA_SERVICE_LOCK (default /tmp/<ServiceName>.lock)
'   Status           from the lock file: its pid alive is Running (Paused after Pause until
'                    Continue), StartPending until the lock file appears after Start, else Stopped
'   Stop/Pause/Continue/ExecuteCommand  "stop", "pause", "continue" or the number, a line into the
'                    host's FIFO <lock file>.cmd; InvalidOperationException when not running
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

        ''' <summary>Il pid scritto dall'host nel file di lock, se il processo è vivo; altrimenti 0.</summary>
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

        ''' <summary>Il percorso nella variabile d'ambiente, altrimenti quello predefinito dalla cartella dell'exe.</summary>
        Private Shared Function Programma(ByVal variabile As String, ByVal predefinito As String) As String
            Dim exe As String = Environment.GetEnvironmentVariable(variabile)
            If String.IsNullOrEmpty(exe) Then exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, predefinito)
            exe = Path.GetFullPath(exe)
            If Not File.Exists(exe) Then Throw New InvalidOperationException("Programma non trovato: " & exe)
            Return exe
        End Function

        Public Sub Start()
            Dim host As String = Programma("GALNORA_SERVICE_HOST", "../../../../../stubs/Servizio/bin/Debug/net48/ServiceHostStandIn.exe")
            Dim exe As String = Programma("GALNORA_SERVICE_EXE", "../../../../../002_GALNORA/src/bin/Debug/net48/MT2CAservice.exe")
            If File.Exists(LockFile) Then File.Delete(LockFile)
            Dim info As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" ""{2}""", host, exe, LockFile))
            info.UseShellExecute = False
            avvio = Process.Start(info)
            inPausa = False
            stato = ServiceControllerStatus.StartPending
        End Sub

        ''' <summary>Una riga nella FIFO dei comandi dell'host.</summary>
        Private Sub Segnale(ByVal riga As String)
            If PidServizio() = 0 Then Throw New InvalidOperationException("Il servizio " & ServiceName & " non è in esecuzione")
            Using w As New StreamWriter(New FileStream(LockFile & ".cmd", FileMode.Open, FileAccess.Write))
                w.Write(riga & vbLf)
            End Using
        End Sub

        Public Sub [Stop]()
            Segnale("stop")
            ' il processo termina dopo OnStop
            Dim limite As Date = Date.Now.AddSeconds(30)
            Do While PidServizio() <> 0 AndAlso Date.Now < limite
                Threading.Thread.Sleep(100)
            Loop
            inPausa = False
        End Sub

        Public Sub Pause()
            Segnale("pause")
            inPausa = True
        End Sub

        Public Sub [Continue]()
            Segnale("continue")
            inPausa = False
        End Sub

        Public Sub ExecuteCommand(ByVal command As Integer)
            Segnale(command.ToString())
        End Sub

        Public Sub Close()
            avvio = Nothing
        End Sub
    End Class

End Namespace
