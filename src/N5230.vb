Imports System.IO
Imports Ivi.Visa.Interop

''' <summary>
''' N5230 drives the analyzer only through the inherited Write, QueryString, QueryBinary and
''' ReadBinary calls. Every property getter sends a fresh query instead of caching, so reading
''' StartFrequency twice costs two bus round trips. Traces are identified by measurement name in the
''' instrument's parameter catalog. A trace therefore has to be created with AddTrace before
''' SelectTrace, GetTraceData or DeleteSingleTrace can find it.
''' </summary>
Public Class N5230
    Inherits VISA
    Implements IAgilentVNA
    ''' <summary>
    ''' Shared loop counter for LoadCalibration, DeleteSingleTrace, TriggerSweep and
    ''' RunECalibration. Because it is an instance field, each of those methods leaves it at its
    ''' last loop value.
    ''' </summary>
    Dim i As Integer
    ''' <summary>
    ''' Folder prefix used only by LoadState. LoadState strips trailing forward slashes from it,
    ''' then appends "/" and the file name.
    ''' </summary>
    Dim mDefaultSaveLocation As String = "C:\"
    ''' <summary>
    ''' The timeout default of 180 and the literal 2 are passed unchanged to the VISA base
    ''' constructor, which defines what they mean.
    ''' </summary>
    Sub New(ByVal deviceName As String, Optional ByVal timeout As Integer = 180)
        MyBase.New(deviceName, timeout, 2)
    End Sub
    ''' <summary>
    ''' Each assignment goes through a property setter that writes to the instrument. NumberOfPoints
    ''' is clamped to 1..32001 and IFBandwidth to 10..100000 before sending; start and stop are sent
    ''' exactly as given, start first.
    ''' </summary>
    Public Sub AcquisitionSetup(startFreq As Double, stopFreq As Double, numberPoints As Integer, IFBW As Integer) Implements IAgilentVNA.AcquisitionSetup
        StartFrequency = startFreq
        StopFrequency = stopFreq
        NumberOfPoints = numberPoints
        IFBandwidth = IFBW

    End Sub
    ''' <summary>
    ''' Sends the SCPI system preset. Afterwards, traces, topology and calibration selections made
    ''' through this class are whatever the instrument's preset state defines.
    ''' </summary>
    Public Sub PresetSystem() Implements IAgilentVNA.PresetSystem
        Write("SYST:PRES")
    End Sub
    ''' <summary>
    ''' Finds a calibration set by exact name in the instrument's cal set catalog and activates it.
    ''' On success it returns NoError; if no name matches it
    ''' returns CalibrationNotFound.
    ''' </summary>
    Public Function LoadCalibration(calibrationName As String) As VNAErrors Implements IAgilentVNA.LoadCalibration
        Dim traceCatalog() As String
        Dim cals() As String

        ' Trailing dots are dropped before comparing, so "MyCal." and "MyCal" both match a set
        ' named MyCal.
        calibrationName = calibrationName.TrimEnd(".")
        traceCatalog = ReadTraceCatalog()

        ' No trace is selected - clicking the calibration button in this instance only
        ' requires calibration, not setting up a trace and selecting it on screen
        If traceCatalog.Contains("NO CATALOG") Then
            ' Placeholder S11 trace in window 1, added through AddTrace and then made current with
            ' SelectTrace, so the activation command below has a measurement to act on.
            Dim placeholderTrace As New Trace("S11", "CalibrationTrace", "Hz", "dB", "deg", DisplayFormat.LogMag, "S11", "", True, 1, 1, BalancedMode.BalancedBalanced)
            AddTrace(placeholderTrace)
            SelectTrace(placeholderTrace)
        End If
        ' Quote characters are removed and the reply is split on commas, so each name can be
        ' compared exactly. A reply of "CalA","CalB" becomes {CalA, CalB}; a name that itself
        ' contains a comma can never match.
        cals = QueryString("SENS:CORR:CSET:CAT? NAME").Replace("""", "").Trim.Split(","c)

        For i = 0 To cals.Length - 1
            ' Exact, case-sensitive comparison; only the first match is activated.
            If cals(i) = calibrationName Then
                Write("SENS:CORR:CSET:ACT """ & calibrationName & """,1")
                Return VNAErrors.NoError
            End If
        Next
        Return VNAErrors.CalibrationNotFound
    End Function
    Public Sub LoadState(fileName As String)

        ' Only extensions containing .sta, .cal, .csa or .cst are loaded; any other file is
        ' ignored without an error code. Because the test is a substring test, "x.state"
        ' (extension ".state") also qualifies.
        Dim fileFormat As String = System.IO.Path.GetExtension(fileName)
        If fileFormat.Contains(".sta") Or fileFormat.Contains(".cal") Or fileFormat.Contains(".csa") Or fileFormat.Contains(".cst") Then
            ' The whole fileName, including any folder part, is appended after DefaultSaveLocation
            ' and a forward slash, and the path is sent in single quotes.
            Write("MMEM:LOAD '" & DefaultSaveLocation.TrimEnd("/") & "/" & fileName & "'")
        End If

    End Sub
    ''' <summary>
    ''' Unlike the other two overloads, this one deletes every measurement before switching the
    ''' device to balanced-balanced. The four ports go out in the order P1+, P1-, P2+, P2-, so
    ''' values 1,3,2,4 produce "...PPORts 1,3,2,4".
    ''' </summary>
    Public Sub SetPortTopology(ByVal BalancedMode As BalBalPortTopology)
        Write("CALC:PAR:DEL:ALL")
        Write("CALC:FSIM:BAL:DEVice BBALanced")
        Write("CALC:FSIM:BAL:TOPology:BBAL:PPORts " & BalancedMode.Port1Positive & "," & BalancedMode.Port1Negative & "," & BalancedMode.Port2Positive & "," & BalancedMode.Port2Negative)
    End Sub
    ''' <summary>
    ''' One single-ended port followed by one balanced pair, three values in total. Existing
    ''' measurements are left in place.
    ''' </summary>
    Public Sub SetPortTopology(ByVal BalancedMode As SEBalPortTopology)
        Write("CALC:FSIM:BAL:DEV SBAL")
        Write("CALC:FSIM:BAL:TOP:SBAL:PPOR " & BalancedMode.SinglePort1 & "," & BalancedMode.BalPort2Positive & "," & BalancedMode.BalPort2Negative)
    End Sub
    ''' <summary>
    ''' Two single-ended ports followed by one balanced pair, four values in total.
    ''' </summary>
    Public Sub SetPortTopology(ByVal BalancedMode As SESEBalPortTopology)
        Write("CALC:FSIM:BAL:DEV SSB")
        Write("CALC:FSIM:BAL:TOP:SSB:PPOR " & BalancedMode.SinglePort1 & "," & BalancedMode.SinglePort2 & "," & BalancedMode.BalPort3Positive & "," & BalancedMode.BalPort3Negative)
    End Sub
    Public Sub ReadPortTopology(ByRef BalancedMode As BalBalPortTopology)
        ' The reply is split on commas and each field is converted by position with CInt, so
        ' "+1,+3,+2,+4" yields 1,3,2,4. A reply with fewer fields, or one that is not numeric,
        ' throws.
        Dim portStr() As String = QueryString("CALC:FSIM:BAL:TOP:BBAL:PPOR?").Split(",")
        BalancedMode = New BalBalPortTopology(CInt(portStr(0)), CInt(portStr(1)), CInt(portStr(2)), CInt(portStr(3)))
    End Sub
    ''' <summary>
    ''' Its spelling differs from the other two readers, so callers reach it by this name rather
    ''' than through overload resolution.
    ''' </summary>
    Public Sub ReadPortToplogy(ByRef BalancedMode As SEBalPortTopology)
        Dim portStr() As String = QueryString("CALC:FSIM:BAL:TOP:SBAL:PPOR?").Split(",")
        BalancedMode = New SEBalPortTopology(CInt(portStr(0)), CInt(portStr(1)), CInt(portStr(2)))
    End Sub
    Public Sub ReadPortTopology(ByRef BalancedMode As SESEBalPortTopology)
        Dim portStr() As String = QueryString("CALC:FSIM:BAL:TOP:SSB:PPOR?").Split(",")
        BalancedMode = New SESEBalPortTopology(CInt(portStr(0)), CInt(portStr(1)), CInt(portStr(2)), CInt(portStr(3)))
    End Sub
    Public Function DeleteAllTrace() As VNAErrors
        ' Same instrument command as ClearTraces.
        Write("CALCulate:PARameter:DELete:ALL")
        Return VNAErrors.NoError
    End Function
    Public Function DeleteSingleTrace(singleTrace As Trace) As VNAErrors
        Dim traceCatalog() As String
        traceCatalog = ReadTraceCatalog()

        For i = 0 To traceCatalog.Length - 1
            ' Catalog entries have the form "name,parameter"; only the whole name field matches, so
            ' a name such as S11 is not found in an entry like "CH1_S11_1,S11".
            If traceCatalog(i).StartsWith(singleTrace.MeasurementName & ",") Then
                Write("CALC:PAR:DEL '" & singleTrace.MeasurementName & "'")
                Return VNAErrors.NoError
            End If
        Next
        Return VNAErrors.MeasurementNameNotFoundOnVNA
    End Function
    ''' <summary>
    ''' Validates the name and parameter, then defines the measurement in one of two ways: directly
    ''' for a plain S-parameter, or through a dummy physical parameter that is then redefined as a
    ''' balanced one. Next it finds the new measurement's catalog position, feeds it to a display
    ''' trace, and sets the display format. Finally it applies either a time-domain transform or an
    ''' equation. Each failure returns a specific VNAErrors value early; success returns NoError.
    ''' </summary>
    Public Function AddTrace(ByVal singleTrace As Trace) As VNAErrors Implements IAgilentVNA.AddTrace

        ' quotes holds the double quote, so measurement names in this method are sent double-quoted,
        ' while SelectTrace and the transform commands use single quotes.
        Dim quotes As String = ControlChars.Quote
        Dim traceCatalog() As String = ReadTraceCatalog()
        Dim catalogPosition, window As Integer

        For i As Integer = 0 To traceCatalog.Length - 1
            If traceCatalog.Contains(singleTrace.MeasurementName) Then
                Exit For
            End If
        Next
        ' VB string equality treats Nothing as "", so a Nothing name also returns
        ' NoMeasurementNameSpecified.
        If singleTrace.MeasurementName = "" Then
            Return VNAErrors.NoMeasurementNameSpecified
        End If
        If singleTrace.Parameter = "" Then
            Return VNAErrors.NoMeasurementParameterSpecified
        End If

        'Catch the user looking to use standard parameter definitions
        If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.Parameter, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") Then
            ' Reached for plain S-parameters such as "S21" or "s3_4", and for forms with one port
            ' number from 10 to 16, such as "S12_3" or "S3_14". "S10" does not match, because both
            ' digits of the short form must be 1 to 9. DEF:EXT creates the named measurement and
            ' SEL makes it current for the commands that follow.
            Write("CALC:PAR:DEF:EXT " & quotes & singleTrace.MeasurementName & quotes & "," & singleTrace.Parameter)
            Write("CALC:PAR:SEL " & quotes & singleTrace.MeasurementName & quotes)
        Else
            ' When Parameter fails the pattern for its mode, nothing is sent and BadRegExMatch is
            ' returned.
            Select Case singleTrace.BalancedMode
                Case BalancedMode.BalancedBalanced
                    'If trying to create Balanced-Balanced trace, check first if requested trace is mixed mode parameter
                    If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.Parameter, "^[sS][cCdD]{2}[12]{2}$") Then
                        'Need to create dummy trace before creating balanced measurement - dummy needed for correct naming of parameter
                        If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.DummyTrace, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") Then
                            ' Balanced-balanced parameters match S followed by two of C or D and
                            ' two of 1 or 2, for example "SDD21" or "scd12". The order matters:
                            ' define with the physical dummy, select, enable balanced parameters,
                            ' then redefine. A DummyTrace that fails the plain S-parameter pattern
                            ' returns BadRegExMatch.
                            Write("CALC:PAR:DEF:EXT " & quotes & singleTrace.MeasurementName & quotes & "," & singleTrace.DummyTrace)
                            Write("CALC:PAR:SEL " & quotes & singleTrace.MeasurementName & quotes)
                            Write("CALC:FSIM:BAL:PAR:STATe ON")
                            ' DEF acts on the measurement that SEL made current two lines above.
                            Write("CALC:FSIM:BAL:PAR:BBAL:DEF " & singleTrace.Parameter)
                        Else
                            Return VNAErrors.BadRegExMatch
                        End If
                    Else
                        Return VNAErrors.BadRegExMatch
                    End If
                Case BalancedMode.SingleEndedBalanced
                    '1, 5 and 6 port VNA  - SBAL mode requires single port or mixed mode
                    If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.Parameter, "^[sS]{3}11$|^[sS]{2}[cCdD]{1}12$|^[sS]{1}[dDcC]{1}[Ss]{1}21$|^[sS]{1}[cCdD]{2}22$") Then
                        'Need to create dummy trace before creating balanced measurement - dummy needed for correct naming of parameter
                        If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.DummyTrace, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") Then
                            ' Accepted single-ended/balanced forms are, for example, "SSS11",
                            ' "SSD12", "SDS21" and "SCD22". The dummy must again be a plain
                            ' S-parameter.
                            Write("CALC:PAR:DEF:EXT " & quotes & singleTrace.MeasurementName & quotes & "," & singleTrace.DummyTrace)
                            Write("CALC:PAR:SEL " & quotes & singleTrace.MeasurementName & quotes)
                            Write("CALC:FSIM:BAL:PAR:STATe ON")
                            Write("CALC:FSIM:BAL:PAR:SBAL:DEF " & singleTrace.Parameter)
                        Else
                            Return VNAErrors.BadRegExMatch
                        End If
                    Else
                        Return VNAErrors.BadRegExMatch
                    End If
                Case BalancedMode.SingleSingleBalanced
                    'SBAL mode requires single port or mixed mode parameter for 11 port VNA
                    If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.Parameter, "^[sS]{3}[12]{2}$|^[Ss]{2}[dDcC]{1}[12]{1}3$|^[Ss]{1}[dDcC]{1}[sS]{1}3[12]{1}$|^[Ss]{1}[cCdD]{2}33$") Then
                        'Need to create dummy trace before creating balanced measurement - dummy needed for correct naming of parameter
                        If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.DummyTrace, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") Then
                            ' Accepted forms are, for example, "SSS12", "SSC23", "SDS31" and
                            ' "SDD33"; the same dummy-then-redefine order applies.
                            Write("CALC:PAR:DEF:EXT " & quotes & singleTrace.MeasurementName & quotes & "," & singleTrace.DummyTrace)
                            Write("CALC:PAR:SEL " & quotes & singleTrace.MeasurementName & quotes)
                            Write("CALC:FSIM:BAL:PAR:STATe ON")
                            Write("CALC:FSIM:BAL:PAR:SSB:DEF " & singleTrace.Parameter)
                        Else
                            Return VNAErrors.BadRegExMatch
                        End If
                    Else
                        Return VNAErrors.BadRegExMatch
                    End If
            End Select
        End If

        Clear()
        ' The catalog is read again so the position of the newly defined measurement can be found.
        traceCatalog = ReadTraceCatalog()
        catalogPosition = 0

        ' catalogPosition is 1-based. For entries {"CH1_S11_1,S11", "MyTrace,S21"} and the name
        ' MyTrace, the loop exits at 2. If nothing matches, VB leaves the counter at traceCatalog.Length +
        ' 1. Appending the comma means the name must end right where the parameter field begins.
        For catalogPosition = 1 To traceCatalog.Length
            If traceCatalog(catalogPosition - 1).Contains(singleTrace.MeasurementName & ",") Then
                Exit For
            End If
        Next
        window = singleTrace.Window
        ' A window number outside 1..255 falls back to window 1; for example, 0 becomes 1.
        If singleTrace.Window < 1 Or singleTrace.Window > 255 Then
            window = 1
        End If
        If singleTrace.TraceIsVisible Then
            ' The window is switched on only if it reports 0. The measurement is then fed into the
            ' trace number equal to its catalog position. When TraceIsVisible is False, the
            ' measurement exists but is not displayed.
            If CInt(QueryString("DISP:WIND" & window & ":STAT?")) = 0 Then
                Write("DISP:WIND" & window & ":STAT ON")
            End If
            Write("DISP:WIND" & window & ":TRAC" & catalogPosition & ":FEED " & quotes & singleTrace.MeasurementName & quotes)
        End If
        ' Applied through the property setter to whichever measurement is currently selected,
        ' which is normally the one defined above.
        SelectedTraceDisplayFormat = singleTrace.DisplayFormat
        ' Transform and equation are mutually exclusive here: an Equation is applied only when
        ' Stimulus is None.
        If singleTrace.DefineTransform.Stimulus <> StimulusType.None Then

            Dim nop As Integer = NumberOfPoints
            Dim span As Double = QueryDouble("SENS:FREQ:SPAN?")
            ' This value is a time, (points - 1) / span in seconds. With 201
            ' points over a 1e9 Hz span it is 200/1e9 = 2e-7 s, so a requested start of -5e-7 s is
            ' clamped to -2e-7 s.
            Dim ambiguityTime As Double = (nop - 1) / span
            Dim transformStart As Double = singleTrace.DefineTransform.StartTime
            Dim transformStop As Double = singleTrace.DefineTransform.StopTime

            ' Clamp the transform times to within the ambiguity range
            If transformStart < -ambiguityTime Then
                transformStart = -ambiguityTime
            ElseIf transformStart > ambiguityTime Then
                transformStart = ambiguityTime
            End If

            If transformStop < -ambiguityTime Then
                transformStop = -ambiguityTime
            ElseIf transformStop > ambiguityTime Then
                transformStop = ambiguityTime
            End If

            ' min and max time increments
            Dim stepSize As Double
            ' Both limits scale inversely with span; for a 1e9 Hz span they are 0.45e-9 s and
            ' 1.48e-9 s.
            Dim minTime As Double = 0.45 / span
            Dim maxTime As Double = 1.48 / span
            ' The measurement is selected again by name, because the transform commands act on the
            ' selected measurement.
            Write("CALC:PAR:SEL '" & singleTrace.MeasurementName & "'")
            Write("CALC:TRAN:TIME:STAT ON")
            Write("CALC:TRAN:TIME:START " & transformStart)
            Write("CALC:TRAN:TIME:STOP " & transformStop)
            Write("CALC:TRAN:COUP:PAR " & singleTrace.DefineTransform.Coupling)
            ' DefineTransform.Parameter is the step rise time in seconds. Zero skips the rise-time
            ' command. Any other value is clamped into minTime..maxTime: with a 1e9 Hz span, a
            ' value of 1e-8 becomes 1.48e-9.
            stepSize = singleTrace.DefineTransform.Parameter
            ' stepsize clamped between min and max
            If stepSize <> 0 Then
                If stepSize < minTime Then
                    stepSize = minTime
                ElseIf stepSize > maxTime Then
                    stepSize = maxTime
                End If
                Write("CALC:TRAN:TIME:STEP:RTIM " & stepSize)
            End If
            Write("CALC:TRAN:TIME:MARK:MODE AUTO")
            Write("CALC:TRAN:TIME:STIM STEP")
            ' FEET and INCHES map to their own units; every other value gives meters.
            Select Case singleTrace.DefineTransform.DistanceUnit
                Case DistanceToTimeUnits.FEET
                    Write("CALC:TRAN:TIME:MARK:UNIT FEET")
                Case DistanceToTimeUnits.INCHES
                    Write("CALC:TRAN:TIME:MARK:UNIT INCH")
                Case Else
                    Write("CALC:TRAN:TIME:MARK:UNIT METR")
            End Select
        ElseIf singleTrace.Equation <> "" Then
            Write("CALC:PAR:SEL '" & singleTrace.MeasurementName & "'")
            ' The equation text is wrapped in double quotes, so any double quote inside it ends
            ' the string early.
            Write("CALC:EQU:TEXT " & quotes & singleTrace.Equation & quotes)
            ' The reply is converted implicitly from String to Boolean. Numeric text such as 1 or
            ' 0 becomes True or False; non-numeric text throws InvalidCastException.
            Dim isValid As Boolean = QueryString("CALC:EQU:VAL?")
            If isValid Then
                Write("CALC:EQU:STAT 1")
            Else
                ' An invalid equation is switched off and reported, but the measurement defined
                ' above stays on the instrument.
                Write("CALC:EQU:STAT 0")
                Return VNAErrors.InvalidEquationString
            End If
        End If
        Return VNAErrors.NoError
    End Function
    Public Function get_Sweep(ByRef Fstart As Double, ByRef Fstop As Double, ByRef NumPoints As Integer, ByRef IFBW As Integer, ByRef SweepType As String, ByRef Z0 As Double) As VNAErrors
        ' Each of the four values comes from a property getter, so each is a separate instrument
        ' query. Z0 is converted with CDbl, which throws on a non-numeric reply.
        Fstart = StartFrequency
        Fstop = StopFrequency
        NumPoints = NumberOfPoints
        IFBW = IFBandwidth
        SweepType = QueryString("SENS:SWE:TYPE?").Trim
        Z0 = CDbl(QueryString("SENSe:CORRection:IMPedance:INPut:MAGNitude?"))
        Return VNAErrors.NoError
    End Function
    Public Function SelectTrace(ByVal singleTrace As Trace) As VNAErrors Implements IAgilentVNA.SelectTrace
        ' The reply is one quoted list of name,parameter pairs; the outer quotes are trimmed and
        ' the list is split on commas. Every element, names and parameters alike, is compared. So
        ' "CH1_S11_1,S11" becomes {CH1_S11_1, S11}, and a trace named S11 would match the
        ' parameter field.
        Dim outputString() = QueryString("CALC:PAR:CAT?").Trim.Trim("""").Trim("'").Split(",")

        Dim nameCounter As Integer

        For nameCounter = 0 To (outputString.Length - 1)
            If outputString(nameCounter).Trim(""""c) = singleTrace.MeasurementName Then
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
        ' Write and read are split, with a fixed 3-second pause between them. The full reply is
        ' returned, and its comma fields are also returned through ID_info; four fields give a
        ' four-element array.
        Write("*IDN?")
        System.Threading.Thread.Sleep(3000)
        Dim results As String = ReadString()
        ID_info = results.Split(",")
        Return results
    End Function
    ''' <summary>
    ''' Blocks the caller until every requested sweep has completed. DoEvents keeps a Windows Forms
    ''' UI responsive while it waits. The instrument is left with continuous sweep off and the
    ''' immediate (internal) trigger source selected.
    ''' </summary>
    Public Sub TriggerSweep(numberOfSweeps As Integer) Implements IAgilentVNA.TriggerSweep

        'Exit if there are no active traces on the vna
        If ReadTraceCatalog().Contains("NO CATALOG") Then
            Exit Sub
        End If

        Dim initialStatus As Byte
        Dim status As Byte = 0

        ' Averaging is restarted so the result averages only the sweeps triggered here.
        Write("SENS:AVER:CLE")

        'If the requested sweep is greater than one, set single sweep mode and poll the hardware
        'for "sweep done" status. Then restart the next sweep. Process is repeated for each sweep request
        If numberOfSweeps < 1 Then
            ' The count is clamped to 1..2,000,000; 0 or a negative count still runs one sweep.
            numberOfSweeps = 1
        ElseIf numberOfSweeps > 2000000 Then
            numberOfSweeps = 2000000
        End If

        Write("INIT:CONT Off")
        Write("TRIG:SOUR IMM")
        ' This read happens before the loop. Under SCPI, reading an event register clears it, so
        ' bits left over from earlier activity do not end the first poll.
        initialStatus = QueryString("STAT:OPER:DEV?")

        For i = 1 To numberOfSweeps
            Dim sweepDone As Boolean = False
            Write("SENS:SWE:MODE SING")

            Do While (sweepDone = False)
                System.Threading.Thread.Sleep(20)
                ' The reply is converted to Byte, so a non-numeric reply or a value above 255
                ' throws. Polling runs every 20 ms with no timeout.
                status = QueryString("STAT:OPER:DEV?")
                ' Only bit 4 (16) is tested, so a reading of 18 (16 plus another bit) also counts
                ' as done.
                If (status And 16) = 16 Then sweepDone = True
                Windows.Forms.Application.DoEvents()
            Loop

        Next i
    End Sub
    Public Sub RestartAverage()
        ' Same averaging restart that TriggerSweep performs before its sweeps.
        Write("SENS:AVER:CLE")

    End Sub
    ''' <summary>
    ''' The measurement is named after its own parameter, so "S21" creates a measurement named S21,
    ''' shown in window 1, trace 1. There is no validation. Declared without a return type, the
    ''' function returns Object boxing NoError.
    ''' </summary>
    Public Function SetSxxMeasurement(ByVal measurement As String, Optional ByVal SweepType As String = "LIN")
        Write("SENS:SWE:TYPE " & SweepType)

        Write("CALC:PAR:DEF " & measurement & ", " & measurement)
        Write("DISP:WIND1:TRACE1:FEED '" & measurement & "'")

        Return VNAErrors.NoError


    End Function
    ''' <summary>
    ''' Fixed sequence: continuous sweep on, balanced-balanced device on ports 1,3,2,4, and a
    ''' measurement named SDD21 created from a dummy S11. It is then redefined as the mixed-mode
    ''' SDD21 and fed to window 1, trace 3.
    ''' </summary>
    Public Function SetSDD() As VNAErrors
        Write("INITiate:CONTinuous ON")
        Write("CALC:FSIM:BAL:DEV BBAL")
        Write("CALC:FSIM:BAL:TOP:BBAL:PPOR +1,+3,+2,+4")
        Write("CALC:PAR:DEF:EXT ""SDD21"",S11")
        Write("CALC:PAR:SEL ""SDD21""")
        Write("CALC:FSIM:BAL:PAR:STATE ON")
        Write("CALC:FSIM:BAL:PAR:BBAL:DEF SDD21")
        Write("DISP:WIND1:TRAC3:FEED ""SDD21""")
        Return VNAErrors.NoError
    End Function

    Public Function SmoothingON(ByVal Percent As String)
        'This function applies smoothing at the percent rate specified
        Write("CALC:SMO ON")
        ' Percent is sent exactly as given, so "5" sends "CALC:SMO:APER 5".
        Write("CALC:SMO:APER " & Percent)
        Return VNAErrors.NoError
    End Function

    Public Function SmoothingOFF()
        ' SCPI keywords are case-insensitive, so this lowercase long form is accepted like the
        ' short forms used elsewhere.
        Write("calculate:smoothing:state off")
        Return VNAErrors.NoError
    End Function
    ''' <summary>
    ''' Sets the transfer format, runs one sweep to completion, selects the trace, reads corrected
    ''' data, splits interleaved values, and builds a Waveform whose x axis is in Hz. Continuous
    ''' sweep is switched back on, on the early returns too.
    ''' </summary>
    Public Function GetTraceData(ByVal singleTrace As Trace, ByVal saveName As String, ByRef singleWaveform As Waveform, Optional ByVal transfer As TransferFormat = TransferFormat.Real32) As VNAErrors Implements IAgilentVNA.GetTraceData
        Dim dataFormat As IEEEBinaryType = IEEEBinaryType.BinaryType_R4
        Dim temp As String
        Dim fStart As Double = StartFrequency
        Dim fStop As Double = StopFrequency
        Dim nop As Double = NumberOfPoints
        ' For 1e9 to 3e9 Hz with 201 points, deltaF is 2e9/200 = 1e7 Hz. With a single point the
        ' division is by zero, and the Double result is infinite or NaN rather than an exception.
        Dim deltaF As Double = (fStop - fStart) / (nop - 1)

        Select Case transfer
            Case = TransferFormat.ASCII
                Write("FORM:DATA ASC")
            Case Else
                Write("FORM:DATA REAL,32")
        End Select

        Write("INITiate:CONTinuous OFF")
        Write("INITiate:IMMediate")
        ' *OPC? replies only when the triggered sweep has completed; an extra one-second pause
        ' follows.
        temp = QueryString("*OPC?")
        System.Threading.Thread.Sleep(1000)

        Dim result As VNAErrors = SelectTrace(singleTrace)

        ' Any nonzero VNAErrors value from SelectTrace is passed back unchanged.
        If result <> VNAErrors.NoError Then Write("INITiate:CONTinuous ON") : Return result

        Dim outputData() As Double = {}

        If transfer = TransferFormat.ASCII Then
            ' The ASCII path reads by measurement name. One element that Double.TryParse cannot
            ' parse aborts the whole read with AsciiToDoubleConversionFailed.
            Dim temp2() As String = QueryString("CALCulate:Data:Trace? '" & singleTrace.MeasurementName & "', SDATa").Split(",")
            ReDim outputData(temp2.Length - 1)
            For i As Integer = 0 To temp2.Length - 1
                If Not Double.TryParse(temp2(i), outputData(i)) Then
                    Write("INITiate:CONTinuous ON")
                    Return VNAErrors.AsciiToDoubleConversionFailed
                End If
            Next
        Else
            ' Default to REAL, 32 binary transfer format
            outputData = QueryBinary("CALC1:DATA? SDATA", dataFormat)
        End If

        ' SDATA alternates real and imaginary values: r0,i0,r1,i1,... A 402-element reply
        ' therefore gives 201 points.
        Dim arraySizeHalved As Integer = outputData.Length \ 2
        Dim primaryData(arraySizeHalved - 1) As Double
        Dim secondaryData(0) As Double
        Dim dataIsComplex As Boolean = True

        ' Check if we've got complex data and flag condition
        If outputData(1) = 0.0 AndAlso outputData(outputData.Length - 1) = 0.0 Then
            dataIsComplex = False
        Else
            ReDim secondaryData(arraySizeHalved - 1)
        End If

        ' Copy over the data from the output string
        For index As Integer = 1 To primaryData.Length
            ' Point index 3 takes real element 4 and imaginary element 5.
            primaryData(index - 1) = outputData(index * 2 - 2)
            If dataIsComplex Then
                secondaryData(index - 1) = outputData(index * 2 - 1)
            End If
        Next

        If dataIsComplex Then
            ' The y label joins saveName and the measurement name with a space, for example "Run1
            ' S21".
            singleWaveform = New Waveform(New XData(singleTrace.xUnits, fStart, deltaF), New YData(saveName + " " + singleTrace.MeasurementName, singleTrace.yPrimaryUnits, primaryData, singleTrace.ySecondaryUnits, secondaryData))
        Else
            singleWaveform = New Waveform(New XData(singleTrace.xUnits, fStart, deltaF), New YData(saveName + " " + singleTrace.MeasurementName, singleTrace.yPrimaryUnits, primaryData))
        End If
        Write("INITiate:CONTinuous ON")

        Return VNAErrors.NoError
    End Function
    ''' <summary>
    ''' Sweeps once, reads every S-parameter of the channel in one 32-bit binary block, and splits
    ''' it into one complex Waveform per ordered port pair. The x axis is in GHz. sParameters must
    ''' already exist, because it is cleared first.
    ''' </summary>
    Public Function GetSParameters(ByVal portList() As Integer, ByRef sParameters As WaveformCollection, Optional transfer As TransferFormat = TransferFormat.Real32) As VNAErrors Implements IAgilentVNA.GetSParameters
        sParameters.Clear()
        Dim catalog As String = QueryString("CALCulate:DATA:CALL:CATalog?")
        Dim traceList() As String = catalog.Trim().Trim("'"c, """"c).Split(New Char() {","}, StringSplitOptions.RemoveEmptyEntries)
        ' 32-bit binary, matching the R4 read below.
        Write("FORMAT:DATA REAL,32")

        Dim nop As Integer = NumberOfPoints
        Write("INITiate:CONTinuous OFF")
        Write("INITiate:IMMediate")
        Dim temp As String = QueryString("*OPC?")
        System.Threading.Thread.Sleep(1000)
        Dim readArray() As Double = {}

        Write("CALC:DATA:CALL? SDATA")
        readArray = ReadBinary(Ivi.Visa.Interop.IEEEBinaryType.BinaryType_R4)
        ' Continuous sweep is restored before the read is checked, so a failed read still leaves
        ' the instrument sweeping.
        Write("INITiate:CONTinuous ON")
        If readArray Is Nothing Then
            Return VNAErrors.MeasurementNameNotFoundOnVNA
        End If

        Dim parameterList As String = ""
        Dim waveformNameList As String = ""

        ' Every ordered pair is built in row-major order: ports {1,2} give S1_1,S1_2,S2_1,S2_2,
        ' and each takes the data blocks of its parameter's place in the catalog.
        For i As Integer = 0 To portList.Length - 1
            For j As Integer = 0 To portList.Length - 1
                parameterList = parameterList & "S" & portList(i) & portList(j) & ","
                waveformNameList = waveformNameList & "S" & portList(i) & "_" & portList(j) & ","
            Next
        Next

        parameterList = parameterList.TrimEnd(",")
        waveformNameList = waveformNameList.TrimEnd(",")

        Dim waveformNames() As String = waveformNameList.Split(",")
        Dim parameterNames() As String = parameterList.Split(",")

        ' Copy real and imaginary data and build up waveforms in collection
        For indexj As Integer = 1 To waveformNames.Length

            Dim real(nop - 1) As Double
            Dim imag(nop - 1) As Double
            ' The layout assumed is one leading block of nop values, then a real block and an
            ' imaginary block for each parameter of the catalog. With nop = 201, the first parameter
            ' reads real from 201 and imag from 402, and the second from 603 and 804.
            Dim block As Integer = System.Array.IndexOf(traceList, parameterNames(indexj - 1))
            If block < 0 Then Return VNAErrors.MeasurementNameNotFoundOnVNA
            System.Array.Copy(readArray, nop * (block * 2 + 1), real, 0, nop)
            System.Array.Copy(readArray, nop * (block * 2 + 2), imag, 0, nop)
            ' Converted to GHz: 1e9..3e9 Hz with 201 points gives start 1.0 and step 0.01.
            Dim deltaF As Double = (StopFrequency - StartFrequency) / (nop - 1)
            sParameters.Add(New Waveform(New XData("GHz", StartFrequency / 1.0E+09, deltaF / 1.0E+09), _
        New YData(waveformNames(indexj - 1), "Real", real, "Imag", imag)))
        Next

        Return VNAErrors.NoError
    End Function
    Public Function ReadFileCatalog(ByVal VNADirectory As String) As String()
        ' The reply is split on commas as received, with no quote removal or trimming.
        Return QueryString("MMEM:CAT? '" & VNADirectory & "'").Split(","c)
    End Function
    Public Function ReadTraceCatalog() As String()

        ' Only the first line of the reply is used. Its fields are paired into "name,parameter"
        ' strings, so a reply of CH1_S11_1,S11,CH1_S21_2,S21 becomes {"CH1_S11_1,S11",
        ' "CH1_S21_2,S21"}.
        Dim cat As String = QueryString("CALC:PAR:CAT:EXT?").Trim(""""c)

        Dim catalog() As String = cat.Split(vbLf)

        Dim cataloginfo() As String = catalog(0).Trim(""""c).Split(","c)

        Dim exportValues(CInt(cataloginfo.Length / 2) - 1) As String
        Dim index As Integer = 0

        ' An empty catalog returns the single element "NO CATALOG", which TriggerSweep tests for.
        If cataloginfo(0).Contains("NO CATALOG") Then
            Return {"NO CATALOG"}
        Else

            For j As Integer = 0 To (cataloginfo.Length - 1) Step 2
                exportValues(index) = cataloginfo(j) & "," & cataloginfo(j + 1)
                index += 1
            Next
            Return exportValues
        End If

    End Function
    ''' <summary>
    ''' Runs a guided electronic calibration interactively. It reads the ECal module's connector
    ''' info, assigns connectors and kit to ports 1 to 4, and starts the guided sequence. Each step
    ''' is confirmed in a message box and then measured. The result is saved, replacing any existing
    ''' cal set of the same name. The outer While runs once, because userContinue is set after all
    ''' steps finish.
    ''' </summary>
    Public Function RunECalibration(ByVal folderPath As String, ByVal fileName As String, ByVal portsToCalibrate() As Integer) As VNAErrors
        Dim userContinue As Boolean = False
        Dim firstHalfPortArray(3) As String
        Dim calibrationSteps As Object
        Dim orientations As Integer()

        ' Ensure well formed cal file name
        fileName = fileName.TrimEnd(".")
        ' ^\w+ only requires the name to start with a word character: "Cal-01" passes and "-Cal"
        ' fails. Names over 255 characters are rejected.
        If Not System.Text.RegularExpressions.Regex.IsMatch(fileName, "^\w+") Then
            Return VNAErrors.InvalidCalibrationName
        End If
        If fileName.Length > 255 Then
            Return VNAErrors.InvalidCalibrationName
        End If
        While userContinue = False
            ' Dummy select the first trace to allow for correct discovery of the Ecal available ports
            Write("CALC:PAR:SEL 'CH1_S11_1'") ' This assumes we have a measurement called CH1_S11_1

            ' Load the ECal info and extract the connection strings
            ' We want to create 4 port strings or 2 port strings based on what is returned from the VNA.

            ' Parse our return string from SENS:CORR:COLL:CKIT:INF?
            ' It will be formed something like
            '"Type: DCkit,2:Label: 85054D N Money-Maker,3:Port 1 Connector:N (m),4:Port 1 Gender: female,5:
            '    Port 2 Connector: N (m),6:Port 2 Gender: female,7:Port 3 Connector: N (m),8:Port 3 Gender: female,9 : 
            '    Port 4 Connector: N (m),10:Port 4 Gender : female"

            ' Below, loop through and parse that into the array firsthalfPortArray(3) based on the number of connections
            ' That VISA call returns.

            Dim eCalInfo() As String = QueryString("SENS:CORR:COLL:CKIT:INF? ECAL1").Trim(""""c).Split(","c)

            ' Fewer than ten fields returns ECalErrorECalNotConnected. Otherwise, the port count
            ' is the number of space-separated words in the second colon field of element 2, so
            ' "x:A B:y" gives 2.
            If eCalInfo.Length >= 10 Then
                Dim tempArray() As String = eCalInfo(2).Trim.Split(":"c)
                Dim ports As Integer = tempArray(1).Trim.Split(" "c).Length
                For j As Integer = 0 To ports - 1
                    ' For port j+1, the connector string is the second colon field of element j+3.
                    Dim tempString2() As String = eCalInfo(j + 3).Split(":"c)
                    firstHalfPortArray(j) = tempString2(1)
                Next j

                ' For a two-port module, ports 3 and 4 reuse the connectors of ports 1 and 2.
                If ports = 2 Then
                    firstHalfPortArray(2) = firstHalfPortArray(0)
                    firstHalfPortArray(3) = firstHalfPortArray(1)
                End If

            Else
                Return VNAErrors.ECalErrorECalNotConnected
            End If

            Dim calibrationName As String()
            ' The kit label is the trimmed second colon field of element 0, with " ECal" appended
            ' below; for example, "Type: X" gives "X ECal".
            calibrationName = eCalInfo(0).Split(":"c)
            calibrationName(1) = calibrationName(1).Trim

            ' Setup the prescribed connections to each ECalkit
            Write("SENS:CORR:COLL:GUID:CONN:PORT1 '" & firstHalfPortArray(0) & "'")
            Write("SENS:CORR:COLL:GUID:CONN:PORT2 '" & firstHalfPortArray(1) & "'")
            Write("SENS:CORR:COLL:GUID:CONN:PORT3 '" & firstHalfPortArray(2) & "'")
            Write("SENS:CORR:COLL:GUID:CONN:PORT4 '" & firstHalfPortArray(3) & "'")

            Write("SENS:CORR:COLL:GUID:CKIT:PORT1 '" & calibrationName(1) & " ECal'")
            Write("SENS:CORR:COLL:GUID:CKIT:PORT2 '" & calibrationName(1) & " ECal'")
            Write("SENS:CORR:COLL:GUID:CKIT:PORT3 '" & calibrationName(1) & " ECal'")
            Write("SENS:CORR:COLL:GUID:CKIT:PORT4 '" & calibrationName(1) & " ECal'")

            ' Rev T. firmware problem does not support thru between 1,2,3,4 properly so this must be selected
            orientations = {0, 0, 0, 0}

            ' The thru pairs 1-2, 1-3 and 1-4 are sent whatever portsToCalibrate contains.
            Write("SENS:CORR:COLL:GUID:THRU:PORTS 1,2,1,3,1,4")
            ' Start the calibration process
            Write("sens:corr:coll:guid:init")
            ' The step count from the instrument bounds the loop below, which uses the shared
            ' field i.
            calibrationSteps = CInt(QueryDouble("sens:corr:coll:guid:steps?"))

            ' Do the specified port calibration steps
            For i = 1 To calibrationSteps
' Target of the retries below. Each retry shows the step prompt again and repeats the orientation
' check; there is no retry limit.
RetryStep:
                ' Get the needed step instruction
                Dim stepDescription As String = ""
                stepDescription = QueryString("sens:corr:coll:guid:desc? " & i)
                Dim isOK As MsgBoxResult
                ' A modal OK/Cancel box; its title reads, for example, "E Calibration Step 2 of
                ' 4".
                isOK = MsgBox(stepDescription, MsgBoxStyle.OkCancel, "E Calibration Step " & i & " of " & calibrationSteps)

                If isOK = vbCancel Then
                    ' Cancel returns at once without sending the guided-calibration abort;
                    ' AbortECalibration does that separately.
                    Return VNAErrors.ECalVNAPortNotConnected
                End If

                Write("SENS:CORR:PREF:ECAL:ORI OFF")

                Try
                    ' Both the first listed port and the step's port (the listed ports taken in
                    ' turn, so any step count runs through once) must report a nonzero orientation
                    ' before the step is measured. A zero reply restarts the step from its prompt,
                    ' and a thrown exception does the same after a 100 ms pause.
                    orientations(0) = QueryString("SENS:CORR:CKIT:ECAL:ORI? " & portsToCalibrate(0))
                    orientations(i Mod portsToCalibrate.Length) = QueryString("SENS:CORR:CKIT:ECAL:ORI? " & portsToCalibrate(i Mod portsToCalibrate.Length))
                    If (orientations(0) = 0) Or (orientations(i Mod portsToCalibrate.Length) = 0) Then
                        GoTo RetryStep
                    End If

                Catch ex As Exception
                    Threading.Thread.Sleep(100)
                    GoTo RetryStep
                End Try

                ' Reading *ESR? clears the standard event register (IEEE 488.2). The acquisition
                ' then runs asynchronously, and *OPC sets a bit when it completes.
                Dim esrResult As Byte = QueryString("*ESR?")
                Write("SENS:CORR:COLL:GUID:ACQ STAN" & i & ", ASYN")
                Write("*OPC")

                ' Forcing zero guarantees at least one poll. Any nonzero register value ends the
                ' wait, not only the completion bit.
                esrResult = 0

                While esrResult = 0
                    Threading.Thread.Sleep(500)
                    esrResult = QueryString("*ESR?")
                End While

            Next
            userContinue = True
            ' The new cal set is saved first. An existing set with the same name is then removed
            ' by reading the GUID catalog and deleting the GUID at the same index as the matched
            ' name. This assumes both catalogs list sets in the same order.
            Write("SENS:CORR:COLL:GUID:SAVE 1")
            Dim calSetNames() As String = QueryString("SENS:CORR:CSET:CAT? NAME").Replace("""", "").Trim.Split(","c)
            For i = 0 To calSetNames.Length - 1
                If calSetNames(i) = fileName Then
                    Write("SENS:CORR:CSET:CAT? GUID")
                    Dim tempArray2() As String = ReadString.Split(","c)
                    Write("SENS:CORR:CSET:DEL '" & tempArray2(i) & "'")
                    Exit For
                End If
            Next
            ' The name is applied after any old set with that name is deleted, so only one set
            ' carries it.
            Write("SENS:CORR:CSET:NAME '" & fileName & "'")

        End While
        Return VNAErrors.NoError

    End Function
    Public Sub AbortECalibration()
        Write("SENS:CORR:COLL:GUID:ABOR")
    End Sub
    Public Function ReadCalibrationCatalog() As String()
        ' Unlike LoadCalibration, the quotes are not removed, so elements can keep their quote
        ' characters.
        Return QueryString("SENS:CORR:CSET:CAT? Name").Split(","c)
    End Function

#Region "Properties"
    Public Property DefaultSaveLocation() As String
        Get
            Return mDefaultSaveLocation
        End Get
        Set(ByVal value As String)
            mDefaultSaveLocation = value
        End Set
    End Property
    Public ReadOnly Property FirmwareRevision() As String
        Get
            ' Returns the fourth comma field of the identification reply; a reply with fewer than
            ' four fields throws.
            Dim ID_Info() As String = VNAIdentification.Split(","c)
            Return ID_Info(3)
        End Get
    End Property
    Public ReadOnly Property CorrectionEnabled() As Boolean
        Get
            ' Implicit String-to-Boolean conversion: "1" gives True and "0" gives False.
            Return QueryString("SENS:CORR:STAT?")
        End Get

    End Property
    Public Property CurrentTopologyMode() As BalancedMode
        Get
            Dim r As String
            r = QueryString("CALC:FSIM:BAL:DEV?")
            ' Checked in the order BBAL, SBAL, SSB. Any other reply returns Nothing, the zero
            ' value of BalancedMode.
            If r.Contains("BBAL") Then
                Return BalancedMode.BalancedBalanced
            ElseIf r.Contains("SBAL") Then
                Return BalancedMode.SingleEndedBalanced
            ElseIf r.Contains("SSB") Then
                Return BalancedMode.SingleSingleBalanced
            Else : Return Nothing
            End If
        End Get
        Set(ByVal value As BalancedMode)
            ' A value outside the three listed modes sends nothing.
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
    Public Property StartFrequency() As Double Implements IAgilentVNA.StartFrequency
        Get
            ' Queried on every read, with no caching.
            Return QueryDouble("SENS:FREQ:STAR?")
        End Get
        Set(ByVal value As Double)
            Write("SENS:FREQ:STAR " & value)
        End Set
    End Property
    Public Property StopFrequency() As Double Implements IAgilentVNA.StopFrequency
        Get
            Return QueryDouble("SENS:FREQ:STOP?")
        End Get
        Set(ByVal value As Double)
            Write("SENS:FREQ:STOP " & value)
        End Set
    End Property
    Public Property NumberOfPoints() As Integer Implements IAgilentVNA.NumberOfPoints
        Get
            Return QueryString("SENS:SWE:POIN?")
        End Get
        Set(ByVal value As Integer)
            ' Clamped to 1..32001 before sending, so 0 becomes 1 and 50000 becomes 32001. The
            ' getter converts the string reply to Integer implicitly.
            If value < 1 Then
                value = 1
            ElseIf value > 32001 Then
                value = 32001
            End If

            Write("SENS:SWE:POIN " & value)
        End Set
    End Property
    Public ReadOnly Property SelectedTraceXData() As Double()
        Get
            ' This getter does not set FORM:DATA itself, so the R4 read relies on an earlier
            ' REAL,32 setting, such as the one GetTraceData or GetSParameters leaves in place.
            Return QueryBinary("CALC:X?", IEEEBinaryType.BinaryType_R4)
        End Get
    End Property
    Public ReadOnly Property SelectedTraceYData() As Double()
        Get
            ' Reads formatted FDATA for channel 1's selected measurement, rather than the SDATA
            ' that GetTraceData uses.
            Return QueryBinary("CALC1:DATA? FDATA", IEEEBinaryType.BinaryType_R4)
        End Get
    End Property
    Public Property IFBandwidth() As Integer Implements IAgilentVNA.IFBandwidth
        Get
            Return QueryString("SENS:BWID?")
        End Get
        Set(ByVal value As Integer)
            ' Clamped to 10..100000 Hz, so 5 becomes 10.
            If value < 10 Then
                value = 10
            ElseIf value > 100000 Then
                value = 100000
            End If
            Write("SENS:BWID " & value)
        End Set
    End Property
    Public ReadOnly Property LoadedCalibration() As String
        Get
            ' The raw reply is returned without trimming.
            Return QueryString("SENS:CORR:CSET:ACT? NAME")
        End Get
    End Property
    Public ReadOnly Property SelectedTraceName() As String
        Get
            Return QueryString("CALC:PAR:SEL?")
        End Get
    End Property
    Public Property SelectedTraceDisplayFormat() As DisplayFormat
        Get
            Dim retVal As String = QueryString("CALC:FORM?")

            ' Substrings are tested in this order; any unrecognised reply falls back to LinMag.
            If retVal.Contains("MLOG") Then
                Return DisplayFormat.LogMag
            ElseIf retVal.Contains("MLIN") Then
                Return DisplayFormat.LinMag
            ElseIf (retVal.Contains("GDEL")) Then
                Return DisplayFormat.GroupDelay
            ElseIf (retVal.Contains("IMAG")) Then
                Return DisplayFormat.Imaginary
            ElseIf (retVal.Contains("PHAS")) Then
                Return DisplayFormat.Phase
            ElseIf (retVal.Contains("POL")) Then
                Return DisplayFormat.Polar
            ElseIf (retVal.Contains("REAL")) Then
                Return DisplayFormat.Real
            ElseIf (retVal.Contains("SMIT")) Then
                Return DisplayFormat.Smith
            ElseIf (retVal.Contains("SADM")) Then
                Return DisplayFormat.SmithAdmittance
            ElseIf (retVal.Contains("SWR")) Then
                Return DisplayFormat.SWR
            ElseIf (retVal.Contains("UPH")) Then
                Return DisplayFormat.UnwrappedPhase
            ElseIf (retVal.Contains("CELS")) Then
                Return DisplayFormat.Celsius
            ElseIf (retVal.Contains("FAHR")) Then
                Return DisplayFormat.Fahrenheit
            ElseIf (retVal.Contains("KELV")) Then
                Return DisplayFormat.Kelvin
            Else
                'default to LinMag for now
                Return DisplayFormat.LinMag
            End If
        End Get
        Set(ByVal value As DisplayFormat)
            ' A value not listed sends nothing.
            Select Case value
                Case DisplayFormat.LogMag
                    Write("CALC:FORM MLOG")
                Case DisplayFormat.LinMag
                    Write("CALC:FORM MLIN")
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
                Case DisplayFormat.SmithAdmittance
                    Write("CALC:FORM SADM")
                Case DisplayFormat.SWR
                    Write("CALC:FORM SWR")
                Case DisplayFormat.UnwrappedPhase
                    Write("CALC:FORM UPH")
                Case DisplayFormat.Celsius
                    Write("CALC:FORM CELS")
                Case DisplayFormat.Fahrenheit
                    Write("CALC:FORM FAHR")
                Case DisplayFormat.Kelvin
                    Write("CALC:FORM KELV")
            End Select
        End Set
    End Property
    Public Property Averaging() As Boolean
        Get
            Return QueryString("SENS:AVER:STATE?")
        End Get
        Set(ByVal value As Boolean)
            Write("SENS:AVER:STAT " & If(value, "ON", "OFF"))
        End Set
    End Property
    Public Property NumberAverages() As Integer
        Get
            ' Assigning to the property name sets the return value. The Double reply is converted
            ' to Integer with banker's rounding, so 16.0 gives 16.
            NumberAverages = QueryDouble("SENS:AVER:COUNT?")
        End Get
        Set(ByVal value As Integer)
            ' Clamped to 1..65536.
            If value < 1 Then
                value = 1
            ElseIf value > 65536 Then
                value = 65536
            End If
            Write("SENS:AVER:COUNT " & value)
        End Set
    End Property
    Public ReadOnly Property VNAIdentification() As String Implements IAgilentVNA.VNAIdentification
        Get
            Return QueryString("*IDN?")
        End Get
    End Property
    Public Property TraceDisplay() As Boolean
        Get
            Return QueryString("DISP:ENAB?")
        End Get
        Set(ByVal value As Boolean)
            Write("DISP:ENAB " & If(value, "ON", "OFF"))
        End Set
    End Property
    Public Property CouplingParameters() As Integer
        Get
            Return QueryString("CALC:TRAN:COUP:PAR?")
        End Get
        Set(ByVal value As Integer)
            ' Only an upper clamp to 32 is applied; smaller values, including negatives, are sent
            ' as given.
            If value > 32 Then
                value = 32
            End If
            Write("CALC:TRAN:COUP:PAR " & value)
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
    ''' These overrides forward to the base class and exist so that IAgilentVNA callers reach the
    ''' base behaviour.
    ''' </summary>
    Public Overrides Function QueryString(ByVal command As String) As String Implements IAgilentVNA.QueryString
        Return MyBase.QueryString(command)
    End Function
    Public Overrides Function QueryList(ByVal command As String, Optional ByVal separator As String = ",") As Double() Implements IAgilentVNA.QueryList
        Return MyBase.QueryList(command, separator)
    End Function
    Public Overrides Function ReadString() As String Implements IAgilentVNA.ReadString
        Return MyBase.ReadString()
    End Function
    Public Overrides Function ReadBinary(Optional ByVal Format As IEEEBinaryType = IEEEBinaryType.BinaryType_R4) As Double() Implements IAgilentVNA.ReadBinary
        Return MyBase.ReadBinary(Format)
    End Function
    Public Overrides Function ReadList(Optional ByVal separator As String = ",") As Double() Implements IAgilentVNA.ReadList
        Return MyBase.ReadList(separator)
    End Function
    Public Overrides Sub Write(ByVal DataString As String) Implements IAgilentVNA.Write
        MyBase.Write(DataString)
    End Sub
    Public Sub EnableVNADisplay()
        EnableDisplay = True

    End Sub
    Public Sub DisableVNADisplay()
        EnableDisplay = False
    End Sub
    Public Sub Local()
        ' Sent as an ordinary write through the same path as every other command.
        Write("@LOC")
    End Sub
#End Region
    Public Function SweepTime() As Double
        ' The trimmed reply is converted to Double implicitly; a non-numeric reply throws.
        Return QueryString("SWEep:TIME?").Trim
    End Function

End Class
