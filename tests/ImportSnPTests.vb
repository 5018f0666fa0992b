Imports System.IO
Imports System.Numerics
Imports Xunit

Public Class ImportSnPTests

    ''' <summary>
    ''' Read wraps the import and deletes the file afterwards. File.Delete does not throw for the
    ''' never-written missing file.
    ''' </summary>
    Private Shared Function Read(path As String, ByRef sParameters As WaveformCollection, ByRef freq As Double(), ByRef z0 As Double) As WaveformErrors
        Dim points As Integer
        Dim status = ImportSnP.ImportSnPFile(path, sParameters, freq, points, z0)
        File.Delete(path)
        ' The points count is compared only on success, when freq is filled.
        If status = WaveformErrors.NoError Then Assert.Equal(freq.Length, points)
        Return status
    End Function

    Private Shared Sub AssertValue(expected As Complex, wave As Waveform, k As Integer)
        ' primaryData holds the real part and secondaryData the imaginary part, compared to 9
        ' decimals.
        Assert.Equal(expected.Real, wave.Y.primaryData(k), 9)
        Assert.Equal(expected.Imaginary, wave.Y.secondaryData(k), 9)
    End Sub

    <Fact>
    Public Sub EachDataFormatAndUnitGivesTheLineModel()
        ' There are 16 names in row-major order, so S2_1 is index 4, S3_1 is index 8, and S4_3 is
        ' index 14.
        Dim names = From row In Enumerable.Range(1, 4) From col In Enumerable.Range(1, 4) Select "S" & row & "_" & col
        ' Each case gives the data format, frequency unit and reference impedance.
        For Each c In {"RI Hz 50", "MA MHz 75", "DB GHz 50"}
            Dim options = c.Split(" "c)
            Dim reference = CDbl(options(2))
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & ".s4p"
            SyntheticS4p.Write(path, options(0), z12:=60, points:=20, unit:=options(1), reference:=reference)
            Dim sParameters As New WaveformCollection, freq As Double() = Nothing, z0 As Double
            Assert.Equal(WaveformErrors.NoError, Read(path, sParameters, freq, z0))
            Assert.Equal(names.ToArray(), sParameters.WaveformNames)
            Assert.Equal(20, sParameters.NumberPoints)
            Assert.Equal(reference, z0)
            ' Frequencies come back in GHz whatever the file's unit: 20 points from 0.01 GHz in
            ' 0.01 GHz steps end at 0.2. Point 13 is therefore 0.14 GHz, matching the 140 MHz
            ' passed to Line.
            Assert.Equal(0.2, freq(19), 12)
            Assert.Equal(0.01, sParameters(4).X.Start, 12)
            Assert.Equal(0.01, sParameters(4).X.Delta, 12)
            ' a models the 60-ohm line between ports 1 and 2. b models the 50-ohm line between
            ' ports 3 and 4, with 1.01 ns delay. Element 0 is the reflection and element 1 the
            ' transmission.
            Dim a = SyntheticS4p.Line(140000000.0, 0.000000001, 60, 0.05, reference)
            Dim b = SyntheticS4p.Line(140000000.0, 0.00000000101, 50, 0.05, reference)
            AssertValue(a(0), sParameters(0), 13)
            AssertValue(a(1), sParameters(4), 13)
            AssertValue(b(1), sParameters(14), 13)
            ' S3_1 is zero because the two lines are not coupled.
            AssertValue(0, sParameters(8), 13)
        Next
    End Sub

    <Fact>
    Public Sub MissingOrMalformedFileGivesInvalidFileDataAndEmptyCollection()
        Dim dir = IO.Path.GetTempPath()
        Dim prefix = IO.Path.GetRandomFileName()
        ' A data value is not a number.
        File.WriteAllText(IO.Path.Combine(dir, prefix & "bad-number.s1p"), "# GHz S RI R 50" & vbLf & "1 0.5 x" & vbLf)
        ' The second row has fewer values than the first.
        File.WriteAllText(IO.Path.Combine(dir, prefix & "bad-short.s1p"), "# GHz S RI R 50" & vbLf & "1 0.5 0.1" & vbLf & "2 0.5" & vbLf)
        ' The option line names parameter Z instead of S.
        File.WriteAllText(IO.Path.Combine(dir, prefix & "bad-option.s1p"), "# GHz Z RI R 50" & vbLf & "1 0.5 0.1" & vbLf)
        ' The data rows have no option line before them.
        File.WriteAllText(IO.Path.Combine(dir, prefix & "bad-order.s1p"), "1 0.5 0.1" & vbLf & "1 0.5 0.1" & vbLf)
        For Each name In {"missing.s4p", "bad-number.s1p", "bad-short.s1p", "bad-option.s1p", "bad-order.s1p"}
            ' The stale waveform and z0 = 42 show that a failed import empties the collection but
            ' leaves z0 unchanged.
            Dim sParameters As New WaveformCollection, freq As Double() = Nothing, z0 As Double = 42
            sParameters.Add(New Waveform(New XData("GHz", 1, 1), New YData("old", "Real", {1.0})))
            Assert.Equal(WaveformErrors.InvalidFileData, Read(IO.Path.Combine(dir, prefix & name), sParameters, freq, z0))
            Assert.Equal(0, sParameters.Count)
            Assert.Equal(42.0, z0)
        Next
    End Sub

End Class
