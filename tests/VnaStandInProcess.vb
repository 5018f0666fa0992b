Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Runs the stand-in VNA (built beside the tests) under mono as one model on a loopback port (a free
''' one unless given), until disposed.
''' </summary>
Public Class VnaStandInProcess
    Implements IDisposable

    Private ReadOnly standIn As Process

    ''' <summary>
    ''' The VISA resource name of the running stand-in.
    ''' </summary>
    Public ReadOnly Resource As String

    Sub New(model As String, Optional port As Integer = 0)
        If port = 0 Then port = FreePort()
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VnaStandIn.exe")
        standIn = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & model & " " & port) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim listening = standIn.StandardOutput.ReadLineAsync()
        If Not listening.Wait(20000) OrElse listening.Result Is Nothing Then
            Dispose()
            Throw New InvalidOperationException("The stand-in VNA did not start.")
        End If
        Resource = "TCPIP0::127.0.0.1::" & port & "::SOCKET"
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not standIn.HasExited Then standIn.Kill()
        standIn.WaitForExit()
        standIn.Dispose()
    End Sub

End Class
