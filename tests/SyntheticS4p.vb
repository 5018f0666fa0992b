Imports System.Globalization
Imports System.IO
Imports System.Numerics

''' <summary>
''' Writes Touchstone 1.x four-port files of two uncoupled lines, port 1 to port 2 and port 3 to
''' port 4 (crossed: 1 to 3 and 2 to 4), between ports of the reference impedance: each line has its
''' own impedance and delay, and a loss of lossDb·√(f/GHz) dB.
''' </summary>
Public Module SyntheticS4p

    ''' <summary>
    ''' format is RI, MA or DB; unit Hz, kHz, MHz or GHz. The frequencies run from stepHz in steps
    ''' of stepHz; each frequency takes four lines, one matrix row each.
    ''' </summary>
    Public Sub Write(path As String, format As String, Optional delay12 As Double = 0.000000001, Optional delay34 As Double = 0.00000000101,
                     Optional z12 As Double = 50, Optional z34 As Double = 50, Optional lossDb As Double = 0.05,
                     Optional points As Integer = 4000, Optional stepHz As Double = 10000000.0, Optional unit As String = "GHz", Optional reference As Double = 50,
                     Optional crossed As Boolean = False)
        Dim scale = New Dictionary(Of String, Double) From {{"Hz", 1}, {"kHz", 1000.0}, {"MHz", 1000000.0}, {"GHz", 1000000000.0}}(unit)
        Dim p = If(crossed, {0, 2, 1, 3}, {0, 1, 2, 3})
        Dim text As New Text.StringBuilder
        text.AppendLine("! two uncoupled lines")
        text.AppendLine("# " & unit & " S " & format & " R " & reference.ToString(CultureInfo.InvariantCulture))
        For k As Integer = 1 To points
            Dim f = k * stepHz
            Dim a = Line(f, delay12, z12, lossDb, reference)
            Dim b = Line(f, delay34, z34, lossDb, reference)
            Dim s(,) As Complex = {{a(0), a(1), 0, 0}, {a(1), a(0), 0, 0}, {0, 0, b(0), b(1)}, {0, 0, b(1), b(0)}}
            text.Append((f / scale).ToString("R", CultureInfo.InvariantCulture))
            For row As Integer = 0 To 3
                For col As Integer = 0 To 3
                    Dim v = s(p(row), p(col))
                    Dim pair = {v.Real, v.Imaginary}
                    If format <> "RI" Then pair = {v.Magnitude, v.Phase * 180 / Math.PI}
                    If format = "DB" Then pair(0) = 20 * Math.Log10(Math.Max(pair(0), 1.0E-20))
                    text.Append(" " & pair(0).ToString("R", CultureInfo.InvariantCulture) & " " & pair(1).ToString("R", CultureInfo.InvariantCulture))
                Next
                text.AppendLine()
            Next
        Next
        File.WriteAllText(path, text.ToString())
    End Sub

    ''' <summary>
    ''' {S11, S21} of one line at frequency f in Hz.
    ''' </summary>
    Public Function Line(f As Double, delay As Double, z As Double, lossDb As Double, reference As Double) As Complex()
        Dim gamma = (z - reference) / (z + reference)
        Dim p = Complex.FromPolarCoordinates(10 ^ (-lossDb * Math.Sqrt(f / 1000000000.0) / 20), -2 * Math.PI * f * delay)
        Dim denominator = 1 - gamma * gamma * p * p
        Return {gamma * (1 - p * p) / denominator, p * (1 - gamma * gamma) / denominator}
    End Function

End Module
