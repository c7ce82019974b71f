' STAND-IN: the host side of the Windows service control manager, which this machine lacks. It runs
' a service exe as the control manager would and hands it the control requests:
'   mono ServiceHostStandIn.exe <path of the service exe> <lock file>
' The exe's own Sub Main runs in an AppDomain whose ApplicationBase is the exe's folder and whose
' configuration is the exe's .config; its ServiceBase.Run hands the services to Mono's internal
' ServiceBase.RunService. The host calls OnStart, and only after it returns writes its pid into the
' lock file (the service is then Running). It then reads lines from the FIFO <lock file>.cmd:
'   stop      OnStop, removes the lock file and the FIFO, exits
'   pause     OnPause
'   continue  OnContinue
'   <number>  OnCustomCommand(number)
' Anything else is ignored.
Public Class ServiceHostStandIn
    Inherits MarshalByRefObject

    Private servizio As ServiceBase
    Private lock As String

    Public Shared Sub Main(ByVal args As String())
        Dim exe As String = Path.GetFullPath(args(0))
        Dim setup As New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(exe), .ConfigurationFile = exe & ".config"}
        Dim dominio As AppDomain = AppDomain.CreateDomain(Path.GetFileName(exe), Nothing, setup)
        Dim host As ServiceHostStandIn = dominio.CreateInstanceFromAndUnwrap(GetType(ServiceHostStandIn).Assembly.Location, GetType(ServiceHostStandIn).FullName)
        host.Esegui(exe, Path.GetFullPath(args(1)))
    End Sub

    ''' <summary>Nel dominio del servizio: prende i servizi da ServiceBase.Run ed esegue l'exe.</summary>
    Public Sub Esegui(ByVal exe As String, ByVal lock As String)
        Me.lock = lock
        Dim campo As FieldInfo = GetType(ServiceBase).GetField("RunService", BindingFlags.NonPublic Or BindingFlags.Static)
        campo.SetValue(Nothing, [Delegate].CreateDelegate(campo.FieldType, Me, "Servi"))
        AppDomain.CurrentDomain.ExecuteAssembly(exe)
    End Sub

    Private Sub Chiama(ByVal metodo As String, ParamArray ByVal argomenti As Object())
        GetType(ServiceBase).GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(servizio, argomenti)
    End Sub

    Public Sub Servi(ByVal servizi As ServiceBase())
        servizio = servizi(0)
        Chiama("OnStart", New Object() {New String() {}})
        Dim comandi As String = lock & ".cmd"
        File.Delete(comandi)
        Process.Start("mkfifo", """" & comandi & """").WaitForExit()
        File.WriteAllText(lock, Process.GetCurrentProcess().Id.ToString())
        Do
            ' la FIFO dà fine file a ogni scrittore che chiude: si riapre
            Using r As New StreamReader(comandi)
                Dim riga As String = r.ReadLine()
                Do While riga IsNot Nothing
                    Dim numero As Integer
                    Select Case riga.Trim()
                        Case "stop"
                            Chiama("OnStop")
                            File.Delete(lock)
                            File.Delete(comandi)
                            Environment.Exit(0)
                        Case "pause"
                            Chiama("OnPause")
                        Case "continue"
                            Chiama("OnContinue")
                        Case Else
                            If Integer.TryParse(riga.Trim(), numero) Then Chiama("OnCustomCommand", numero)
                    End Select
                    riga = r.ReadLine()
                Loop
            End Using
        Loop
    End Sub
End Class
