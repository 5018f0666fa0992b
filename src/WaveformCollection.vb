''' <summary>
''' An ordered list of waveforms, such as the S-parameters of a file or a VNA, row by row.
''' </summary>
Public Class WaveformCollection

    Private mWaveforms As New List(Of Waveform)

    Public Sub Add(wave As Waveform)
        mWaveforms.Add(wave)
    End Sub

    Public Sub Clear()
        mWaveforms.Clear()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mWaveforms.Count
        End Get
    End Property

    ''' <summary>
    ''' The point count of the first waveform, 0 for an empty collection.
    ''' </summary>
    Public ReadOnly Property NumberPoints As Integer
        Get
            If mWaveforms.Count = 0 Then Return 0
            Return mWaveforms(0).NumberPoints
        End Get
    End Property

    ''' <summary>
    ''' The waveform names in the order of the collection.
    ''' </summary>
    Public ReadOnly Property WaveformNames As String()
        Get
            Return mWaveforms.Select(Function(w) w.Y.Name).ToArray()
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As Waveform
        Get
            Return mWaveforms(index)
        End Get
    End Property

End Class
