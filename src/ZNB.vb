Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Ivi.Visa.Interop


''' <summary>
''' Drives a multi-port network analyzer by sending SCPI text through the inherited VISA Write and
''' query calls, covering sweep setup, balanced port topologies, trace definition, guided electronic
''' calibration, calibration and state loading, and data readout. A typical run is AcquisitionSetup,
''' then a SetPortTopology overload to choose the balanced device mode, then AddTrace, which uses
''' ReadTraceCatalog to find where the new trace sits and writes display and transform settings.
''' GetTraceData and GetSParameters both hold continuous sweep, trigger one sweep, wait on *OPC?,
''' read the data and turn continuous sweep back on, so they should not overlap with TriggerSweep on
''' the same instance. Methods share the field i as a loop counter and the DefaultSaveLocation
''' folder used by LoadState. Most properties query the instrument on every read, so each read costs
''' a round trip rather than returning a cached value.
''' </summary>
Public Class ZNB : Inherits CybeRia.VISA : Implements CybeRia.IAgilentVNA
#Region "Enumeratons"
    ''' <summary>
    ''' Codes number upward from NoError = 0 in declaration order, so StartFrequencySettingError is
    ''' 1 and SmoothingSettingError is 12.
    ''' </summary>
    Enum VNA_SettingError
        NoError = 0
        StartFrequencySettingError
        StopFrequencySettingError
        SweepTypeSettingError
        NumberOfPointsSettingError
        PowerSettingError
        IFBWSettingError
        Port13SettingError
        Port24SettingError
        ZDIFSettingError
        ZCOMSettingError
        AveragingSettingError
        SmoothingSettingError
    End Enum

#End Region
#Region "Fields"

    'declare loop counter for accessing trace names
    Private i As Integer

    'Default directory for saving and loading VNA setup and calibration
    Private mDefaultSaveLocation As String

#End Region
#Region "Constructor"
    ''' <summary>
    ''' The timeout is passed straight to the base VISA constructor; DefaultSaveLocation starts as
    ''' "C:\" until a caller sets it.
    ''' </summary>
    Public Sub New(ByVal deviceName As String, Optional ByVal timeout As Integer = 180)

        'Call the constructor from VISA class
        MyBase.New(deviceName, timeout)

        'Default directory for saving and loading VNA setup and calibration
        Me.mDefaultSaveLocation = "C:\"

    End Sub
