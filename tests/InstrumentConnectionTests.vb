Imports Xunit
Imports CybeRia.InstrumentClassLibrary

Public Class InstrumentConnectionTests

    <Fact>
    Public Sub CloseKeepsTheSessionAndGpibOpensNothing()
        Using vna As New VnaStandInProcess("N5227B")
            Dim connection As New InstrumentConnection()
            connection.Initialize(vna.Resource, 10)
            ' After Close, the session still answers *OPC? with "1" followed by a line feed.
            connection.Close()
            Assert.Equal("1" & vbLf, connection.DeviceName.QueryString("*OPC?"))
        End Using
        Dim gpib As New InstrumentConnection()
        ' The numeric overload of Intialize returns −1 and leaves the device unconnected.
        ' LoadInstrument still reports "NoError".
        Assert.Equal(-1, gpib.Intialize(0, 16))
        Assert.False(gpib.DeviceName.Connected)
        Assert.Equal("NoError", gpib.LoadInstrument("Instrument", 10))
    End Sub

End Class
