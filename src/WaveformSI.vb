Imports System.Numerics
Imports MathNet.Numerics.Distributions
Imports MathNet.Numerics.IntegralTransforms

''' <summary>
''' Signal-integrity calculations: mixed-mode S-parameters, group delay and time-domain step
''' responses. Times are in seconds; the X axis of frequency data is in GHz.
''' </summary>
Public Module WaveformSI

    ''' <summary>
    ''' Magnitudes below this (-300 dB) are taken as this, so an exact zero gives a finite dB value.
    ''' </summary>
    Private Const MinMagnitude As Double = 0.000000000000001

    ''' <summary>
    ''' One mixed-mode S-parameter from single-ended data named S&lt;a&gt;_&lt;b&gt;. ports lists
    ''' the single-ended ports as {1+, 1-, 2+, 2-}; the hundreds digit of measurement is the mode
    ''' (1 dd, 2 cd, 3 dc, 4 cc) and its last two digits the logical output and input ports.
    ''' returnType LogMagDegrees gives dB and degrees, RealImag real and imaginary parts.
    ''' </summary>
    Public Function CalcBalancedData(sParameters As WaveformCollection, ports As Integer(), measurement As BalMeasurement, returnType As FrequencyReturnType, name As String, ByRef result As Waveform) As WaveformErrors
        If ports Is Nothing OrElse ports.Length < 2 OrElse ports.Length Mod 2 <> 0 Then Return WaveformErrors.InvalidNumBalancedPorts
        Dim code As Integer = CInt(measurement)
        Dim outPort As Integer = (code \ 10) Mod 10
        Dim inPort As Integer = code Mod 10
        If outPort < 1 OrElse inPort < 1 OrElse 2 * Math.Max(outPort, inPort) > ports.Length Then Return WaveformErrors.PortDoesNotExist
        ' Signs of S(i+,j+), S(i+,j-), S(i-,j+), S(i-,j-) for dd, cd, dc and cc.
        Dim allSigns As Double()() = {New Double() {1, -1, -1, 1}, New Double() {1, -1, 1, -1}, New Double() {1, 1, -1, -1}, New Double() {1, 1, 1, 1}}
        Dim signs As Double() = allSigns(code \ 100 - 1)
        Dim termNames As String() = {SName(ports(2 * outPort - 2), ports(2 * inPort - 2)), SName(ports(2 * outPort - 2), ports(2 * inPort - 1)),
                         SName(ports(2 * outPort - 1), ports(2 * inPort - 2)), SName(ports(2 * outPort - 1), ports(2 * inPort - 1))}
        Dim allNames As String() = sParameters.WaveformNames
        Dim terms(3) As Waveform
        For t As Integer = 0 To 3
            Dim index As Integer = Array.IndexOf(allNames, termNames(t))
            If index < 0 Then Return WaveformErrors.SParameterMissing
            terms(t) = sParameters(index)
            If terms(t).Y.secondaryData Is Nothing Then Return WaveformErrors.NotComplex
        Next
        Dim points As Integer = terms(0).NumberPoints
        Dim real(points - 1), imag(points - 1) As Double
        For k As Integer = 0 To points - 1
            For t As Integer = 0 To 3
                real(k) += 0.5 * signs(t) * terms(t).Y.primaryData(k)
                imag(k) += 0.5 * signs(t) * terms(t).Y.secondaryData(k)
            Next
        Next
        result = ComplexWaveform(terms(0).X, name, real, imag, returnType = FrequencyReturnType.LogMagDegrees)
        Return WaveformErrors.NoError
    End Function

    ''' <summary>
    ''' The average group delay in seconds: -1/(2π) times the slope of a least-squares line
    ''' through the unwrapped phase over frequency.
    ''' </summary>
    Public Function GroupDelayPoint(wave As Waveform, ByRef delay As Double) As WaveformErrors
        Dim points As Integer = wave.NumberPoints
        If points < 2 Then Return WaveformErrors.InvalidNumPoints
        If wave.Y.secondaryData Is Nothing Then Return WaveformErrors.NotComplex
        Dim phase, previous, sumF, sumP, sumFF, sumFP As Double
        For k As Integer = 0 To points - 1
            Dim raw As Double = Math.Atan2(wave.Y.secondaryData(k), wave.Y.primaryData(k))
            If k = 0 Then phase = raw Else phase += Wrap(raw - previous)
            previous = raw
            Dim f As Double = wave.X.Start + k * wave.X.Delta
            sumF += f
            sumP += phase
            sumFF += f * f
            sumFP += f * phase
        Next
        Dim slope As Double = (points * sumFP - sumF * sumP) / (points * sumFF - sumF * sumF)
        delay = -slope / (2 * Math.PI) * 0.000000001
        Return WaveformErrors.NoError
    End Function

    ''' <summary>
    ''' Step response of an S-parameter (TDR of a reflection, TDT of a transmission) on the times
    ''' tStart, tStart + dt ... tMax. The data are extended to DC (magnitude and phase in straight
    ''' lines through the first two points), laid on the grid 0 ... fmax in steps of the X step,
    ''' multiplied by a Gaussian filter whose step rises from lowerPercent to upperPercent in
    ''' riseTime, inverse transformed over 1/(X step · dt) points and summed from tMin on. After
    ''' windowEnd the step is held at its value there. Rho returns the step, Ohms
    ''' z0·(1+ρ)/(1-ρ). transformOption 0 is the plain transform, the only one there is.
    ''' </summary>
    Public Function SDomainToTimeReflected(wave As Waveform, dt As Double, riseTime As Double, tMin As Double, tMax As Double, tStart As Double, windowEnd As Double, returnType As TimeReturnType, name As String, upperPercent As Double, lowerPercent As Double, ByRef result As Waveform, z0 As Double, transformOption As Integer) As WaveformErrors
        Dim points As Integer = wave.NumberPoints
        If points < 2 OrElse dt <= 0 OrElse tMax < tStart Then Return WaveformErrors.InvalidNumPoints
        If wave.Y.secondaryData Is Nothing Then Return WaveformErrors.NotComplex
        If lowerPercent <= 0 OrElse upperPercent >= 100 OrElse lowerPercent >= upperPercent Then Return WaveformErrors.PercentOutOfRange
        If wave.X.Start < 0 OrElse wave.X.Delta <= 0 Then Return WaveformErrors.InvalidFrequencyStart
        If transformOption <> 0 Then Return WaveformErrors.OutOfRange
        Dim re As Double() = wave.Y.primaryData
        Dim im As Double() = wave.Y.secondaryData
        Dim fStart As Double = wave.X.Start
        Dim df As Double = wave.X.Delta
        Dim last As Integer = CInt(Math.Round(fStart / df)) + points - 1
        Dim size As Integer = CInt(Math.Round(1 / (df * 1000000000.0 * dt)))
        If size < 2 * last + 2 Then size = 2 * last + 2
        Dim gridStep As Double = 1 / (df * 1000000000.0 * size)

        Dim magnitude0 As Double = Math.Sqrt(re(0) ^ 2 + im(0) ^ 2)
        Dim magnitude1 As Double = Math.Sqrt(re(1) ^ 2 + im(1) ^ 2)
        Dim phase0 As Double = Math.Atan2(im(0), re(0))
        Dim phase1 As Double = phase0 + Wrap(Math.Atan2(im(1), re(1)) - phase0)
        Dim levelSpan As Double = Normal.InvCDF(0, 1, upperPercent / 100) - Normal.InvCDF(0, 1, lowerPercent / 100)
        Dim sigma As Double = riseTime / levelSpan
        Dim spectrum(size - 1) As Complex
        For j As Integer = 0 To last
            Dim f As Double = j * df
            Dim position As Double = (f - fStart) / df
            Dim value As Complex
            If position < -0.000001 Then
                value = Complex.FromPolarCoordinates(Math.Max(0, magnitude0 + position * (magnitude1 - magnitude0)), phase0 + position * (phase1 - phase0))
                If j = 0 Then value = New Complex(value.Real, 0)
            Else
                Dim k As Integer = Math.Min(Math.Max(CInt(Math.Floor(position + 0.000001)), 0), points - 1)
                Dim k2 As Integer = Math.Min(k + 1, points - 1)
                Dim fraction As Double = position - k
                value = New Complex(re(k) + fraction * (re(k2) - re(k)), im(k) + fraction * (im(k2) - im(k)))
            End If
            value *= Math.Exp(-2 * (Math.PI * sigma * f * 1000000000.0) ^ 2)
            spectrum(j) = value
            If j > 0 Then spectrum(size - j) = Complex.Conjugate(value)
        Next
        Fourier.Inverse(spectrum, FourierOptions.Matlab)

        ' The impulse response summed over one period from tMin on, each sample counted half at
        ' its own time.
        Dim first As Integer = CInt(Math.Floor(tMin / gridStep))
        Dim stepValues(size) As Double
        Dim sum As Double = 0
        For m As Integer = 0 To size
            Dim h As Double = spectrum(((first + m) Mod size + size) Mod size).Real
            stepValues(m) = sum + h / 2
            sum += h
        Next

        Dim count As Integer = CInt(Math.Floor((tMax - tStart) / dt + 0.000001)) + 1
        Dim output(count - 1) As Double
        For n As Integer = 0 To count - 1
            Dim t As Double = tStart + n * dt
            If t > windowEnd Then t = windowEnd
            Dim value As Double = 0
            If t >= tMin Then
                Dim position As Double = Math.Min(t / gridStep - first, size)
                Dim m As Integer = Math.Min(CInt(Math.Floor(position)), size - 1)
                value = stepValues(m) + (position - m) * (stepValues(m + 1) - stepValues(m))
            End If
            If returnType = TimeReturnType.Ohms Then value = z0 * (1 + value) / (1 - value)
            output(n) = value
        Next
        result = New Waveform(New XData("s", tStart, dt), New YData(name, If(returnType = TimeReturnType.Ohms, "Ohm", "Rho"), output))
        Return WaveformErrors.NoError
    End Function

    ''' <summary>
    ''' The first time the step crosses percent % of the way from its first to its last value,
    ''' rising or falling through that level, interpolated between samples. OutOfRange if it never
    ''' does; time is then left as it was.
    ''' </summary>
    Public Function TDTPercentTime(stepData As Waveform, ByRef time As Double, percent As Double, rising As Boolean) As WaveformErrors
        If percent <= 0 OrElse percent >= 100 Then Return WaveformErrors.PercentOutOfRange
        Dim points As Integer = stepData.NumberPoints
        If points < 2 Then Return WaveformErrors.InvalidNumPoints
        Dim values As Double() = stepData.Y.primaryData
        Dim level As Double = values(0) + (values(points - 1) - values(0)) * percent / 100
        For k As Integer = 1 To points - 1
            If (rising AndAlso values(k - 1) < level AndAlso values(k) >= level) OrElse (Not rising AndAlso values(k - 1) > level AndAlso values(k) <= level) Then
                time = stepData.X.Start + stepData.X.Delta * (k - 1 + (level - values(k - 1)) / (values(k) - values(k - 1)))
                Return WaveformErrors.NoError
            End If
        Next
        Return WaveformErrors.OutOfRange
    End Function

    ''' <summary>
    ''' (step - mean of its first samples points) / (mean of its last samples points - mean of its
    ''' first), so a step of either sign runs from 0 to 1.
    ''' </summary>
    Public Function NormalizeStep(stepData As Waveform, samples As Integer, ByRef result As Waveform) As WaveformErrors
        Dim points As Integer = stepData.NumberPoints
        If samples < 1 OrElse samples > points Then Return WaveformErrors.OutOfRange
        Dim values As Double() = stepData.Y.primaryData
        Dim low As Double = Mean(values, 0, samples)
        Dim high As Double = Mean(values, points - samples, samples)
        Dim output(points - 1) As Double
        For k As Integer = 0 To points - 1
            output(k) = (values(k) - low) / (high - low)
        Next
        result = New Waveform(stepData.X, New YData(stepData.Y.Name, stepData.Y.PrimaryUnits, output))
        Return WaveformErrors.NoError
    End Function

    ''' <summary>
    ''' The percent crossing time of a minus that of b, each step taken in its own direction.
    ''' </summary>
    Public Function CalcTDTSkew(a As Waveform, b As Waveform, ByRef skew As Double, percent As Double) As WaveformErrors
        If a.NumberPoints < 2 OrElse b.NumberPoints < 2 Then Return WaveformErrors.InvalidNumPoints
        Dim timeA, timeB As Double
        Dim status As WaveformErrors = TDTPercentTime(a, timeA, percent, a(a.NumberPoints - 1) >= a(0))
        If status = WaveformErrors.NoError Then status = TDTPercentTime(b, timeB, percent, b(b.NumberPoints - 1) >= b(0))
        If status = WaveformErrors.NoError Then skew = timeA - timeB
        Return status
    End Function

    ''' <summary>
    ''' Impedance z0·(incident+ρ)/(incident-ρ), with ρ less the mean of its first samples points
    ''' and held within ±limit.
    ''' </summary>
    Public Function volts_to_ohms(rho As Waveform, samples As Integer, ByRef result As Waveform, incident As Double, z0 As Double, limit As Double) As WaveformErrors
        Dim points As Integer = rho.NumberPoints
        If samples < 1 OrElse samples > points Then Return WaveformErrors.OutOfRange
        Dim values As Double() = rho.Y.primaryData
        Dim offset As Double = Mean(values, 0, samples)
        Dim output(points - 1) As Double
        For k As Integer = 0 To points - 1
            Dim r As Double = Math.Max(-limit, Math.Min(limit, values(k) - offset))
            output(k) = z0 * (incident + r) / (incident - r)
        Next
        result = New Waveform(rho.X, New YData(rho.Y.Name, "Ohm", output))
        Return WaveformErrors.NoError
    End Function

    ''' <summary>
    ''' A waveform of complex data, as real and imaginary parts or, with logMag, as dB and degrees
    ''' (the arrays are converted in place).
    ''' </summary>
    Friend Function ComplexWaveform(x As XData, name As String, real As Double(), imag As Double(), logMag As Boolean) As Waveform
        If Not logMag Then Return New Waveform(x, New YData(name, "Real", real, "Imag", imag))
        For k As Integer = 0 To real.Length - 1
            Dim magnitude As Double = Math.Max(Math.Sqrt(real(k) ^ 2 + imag(k) ^ 2), MinMagnitude)
            imag(k) = Math.Atan2(imag(k), real(k)) * 180 / Math.PI
            real(k) = 20 * Math.Log10(magnitude)
        Next
        Return New Waveform(x, New YData(name, "dB", real, "Degrees", imag))
    End Function

    Private Function SName(row As Integer, col As Integer) As String
        Return "S" & row & "_" & col
    End Function

    ''' <summary>
    ''' The angle brought into -π ... π.
    ''' </summary>
    Private Function Wrap(angle As Double) As Double
        Return angle - 2 * Math.PI * Math.Round(angle / (2 * Math.PI))
    End Function

    Private Function Mean(values As Double(), first As Integer, count As Integer) As Double
        Dim sum As Double = 0
        For k As Integer = first To first + count - 1
            sum += values(k)
        Next
        Return sum / count
    End Function

End Module
