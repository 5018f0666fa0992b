Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Reads Touchstone 1.x S-parameter files (.s1p, .s2p, .s4p, ... the port count is taken from
''' the extension).
''' </summary>
Public Module ImportSnP

    ''' <summary>
    ''' Reads the file into sParameters, one waveform per matrix element in row order, named
    ''' S&lt;row&gt;_&lt;col&gt;, with X in GHz and real and imaginary data. The option line
    ''' "# &lt;Hz|kHz|MHz|GHz&gt; S &lt;RI|MA|DB&gt; R &lt;z0&gt;" sets the units, format and reference
    ''' impedance (defaults GHz, MA, 50); text after "!" is a comment, and the values of one
    ''' frequency may run over several lines. frequency gets every frequency in GHz, numberPoints their count and z0 the reference impedance. A missing or
    ''' malformed file gives InvalidFileData, leaves sParameters empty and the other arguments as
    ''' they were.
    ''' </summary>
    Public Function ImportSnPFile(path As String, ByRef sParameters As WaveformCollection, ByRef frequency As Double(), ByRef numberPoints As Integer, ByRef z0 As Double) As WaveformErrors
        If sParameters Is Nothing Then sParameters = New WaveformCollection
        sParameters.Clear()
        If path Is Nothing OrElse Not File.Exists(path) Then Return WaveformErrors.InvalidFileData
        Dim portMatch As Match = Regex.Match(IO.Path.GetExtension(path), "^\.s(\d+)p$", RegexOptions.IgnoreCase)
        If Not portMatch.Success Then Return WaveformErrors.InvalidFileData
        Dim ports As Integer = CInt(portMatch.Groups(1).Value)
        If ports < 1 Then Return WaveformErrors.InvalidFileData

        Dim toGHz As Double = 1
        Dim format As String = "MA"
        Dim reference As Double = 50
        Dim optionRead As Boolean = False
        Dim values As New List(Of Double)
        Dim number As Double
        For Each line As String In File.ReadLines(path)
            Dim comment As Integer = line.IndexOf("!"c)
            If comment >= 0 Then line = line.Substring(0, comment)
            Dim tokens As String() = line.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
            If tokens.Length = 0 Then Continue For
            If tokens(0).StartsWith("#") Then
                ' Only the first option line counts.
                If optionRead Then Continue For
                optionRead = True
                tokens(0) = tokens(0).Substring(1)
                For i As Integer = 0 To tokens.Length - 1
                    Select Case tokens(i).ToUpperInvariant()
                        Case "", "S"
                        Case "HZ" : toGHz = 0.000000001
                        Case "KHZ" : toGHz = 0.000001
                        Case "MHZ" : toGHz = 0.001
                        Case "GHZ" : toGHz = 1
                        Case "RI", "MA", "DB" : format = tokens(i).ToUpperInvariant()
                        Case "R"
                            i += 1
                            If i >= tokens.Length OrElse Not ParseNumber(tokens(i), reference) Then Return WaveformErrors.InvalidFileData
                        Case Else
                            Return WaveformErrors.InvalidFileData
                    End Select
                Next
            Else
                For Each token As String In tokens
                    If Not ParseNumber(token, number) Then Return WaveformErrors.InvalidFileData
                    values.Add(number)
                Next
            End If
        Next

        ' Each frequency takes one value and ports^2 pairs.
        Dim recordLength As Integer = 1 + 2 * ports * ports
        Dim starts As New List(Of Integer)
        Dim frequencies As New List(Of Double)
        Dim position As Integer = 0
        While position < values.Count
            If frequencies.Count > 0 AndAlso values(position) * toGHz <= frequencies(frequencies.Count - 1) Then Return WaveformErrors.InvalidFileData
            If position + recordLength > values.Count Then Return WaveformErrors.InvalidFileData
            starts.Add(position)
            frequencies.Add(values(position) * toGHz)
            position += recordLength
        End While
        Dim points As Integer = frequencies.Count
        If points = 0 Then Return WaveformErrors.InvalidFileData

        Dim delta As Double = 0
        If points > 1 Then delta = (frequencies(points - 1) - frequencies(0)) / (points - 1)
        For row As Integer = 1 To ports
            For col As Integer = 1 To ports
                Dim element As Integer = (row - 1) * ports + (col - 1)
                Dim real(points - 1), imag(points - 1) As Double
                For k As Integer = 0 To points - 1
                    Dim a As Double = values(starts(k) + 1 + 2 * element)
                    Dim b As Double = values(starts(k) + 2 + 2 * element)
                    If format = "RI" Then
                        real(k) = a
                        imag(k) = b
                    Else
                        If format = "DB" Then a = 10 ^ (a / 20)
                        real(k) = a * Math.Cos(b * Math.PI / 180)
                        imag(k) = a * Math.Sin(b * Math.PI / 180)
                    End If
                Next
                sParameters.Add(New Waveform(New XData("GHz", frequencies(0), delta), New YData("S" & row & "_" & col, "Real", real, "Imag", imag)))
            Next
        Next
        frequency = frequencies.ToArray()
        numberPoints = points
        z0 = reference
        Return WaveformErrors.NoError
    End Function

    Private Function ParseNumber(text As String, ByRef value As Double) As Boolean
        Return Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value)
    End Function

End Module
