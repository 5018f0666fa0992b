Imports Xunit
Imports Ivi.Visa.Interop
Imports CybeRia

Public Class VisaTests

    <Fact>
    Public Sub QueriesRoundTripWithStandIn()
        Using vna As New VnaStandInProcess("ZNB")
            Dim session As New VISA(vna.Resource)
            session.Write("SENS:FREQ:STAR 250E6")
            session.Write("SENS:FREQ:STOP 1E+9")
            ' Four linear points from 250 MHz to 1 GHz are spaced (1e9 − 2.5e8)/3 = 250 MHz apart,
            ' which gives the X list checked below.
            session.Write("SENS:SWE:POIN 4")
            Assert.Equal(1000000000.0, session.QueryDouble("SENS:FREQ:STOP?"))
            ' QueryString returns the raw reply including its trailing line feed, while
            ' QueryDouble parses the value.
            Assert.Equal("4" & vbLf, session.QueryString("SENS:SWE:POIN?"))
            Assert.Equal({250000000.0, 500000000.0, 750000000.0, 1000000000.0}, session.QueryList("CALC:X?"))
            session.Write("CALC:PAR:DEF:EXT ""Thru"",S21")
            session.Write("FORM:DATA REAL,32")
            Dim r4 = session.QueryBinary("CALC:DATA:TRAC? 'Thru', SDAT", IEEEBinaryType.BinaryType_R4)
            session.Write("FORM:DATA REAL,64")
            Dim r8 = session.QueryBinary("CALC:DATA:TRAC? 'Thru', SDAT", IEEEBinaryType.BinaryType_R8)
            ' Four points, each a real/imaginary pair, give eight values in both the 32-bit and
            ' the 64-bit binary formats.
            Assert.Equal(8, r4.Length)
            Assert.Equal(8, r8.Length)
            ' 1 ns line, slightly lossy: S21 is about -j at 250 MHz
            Assert.InRange(r8(1), -1.0, -0.97)
            ' The single-precision read must agree with the double read to six decimals.
            Assert.Equal(r8(1), r4(1), 6)
        End Using
    End Sub

    <Fact>
    Public Sub FailedReadsGiveEmptyResultsAndClearDropsLeftovers()
        Using vna As New VnaStandInProcess("E5071")
            Dim session As New VISA(vna.Resource, 1)
            ' A read with nothing pending returns an empty string rather than throwing.
            Assert.Equal("", session.ReadString())
            ' A binary query answered with text gives Nothing.
            Assert.Null(session.QueryBinary("*IDN?"))
            session.Clear()
            ' Clear discards the unread reply left over from the failed query, so *OPC? reads its
            ' own "1".
            Assert.Equal("1" & vbLf, session.QueryString("*OPC?"))
            Assert.Null(session.QueryList("*IDN?"))
            ' A failed numeric query gives 0.
            Assert.Equal(0.0, session.QueryDouble("SENS:SWE:TYPE?"))
        End Using
    End Sub

End Class
