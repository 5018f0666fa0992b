Imports System.Text.RegularExpressions
Imports System.Threading
Imports Ivi.Visa.Interop

Public Class C3672
    Inherits VISA
    Implements IAgilentVNA

    ''' <summary>
    ''' Loop counter shared by LoadCalibration, DeleteSingleTrace and TriggerSweep. Because it is a
    ''' field, its value outlives each call, and overlapping calls on the same instance would share
    ''' it.
    ''' </summary>
    Private i As Integer
    ''' <summary>
    ''' Folder that LoadState puts in front of file names. It starts as "C:\" and can be changed
    ''' through DefaultSaveLocation.
    ''' </summary>
    Private mDefaultSaveLocation As String

    Public Sub New(ByVal deviceName As String, Optional ByVal timeout As Integer = 180)
        MyBase.New(deviceName, timeout, 2)
        mDefaultSaveLocation = "C:\"
    End Sub

    ' New syntax
    Public Sub AcquisitionSetup(ByVal startFreq As Double, ByVal stopFreq As Double, ByVal numberPoints As Integer, ByVal IFBW As Integer) Implements IAgilentVNA.AcquisitionSetup
        ' Each assignment goes through a property setter that writes at once, so the four commands
        ' reach the instrument in this order. NumberOfPoints and IFBandwidth clamp out-of-range
        ' values rather than failing.
        StartFrequency = startFreq
        StopFrequency = stopFreq
        NumberOfPoints = numberPoints
        IFBandwidth = IFBW
    End Sub

    Public Sub PresetSystem() Implements IAgilentVNA.PresetSystem
        Write("SYST:FPReset")
        Write("*RST")
    End Sub

    Public Function LoadCalibration(ByVal calibrationName As String) As VNAErrors Implements IAgilentVNA.LoadCalibration
        ' Trailing dots are stripped, so "MyCal." and "MyCal" look up the same calibration set.
        calibrationName = calibrationName.TrimEnd(".")
        Dim catalog() As String = Me.ReadTraceCatalog
        Dim trace As Trace

        If catalog.Contains("NO CATALOG") Then          'Creates new trace to load calibration and prevent error 105
            ' Placeholder measurement named CalibrationTrace on parameter S11 in balanced-balanced
            ' mode, passed to AddTrace and then SelectTrace.
            trace = New Trace("S11", "CalibrationTrace", "Hz", "dB", "deg", DisplayFormat.LogMag, "S11", "", True, 1, 1, BalancedMode.BalancedBalanced)
            AddTrace(trace)
            SelectTrace(trace)
        End If
        ' The set names come back as one quoted, comma-separated string. Quotes are removed and
        ' the whole reply is trimmed, but the entries are not trimmed one by one, so the match
        ' below is exact and case-sensitive.
        Dim calList() As String = Me.QueryString("SENS:CORR:CSET:CAT? NAME").Replace("""", "").Trim().Split(",")
        For i = 0 To calList.Length - 1
            If calList(i) = calibrationName Then
                Write("SENS:CORR:CSET:ACT """ & calibrationName & """,1")
                Return VNAErrors.NoError
            End If
        Next


        ' Reached when no catalog entry equals the trimmed name. No activation command is sent in
        ' that case.
        Return VNAErrors.CalibrationNotFound

    End Function

    Public Sub LoadState(ByVal fileName As String)
        Dim FileLocation As String
        Dim fileType As String

        ' GetExtension returns the extension with its dot, e.g. ".sta" for "setup.sta", and an
        ' empty string for a name without one, which fails every check below.
        fileType = IO.Path.GetExtension(fileName)
        ' The checks use Contains rather than equality, so ".state" also passes because it
        ' contains ".sta". Any other extension returns silently without loading.
        If fileType.Contains(".sta") OrElse fileType.Contains(".cal") OrElse fileType.Contains(".csa") OrElse fileType.Contains(".cst") Then
            ' Trailing forward slashes are removed before one is appended, e.g. "D:/States/" and
            ' "setup.sta" give 'D:/States/setup.sta'. Backslashes are left as they are.
            FileLocation = DefaultSaveLocation.TrimEnd("/")
            Write("MMEM:LOAD '" & FileLocation & "/" & fileName & "'")
        End If
    End Sub

    Public Overloads Sub SetPortTopology(ByVal BalancedMode As BalBalPortTopology)
        ' Only this overload deletes every measurement before switching the device type. The other
        ' two overloads leave existing measurements in place.
        Write("CALC:PAR:DEL:ALL")
        Write("CALC:FSIM:BAL:DEVice BBALanced")
        Write("CALC:FSIM:BAL:TOPology:BBAL:PPORts " & BalancedMode.Port1Positive & "," & BalancedMode.Port1Negative & "," & BalancedMode.Port2Positive & "," & BalancedMode.Port2Negative)
    End Sub

    Public Overloads Sub SetPortTopology(ByVal BalancedMode As SEBalPortTopology)
        Write("CALC:FSIM:BAL:DEV SBAL")
        Write("CALC:FSIM:BAL:TOP:SBAL:PPOR " & BalancedMode.SinglePort1 & "," & BalancedMode.BalPort2Positive & "," & BalancedMode.BalPort2Negative)
    End Sub

    Public Overloads Sub SetPortTopology(ByVal BalancedMode As SESEBalPortTopology)
        Write("CALC:FSIM:BAL:DEV SSB")
        Write("CALC:FSIM:BAL:TOP:SSB:PPOR " & BalancedMode.SinglePort1 & "," & BalancedMode.SinglePort2 & "," & BalancedMode.BalPort3Positive & "," & BalancedMode.BalPort3Negative)
    End Sub

    Public Overloads Sub ReadPortTopology(ByRef BalancedMode As BalBalPortTopology)
        ' The reply must hold four comma-separated integers in the order SetPortTopology sends
        ' them. CInt throws if a field is missing or not numeric.
        Dim temparray() As String = QueryString("CALC:FSIM:BAL:TOP:BBAL:PPOR?").Split(",")
        BalancedMode = New BalBalPortTopology(CInt(temparray(0)), CInt(temparray(1)), CInt(temparray(2)), CInt(temparray(3)))
    End Sub

    Public Overloads Sub ReadPortToplogy(ByRef BalancedMode As SEBalPortTopology)
        Dim temp() As String = QueryString("CALC:FSIM:BAL:TOP:SBAL:PPOR?").Split(",")
        ' Three fields are read: the single-ended port, then the balanced pair.
        BalancedMode = New SEBalPortTopology(CInt(temp(0)), CInt(temp(1)), CInt(temp(2)))
    End Sub

    Public Overloads Sub ReadPortTopology(ByRef BalancedMode As SESEBalPortTopology)
        Dim temp() As String = QueryString("CALC:FSIM:BAL:TOP:SSB:PPOR?").Split(",")
        BalancedMode = New SESEBalPortTopology(CInt(temp(0)), CInt(temp(1)), CInt(temp(2)), CInt(temp(3)))
    End Sub

    ''' <summary>
    ''' Defines the measurement, shows it in its window and sets its display format. A mixed-mode
    ''' parameter is defined on the plain DummyTrace first and then made balanced for the trace's
    ''' topology, because the balanced commands act on the selected measurement. Returns
    ''' NoMeasurementNameSpecified or NoMeasurementParameterSpecified before anything is sent, and
    ''' BadRegExMatch when a mixed-mode trace's DummyTrace is not a plain S-parameter.
    ''' </summary>
    Public Function AddTrace(ByVal singleTrace As Trace) As VNAErrors Implements IAgilentVNA.AddTrace

        If singleTrace.MeasurementName = "" Then Return VNAErrors.NoMeasurementNameSpecified
        If singleTrace.Parameter = "" Then Return VNAErrors.NoMeasurementParameterSpecified

        Dim definedParameter As String = If(singleTrace.Parameter Like "[sS]##", singleTrace.Parameter, singleTrace.DummyTrace)
        If Not definedParameter Like "[sS]##" Then Return VNAErrors.BadRegExMatch
        Write("CALC:PAR:DEF '" & singleTrace.MeasurementName & "' , " & definedParameter)
        Write("CALC:PAR:SEL '" & singleTrace.MeasurementName & "'")
        If definedParameter <> singleTrace.Parameter Then
            Write("CALC:FSIM:BAL:PAR:STAT ON")
            Select Case singleTrace.BalancedMode
                Case BalancedMode.BalancedBalanced
                    Write("CALC:FSIM:BAL:PAR:BBAL:DEF " & singleTrace.Parameter)
                Case BalancedMode.SingleEndedBalanced
                    Write("CALC:FSIM:BAL:PAR:SBAL:DEF " & singleTrace.Parameter)
                Case BalancedMode.SingleSingleBalanced
                    Write("CALC:FSIM:BAL:PAR:SSB:DEF " & singleTrace.Parameter)
            End Select
        End If

        If singleTrace.TraceIsVisible Then
            ' The measurement's 1-based place in the catalog is its trace number in the window.
            Dim catalog() As String = ReadTraceCatalog()
            Dim traceNumber As Integer
            For traceNumber = 1 To catalog.Length
                If catalog(traceNumber - 1).StartsWith(singleTrace.MeasurementName & ",") Then Exit For
            Next
            Write("DISP:WIND" & singleTrace.Window & ":STAT ON")
            Write("DISP:WIND" & singleTrace.Window & ":TRAC" & traceNumber & ":FEED '" & singleTrace.MeasurementName & "'")
        End If
        SelectedTraceDisplayFormat = singleTrace.DisplayFormat

        Return VNAErrors.NoError

    End Function

    Public Function SelectTrace(ByVal singleTrace As Trace) As VNAErrors Implements IAgilentVNA.SelectTrace

        Dim temp() As String
        ' Outer quotes and apostrophes are stripped from the whole reply, and each token is
        ' stripped of quotes again. Names and parameter tokens alike are then compared exactly
        ' with MeasurementName.
        temp = Me.QueryString("CALC:PAR:CAT?").Trim.Trim("""").Trim("'").Split(",")
        For j = 0 To temp.Length - 1
            If (temp(j).Trim("""") = singleTrace.MeasurementName) Then
                ' Selection is sent only after the name is confirmed, so an unknown name never
                ' reaches the instrument and yields MeasurementNameNotFoundOnVNA instead.
                Write("CALC:PAR:SEL '" & singleTrace.MeasurementName & "'")
                Return VNAErrors.NoError
            End If
        Next

        Return VNAErrors.MeasurementNameNotFoundOnVNA

    End Function

    Public Sub ClearTraces() Implements IAgilentVNA.ClearTraces
        Write("CALC:PAR:DEL:ALL")
    End Sub

    Public Function get_ID(ByRef ID_info() As String) As String
        Write("*IDN?")
        ' The query is written and read separately with a fixed three-second wait, unlike
        ' VNAIdentification, which uses a single query call.
        Thread.Sleep(3000)
        Dim Rx As String
        Rx = ReadString()
        ID_info = Rx.Split(",")
        Return Rx
    End Function

    Public Function DeleteAllTrace() As VNAErrors
        Write("CALC:PAR:DEL:ALL")
        Return VNAErrors.NoError
    End Function

    Public Function DeleteSingleTrace(ByVal singleTrace As Trace) As VNAErrors
        Dim catalog() As String = ReadTraceCatalog()
        For i = 0 To catalog.Length - 1
            ' Each entry is "name,parameter"; only an entry whose name field is the whole requested
            ' name counts as found.
            If (catalog(i).StartsWith(singleTrace.MeasurementName & ",")) Then
                Write("CALC:PAR:DEL '" & singleTrace.MeasurementName & "'")
                Return VNAErrors.NoError
            End If
        Next

        Return VNAErrors.MeasurementNameNotFoundOnVNA
    End Function


    Public Sub TriggerSweep(ByVal numberOfSweeps As Integer) Implements IAgilentVNA.TriggerSweep
        Dim tempAvg As Boolean
        Dim sweepComplete As Boolean
        Dim temp As Byte

        ' Exits before touching averaging or triggering when ReadTraceCatalog returns its "NO
        ' CATALOG" element.
        If ReadTraceCatalog.Contains("NO CATALOG") Then Exit Sub        ' No traces on VNA

        Write("SENS:AVER:CLE")          ' Clear Average
        tempAvg = False

        ' Clamps the count to 1..2,000,000, e.g. 0 becomes 1 and 3,000,000 becomes 2,000,000.
        If numberOfSweeps < 1 Then
            numberOfSweeps = 1
        ElseIf numberOfSweeps > 2000000 Then
            numberOfSweeps = 2000000
        End If

        ' Continuous sweeping is turned off so that each single-sweep command below gives one
        ' sweep that can be waited on.
        Write("INIT:CONT Off")          ' Turn continuos to od to be able to sweep one by one
        Write("TRIG:SOUR IMM")          ' Change trigger to immediate

        Dim Reg As Byte
        Reg = QueryString("STAT:OPER:DEV?")        ' Get STATUS(Bit) V5062B1(0,8)=Trigger,Average = 16, Sweep in progress = 8;V5062B1(2,7)=Trigger, Average=16, Sweep=2 

        For i = 1 To numberOfSweeps
            sweepComplete = False
            ' Each pass requests one sweep, then polls the device status every 20 ms until bit 4
            ' (16) is set. The reply string is converted implicitly to Byte.
            Write("SENS:SWE:MODE SING")
            While sweepComplete = False
                System.Threading.Thread.Sleep(20)
                temp = QueryString("STAT:OPER:DEV?")
                If (temp And 16) = 16 Then          ' COMPLETE
                    sweepComplete = True
                End If
                ' DoEvents keeps the Windows Forms message loop running during the poll. The UI
                ' stays responsive, but event handlers can run in the middle of this method.
                System.Windows.Forms.Application.DoEvents()
            End While
        Next

    End Sub

    Public Sub RestartAverage()
        Write("SENS:AVER:CLE")
    End Sub

    Public Function SetSxxMeasurement(ByVal measurement As String, Optional ByVal SweepType As String = "LIN")
        ' The same text serves as measurement name and as parameter. For example, "S21" defines a
        ' measurement named S21 that measures S21, selects it and feeds it to window 1, trace 1.
        Write("CALC:PAR:DEF '" & measurement & "' , " & measurement)
        Write("CALC:PAR:SEL '" & measurement & "'")
        Write("DISP:WIND1:TRAC1:FEED '" & measurement & "'")
        Write("SENSe:SWEep:TYPE " & SweepType)

        Return VNAErrors.NoError
    End Function

    Public Function SmoothingON(ByVal Percent As String) As Object
        ' Both smoothing methods return the VNAErrors value boxed as Object.
        Write("CALC:SMO:STAT ON")

        Return VNAErrors.NoError
    End Function
    Public Function SmoothingOFF() As Object
        Write("CALC:SMO:STAT OFF")

        Return VNAErrors.NoError
    End Function

    Public Function get_Sweep(ByRef Fstart As Double, ByRef Fstop As Double, ByRef IFBW As Integer, ByRef SweepType As String, ByRef Z0 As Double) As VNAErrors


        ' Start, stop and bandwidth are read through the property getters, so each one is a
        ' separate instrument query.
        Fstart = StartFrequency
        Fstop = StopFrequency
        IFBW = IFBandwidth
        SweepType = QueryString("SENS:SWE:TYPE?").Trim()
        Z0 = QueryString("SENSe:CORRection:IMPedance:INPut:MAGNitude?")

        Return VNAErrors.NoError

    End Function

    Public Function GetTraceData(ByVal singleTrace As Trace, ByVal saveName As String, ByRef singleWaveform As Waveform, Optional ByVal transfer As TransferFormat = TransferFormat.Real32) As VNAErrors Implements IAgilentVNA.GetTraceData
        Dim FSTart As Double, FStop As Double, Pts As Double, TransferMode As IEEEBinaryType

        ' Binary replies are decoded as 4-byte IEEE floats, which matches the REAL,32 format set
        ' below for every non-ASCII transfer.
        TransferMode = IEEEBinaryType.BinaryType_R4

        FSTart = StartFrequency
        FStop = StopFrequency
        Pts = NumberOfPoints
        ' X-axis spacing: 1 GHz to 3 GHz over 201 points gives (3e9 - 1e9) / 200 = 10 MHz. With
        ' one point the divisor is zero, so Double arithmetic yields Infinity or NaN instead of
        ' throwing.
        Dim deltaF = (FStop - FSTart) / (Pts - 1)

        Dim Response As VNAErrors

        Select Case transfer
            Case TransferFormat.ASCII
                Write("FORM:DATA ASC,0")
            Case Else
                Write("FORM:DATA REAL,32")
        End Select

        ' Triggers one sweep with continuous mode off and waits on *OPC?, so the data read
        ' afterwards comes from a completed sweep. The reply itself is discarded.
        Write("INITiate:CONTinuous OFF")
        Write("INITiate:IMMediate")
        QueryString("*OPC?")
        System.Threading.Thread.Sleep(1000)
        ' If selection fails the method returns here, after continuous triggering is turned back on.
        Response = SelectTrace(singleTrace)
        If Response <> VNAErrors.NoError Then
            Write("INITiate:CONTinuous ON")
            Return Response
        End If

        Dim sData(-1) As Double
        If transfer = TransferFormat.ASCII Then

            ' SDATA holds complex data interleaved as real, imaginary for each point. In ASCII,
            ' every field is parsed, and any field that fails aborts with
            ' AsciiToDoubleConversionFailed after continuous triggering is turned back on.
            Dim tempString() As String = QueryString("CALC:DATA? SDATA").Split(",")
            ReDim sData(tempString.Length - 1)
            For j = 0 To tempString.Length - 1
                If Not Double.TryParse(tempString(j), sData(j)) Then Write("INITiate:CONTinuous ON") : Return VNAErrors.AsciiToDoubleConversionFailed
            Next
        Else
            sData = Me.QueryBinary("CALC:DATA? SDATA", TransferMode)
        End If
        ' Pairs of values become points, e.g. 402 values give 201 points.
        Dim arrayLength As Integer = sData.Length \ 2
        Dim YdataReal(arrayLength - 1) As Double
        Dim YdataImag(0) As Double
        Dim hasImaginary As Boolean = True
        ' The imaginary part counts as absent only when both the first and the last imaginary
        ' values are exactly zero. Otherwise the imaginary array is resized to match the real one.
        If (sData(1) = 0 AndAlso sData(sData.Length - 1) = 0) Then
            hasImaginary = False
        Else
            ReDim YdataImag(arrayLength - 1)
        End If


        ' index starts at 1, so point index-1 takes its real part from sData(2*index-2) and its
        ' imaginary part from sData(2*index-1). Point 0 reads elements 0 and 1.
        For index = 1 To YdataReal.Length
            YdataReal(index - 1) = sData(2 * index - 2)
            If hasImaginary Then
                YdataImag(index - 1) = sData(2 * index - 1)
            End If

        Next

        If hasImaginary Then
            ' The Y data is labelled with saveName, a space and the measurement name. The X axis
            ' starts at the start frequency with the spacing computed above, in the trace's own
            ' units.
            singleWaveform = New Waveform(New XData(singleTrace.xUnits, FSTart, deltaF), New YData(saveName & " " & singleTrace.MeasurementName, singleTrace.yPrimaryUnits, YdataReal, singleTrace.ySecondaryUnits, YdataImag))
        Else
            singleWaveform = New Waveform(New XData(singleTrace.xUnits, FSTart, deltaF), New YData(saveName & " " & singleTrace.MeasurementName, singleTrace.yPrimaryUnits, YdataReal))
        End If
        ' Continuous sweeping is restored here, as on the early returns.
        Write("INITiate:CONTinuous ON")

        Return VNAErrors.NoError

    End Function

    Public Function GetSParameters(ByVal portList() As Integer, ByRef sParameters As WaveformCollection, Optional ByVal transfer As TransferFormat = TransferFormat.Real32) As VNAErrors Implements IAgilentVNA.GetSParameters
        ' The collection is cleared first, so it must already exist. On any later return it is
        ' left empty or only partly filled.
        sParameters.Clear()
        Dim catalog As String = Me.QueryString("calculate1:DATA:CALL:CATalog?")
        Dim arrayOfTraces() As String = catalog.Trim().Trim("'"c, """"c).Split({","c}, StringSplitOptions.RemoveEmptyEntries) ' Assumes there already is a trace called S11 in the instrument'

        ' Forces 32-bit binary output to match the R4 decoding of ReadBinary below, whatever the
        ' transfer argument says.
        Write("FORMAT:DATA REAL,32")
        Dim Pts As Integer
        Pts = Me.NumberOfPoints
        Write("INITiate:CONTinuous OFF")
        Write("INITiate:IMMediate")
        Me.QueryString("*OPC?")
        System.Threading.Thread.Sleep(1000)


        Dim VNA_SData(-1) As Double       ' Original array to hold both Real and Imaginary data

        ' The CALL query asks for the data of every measurement in the channel as one block, in
        ' the order of the catalog above. It is written, then read separately as binary.
        Write("CALC:DATA:CALL? SDATA")
        VNA_SData = Me.ReadBinary(IEEEBinaryType.BinaryType_R4)

        Write("INITiate:CONTinuous ON")

        ' Continuous mode is restored before this check, so even a missing block leaves the
        ' instrument sweeping.
        If VNA_SData Is Nothing Then
            Return VNAErrors.MeasurementNameNotFoundOnVNA
        End If

        Dim TracesNeeded As String = ""
        Dim TracesNames As String = ""
        ' Builds every ordered port pair. Ports {1,2} give S1_1, S1_2, S2_1, S2_2 in that order,
        ' with the outer port first, and the waveforms follow this order.
        For x = 0 To portList.Length - 1
            For y = 0 To portList.Length - 1
                TracesNeeded = TracesNeeded & "S" & portList(x) & portList(y) & ","
                TracesNames = TracesNames & "S" & portList(x) & "_" & portList(y) & ","
            Next
        Next

        TracesNeeded = TracesNeeded.TrimEnd(",")      ' Names of traces to be used to get S-parameters from vector network analyzer e.g S21,S11
        TracesNames = TracesNames.TrimEnd(",")        ' Names of traces to be used e.g S11
        Dim sParameterNames() As String = TracesNames.Split(",")    ' Array to hold trace names
        Dim needed() As String = TracesNeeded.Split(","c)

        For stringIndex = 1 To sParameterNames.Length
            Dim DataSortedReal(Pts - 1), DataSortedImag(Pts - 1) As Double      ' Holds final sareparamters as seperated Real and imaginary data.

            ' After the stimulus block, each parameter of the catalog has Pts real values, then Pts
            ' imaginary values. With 201 points, the parameter at catalog place 0 has its real part
            ' in elements 201..401 and its imaginary part in 402..602; the next starts at 603.
            Dim block As Integer = Array.IndexOf(arrayOfTraces, needed(stringIndex - 1))
            If block < 0 Then Return VNAErrors.MeasurementNameNotFoundOnVNA
            Array.Copy(VNA_SData, Pts * (((block * 2) + 1)), DataSortedReal, 0, (Pts))
            Array.Copy(VNA_SData, Pts * ((block + 1) * 2), DataSortedImag, 0, (Pts))


            Dim DeltaF As Double
            ' Recomputed on every pass, which queries the start and stop frequency from the
            ' instrument each time.
            DeltaF = (StopFrequency - StartFrequency) / (Pts - 1)

            ' Both axis values are divided by 1e9 so the X axis is in GHz, e.g. a 10 MHz step
            ' becomes 0.01.
            sParameters.Add(New Waveform(New XData("GHz", StartFrequency / 1000000000, DeltaF / 1000000000), New YData(sParameterNames(stringIndex - 1), "Real", DataSortedReal, "Imag", DataSortedImag)))

        Next

        Return VNAErrors.NoError

    End Function

    Public Function ReadFileCatalog(ByVal VNADirectory As String) As String()               'Reads the file catalog of the instrument and returns an array of strings

        ' The directory is wrapped in single quotes. The raw reply is split on commas without
        ' removing quotes or trimming.
        Return Me.QueryString("MMEM:CAT? '" & VNADirectory & "'").Split(",")

    End Function

    Public Function ReadTraceCatalog() As String()
        ' The extended catalog reply is unquoted, and only its first line is kept.
        Dim tempData() As String = QueryString("CALC:PAR:CAT:EXT?").Trim(""""c).Split(ControlChars.Lf)
        Dim catalog() As String = tempData(0).Trim(""""c).Split(",")   'assumes this QueryString will never contain multiple lines
        ' Entries come as name,parameter pairs, so the result has half as many slots.
        ' "CH1_S11_1,S11,CH1_S21_2,S21" becomes {"CH1_S11_1,S11", "CH1_S21_2,S21"}.
        Dim result(CInt(catalog.Length / 2) - 1) As String
        Dim nextIndex As Integer = 0
        ' The instrument's "NO CATALOG" reply is passed on as a one-element array, which
        ' TriggerSweep tests for.
        If catalog(0).Contains("NO CATALOG") Then
            Return {"NO CATALOG"}
        End If
        For J = 0 To catalog.Length - 1 Step 2
            result(nextIndex) = catalog(J) & "," & catalog(J + 1)
            nextIndex += 1
        Next
        Return result
    End Function

    ''' <summary>
    ''' Runs the guided calibration with the ECal module on the ports to calibrate, showing each
    ''' step to the user, saves it and gives the new calibration set the name fileName, deleting a
    ''' set that had that name. folderPath is not used: the set stays on the instrument.
    ''' </summary>
    Public Function RunECalibration(ByVal folderPath As String, ByVal fileName As String, ByVal portsToCalibrate() As Integer) As VNAErrors
        fileName = fileName.TrimEnd(".")
        If Regex.IsMatch(fileName, "^\w+") = False OrElse fileName.Length > 255 Then
            Return VNAErrors.InvalidCalibrationName
        End If

        ' The module reports at least ten comma fields: its name after the colon of the first, its
        ' ports in the third and the connector of each port after the colon of the fourth on. A
        ' module with fewer ports than are calibrated serves them in turn (1,2,1,2).
        Dim eCalInfo() As String = QueryString("SENS:CORR:COLL:CKIT:INF? ECAL1").Trim(ControlChars.Quote).Split(",")
        If eCalInfo.Length < 10 Then Return VNAErrors.ECalErrorECalNotConnected
        Dim eCalName As String = eCalInfo(0).Split(":")(1).Trim()
        Dim eCalPorts As Integer = eCalInfo(2).Trim().Split(":")(1).Trim().Split(" ").Length
        Dim thruPorts As String = ""
        For p As Integer = 0 To portsToCalibrate.Length - 1
            Write("SENS:CORR:COLL:GUID:CONN:PORT" & portsToCalibrate(p) & " '" & eCalInfo(3 + p Mod eCalPorts).Split(":")(1) & "'")
            Write("SENS:CORR:COLL:GUID:CKIT:PORT" & portsToCalibrate(p) & " '" & eCalName & " ECal'")
            If p > 0 Then thruPorts &= "," & portsToCalibrate(0) & "," & portsToCalibrate(p)
        Next
        ' Thru connections run from the first port to each of the others.
        Write("SENS:CORR:COLL:GUID:THRU:PORTS " & thruPorts.TrimStart(","))

        Write("SENS:CORR:COLL:GUID:INIT")
        Dim numberTotalSteps As Integer = CInt(QueryDouble("SENS:CORR:COLL:GUID:STEPS?"))
        For stepNumber As Integer = 1 To numberTotalSteps
            ' Cancel in the step's message box stops the calibration.
            If MsgBox(QueryString("SENS:CORR:COLL:GUID:DESC? " & stepNumber), MsgBoxStyle.OkCancel, "E Calibration Step " & stepNumber & " of " & numberTotalSteps) = MsgBoxResult.Cancel Then
                Return VNAErrors.ECalVNAPortNotConnected
            End If
            ' Reading *ESR? clears the event status register, so the wait below sees only this
            ' step's *OPC, polled every 500 ms.
            QueryString("*ESR?")
            Write("SENS:CORR:COLL:GUID:ACQ STAN" & stepNumber & ", ASYN")
            Write("*OPC")
            Do
                Thread.Sleep(500)
            Loop While CByte(QueryString("*ESR?")) = 0
        Next

        Write("SENS:CORR:COLL:GUID:SAVE 1")
        ' A set that already has the name is deleted by the GUID at its place in the catalog.
        Dim calibrationCatalog() As String = QueryString("SENS:CORR:CSET:CAT? NAME").Replace(ControlChars.Quote, "").Trim().Split(",")
        Dim existing As Integer = Array.IndexOf(calibrationCatalog, fileName)
        If existing >= 0 Then
            Write("SENS:CORR:CSET:DEL '" & QueryString("SENS:CORR:CSET:CAT? GUID").Replace(ControlChars.Quote, "").Trim().Split(",")(existing) & "'")
        End If
        Write("SENS:CORR:CSET:NAME '" & fileName & "'")
        Return VNAErrors.NoError
    End Function

    Public Sub AbortECalibration()
        Write("SENS:CORR:COLL:GUID:ABOR")
    End Sub

    Public Function ReadCalibrationCatalog() As String()

        ' Unlike LoadCalibration, this returns the raw split reply with any quotes and whitespace
        ' still on the names.
        Return (QueryString("SENS:CORR:CSET:CAT? Name").Split(","))

    End Function

    Public Property DefaultSaveLocation As String
        Get
            Return mDefaultSaveLocation
        End Get
        Set(value As String)
            mDefaultSaveLocation = value
        End Set
    End Property

    Public ReadOnly Property FirmwareRevision As String
        Get
            ' Takes the fourth comma-separated field of the identification reply. A reply with
            ' fewer than four fields throws IndexOutOfRangeException.
            Return Me.VNAIdentification.Split(",")(3)
        End Get
    End Property

    Public ReadOnly Property CorrectionEnabled As Boolean
        Get
            ' The reply is converted implicitly from String to Boolean, so "1" gives True and "0"
            ' gives False.
            Return QueryString("SENS:CORR:STAT?")
        End Get
    End Property

    Public Overloads Property CurrentTopologyMode As BalancedMode
        Get
            ' Modes are matched by substring. An unrecognized reply returns Nothing, which for an
            ' enum is its zero value.
            Dim mode As String = QueryString("CALC:FSIM:BAL:DEV?")
            If mode.Contains("BBAL") Then
                Return BalancedMode.BalancedBalanced
            ElseIf mode.Contains("SBAL") Then
                Return BalancedMode.SingleEndedBalanced
            ElseIf mode.Contains("SSB") Then
                Return BalancedMode.SingleSingleBalanced
            Else
                Return Nothing
            End If
        End Get

        Set(value As BalancedMode)
            ' Any value other than the three listed sends nothing.
            Select Case value
                Case BalancedMode.BalancedBalanced
                    Write("CALC:FSIM:BAL:DEV BBAL")
                Case BalancedMode.SingleEndedBalanced
                    Write("CALC:FSIM:BAL:DEV SBAL")
                Case BalancedMode.SingleSingleBalanced
                    Write("CALC:FSIM:BAL:DEV SSB")
            End Select
        End Set
    End Property

    Public Property StartFrequency As Double Implements IAgilentVNA.StartFrequency
        Get
            ' Each getter queries the instrument and each setter writes at once, so no frequency
            ' is cached in this object.
            Return QueryDouble("SENS:FREQ:STAR?")
        End Get
        Set(ByVal value As Double)
            Write("SENS:FREQ:STAR " & value.ToString(System.Globalization.CultureInfo.InvariantCulture))
        End Set
    End Property

    Public Property StopFrequency As Double Implements IAgilentVNA.StopFrequency
        Get
            Return QueryDouble("SENS:FREQ:STOP?")
        End Get
        Set(ByVal value As Double)
            Write("SENS:FREQ:STOP " & value.ToString(System.Globalization.CultureInfo.InvariantCulture))
        End Set
    End Property

    Public Property NumberOfPoints As Integer Implements IAgilentVNA.NumberOfPoints
        Get
            Return CInt(Me.QueryString("SENS:SWE:POIN?"))
        End Get
        Set(ByVal value As Integer)

            ' Clamped to 1..32001 before sending, e.g. 50000 becomes 32001.
            If value < 1 Then   ' If the value is less than 1
                value = 1
            ElseIf value > 32001 Then        'Max number of points
                value = 32001
            End If
            Write("SENS:SWE:POIN " & value)
        End Set
    End Property

    Public ReadOnly Property SelectedTraceXData As Double()
        Get
            ' Reads the X-axis values of the selected measurement as a binary block of 4-byte
            ' floats.
            Return Me.QueryBinary("CALC:X?", IEEEBinaryType.BinaryType_R4)
        End Get
    End Property

    Public ReadOnly Property SelectedTraceYData As Double()
        Get
            ' FDATA is the data in the current display format, unlike the complex SDATA that
            ' GetTraceData reads.
            Return Me.QueryBinary("CALC:DATA? FDATA", IEEEBinaryType.BinaryType_R4)
        End Get
    End Property

    Public Property IFBandwidth As Integer Implements IAgilentVNA.IFBandwidth
        Get
            ' The reply is converted implicitly to Integer, so an exponent form such as "1E+3"
            ' gives 1000.
            Return Me.QueryString("SENS:BWID?")
        End Get
        Set(value As Integer)

            'Sets the bandwidth of the vna (measurement is done on specified traces)
            'Minimum bandwidth value is 10, maximum value is 100,000.

            If value < 10 Then
                value = 10                      ' Min VNA BW
            ElseIf value > 100000 Then
                value = 100000                  ' Max VNA BW
            End If

            ' Sent after clamping to 10..100000, e.g. 5 becomes 10 and 250000 becomes 100000.
            Me.Write("SENS:BWID " & value)


        End Set
    End Property

    Public ReadOnly Property LoadedCalibration As String
        Get

            ' Returns the active set name exactly as the instrument replies.
            Return Me.QueryString("SENS:CORR:CSET:ACT? NAME")

        End Get
    End Property

    Public ReadOnly Property SelectedTraceName As String
        Get
            Return Me.QueryString("CALC:PAR:SEL?")
        End Get
    End Property

    Public Property SelectedTraceDisplayFormat As DisplayFormat
        Get
            Dim displayType As String = Me.QueryString("CALC:FORM?")
            ' Formats are matched by substring in this order. Any unrecognized reply falls back to
            ' LinMag.
            If displayType.Contains("MLOG") Then
                Return DisplayFormat.LogMag
            ElseIf displayType.Contains("MLIN") Then
                Return DisplayFormat.LinMag
            ElseIf displayType.Contains("GDEL") Then
                Return DisplayFormat.GroupDelay
            ElseIf displayType.Contains("IMAG") Then
                Return DisplayFormat.Imaginary
            ElseIf displayType.Contains("PHAS") Then
                Return DisplayFormat.Phase
            ElseIf displayType.Contains("POL") Then
                Return DisplayFormat.Polar
            ElseIf displayType.Contains("REAL") Then
                Return DisplayFormat.Real
            ElseIf displayType.Contains("SMIT") Then
                Return DisplayFormat.Smith
            ElseIf displayType.Contains("SWR") Then
                Return DisplayFormat.SWR
            ElseIf displayType.Contains("UPH") Then
                Return DisplayFormat.UnwrappedPhase
            Else
                Return DisplayFormat.LinMag
            End If
        End Get
        Set(ByVal value As DisplayFormat)

            ' Any value outside the ten listed cases sends nothing.
            Select Case value
                Case DisplayFormat.LinMag
                    Write("CALC:FORM MLIN")
                Case DisplayFormat.LogMag
                    Write("CALC:FORM MLOG")
                Case DisplayFormat.GroupDelay
                    Write("CALC:FORM GDEL")
                Case DisplayFormat.Imaginary
                    Write("CALC:FORM IMAG")
                Case DisplayFormat.Phase
                    Write("CALC:FORM PHAS")
                Case DisplayFormat.Polar
                    Write("CALC:FORM POL")
                Case DisplayFormat.Real
                    Write("CALC:FORM REAL")
                Case DisplayFormat.Smith
                    Write("CALC:FORM SMIT")
                Case DisplayFormat.SWR
                    Write("CALC:FORM SWR")
                Case DisplayFormat.UnwrappedPhase
                    Write("CALC:FORM UPH")
            End Select

        End Set
    End Property

    Public Property Averaging As Boolean
        Get
            Return CBool(Me.QueryString("SENS:AVER:STATE?"))
        End Get
        Set(value As Boolean)
            Write("SENS:AVER:STAT " & If(value, "ON", "OFF"))

        End Set
    End Property

    Public Property NumberAverages As Integer
        Get
            ' The Double reply is narrowed to Integer on return.
            Return QueryDouble("SENS:AVER:COUN?")
        End Get
        Set(value As Integer)
            ' Clamped to 1..65536, e.g. 0 becomes 1 and 70000 becomes 65536.
            If value < 1 Then           ' Set limits for averaging
                value = 1
            ElseIf value > 65536 Then
                value = 65536       'Maximum averages of the vna
            End If
            Write("SENS:AVER:COUN " & value)
        End Set
    End Property

    Public ReadOnly Property VNAIdentification As String Implements IAgilentVNA.VNAIdentification
        Get
            ' Every read sends a fresh identification query, and FirmwareRevision parses this
            ' reply.
            Return Me.QueryString("*IDN?")
        End Get
    End Property

    Public Property TraceDisplay As Boolean
        Get

            Return QueryString("DISP:ENAB?")

        End Get


        Set(ByVal value As Boolean)

            Write("DISP:ENAB " & If(value, "ON", "OFF"))

        End Set
    End Property

    Public WriteOnly Property EnableDisplay() As Boolean


        Set(ByVal value As Boolean)
            If value = True Then
                Write("DISP:ENAB ON")
            Else
                Write("DISP:ENAB OFF")
            End If


        End Set
    End Property

    ''' <summary>
    ''' These overrides only forward to the VISA base class, so the same members also satisfy the
    ''' IAgilentVNA interface.
    ''' </summary>
    Public Overrides Function QueryString(command As String) As String Implements IAgilentVNA.QueryString
        Return MyBase.QueryString(command)
    End Function

    Public Overrides Function QueryList(command As String, Optional ByVal separator As String = ",") As Double() Implements IAgilentVNA.QueryList
        Return MyBase.QueryList(command, separator)
    End Function

    Public Overrides Function ReadString() As String Implements IAgilentVNA.ReadString
        Return MyBase.ReadString()
    End Function

    Public Overrides Function ReadBinary(Optional Format As Ivi.Visa.Interop.IEEEBinaryType = Ivi.Visa.Interop.IEEEBinaryType.BinaryType_R4) As Double() Implements IAgilentVNA.ReadBinary
        Return MyBase.ReadBinary(Format)
    End Function

    Public Overrides Function ReadList(Optional separator As String = ",") As Double() Implements IAgilentVNA.ReadList
        Return MyBase.ReadList(separator)
    End Function

    Public Overrides Sub Write(DataString As String) Implements IAgilentVNA.Write
        MyBase.Write(DataString)
    End Sub

End Class
