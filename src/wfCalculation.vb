''' <summary>
''' Copies of single S-parameters in the two forms the analysis uses, and a plain wait.
''' </summary>
Public Module wfCalculation

    ''' <summary>
    ''' Copies the complex waveform named sourceName as real and imaginary data named label.
    ''' InvalidName if the collection has no such waveform, NotComplex if it has no imaginary data.
    ''' </summary>
    Public Function calcSxxRI(sParameters As WaveformCollection, sourceName As String, label As String, ByRef result As Waveform) As WaveformErrors
        Return Copy(sParameters, sourceName, label, False, result)
    End Function

    ''' <summary>
    ''' As calcSxxRI, as magnitude in dB (20·log10|S|) and phase in degrees.
    ''' </summary>
    Public Function calcSxxdB(sParameters As WaveformCollection, sourceName As String, label As String, ByRef result As Waveform) As WaveformErrors
        Return Copy(sParameters, sourceName, label, True, result)
    End Function

    ''' <summary>
    ''' Waits the given number of milliseconds.
    ''' </summary>
    Public Sub delayms(ms As Integer)
        System.Threading.Thread.Sleep(ms)
    End Sub

    Private Function Copy(sParameters As WaveformCollection, sourceName As String, label As String, logMag As Boolean, ByRef result As Waveform) As WaveformErrors
        Dim index = Array.IndexOf(sParameters.WaveformNames, sourceName)
        If index < 0 Then Return WaveformErrors.InvalidName
        Dim source = sParameters(index)
        If source.Y.secondaryData Is Nothing Then Return WaveformErrors.NotComplex
        result = WaveformSI.ComplexWaveform(source.X, label, CType(source.Y.primaryData.Clone(), Double()), CType(source.Y.secondaryData.Clone(), Double()), logMag)
        Return WaveformErrors.NoError
    End Function

End Module
