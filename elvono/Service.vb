Imports System.ServiceProcess

''' <summary>
''' The Windows service "Jalvovel" (yservice.exe; under Linux run by mono-service). In server mode
''' (settings\server = "1") a Server and the local agent "localhost" share one SudoConnection;
''' otherwise an Agent logs into its server.
''' </summary>
Public Class JalvovelService
    Inherits ServiceBase

    Private WithEvents MyServer As Server
    Private MyAgent As Agent

    Public Sub New()
        ServiceName = "Jalvovel"
    End Sub

    Public Shared Sub Main()
        'mono-service gives the base folder without its closing separator, which the code needs
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Server.app_path = folder
        Agent.app_path = folder
        ServiceBase.Run(New JalvovelService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        If RegistryBits.Reg_ReadValue("settings", "server") = "1" Then
            Dim sudo As New SudoConnection
            MyServer = New Server(sudo, False)
            MyAgent = New Agent(sudo)
        Else
            MyAgent = New Agent(Nothing)
        End If
    End Sub

    Protected Overrides Sub OnStop()
        If MyServer IsNot Nothing Then MyServer.EndStore()
    End Sub

    Private Sub MyServer_CloseMe() Handles MyServer.CloseMe
        Me.Stop()
        'under mono-service Stop only runs OnStop, so the process is ended here
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Environment.Exit(0)
    End Sub
End Class
