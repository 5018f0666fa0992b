Imports Xunit

''' <summary>
''' The time-domain chain with the analysis form's settings: -2 ns to 46 ns, a step of
''' TimeWindow/50000 and a rise time of 30 ps.
''' </summary>
Public Class TimeDomainTests

    ''' <summary>
    ''' All times are in seconds: the transforms run from TStart, -2 ns, to TMax, 46 ns, with a 30
    ''' ps edge.
    ''' </summary>
    Private Const TStart As Double = -0.000000002
    Private Const TMax As Double = 0.000000046
    Private Const Rise As Double = 0.00000000003

    Private Shared Function Load(write As Action(Of String)) As WaveformCollection
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & ".s4p"
        write(path)
        Dim sParameters As New WaveformCollection, freq As Double() = Nothing, points As Integer, z0 As Double
        ' The file is always written by SyntheticS4p, so any import error comes from the importer
        ' and not from the data.
        Assert.Equal(WaveformErrors.NoError, ImportSnP.ImportSnPFile(path, sParameters, freq, points, z0))
        IO.File.Delete(path)
        Return sParameters
    End Function

    Private Shared Function SingleEnded(sParameters As WaveformCollection, name As String) As Waveform
        Dim result As New Waveform
        wfCalculation.calcSxxRI(sParameters, name, name, result)
        Return result
    End Function

    Private Shared Function Transform(wave As Waveform, windowEnd As Double, upper As Double, lower As Double) As Waveform
        Dim result As New Waveform
        ' The time step is 1/X.Delta·1e-9/50000, the alias-free window split into 50000 samples.
        ' For a 0.01 frequency step, 1/0.01·1e-9 = 100 ns, giving a 2 ps step.
        Assert.Equal(WaveformErrors.NoError, WaveformSI.SDomainToTimeReflected(wave, 1 / wave.X.Delta * 0.000000001 / 50000, Rise, TStart, TMax, TStart, windowEnd, TimeReturnType.Rho, "T", upper, lower, result, 50, 0))
        Return result
    End Function

    Private Shared Function Ohms(rho As Waveform, z0 As Double) As Waveform
        Dim result As New Waveform
        ' The span passed is 1 ns of samples. At a 2 ps step, CInt(1e-9/2e-12) = 500.
        WaveformSI.volts_to_ohms(rho, CInt(0.000000001 / rho.X.Delta), result, 1, z0, 0.9)
        Return result
    End Function

    ''' <summary>
    ''' Every sample strictly between the two times (ns) lies within tolerance of expected.
    ''' </summary>
    Private Shared Sub AssertFlat(wave As Waveform, fromNs As Double, toNs As Double, expected As Double, tolerance As Double)
        For k As Integer = 0 To wave.NumberPoints - 1
            Dim tNs = (wave.X.Start + k * wave.X.Delta) * 1000000000.0
            ' The bounds are strict, so samples exactly at fromNs or toNs are never checked.
            If tNs > fromNs AndAlso tNs < toNs Then Assert.InRange(wave(k), expected - tolerance, expected + tolerance)
        Next
    End Sub

    <Fact>
    Public Sub TwoLineChannelGivesGroupDelayCommonImpedanceAndNormalizedStep()
        Dim sParameters = Load(Sub(p) SyntheticS4p.Write(p, "MA"))
        Dim lines = {1, 3, 2, 4}
        Dim SDD21, SCC11 As New Waveform
        WaveformSI.CalcBalancedData(sParameters, lines, BalMeasurement.Sdd21, FrequencyReturnType.RealImag, "SDD21", SDD21)
        WaveformSI.CalcBalancedData(sParameters, lines, BalMeasurement.Scc11, FrequencyReturnType.RealImag, "SCC11", SCC11)
        Dim groupDelay As Double
        WaveformSI.GroupDelayPoint(SDD21, groupDelay)
        ' The window ends at half the alias-free window after TStart. For a 0.01 step that is 50
        ' ns − 2 ns = 48 ns.
        Dim windowEnd = 1 / SDD21.X.Delta * 0.000000001 / 2 + TStart
        Dim t43 = Transform(SingleEnded(sParameters, "S4_3"), windowEnd, 90, 10)
        Dim t43Step As New Waveform
        ' The transmitted response is negated before NormalizeStep, which is given 1 ns of
        ' samples, as in Ohms.
        WaveformSI.NormalizeStep(t43 * -1, CInt(0.000000001 / t43.X.Delta), t43Step)

        ' The file's lines have delays of 1 ns and 1.01 ns, so the differential delay should be
        ' their mean, 1.005 ns, within ±0.5 ps.
        Assert.InRange(groupDelay, 1.0045E-09, 1.0055E-09)
        AssertFlat(t43Step, -2, -1, 0, 0.005)
        ' The nominal 1 ns edge lies in the unchecked gap between -1 ns and 2 ns, and the level
        ' must be 0 before that gap and 1 after it.
        AssertFlat(t43Step, 2, 46, 1, 0.005)
        ' Two 50 Ω lines driven together in common mode give 25 Ω, so the common-mode impedance
        ' must stay within 0.2 Ω of 25 Ω.
        AssertFlat(Ohms(Transform(SCC11, windowEnd, 90, 10), 25), 0, 46, 25, 0.2)
    End Sub

    <Fact>
    Public Sub LineSectionShowsItsImpedanceAndStepKeepsRiseTime()
        Dim sParameters = Load(Sub(p) SyntheticS4p.Write(p, "RI", z12:=60, lossDb:=0))
        Dim s11 = SingleEnded(sParameters, "S1_1")
        Dim z11 = Ohms(Transform(s11, TMax, 80, 20), 50)
        ' The 0.2 ns margins keep the rising and falling edges at 0 ns and 2 ns out of the checks.
        AssertFlat(z11, 0.2, 1.8, 60, 0.3)
        AssertFlat(z11, 2.2, 46, 50, 0.3)

        Dim s43 = SingleEnded(sParameters, "S4_3")
        For Each levels In {New Double() {90, 10}, New Double() {80, 20}}
            Dim upperTime, lowerTime As Double
            Dim t43 = Transform(s43, TMax, levels(0), levels(1))
            WaveformSI.TDTPercentTime(t43, upperTime, levels(0), True)
            WaveformSI.TDTPercentTime(t43, lowerTime, levels(1), True)
            ' The edge measured between the same levels that Transform was given must match Rise
            ' within ±3%, for both 10-90 and 20-80.
            Assert.InRange(upperTime - lowerTime, Rise * 0.97, Rise * 1.03)
        Next
        ' The window ends at 0.5 ns. At a 2 ps step, sample 1250 falls at -2 ns + 1250·2 ps = 0.5
        ' ns, and every later sample must equal it exactly.
        Dim held = Transform(s43, 0.0000000005, 90, 10)
        AssertFlat(held, 0.5, 46, held(1250), 0)
    End Sub

End Class