#End Region
#Region "Methods"
    ''' <summary>
    ''' Acquisition setup for VNA acquisitions
    ''' </summary>
    ''' <param name="startFreq">VNA frequency sweep start value (Hz)</param>
    ''' <param name="stopFreq">VNA frequency sweep stop value (Hz)</param>
    ''' <param name="numberPoints">Number of measurement points between start and stop frequencies</param>
    ''' <param name="IFBW">VNA IF bandwidth (Hz)</param>
    Public Sub AcquisitionSetup(ByVal startFreq As Double, ByVal stopFreq As Double, ByVal numberPoints As Integer, ByVal IFBW As Integer) Implements IAgilentVNA.AcquisitionSetup

        'Setup for the VNA acquisition necessary for the multi-frequency SMU measurement technique
        Me.StartFrequency = startFreq
        ' Each assignment goes through a property setter, so every value becomes its own SCPI
        ' write, and the setters clamp their input.
        Me.StopFrequency = stopFreq
        ' NumberOfPoints clamps to 1..32001, so a request for 50000 points is sent as 32001.
        Me.NumberOfPoints = numberPoints
        ' IFBandwidth clamps to 10..100000 Hz, so an IFBW of 5 is sent as 10.
        Me.IFBandwidth = IFBW

    End Sub
    ''' <summary>
    ''' Preset the VNA system
    ''' </summary>
    Public Sub PresetSystem() Implements IAgilentVNA.PresetSystem

        ' SYST:PRES returns the instrument to its preset state, so traces, topology and sweep
        ' settings sent earlier have to be sent again afterwards.
        Me.Write("SYST:PRES")

    End Sub
    ''' <summary>
    ''' Activate a calibration stored on the VNA
    ''' </summary>
    ''' <param name="calibrationName">Name of the calibration set</param>
    ''' <returns>Error Code</returns>
    Public Function LoadCalibration(ByVal calibrationName As String) As VNAErrors Implements IAgilentVNA.LoadCalibration

        'clean up any uneeded extension
        calibrationName = calibrationName.TrimEnd("."c)

        'Get the list of all measurement names
        Dim traceCatalog As String() = Me.ReadTraceCatalog()
        ' The catalog reply has its double quotes removed, is trimmed and is split on commas; the
        ' search below compares whole entries exactly and with case, so "mycal" does not match
        ' "MyCal".
        Dim calCatalog As String()
        Dim calTrace As Trace

        'Define a trace if none exists
        If traceCatalog.Contains("NO CATALOG") Then
            ' With an empty trace catalog (NO CATALOG) a trace named CalibrationTrace on physical
            ' S11 in window 1 is defined and selected, so that at least one measurement exists
            ' before a calibration set is activated.
            calTrace = New Trace("S11", "CalibrationTrace", "Hz", "dB", "deg", DisplayFormat.LogMag, "S11", "", True, 1, 1, BalancedMode.BalancedBalanced)
            Me.AddTrace(calTrace)
            Me.SelectTrace(calTrace)
        End If

        'Get a catalog of all calibration names
        calCatalog = Me.QueryString("SENS:CORR:CSET:CAT? NAME").Replace("""", "").Trim.Split(","c)

        'Check if the desired calibration is in the list
        For i = 0 To calCatalog.Length - 1

            ' The caller's name has already lost any trailing dots, so "MyCal." matches a set
            ' named "MyCal", but "MyCal.cal" keeps its extension and must match as is.
            If calCatalog(i) = calibrationName Then

                'Activate the calibration
                Me.Write("SENS:CORR:CSET:ACT """ & calibrationName & """,1")

                ' NoError is returned as soon as the activation command is written; the instrument
                ' is not queried to confirm the set became active.
                Return VNAErrors.NoError

            End If
        Next i

        'Return error code if no match is found
        Return VNAErrors.CalibrationNotFound

    End Function
    ''' <summary>
    ''' Load previously stored ZNB file (.znb) Can also load .sta and .cst files.
    ''' </summary>
    ''' <param name="fileName">file path and name</param>
    Public Sub LoadState(ByVal fileName As String)

        ' GetExtension keeps the leading dot, so "bench.cst" gives ".cst"; the load runs only when
        ' the extension contains .sta, .cal, .csa or .cst, and any other file returns without a
        ' write. The path is DefaultSaveLocation with trailing "/" removed, then "/", then
        ' fileName, so "D:/States/" plus "a.sta" becomes "D:/States/a.sta".
        Dim extension As String = Path.GetExtension(fileName)

        'check if file type is correct
        If Not (Not extension.Contains(".sta") AndAlso Not extension.Contains(".cal") AndAlso Not extension.Contains(".csa")) OrElse extension.Contains(".cst") Then


            'Load the state file with the defined filename
            Write("MMEM:LOAD '" & Me.DefaultSaveLocation.TrimEnd("/"c) & "/" & fileName & "'")

        End If


    End Sub
    ''' <summary>
    ''' Set Balanced balanced mode port toplogy
    ''' </summary>
    ''' <param name="BalancedMode">Reference to port select configuration</param>
    Public Sub SetPortTopology(ByVal BalancedMode As BalBalPortTopology)

        'Delete all existing traces
        Write("CALC:PAR:DEL:ALL")

        'Set the balanced mode state
        Write("CALC:FSIM:BAL:DEVice BBALanced")

        'Set the port topology with the BalBalPortTopology
        Write("CALC:FSIM:BAL:TOPology:BBAL:PPORts " & BalancedMode.Port1Positive & "," & BalancedMode.Port1Negative _
                & "," & BalancedMode.Port2Positive & "," & BalancedMode.Port2Negative)

    End Sub
    ''' <summary>
    ''' Set Single Ended Balanced mode port topology
    ''' </summary>
    ''' <param name="BalancedMode">Reference to port select configuration</param>
    Public Sub SetPortTopology(ByVal BalancedMode As SEBalPortTopology)

        'Set the balanced mode type to single ended balanced
        Write("CALC:FSIM:BAL:DEV SBAL")

        'Set the port topology with the SEBalPortTopology
        Write("CALC:FSIM:BAL:TOP:SBAL:PPOR " & BalancedMode.SinglePort1 & "," & BalancedMode.BalPort2Positive & "," & BalancedMode.BalPort2Negative)

    End Sub
    ''' <summary>
    ''' Set Single Ended Single Ended mode port topology
    ''' </summary>
    ''' <param name="BalancedMode">Reference to port select configuration</param>
    Public Sub SetPortTopology(ByVal BalancedMode As SESEBalPortTopology)

        'Set the balanced mode type to single ended balanced
        Write("CALC:FSIM:BAL:DEV SSB")

        'Set the port topology with the SESEBalPortTopology
        Write("CALC:FSIM:BAL:TOP:SSB:PPOR " & BalancedMode.SinglePort1 & "," & BalancedMode.SinglePort2 _
                    & "," & BalancedMode.BalPort3Positive & "," & BalancedMode.BalPort3Negative)

    End Sub
    ''' <summary>
    ''' Read Balanced mode port topology - handle logical port numbering
    ''' </summary>
    ''' <param name="BalancedMode">Reference to port select configuration</param>
    Public Sub ReadPortTopology(ByRef BalancedMode As BalBalPortTopology)

        ' The reply is split on commas and each of the four entries is converted with CInt in the
        ' order received, so "1,3,2,4" passes 1, 3, 2, 4 to the constructor; fewer than four
        ' entries throws IndexOutOfRangeException and non-numeric text throws
        ' InvalidCastException.
        Dim portTopology As String() = Me.QueryString("CALC:FSIM:BAL:TOP:BBAL:PPOR?").Split(","c)

        'The array consists of the positive and negative port pairs for both ports (Line pairs)
        BalancedMode = New BalBalPortTopology(CInt(portTopology(0)), CInt(portTopology(1)), CInt(portTopology(2)), CInt(portTopology(3)))

    End Sub
    ''' <summary>
    ''' Read Single Ended Balanced mode port topology - handle logical port numbering
    ''' </summary>
    ''' <param name="BalancedMode">Reference to port select configuration</param>
    Public Sub ReadPortToplogy(ByRef BalancedMode As SEBalPortTopology)

        ' Same parsing as the balanced read, but only three entries are used, matching the three
        ' ports written by the single-ended balanced SetPortTopology overload.
        Dim portTopology As String() = Me.QueryString("CALC:FSIM:BAL:TOP:SBAL:PPOR?").Split(","c)

        'The array consists of the positive and negative port pairs for both ports (Line pairs)
        BalancedMode = New SEBalPortTopology(CInt(portTopology(0)), CInt(portTopology(1)), CInt(portTopology(2)))

    End Sub
    ''' <summary>
    ''' Read Single Ended Single Ended mode port topology - handle logical port numbering
    ''' </summary>
    ''' <param name="BalancedMode">Reference to port select configuration</param>
    Public Sub ReadPortTopology(ByRef BalancedMode As SESEBalPortTopology)

        ' Reads four entries, matching the two single-ended ports and the positive and negative
        ' pair written by the SESEBalPortTopology overload.
        Dim portTopology As String() = Me.QueryString("CALC:FSIM:BAL:TOP:SSB:PPOR?").Split(","c)

        'The array consists of the positive and negative port pairs for both ports (Line pairs)
        BalancedMode = New SESEBalPortTopology(CInt(portTopology(0)), CInt(portTopology(1)), CInt(portTopology(2)), CInt(portTopology(3)))

    End Sub
    ''' <summary>
    ''' Add a trace to the VNA
    ''' </summary>
    ''' <param name="singleTrace">Measuremt trace</param>
    ''' <remarks>
    ''' Depending on the balanced mode selected will depend on which syntax for adding the measurement parameter.
    ''' Will default to "BalancedBalanced" measurement mode if the user does not select a mode.
    ''' Need to make sure that the VNA is set to the correct mode.
    ''' </remarks>
    Public Function AddTrace(ByVal singleTrace As Trace) As VNAErrors Implements IAgilentVNA.AddTrace

        'Setup variables to remember quotation characters for building SCPI strings
        Dim quote As String = """"

        'Get the list of all measurement names
        Dim traceNames As String() = Me.ReadTraceCatalog()

        For i As Integer = 0 To traceNames.Length - 1
            If traceNames.Contains(singleTrace.MeasurementName) = True Then
                Exit For
            End If
        Next

        'Throw an error if no measurement name entered
        If singleTrace.MeasurementName = "" Then
            ' Both empty-field checks return before any command is sent, so an invalid trace
            ' leaves the instrument unchanged.
            Return VNAErrors.NoMeasurementNameSpecified
        End If

        'Throw an error if no maasurement parameter entered
        If singleTrace.Parameter = "" Then
            ' An empty Parameter is rejected here for the same reason: nothing has been written
            ' yet.
            Return VNAErrors.NoMeasurementParameterSpecified
        End If

        'Check for the most common two-character format S12, S21, S11, S22
        If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.Parameter, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") = True Then

            'Define a measurement extension and select it
            Me.Write("CALC:PAR:DEF:EXT " & quote & singleTrace.MeasurementName & quote & "," & singleTrace.Parameter)
            ' The preceding pattern accepts plain S-parameters such as S21, s3_4, S12_5, S4_13 and
            ' S10_16; mixed-mode names such as SDD21 fail it and go to the balanced-mode branch
            ' below. Selecting right after defining makes the new trace the target of later CALC
            ' commands.
            Me.Write("CALC:PAR:SEL " & quote & singleTrace.MeasurementName & quote)

        Else

            'Other extended multi-port measurement parameters
            Select Case singleTrace.BalancedMode

                ' For balanced-balanced mode the parameter must be S plus two of c, C, d or D plus
                ' two digits from 1 and 2, for example SDD21 or scd12.
                Case Is = CybeRia.BalancedMode.BalancedBalanced
                    'Check for the four or five character format for BB mode (Dif-to-dif)
                    If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.Parameter, "^[sS][cCdD]{2}[12]{2}$") = True Then

                        'Define a measurement extension and select it
                        If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.DummyTrace, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") = True Then

                            ' The trace is first created on the physical DummyTrace parameter and
                            ' selected; the STATe ON and BBAL:DEF writes that follow then switch
                            ' that selected trace to the mixed-mode Parameter, so select must come
                            ' before them.
                            Me.Write("CALC:PAR:DEF:EXT " & quote & singleTrace.MeasurementName & quote & "," & singleTrace.DummyTrace)
                            Me.Write("CALC:PAR:SEL " & quote & singleTrace.MeasurementName & quote)
                            'set BalanceMode for trace
                            Me.Write("CALC:FSIM:BAL:PAR:STATe ON")
                            Me.Write("CALC:FSIM:BAL:PAR:BBAL:DEF " & singleTrace.Parameter)

                        Else
                            ' A DummyTrace that is not a plain S-parameter returns BadRegExMatch
                            ' before any command for this trace is sent.
                            Return VNAErrors.BadRegExMatch

                        End If
                    Else
                        Return VNAErrors.BadRegExMatch
                    End If

                ' Single-ended-balanced names accepted include SSS11, SSD12, SCS21 and SDC22: the
                ' first letter index is the single-ended port and the second is the balanced port.
                Case Is = CybeRia.BalancedMode.SingleEndedBalanced
                    'Check for the five or six character format (Se-to-dif)
                    If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.Parameter, "^[sS]{3}11$|^[sS]{2}[cCdD]{1}12$|^[sS]{1}[dDcC]{1}[Ss]{1}21$|^[sS]{1}[cCdD]{2}22$") = True Then
                        'Define a measurement extension and select it
                        If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.DummyTrace, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") = True Then

                            ' Same define, select and switch sequence as the balanced-balanced
                            ' branch; only the SBAL definition command differs.
                            Me.Write("CALC:PAR:DEF:EXT " & quote & singleTrace.MeasurementName & quote & "," & singleTrace.DummyTrace)
                            Me.Write("CALC:PAR:SEL " & quote & singleTrace.MeasurementName & quote)
                            'set BalanceMode for trace
                            Me.Write("CALC:FSIM:BAL:PAR:STATe ON")
                            Me.Write("CALC:FSIM:BAL:PAR:SBAL:DEF " & singleTrace.Parameter)

                        Else
                            Return VNAErrors.BadRegExMatch

                        End If
                    Else
                        Return VNAErrors.BadRegExMatch
                    End If

                ' Single-single-balanced names accepted include SSS12, SSD13, SCS32 and SDD33,
                ' where index 3 is the balanced port.
                Case Is = CybeRia.BalancedMode.SingleSingleBalanced
                    'Check for the six character format (Se-to-Se-Se)
                    If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.Parameter, "^[sS]{3}[12]{2}$|^[Ss]{2}[dDcC]{1}[12]{1}3$|^[Ss]{1}[dDcC]{1}[sS]{1}3[12]{1}$|^[Ss]{1}[cCdD]{2}33$") = True Then
                        'Define a measurement extension and select it
                        If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.DummyTrace, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") = True Then

                            ' Same define, select and switch sequence; the SSB definition command
                            ' carries the mixed-mode Parameter.
                            Me.Write("CALC:PAR:DEF:EXT " & quote & singleTrace.MeasurementName & quote & "," & singleTrace.DummyTrace)
                            Me.Write("CALC:PAR:SEL " & quote & singleTrace.MeasurementName & quote)
                            'set BalanceMode for trace
                            Me.Write("CALC:FSIM:BAL:PAR:STATe ON")
                            Me.Write("CALC:FSIM:BAL:PAR:SSB:DEF " & singleTrace.Parameter)

                        Else
                            Return VNAErrors.BadRegExMatch

                        End If
                    Else
                        Return VNAErrors.BadRegExMatch
                    End If


            End Select

        End If

        'Send the clear to get ready for the next command
        Me.Clear()

        'Get the new traceNames list
        traceNames = Me.ReadTraceCatalog()
        ' After the loop, tracePos is the 1-based catalog position of the new trace and becomes
        ' the TRACn number in the FEED command; if no entry matches, the For leaves it at Length +
        ' 1.
        Dim tracePos As Integer = 0

        'Find the trace if defined in a VNA window
        For tracePos = 1 To traceNames.Length
            ' Catalog entries have the form "name,parameter", so appending a comma matches the
            ' name field; with {"Trc1,S11","Meas,S21"} and name Meas, tracePos ends at 2.
            If traceNames(tracePos - 1).Contains(singleTrace.MeasurementName & ",") = True Then

                Exit For

            End If
        Next tracePos

        ' Window numbers outside 1..255 fall back to window 1, so 0 or 300 both place the trace in
        ' window 1.
        Dim windowNumber As Integer = singleTrace.Window

        If singleTrace.Window < 1 OrElse singleTrace.Window > 255 Then
            windowNumber = 1

        End If

        'Check if trace is visible
        If singleTrace.TraceIsVisible = True Then

            'Check if window is active
            If CInt(Me.QueryString("DISP:WIND" & windowNumber & ":STAT?")) = 0 Then

                'If the window is not defined, define it activate it
                Me.Write("DISP:WIND" & windowNumber & ":STAT ON")

            End If

            'Place the trace in the window
            Me.Write("DISP:WIND" & windowNumber & ":TRAC" & tracePos & ":FEED " & quote & singleTrace.MeasurementName & quote)

        End If

        'Set the display format for the measurement
        Me.SelectedTraceDisplayFormat = singleTrace.DisplayFormat

        'Set time or distance display
        If singleTrace.DefineTransform.Stimulus <> StimulusType.None Then

            ' Transform settings are applied only when DefineTransform.Stimulus is not -1; both
            ' values here are read live from the instrument.
            Dim numberOfPoints As Integer = Me.NumberOfPoints
            ' spanHz receives the frequency span reply in Hz; ambiguityTime is then (points -
            ' 1) / span, so 201 points over 2e9 Hz gives 1e-7.
            Dim spanHz As Double = Me.QueryDouble("SENS:FREQ:SPAN?")
            Dim ambiguityTime As Double = (numberOfPoints - 1) / spanHz

            'Hard limit the poperty range
            Dim startTime As Double = singleTrace.DefineTransform.StartTime
            ' Start and stop times are each clamped into the range from -ambiguityTime to
            ' +ambiguityTime.
            Dim stopTime As Double = singleTrace.DefineTransform.StopTime

            ' With ambiguityTime 1e-7, a StartTime of -5e-7 is raised to -1e-7 and a StartTime of
            ' 3e-7 is lowered to 1e-7.
            If startTime < -ambiguityTime Then
                startTime = -ambiguityTime
            ElseIf startTime > ambiguityTime Then
                startTime = ambiguityTime
            End If

            ' Stop time uses the same clamp independently, so start and stop can end up equal when
            ' both lie outside the range on the same side.
            If stopTime < -ambiguityTime Then
                stopTime = -ambiguityTime
            ElseIf stopTime > ambiguityTime Then
                stopTime = ambiguityTime
            End If

            'Miminum sampling rate for display range is 450 MHz with 0 dB loss
            Dim minRiseTime As Double = 0.45 / spanHz
            ' The stimulus bounds scale inversely with span: for a 2e9 Hz span, minRiseTime is
            ' 2.25e-10 and maxRiseTime is 7.4e-10.
            Dim maxRiseTime As Double = 1.48 / spanHz

            'Set the start and stop gate
            Me.Write("CALC:PAR:SEL '" & singleTrace.MeasurementName & "'")
            ' The trace is selected with single quotes before the transform writes, because those
            ' commands act on the selected trace.
            Me.Write("CALC:TRAN:TIME:STAT ON")
            Me.Write("CALC:TRAN:TIME:START " & startTime)
            Me.Write("CALC:TRAN:TIME:STOP " & stopTime)
            Me.Write("CALC:TRAN:COUP:PAR " & singleTrace.DefineTransform.Coupling)

            'set stimulus
            Dim stimulus As Double = singleTrace.DefineTransform.Parameter
            ' A rise time (Parameter) of 0 skips the rise-time write; any other value is clamped
            ' into minRiseTime..maxRiseTime, so 1e-9 with a 2e9 Hz span is sent as 7.4e-10.
            If stimulus <> 0.0 Then
                If stimulus < minRiseTime Then
                    stimulus = minRiseTime

                ElseIf stimulus > maxRiseTime Then
                    stimulus = maxRiseTime
                End If

                ' The rise time is written only after it has been clamped.
                Me.Write("CALC:TRAN:TIME:STEP:RTIM " & stimulus)

            End If

            'Ising high pass impulse mode to view the resolution of the impulse response
            Me.Write("CALC:TRAN:TIME:MARK:MODE AUTO")
            ' Marker mode is set to AUTO and the stimulus type to STEP on every transform trace,
            ' whatever the caller supplied.
            Me.Write("CALC:TRAN:TIME:STIM STEP")

            ' A DistanceUnit of 1 selects feet, 2 selects inches, and every other value, including 0,
            ' selects metres.
            If singleTrace.DefineTransform.DistanceUnit = MeasurementUnit.Feet Then
                Me.Write("CALC:TRAN:TIME:MARK:UNIT FEET")
            ElseIf singleTrace.DefineTransform.DistanceUnit = MeasurementUnit.Inches Then
                Me.Write("CALC:TRAN:TIME:MARK:UNIT INCH")
            Else
                Me.Write("CALC:TRAN:TIME:MARK:UNIT METR")
            End If

        ElseIf singleTrace.Equation <> "" Then
            'Check if equation
            Me.Write("CALC:PAR:SEL '" & singleTrace.MeasurementName & "'")
            ' The equation branch runs only when no transform was requested; the equation text is
            ' sent in double quotes to the selected trace.
            Me.Write("CALC:EQU:TEXT " & quote & singleTrace.Equation & quote)

            ' CALC:EQU:VAL? returns a numeric reply, and CBool turns "1" into True and "0" into
            ' False.
            If CBool(Me.QueryString("CALC:EQU:VAL?")) = True Then
                Me.Write("CALC:EQU:STAT 1")

            Else

                'Deactivate function if not true and return an error
                Me.Write("CALC:EQU:STAT 0")
                ' On an invalid equation the trace stays defined but its equation is switched off
                ' before InvalidEquationString is returned.
                Return VNAErrors.InvalidEquationString

            End If

        End If

        ' NoError means every command was sent; only the equation is checked back against the
        ' instrument.
        Return VNAErrors.NoError

    End Function
    ''' <summary>
    ''' Read the sweep settings of the VNA
    ''' </summary>
    ''' <param name="Fstart">Start Frequency(Hz)</param>
    ''' <param name="Fstop">Stop Frequency(Hz)</param>
    ''' <param name="NumPoints">Number of sweep points</param>
    ''' <param name="IFBW">IF Bandwidth (Hz)</param>
    ''' <param name="SweepType">Linear OR Logrithimic Sweep</param>
    ''' <param name="Z0">System impedance (Ohm)</param>
    Public Function get_Sweep(ByRef Fstart As Double, ByRef Fstop As Double, ByRef NumPoints As Integer, _
                                    ByRef IFBW As Integer, ByRef SweepType As String, ByRef Z0 As Double) As VNAErrors

            'Return sweep settings
            Fstart = Me.StartFrequency
            ' Start, stop, points and bandwidth each go through their property getters, so every
            ' line is a separate query.
            Fstop = Me.StopFrequency
            NumPoints = Me.NumberOfPoints
            IFBW = Me.IFBandwidth
            ' The sweep type text is returned as the instrument reports it, trimmed of surrounding
            ' whitespace.
            SweepType = Me.QueryString("SENS:SWE:TYPE?").Trim
            ' Commas in the reference-impedance reply are replaced with dots before CDbl, so
            ' "50,0" becomes "50.0".
            Z0 = CDbl(Me.QueryString("SENSe:PORT:ZREFerence?").Replace(",", "."))

            'Return error code
            Return VNAErrors.NoError

    End Function
    ''' <summary>
    ''' If desired measurement is not the active trace, activate it
    ''' </summary>
    ''' <param name="singleTrace">Measurement trace - returns error if no measurement name defined</param>
    ''' <remarks></remarks>
    Public Function SelectTrace(ByVal singleTrace As Trace) As VNAErrors Implements IAgilentVNA.SelectTrace

        'Get a catalog of all currently named traces
        Dim traceCatalog As String() = Me.QueryString("CALC:PAR:CAT?").Trim.Trim(""""c).Trim("'"c).Split(","c)

        'Check if the desired Trace.Name is in the list
        For i As Integer = 0 To traceCatalog.Length - 1

            'The string array returned from CALC:PAR:CAT has an extra "'" on the beginning, need to strip it off.
            If traceCatalog(i).Trim(""""c) = singleTrace.MeasurementName Then

                'If the measurement is in the list, select it
                Me.Write("CALC:PAR:SEL '" & singleTrace.MeasurementName & "'")

                'Return error code
                Return VNAErrors.NoError

            End If
        Next i

        'Return error code if no match is found
        Return VNAErrors.MeasurementNameNotFoundOnVNA


    End Function
    ''' <summary>
    ''' Clear all trace definitions from the VNA
    ''' </summary>
    ''' <remarks>No confirmation is performed.</remarks>
    Public Sub ClearTraces() Implements IAgilentVNA.ClearTraces

        'Deletes all trace measurements on the VNA
        Me.Write("CALC:PAR:DEL:ALL")

    End Sub
    ''' <summary>
    ''' Get the manufacturerName, model, serial number (or options) and the firmwareVersion
    ''' </summary>
    ''' <param name="ID_info">manufacturerName, model, serial number (or options) and the firmwareVersion as a string array</param>
    ''' <returns>String of the VNA Identification string</returns>
    ''' <remarks></remarks>
    Public Function get_ID(ByRef ID_info As String()) As String

            'Weird error condition with the ZNB where querystring returns empty string
            'so write the query and read the response separately

            Me.Write("*IDN?")
            ' A fixed 3000 ms pause separates the *IDN? write from the read, so every call of get_ID
            ' blocks the calling thread for at least three seconds.
            System.Threading.Thread.Sleep(3000)
            Dim Id_string As String = Me.ReadString
            ' The reply is split on commas, so a four-field identification string gives a
            ' four-element ID_info array, and the unsplit string is also returned.
            ID_info = Id_string.Split(","c)

            Return Id_string
    End Function
    ''' <summary>
    ''' Delete all trace defintions from the VNA
    ''' </summary>
    ''' <returns>Error Code</returns>
    Public Function DeleteAllTrace() As VNAErrors

        ' Sends the long form of the same delete-all command that ClearTraces uses.
        Me.Write("CALCulate:PARameter:DELete:ALL")

        Return VNAErrors.NoError

    End Function
    ''' <summary>
    ''' Delete a single trace definition
    ''' </summary>
    ''' <param name="singleTrace">Measurement trace - returns error ff any parameter other than measurement name is defined.</param>
    ''' <returns>Error Code</returns>
    Public Function DeleteSingleTrace(ByVal singleTrace As Trace) As VNAErrors

        'Get a catalog of all currently named traces
        Dim traceCatalog As String() = Me.ReadTraceCatalog()

        'Check if the desired Trace.Name is in the list
        For i = 0 To traceCatalog.Length - 1

            'The string array returned from CALC:PAR:CAT has an extra "'" on the beginning, need to strip it off.
            If traceCatalog(i).StartsWith(singleTrace.MeasurementName & ",") Then

                'If the measurement is in the list, select it
                Me.Write("CALC:PAR:DEL '" & singleTrace.MeasurementName & "'")

                'Return error code
                Return VNAErrors.NoError

            End If
        Next i

        'Return error code if no match is found
        Return VNAErrors.MeasurementNameNotFoundOnVNA

    End Function
    ''' <summary>
    ''' Trigger the VNA to perform a frequency sweep (run the display)
    ''' </summary>
    ''' <param name="numberOfSweeps">Number of sweeps to average over (up to 2,000,000)</param>
    Public Sub TriggerSweep(ByVal numberOfSweeps As Integer) Implements IAgilentVNA.TriggerSweep

        'Check if there are any traces set up
        If Me.ReadTraceCatalog().Contains("NO CATALOG") Then
            'There are no traces - abort running the VNA
            Exit Sub
        End If

        'Clear averages
        Me.Write("SENS:AVER:CLE")

        'Trigger the VNA to run
        Dim lastSweep As Integer = 0
        Dim esrState As Byte = 0

        'Limit average value
        If numberOfSweeps < 1 Then
            ' The sweep count is clamped to 1..2000000, so 0 or a negative count still runs one
            ' sweep.
            numberOfSweeps = 1
        ElseIf numberOfSweeps > 2000000 Then

            ' Counts above the limit are cut to 2000000.
            numberOfSweeps = 2000000
        End If

        'Setup for triggering sweeps over the VNA OR spoof averaging manually
        Me.Write("INIT:CONT Off")
        ' Continuous sweep is switched off and the trigger source is set to immediate before the
        ' loop; these settings remain in place after the method returns.
        Me.Write("TRIG:SOUR IMM")
        ' CByte throws OverflowException for a reply above 255 and InvalidCastException for a
        ' non-numeric reply.
        Dim operationStatus As Byte = CByte(Me.QueryString("STAT:OPER:DEV?"))

        ' The loop uses the shared field i, so afterwards i holds one more than the last sweep
        ' index.
        For i = 1 To numberOfSweeps

            Dim sweepDone As Boolean = False

            ' Each pass asks for one single sweep and then polls until the device register reports
            ' the awaited value.
            Me.Write("SENS:SWE:MODE SING")

            While sweepDone = False

                ' A 20 ms pause between status queries limits how often the bus is polled.
                System.Threading.Thread.Sleep(20)

                operationStatus = CByte(Me.QueryString("STAT:OPER:DEV?"))

                ' A reply with bit 4 (16) set ends the wait, whatever other bits are set with it.
                If (operationStatus And 16) = 16 Then
                    sweepDone = True
                End If

                ' DoEvents lets the Windows Forms message loop run during the wait, so UI handlers
                ' can run, and can call into this object, between polls.
                Application.DoEvents()

            End While

        Next

    End Sub
    ''' <summary>
    ''' Reset the VNA averaging routine
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RestartAverage()

        'Issue a restart to the VNA avergaing routine
        Me.Write("SENS:AVER:CLE")

    End Sub
    ''' <summary>
    ''' Set one of the four Sxx Measurements in the default window
    ''' </summary>
    ''' <param name="measurement">Measurement being performed Sxx</param>
    ''' <remarks>See VNAMeasurements Enumeration</remarks>
    Public Function SetSxxMeasurement(ByVal measurement As String, Optional ByVal SweepType As String = "LIN")

        'Set the sweep type - default Linear
        Me.Write("SENS:SWE:TYPE " & SweepType)

        'Send the measurement calls
        Me.Write("CALC:PAR:DEF " & measurement & ", " & measurement)
        ' The measurement text is used as both trace name and parameter, so "S21" sends
        ' "CALC:PAR:DEF S21, S21" and feeds trace S21 into window 1, trace slot 1.
        Me.Write("DISP:WIND1:TRACE1:FEED '" & measurement & "'")

        ' The function has no As clause, so callers receive the VNAErrors value boxed as Object.
        Return VNAErrors.NoError

    End Function
    ''' <summary>
    ''' Set measurement to Balanced Balanced Mode
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function SetSDD() As VNAErrors

        'Set the VNA to SDD measurement
        Me.Write("INITiate:CONTinuous ON")
        ' Continuous sweep is turned on and balanced-balanced device mode is chosen before the
        ' fixed topology is written.
        Me.Write("CALC:FSIM:BAL:DEV BBAL")
        ' The topology is fixed here and does not read any BalBalPortTopology value.
        Me.Write("CALC:FSIM:BAL:TOP:BBAL:PPOR +1,+3,+2,+4")    'Hard coded bal/bal toplogy!
        ' Like AddTrace, SDD21 is first created on physical S11 and selected, then switched to the
        ' mixed-mode parameter by the next two writes.
        Me.Write("CALC:PAR:DEF:EXT " & ControlChars.Quote & "SDD21" & ControlChars.Quote & ",S11")
        Me.Write("CALC:PAR:SEL " & ControlChars.Quote & "SDD21" & ControlChars.Quote)
        ' Balanced parameter state must be on for the BBAL:DEF command to apply to the selected
        ' trace.
        Me.Write("CALC:FSIM:BAL:PAR:STATE ON")
        Me.Write("CALC:FSIM:BAL:PAR:BBAL:DEF SDD21")      'For the Bal/Bal toplogy the proper notation is SDD21

        ' The new trace is placed in window 1 as trace slot 3, whatever traces already occupy that
        ' window.
        Me.Write("DISP:WIND1:TRAC3:FEED " & ControlChars.Quote & "SDD21" & ControlChars.Quote)

        Return VNAErrors.NoError

    End Function
    ''' <summary>
    ''' Percent is sent verbatim as the aperture, so "5" becomes "CALC:SMO:APER 5"; like
    ''' SmoothingOFF, the result is boxed as Object.
    ''' </summary>
    Public Function SmoothingON(ByVal Percent As String)

        ' Smoothing is switched on before the aperture is set.
        Me.Write("CALC:SMO ON")
        Me.Write("CALC:SMO:APER " & Percent)

        Return VNAErrors.NoError

    End Function
    Public Function SmoothingOFF()

        ' Uses the long lowercase command form; SCPI headers are not case-sensitive.
        Me.Write("calculate:smoothing:state off")

        Return VNAErrors.NoError

    End Function
    ''' <summary>
    ''' Get a trace on the VNA as a DataTable
    ''' </summary>
    ''' <param name="singleTrace">Trace selection information</param>
    ''' <param name="saveName">The name you would like to save the waveform as</param>
    ''' <param name="singleWaveform">Returned waveform - if parameter is Smith than has complex Y data, otherwise there is no imaginary data</param>
    ''' <param name="transfer">REAL OR ASCII Data transfer</param>
    ''' <remarks>
    ''' If the measurement format is smith chart, than the returned data includes the complex impedance. If the display format is
    ''' Real or Magnitude or anything other than smith chart than only the real data is returned.
    ''' 
    ''' If the parameter is not a measurement trace is returns VNAErrors.CalculateDataBinaryTransferFailed
    ''' </remarks>
    Public Function GetTraceData(ByVal singleTrace As Trace, ByVal saveName As String, ByRef singleWaveform As CybeRia.Waveform, Optional transfer As Global.CybeRia.TransferFormat = Global.CybeRia.TransferFormat.Real32) As VNAErrors Implements IAgilentVNA.GetTraceData

        Dim IVIINSTR As IEEEBinaryType = IEEEBinaryType.BinaryType_R4
        ' Start, stop and point count are read from the instrument at call time; they set the X
        ' axis of the returned waveform.
        Dim Fstart As Double = Me.StartFrequency 'GigaHertz
        Dim Fstop As Double = Me.StopFrequency       'GigaHertz
        Dim numberPoints As Double = Me.NumberOfPoints    '1601 Points
        ' deltaf = (stop - start) / (points - 1), so 1e6 to 1e9 Hz over 1001 points gives 999000
        ' Hz per step; with one point the Double division gives Infinity rather than an exception.
        Dim deltaf As Double = (Fstop - Fstart) / (numberPoints - 1)


        'Set data transfer protocol
        Me.Write("FORMAT:BORDER NORMAL")

        ' Only TransferFormat.ASCII selects text transfer; every other value, including Real32,
        ' uses 32-bit real binary.
        Select Case transfer

            Case TransferFormat.ASCII
                Me.Write("FORM:DATA ASC")

            Case Else
                ' Byte order was set to NORMAL just above, which the binary read depends on.
                Me.Write("FORM:DATA REAL,32")

        End Select

        'Set trigger mode to "HOLD" so the data doesn't change during average reading the trace
        Me.Write("INITiate:CONTinuous OFF")

        'Send trigger now to collect single sweep readings
        Me.Write("INITiate:IMMediate")

        'Check that pending operations are complete (blocks subsequent commands from being sent)
        Dim opcCheck As String = Me.QueryString("*OPC?")

        'System sampling
        System.Threading.Thread.Sleep(1000)

        'Select the trace wanted.
        Dim traceSelected As VNAErrors = Me.SelectTrace(singleTrace)

        ' The trace is selected after the sweep has finished, so a missing trace is reported only
        ' after a full acquisition.
        If traceSelected <> VNAErrors.NoError Then

            ' Continuous sweep is restored before the early return.
            Me.Write("INITiate:CONTinuous ON")
            Return traceSelected

        End If

        'Query and setup waveform arrays
        Dim singleTraceData As Double() = New Double() {} 'prevents a compiler warning


        ' The ASCII and binary paths both fill singleTraceData with interleaved real and imaginary
        ' values for the named trace.
        If transfer = TransferFormat.ASCII Then

            'Use ASCII to output by default
            Dim retString As String() = Me.QueryString("CALCulate:Data:Trace? '" & singleTrace.MeasurementName & "', SDATa").Split(","c)

            'If ASCCI just step through each element in the array and strip out the data type
            ReDim singleTraceData(retString.Length - 1)

            'step through and uses tryparse for real + imag data
            For i As Integer = 0 To retString.Length - 1

                ' TryParse uses the current culture; the first entry that fails to parse stops the
                ' method with AsciiToDoubleConversionFailed, after continuous sweep is restored.
                If Double.TryParse(retString(i), singleTraceData(i)) = False Then
                    Me.Write("INITiate:CONTinuous ON")
                    Return VNAErrors.AsciiToDoubleConversionFailed

                End If
            Next


        Else
            ' The binary path uses QueryBinary's default element type.
            singleTraceData = Me.QueryBinary("CALCulate:Data:Trace? '" & singleTrace.MeasurementName & "', SDATa")

        End If

        ' The point count is half the array length, rounded down, so an 11-element array gives 5
        ' points.
        Dim outputDataPoints As Integer = singleTraceData.Length \ 2

        Dim realData(outputDataPoints - 1) As Double
        Dim imaginaryData(0) As Double
        Dim includeCmplxData As Boolean = True

        'Check if there is no imaginary data (ASCII format)
        If singleTraceData(1) = 0 AndAlso singleTraceData(singleTraceData.Length - 1) = 0 Then
            ' Imaginary data counts as absent only when element 1 and the last element are both
            ' exactly 0; the waveform then carries real data only.
            includeCmplxData = False

        Else

            ' The imaginary array is resized only when complex data is kept; otherwise it stays at
            ' one element and is not used.
            ReDim imaginaryData(outputDataPoints - 1)

        End If

        'Split real and complex data out of the array
        For i As Integer = 1 To realData.Length

            ' Values are interleaved real/imaginary, so for point i the real part is at 2i - 2 and
            ' the imaginary part at 2i - 1; point 3 reads indices 4 and 5.
            realData(i - 1) = singleTraceData(i * 2 - 2)


            If includeCmplxData = True Then
                ' Imaginary values are copied only in the complex case, which matches the
                ' one-element array otherwise.
                imaginaryData(i - 1) = singleTraceData(i * 2 - 1)

            End If


        Next i
        'Parse the output to a waveform structure
        If includeCmplxData = True Then
            ' The Y name is saveName, a space, then the measurement name, so "Run1" and "Trc1"
            ' give "Run1 Trc1"; the X axis starts at Fstart and steps by deltaf.
            singleWaveform = New Waveform(New XData(singleTrace.xUnits, Fstart, deltaf), New YData(saveName & " " & singleTrace.MeasurementName, singleTrace.yPrimaryUnits, realData, singleTrace.ySecondaryUnits, imaginaryData))

        Else
            ' Real-only waveform, built with the same X axis and name as the complex one.
            singleWaveform = New Waveform(New XData(singleTrace.xUnits, Fstart, deltaf), New YData(saveName & " " & singleTrace.MeasurementName, singleTrace.yPrimaryUnits, realData))

        End If

        'Reset acquisition mode
        Me.Write("INITiate:CONTinuous ON")

        ' Continuous sweep has been restored just above, as on the early returns.
        Return VNAErrors.NoError

    End Function
    ''' <summary>
    ''' Get S-parameters from the VNA by specifying ports only. The information is returned as a Waveform structure
    ''' </summary>
    ''' <param name="portList">Array of port numbers to be read out of the VNA</param>
    ''' <returns>Error code</returns>
    ''' <remarks></remarks>
    Public Function GetSParameters(ByVal portList As Integer(), ByRef sParameters As WaveformCollection, Optional ByVal transfer As TransferFormat = TransferFormat.Real32) As VNAErrors Implements IAgilentVNA.GetSParameters

        'Clear sParameters collection to start adding new waveforms
        sParameters.Clear()

        'Check CAT to see if an S-parameter is active

        ' The catalog reply lists name and parameter as separate comma fields, so one trace gives
        ' two entries and empty fields are dropped.
        Dim catalogFields As String() = Me.QueryString("CALC:PAR:CAT?").Split({","c}, StringSplitOptions.RemoveEmptyEntries)

        'If one or more measurements are present, select the first one
        If catalogFields.Length > 1 Then

            ' The first entry loses its leading single quote and any double quotes, so "'Trc1"
            ' becomes "Trc1".
            catalogFields(0) = catalogFields(0).TrimStart("'"c).Replace("""", "")

            ' A trace is selected only when the catalog has more than one field, which covers any
            ' catalog holding at least one name and parameter pair.
            Me.Write("CALC:PAR:SEL '" & catalogFields(0) & "'")

        End If


        'Set the data transfer format to real/imaginary data
        Me.Write("FORMAT:BORDER NORMAL")
        ' The binary read below depends on these two format settings, which are always REAL,32
        ' here.
        Me.Write("FORMAT:DATA REAL,32")

        'Get the number of points - loop counter needed for dimensioning purposes
        Dim numberPoints As Integer = Me.NumberOfPoints

        'Setup the trigger mode to "HOLD" so the data does not change as the average is read
        Me.Write("INITiate:CONTinuous OFF")

        'Trigger VNA to perform a measurement
        Me.Write("INITiate:IMMediate")

        'Query OPC to check that pending operations are complete (block active function when acquisition is running)
        Dim opcCheck As String = Me.QueryString("*OPC?")

        ' A fixed 1000 ms pause follows *OPC? before the data request.
        System.Threading.Thread.Sleep(1000)

        '(2) S-Parameters - 4, 8, or 12 Parameters)
        Dim sRaw As Double() = {}
        ' The write and read are separate calls, and ReadBinary is used with its default 4-byte
        ' real format.
        Me.Write("CALC:DATA:CALL? SDATA")
        ' sRaw is expected to hold one block of N interleaved complex points per parameter of the
        ' channel, in the order of CALC:DATA:CALL:CAT?.
        sRaw = Me.ReadBinary

        'Take the VNA back to running the display
        Me.Write("INITiate:CONTinuous ON")

        ' When no data comes back, continuous sweep has already been turned back on before the
        ' error is returned.
        If sRaw Is Nothing Then Return VNAErrors.MeasurementNameNotFoundOnVNA

        'Strings for parameter names
        Dim paramNames As String = ""
        Dim waveformNameList As String = ""

        'Build the string to ask for the various parameters in SCPI notation
        For first As Integer = 0 To portList.Length - 1
            For second As Integer = 0 To portList.Length - 1

                ' Names are built row by row over portList, so {1, 2} gives S11, S12, S21, S22.
                paramNames &= "S" & portList(first) & portList(second) & ","
                ' The underscore form gives S1_1, S1_2, S2_1, S2_2 for {1, 2}; these become the
                ' waveform names.
                waveformNameList &= "S" & portList(first) & "_" & portList(second) & ","

            Next
        Next

        paramNames = paramNames.TrimEnd(","c)
        waveformNameList = waveformNameList.TrimEnd(","c)
        ' The number of names, the square of portList.Length, sets how many blocks are read from
        ' sRaw.
        Dim waveformNames As String() = waveformNameList.Split(","c)
        Dim paramNameList As String() = paramNames.Split(","c)
        ' sRaw holds the channel's parameters in the order of this catalog.
        Dim channelParams As String() = Me.QueryString("CALC:DATA:CALL:CAT?").Trim().Trim("'"c, """"c).Split(","c)

        ' Name p takes the block of its parameter in the catalog, which starts at block * N * 2;
        ' with N = 3 and block 1, real parts come from indices 6, 8, 10 and imaginary parts from
        ' 7, 9, 11.
        For p As Integer = 1 To waveformNames.Length

            Dim realValues(numberPoints - 1) As Double
            Dim imaginaryValues(numberPoints - 1) As Double
            Dim block As Integer = Array.IndexOf(channelParams, paramNameList(p - 1))
            If block < 0 Then Return VNAErrors.MeasurementNameNotFoundOnVNA

            For j As Integer = 0 To numberPoints - 1

                'Extract the real and imaginary parts
                realValues(j) = sRaw(j * 2 + block * numberPoints * 2)
                ' If sRaw holds fewer blocks than the catalog names, this index throws
                ' IndexOutOfRangeException.
                imaginaryValues(j) = sRaw(j * 2 + 1 + block * numberPoints * 2)

            Next

            ' The step is recomputed on each pass, each time with two frequency queries.
            Dim deltaf As Double = (Me.StopFrequency - Me.StartFrequency) / (numberPoints - 1)

            ' The X axis is scaled to GHz by dividing by 1e9, so a 1e6 Hz start becomes 0.001.
            sParameters.Add(New Waveform(New XData("GHz", Me.StartFrequency / 1000000000, deltaf / 1000000000), New YData(waveformNames(p - 1), "Real", realValues, "Imag", imaginaryValues)))

        Next

        Return VNAErrors.NoError

    End Function
    ''' <summary>
    ''' Read the file locations in a VNA directory
    ''' </summary>
    ''' <param name="VNADirectory">File path to read from</param>
    ''' <returns>String array of files and folders</returns>
    ''' <remarks></remarks>
    Public Function ReadFileCatalog(ByVal VNADirectory As String) As String()

        'Get a catalog of all currently named traces
        Return Me.QueryString("MMEM:CAT? '" & VNADirectory & "'").Split(","c)

    End Function
    ''' <summary>
    ''' Return a catalog of the trace names and measurement parameters currently defined on the VNA
    ''' </summary>
    ''' <returns>String Array of trace names:parameters</returns>
    ''' <remarks>Real/comples S-parameter measurements are listed</remarks>
    Public Function ReadTraceCatalog() As String()

        ' The extended catalog reply is stripped of outer double quotes and split on line feeds;
        ' only the first line is parsed below.
        Dim response As String() = Me.QueryString("CALC:PAR:CAT:EXT?").Trim(""""c).Split(ControlChars.Lf)

        'Need to read the first element of the array (returns a data type, trace name, parameter)
        Dim response2 As String() = response(0).Trim(""""c).Split(","c)

        'Need to redim the array eliminating the data type values (should be a string of 'real, complex')
        Dim traceNameList(CInt(response2.Length / 2) - 1) As String
        ' counter indexes the output array, which has one slot for each name and parameter pair.
        Dim counter As Integer = 0


        'Check for no trace definitions (sometimes will return NO CATALOG if it is empty)
        If response2(0).Contains("NO CATALOG") Then

            'If no catalog, return an array with "NO CATALOG" as the response
            Return {"NO CATALOG"}


        Else

            ' Fields are taken in pairs, so "Trc1,S11,Trc2,S21" gives {"Trc1,S11", "Trc2,S21"};
            ' AddTrace and DeleteSingleTrace search this "name,parameter" form.
            For i As Integer = 0 To response2.Length - 1 Step 2

                'Build an array with no data type. Also remove complex response information.
                traceNameList(counter) = response2(i) & "," & response2(i + 1)

                counter += 1

            Next

            ' The returned list holds one "name,parameter" string per defined trace.
            Return traceNameList

        End If

    End Function
    ''' <summary>
    ''' Activate the VNA E-calibration module and perform a stored cal
    ''' </summary>
    ''' <param name="folderPath">VNA folder path to store the calibration data</param>
    ''' <param name="fileName">File Name with the cal data</param>
    ''' <param name="portsToCalibrate">Array of port numbers to do the cal on</param>
    ''' <remarks></remarks>
    Public Function RunECalibration(ByVal folderPath As String, ByVal fileName As String, ByVal portsToCalibrate As Integer()) As VNAErrors

        'clean up any uneeded extension
        fileName = fileName.TrimEnd("."c)

        ' Trailing dots are already removed; the pattern checks only that the name begins with a
        ' word character, so "cal 1" and "_c" pass, while "-cal" or a name over 255 characters
        ' returns InvalidCalibrationName before any command.
        If Regex.IsMatch(fileName, "^\w+") = False OrElse fileName.Length > 255 Then
            Return VNAErrors.InvalidCalibrationName

        End If

        ' The loop body runs once: calInstance becomes True after all steps complete, and every
        ' other exit is a Return.
        Dim calInstance As Boolean = False

        While calInstance = False
            'Select and S-parameter trace
            Me.Write("CALC:PAR:SEL 'CH1_S11_1'")

            'Get information about the ECAL connections from the VNA
            Dim connectArray As String() = Me.QueryString("SENS:CORR:COLL:CKIT:INF? ECAL1").Trim(""""c).Split(","c)
            ' There is one connector entry per port, ports 1 to 4.
            Dim portConnectors(3) As String       '4-port VNA

            '(4-port models only)
            If connectArray.Length >= 10 Then

                'ZBT 1 _4:Port 4			
                Dim deviceEntry() As String = connectArray(2).Trim.Split(":"c)
                ' The number of space-separated tokens after the first colon of entry 2 decides
                ' how many of the following entries, starting at index 3, are read.
                Dim deviceConnections As String() = deviceEntry(1).Trim.Split(" "c)

                'Find the number of device connections by counting the numbers attached to the "ZBT" command
                For i As Integer = 0 To deviceConnections.Length - 1

                    Dim portEntry As String() = connectArray(i + 3).Split(":"c)
                    ' Each port connector is the text after the first colon of its entry.
                    portConnectors(i) = portEntry(1)

                Next

                'Force the connection between the remaining ports between female calibration ports
                'This code works for a four-port VNA with two female connections
                If deviceConnections.Length = 2 Then

                    'Repeat the values - indicates that ports 3 and 4 have the same calibration devices on them as 1 and 2
                    portConnectors(2) = portConnectors(0)
                    ' With exactly two tokens, ports 3 and 4 reuse the connectors of ports 1 and
                    ' 2; with any other count, unfilled entries are Nothing and concatenate as
                    ' empty text.
                    portConnectors(3) = portConnectors(1)

                End If

            Else
                ' A reply of fewer than 10 fields returns before any guided-calibration command is
                ' sent.
                Return VNAErrors.ECalErrorECalNotConnected

            End If

            'NOTE: kitEntry REMAINED AS A STRING (SINCE ALL AGREE, THIS WILL BE THE ECAL CAL KIT NAME
            Dim kitEntry As String() = connectArray(0).Split(":"c)
            ' The kit name is the trimmed text after the first colon of entry 0; it is sent with "
            ' ECal" appended, so "K1" becomes 'K1 ECal' for all four ports.
            kitEntry(1) = kitEntry(1).Trim

            ' Connector and kit assignments are written for all four ports, whatever
            ' portsToCalibrate holds.
            Me.Write("SENS:CORR:COLL:GUID:CONN:PORT1 '" & portConnectors(0) & "'")
            Me.Write("SENS:CORR:COLL:GUID:CONN:PORT2 '" & portConnectors(1) & "'")
            Me.Write("SENS:CORR:COLL:GUID:CONN:PORT3 '" & portConnectors(2) & "'")
            Me.Write("SENS:CORR:COLL:GUID:CONN:PORT4 '" & portConnectors(3) & "'")

            Me.Write("SENS:CORR:COLL:GUID:CKIT:PORT1 '" & kitEntry(1) & " ECal'")
            Me.Write("SENS:CORR:COLL:GUID:CKIT:PORT2 '" & kitEntry(1) & " ECal'")
            Me.Write("SENS:CORR:COLL:GUID:CKIT:PORT3 '" & kitEntry(1) & " ECal'")
            Me.Write("SENS:CORR:COLL:GUID:CKIT:PORT4 '" & kitEntry(1) & " ECal'")

            ' portOrientations collects the orientation replies checked in each step below.
            Dim portOrientations(3) As Integer

            'Check if the VNA Ecal port is connected - step through each of the ports selected and verify measurement states
            Me.Write("SENS:CORR:COLL:GUID:THRU:PORTS 1,2,1,3,1,4")

            'Setup the ECal dialogs
            Me.Write("sens:corr:coll:guid:init")

            'Find the step number - for loop counter
            Dim steps As Integer = CInt(Me.QueryDouble("sens:corr:coll:guid:steps?"))


            ' The step loop uses the shared field i, which also selects the step description, the
            ' port to check (the listed ports in turn, so any step count runs through once) and
            ' the standard to acquire.
            For i = 1 To steps

' RetryStep jumps back here, so a repeated step fetches its description again and shows the dialog
' again.
RetryStep:
                Dim stepDescription As String = ""

                stepDescription = Me.QueryString("sens:corr:coll:guid:desc? " & i)
                ' The modal OK/Cancel box blocks until the operator answers; its title reads, for
                ' example, "E Calibration Step 2 of 6".
                Dim result As MsgBoxResult = MsgBox(stepDescription, MsgBoxStyle.OkCancel, "E Calibration Step " & i & " of " & steps)

                'cancel cal and return error
                If result = MsgBoxResult.Cancel Then
                    ' Cancel returns at once; nothing here sends the guided abort, and
                    ' AbortECalibration is the separate call for that.
                    Return VNAErrors.ECalVNAPortNotConnected

                End If

                'verify device connections by turning off orientation detect
                Me.Write("SENS:CORR:PREF:ECAL:ORI OFF")

                ' An orientation reply of 0 for either port repeats the step; any exception, such
                ' as a non-numeric reply, waits 100 ms and repeats it.
                Try
                    'compare port numbers from table with ECal module
                    portOrientations(0) = CInt(Me.QueryString("SENS:CORR:CKIT:ECAL:ORI? " & portsToCalibrate(0)))
                    portOrientations(i Mod portsToCalibrate.Length) = CInt(Me.QueryString("SENS:CORR:CKIT:ECAL:ORI? " & portsToCalibrate(i Mod portsToCalibrate.Length)))

                    'repeat the step if a port is not connected
                    If portOrientations(0) = 0 Or portOrientations(i Mod portsToCalibrate.Length) = 0 Then
                        ' The GoTo reruns the whole step, dialog included, so the operator can fix
                        ' the connection before it is checked again.
                        GoTo RetryStep

                    End If

                Catch ex As Exception

                    Threading.Thread.Sleep(100)
                    ' After the 100 ms pause the step restarts from its description query.
                    GoTo RetryStep

                End Try


                'Receive device info to determine number of standards read.
                'This doesn't seem to be needed - Read ESR bit for each step to verify measurement.
                Dim eventStatus As Byte = CByte(Me.QueryString("*ESR?"))

                'start data acquisition for the current step
                Me.Write("SENS:CORR:COLL:GUID:ACQ STAN" & i & ", ASYN")

                'Ask if the parameter has been correctly received
                Me.Write("*OPC")
                ' The *ESR? read just before the acquisition clears the event register, so the
                ' wait below reacts only to events from this step; *OPC sets the
                ' operation-complete bit once the asynchronous acquisition finishes.
                eventStatus = 0
                While eventStatus = 0
                    Threading.Thread.Sleep(500)
                    ' Any nonzero register value ends the wait, error bits included; the poll runs
                    ' every 500 ms.
                    eventStatus = CByte(Me.QueryString("*ESR?"))
                End While

            Next

            ' Setting the flag here ends the surrounding While after this pass.
            calInstance = True

            ' The guided result is saved before the name check, so the new set exists when a
            ' same-named old set is removed.
            Me.Write("SENS:CORR:COLL:GUID:SAVE 1")

            'Need to check if there is an existing calibration with the same name
            'Get a catalog of all currently named traces
            Dim calCatalog As String() = Me.QueryString("SENS:CORR:CSET:CAT? NAME").Replace("""", "").Trim.Split(","c)

            'Check if the desired Trace.Name is in the list
            For i = 0 To calCatalog.Length - 1

                'The string array returned from CALC:PAR:CAT has an extra "'" on the beginning, need to strip it off.
                If calCatalog(i) = fileName Then

                    'Delete old calibration
                    Me.Write("SENS:CORR:CSET:CAT? GUID")

                    ' The GUID catalog is read as a separate write and read, and the entry at the
                    ' same index as the matching name is deleted; for names "A,B", GUIDs "g1,g2"
                    ' and fileName "B", g2 is deleted.
                    Dim calGuids As Object() = Me.ReadString.Split(","c)

                    'if same then call delete 
                    Me.Write("SENS:CORR:CSET:DEL '" & calGuids(i) & "'")

                    ' Only the first set with a matching name is removed.
                    Exit For

                End If

            Next i

            'assign name to the current cal file and deactivate E-Cal control
            Me.Write("SENS:CORR:CSET:NAME '" & fileName & "'")


        End While


        ' NoError is returned once the rename command has been sent.
        Return VNAErrors.NoError


    End Function
    ''' <summary>
    ''' Sends the guided-calibration abort; RunECalibration does not call it on Cancel.
    ''' </summary>
    Public Sub AbortECalibration()

        'Force abort an ECalibration (error control for the ECal RunCalibration() function
        Me.Write("SENS:CORR:COLL:GUID:ABOR")

    End Sub
    ''' <summary>
    ''' Read the calibration catalog from the VNA
    ''' </summary>
    ''' <returns>List of all calibration profiles</returns>
    ''' <remarks></remarks>
    Public Function ReadCalibrationCatalog() As String()

        'Get a catalog of all currently named traces
        Return Me.QueryString("SENS:CORR:CSET:CAT? Name").Split(","c)

    End Function

#End Region
#Region "Properties"
    ''' <summary>
    ''' The default directory for saving states and loading states
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DefaultSaveLocation As String
        Get
            ' The stored folder is used only by LoadState, which removes trailing forward slashes
            ' before joining it to a file name.
            Return mDefaultSaveLocation
        End Get
        Set(ByVal value As String)
            ' The setter stores the value without any checks.
            mDefaultSaveLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the defined firmware revision and can be used to detect the VNA manufacturer and model number.
    ''' </summary>
    ''' <returns>Firmware version on the VNA</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FirmwareRevision As String
        Get
            ' Each read sends a fresh *IDN? query through VNAIdentification.
            ' Returns the fourth comma field of the reply; a reply with fewer than four fields
            ' throws IndexOutOfRangeException.
            Return Me.VNAIdentification.Split(","c)(3)
        End Get
    End Property
    ''' <summary>
    ''' Check if correction is enabled
    ''' </summary>
    ''' <returns>True or False if correction is enabled for the active trace</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CorrectionEnabled As Boolean
        Get
            ' CBool turns the numeric reply "1" or "0" into True or False.
            Return CBool(Me.QueryString("SENS:CORR:STAT?"))
        End Get
    End Property
    ''' <summary>
    ''' Set or read balanced state mode
    ''' </summary>
    ''' <value>Sets mode according to BalancedMode enumeration</value>
    ''' <returns>Returns BalancedModeEnum state</returns>
    ''' <remarks></remarks>
    Public Property CurrentTopologyMode As BalancedMode
        Get
            ' Checks run in order on substrings of the device-mode reply.
            Dim activeMode As String = Me.QueryString("CALC:FSIM:BAL:DEV?")

            If activeMode.Contains("BBAL") = True Then
                Return BalancedMode.BalancedBalanced
            ElseIf activeMode.Contains("SBAL") = True Then
                Return BalancedMode.SingleEndedBalanced
            ElseIf activeMode.Contains("SSB") = True Then

                Return BalancedMode.SingleSingleBalanced

            Else

                ' An unrecognised mode returns 0 converted to BalancedMode.
                Return 0

            End If

        End Get
        Set(ByVal value As BalancedMode)
            ' Values outside the three listed modes write nothing.
            Select Case value

                Case Is = BalancedMode.BalancedBalanced
                    Me.Write("CALC:FSIM:BAL:DEV BBAL")
                Case Is = BalancedMode.SingleEndedBalanced
                    Me.Write("CALC:FSIM:BAL:DEV SBAL")
                Case Is = BalancedMode.SingleSingleBalanced
                    Me.Write("CALC:FSIM:BAL:DEV SSB")

            End Select

        End Set
    End Property
    ''' <summary>
    ''' Sets or reads the VNA start sweep frequency
    ''' </summary>
    ''' <value>Frequency value (Hz)</value>
    ''' <returns>Current frequency value of VNA (Hz)</returns>
    ''' <remarks></remarks>
    Public Property StartFrequency As Double Implements CybeRia.IAgilentVNA.StartFrequency
        Get
            ' Every read queries the instrument, so repeated reads in a loop each cost a round
            ' trip.
            Return Me.QueryDouble("SENS:FREQ:STAR?")
        End Get
        Set(ByVal value As Double)
            ' The value is turned into text by string concatenation before it is sent.
            Me.Write("SENS:FREQ:STAR " & value)
        End Set
    End Property
    ''' <summary>
    ''' Sets or reads the VNA end sweep frequency value
    ''' </summary>
    ''' <value>Frequency value (Hz)</value>
    ''' <returns>Current frequency value of VNA (Hz)</returns>
    ''' <remarks></remarks>
    Public Property StopFrequency As Double Implements CybeRia.IAgilentVNA.StopFrequency
        Get
            Return Me.QueryDouble("SENS:FREQ:STOP?")
        End Get
        Set(ByVal value As Double)
            Me.Write("SENS:FREQ:STOP " & value)
        End Set
    End Property
    ''' <summary>
    ''' Sets or reads the VNA discrete frequency points sweep value
    ''' </summary>
    ''' <value>Discrete measurement points in the sweep</value>
    ''' <returns>Measurement points in the current sweep</returns>
    ''' <remarks></remarks>
    Public Property NumberOfPoints As Integer Implements CybeRia.IAgilentVNA.NumberOfPoints
        Get
            ' CInt converts the reply, and throws InvalidCastException on non-numeric text.
            Return CInt(Me.QueryString("SENS:SWE:POIN?"))
        End Get
        Set(ByVal value As Integer)
            ' Values below 1 become 1, so 0 points is sent as 1.
            If value < 1 Then
                value = 1
            ElseIf value > 32001 Then
                value = 32001
            End If


            ' Only the clamped value is sent.
            Me.Write("SENS:SWE:POIN " & value)
        End Set
    End Property

    ''' <summary>
    ''' Sets or reads the VNA IF Bandwidth sweep value
    ''' </summary>
    ''' <value>IF Bandwidth value (Hz)</value>
    ''' <returns>Current IF Bandwidth value of VNA (Hz)</returns>
    ''' <remarks></remarks>
    Public Property IFBandwidth As Integer Implements CybeRia.IAgilentVNA.IFBandwidth
        Get
            Return CInt(Me.QueryString("SENS:BWID?"))
        End Get
        Set(ByVal value As Integer)


            ' Bandwidth is clamped to 10..100000 Hz, so 250000 is sent as 100000.
            If value < 10 Then
                value = 10
            ElseIf value > 100000 Then
                value = 100000
            End If

            Me.Write("SENS:BWID " & value)
        End Set
    End Property

    ''' <summary>
    ''' Reads the active VNA trace x-data
    ''' </summary>
    ''' <returns>Active trace frequency data in Hz</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SelectedTraceXData As Double()
        Get


            ' Reads the stimulus values of the selected trace through QueryBinary as 4-byte reals.
            Return Me.QueryBinary("CALC:X?", IEEEBinaryType.BinaryType_R4)

        End Get
    End Property
    ''' <summary>
    ''' Returns the active VNA trace y-data
    ''' </summary>
    ''' <returns>Active trace data</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SelectedTraceYData As Double()
        Get
            ' Always reads channel 1 formatted data as 4-byte reals, whatever channel the selected
            ' trace belongs to.
            Return Me.QueryBinary("CALC1:DATA? FDATA", Ivi.Visa.Interop.IEEEBinaryType.BinaryType_R4)

        End Get
    End Property
    ''' <summary>
    ''' Reads the current calibration name from the VNA
    ''' </summary>
    ''' <returns>String value of the calibration file</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LoadedCalibration As String
        Get
            ' Returns the raw reply text, without trimming or removing quotes.
            Return Me.QueryString("SENS:CORR:CSET:ACT? NAME")
        End Get
    End Property
    ''' <summary>
    ''' Reads currently active trace name string
    ''' </summary>
    ''' <returns>Active trace name</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SelectedTraceName As String
        Get
            ' Returns the raw reply text for the selected trace name.
            Return Me.QueryString("CALC:PAR:SEL?")
        End Get
    End Property
    ''' <summary>
    ''' Display format of active trace
    ''' </summary>
    ''' <value>Select display format by DisplayFormat enumeration</value>
    ''' <returns>DisplayFormat enumeration of active trace</returns>
    ''' <remarks></remarks>
    Public Property SelectedTraceDisplayFormat As DisplayFormat
        Get
            ' Each read queries the format of the selected trace.
            Dim formatString As String = Me.QueryString("CALC:FORM?")

            ' Substring tests run in this order, and the first match wins.
            If formatString.Contains("MLOG") Then
                Return DisplayFormat.LogMag
            ElseIf formatString.Contains("MLIN") Then
                Return DisplayFormat.LinMag
            ElseIf formatString.Contains("GDEL") Then
                Return DisplayFormat.GroupDelay
            ElseIf formatString.Contains("IMAG") Then
                Return DisplayFormat.Imaginary
            ElseIf formatString.Contains("PHAS") Then
                Return DisplayFormat.Phase
            ElseIf formatString.Contains("POL") Then
                Return DisplayFormat.Polar
            ElseIf formatString.Contains("REAL") Then
                Return DisplayFormat.Real
            ElseIf formatString.Contains("SMIT") Then
                Return DisplayFormat.Smith
            ElseIf formatString.Contains("SADM") Then
                Return DisplayFormat.SmithAdmittance
            ElseIf formatString.Contains("SWR") Then
                Return DisplayFormat.SWR
            ElseIf formatString.Contains("UPH") Then
                Return DisplayFormat.UnwrappedPhase
            ElseIf formatString.Contains("CELS") Then
                Return DisplayFormat.Celsius
            ElseIf formatString.Contains("FAHR") Then
                Return DisplayFormat.Fahrenheit
            ElseIf formatString.Contains("KELV") Then
                ' Temperature formats are the last ones checked before the default.
                Return DisplayFormat.Kelvin

            Else
                'Default display
                Return DisplayFormat.LinMag


            End If

        End Get
        Set(ByVal value As DisplayFormat)
            ' Enum values without a case write nothing.
            Select Case value

                Case Is = DisplayFormat.LogMag
                    Me.Write("CALC:FORM MLOG")
                Case Is = DisplayFormat.LinMag
                    Me.Write("CALC:FORM MLIN")
                Case Is = DisplayFormat.GroupDelay
                    Me.Write("CALC:FORM GDEL")
                Case Is = DisplayFormat.Imaginary
                    Me.Write("CALC:FORM IMAG")
                Case Is = DisplayFormat.Phase
                    Me.Write("CALC:FORM PHAS")
                Case Is = DisplayFormat.Polar
                    Me.Write("CALC:FORM POL")
                Case Is = DisplayFormat.Real
                    Me.Write("CALC:FORM REAL")
                Case Is = DisplayFormat.Smith
                    Me.Write("CALC:FORM SMIT")
                Case Is = DisplayFormat.SmithAdmittance
                    Me.Write("CALC:FORM SADM")
                Case Is = DisplayFormat.SWR
                    Me.Write("CALC:FORM SWR")
                Case Is = DisplayFormat.UnwrappedPhase
                    Me.Write("CALC:FORM UPH")
                Case Is = DisplayFormat.Celsius
                    Me.Write("CALC:FORM CELS")
                Case Is = DisplayFormat.Fahrenheit
                    Me.Write("CALC:FORM FAHR")
                Case Is = DisplayFormat.Kelvin
                    Me.Write("CALC:FORM KELV")

            End Select
        End Set
    End Property
    ''' <summary>
    ''' Sets the state of VNA averaging
    ''' </summary>
    ''' <value>True or False</value>
    ''' <returns>True or False state for VNA averaging</returns>
    ''' <remarks></remarks>
    Public Property Averaging As Boolean
        Get

            Return CBool(Me.QueryString("SENS:AVER:STATE?"))
        End Get
        Set(ByVal value As Boolean)
            Me.Write("SENS:AVER:STAT " & If(value, "ON", "OFF"))
        End Set
    End Property
    ''' <summary>
    ''' Sets or returns the number of averages number used in VNA averaging
    ''' </summary>
    ''' <value>ZVB has a range of (1 - 65536)</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NumberAverages As Integer
        Get
            ' QueryDouble's result is rounded to an Integer by CInt.
            Return CInt(Me.QueryDouble("SENS:AVER:COUNT?"))
        End Get
        Set(ByVal value As Integer)
            ' Averages are clamped to 1..65536, so 0 becomes 1 and 100000 becomes 65536.
            If value < 1 Then
                value = 1
            ElseIf value > 65536 Then
                value = 65536
            End If


            ' Only the clamped count is sent.
            Me.Write("SENS:AVER:COUNT " & value)
        End Set
    End Property
    ''' <summary>
    ''' Returns the *IDN? string of the VNA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property VNAIdentification As String Implements CybeRia.IAgilentVNA.VNAIdentification
        Get
            ' Returns the raw *IDN? reply; FirmwareRevision splits it on commas.
            Return Me.QueryString("*IDN?")
        End Get
    End Property
    ''' <summary>
    ''' Set or Read the enable trace display settings
    ''' </summary>
    ''' <value>Set True to disable the trace display</value>
    ''' <returns>True if Trace Display is enabled, False if Trace Display is disabled</returns>
    ''' <remarks></remarks>
    Public Property TraceDisplay As Boolean
        Get
            Return CBool(Me.QueryString("DISP:ENAB?"))
        End Get
        Set(ByVal value As Boolean)
            Me.Write("DISP:ENAB " & If(value, "ON", "OFF"))
        End Set
    End Property

    ''' <summary>
    ''' Set Coupling Parameter - sets impulse response length/frequency resolution and suppresses aliasing
    ''' </summary>
    ''' <value>1 to 32 mulitpliers on how much the stimulus value is shifted</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CouplingParameters As Integer
        Get
            ' Returns the instrument's coupling value converted with CInt.
            Return CInt(Me.QueryString("CALC:TRAN:COUP:PAR?"))
        End Get
        Set(ByVal value As Integer)
            'Hard set to a limit of 32
            If value > 32 Then
                ' Only the upper bound is enforced: 40 becomes 32, while 0 or negative values are
                ' sent unchanged.
                value = 32

            End If
            ' The value is sent after the upper clamp.
            Me.Write("CALC:TRAN:COUP:PAR " & value)
        End Set
    End Property
    ''' <summary>
    ''' These overrides forward to the VISA base unchanged; they exist so the inherited I/O members
    ''' also satisfy IAgilentVNA through Implements.
    ''' </summary>
    Public Overrides Function QueryString(command As String) As String Implements IAgilentVNA.QueryString
        Return MyBase.QueryString(command)
    End Function

    Public Overrides Function QueryList(command As String, Optional separator As String = ",") As Double() Implements IAgilentVNA.QueryList
        Return MyBase.QueryList(command, separator)
    End Function

    Public Overrides Function ReadString() As String Implements IAgilentVNA.ReadString
        Return MyBase.ReadString()
    End Function

    ''' <summary>
    ''' The default element type is 4-byte real, which GetSParameters relies on for its binary read.
    ''' </summary>
    Public Overrides Function ReadBinary(Optional Format As IEEEBinaryType = IEEEBinaryType.BinaryType_R4) As Double() Implements IAgilentVNA.ReadBinary
        Return MyBase.ReadBinary(Format)
    End Function

    Public Overrides Function ReadList(Optional separator As String = ",") As Double() Implements IAgilentVNA.ReadList
        Return MyBase.ReadList(separator)
    End Function

    Public Overrides Sub Write(DataString As String) Implements IAgilentVNA.Write
        MyBase.Write(DataString)
    End Sub

    'System
    ''' <summary>
    ''' Toggle the state of the VNA display (TRUE = Open display, FALSE = Closed display)
    ''' </summary>
    ''' <remarks>Run the display to collect data then close the display since it uses a lot of processing power</remarks>
    Public WriteOnly Property EnableDisplay As Boolean
        Set(ByVal value As Boolean)
            ' True sends display update ON and False sends OFF; the property is write-only, so the
            ' state cannot be read back through it.
            If value = True Then
                Me.Write("SYST:DISP:UPD ON")
            Else
                Me.Write("SYST:DISP:UPD OFF")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Take the VNA out of remote control and display instrument parameters manually
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Local()

        ' The text is sent as an ordinary write through the inherited Write.
        Me.Write("@LOC")

    End Sub
#End Region
#Region "Module Specific"
    ''' <summary>
    ''' Enable the display
    ''' </summary>
    Public Sub EnableVNADisplay()

        ' Forwards to the EnableDisplay setter with True.
        Me.EnableDisplay = True

    End Sub
    ''' <summary>
    ''' Disable the display
    ''' </summary>
    Public Sub DisableVNADisplay()

        ' Forwards to the EnableDisplay setter with False.
        Me.EnableDisplay = False

    End Sub
    ''' <summary>
    ''' The trimmed reply string is converted implicitly to Double, so non-numeric text throws
    ''' InvalidCastException; with no access modifier the method is Public.
    ''' </summary>
    Function SweepTime() As Double

        'Return sweep time
        Return Me.QueryString("SWEep:TIME?").Trim
    End Function


#End Region

End Class
