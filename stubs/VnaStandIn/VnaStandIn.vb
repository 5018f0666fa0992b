' Stand-in for a vector network analyzer (a device): serves SCPI on 127.0.0.1 at the port its
' command line names, as the model it names (ZNA, ZNB, N5227B, N5224A, N5230, E5071, C3672), to
' several clients at once. It keeps the settings it is sent, and computes its S-parameters from a
' fixed 4-port network (two matched, slightly lossy 50-ohm lines: port 1->2 of 1.000 ns and port
' 3->4 of 1.010 ns) at the current sweep points.
' Usage: mono VnaStandIn.exe <model> <port>

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program

    Sub Main(args As String())
        If args.Length <> 2 OrElse Not Analyzer.Models.Contains(args(0).ToUpperInvariant()) Then
            Console.Error.WriteLine("usage: VnaStandIn <" & String.Join("|", Analyzer.Models) & "> <port>")
            Environment.Exit(2)
        End If
        Dim vna As New Analyzer(args(0).ToUpperInvariant())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Console.WriteLine(vna.Model & " stand-in listening on 127.0.0.1:" & args(1))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client, vna)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Executes each LF-terminated message of one client and sends back the replies to its queries.
    ''' </summary>
    Private Sub Serve(client As TcpClient, vna As Analyzer)
        Dim latin1 = Encoding.GetEncoding(28591)
        Using client
            client.NoDelay = True
            Dim stream = client.GetStream()
            Dim message As New List(Of Byte)
            Dim buffer(65535) As Byte
            Try
                Do
                    Dim count = stream.Read(buffer, 0, buffer.Length)
                    If count = 0 Then Exit Do
                    For b = 0 To count - 1
                        If buffer(b) <> 10 Then
                            message.Add(buffer(b))
                            Continue For
                        End If
                        Dim reply = vna.Execute(latin1.GetString(message.ToArray()))
                        message.Clear()
                        If reply IsNot Nothing Then
                            Dim bytes = latin1.GetBytes(reply & vbLf)
                            stream.Write(bytes, 0, bytes.Length)
                        End If
                    Next
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

End Module

''' <summary>
''' A measurement: its name, its S-parameter (Sij, or a mixed-mode name read with the balanced
''' topology in Topology) and its display format.
''' </summary>
Public Class TraceDef
    Public Name As String
    Public Parameter As String
    Public Topology As String = "BBAL"
    Public Format As String = "MLOG"
End Class

Public Class CalSet
    Public Name As String
    Public Guid As String = System.Guid.NewGuid().ToString("B").ToUpperInvariant()
End Class

''' <summary>
''' The instrument state shared by all clients; Execute runs one message at a time.
''' </summary>
Public Class Analyzer

    Public Shared ReadOnly Models As String() = {"ZNA", "ZNB", "N5227B", "N5224A", "N5230", "E5071", "C3672"}

    ''' <summary>
    ''' Settings after a preset, as header and value.
    ''' </summary>
    Private Shared ReadOnly Defaults As String(,) = {
        {"SENS:FREQ:STAR", "10000000"}, {"SENS:FREQ:STOP", "20000000000"}, {"SENS:SWE:POIN", "201"},
        {"SENS:BWID", "1000"}, {"SENS:SWE:TYPE", "LIN"}, {"SOUR:POW", "0"}, {"SENS:AVER", "0"},
        {"SENS:AVER:COUN", "1"}, {"CALC:SMO", "0"}, {"DISP:ENAB", "1"}, {"DISP:WIND1", "1"},
        {"FORM:DATA", "ASC"}, {"FORM:BORD", "NORM"}, {"CALC:FSIM", "0"}, {"CALC:FSIM:BAL:DEV", "BBAL"},
        {"CALC:FSIM:BAL:TOP:BBAL", "1,3,2,4"}, {"CALC:FSIM:BAL:TOP:SBAL", "1,2,3"},
        {"CALC:FSIM:BAL:TOP:SSB", "1,2,3,4"}, {"SENS:CORR", "1"}, {"CALC:MEAS:CORR", "1"},
        {"SENS:CORR:IMP:INP:MAGN", "50"}, {"SENS:PORT:ZREF", "50"}, {"SYST:BEEP:WARN", "1"}}

    Private Const DiskSize As Long = 1073741824
    Private Const ECalPorts As String = "ABCD"

    Public ReadOnly Model As String
    Private ReadOnly settings As New Dictionary(Of String, String)
    Private ReadOnly traces As New List(Of TraceDef)
    Private selected As TraceDef
    Private ReadOnly calSets As New List(Of CalSet) From {New CalSet With {.Name = "CalSet_1"}}
    Private activeSet As CalSet
    Private ReadOnly files As New Dictionary(Of String, Dictionary(Of String, String))
    Private eventStatus, eventEnable, serviceEnable As Integer
    ''' <summary>
    ''' The device event register (STAT:OPER:DEV): a sweep latches bit 3 as it starts and bit 4 as
    ''' it ends; a read or *CLS clears it.
    ''' </summary>
    Private deviceEvents As Integer
    Private thruPairs As Integer
    Private savedSets As Integer = 1

    Sub New(model As String)
        Me.Model = model
        Preset(True)
    End Sub

    ''' <summary>
    ''' Sets the defaults and the model's preset trace (none for a factory preset); calibration
    ''' sets and files are kept.
    ''' </summary>
    Private Sub Preset(withTrace As Boolean)
        settings.Clear()
        For d = 0 To Defaults.GetLength(0) - 1
            settings(Key(Defaults(d, 0))) = Defaults(d, 1)
        Next
        traces.Clear()
        If withTrace Then
            Select Case Model
                Case "ZNA", "ZNB" : traces.Add(New TraceDef With {.Name = "Trc1", .Parameter = "S21"})
                Case "E5071" : traces.Add(New TraceDef With {.Name = "", .Parameter = "S11"})
                Case Else : traces.Add(New TraceDef With {.Name = "CH1_S11_1", .Parameter = "S11"})
            End Select
        End If
        selected = traces.FirstOrDefault()
    End Sub

#Region "Parsing"

    ''' <summary>
    ''' Short form of one header node with its numeric suffix (1 when none): STATe -> STAT1.
    ''' </summary>
    Private Shared Function Node(text As String, ByRef suffix As Integer) As String
        Dim m = Regex.Match(text, "^([A-Z_]+)(\d*)$")
        suffix = 1
        If Not m.Success Then Return text
        If m.Groups(2).Value <> "" Then suffix = CInt(m.Groups(2).Value)
        Dim letters = m.Groups(1).Value
        If letters.Length > 4 Then letters = If("AEIOU".Contains(letters(3)), letters.Substring(0, 3), letters.Substring(0, 4))
        Return letters
    End Function

    ''' <summary>
    ''' Splits a header into its shape (short forms without suffixes, trailing default STAT and
    ''' PPOR nodes dropped) and the suffixes of its nodes; Key is the shape with the suffixes.
    ''' </summary>
    Private Shared Function Shape(header As String, ByRef suffixes As List(Of Integer), ByRef fullKey As String) As String
        Dim names As New List(Of String)
        suffixes = New List(Of Integer)
        For Each part In header.TrimStart(":"c).ToUpperInvariant().Split(":"c)
            Dim suffix As Integer
            names.Add(Node(part, suffix))
            suffixes.Add(suffix)
        Next
        While names.Count > 1 AndAlso (names.Last() = "STAT" OrElse names.Last() = "PPOR")
            names.RemoveAt(names.Count - 1)
            suffixes.RemoveAt(suffixes.Count - 1)
        End While
        Dim s = suffixes
        fullKey = String.Join(":", names.Select(Function(n, i) n & s(i)))
        Return String.Join(":", names)
    End Function

    Private Shared Function Key(header As String) As String
        Dim fullKey As String = Nothing
        Shape(header, Nothing, fullKey)
        Return fullKey
    End Function

    ''' <summary>
    ''' Parameters split at commas outside quotes, each trimmed and unquoted; an unclosed quote
    ''' runs to the end.
    ''' </summary>
    Private Shared Function Arguments(text As String) As List(Of String)
        Dim result As New List(Of String)
        Dim current As New StringBuilder()
        Dim quote As Char = Nothing
        For Each c In text
            If quote <> Nothing Then
                If c = quote Then quote = Nothing Else current.Append(c)
            ElseIf c = """"c OrElse c = "'"c Then
                quote = c
            ElseIf c = ","c Then
                result.Add(current.ToString().Trim())
                current.Clear()
            Else
                current.Append(c)
            End If
        Next
        If text.Trim() <> "" Then result.Add(current.ToString().Trim())
        Return result
    End Function

    Private Function Setting(header As String) As String
        Dim value As String = Nothing
        Return If(settings.TryGetValue(Key(header), value), value, "0")
    End Function

    Private Function Number(header As String) As Double
        Return Double.Parse(Setting(header).Split(","c)(0), Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Text(value As Double) As String
        Return value.ToString("R", Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

    ''' <summary>
    ''' Runs one message and gives the reply to a query (without its LF), or Nothing.
    ''' </summary>
    Public Function Execute(message As String) As String
        message = message.Trim()
        If message = "" Then Return Nothing
        Dim space = message.IndexOfAny({" "c, ControlChars.Tab})
        Dim header = If(space < 0, message, message.Substring(0, space))
        Dim argument = If(space < 0, "", message.Substring(space + 1).Trim())
        Dim query = header.EndsWith("?")
        header = header.TrimEnd("?"c).TrimStart(":"c).ToUpperInvariant()
        SyncLock Me
            Dim reply = If(header.StartsWith("*"), Common(header, argument, query), Scpi(header, argument, query))
            Return If(query, If(reply, "0"), Nothing)
        End SyncLock
    End Function

    ''' <summary>
    ''' IEEE 488.2 common commands: identification, operation complete and the status bytes
    ''' (*STB? has bit 5 while the event status and its enable mask share a bit, and bit 6 while
    ''' one of its bits is enabled by *SRE).
    ''' </summary>
    Private Function Common(header As String, argument As String, query As Boolean) As String
        Select Case header & If(query, "?", "")
            Case "*IDN?" : Return "StandIn," & Model & ",100001,1.0"
            Case "*OPC?" : Return "1"
            Case "*OPC" : eventStatus = eventStatus Or 1
            Case "*ESR?"
                Dim value = eventStatus
                eventStatus = 0
                Return CStr(value)
            Case "*ESE" : eventEnable = CInt(Val(argument))
            Case "*ESE?" : Return CStr(eventEnable)
            Case "*SRE" : serviceEnable = CInt(Val(argument))
            Case "*SRE?" : Return CStr(serviceEnable)
            Case "*STB?"
                Dim status = If((eventStatus And eventEnable) <> 0, 32, 0)
                Return CStr(If((status And serviceEnable) <> 0, status Or 64, status))
            Case "*CLS"
                eventStatus = 0
                deviceEvents = 0
            Case "*RST" : Preset(True)
        End Select
        Return Nothing
    End Function

    Private Function Scpi(header As String, argument As String, query As Boolean) As String
        Dim n As List(Of Integer) = Nothing
        Dim fullKey As String = Nothing
        Dim form = Shape(header, n, fullKey)
        Dim args = Arguments(argument)
        If query Then
            Dim reply = Answer(form, n, args)
            If reply IsNot Nothing Then Return reply
            Dim value As String = Nothing
            Return If(settings.TryGetValue(fullKey, value), value, "0")
        End If
        If Not Command(form, n, args, argument) AndAlso argument <> "" Then
            Select Case argument.ToUpperInvariant()
                Case "ON" : argument = "1"
                Case "OFF" : argument = "0"
                Case "TRUE", "FALSE" : Return Nothing
            End Select
            settings(fullKey) = argument
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Commands that act beyond storing their value; True when nothing is left to store.
    ''' </summary>
    Private Function Command(form As String, n As List(Of Integer), args As List(Of String), argument As String) As Boolean
        Select Case form
            Case "SYST:PRES" : Preset(True)
            Case "SYST:FPR" : Preset(False)
            Case "SENS:SWE:MODE"
                If argument.ToUpperInvariant().StartsWith("SING") Then Sweep()
                Return False
            Case "INIT:IMM", "TRIG:SING" : Sweep()
            Case "CALC:PAR:DEF:EXT", "CALC:PAR:DEF"
                If args.Count >= 2 Then
                    Dim trace = Find(args(0))
                    If trace Is Nothing Then
                        trace = New TraceDef With {.Name = args(0)}
                        traces.Add(trace)
                    End If
                    trace.Parameter = args(1)
                ElseIf args.Count = 1 AndAlso Numbered(n(1)) IsNot Nothing Then
                    Numbered(n(1)).Parameter = args(0)
                End If
            Case "CALC:PAR:SEL"
                selected = If(args.Count > 0, If(Find(args(0)), selected), If(Numbered(n(1)), selected))
            Case "CALC:PAR:DEL" : traces.Remove(Find(If(args.FirstOrDefault(), "")))
            Case "CALC:PAR:DEL:ALL" : traces.Clear()
            Case "CALC:PAR:COUN"
                Dim count = Math.Max(1, CInt(Val(argument)))
                While traces.Count < count
                    traces.Add(New TraceDef With {.Name = "", .Parameter = "S11"})
                End While
                traces.RemoveRange(count, traces.Count - count)
            Case "CALC:PAR:TNAM:DATA"
                If Numbered(n(1)) IsNot Nothing Then Numbered(n(1)).Name = If(args.FirstOrDefault(), "")
            Case "CALC:FSIM:BAL:PAR:BBAL:DEF", "CALC:FSIM:BAL:PAR:SBAL:DEF", "CALC:FSIM:BAL:PAR:SSB:DEF",
                 "CALC:FSIM:BAL:PAR:BBAL", "CALC:FSIM:BAL:PAR:SBAL", "CALC:FSIM:BAL:PAR:SSB"
                Dim trace = If(form.EndsWith(":DEF"), selected, Numbered(n(3)))
                If trace IsNot Nothing Then
                    trace.Parameter = If(args.FirstOrDefault(), "")
                    trace.Topology = form.Split(":"c)(4)
                End If
            Case "CALC:FORM" : If selected IsNot Nothing Then selected.Format = argument.ToUpperInvariant()
            Case "CALC:TRAC:FORM"
                If Numbered(n(1)) IsNot Nothing Then Numbered(n(1)).Format = argument.ToUpperInvariant()
            Case "SENS:CORR:CSET:ACT"
                ' With no measurement defined the set is refused and the active one kept.
                If traces.Count > 0 Then activeSet = If(FindSet(If(args.FirstOrDefault(), "")), activeSet)
            Case "SENS:CORR:CSET:DEL" : calSets.Remove(FindSet(If(args.FirstOrDefault(), "")))
            Case "SENS:CORR:CSET:NAME" : If activeSet IsNot Nothing Then activeSet.Name = If(args.FirstOrDefault(), "")
            Case "SENS:CORR:COLL:GUID:SAVE"
                savedSets += 1
                activeSet = New CalSet With {.Name = "CalSet_" & savedSets}
                calSets.Add(activeSet)
            Case "SENS:CORR:COLL:GUID:THRU:PORT"
                thruPairs = args.Count \ 2
                Return False
            Case "MMEM:STOR"
                files(FilePath(argument)) = New Dictionary(Of String, String)(settings)
            Case "MMEM:LOAD"
                Dim state As Dictionary(Of String, String) = Nothing
                If files.TryGetValue(FilePath(argument), state) Then
                    settings.Clear()
                    For Each pair In state
                        settings(pair.Key) = pair.Value
                    Next
                End If
            Case "MMEM:DEL" : files.Remove(FilePath(argument))
            Case Else : Return False
        End Select
        If Not traces.Contains(selected) Then selected = traces.FirstOrDefault()
        Return True
    End Function

    ''' <summary>
    ''' One sweep, run at once; with the external trigger source it waits for a trigger that no
    ''' hardware here gives, so it never starts.
    ''' </summary>
    Private Sub Sweep()
        If Not Setting("TRIG:SOUR").ToUpperInvariant().StartsWith("EXT") Then deviceEvents = deviceEvents Or 8 Or 16
    End Sub

    ''' <summary>
    ''' Replies computed from the state; Nothing for a query that reads back a stored setting.
    ''' </summary>
    Private Function Answer(form As String, n As List(Of Integer), args As List(Of String)) As String
        Dim first = If(args.FirstOrDefault(), "")
        Select Case form
            Case "STAT:OPER:DEV"
                Dim value = deviceEvents
                deviceEvents = 0
                Return CStr(value)
            Case "SENS:FREQ:SPAN" : Return Text(Number("SENS:FREQ:STOP") - Number("SENS:FREQ:STAR"))
            Case "SWE:TIME", "SENS:SWE:TIME" : Return Text(Number("SENS:SWE:POIN") / Number("SENS:BWID"))
            Case "CALC:EQU:VAL" : Return "1"
            Case "CALC:PAR:CAT:EXT", "CALC:PAR:CAT"
                If traces.Count = 0 Then Return """NO CATALOG"""
                Return """" & String.Join(",", traces.Select(Function(t) t.Name & "," & t.Parameter)) & """"
            Case "CALC:PAR:SEL" : Return """" & If(selected?.Name, "") & """"
            Case "CALC:PAR:COUN" : Return CStr(traces.Count)
            Case "CALC:PAR:TNAM:DATA" : Return """" & If(Numbered(n(1))?.Name, "") & """"
            Case "CALC:PAR:DEF" : Return If(Numbered(n(1))?.Parameter, "")
            Case "CALC:FORM" : Return If(selected?.Format, "MLOG")
            Case "CALC:TRAC:FORM" : Return If(Numbered(n(1))?.Format, "MLOG")
            Case "CALC:X" : Return Block(Frequencies())
            Case "CALC:DATA", "CALC:SEL:DATA:SDAT", "CALC:SEL:DATA:FDAT"
                Return TraceData(selected, form.EndsWith("FDAT") OrElse first.ToUpperInvariant().StartsWith("FDAT"))
            Case "CALC:DATA:TRAC" : Return TraceData(Find(first), args.Count > 1 AndAlso args(1).ToUpperInvariant().StartsWith("FDAT"))
            Case "CALC:DATA:CALL:CAT" : Return "'" & String.Join(",", AllParameters({1, 2, 3, 4})) & "'"
            Case "CALC:DATA:CALL"
                Return If(Model.StartsWith("ZN"), Interleaved(AllParameters({1, 2, 3, 4})), StimulusFirst(AllParameters({1, 2, 3, 4})))
            Case "CALC:DATA:SNP:PORT"
                Return StimulusFirst(AllParameters(first.Split(","c).Select(Function(p) CInt(p)).ToArray()))
            Case "SENS:CORR:DATA:CDAT" : Return Interleaved(first.Split(","c).Select(Function(p) p.Trim()).ToList())
            Case "SENS:CORR:CSET:CAT"
                Return String.Join(",", calSets.Select(Function(c) If(first.ToUpperInvariant() = "GUID", c.Guid, c.Name)))
            Case "SENS:CORR:CSET:ACT" : Return """" & If(activeSet?.Name, "") & """"
            Case "SENS:CORR:COLL:CKIT:INF"
                If first.ToUpperInvariant() <> "ECAL1" Then Return ""
                Return "ModelNumber: ECal4,SerialNumber: 000001,Ports: " & String.Join(" ", ECalPorts.Select(Function(p) CStr(p))) & "," &
                    String.Join(",", ECalPorts.Select(Function(p) p & ":3.5 mm female")) &
                    ",MinFreq: 10000000,MaxFreq: 67000000000,Characterization: Factory"
            Case "SENS:CORR:COLL:GUID:STEP" : Return CStr(Steps())
            Case "SENS:CORR:COLL:GUID:DESC"
                Return "Connect ECal module ports " & ECalPorts & " to analyzer ports 1 to 4 (step " & first & " of " & Steps() & ")"
            Case "SENS:CORR:CKIT:ECAL:ORI", "SENS:CORR:COLL:ECAL:PATH"
                Dim port = CInt(Val(first))
                Return If(port >= 1 AndAlso port <= ECalPorts.Length, CStr(port), "0")
            Case "SENS:CORR:COLL:ECAL:INF" : Return "ECal4,000001," & ECalPorts.Length & " ports"
            Case "MMEM:CAT" : Return Catalog(FilePath(first))
        End Select
        Return Nothing
    End Function

#Region "Traces, calibration sets and files"

    Private Function Find(name As String) As TraceDef
        Return traces.FirstOrDefault(Function(t) t.Name = name)
    End Function

    ''' <summary>
    ''' Trace number n (E5071 numbering from 1), or Nothing.
    ''' </summary>
    Private Function Numbered(number As Integer) As TraceDef
        Return If(number >= 1 AndAlso number <= traces.Count, traces(number - 1), Nothing)
    End Function

    Private Function FindSet(nameOrGuid As String) As CalSet
        Return calSets.FirstOrDefault(Function(c) c.Name = nameOrGuid OrElse c.Guid = nameOrGuid.ToUpperInvariant())
    End Function

    ''' <summary>
    ''' The 4-port ECal module covers three thru pairs per connection.
    ''' </summary>
    Private Function Steps() As Integer
        Return Math.Max(1, CInt(Math.Ceiling(thruPairs / (ECalPorts.Length - 1))))
    End Function

    Private Shared Function FilePath(path As String) As String
        Return Regex.Replace(path.Trim().Trim(""""c, "'"c).ToUpperInvariant(), "[\\/]+", "\").TrimEnd("\"c)
    End Function

    ''' <summary>
    ''' used,free then name,type,size for each stored state in the folder.
    ''' </summary>
    Private Function Catalog(folder As String) As String
        Dim sizes = files.ToDictionary(Function(f) f.Key, Function(f) f.Value.Sum(Function(s) s.Key.Length + s.Value.Length + 2))
        Dim used = sizes.Values.Sum()
        Dim entries = sizes.Where(Function(f) f.Key.Substring(0, Math.Max(0, f.Key.LastIndexOf("\"c))) = folder).
            Select(Function(f) f.Key.Substring(f.Key.LastIndexOf("\"c) + 1) & ",," & f.Value)
        Return String.Join(",", {CStr(used), CStr(DiskSize - used)}.Concat(entries))
    End Function

#End Region

#Region "Measured data"

    ''' <summary>
    ''' The sweep points in Hz, linear or (SENS:SWE:TYPE LOG) logarithmic.
    ''' </summary>
    Private Function Frequencies() As Double()
        Dim start = Number("SENS:FREQ:STAR"), [stop] = Number("SENS:FREQ:STOP")
        Dim count = Math.Max(1, CInt(Number("SENS:SWE:POIN")))
        Dim logarithmic = Setting("SENS:SWE:TYPE").ToUpperInvariant().StartsWith("LOG")
        Return Enumerable.Range(0, count).Select(Function(i)
                                                     Dim part = If(count = 1, 0.0, i / (count - 1))
                                                     Return If(logarithmic, start * Math.Pow([stop] / start, part), start + ([stop] - start) * part)
                                                 End Function).ToArray()
    End Function

    ''' <summary>
    ''' S-matrix of the fixed network: 1->2 and 3->4 lines, 0.2 dB loss at 1 GHz rising with the
    ''' square root of frequency, no reflection and no coupling between the lines.
    ''' </summary>
    Private Shared Function Network(f As Double) As Complex(,)
        Dim s(3, 3) As Complex
        Dim loss = Math.Pow(10, -0.2 * Math.Sqrt(f / 1000000000.0) / 20)
        Dim line1 = Complex.FromPolarCoordinates(loss, -2 * Math.PI * f * 0.000000001)
        Dim line2 = Complex.FromPolarCoordinates(loss, -2 * Math.PI * f * 0.00000000101)
        s(1, 0) = line1 : s(0, 1) = line1
        s(3, 2) = line2 : s(2, 3) = line2
        Return s
    End Function

    ''' <summary>
    ''' Weights over the four ports of logical port number in mode (S single-ended, D
    ''' differential, C common) for the topology's port list; zero where they do not fit.
    ''' </summary>
    Private Function ModeVector(topology As String, mode As Char, number As Integer) As Double()
        Dim weights(3) As Double
        Dim ports = Setting("CALC:FSIM:BAL:TOP:" & topology).Split(","c).Select(Function(p) CInt(Val(p.Trim().TrimStart("+"c)))).ToArray()
        Dim singles = If(topology = "SSB", 2, If(topology = "SBAL", 1, 0))
        If ports.Any(Function(p) p < 1 OrElse p > 4) Then Return weights
        If number <= singles Then
            If mode = "S"c AndAlso number <= ports.Length Then weights(ports(number - 1) - 1) = 1
        Else
            Dim p = singles + 2 * (number - singles - 1)
            If mode <> "S"c AndAlso p >= 0 AndAlso p + 1 < ports.Length Then
                weights(ports(p) - 1) += Math.Sqrt(0.5)
                weights(ports(p + 1) - 1) += If(mode = "D"c, -1, 1) * Math.Sqrt(0.5)
            End If
        End If
        Return weights
    End Function

    ''' <summary>
    ''' One parameter over the sweep: Sij, Si_j, or mixed mode S&lt;out mode&gt;&lt;in mode&gt;&lt;out&gt;&lt;in&gt;.
    ''' </summary>
    Private Function Values(parameter As String, topology As String) As Complex()
        Dim name = parameter.Trim().ToUpperInvariant()
        Dim plain = Regex.Match(name, "^S(\d)_?(\d)$|^S(\d+)_(\d+)$")
        Dim mixed = Regex.Match(name, "^S([SDC])([SDC])(\d)(\d)$")
        Return Frequencies().Select(Function(f)
                                        Dim s = Network(f)
                                        If plain.Success Then
                                            Dim i = CInt(plain.Groups(1).Value & plain.Groups(3).Value)
                                            Dim j = CInt(plain.Groups(2).Value & plain.Groups(4).Value)
                                            Return If(i <= 4 AndAlso j <= 4 AndAlso i >= 1 AndAlso j >= 1, s(i - 1, j - 1), Complex.Zero)
                                        ElseIf mixed.Success Then
                                            Dim u = ModeVector(topology, mixed.Groups(1).Value(0), CInt(mixed.Groups(3).Value))
                                            Dim v = ModeVector(topology, mixed.Groups(2).Value(0), CInt(mixed.Groups(4).Value))
                                            Dim sum = Complex.Zero
                                            For a = 0 To 3
                                                For b = 0 To 3
                                                    sum += u(a) * s(a, b) * v(b)
                                                Next
                                            Next
                                            Return sum
                                        End If
                                        Return Complex.Zero
                                    End Function).ToArray()
    End Function

    Private Shared Function AllParameters(ports As Integer()) As List(Of String)
        Return (From i In ports From j In ports Select "S" & i & j).ToList()
    End Function

    ''' <summary>
    ''' SDATA (re, im per point) or FDATA (one value per point in the trace's format).
    ''' </summary>
    Private Function TraceData(trace As TraceDef, formatted As Boolean) As String
        If trace Is Nothing Then Return Block(New Double() {})
        Dim data = Values(trace.Parameter, trace.Topology)
        If Not formatted Then Return Block(data.SelectMany(Function(c) {c.Real, c.Imaginary}).ToArray())
        Dim phase(data.Length - 1) As Double
        For k = 0 To data.Length - 1
            phase(k) = data(k).Phase
            If k > 0 Then phase(k) -= 2 * Math.PI * Math.Round((phase(k) - phase(k - 1)) / (2 * Math.PI))
        Next
        Dim f = Frequencies()
        Return Block(Enumerable.Range(0, data.Length).Select(Function(k)
                                                                 Dim c = data(k)
                                                                 Select Case trace.Format
                                                                     Case "MLIN" : Return c.Magnitude
                                                                     Case "PHAS" : Return c.Phase * 180 / Math.PI
                                                                     Case "UPH" : Return phase(k) * 180 / Math.PI
                                                                     Case "REAL" : Return c.Real
                                                                     Case "IMAG" : Return c.Imaginary
                                                                     Case "SWR" : Return (1 + c.Magnitude) / (1 - c.Magnitude)
                                                                     Case "GDEL"
                                                                         Dim a = Math.Max(0, k - 1), b = Math.Min(data.Length - 1, k + 1)
                                                                         Return If(a = b, 0.0, -(phase(b) - phase(a)) / (2 * Math.PI * (f(b) - f(a))))
                                                                 End Select
                                                                 Return 20 * Math.Log10(Math.Max(c.Magnitude, 1.0E-15))
                                                             End Function).ToArray())
    End Function

    ''' <summary>
    ''' For each parameter its points as re, im pairs.
    ''' </summary>
    Private Function Interleaved(parameters As List(Of String)) As String
        Return Block(parameters.SelectMany(Function(p) Values(p, "BBAL").SelectMany(Function(c) {c.Real, c.Imaginary})).ToArray())
    End Function

    ''' <summary>
    ''' The stimulus values, then for each parameter all real parts and all imaginary parts.
    ''' </summary>
    Private Function StimulusFirst(parameters As List(Of String)) As String
        Dim data As New List(Of Double)(Frequencies())
        For Each p In parameters
            Dim v = Values(p, "BBAL")
            data.AddRange(v.Select(Function(c) c.Real))
            data.AddRange(v.Select(Function(c) c.Imaginary))
        Next
        Return Block(data.ToArray())
    End Function

    ''' <summary>
    ''' Values in the FORM:DATA format: an ASCII list, or a definite-length block of big-endian
    ''' 32-bit (REAL,32 or REAL32) or 64-bit (REAL, REAL,64) numbers.
    ''' </summary>
    Private Function Block(data As Double()) As String
        Dim format = Setting("FORM:DATA").ToUpperInvariant()
        If Not format.StartsWith("REAL") Then Return String.Join(",", data.Select(AddressOf Text))
        Dim size = If(format.Contains("32"), 4, 8)
        Dim bytes As New List(Of Byte)
        For Each value In data
            Dim item = If(size = 4, BitConverter.GetBytes(CSng(value)), BitConverter.GetBytes(value))
            If BitConverter.IsLittleEndian Then Array.Reverse(item)
            bytes.AddRange(item)
        Next
        Dim length = CStr(bytes.Count)
        Return "#" & length.Length & length & Encoding.GetEncoding(28591).GetString(bytes.ToArray())
    End Function

#End Region

End Class
