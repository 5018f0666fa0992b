Imports System.Numerics
Imports Xunit

Public Class MixedModeTests

    Private Shared Function Balanced(sParameters As WaveformCollection, ports As Integer(), measurement As BalMeasurement, returnType As FrequencyReturnType) As Waveform
        Dim result As New Waveform
        ' The waveform name "M" is passed through unchanged. Any error code other than NoError
        ' fails the test.
        Assert.Equal(WaveformErrors.NoError, WaveformSI.CalcBalancedData(sParameters, ports, measurement, returnType, "M", result))
        Return result
    End Function

    Private Shared Sub AssertValue(expected As Complex, wave As Waveform, k As Integer)
        ' The default indexer gives the real part.
        Assert.Equal(expected.Real, wave(k), 9)
        Assert.Equal(expected.Imaginary, wave.Y.secondaryData(k), 9)
    End Sub

    <Fact>
    Public Sub BothPortOrdersFollowTheTwoLines()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & ".s4p"
        SyntheticS4p.Write(path, "RI", z12:=60, z34:=45, points:=200)
        Dim sParameters As New WaveformCollection, freq As Double() = Nothing, points As Integer, z0 As Double
        ImportSnP.ImportSnPFile(path, sParameters, freq, points, z0)
        IO.File.Delete(path)
        ' Index 150 is 0.01 + 150·0.01 = 1.51 GHz, matching the 1.51 GHz passed to Line.
        Dim a = SyntheticS4p.Line(1510000000.0, 0.000000001, 60, 0.05, 50)
        Dim b = SyntheticS4p.Line(1510000000.0, 0.00000000101, 45, 0.05, 50)
        Dim ri = FrequencyReturnType.RealImag
        ' With this order, ports 1 and 3 form pair 1 and ports 2 and 4 form pair 2, so each line
        ' runs from one pair to the other. Sdd21 is the mean of the two transmissions, and Scd21
        ' is half their difference.
        Dim lines = {1, 3, 2, 4}
        AssertValue((a(1) + b(1)) / 2, Balanced(sParameters, lines, BalMeasurement.Sdd21, ri), 150)
        AssertValue((a(1) - b(1)) / 2, Balanced(sParameters, lines, BalMeasurement.Scd21, ri), 150)
        ' With this order each pair holds both ends of one line. Sdd11 becomes a11 − a12, Scc22
        ' becomes b11 + b12, and cross-pair terms vanish.
        Dim pairs = {1, 2, 3, 4}
        AssertValue(a(0) - a(1), Balanced(sParameters, pairs, BalMeasurement.Sdd11, ri), 150)
        AssertValue(b(0) + b(1), Balanced(sParameters, pairs, BalMeasurement.Scc22, ri), 150)
        AssertValue(0, Balanced(sParameters, pairs, BalMeasurement.Scd21, ri), 150)

        Dim sdd21 = Balanced(sParameters, lines, BalMeasurement.Sdd21, FrequencyReturnType.LogMagDegrees)
        ' Subtracting two dB waveforms gives the dB of the ratio |a − b| / |a + b|.
        Dim ratio = Balanced(sParameters, lines, BalMeasurement.Scd21, FrequencyReturnType.LogMagDegrees) - sdd21
        Dim expected = (a(1) + b(1)) / 2
        ' In LogMagDegrees the real part is 20·log10 of the magnitude and the imaginary part is
        ' the phase in degrees.
        AssertValue(New Complex(20 * Math.Log10(expected.Magnitude), expected.Phase * 180 / Math.PI), sdd21, 150)
        Assert.Equal(20 * Math.Log10(Complex.Abs(a(1) - b(1)) / Complex.Abs(a(1) + b(1))), ratio(150), 9)

        ' S(a,b) = 10a + b tells every mode and port apart.
        Dim numbered As New WaveformCollection
        ' This builds the 8×8 set.
        For Each s In From row In Enumerable.Range(1, 8) From col In Enumerable.Range(1, 8) Select New With {row, col}
            numbered.Add(New Waveform(New XData("GHz", 1, 1), New YData("S" & s.row & "_" & s.col, "Real", {10.0 * s.row + s.col}, "Imag", {0.0})))
        Next
        Dim modes = {BalMeasurement.Sdd21, BalMeasurement.Scd21, BalMeasurement.Sdc21, BalMeasurement.Scc21, BalMeasurement.Scc12}
        ' With pairs (1,3) and (2,4): Sdd21 = (21 − 23 − 41 + 43)/2 = 0, Scd21 = (21 − 23 + 41 −
        ' 43)/2 = −2, Sdc21 = (21 + 23 − 41 − 43)/2 = −20, Scc21 = (21 + 23 + 41 + 43)/2 = 64, and
        ' Scc12 = (12 + 14 + 32 + 34)/2 = 46.
        Assert.Equal({0.0, -2, -20, 64, 46}, modes.Select(Function(m) Balanced(numbered, lines, m, ri)(0)).ToArray())
        ' With pairs (1,2) and (3,4): Scd12 = (13 − 14 + 23 − 24)/2 = −1.
        Assert.Equal(-1.0, Balanced(numbered, pairs, BalMeasurement.Scd12, ri)(0))
        Dim modes43 = {BalMeasurement.Sdd43, BalMeasurement.Scd43, BalMeasurement.Sdc43, BalMeasurement.Scc43}
        ' With eight ports, pair 3 is (5,6) and pair 4 is (7,8). Scc43 = (75 + 76 + 85 + 86)/2 =
        ' 161.
        Assert.Equal({0.0, -1, -10, 161}, modes43.Select(Function(m) Balanced(numbered, Enumerable.Range(1, 8).ToArray(), m, ri)(0)).ToArray())

        Dim s21 As New Waveform
        ' The single-ended S2_1 in dB must equal 20·log10|a21|.
        Assert.Equal(WaveformErrors.NoError, wfCalculation.calcSxxdB(sParameters, "S2_1", "S21", s21))
        Assert.Equal(20 * Math.Log10(a(1).Magnitude), s21(150), 9)
        ' Port 5 does not exist in the four-port set, so the call fails with SParameterMissing.
        Assert.Equal(WaveformErrors.SParameterMissing, WaveformSI.CalcBalancedData(sParameters, {1, 3, 2, 5}, BalMeasurement.Sdd21, ri, "M", s21))
        ' The name S5_1 is rejected as InvalidName.
        Assert.Equal(WaveformErrors.InvalidName, wfCalculation.calcSxxRI(sParameters, "S5_1", "S51", s21))
    End Sub

End Class
