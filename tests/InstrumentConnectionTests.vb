Imports Xunit
Imports CybeRia.InstrumentClassLibrary

Public Class InstrumentConnectionTests

    <Fact>
    Public Sub InitializeReadsIdentificationOfStandIn()
        Using vna As New VnaStandInProcess("N5227B")
            Dim connection As New InstrumentConnection()
            Assert.Equal(0, connection.Initialize(vna.Resource, 10))
            Assert.Equal("N5227B", connection.Status.Split(","c)(1))
            Assert.True(connection.DeviceName.Connected)
            connection.Close()
            Assert.Equal("1" & vbLf, connection.DeviceName.QueryString("*OPC?"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingInstrumentGivesMinusOne()
        Dim connection As New InstrumentConnection()
        Dim watch = Stopwatch.StartNew()
        Assert.Equal(-1, connection.Initialize("TCPIP0::127.0.0.1::" & VnaStandInProcess.FreePort() & "::SOCKET", 10))
        Assert.InRange(watch.Elapsed.TotalSeconds, 0, 2.5)
        Assert.False(connection.DeviceName.Connected)
        Assert.ThrowsAny(Of Exception)(Function() connection.Status)
        Assert.Equal(-1, connection.Intialize(0, 16))
        Assert.Equal("NoError", connection.LoadInstrument("Instrument", 10))
    End Sub

End Class
