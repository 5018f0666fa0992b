Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Threading
Imports Ivi.VISA.Interop

''' <summary>
''' Instrument driver built on the VISA base class. Every action is a SCPI string sent through Write
''' or a QueryString, QueryDouble or QueryBinary round trip. Properties such as StartFrequency,
''' NumberOfPoints and NumberofTraces keep no local copy and query the instrument on every read.
''' Methods like AddTrace and GetSParameters read those properties several times, and each read is a
''' bus transaction.
''' </summary>
Public Class E5071
    Inherits VISA
    Implements IAgilentVNA
    Public timeout As Integer

    ''' <summary>
    ''' Passes the device name and the timeout argument (default 120) to the VISA base constructor,
    ''' together with a fixed third argument of 2.
    ''' </summary>
    Public Sub New(ByVal deviceName As String, Optional ByVal timeout As Integer = 120)
        MyBase.New(deviceName, timeout, 2)
        Me.timeout = timeout
    End Sub
    ''' <summary>
    ''' Applies the four sweep settings through the property setters, one bus command each. The
    ''' IFBandwidth setter clamps IFBW to the 10 to 100000 range before sending it.
    ''' </summary>
    Sub AcquisitionSetup(ByVal startFreq As Double, ByVal stopFreq As Double, ByVal numberPoints As Integer, ByVal IFBW As Integer) Implements IAgilentVNA.AcquisitionSetup

        If stopFreq < startFreq Then
            Dim lowerFreq As Double = stopFreq
            stopFreq = startFreq
            startFreq = lowerFreq
        End If
        Me.StartFrequency = startFreq
        Me.StopFrequency = stopFreq
        Me.NumberOfPoints = numberPoints
        Me.IFBandwidth = IFBW

    End Sub
    ''' <summary>
    ''' Any exception thrown by either write is swallowed and reported only by a message box,
    ''' whatever its type. Callers therefore never learn that the preset failed.
    ''' </summary>
    Sub PresetSystem() Implements IAgilentVNA.PresetSystem
        ''' Presets analyzer settings, without acting as an instrument reset.
        Dim ech As Exception
        Try
            Write(":SYST:PRES")
            Write(":DISPlay:CCLear")

        Catch ech
            MessageBox.Show("GPIB Not Found Equipment Connected")
        End Try

        ''' Description: Presets analyzer settings, without acting as an instrument reset.
        ''' <see cref="VISA.Write"/>
    End Sub
    ''' <summary>
    ''' Sends the identification query and waits a fixed 3 seconds before reading. It returns the
    ''' whole reply and also hands back its comma-separated fields through ID_info, so a reply of
    ''' "A,B,C,D" gives four elements.
    ''' </summary>
    Function get_ID(ByRef ID_info() As String) As String
        Write("*IDN?")
        Thread.Sleep(3000)
        Dim Temp As String
        Temp = ReadString()
        ID_info = Temp.Split(",")
        Return Temp
    End Function
    ''' <summary>
    ''' The aperture text is appended to the command exactly as given, with no range check. The
    ''' function has no As clause, so it returns NoError boxed as Object no matter what the
    ''' instrument does.
    ''' </summary>
    Function SmoothingON(ByVal Percent As String)
        Write("CALC:SMO ON")
        Write("CALC:SMO:APER " & Percent)
        Return VNAErrors.NoError
    End Function
    ''' <summary>
    ''' Turns smoothing off for the active trace and always returns NoError, boxed as Object.
    ''' </summary>
    Function SmoothingOFF()

        Write("calculate:smoothing:state off")
        Return VNAErrors.NoError
    End Function
    Function LoadCalibration(ByVal filePathAndName As String) As VNAErrors Implements IAgilentVNA.LoadCalibration
        ''' Checks if a calibration exists at the specified location and loads the calibration if so.
        ''' file path and name including ".sta" extension
        ''' <see cref="VNAErrors"/>
        ''' <see cref="VISA.Write"/>
        ''' <see cref="ReadFileCatalog(String, Boolean, ByRef String())"/>

        Dim extension As String = Path.GetExtension(filePathAndName)
        ' The folder part is found by cutting the name and extension off the end of the full path.
        ' For example, "D:\CAL\A.sta" has length 12, the name has length 1 and the extension
        ' length 4. Remove(7) therefore keeps "D:\CAL\", trailing separator included, which is the
        ' folder passed to ReadFileCatalog.
        Dim fileName As String = Path.GetFileNameWithoutExtension(filePathAndName)
        Dim folderPath As String = filePathAndName.Remove(filePathAndName.ToCharArray.Length - fileName.ToCharArray.Length - extension.ToCharArray.Length)
        Dim catalog As String() = {}
        Dim errorLoad As VNAErrors = VNAErrors.NoError
        ' Check for valid characters in the file name
        If Not Regex.IsMatch(extension, "^[.]{1}[sS]{1}[tT]{1}[aA]{1}$") Then Return VNAErrors.InvalidCalibrationName
        ' Read for calibration existence
        errorLoad = ReadFileCatalog(folderPath, True, catalog)
        ' Only PathLengthTooLong can come back from ReadFileCatalog here, when the folder path is
        ' longer than 256 characters.
        If errorLoad <> VNAErrors.NoError Then
            Return errorLoad
        End If
        ' Check if calibration exists
        For i = 0 To catalog.Length - 1
            ' The match is a case-insensitive test of the whole catalog entry, quotes removed, so
            ' "a.STA" matches an entry "A.sta" but not "BA.STA".
            If catalog(i).Trim(ControlChars.Quote).ToLower = (fileName + extension).ToLower Then
                ' The instrument loads the file by the full path in double quotes, exactly as the
                ' caller gave it.
                Write("MMEM:LOAD " + ControlChars.Quote + filePathAndName + ControlChars.Quote)
                Return VNAErrors.NoError
            End If
        Next
        ' Returned when no catalog entry matched, which includes a folder that is empty or has no
        ' .sta files.
        Return VNAErrors.CalibrationNotFound
    End Function

    ''' <summary>
    ''' Each SetPortTopology overload is chosen by the structure type passed in. This one switches
    ''' the fixture simulator device to balanced-balanced, turns the simulator on through
    ''' EnableFixtureSimulator, then sends the four port numbers in the order Port1+, Port1-,
    ''' Port2+, Port2-.
    ''' </summary>
    Sub SetPortTopology(ByVal portTopology As BalBalPortTopology)
        ' Set to Balanced-Balanced topology
        Write("CALC:FSIM:BAL:DEV BBAL")
        ' Enables fixture simulator amd sets to BBAL
        Me.EnableFixtureSimulator = True
        ' Set port configuration using topology inputs
        Write("CALC:FSIM:BAL:TOP:BBAL " + CStr(portTopology.Port1Positive) + "," + CStr(portTopology.Port1Negative) + "," + CStr(portTopology.Port2Positive) + "," + CStr(portTopology.Port2Negative))
        ''' command format CALC<1-4>:FSIM:BAL:TOP:BBAL <Port1+>,<Port1->,<Port2+>,<Port2->
    End Sub
    ''' <summary>
    ''' Same sequence as the balanced-balanced overload, but for one single-ended port and one
    ''' balanced pair. Three port numbers are sent.
    ''' </summary>
    Sub SetPortTopology(ByVal portTopology As SEBalPortTopology)
        ' Set to Single-Ended Balanced Mode
        Write("CALC:FSIM:BAL:DEV SBAL")
        ' Enables fixture simulator amd sets to SBAL
        Me.EnableFixtureSimulator = True
        ' Set port configuration using topology inputs
        Write("CALC:FSIM:BAL:TOP:SBAL " + CStr(portTopology.SinglePort1) + "," + CStr(portTopology.BalPort2Positive) + "," + CStr(portTopology.BalPort2Negative))
        ''' command format CALC<1-4>:FSIM:BAL:TOP:SBAL <Port1>,<Port2+>,<Port2->
    End Sub
    ''' <summary>
    ''' Same sequence for two single-ended ports and one balanced pair. Four port numbers are sent
    ''' under the SSB port command.
    ''' </summary>
    Sub SetPortTopology(ByVal portTopology As SESEBalPortTopology)
        ' Set to Single-Single Balanced mode
        Write("CALC:FSIM:BAL:DEV SSB")
        ' Enables fixture simulator amd sets to SSB
        Me.EnableFixtureSimulator = True
        ' Set port configuration using topology inputs
        Write("CALC:FSIM:BAL:TOP:SSB:PPOR " + CStr(portTopology.SinglePort1) + "," + CStr(portTopology.SinglePort2) + "," + CStr(portTopology.BalPort3Positive) + "," + CStr(portTopology.BalPort3Negative))
        ''' command format CALC<1-4>:FSIM:BAL:TOP:SSB:PPOR <Port1>,<Port2>,<Balanced Port 3+>,<Balanced Port 3->
    End Sub
    ''' <summary>
    ''' The caller's structure is replaced by one built from the comma-separated reply. The reply
    ''' must have at least four fields, or indexing the response array throws.
    ''' </summary>
    Sub ReadPortTopology(ByRef portTopology As BalBalPortTopology)
        ' Read port configuration assuming Balanced-Balanced mode
        Dim response() As String = QueryString("CALC:FSIM:BAL:TOP:BBAL?").Split(",")
        ' Parse response and store into Balanced-Balanced structure
        portTopology = New BalBalPortTopology(CInt(response(0)), CInt(response(1)), CInt(response(2)), CInt(response(3)))
        ''' command format returns <Port1+>,<Port1->,<Port2+>,<Port2->
    End Sub
    ''' <summary>
    ''' Needs at least three fields in the reply, or indexing the response array throws.
    ''' </summary>
    Sub ReadPortTopology(ByRef portTopology As SEBalPortTopology)
        ' Read port configuration assuming Single-Ended Balanced mode
        Dim response() As String = QueryString("CALC:FSIM:BAL:TOP:SBAL?").Split(",")
        ' Parse response and store into Single-Ended Balanced structure
        portTopology = New SEBalPortTopology(CInt(response(0)), CInt(response(1)), CInt(response(2)))
        ''' command format returns <Port1>,<Port2+>,<Port2->
    End Sub
    ''' <summary>
    ''' Needs at least four fields in the reply, or indexing the response array throws.
    ''' </summary>
    Sub ReadPortTopology(ByRef portTopology As SESEBalPortTopology)
        ' Read port configuration assuming Single-Single Balanced mode
        Dim response() As String = QueryString("CALC:FSIM:BAL:TOP:SSB?").Split(",")
        ' Parse response and store into Single-Single Balanced structure
        portTopology = New SESEBalPortTopology(CInt(response(0)), CInt(response(1)), CInt(response(2)), CInt(response(3)))
        ''' command format returns <Port1>,<Port2>,<Balanced Port 3+>,<Balanced Port 3->
    End Sub

    ''' <summary>
    ''' Adds one named trace on channel 1. In order, it rejects a duplicate name, picks a slot (it
    ''' reuses trace 1 when it holds a ClearTraces placeholder, otherwise it raises the trace count
    ''' and selects the new last trace), defines the parameter, sets the display format, and then
    ''' applies either a time-domain transform or an equation. The count is raised before the
    ''' parameter is checked, so an InvalidMeasurementParameter or BalancedModeDoesNotExist return
    ''' still leaves the new trace on the instrument.
    ''' </summary>
    Function AddTrace(ByVal singleTrace As Trace) As VNAErrors Implements IAgilentVNA.AddTrace
        ' Track if a new trace was added to VNA. Only if there are no fixtures used.
        Dim addTraceTracker As Boolean = False
        ' Reads the number of traces present on the VNA
        Dim traceCount As Integer = Me.NumberofTraces
        ' Read existing trace names and store into string array
        Dim nameCatalog() As String = {String.Empty}
        ' TraceCatalog resizes nameCatalog to the trace count and strips the quotes from each
        ' name. A trace with an empty name appears as "(NO NAME)".
        TraceCatalog(nameCatalog)
        ' Check if trace name is unique
        For i As Integer = 0 To nameCatalog.Length - 1 Step 1
            ' The comparison is exact and case-sensitive, so "s21" and "S21" count as different
            ' names.
            If nameCatalog(i) = singleTrace.MeasurementName Then
                Return VNAErrors.MeasurementNameNotUnique
            End If
        Next
        '' Check if the newly added trace does not fit
        ' If trace is the first/default trace, check if measurement is unique and redefine trace
        If traceCount = 1 Then
            Dim tempTraceName As String = QueryString("CALC:PAR1:TNAM:DATA?").TrimEnd(ControlChars.Lf).Trim(ControlChars.Quote)
            ' Trace 1 is kept and overwritten only when its name, without quotes and line feed, is
            ' the ClearTraces placeholder or empty. Any other name causes a second trace to be
            ' created.
            If (tempTraceName <> "TemporaryName" AndAlso tempTraceName <> String.Empty) Then
                Me.NumberofTraces = traceCount + 1
                SelectTrace(traceCount + 1)
            End If
            ' If existing number present is 2 or higher, check then if VNA supports 16 traces
        Else
            ' A count above 15 means 16 or more traces already exist, and no more are added. For
            ' example, 15 existing traces become 16, but 16 return TraceOverflow.
            If (traceCount > 15) Then
                Return VNAErrors.TraceOverflow
            Else
                Me.NumberofTraces = traceCount + 1
                SelectTrace(traceCount + 1)
            End If
        End If
        '' Redefine trace parameters
        ' Store update VNA trace number into local variable
        traceCount = Me.NumberofTraces

        ' Define measurement parameter
        If Regex.IsMatch(singleTrace.Parameter, "^[sS]{1}[1-9]{2}$") Then
            ' A plain parameter is S followed by exactly two digits from 1 to 9, as in "S21". This
            ' test runs before BalancedMode is looked at, so a plain parameter is used even when
            ' the trace has a balanced mode set.
            Write("CALC1:PAR" + CStr(traceCount) + ":DEF " + singleTrace.Parameter)
            Write("CALC1:PAR" + CStr(traceCount) + ":TNAM:DATA " + ControlChars.Quote + singleTrace.MeasurementName + ControlChars.Quote)

        ElseIf singleTrace.BalancedMode = BalancedMode.BalancedBalanced Then
            ' Balanced-balanced parameters are S, then two mode letters from c/d, then two ports
            ' from 1/2, as in "SDD21" or "SCD12". Per-trace balance conversion is switched on
            ' before the parameter is sent.
            If Regex.IsMatch(singleTrace.Parameter, "^[sS][cCdD]{2}[12]{2}$") Then
                Write("CALC:FSIM:BAL:PAR" + CStr(traceCount) + ":STAT ON")
                Write("CALC:FSIM:BAL:PAR" + CStr(traceCount) + ":BBAL " + singleTrace.Parameter)
                Write("CALC1:PAR" + CStr(traceCount) + ":TNAM:DATA " + ControlChars.Quote + singleTrace.MeasurementName + ControlChars.Quote)
            Else
                Return VNAErrors.InvalidMeasurementParameter
            End If

        ElseIf singleTrace.BalancedMode = BalancedMode.SingleEndedBalanced Then
            ' The single-ended/balanced patterns allow forms such as "SSS11", "SSD12", "SDS21" and
            ' "SCC22". The pattern ties each letter combination to a fixed port pair.
            If Regex.IsMatch(singleTrace.Parameter, "^[sS]{3}11$|^[sS]{2}[cCdD]{1}12$|^[sS]{1}[dDcC]{1}[Ss]{1}21$|^[sS]{1}[cCdD]{2}22$") Then
                Write("CALC:FSIM:BAL:PAR" + CStr(traceCount) + ":STAT ON")
                Write("CALC:FSIM:BAL:PAR" + CStr(traceCount) + ":SBAL " + singleTrace.Parameter)
                Write("CALC1:PAR" + CStr(traceCount) + ":TNAM:DATA " + ControlChars.Quote + singleTrace.MeasurementName + ControlChars.Quote)
            Else
                Return VNAErrors.InvalidMeasurementParameter
            End If

        ElseIf singleTrace.BalancedMode = BalancedMode.SingleSingleBalanced Then
            ' The single-single-balanced patterns allow forms such as "SSS12", "SSD13", "SCS31"
            ' and "SDD33". Port 3 is the balanced one, so it takes a mode letter.
            If Regex.IsMatch(singleTrace.Parameter, "^[sS]{3}[12]{2}$|^[Ss]{2}[dDcC]{1}[12]{1}3$|^[Ss]{1}[dDcC]{1}[sS]{1}3[12]{1}$|^[Ss]{1}[cCdD]{2}33$") Then
                Write("CALC:FSIM:BAL:PAR" + CStr(traceCount) + ":STAT ON")
                Write("CALC:FSIM:BAL:PAR" + CStr(traceCount) + ":SSB " + singleTrace.Parameter)
                Write("CALC1:PAR" + CStr(traceCount) + ":TNAM:DATA " + ControlChars.Quote + singleTrace.MeasurementName + ControlChars.Quote)
            Else
                Return VNAErrors.InvalidMeasurementParameter
            End If
        Else
            ' Reached for a parameter that is not a plain S-parameter when the trace's
            ' BalancedMode is none of the three known modes.
            Return VNAErrors.BalancedModeDoesNotExist
        End If

        ' Define measurement display format
        Select Case singleTrace.DisplayFormat
            ' Each DisplayFormat value maps to one instrument format keyword for trace number
            ' traceCount, which is the trace just added or reused.
            Case DisplayFormat.LogMag
                Write("CALC:TRAC" + CStr(traceCount) + ":FORM MLOG")
            Case DisplayFormat.LinMag
                Write("CALC:TRAC" + CStr(traceCount) + ":FORM MLIN")
            Case DisplayFormat.Phase
                Write("CALC:TRAC" + CStr(traceCount) + ":FORM PHAS")
            Case DisplayFormat.GroupDelay
                Write("CALC:TRAC" + CStr(traceCount) + ":FORM GDEL")
            Case DisplayFormat.Smith
                Write("CALC:TRAC" + CStr(traceCount) + ":FORM SMIT")
            Case DisplayFormat.Polar
                Write("CALC:TRAC" + CStr(traceCount) + ":FORM POL")
            Case DisplayFormat.SWR
                Write("CALC:TRAC" + CStr(traceCount) + ":FORM SWR")
            Case DisplayFormat.Real
                Write("CALC:TRAC" + CStr(traceCount) + ":FORM REAL")
            Case DisplayFormat.Imaginary
                Write("CALC:TRAC" + CStr(traceCount) + ":FORM IMAG")
            Case DisplayFormat.UnwrappedPhase
                Write("CALC:TRAC" + CStr(traceCount) + ":FORM UPH")
            Case DisplayFormat.SmithAdmittance
                Write("CALC:TRAC" + CStr(traceCount) + ":FORM SADM")
            Case Else
                Write("CALC:TRAC" + CStr(traceCount) + ":FORM MLOG")
        End Select

        ' A DefineTransform.Parameter of -1 means no transform. The transform and equation
        ' branches exclude each other, and the equation is used only when no transform is defined.
        If singleTrace.DefineTransform.Parameter <> -1 Then
            ' Only frequency-swept traces can be transformed. Any other stimulus type returns
            ' before anything is written for the transform.
            If singleTrace.DefineTransform.Stimulus <> StimulusType.Frequency Then Return VNAErrors.StimulusTypeDoesNotExist
            ' Store current trace number points into local variable
            Dim numberPoints As Integer = Me.NumberOfPoints
            ' Query current VNA frequency span
            Dim freqSpan As Double = QueryDouble("SENS:FREQ:SPAN?")
            ' Calculate frequency resolution (constant across the sweep)
            Dim freqRes As Double = (numberPoints - 1) / freqSpan
            ' Compute lower and upper limits to the start and stop time of the transform
            Dim defStartTime As Double = singleTrace.DefineTransform.StartTime
            ' The start and stop times are clamped to plus or minus (points - 1) / span. For
            ' example, 201 points over a 1 GHz span give 200 / 1e9 = 200 ns, so a requested start
            ' of -500 ns becomes -200 ns. A stop of 100 ns is left unchanged.
            Dim defStopTime As Double = singleTrace.DefineTransform.StopTime
            ' Check if time start and stop are within pertainment range
            If defStartTime < -freqRes Then
                defStartTime = -freqRes
            ElseIf defStartTime > freqRes Then
                defStartTime = freqRes
            Else
                ' Start time is within the correct range
            End If
            If defStopTime < -freqRes Then
                defStopTime = -freqRes
            ElseIf defStopTime > freqRes Then
                defStopTime = freqRes
            Else
                ' Stop time is within the correct range
            End If
            ' Calculate time scale step limits
            Dim minTimeStep As Double = 0.45 / freqSpan
            ' The rise-time limits scale inversely with the span. With a 1 GHz span they are 0.45
            ' ns and 1.46 ns.
            Dim maxTimeStep As Double = 1.46 / freqSpan

            Dim defParameter As Double = singleTrace.DefineTransform.Parameter

            ' Select VNA measurement
            Write("CALC:PAR:SEL " + "'"c + singleTrace.MeasurementName + "'"c)
            ' Enable Transform
            Write("CALC:TRAN:TIME:STAT ON")
            ' Define Start Time
            Write("CALC:TRAN:TIME:START " + CStr(defStartTime))
            ' Define Stop Time
            Write("CALC:TRAN:TIME:STOP " + CStr(defStopTime))

            ' A Parameter of 0 leaves the instrument's rise time as it is. Any other value is
            ' clamped to the limits above; for example, 0.1 ns with a 1 GHz span is sent as 0.45
            ' ns.
            If defParameter <> 0 Then
                ' Check if the input time scale value is out of bounds and correct
                If defParameter < minTimeStep Then
                    defParameter = minTimeStep
                ElseIf defParameter > maxTimeStep Then
                    defParameter = maxTimeStep
                Else
                    ' Parameter is within pertainment range for transform
                End If
                ' Define Time Scale
                Write("CALC:TRAN:TIME:STEP:RTIM " + CStr(defParameter))
            End If
            ' The step stimulus is set whenever the transform branch runs, whether or not a rise
            ' time was sent.
            Write("CALC:TRAN:TIME:STIM STEP")
        ElseIf singleTrace.Equation <> String.Empty Then
            ' Selects current trace
            SelectTrace(singleTrace)
            ' Writes equation in the form "=Log([S12])"
            Write("CALC:EQU:TEXT " + ControlChars.Quote + singleTrace.Equation + ControlChars.Quote)
            ' Read for correct formatting
            Dim response As String = QueryString("CALC:EQU:TEXT?").TrimEnd(ControlChars.Lf).Trim(ControlChars.Quote)
            ' Check if response is null, meaning error in expression
            If response = String.Empty Then Return VNAErrors.InvalidEquationString
            ' Checks if equation syntax is valid
            Dim result As Boolean = QueryString("CALC:EQU:VAL?")
            ' In this single-line If, the colon-separated Return belongs to the Else part. A valid
            ' equation therefore turns the equation on and falls through to NoError, while an
            ' invalid one turns it off and returns InvalidEquationString. The reply read into
            ' result is converted to Boolean by implicit Visual Basic conversion.
            If result Then Write("CALC:EQU:STAT 1") Else Write("CALC:EQU:STAT 0") : Return VNAErrors.InvalidEquationString
        End If

        ' Return the NoError tag
        Return VNAErrors.NoError
    End Function
    ''' <summary>
    ''' Reads the settings back through the properties, one query each. The impedance reply is
    ''' converted to Double by implicit conversion, and the sweep type is trimmed of surrounding
    ''' whitespace.
    ''' </summary>
    Function get_Sweep(ByRef Fstart As Double, ByRef Fstop As Double, ByRef IFBW As Integer, ByRef SweepType As String, ByRef Z0 As Double) As VNAErrors
        ' Read the current sweep settings from the VNA
        Fstart = Me.StartFrequency
        Fstop = Me.StopFrequency
        IFBW = Me.IFBandwidth
        SweepType = QueryString("SENS:SWE:TYPE?").Trim
        Z0 = QueryString("SENSe:CORRection:IMPedance:INPut:MAGNitude?")
        Return VNAErrors.NoError

    End Function
    ''' <summary>
    ''' Walks trace numbers from 1 up to the current count and queries each name. The trailing line
    ''' feed and surrounding double quotes are stripped, and the name must match exactly. The first
    ''' match is selected, and each trace checked costs one query.
    ''' </summary>
    Function SelectTrace(ByVal singleTrace As Trace) As VNAErrors Implements IAgilentVNA.SelectTrace
        '' Check if trace exists
        Dim traceCount As Integer = Me.NumberofTraces
        For tNum As Integer = 1 To traceCount Step 1
            Dim response As String = QueryString("CALC:PAR" + CStr(tNum) + ":TNAM:DATA?").TrimEnd(ControlChars.Lf).Trim(ControlChars.Quote)
            If response = singleTrace.MeasurementName Then
                '' Trace found, select it
                Write("CALC:PAR" + CStr(tNum) + ":SEL")
                Return VNAErrors.NoError
            End If
        Next

        ' Trace not found
        Return VNAErrors.TraceDoesNotExist
    End Function
    ''' <summary>
    ''' Valid numbers run from 1 to the current count. For example, with 3 traces, the numbers 0 and
    ''' 4 both return TraceDoesNotExist.
    ''' </summary>
    Function SelectTrace(ByVal traceNumber As Int32) As VNAErrors
        Dim traceCount As Integer = Me.NumberofTraces
        ' Checks if trace exists
        If traceNumber > traceCount OrElse traceNumber < 1 Then
            ' Trace not found
            Return VNAErrors.TraceDoesNotExist
        Else
            ' Trace found, select it
            Write("CAlC:PAR" + CStr(traceNumber) + ":SEL")
            Return VNAErrors.NoError
        End If
    End Function
    ''' <summary>
    ''' Uses the same 1-to-count range check as SelectTrace. The parameter text is sent unchecked to
    ''' channel 1, unlike the pattern checks in AddTrace.
    ''' </summary>
    Function DefineTraceMeasurement(ByVal traceNumber As Int32, ByVal parameter As String) As VNAErrors

        Dim traceCount As Integer = Me.NumberofTraces
        ' Checks if trace exists
        If traceNumber > traceCount OrElse traceNumber < 1 Then
            ' Trace not found
            Return VNAErrors.TraceDoesNotExist
        Else
            ' Redefine trace parameter
            Write("CALC1:PAR" + CStr(traceNumber) + ":DEF " + parameter)
            Return VNAErrors.NoError
        End If

    End Function
    ''' <summary>
    ''' Leaves a single trace named with the placeholder that AddTrace treats as a free slot. The
    ''' next AddTrace therefore redefines trace 1 instead of adding trace 2.
    ''' </summary>
    Sub ClearTraces() Implements IAgilentVNA.ClearTraces
        ' Sets the number of traces to 1
        Me.NumberofTraces = 1
        ' Redefines trace to a default null trace
        Dim defaultTraceName As String = "TemporaryName"
        Write("CALC:PAR1:TNAM:DATA '" + defaultTraceName + "'")
    End Sub
    ''' <summary>
    ''' Fills catalogNames with one name per trace, in trace-number order, from a fresh query for
    ''' each trace.
    ''' </summary>
    Sub TraceCatalog(ByRef catalogNames() As String)
        Dim traceCount As Integer = Me.NumberofTraces
        ReDim catalogNames(traceCount - 1)
        For i As Integer = 0 To traceCount - 1 Step 1
            catalogNames(i) = QueryString("CALC:PAR" + CStr(i + 1) + ":TNAM:DATA?")
            ' An empty name comes back as two double quotes and a line feed.
            If catalogNames(i) = ControlChars.Quote & ControlChars.Quote & vbLf Then
                catalogNames(i) = "(NO NAME)"
            Else
                ' The second Remove uses the length of the original reply, because the assignment
                ' has not happened yet. For example, the reply "S21" with its quotes and line feed
                ' has length 6. Removing index 0 gives S21 plus a quote and line feed, and
                ' Remove(3, 2) then drops those two characters, leaving S21.
                catalogNames(i) = catalogNames(i).Remove(0, 1).Remove(catalogNames(i).Length - 3, 2)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Each requested sweep resends the full trigger setup and then blocks until bit 5 (32) of the
    ''' status byte is set. Sweeps therefore run one after another, never overlapped.
    ''' </summary>
    Sub TriggerSweep(ByVal numberOfSweeps As Integer) Implements IAgilentVNA.TriggerSweep
        ' Strict the input number of sweeps to positive values, adjust if modified
        If numberOfSweeps < 1 Then
            ' Zero or a negative count still triggers one sweep.
            numberOfSweeps = 1
        End If
        ' Send command corresponding to the number of sweeps number
        For i As Integer = 0 To numberOfSweeps - 1 Step 1
            Write("*CLS")                                 'Clear Status
            Write("*ESE 1")                               'Set Even Status Enable
            Write("TRIG:SOUR BUS")                        'Set Trigger Source to Bus
            Write("INIT:CONT ON")                         'Set Initiate Continous On
            Write("TRIG:SING")                            'Trigger Single Sweep
            Write("*OPC")                                 'Operation Complete
            Dim status As Integer = 0                     'Local varible for checking status
            Do While (status And 32) = 0                  'Keep checking status
                ' The status reply is converted to Integer by implicit conversion. The loop has no
                ' exit other than reading bit 5 (32) set, checked every 30 ms.
                status = QueryString("*STB?")             'Query Status Command
                Thread.Sleep(30)                          'Wait 0.03 seconds
            Loop                                          'Loop keep waiting while the instrument is busy
        Next
    End Sub
    ''' <summary>
    ''' Sends only the sweep type, which the inline note lists as LIN, LOG, SEG or POW. The function
    ''' returns NoError boxed as Object.
    ''' </summary>
    Function SetSxxMeasurement(ByVal measurement As String, Optional ByVal SweepType As String = "LIN") As Object
        ''sweeptype LIN ,LOG,SEG,POW
        Write("SENS:SWE:TYPE " & SweepType)

        Return VNAErrors.NoError
    End Function
    ''' <summary>
    ''' Reads corrected complex data for every ordered pair of the given ports in a single query. It
    ''' splits the interleaved real and imaginary values into one Waveform per S-parameter, with a
    ''' frequency axis in GHz. The collection is cleared first, so on any error return it is left
    ''' empty.
    ''' </summary>
    Function GetSParameters(ByVal portList() As Integer, ByRef sParameters As WaveformCollection, Optional ByVal transfer As TransferFormat = TransferFormat.Real32) As VNAErrors Implements IAgilentVNA.GetSParameters
        ' Set transfer format to end condition (can be optimized on RBW and number of points based on required speed).
        ' Read the input port list, verify that it is valid and properly formatted, and sort smallest to greatest
        ' Parse the data into real and imaginary data sets for each measured S-parameter/
        ' Create S-parameter waveform from real and imaginary data and add into a collection.  Iterate for all measured S-paramters.
        ' Transfer completed successfully, return the NoError tag.
        ' Assign data transfer format
        Dim FormatChoice As Ivi.Visa.Interop.IEEEBinaryType = IEEEBinaryType.BinaryType_R4

        ' Set transfer format based on the user's input, default as 32-bit floats
        Select Case transfer
            ' In the ASCII case FormatChoice keeps its R4 default, but QueryBinary is never called
            ' on that path.
            Case TransferFormat.ASCII
                Write("FORM:DATA ASC")
            Case TransferFormat.Real64
                Write("FORM:DATA REAL")
                FormatChoice = IEEEBinaryType.BinaryType_R8
            Case Else
                Write("FORM:DATA REAL32")
                FormatChoice = IEEEBinaryType.BinaryType_R4
        End Select
        ' Clear the given waveform collection before use
        sParameters.Clear()
        ' Arrange precedence of ports
        Array.Sort(portList)
        ' Validate port list
        Dim errorPortList As VNAErrors = CheckPortList(portList)
        ' Validation runs after Array.Sort, which reorders the caller's array in place, and after
        ' the collection has been cleared.
        If errorPortList <> VNAErrors.NoError Then Return errorPortList
        ' Format port list string in the form "S11,S21,...,Sn1,S12,S22,...,Sn2,S13,.....,Sn(n-1),Snn" 
        ' for correct read sequence of S-parameters
        Dim portListString As String = ""
        Dim sParameterCatalog As String = ""
        For i As Integer = 0 To portList.Length - 1 Step 1
            For j As Integer = 0 To portList.Length - 1 Step 1
                ' The first port index drives the outer loop. For example, ports {2,1} sorted to
                ' {1,2} give "S11,S12,S21,S22" and the names "S1_1,S1_2,S2_1,S2_2". The data is
                ' read in this order, and names are matched to blocks by position.
                portListString = portListString + "S" + CStr(portList(i)) + CStr(portList(j)) + ","
                sParameterCatalog = sParameterCatalog + "S" + CStr(portList(i)) + "_" + CStr(portList(j)) + ","
            Next
        Next

        portListString = portListString.TrimEnd(",")
        sParameterCatalog = sParameterCatalog.TrimEnd(",")
        Dim transferData() As Double = {}
        Dim numPoints As Integer
        ' Read the data into a temporary vector based on transfer type
        If transfer = TransferFormat.ASCII Then
            ' Any field that does not parse as a Double aborts the whole transfer, discarding the
            ' data already parsed.
            Dim transferDataString() As String = QueryString("SENS:CORR:DATA:CDAT? " + ControlChars.Quote + portListString + ControlChars.Quote).Split(",")
            ReDim transferData(transferDataString.Length - 1)
            For j As Integer = 0 To transferDataString.Length - 1 Step 1
                If Not Double.TryParse(transferDataString(j), transferData(j)) Then
                    Return VNAErrors.AsciiToDoubleConversionFailed
                End If
            Next
        Else
            ' The binary block is decoded by the base class into Doubles, at the width given by
            ' FormatChoice.
            transferData = QueryBinary("SENS:CORR:DATA:CDAT? " + ControlChars.Quote + portListString + ControlChars.Quote, FormatChoice)
        End If
        ' Check for the number of points
        numPoints = NumberOfPoints
        ' Read S-parameter naming and create S-parameter catalog
        Dim sParameterNames() As String = sParameterCatalog.Split(",")
        ' Parse the data into real and imaginary data sets for each measured S-parameter
        For i = 1 To sParameterNames.Length Step 1
            ' Parse individual S-paramter data into real and imaginary parts
            Dim realPart(0 To numPoints - 1) As Double
            Dim imagPart(0 To numPoints - 1) As Double

            ' The data is expected as consecutive blocks, one per S-parameter, each holding
            ' numPoints pairs of real and imaginary values. Parameter i starts at offset (2i - 2)
            ' * numPoints.
            Dim sParaStartRead As Integer = ((i * 2) - 2) * numPoints
            ' index is chosen so that j / 2 + index gives the point number within the block. For
            ' example, with numPoints 3 and i = 2, the block starts at 6 and index is -3. Then j =
            ' 6, 8 and 10 map to points 0, 1 and 2, and the loop stops once j passes 11.
            Dim index As Integer = (numPoints * (i - 1)) - sParaStartRead
            Dim j As Integer = sParaStartRead
            Do Until j > (i * 2 * numPoints) - 1
                Dim tempIndex As Integer = (CInt(j / 2)) + index

                realPart(tempIndex) = transferData(j)
                imagPart(tempIndex) = transferData(j + 1)

                j += 2
            Loop
            ' The step is derived from the current start and stop. For example, 1 to 3 GHz with
            ' 201 points gives 10 MHz, which the axis stores as a start of 1 and a step of 0.01
            ' after dividing by 1e9.
            Dim tFstep As Double = (StopFrequency - StartFrequency) / (numPoints - 1)
            'Creating the st11 waveform
            sParameters.Add(New Waveform(New XData("GHz", StartFrequency / 1000000000, (tFstep) / 1000000000), _
                                         New YData(sParameterNames(i - 1), _
                                                   "Real", realPart, _
                                                  "Imag", imagPart)))
        Next

        Return VNAErrors.NoError

    End Function
    ''' <summary>
    ''' Takes one bus-triggered sweep, reads the selected trace's formatted data, and returns it as
    ''' a Waveform with a frequency axis in Hz. The instrument is put back into continuous sweep
    ''' before returning.
    ''' </summary>
    Function GetTraceData(ByVal singleTrace As Trace, _
                                        ByVal saveName As String, _
                                        ByRef singleWaveform As Waveform, _
                                        Optional ByVal transfer As TransferFormat = TransferFormat.Real32 _
                                        ) As VNAErrors Implements IAgilentVNA.GetTraceData
        Dim FormatChoice As Ivi.Visa.Interop.IEEEBinaryType = IEEEBinaryType.BinaryType_R4
        ' In each branch, the FORM:DATA command and the FormatChoice passed to QueryBinary are set
        ' together, so the parser reads the value width the instrument was told to send.
        Select Case transfer
            Case TransferFormat.ASCII
                Write("FORM:DATA ASC")
            Case TransferFormat.Real32
                Write("FORM:DATA REAL32")
                FormatChoice = IEEEBinaryType.BinaryType_R4
            Case Else
                Write("FORM:DATA REAL")
                FormatChoice = IEEEBinaryType.BinaryType_R8
        End Select

        Dim stepFreq As Double = Me.StopFrequency - Me.StartFrequency
        ' Computed from the instrument's current start, stop and point count before the sweep.
        ' With 1 to 3 GHz and 201 points it gives 1e7 Hz.
        stepFreq = stepFreq / (NumberOfPoints - 1)

        Write("INIT1:CONT OFF")
        Write("INIT:CONT ON")
        Write("TRIG:SOUR BUS")
        Write("TRIG:SING")
        ' The operation-complete query blocks until the instrument replies. The fixed 1 second
        ' pause that follows adds to every call.
        QueryString("*OPC?")
        Thread.Sleep(1000)
        Dim DataArray() As Double = {}
        If transfer = TransferFormat.ASCII Then
            ' The selected trace returns two values per point.
            Dim Transferdatastring() As String = QueryString("CALC:SEL:DATA:SDAT?").Split(",")
            ReDim DataArray(Transferdatastring.Length - 1)

            For i = 0 To Transferdatastring.Length - 1
                If Not Double.TryParse(Transferdatastring(i), DataArray(i)) Then
                    Return VNAErrors.AsciiToDoubleConversionFailed
                End If
            Next
        Else
            DataArray = QueryBinary("CALC:SEL:DATA:SDAT?", FormatChoice)
        End If


        Dim pointNum As Integer = DataArray.Length \ 2
        Dim realPart(pointNum - 1) As Double
        Dim imagPart(0) As Double
        Dim hasImaginaryPart As Boolean = True

        ' When both the second value and the last value are zero, the trace is treated as
        ' real-only. Only the even-indexed values are kept, and a single-column waveform is built.
        If DataArray(1) = 0 And DataArray(DataArray.Length - 1) = 0 Then
            hasImaginaryPart = False
        Else
            ReDim imagPart(pointNum - 1)
        End If
        For i = 1 To realPart.Length
            realPart(i - 1) = DataArray((i * 2) - 2)
            If hasImaginaryPart Then
                imagPart(i - 1) = DataArray((i * 2) - 1)
            End If
        Next
        '' Create waveform named after the save name followed by the name of the source trace
        ' Check if waveform is simple or complex
        If hasImaginaryPart Then
            ' The waveform is named saveName, a space, then the measurement name. Its units come
            ' from the Trace object, not from the instrument.
            singleWaveform = _
            New Waveform(New XData(singleTrace.xUnits, Me.StartFrequency, stepFreq), _
                         New YData(saveName + " " + singleTrace.MeasurementName, singleTrace.yPrimaryUnits, realPart, singleTrace.ySecondaryUnits, imagPart))
        Else
            singleWaveform = _
            New Waveform(New XData(singleTrace.xUnits, Me.StartFrequency, stepFreq), _
                         New YData(saveName + " " + singleTrace.MeasurementName, singleTrace.yPrimaryUnits, realPart))
        End If

        ' Set VNA back to continuous sweep mode.
        Write("INIT:CONT ON")

        ' Transfer was successful, return NoError tag.
        Return VNAErrors.NoError
    End Function
    ''' <summary>
    ''' Write-only, so the display state is never read back.
    ''' </summary>
    WriteOnly Property EnableDisplay() As Boolean
        ''' Property for enabling and disabling the display. Display is enabled by passing True and disabled if False
        ''' <see cref="VISA.Write"/>
        Set(ByVal value As Boolean)
            If value Then
                Write("DISP:ENAB ON")
            Else
                Write("DISP:ENAB OFF")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the raw reply for the selected trace, still carrying the quotes and line feed that
    ''' TraceCatalog and SelectTrace strip.
    ''' </summary>
    ReadOnly Property SelectedTraceName() As String
        Get
            Return QueryString("CALC:PAR:TNAM:DATA?")
        End Get
    End Property
    ''' <summary>
    ''' Returns the raw definition reply for the selected trace, including any line terminator.
    ''' </summary>
    ReadOnly Property SelectedTraceParameter() As String

        Get
            Return QueryString("CALC:PAR:DEF?")
        End Get
    End Property
    ''' <summary>
    ''' Each read is a new identification query, without the 3 second wait that get_ID uses.
    ''' </summary>
    ReadOnly Property VNAIdentification() As String Implements IAgilentVNA.VNAIdentification
        '' Description: The identification string of the instrument.
        ''' The value read from the instrument.
        ''' <see cref="VISA.QueryString"/>
        Get
            Return QueryString("*IDN?")
        End Get
    End Property

    ''' <summary>
    ''' Needs at least three comma-separated fields in the identification reply, or indexing the
    ''' response array throws.
    ''' </summary>
    ReadOnly Property FirmwareRevision() As String
        '' Description: Indicates the revision date of the firmware in charge of instrument functions.
        ''' The read value.
        ''' <see cref="VNAIdentification"/>
        Get
            Dim response() As String = Me.VNAIdentification.Split(",")
            Return response(3)
        End Get
    End Property
    ''' <summary>
    ''' The reply is converted to Boolean by implicit Visual Basic conversion.
    ''' </summary>
    ReadOnly Property CorrectionEnabled() As Boolean
        Get
            Return QueryString("SENS:CORR:STAT?")
        End Get
    End Property
    ''' <summary>
    ''' Each get is a separate query. GetSParameters reads this once per S-parameter block, so the
    ''' value follows any change made between reads.
    ''' </summary>
    Property StartFrequency() As Double Implements IAgilentVNA.StartFrequency
        '' Description: The start frequency for the sweep is set by passing the desired start frequency value and read as is if read.
        ''' The value read from the instrument.
        ''' <see cref="VISA.QueryDouble(String)"/>
        ''' <see cref="VISA.Write"/>

        Get
            Return QueryDouble("SENS:FREQ:STAR?")
        End Get
        Set(ByVal value As Double)
            Write("SENS:FREQ:STAR " + CStr(value)) 'If error check then in program or elsewhere
        End Set
    End Property
    ''' <summary>
    ''' Same query-on-every-read behavior as StartFrequency. The value is written with CStr, so it
    ''' uses the current culture's number format.
    ''' </summary>
    Property StopFrequency() As Double Implements IAgilentVNA.StopFrequency
        '' Description: The stop frequency for the sweep is set by passing the desired stop frequency value and read as is if read.
        ''' The value read from the instrument.
        ''' <see cref="VISA.QueryDouble(String)"/>
        ''' <see cref="VISA.Write"/>

        Get
            Return QueryDouble("SENS:FREQ:STOP?")
        End Get
        Set(ByVal value As Double)
            Write("SENS:FREQ:STOP " + CStr(value)) 'If error check then in program or elsewhere
        End Set
    End Property
    ''' <summary>
    ''' The reply is converted to Integer by implicit conversion. GetSParameters and GetTraceData
    ''' use this value to size their arrays.
    ''' </summary>
    Property NumberOfPoints() As Integer Implements IAgilentVNA.NumberOfPoints
        '' Description: The number of points acquired in a sweep is set by passing the desired number of points and read as an integer if not otherwise set.
        ''' The value read from the instrument.
        ''' <see cref="VISA.QueryString(String)"/>
        ''' <see cref="VISA.Write"/>
        Get
            Return QueryString("SENS:SWE:POIN?")
        End Get
        Set(ByVal value As Integer)
            Write("SENS:SWE:POIN " + CStr(value)) 'If error check then in program or elsewhere
        End Set
    End Property
    ''' <summary>
    ''' The count applies to channel 1. AddTrace, SelectTrace, DefineTraceMeasurement and
    ''' TraceCatalog all use it as the upper bound for trace numbers.
    ''' </summary>
    Property NumberofTraces() As Integer
        '' Description: The number of traces is set by passing the desired number of traces and read as an integer if not otherwise set.

        ''' <see cref="VISA.QueryString(String)"/>
        ''' <see cref="VISA.Write"/>

        Get
            Return QueryString("CALC1:PAR:COUN?")
        End Get
        Set(ByVal value As Integer)

            Write("CALC1:PAR:COUN " + CStr(value)) 'If error check then in program or elsewhere
        End Set
    End Property
    Property IFBandwidth() As Integer Implements IAgilentVNA.IFBandwidth
        '' Description: The IF bandwidth rate is set by passing the desired bandwidth value and read as is if read.
        ''' The value read from the instrument.
        ''' <see cref="VISA.QueryString(String)"/>
        ''' <see cref="VISA.Write"/>

        Get
            Return QueryString("SENS:BWID?")
        End Get
        Set(ByVal value As Integer)
            ' Clamps to the range 10 to 100000. For example, 5 is sent as 10, 250000 as 100000,
            ' and 1000 unchanged.
            If value < 10 Then
                value = 10
            ElseIf value > 100000 Then
                value = 100000
            Else
                'Do Nothing
            End If

            Write("SENS:BWID " + CStr(value))
        End Set
    End Property
    ''' <summary>
    ''' CInt(True) is -1 in Visual Basic, so the command carries -1 for True and 0 for False. The
    ''' getter converts the reply to Boolean implicitly.
    ''' </summary>
    Property EnableFixtureSimulator() As Boolean
        '' Description: The Fixture Simulator is enabled for the current channel by passing True and disabled if False
        ''' The value read from the instrument.
        ''' <see cref="VISA.QueryString(String)"/>
        ''' <see cref="VISA.Write"/>
        Get
            Return QueryString("CALC:FSIM:STAT?")
        End Get
        Set(ByVal value As Boolean) 'If error check then in program or elsewhere
            Write("CALC:FSIM:STAT " + CStr(CInt(value)))
        End Set
    End Property
    ''' <summary>
    ''' The getter tests BBAL first, then SBAL, then SSB, by substring. None of these keywords
    ''' contains another, so the order never misclassifies a reply. An unrecognized reply returns
    ''' Nothing, which for an enum is its zero value.
    ''' </summary>
    Property CurrentTopologyMode() As BalancedMode
        '' Description: Selects the current mode of the Fixture Simulator (voluntarily selected) regardless of the type of measurement
        ''' The value read from the instrument.
        ''' <see cref="VISA.Write"/>
        ''' <see cref="VISA.QueryString"/>
        Get
            Dim result As BalancedMode
            ' Read the current device (BBAL, SBAL, SSB)
            Dim response As String = QueryString("CALC:FSIM:BAL:DEV?")
            ' Parse device value and set mode to BBAL, SBAL, or SSB
            If response.Contains("BBAL") Then
                result = BalancedMode.BalancedBalanced
            ElseIf response.Contains("SBAL") Then
                result = BalancedMode.SingleEndedBalanced
            ElseIf response.Contains("SSB") Then
                result = BalancedMode.SingleSingleBalanced
            Else
                Return Nothing
            End If
            Return result
        End Get
        Set(ByVal value As BalancedMode)
            ' Set the device mode depending on the input parameter's value
            Select Case value
                ' Any BalancedMode value outside the three cases sends nothing, leaving the device
                ' mode unchanged.
                Case BalancedMode.BalancedBalanced
                    Write("CALC:FSIM:BAL:DEV BBAL")
                Case BalancedMode.SingleEndedBalanced
                    Write("CALC:FSIM:BAL:DEV SBAL")
                Case BalancedMode.SingleSingleBalanced
                    Write("CALC:FSIM:BAL:DEV SSB")
            End Select
        End Set
    End Property
    Property SystemBeep() As Boolean
        '' Description: Status of the warning tone the VNA makes when the current action is unavailable.
        ''' The value read from the instrument.
        ''' <see cref="VISA.QueryString(String)"/>
        ''' <see cref="VISA.Write"/>
        Get
            Return QueryString("SYST:BEEP:WARN:STAT?")
        End Get
        'Enables or Disables warning sounds
        Set(ByVal value As Boolean)
            ' Like EnableFixtureSimulator, True is sent as -1 and False as 0.
            Write("SYST:BEEP:WARN:STAT " + CStr(CInt(value)))
        End Set
    End Property
    ''' <summary>
    ''' Runs an electronic calibration on 1 to 4 ports and saves it to the folder as an upper-case
    ''' .STA state file. In order, it checks that a module is connected, checks the names, path
    ''' length and port list, and checks that the folder exists. It then clears traces, maps each
    ''' port to its module port, starts the full calibration, waits for a reply, deletes any old
    ''' file of the same name, and stores the new one.
    ''' </summary>
    Function RunECalibration(ByVal folderPath As String, ByVal fileName As String, ByVal portsToCalibrate() As Integer) As VNAErrors
        ' Turn on automatic orientation of the ECal module
        Write("SENS:CORR:COLL:ECAL:ORI ON")
        ' Check if an ECal module is connected
        If QueryString("SENS:CORR:COLL:ECAL:INF?") = String.Empty Then
            Return VNAErrors.ECalErrorECalNotConnected
        End If
        ' Check for invalid characters in the file name and folder path
        Dim invalidFileName As Boolean = Regex.IsMatch(fileName, "[\/?*:;^,//]+")
        Dim invalidFolderPath As Boolean = Regex.IsMatch(folderPath, "[\/?*^;<>,]+")
        ' The length check covers folder plus name only, without the ".STA" added later. For
        ' example, 200 + 55 = 255 characters is rejected.
        If folderPath.Length + fileName.Length > 254 Then
            Return VNAErrors.PathLengthTooLong
        ElseIf invalidFileName OrElse invalidFolderPath Then
            Return VNAErrors.InvalidCalibrationName
        End If
        ' Arrange precedence of ports and validate port list
        Array.Sort(portsToCalibrate)
        ' The sorted port list must be 1 to 4 distinct ports from 1 to 4, or that error is
        ' returned before any calibration command.
        Dim errorPortList As VNAErrors = CheckPortList(portsToCalibrate)
        If errorPortList <> VNAErrors.NoError Then Return errorPortList
        ' Read the folder catalog, checking that the directory exists
        Dim folderCatalog As String = QueryString("MMEM:CAT? '" + folderPath + "'").TrimEnd(ControlChars.Lf).Trim(ControlChars.Quote)
        ' A catalog reply of exactly "0,0", after the line feed and quotes are stripped, is taken
        ' to mean the directory does not exist.
        If folderCatalog = "0,0" Then Return VNAErrors.InvalidDirectory
        ' The name is upper-cased and trailing dots are dropped, so "cal1." becomes "CAL1".
        fileName = fileName.ToUpper().TrimEnd("."c)
        ClearTraces()
        ' Read which ECal port each VNA port is connected to
        Dim ecalPorts(3) As Integer
        For i As Integer = 0 To portsToCalibrate.Length - 1 Step 1
            ' Each port's module path reply is converted with CInt. A reply of 0 stops the
            ' calibration before anything is written to the module path settings.
            ecalPorts(i) = CInt(QueryString("SENS:CORR:COLL:ECAL:PATH? " + CStr(portsToCalibrate(i))))
            If ecalPorts(i) = 0 Then Return VNAErrors.ECalVNAPortNotConnected
        Next
        ' Build the path assignments in the form "<VNA port>,<ECal port>"
        Dim pathAssignments(3) As String
        ' Assignments are slotted by module port number, not by list position. If two ports report
        ' the same module port, the later one overwrites the earlier.
        For i As Integer = 0 To portsToCalibrate.Length - 1 Step 1
            If ecalPorts(i) = 1 Then
                pathAssignments(0) = CStr(portsToCalibrate(i)) + ",1"
            ElseIf ecalPorts(i) = 2 Then
                pathAssignments(1) = CStr(portsToCalibrate(i)) + ",2"
            ElseIf ecalPorts(i) = 3 Then
                pathAssignments(2) = CStr(portsToCalibrate(i)) + ",3"
            ElseIf ecalPorts(i) = 4 Then
                pathAssignments(3) = CStr(portsToCalibrate(i)) + ",4"
            End If
        Next
        Write("SENS:CORR:COLL:ECAL:ORI OFF")
        For i As Integer = 0 To pathAssignments.Length - 1 Step 1
            ' Comparing a String with Nothing in Visual Basic also treats an empty string as
            ' Nothing, so only filled slots are sent.
            If pathAssignments(i) <> Nothing Then Write("SENS:CORR:COLL:ECAL:PATH " + pathAssignments(i))
        Next
        Write("*CLS")
        Write("*ESE 1")
        ' Run the full calibration for the number of ports given
        Select Case portsToCalibrate.Length
            Case 1
                Write("SENS:CORR:COLL:ECAL:SOLT1 " + CStr(portsToCalibrate(0)))
            Case 2
                Write("SENS:CORR:COLL:ECAL:SOLT2 " + CStr(portsToCalibrate(0)) + "," + CStr(portsToCalibrate(1)))
            Case 3
                Write("SENS:CORR:COLL:ECAL:SOLT3 " + CStr(portsToCalibrate(0)) + "," + CStr(portsToCalibrate(1)) + "," + CStr(portsToCalibrate(2)))
            Case 4
                ' With four ports, CheckPortList only lets {1,2,3,4} through, so the fixed list
                ' equals the sorted input.
                Write("SENS:CORR:COLL:ECAL:SOLT4 1,2,3,4")
        End Select
        ' Wait until the instrument responds
        Dim response As String = String.Empty
        ' Polls every 400 ms until the reply is not empty. This loop has no other exit.
        Do While response = String.Empty
            response = QueryString("*SRE?")
            Thread.Sleep(400)
        Loop
        ' Store calibration and state only
        Write("MMEM:STOR:STYP CST")
        Write("MMEM:STOR:SALL OFF")
        ' Delete an existing calibration of the same name
        If folderCatalog.ToUpper().Contains(fileName.ToUpper() + ".STA") Then
            ' The delete path is built by plain concatenation, so folderPath must already end with
            ' a separator.
            Write("MMEM:DEL '" + folderPath.ToUpper() + fileName.ToUpper() + ".STA'")
            folderCatalog = QueryString("MMEM:CAT? '" + folderPath + "'")
            ' The folder is re-read after the delete, and CalibrationNotDeleted is returned if the
            ' upper-cased name still appears as an entry in it (the catalog lists names without paths).
            If Array.IndexOf(folderCatalog.ToUpper().Replace(ControlChars.Quote, "").Split(","c), fileName.ToUpper() + ".STA") >= 0 Then Return VNAErrors.CalibrationNotDeleted
        End If
        ' The file is stored under the caller's folder text and the upper-cased name with ".STA".
        Write("MMEM:STOR:STAT '" + folderPath + fileName.ToUpper() + ".STA'")
        Return VNAErrors.NoError
    End Function
    ''' <summary>
    ''' Returns the names in a folder, optionally only ".sta" files in any case. It uses the catalog
    ''' entries from the third field on, taken three at a time as name, type and size as the inline
    ''' comment describes. The result is always NoError except for PathLengthTooLong.
    ''' </summary>
    Function ReadFileCatalog(ByVal folderPath As String, ByVal getOnlyCalibrations As Boolean, ByRef catalog() As String) As VNAErrors
        ' Check the length of the folder path
        If folderPath.Length > 256 Then Return VNAErrors.PathLengthTooLong
        ' Read the folder contents
        Dim response() As String = QueryString("MMEM:CAT? " + ControlChars.Quote + folderPath + ControlChars.Quote).Split(",")
        Dim fileFound As Boolean = False
        ' With fewer than three fields there are no entries, so an empty catalog comes back with
        ' NoError. A missing folder is not told apart from an empty one here.
        If response.Length < 3 Then
            catalog = New String() {}
            Return VNAErrors.NoError
        End If
        catalog = New String() {}
        ' Entries come in groups of name, type and size
        For i As Integer = 2 To response.Length - 3 Step 3
            ' Entries whose size field is "0" are skipped. For example, with fields
            ' x,y,"A.STA","","512","B","","0" only A.STA is considered.
            If response(i + 2) <> "0" Then
                Dim extension As String = Path.GetExtension(response(i))
                fileFound = True
                ' Both branches append the name by growing the array one slot. The first entry
                ' goes through ReDim Preserve to index 0, and later ones to the old length,
                ' keeping catalog order.
                If catalog.Length > 0 Then
                    If Regex.IsMatch(extension, "^[.]{1}[sS]{1}[tT]{1}[aA]{1}$") AndAlso getOnlyCalibrations Then
                        ReDim Preserve catalog(catalog.Length)
                        catalog(catalog.Length - 1) = response(i)
                    ElseIf Not getOnlyCalibrations Then
                        ReDim Preserve catalog(catalog.Length)
                        catalog(catalog.Length - 1) = response(i)
                    End If
                Else
                    If Regex.IsMatch(extension, "^[.]{1}[sS]{1}[tT]{1}[aA]{1}$") AndAlso getOnlyCalibrations Then
                        ReDim Preserve catalog(0)
                        catalog(0) = response(i)
                    ElseIf Not getOnlyCalibrations Then
                        ReDim Preserve catalog(0)
                        catalog(0) = response(i)
                    End If
                End If
            End If
        Next
        ' Both outcomes return NoError. The catalog is reset to empty only when no entry passed
        ' the size filter.
        If Not fileFound Then
            catalog = New String() {}
            Return VNAErrors.NoError
        Else
            Return VNAErrors.NoError
        End If
    End Function
    ''' <summary>
    ''' Requires 1 to 4 entries, each from 1 to 4, all distinct. For example, {1,1,3} collects only
    ''' {1,3}, and since the lengths 2 and 3 differ it returns InvalidPortSpecified.
    ''' </summary>
    Private Function CheckPortList(ByVal portList() As Integer) As VNAErrors


        'Checks for number of ports
        'Checks Integers around 1-4
        'Check for overlap and duplicates ()

        ''sorting handled in getData

        If portList.Length < 1 OrElse portList.Length > 4 Then
            Return VNAErrors.InvalidNumberOfPorts
        End If
        For i As Integer = 0 To portList.Length - 1 Step 1
            If portList(i) > 4 OrElse portList(i) < 1 Then
                Return VNAErrors.InvalidPortSpecified
            End If
        Next
        Dim distinctPorts(-1) As Integer
        For i As Integer = 0 To portList.Length - 1 Step 1
            If Not distinctPorts.Contains(portList(i)) Then
                ReDim Preserve distinctPorts(distinctPorts.Length)
                distinctPorts(distinctPorts.Length - 1) = portList(i)
            End If
        Next
        If distinctPorts.Length <> portList.Length Then
            Return VNAErrors.InvalidPortSpecified
        End If
        Return VNAErrors.NoError
    End Function
    ''' <summary>
    ''' These overrides pass straight to the VISA base class. They let the class satisfy IAgilentVNA
    ''' with the base implementations, and they are the single path every command and query in this
    ''' class takes.
    ''' </summary>
    Public Overloads Overrides Function QueryString(ByVal command As String) As String Implements IAgilentVNA.QueryString
        '' Description: Polymorphism of the method QueryString().
        ''' <see cref="VISA.QueryString(String)"/>
        Return MyBase.QueryString(command)
    End Function
    Public Overloads Overrides Function QueryList(ByVal command As String, Optional ByVal separator As String = ",") As Double() Implements IAgilentVNA.QueryList
        '' Description: Polymorphism of the method QueryList().
        ''' <see cref="VISA.QueryList(String)"/>
        Return MyBase.QueryList(command, separator)
    End Function
    Public Overloads Overrides Function QueryBinary(ByVal command As String, Optional ByVal format As IEEEBinaryType = IEEEBinaryType.BinaryType_R4) As Double()
        '' Description: Polymorphism of the method QueryBinary().
        ''' <see cref="VISA.QueryBinary(String)"/>
        Return MyBase.QueryBinary(command, format)
    End Function
    Public Overloads Overrides Function ReadString() As String Implements IAgilentVNA.ReadString
        '' Description: Polymorphism of the method ReadString().
        ''' <see cref="VISA.ReadString"/>
        Return MyBase.ReadString()
    End Function
    Public Overloads Overrides Function ReadBinary(Optional ByVal Format As IEEEBinaryType = IEEEBinaryType.BinaryType_R4) As Double() Implements IAgilentVNA.ReadBinary
        '' Description: Polymorphism of the method ReadBinary().
        ''' <see cref="VISA.ReadBinary"/>
        Return MyBase.ReadBinary(Format)
    End Function
    Public Overloads Overrides Function ReadList(Optional ByVal separator As String = ",") As Double() Implements IAgilentVNA.ReadList
        '' Description: Polymorphism of the method ReadList().
        ''' <see cref="VISA.ReadList"/>
        Return MyBase.ReadList(separator)
    End Function
    ''' <summary>
    ''' Every SCPI command sent by this class passes through this override to the base Write.
    ''' </summary>
    Public Overloads Overrides Sub Write(ByVal DataString As String) Implements IAgilentVNA.Write
        '' Description: Polymorphism of the method Write().
        ''' <see cref="VISA.Write"/>
        MyBase.Write(DataString)
    End Sub
End Class
