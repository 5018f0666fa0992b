Imports System.IO
Imports System.Text.RegularExpressions
Imports ILNumerics
Imports Ivi.Visa.Interop

''' <summary>
''' Drives the analyzer by sending SCPI text commands through the inherited VISA Write and query
''' methods. Nearly every property getter and setter maps to a single instrument command, so each
''' property read is a live round trip to the instrument. Setup runs from VNASetup or
''' AcquisitionSetup (sweep range, points, bandwidth, port mapping), through SetPortTopology and
''' AddTrace (plain placeholder traces redefined as mixed-mode ones), to TriggerSweep or the
''' single-sweep waits inside GetTraceData and GetSParameters. Those two read binary or ASCII data
''' and rebuild it into Waveform objects. Trace lookups go through ReadTraceCatalog or the
''' CALC:PAR:CAT replies, and calibration sets are matched by name in LoadCalibration and
''' RunECalibration. Several methods use the instance field i as their loop counter, so that counter
''' is state shared by every call on one instance.
''' </summary>
Public Class ZNA
    Inherits VISA
    Implements IAgilentVNA

#Region "Constructors"
    ''' <summary>
    ''' Passes the device name, the timeout (180 unless given) and the fixed value 2 to the VISA
    ''' base constructor; no instrument command is sent here.
    ''' </summary>
    Public Sub New(ByVal deviceName As String, Optional timeout As Integer = 180)
        MyBase.New(deviceName, timeout, 2)
    End Sub
#End Region

    ''' <summary>
    ''' i is the loop counter reused by LoadCalibration, DeleteSingleTrace, TriggerSweep and
    ''' RunECalibration, so after a call it holds whatever that call's loop left in it.
    ''' mDefaultSaveLocation backs DefaultSaveLocation, the folder that LoadState puts in front of
    ''' file names.
    ''' </summary>
    Dim i As Integer, mDefaultSaveLocation As String = "C:\"
#Region "Enums"
#End Region

#Region "Public Shared Functions"

#End Region

    ''' <summary>
    ''' One value per read-back check in VNASetup, which returns the first check that fails; the
    ''' differential and common-mode impedance values are shared by logical ports 1 and 2.
    ''' </summary>
    Public Enum VNA_SettingError
        NoError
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
#Region "Public Methods"
    ''' <summary>
    ''' This method initializes the VNA variables to make an acquisition
    ''' </summary>
    ''' <param name="startFreq"></param>
    ''' <param name="stopFreq"></param>
    ''' <param name="numberPoints"></param>
    ''' <param name="IFBW"></param>
    Public Sub AcquisitionSetup(startFreq As Double, stopFreq As Double, numberPoints As Integer, IFBW As Integer) Implements IAgilentVNA.AcquisitionSetup
        ' Each assignment goes through its property setter, so NumberOfPoints is clamped to
        ' 1..32001 and IFBandwidth to 10..100000 before being written; every line is a separate
        ' instrument command, sent in this order.
        StartFrequency = startFreq
        StopFrequency = stopFreq
        NumberOfPoints = numberPoints
        IFBandwidth = IFBW
    End Sub

    ''' <summary>
    ''' Calls a System Preset on the VNA
    ''' </summary>
    Public Sub PresetSystem() Implements IAgilentVNA.PresetSystem
        Write("SYST:PRES")
    End Sub

    ''' <summary>
    ''' Loads the desired calibration onto the VNA
    ''' </summary>
    Public Function LoadCalibration(calibrationName As String) As VNAErrors Implements IAgilentVNA.LoadCalibration
        'Remove potential invalid character at end of string
        calibrationName = calibrationName.TrimEnd("."c)
        'Read in trace catalog from VNA
        Dim traceCatalog() As String = ReadTraceCatalog()
        ' When ReadTraceCatalog reports NO CATALOG, a placeholder S11 trace named CalibrationTrace
        ' is created and selected before any calibration set is activated.
        If traceCatalog.Contains("NO CATALOG") Then
            Dim calTrace As New Trace("S11", "CalibrationTrace", "Hz", "dB", "deg", DisplayFormat.LogMag, "S11", "", True, 1, 1, BalancedMode.BalancedBalanced)
            AddTrace(calTrace)
            SelectTrace(calTrace)
        End If
        ' Load desired Calibration Name
        Dim activeCalSets() As String = QueryString("SENS:CORR:CSET:CAT? NAME").Replace("""", "").Trim().Split(","c)
        ' activeCalSets contains only the Correction Set Names (thus wfTrace.Name)
        For i = 0 To activeCalSets.Length - 1
            ' To Load which the desired Calibration
            If activeCalSets(i) = calibrationName Then
                ' Catalog names are compared exactly and case-sensitively after the quotes are
                ' stripped and the reply is split on commas. A reply "Cal_A","Cal_B" becomes Cal_A
                ' and Cal_B, so a request for "Cal_B." (trailing dots trimmed) activates Cal_B.
                ' The first match is activated and the method returns at once.
                Write("SENS:CORR:CSET:ACT """ & calibrationName & """,1")
                Return VNAErrors.NoError
            End If
        Next i
        ' Reached only when no catalog name equals the trimmed calibration name; nothing has been
        ' activated.
        Return VNAErrors.CalibrationNotFound
    End Function

    ''' <summary>
    ''' Recalls a state on the VNA.  The file must exist on the C:\ drive of the VNA
    ''' </summary>
    ''' <param name="fileName">The name of the file to recall from the VNA hard drive</param>
    Public Sub LoadState(fileName As String)
        ' Path.GetExtension keeps the leading dot, and only names whose extension contains one of
        ' these four strings are loaded; any other file name returns without a command or an
        ' error. The path is DefaultSaveLocation with trailing forward slashes trimmed, then "/"
        ' and the file name, inside single quotes.
        Dim fileExt As String = Path.GetExtension(fileName)
        If fileExt.Contains(".sta") OrElse
            fileExt.Contains(".cal") OrElse
            fileExt.Contains(".csa") OrElse
            fileExt.Contains(".cst") Then
            ' LOAD State SETUP file from VNA MMEM Storage
            Write("MMEM:LOAD '" & DefaultSaveLocation.TrimEnd("/"c) & "/" & fileName & "'")
        End If
    End Sub

    ''' <summary>
    ''' Puts the ZNA into Mixed Mode Balanced Mode
    ''' </summary>
    ''' <param name="BalancedMode"></param>
    Public Sub SetPortTopology(BalancedMode As BalBalPortTopology)
        ' Every trace is deleted before the device is switched to balanced-balanced, so traces
        ' built for another topology are gone and must be re-added with AddTrace; the other
        ' SetPortTopology overloads delete nothing. The four physical ports are then sent as
        ' positive and negative of logical port 1, then of logical port 2, for example 1,3,2,4.
        Write("CALC:PAR:DEL:ALL")
        Write("CALC:FSIM:BAL:DEVice BBALanced")
        ' SI: Single-Ended / Single-Ended
        ' SSB: Single-Ended / Single-Ended / Balanced
        ' SBAL: Single-Ended / Balanced
        ' BBAL: Balanced / Balanced
        Write("CALC:FSIM:BAL:TOPology:BBAL:PPORts " & BalancedMode.Port1Positive & "," & BalancedMode.Port1Negative & "," & BalancedMode.Port2Positive & "," & BalancedMode.Port2Negative)
    End Sub

    ''' <summary>
    ''' Puts the ZNA into Mixed Mode SBAL 
    ''' </summary>
    ''' <param name="BalancedMode"></param>
    Public Sub SetPortTopology(BalancedMode As SEBalPortTopology)
        ' Sends the single-ended port followed by the positive and negative ports of the balanced
        ' pair, for example 1,2,3.
        Write("CALC:FSIM:BAL:DEV SBAL") ' SBAL is Single Ended Balanced, Single Port, Balanced Post
        Write("CALC:FSIM:BAL:TOP:SBAL:PPOR " & BalancedMode.SinglePort1 & "," & BalancedMode.BalPort2Positive & "," & BalancedMode.BalPort2Negative)
    End Sub

    ''' <summary>
    ''' Puts the ZNA into Mixed Mode SSB
    ''' </summary>
    ''' <param name="BalancedMode"></param>
    Public Sub SetPortTopology(BalancedMode As SESEBalPortTopology)
        ' Sends the two single-ended ports, then the positive and negative ports of the balanced
        ' pair, for example 1,2,3,4.
        Write("CALC:FSIM:BAL:DEV SSB")
        Write("CALC:FSIM:BAL:TOP:SSB:PPOR " & BalancedMode.SinglePort1 & "," & BalancedMode.SinglePort2 & "," & BalancedMode.BalPort3Positive & "," & BalancedMode.BalPort3Negative)
    End Sub

    ''' <summary>
    ''' Reads the port topology from the VNA into the Balanced Mode variable.
    ''' </summary>
    ''' <param name="BalancedMode">A reference to the variable we want the VNA read port configuration</param>
    ''' <remarks>Reads the Balanced mode mapping into the specified BalancedMode variable</remarks>
    Public Sub ReadPortTopology(ByRef BalancedMode As BalBalPortTopology)
        ' The reply is split on commas and each field converted with CInt, in the same order
        ' SetPortTopology writes them; a reply with fewer than four fields throws
        ' IndexOutOfRangeException.
        Dim portTopology() As String = QueryString("CALC:FSIM:BAL:TOP:BBAL:PPOR?").Split(","c)

        BalancedMode = New BalBalPortTopology(CInt(portTopology(0)), CInt(portTopology(1)), CInt(portTopology(2)), CInt(portTopology(3)))
    End Sub

    ''' <summary>
    ''' Reads the port topology from the VNA into the Balanced Mode variable.
    ''' </summary>
    ''' <param name="BalancedMode">A reference to the variable we want the VNA read port configuration</param>
    ''' <remarks>Reads the Balanced mode mapping into the specified BalancedMode variable</remarks>
    Public Sub ReadPortToplogy(ByRef BalancedMode As SEBalPortTopology)
        ' Same parsing as the balanced-balanced reader, but only three fields are needed: single
        ' port, then the positive and negative balanced ports.
        Dim portTopology() As String = QueryString("CALC:FSIM:BAL:TOP:SBAL:PPOR?").Split(","c)

        BalancedMode = New SEBalPortTopology(CInt(portTopology(0)), CInt(portTopology(1)), CInt(portTopology(2)))
    End Sub

    ''' <summary>
    ''' Reads the port topology from the VNA into the Balanced Mode variable.
    ''' </summary>
    ''' <param name="BalancedMode">A reference to the variable we want the VNA read port configuration</param>
    ''' <remarks>Reads the Balanced mode mapping into the specified BalancedMode variable</remarks>
    Public Sub ReadPortTopology(ByRef BalancedMode As SESEBalPortTopology)
        ' Needs four fields: two single-ended ports, then the positive and negative ports of the
        ' balanced pair.
        Dim portTopology() As String = QueryString("CALC:FSIM:BAL:TOP:SSB:PPOR?").Split(","c)

        BalancedMode = New SESEBalPortTopology(CInt(portTopology(0)), CInt(portTopology(1)), CInt(portTopology(2)), CInt(portTopology(3)))
    End Sub


    ''' <summary>
    ''' Add a specific trace measurement to the VNA.  It can select using either the parameter
    ''' name or using standard ZNA syntax e.g. S11 or Sdd21.
    ''' </summary>
    ''' <param name="singleTrace">Measurement to add</param>
    Public Function AddTrace(singleTrace As Trace) As VNAErrors Implements IAgilentVNA.AddTrace
        Dim quote As String
        ' quote holds the double-quote character that wraps measurement names in the
        ' CALC:PAR and DISP commands below.
        quote = ControlChars.Quote

        Dim trace_names() As String = ReadTraceCatalog()
        For b As Integer = 0 To trace_names.Length - 1
            If trace_names.Contains(singleTrace.MeasurementName) Then Exit For
        Next

        'Add trace to VNA
        ' ReSharper disable StringLastIndexOfIsCultureSpecific.1
        If singleTrace.MeasurementName = "" Then
            ' An empty measurement name is rejected before any command is sent.
            Return VNAErrors.NoMeasurementNameSpecified
        Else
            ' An empty parameter is rejected the same way, also before any write.
            If singleTrace.Parameter = "" Then Return VNAErrors.NoMeasurementParameterSpecified

            ' Check the entered parameter name to see if we entered 
            ' the standard ZNA syntax or the Parameter name syntax.
            If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.Parameter, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") Then
                ' Plain port syntax goes straight to CALC:PAR:DEF:EXT. The pattern accepts S plus
                ' two digits 1-9, such as S21, and S<port>_<port> forms such as S3_4, S12_3 and
                ' S14_16. The new trace is then selected so that later commands act on it.
                Write("CALC:PAR:DEF:EXT " & quote & singleTrace.MeasurementName & quote & "," & singleTrace.Parameter)
                Write("CALC:PAR:SEL " & quote & singleTrace.MeasurementName & quote)
            Else
                ' Any other parameter is treated as a mixed-mode name and checked against the
                ' topology in singleTrace.BalancedMode. Each branch defines the trace on the plain
                ' DummyTrace parameter, selects it, switches balanced parameters on, and only then
                ' redefines it with the mixed-mode name.
                Select Case singleTrace.BalancedMode
                    Case BalancedMode.BalancedBalanced ' so this is a Balanced-Balanced 4-port VNA
                        ' Balanced-balanced names are S plus two of c/d plus two of 1/2, such as
                        ' Sdd21 or Scd12. A mismatch on this name or on DummyTrace returns
                        ' BadRegExMatch before anything is written.
                        If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.Parameter, "^[sS][cCdD]{2}[12]{2}$") _
                         Then ' the parameter is a BalBal type
                            If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.DummyTrace, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") _
                            Then ' Dummy trace must be something like S43
                                Write("CALC:PAR:DEF:EXT " & quote & singleTrace.MeasurementName & quote & "," & singleTrace.DummyTrace)
                                Write("CALC:PAR:SEL " & quote & singleTrace.MeasurementName & quote)
                                Write("CALC:FSIM:BAL:PAR:STATe ON")
                                Write("CALC:FSIM:BAL:PAR:BBAL:DEF " & singleTrace.Parameter)
                            Else
                                Return VNAErrors.BadRegExMatch
                            End If
                        Else
                            Return VNAErrors.BadRegExMatch
                        End If
                    Case BalancedMode.SingleEndedBalanced ' so this is a Single-Ended Balanced VNA
                        ' Single-ended/balanced names follow four shapes: Sss11, Ss?12, S?s21 and
                        ' S??22, where ? is c or d, such as Ssd12, Sds21 or Sdd22.
                        If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.Parameter, "^[sS]{3}11$|^[sS]{2}[cCdD]{1}12$|^[sS]{1}[dDcC]{1}[Ss]{1}21$|^[sS]{1}[cCdD]{2}22$") _
                         Then ' the parameter is a SBAL type
                            If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.DummyTrace, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") _
                            Then ' Dummy trace must be something like S43
                                Write("CALC:PAR:DEF:EXT " & quote & singleTrace.MeasurementName & quote & "," & singleTrace.DummyTrace)
                                Write("CALC:PAR:SEL " & quote & singleTrace.MeasurementName & quote)
                                Write("CALC:FSIM:BAL:PAR:STATe ON")
                                Write("CALC:FSIM:BAL:PAR:SBAL:DEF " & singleTrace.Parameter)
                            Else
                                Return VNAErrors.BadRegExMatch
                            End If
                        Else
                            Return VNAErrors.BadRegExMatch
                        End If
                    Case BalancedMode.SingleSingleBalanced
                        ' Single-single-balanced names cover Sss with port digits 1/2 (Sss12),
                        ' Ss?13 and Ss?23, S?s31 and S?s32, and S??33, such as Ssd13, Sds32 or
                        ' Scc33.
                        If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.Parameter, "^[sS]{3}[12]{2}$|^[Ss]{2}[dDcC]{1}[12]{1}3$|^[Ss]{1}[dDcC]{1}[sS]{1}3[12]{1}$|^[Ss]{1}[cCdD]{2}33$") _
                         Then ' the parameter is a SSB type
                            If System.Text.RegularExpressions.Regex.IsMatch(singleTrace.DummyTrace, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") _
                            Then ' Dummy trace must be something like S43
                                Write("CALC:PAR:DEF:EXT " & quote & singleTrace.MeasurementName & quote & "," & singleTrace.DummyTrace)
                                Write("CALC:PAR:SEL " & quote & singleTrace.MeasurementName & quote)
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

            ' Select the window then the trace in that window
            Clear()

            ' List Traces
            Dim traceCatalog() As String = ReadTraceCatalog()
            ' The meas ’Channel1,SDDx’
            ' The trace_Number any channel #
            Dim trace_Number As Integer = 0
            ' The trace's 1-based position in the refreshed catalog becomes its trace number in
            ' the window. Entries read "name,parameter", so matching on the name plus a comma
            ' keeps Trc10,S11 from matching a search for Trc1. If nothing matches, the For loop
            ' ends with trace_Number one past the catalog length.
            For trace_Number = 1 To traceCatalog.Length
                If traceCatalog(trace_Number - 1).Contains(singleTrace.MeasurementName & ",") Then Exit For
            Next
            Dim window As Integer = singleTrace.Window
            ' Window numbers outside 1..255 fall back to window 1.
            If singleTrace.Window < 1 OrElse singleTrace.Window > 255 Then window = 1


            ' Show or hide trace
            If singleTrace.TraceIsVisible Then

                ' The window is switched on only if its state query returns 0, and the trace is
                ' then fed into it at position trace_Number. A trace with TraceIsVisible False
                ' stays defined but is not assigned to any window.
                If CInt(QueryString("DISP:WIND" & window & ":STAT?")) = 0 Then
                    Write("DISP:WIND" & window & ":STAT ON")
                End If
                Write("DISP:WIND" & window & ":TRAC" & trace_Number & ":FEED " & quote & singleTrace.MeasurementName & quote)
            End If

            ' Display the desired trace display
            SelectedTraceDisplayFormat = singleTrace.DisplayFormat

            ' Check if this is a Global transform on
            If singleTrace.DefineTransform.Stimulus <> StimulusType.None Then
                ' A Stimulus of -1 means no transform; any other value turns the time-domain
                ' transform on. The time limit is (points - 1) / span: 201 points over a 10 GHz
                ' span give 200 / 1e10 = 20 ns, and both start and stop times are clamped into -20
                ' ns..+20 ns.
                Dim numPts As Integer = NumberOfPoints
                Dim rfEndSpan As Double = QueryDouble("SENS:FREQ:SPAN?")
                Dim maxTimeSpan As Double = (numPts - 1) / rfEndSpan
                Dim transformStartTime As Double = singleTrace.DefineTransform.StartTime
                Dim transformStopTime As Double = singleTrace.DefineTransform.StopTime

                If transformStartTime < -maxTimeSpan Then
                    transformStartTime = -maxTimeSpan
                ElseIf transformStartTime > maxTimeSpan Then
                    transformStartTime = maxTimeSpan
                End If
                If transformStopTime < -maxTimeSpan Then
                    transformStopTime = -maxTimeSpan
                ElseIf transformStopTime > maxTimeSpan Then
                    transformStopTime = maxTimeSpan
                End If

                ' The rise-time limits shrink as the span grows: for the same 10 GHz span they are
                ' 0.45 / 1e10 = 45 ps and 1.48 / 1e10 = 148 ps.
                Dim minRiseTime As Double = 0.45 / rfEndSpan ' Taken from ZNA VNAs Programming Guide
                Dim maxRiseTime As Double = 1.48 / rfEndSpan ' Taken from ZNA VNAs Programming Guide

                ' The trace is selected by name in single quotes so that the transform commands
                ' below apply to it.
                Write("CALC:PAR:SEL '" & singleTrace.MeasurementName & "'")  'Makes the trace window in focus so that it is the active interface
                Write("CALC:TRAN:TIME:STAT ON")   'Transform ON 
                Write("CALC:TRAN:TIME:START " & transformStartTime) 'Time
                Write("CALC:TRAN:TIME:STOP " & transformStopTime)  'Time
                Write("CALC:TRAN:COUP:PAR " & singleTrace.DefineTransform.Coupling)

                ' Parameter is the requested step rise time. A value of 0 leaves the
                ' instrument's rise time unchanged; any other value is clamped into the limits
                ' above, so 10 ps with a 10 GHz span is sent as 45 ps.
                Dim riseTime As Double = singleTrace.DefineTransform.Parameter
                If Not riseTime = 0 Then
                    If riseTime < minRiseTime Then
                        riseTime = minRiseTime
                    ElseIf riseTime > maxRiseTime Then
                        riseTime = maxRiseTime
                    End If
                    Write("CALC:TRAN:TIME:STEP:RTIM " & riseTime)
                End If
                Write("CALC:TRAN:TIME:MARK:MODE AUTO") ' Puts ZNA in Stimulus Mode as per programming guide
                Write("CALC:TRAN:TIME:STIM STEP") ' Puts DUT in STEP Mode
                ' The marker unit follows DistanceUnit: 1 for feet, 2 for inch, anything else metres.
                Select Case singleTrace.DefineTransform.DistanceUnit
                    Case MeasurementUnit.Feet
                        Write("CALC:TRAN:TIME:MARK:UNIT FEET")
                    Case MeasurementUnit.Inches
                        Write("CALC:TRAN:TIME:MARK:UNIT INCH")
                    Case Else
                        Write("CALC:TRAN:TIME:MARK:UNIT METR")
                End Select

            ElseIf singleTrace.Equation <> "" Then
                ' Equations are applied only when no transform is requested, because this is the
                ' ElseIf branch. The instrument's validity reply decides the outcome: a valid
                ' equation is enabled, and an invalid one is disabled and reported as
                ' InvalidEquationString while the trace stays defined.
                Write("CALC:PAR:SEL '" & singleTrace.MeasurementName & "'")
                Write("CALC:EQU:TEXT " & quote & singleTrace.Equation & quote)
                If CBool(QueryString("CALC:EQU:VAL?")) Then
                    Write("CALC:EQU:STAT 1")
                Else
                    Write("CALC:EQU:STAT 0")
                    Return VNAErrors.InvalidEquationString
                End If
            End If

            ' The transform and equation steps change the result only in the invalid-equation
            ' case; otherwise a defined trace returns NoError.
            Return VNAErrors.NoError
        End If
        ' ReSharper restore StringLastIndexOfIsCultureSpecific.1

    End Function

    ''' <summary>
    ''' Fstart
    ''' Fstop
    ''' Number of points
    ''' IFBW
    ''' SweepType
    ''' Refimpdeance Z0
    ''' </summary>
    ''' <returns></returns>
    Public Function get_Sweep(ByRef Fstart As Double, ByRef Fstop As Double, ByRef NumPoints As Integer, ByRef IFBW As Integer, ByRef SweepType As String, ByRef Z0 As Double) As VNAErrors
        ' Frequencies, points and bandwidth come from the property getters, so each one is a fresh
        ' instrument query; the sweep type is the trimmed reply text.
        Fstart = StartFrequency
        Fstop = StopFrequency
        NumPoints = NumberOfPoints
        IFBW = IFBandwidth
        SweepType = QueryString("SENS:SWE:TYPE?").Trim
        ' The impedance reply string is converted implicitly to Double on assignment to Z0, so a
        ' non-numeric reply throws InvalidCastException.
        Z0 = QueryString("SENSe:CORRection:IMPedance:INPut:MAGNitude?")
        Return VNAErrors.NoError
    End Function

    ''' <summary>
    ''' Select a specific trace
    ''' </summary>
    ''' <param name="singleTrace">Trace to select</param>
    Public Function SelectTrace(singleTrace As Trace) As VNAErrors Implements IAgilentVNA.SelectTrace
        ' The reply is trimmed of spaces and outer quote characters and split on commas. Names and
        ' parameters alternate in it, and each field is compared after its own double quotes are
        ' stripped, so a name equal to any field, a parameter field included, counts as found.
        Dim traces() As String = QueryString("CALC:PAR:CAT?").Trim.Trim(ControlChars.Quote).Trim("'"c).Split(","c)
        For t As Integer = 0 To traces.Length - 1
            If traces(t).Trim(ControlChars.Quote) = singleTrace.MeasurementName Then
                ' Trace name is found select it to make focus of generic reading
                Write("CALC:PAR:SEL '" & singleTrace.MeasurementName & "'")
                ' The first matching field selects the trace and ends the search.
                Return VNAErrors.NoError
            End If
        Next
        ' No command is sent when no field matches, so the previously selected trace stays
        ' selected.
        Return VNAErrors.MeasurementNameNotFoundOnVNA
    End Function

    ''' <summary>
    ''' This method deletes all traces from the VNA. (not including math measurement traces).  
    ''' </summary>
    Public Sub ClearTraces() Implements IAgilentVNA.ClearTraces
        Write("CALC:PAR:DEL:ALL")
    End Sub

    ''' <summary>
    ''' Returns the ID/Version of the connected VISA device.
    ''' </summary>
    ''' <returns></returns>
    Public Function get_ID(ByRef ID_info() As String) As String
        ' The reply is read as a separate step after a fixed 3 s pause. The full identification
        ' string is returned, and its comma-separated fields are passed back through ID_info.
        Write("*IDN?")
        System.Threading.Thread.Sleep(3000)
        Dim info As String = ReadString()
        ID_info = info.Split(","c)
        Return info
    End Function

    ''' <summary>
    ''' Deletes all traces from the VNA
    ''' </summary>
    ''' <returns></returns>
    Public Function DeleteAllTrace() As VNAErrors
        Write("CALCulate:PARameter:DELete:ALL")
        Return VNAErrors.NoError
    End Function

    ''' <summary>
    ''' Deletes a specific trace from the VNA based on the name of the trace.
    ''' </summary>
    ''' <param name="singleTrace">The trace to delete from the VNA.</param>
    Public Function DeleteSingleTrace(singleTrace As Trace) As VNAErrors
        ' Only an entry whose name field is the whole requested name counts as found, so Trc1 does
        ' not match Trc10,S21. The delete command is then sent with the requested name itself.
        Dim traceCatalog() As String = ReadTraceCatalog()
        For i = 0 To traceCatalog.Length - 1
            If traceCatalog(i).StartsWith(singleTrace.MeasurementName & ",") Then
                ' The meas ’Channel,SDDx’is found delete it
                Write("CALC:PAR:DEL '" & singleTrace.MeasurementName & "'")
                Return VNAErrors.NoError
            End If
        Next
        Return VNAErrors.MeasurementNameNotFoundOnVNA
    End Function

    ''' <summary>
    ''' Triggers the defined number of sweeps on the VNA.
    ''' </summary>
    ''' <param name="numberOfSweeps">Number of sweeps to trigger.  Note that this is not the same as averages, and will cause the trace to settle.  Use averaged to smooth traces.  Range is 1-2000000.</param>
    Public Sub TriggerSweep(numberOfSweeps As Integer) Implements IAgilentVNA.TriggerSweep
        ' With no traces defined, ReadTraceCatalog returns the NO CATALOG entry and no sweep is
        ' triggered.
        If ReadTraceCatalog.Contains("NO CATALOG") Then Exit Sub
        ' Clear previous averaging
        Write("SENS:AVER:CLE")
        Dim sweep As Integer = 0
        Dim SweepCompleteStatusByte As Byte = 0
        ' The sweep count is clamped to 1..2,000,000, so zero or negative counts still trigger one
        ' sweep.
        If numberOfSweeps < 1 Then
            numberOfSweeps = 1
        ElseIf numberOfSweeps > 2000000 Then
            numberOfSweeps = 2000000
        End If

        ' Set the continuous initiation to OFF
        Write("INIT:CONT Off")

        ' Set the triggering mode parameter on the VNA to Immediate
        Write("TRIG:SOUR IMM")
        Dim PreviousOperStatusByte As Byte = CByte(QueryString("STAT:OPER:DEV?"))
        ' Continuous initiation stays off and the trigger source stays immediate after this method
        ' returns; GetTraceData, GetSParameters and WaitUntilSweepComplete are the methods that
        ' switch continuous initiation back on.
        For i = 1 To numberOfSweeps ' numberOfSweeps
            ' Initiate the sweep mode to single ON
            Dim bOperationComplete As Boolean = False
            ' Each iteration arms one single sweep and then polls the operation device register
            ' every 20 ms. The sweep counts as done when bit &H10 of the reply is set, and
            ' Application.DoEvents keeps the Windows Forms message loop running during the wait.
            ' Replies are converted with CByte, so a value above 255 throws OverflowException.
            Write("SENS:SWE:MODE SING")

            ' Check if the sweep has completed
            Do While bOperationComplete <> True
                System.Threading.Thread.Sleep(20)
                Dim StatusByte As Byte = CByte(QueryString("STAT:OPER:DEV?"))
                If (StatusByte And &H10) = &H10 Then
                    bOperationComplete = True
                End If
                Application.DoEvents()
            Loop
        Next
    End Sub


    ''' <summary>
    ''' Resets the averaging on the VNA
    ''' </summary>
    Public Sub RestartAverage()
        Write("SENS:AVER:CLE")
    End Sub

    ''' <summary>
    ''' The sweep type is first forced to LIN and then set to the requested type. The measurement
    ''' string serves as both the trace name and its parameter, and the trace is fed to trace 1 of
    ''' window 1.
    ''' </summary>
    Public Function SetSxxMeasurement(measurement As String, Optional SweepType As String = "LIN")
        Write("SENS:SWE:TYPE LIN")
        Write("SENS:SWE:TYPE " & SweepType)
        Write("CALC:PAR:DEF " & measurement & ", " & measurement)
        Write("DISP:WIND1:TRACE1:FEED '" & measurement & "'")
        Return VNAErrors.NoError
    End Function

    ''' <summary>
    ''' A fixed balanced-balanced setup in the same order AddTrace uses: topology +1,+3,+2,+4, a
    ''' placeholder SDD21 trace defined on S11 and selected, balanced parameters switched on, then
    ''' the trace redefined as SDD21 and fed to trace 3 of window 1. Continuous sweeping is turned
    ''' on first.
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

    ''' <summary>
    ''' Percent is appended as given, so callers format the aperture text themselves; smoothing is
    ''' switched on before the aperture is set.
    ''' </summary>
    Public Function SmoothingON(Percent As String)
        Write("CALC:SMO ON")
        Write("CALC:SMO:APER " & Percent)
        Return VNAErrors.NoError
    End Function

    Public Function SmoothingOFF()
        ' Uses the lower-case long form of the smoothing command; SCPI mnemonics are not
        ' case-sensitive.
        Write("calculate:smoothing:state off")
        Return VNAErrors.NoError
    End Function

    ''' <summary>
    ''' Forces one complete sweep. Continuous sweeping is turned off, an immediate sweep is started,
    ''' and the *OPC? query does not return until pending operations finish. A further 1 s pause
    ''' follows before continuous sweeping is switched back on.
    ''' </summary>
    Public Function WaitUntilSweepComplete() As VNAErrors
        'Wait for current sweep to complete
        Write("INITiate:CONTinuous OFF")
        Write("INITiate:IMMediate")
        QueryString("*OPC?")
        System.Threading.Thread.Sleep(1000)
        Write("INITiate:CONTinuous ON")
        Return VNAErrors.NoError
    End Function


    ''' <summary>
    ''' Sets up the VNA for nominal operation
    ''' </summary>
    ''' <returns></returns>
    Public Function VNASetup(Optional StartFrequency As Double = 10000000.0, Optional StopFrequency As Double = 67000000000, Optional SweepType As String = "LIN", Optional SweepPoints As Integer = 6700, Optional OutputPower As Double = 0, Optional IFBW As Integer = 1000, Optional DiffModeReferenceImpedance As Double = 100.0, Optional CommonModeReferenceImpedance As Double = 25.0, Optional Averaging As String = "OFF", Optional Smoothing As String = "OFF") As VNA_SettingError
        ' Each setting is written, given 10 ms and read back; the first reply that differs returns
        ' its VNA_SettingError and leaves every later setting untouched. Numeric replies are
        ' compared through VB's String-to-Double conversion, so a reply of 1E+07 equals a
        ' requested 10000000, while a non-numeric reply throws InvalidCastException.
        Dim rData As String = ""
        'START FREQUENCY------------------------------------------------------------------------------
        Write("SENS:FREQ:STAR " & StartFrequency)
        wfCalculation.delayms(10) : rData = QueryString("SENS:FREQ:STAR?")
        If Not (rData = StartFrequency) Then Return VNA_SettingError.StartFrequencySettingError

        'STOP FREQUENCY-------------------------------------------------------------------------------
        Write("SENS:FREQ:STOP " & StopFrequency)
        wfCalculation.delayms(10) : rData = QueryString("SENS:FREQ:STOP?")
        If Not (rData = StopFrequency) Then Return VNA_SettingError.StopFrequencySettingError

        'SWEEP TYPE-----------------------------------------------------------------------------------
        Write("SENS:SWE:TYPE " & SweepType)
        wfCalculation.delayms(10) : rData = QueryString("SENS:SWE:TYPE?")
        ' The reply is trimmed and both sides are upper-cased, so a request for lin matches a
        ' reply of LIN.
        If Not (rData.Trim.ToUpper = SweepType.ToUpper) Then Return VNA_SettingError.SweepTypeSettingError

        'NUMBER OF POINTS-----------------------------------------------------------------------------
        Write("SENS:SWE:POIN " & SweepPoints)
        wfCalculation.delayms(10) : rData = QueryString("SENS:SWE:POIN?")
        ' The point count is compared as an integer after CInt on the reply.
        If Not (CInt(rData) = SweepPoints) Then Return VNA_SettingError.NumberOfPointsSettingError

        'OUTPUT POWER---------------------------------------------------------------------------------
        Write("SOURce:POWer " & OutputPower)
        wfCalculation.delayms(10) : rData = QueryString("SOURce:POWer?")
        If Not (rData = OutputPower) Then Return VNA_SettingError.PowerSettingError

        'IF BANDWIDTH---------------------------------------------------------------------------------
        Write("SENSe:BWIDth " & IFBW)
        wfCalculation.delayms(10) : rData = QueryString("SENSe:BWIDth?")
        ' Both sides go through CInt, so a bandwidth the instrument rounds to another value
        ' returns IFBWSettingError.
        If Not (CInt(rData) = IFBW) Then Return VNA_SettingError.IFBWSettingError

        ' Check Mapping  of Port 1 and Port 3
        Dim desiredPort13Mapping As String = "1,3"
        ' All logical port definitions are cleared first; then physical ports 1,3 become logical
        ' port 1 and 2,4 become logical port 2. Each read-back must equal "1,3" or "2,4" exactly
        ' after trimming, so a reply with inner spaces such as "1, 3" fails.
        Write("SOUR:LPOR:CLE" & " ALL")

        Write("SOUR:LPOR1 " & desiredPort13Mapping)
        wfCalculation.delayms(10) : rData = QueryString("SOUR:LPOR1?")
        If rData.Trim <> desiredPort13Mapping Then Return VNA_SettingError.Port13SettingError

        ' Check Mapping  of Port 2 and Port 4
        Dim desiredPort24Mapping As String = "2,4"
        Write("SOUR:LPOR2 " & desiredPort24Mapping)
        wfCalculation.delayms(10) : rData = QueryString("SOUR:LPOR2?")
        If rData.Trim <> desiredPort24Mapping Then Return VNA_SettingError.Port24SettingError

        ' Asign the Port 1 deffeential Reference impedance
        Write("LPOR1:ZDIF " & DiffModeReferenceImpedance & ", 0")
        ' Only the first comma field of the impedance reply is compared with the requested value,
        ' so "100,0" yields 100. The same check repeats for the common-mode value and for logical
        ' port 2, whose commands use the LPORT2 spelling.
        wfCalculation.delayms(10) : rData = QueryString("LPOR1:ZDIF?")
        rData = rData.Trim()
        rData = rData.Split(","c)(0)
        If rData <> DiffModeReferenceImpedance Then Return VNA_SettingError.ZDIFSettingError

        ' Asign the Port 1 Common Reference impedance
        Write("LPOR1:ZCOM " & CommonModeReferenceImpedance & ", 0")
        wfCalculation.delayms(10) : rData = QueryString("LPOR1:ZCOM?")
        rData = rData.Trim()
        rData = rData.Split(","c)(0)
        If rData <> CommonModeReferenceImpedance Then Return VNA_SettingError.ZCOMSettingError

        ' Asign the Port 2 deffeential Reference impedance
        Write("LPORT2:ZDIF " & DiffModeReferenceImpedance & ", 0")
        wfCalculation.delayms(10) : rData = QueryString("LPORT2:ZDIF?")
        rData = rData.Trim()
        rData = rData.Split(","c)(0)
        If rData <> DiffModeReferenceImpedance Then Return VNA_SettingError.ZDIFSettingError

        ' Asign the Port 2 Common Reference impedance
        Write("LPORT2:ZCOM " & CommonModeReferenceImpedance & ", 0")
        wfCalculation.delayms(10) : rData = QueryString("LPORT2:ZCOM?")
        rData = rData.Trim()
        rData = rData.Split(","c)(0)
        If rData <> CommonModeReferenceImpedance Then Return VNA_SettingError.ZCOMSettingError

        ' Averaging on/off
        Write("SENS:AVER " & Averaging)
        wfCalculation.delayms(10) : rData = QueryString("SENS:AVER?")
        rData = rData.Trim()
        ' Only a reply that contradicts an ON or OFF request fails: ON with reply 0, or OFF with
        ' reply 1. Any other requested text passes without comparison; smoothing below follows the
        ' same rule.
        If (Averaging.ToUpper = "ON" And rData = "0") Or (Averaging.ToUpper = "OFF" And rData = "1") Then Return VNA_SettingError.AveragingSettingError

        ' Smoothing on/off
        Write("CALC:SMO " & Smoothing)
        wfCalculation.delayms(10) : rData = QueryString("CALC:SMO?")
        rData = rData.Trim()
        If (Smoothing.ToUpper = "ON" And rData = "0") Or (Smoothing.ToUpper = "OFF" And rData = "1") Then Return VNA_SettingError.SmoothingSettingError

        Return VNA_SettingError.NoError
    End Function

    ''' <summary>
    ''' Gets a specific trace from the VNA and returns a waveform for that trace.
    ''' </summary>
    ''' <param name="singleTrace">Trace to query</param>
    ''' <param name="saveName"></param>
    ''' <returns></returns>
    Public Function GetTraceData(singleTrace As Trace, saveName As String, ByRef singleWaveform As Waveform, Optional transfer As TransferFormat = TransferFormat.Real32) As VNAErrors Implements IAgilentVNA.GetTraceData
        ' The R4 binary type matches the REAL,32 format written below for every transfer value
        ' except ASCII.
        Dim readBinaryType As IEEEBinaryType = IEEEBinaryType.BinaryType_R4
        Dim tStartFreq As Double = StartFrequency
        Dim tStopFreq As Double = StopFrequency
        Dim XdataPoints As Double = NumberOfPoints
        ' The X axis is built as start plus a fixed step: 1 GHz to 2 GHz with 11 points gives (2e9
        ' - 1e9) / 10 = 100 MHz per point. Each of the three getters is a separate instrument
        ' query.
        Dim tXIncr As Double = (tStopFreq - tStartFreq) / (XdataPoints - 1)

        ' The byte order is set before the data format. The Select only chooses between ASCII and
        ' 32-bit real, and both branches continue at exit_row.
        Write("FORMAT:BORDER NORMAL")
        Select Case transfer
            Case TransferFormat.ASCII
                Write("FORM:DATA ASC")
                GoTo exit_row
            Case Else
                Write("FORM:DATA REAL,32")
                GoTo exit_row
        End Select
exit_row:

        'Wait for current Sweep to complete
        Write("INITiate:CONTinuous OFF")
        ' Continuous sweeping is stopped, one immediate sweep is run, and *OPC? plus 1 s waits for
        ' it to finish, so the data read below come from a completed sweep. Continuous sweeping is
        ' restarted at the end, and before the early returns below.
        Write("INITiate:IMMediate")
        QueryString("*OPC?")
        System.Threading.Thread.Sleep(1000)

        'Select the trace for query
        Dim retValue As VNAErrors = SelectTrace(singleTrace)
        ' Any non-zero SelectTrace result, such as MeasurementNameNotFoundOnVNA, is returned
        ' unchanged before any data are read.
        If retValue <> VNAErrors.NoError Then Write("INITiate:CONTinuous ON") : Return retValue
        Dim fData() As Double = New Double() {}
        If transfer = TransferFormat.ASCII Then
            ' ASCII replies are split on commas, and each field is parsed with Double.TryParse
            ' under the current culture; the first field that fails returns
            ' AsciiToDoubleConversionFailed.
            Dim tempData() As String = QueryString("CALCulate:Data:Trace? '" & singleTrace.MeasurementName & "', SDATa").Split(","c)
            ReDim fData(tempData.Length - 1)
            For w As Integer = 0 To tempData.Length - 1
                If Not Double.TryParse(tempData(w), fData(w)) Then Write("INITiate:CONTinuous ON") : Return VNAErrors.AsciiToDoubleConversionFailed
            Next
        Else
            fData = QueryBinary("CALCulate:Data:Trace? '" & singleTrace.MeasurementName & "', SDATa", readBinaryType)
        End If
        ' The flat array holds value pairs, so the number of points is half its length.
        Dim len As Integer = fData.Length \ 2


        ' ReSharper disable PossibleLossOfFraction
        Dim yPrimaryData((len - 1)) As Double
        Dim ySecondaryData(0) As Double
        Dim isComplex As Boolean = True

        ' When both the second value and the last value are exactly 0.0, the data are treated as
        ' real-only: ySecondaryData stays a one-element placeholder and the waveform is built
        ' without secondary units. A non-zero value in either position keeps the imaginary part.
        If fData(1) = 0.0 AndAlso fData(fData.Length - 1) = 0.0 Then
            ' not ZNB MS data, so we don't have imaginary data
            isComplex = False
        Else
            ReDim ySecondaryData((len - 1))
        End If

        ' NOTE: the complex format downloaded data is {re,jx)
        ' re--> real data
        ' jx--> imaginary data
        ' The below loop parses the real and imaginary data
        For n As Integer = 1 To yPrimaryData.Length
            ' Point n takes its real part from fData(2n-2) and its imaginary part from
            ' fData(2n-1), so point 1 uses indices 0 and 1 and point 2 uses indices 2 and 3.
            yPrimaryData((n - 1)) = fData(((n * 2) - 2))
            If isComplex Then
                ySecondaryData((n - 1)) = fData(((n * 2) - 1))
            End If
        Next

        If isComplex Then
            ' The waveform name is saveName, a space, then the measurement name, for example "Run1
            ' Sdd21"; the X data carry the trace's own xUnits.
            singleWaveform = New Waveform(New XData(singleTrace.xUnits, tStartFreq, tXIncr), _
                                          New YData(saveName & " " & singleTrace.MeasurementName, singleTrace.yPrimaryUnits, yPrimaryData, singleTrace.ySecondaryUnits, ySecondaryData))
        Else
            singleWaveform = New Waveform(New XData(singleTrace.xUnits, tStartFreq, tXIncr), _
                                          New YData(saveName & " " & singleTrace.MeasurementName, singleTrace.yPrimaryUnits, yPrimaryData))
        End If


        Write("INITiate:CONTinuous ON")
        Return VNAErrors.NoError
    End Function

    Public Function GetSParameters(portList() As Integer, ByRef sParameters As WaveformCollection, Optional transfer As TransferFormat = TransferFormat.Real32) As VNAErrors Implements IAgilentVNA.GetSParameters
        ' sParameters must already exist, since it is cleared before anything is read; on an early
        ' return it stays empty.
        sParameters.Clear()

        'Read the catalog tells us exactly what S-parameters are available
        Dim singleLine As String = QueryString("CALCulate:DATA:CALL:CATalog?")
        Dim arrayOfSParameters As String() = singleLine.Trim().Trim("'"c, """"c).Split({","c}, StringSplitOptions.RemoveEmptyEntries)

        'Define the binary data format
        Write("FORMAT:BORDER NORMAL")
        ' Unlike GetTraceData, the transfer argument is ignored here and the format is always
        ' 32-bit binary in normal byte order.
        Write("FORMAT:DATA REAL,32")

        'Read the number of points on the sweep
        Dim XdataPoints As Integer = NumberOfPoints

        'Wait for current Sweep to complete
        Write("INITiate:CONTinuous OFF")
        ' The same single-sweep wait as in GetTraceData is used.
        Write("INITiate:IMMediate")
        QueryString("*OPC?")
        System.Threading.Thread.Sleep(1000)

        Dim Wdata() As Double = New Double() {}
        ' One CALC:DATA:CALL? query returns every S-parameter of the channel as one array, which
        ' ReadBinary reads as a separate step after the write.
        Write("CALC:DATA:CALL? SDATA")
        Wdata = ReadBinary(IEEEBinaryType.BinaryType_R4)

        'Activate the widget by writing "Init:Cont On"
        Write("INITiate:CONTinuous ON")
        ' Continuous sweeping has already been switched back on when a missing reply returns
        ' MeasurementNameNotFoundOnVNA.
        If Wdata Is Nothing Then Return VNAErrors.MeasurementNameNotFoundOnVNA

        Dim catalogNames As String = ""
        Dim waveformNames As String = ""
        ' Names are built row by row over portList, so {1,2} yields S1_1, S1_2, S2_1, S2_2. Each
        ' name takes the block of its parameter at that parameter's place in the catalog.
        For row As Integer = 0 To portList.Length - 1
            For col As Integer = 0 To portList.Length - 1
                catalogNames = catalogNames & "S" & portList(row) & portList(col) & ","
                waveformNames = waveformNames & "S" & portList(row) & "_" & portList(col) & ","
            Next
        Next
        catalogNames = catalogNames.TrimEnd(","c)
        waveformNames = waveformNames.TrimEnd(","c)
        Dim SParamList() As String = waveformNames.Split(","c)
        Dim catalogNameList() As String = catalogNames.Split(","c)

        For n As Integer = 1 To SParamList.Length

            Dim Yr(XdataPoints - 1) As Double
            Dim Yi(XdataPoints - 1) As Double

            ' Query the Data  Sweep
            ' Data sent in the form
            '  Ydata = {r1, j1, r2, j2, r3, j3 ....}
            '  vD = {r1, r2, r3 ....}
            '  vIMD = {j1, j2, j3 ....}

            ' Get the starting Elem and ending Elem to parse
            Dim block As Integer = Array.IndexOf(arrayOfSParameters, catalogNameList(n - 1))
            If block < 0 Then Return VNAErrors.MeasurementNameNotFoundOnVNA
            Dim sElem As Integer = block * 2 * XdataPoints
            ' Each parameter occupies 2N consecutive values, where N is the number of points. For
            ' N = 3 and block 1: sElem = 6, eElem = 11 and pointOffset = -3, so b = 6, 8, 10 give
            ' point = 0, 1, 2 and each pair at b is stored as that point.
            Dim pointOffset As Integer = XdataPoints * block - sElem
            Dim eElem As Integer = ((block + 1) * 2 * XdataPoints) - 1

            For b As Integer = sElem To eElem Step 2
                Dim point As Integer = CInt((b / 2)) + pointOffset

                ' Store the data to vD vIMD
                Yr(point) = Wdata(b)
                Yi(point) = Wdata(b + 1)
            Next b

            ' Both frequencies are queried again for every parameter. The axis is in GHz, with
            ' start and increment divided by 1e9, so a 10 MHz start becomes 0.01.
            Dim xIncrement As Double = (StopFrequency - StartFrequency) / (XdataPoints - 1)

            ' Pass the ytemp() values into the pass by reference of the
            ' waveform array being passed by the calling subroutine
            ' Each array WaveformArray(i) has .TraceName, .dxIncrement

            sParameters.Add(New Waveform(New XData("GHz", StartFrequency / 1000000000, xIncrement / 1000000000), _
                                         New YData(SParamList(n - 1), "Real", Yr, "Imag", Yi)))

        Next n

        Return VNAErrors.NoError
    End Function

    ''' <summary>
    ''' Reads the VNAs documents and lists the files that exist on the VNAs drive
    ''' </summary>
    ''' <param name="VNADirectory">The starting directory to search</param>
    ''' <returns>A string array containing the available files</returns>
    Public Function ReadFileCatalog(VNADirectory As String) As String()
        ' The directory is wrapped in single quotes, and the raw reply is split on commas with no
        ' trimming or quote removal.
        Return QueryString("MMEM:CAT? '" & VNADirectory & "'").Split(","c)
    End Function

    ''' <summary>
    ''' Reads the Trace measurements from the VNA
    ''' </summary>
    ''' <returns></returns>
    Public Function ReadTraceCatalog() As String()
        ' Get the CATOLOG of the CHANNELS
        Dim replyLines() As String = QueryString("CALC:PAR:CAT:EXT?").Trim(ControlChars.Quote).Split(ControlChars.Lf)
        ' Only the first line of the reply is used. It is split on commas and adjacent fields are
        ' paired, so "Trc1,S11,Trc2,S21" becomes {"Trc1,S11", "Trc2,S21"}, the entry form other
        ' methods search with Contains.
        Dim fields() As String = replyLines(0).Trim(ControlChars.Quote).Split(","c)
        Dim entries(CInt(fields.Length / 2) - 1) As String
        Dim groupIndex As Integer = 0

        ' An empty catalog comes back as the single entry NO CATALOG rather than an empty array;
        ' TriggerSweep tests for this entry.
        If fields(0).Contains("NO CATALOG") Then
            Return {"NO CATALOG"}
        Else
            For fieldIndex As Integer = 0 To fields.Length - 1 Step 2
                entries(groupIndex) = fields((fieldIndex)) & "," & fields((fieldIndex) + 1)
                groupIndex += 1
            Next
            Return entries
        End If
    End Function

    ''' <summary>
    ''' Executes the calibration wizard on the ZNA.  calibrationType will determine which calibration will execute
    ''' </summary>
    ''' <param name="folderPath"></param>
    ''' <param name="fileName"></param>
    ''' <param name="portsToCalibrate"></param>
    ''' <returns></returns>
    Public Function RunECalibration(folderPath As String, fileName As String, portsToCalibrate() As Integer) As VNAErrors
        'Remove potential invalid character at end of string
        fileName = fileName.TrimEnd("."c)

        ' After trailing dots are removed, the name must start with a word character and be at
        ' most 255 characters long; only the start is tested, so later characters are not
        ' restricted.
        If Not Regex.IsMatch(fileName, "^\w+") OrElse
           fileName.Length > 255 Then Return VNAErrors.InvalidCalibrationName

        Dim eCal_Completed As Boolean = False

        ' Once eCal_Completed is set below, the Do Until test is met and the body runs once.
        ' Every failure path returns from inside the loop.
        Do Until eCal_Completed
            Write("CALC:PAR:SEL 'CH1_S11_1'")
            'Obtain just the Ecal IDs form of the ports, not the String like "C2000013 ECal1:P1's
            Dim eCalInfo() As String = QueryString("SENS:CORR:COLL:CKIT:INF? ECAL1").Trim(ControlChars.Quote).Split(","c)

            ' =============== Checking for Port1~4 have the ECAL Module or Not
            '                 And check the VNA Tested Ports of the connected ECAL Module
            '                            == end of the checking ==             
            Dim modulePortIds(3) As String
            Dim kitNameFields() As String

            ' Obtain the VNA Port ID from the Find the Connected ECal 
            If eCalInfo.Length >= 10 Then
                ' Obtain  The Listed VNA PORT ID
                Dim ports As Integer = eCalInfo(2).Trim.Split(":"c)(1).Trim.Split(" "c).Length
                ' The ECal information reply must have at least 10 comma fields, or
                ' ECalErrorECalNotConnected is returned. Field 2, after its colon, is a
                ' space-separated list whose length gives the module's port count. Fields 3 onward
                ' give each module port's identifier after its colon.
                For ik As Integer = 0 To ports - 1
                    Dim idents() As String = eCalInfo(ik + 3).Split(":"c)
                    modulePortIds(ik) = idents(1)
                Next

                ' Check the AUX & the MAN1 Module
                If ports = 2 Then
                    ' A two-port module's identifiers are reused for VNA ports 3 and 4, so port 3
                    ' pairs with the module port used for port 1 and port 4 with the one used for
                    ' port 2.
                    modulePortIds(2) = modulePortIds(0)
                    modulePortIds(3) = modulePortIds(1)
                End If
            Else
                ' =============== End of checking ================= 
                Return VNAErrors.ECalErrorECalNotConnected
            End If

            ' Setting up the E-Cal Cal_Kit
            kitNameFields = eCalInfo(0).Split(":"c)
            ' Field 0, after its colon and trimmed, is the kit name; every VNA port is assigned
            ' "<name> ECal" as its calibration kit.
            kitNameFields(1) = kitNameFields(1).Trim

            ' Setting up the E-Cal Module Port connected with VNA's Port
            ' Port 1
            Write("SENS:CORR:COLL:GUID:CONN:PORT1 '" & modulePortIds(0) & "'")
            ' Port 2
            Write("SENS:CORR:COLL:GUID:CONN:PORT2 '" & modulePortIds(1) & "'")
            ' Port 3
            Write("SENS:CORR:COLL:GUID:CONN:PORT3 '" & modulePortIds(2) & "'")
            ' Port 4
            Write("SENS:CORR:COLL:GUID:CONN:PORT4 '" & modulePortIds(3) & "'")

            ' Setting the ECAL kit
            ' Port 1
            Write("SENS:CORR:COLL:GUID:CKIT:PORT1 '" & kitNameFields(1) & " ECal'")
            ' Port 2
            Write("SENS:CORR:COLL:GUID:CKIT:PORT2 '" & kitNameFields(1) & " ECal'")
            ' Port 3
            Write("SENS:CORR:COLL:GUID:CKIT:PORT3 '" & kitNameFields(1) & " ECal'")
            ' Port 4
            Write("SENS:CORR:COLL:GUID:CKIT:PORT4 '" & kitNameFields(1) & " ECal'")

            ' ecal_ori holds the orientation readings taken for each step.
            Dim ecal_ori(3) As Integer

            ' Obtain thePort mapping
            Write("SENS:CORR:COLL:GUID:THRU:PORTS 1,2,1,3,1,4")

            ' Intialize Cal
            Write("sens:corr:coll:guid:init")

            ' get the number of intreation
            Dim stepCount As Integer = CInt(QueryDouble("sens:corr:coll:guid:steps?"))
            ' The guided calibration runs as many steps as the instrument reports after init; the
            ' thru pairs 1-2, 1-3 and 1-4 are set before init. Each step shows the instrument's
            ' own description in an OK/Cancel box, and Cancel returns ECalVNAPortNotConnected
            ' without saving.
            For i = 1 To stepCount
' A failed orientation check jumps back here, so the step's description is fetched and shown again
' before the retry.
Connect_Again:
                Dim question As String = ""
                ' ask user if to start ECAL
                question = QueryString("sens:corr:coll:guid:desc? " & i)

                ' Display the message for the first step
                Dim msgA As MsgBoxResult = MsgBox(question, MsgBoxStyle.OkCancel, "E Calibration Step " & i & " of " & stepCount)
                If msgA = MsgBoxResult.Cancel Then
                    Return VNAErrors.ECalVNAPortNotConnected
                End If

                Write("SENS:CORR:PREF:ECAL:ORI OFF")

                'ecal connect ----
                'sends back the Af instead of the Op for the closed one
                ' to solve probem, check for Af Open
                Try
                    ' The orientations of portsToCalibrate(0) and of the step's port are read; the
                    ' steps take the listed ports in turn, so any step count runs through once. A
                    ' 0 reply for either, or any exception while querying or converting, sends the
                    ' step back to Connect_Again (after 100 ms for an exception). The step repeats
                    ' until both are non-zero or the user cancels.
                    ecal_ori(0) = CInt(QueryString("SENS:CORR:CKIT:ECAL:ORI? " & portsToCalibrate(0)))
                    ecal_ori(i Mod portsToCalibrate.Length) = CInt(QueryString("SENS:CORR:CKIT:ECAL:ORI? " & portsToCalibrate(i Mod portsToCalibrate.Length)))

                    If ecal_ori(0) = 0 Or ecal_ori(i Mod portsToCalibrate.Length) = 0 Then GoTo Connect_Again
                Catch e As Exception
                    System.Threading.Thread.Sleep(100)
                    GoTo Connect_Again
                End Try

                ' Is the E-Cal Module connected both of the meas port?
                ' If Both Open or One Open One CLose then go to Input Msg and perform the accroding the MsgResult
                Dim eventStatus As Byte = CByte(QueryString("*ESR?"))

                ' The *ESR? read just before this clears the standard event register, so the poll
                ' below sees only the operation-complete event from the *OPC sent after this
                ' asynchronous acquisition. The loop waits in 500 ms steps until the register
                ' reads non-zero.
                Write("SENS:CORR:COLL:GUID:ACQ STAN" & i & ", ASYN")

                Write("*OPC")
                eventStatus = 0
                While eventStatus = 0
                    System.Threading.Thread.Sleep(500)
                    eventStatus = CByte(QueryString("*ESR?"))
                End While
            Next i

            ' Setting this flag ends the outer loop after the save and naming below.
            eCal_Completed = True

            ' Saving the State
            Write("SENS:CORR:COLL:GUID:SAVE 1")

            ' Try loading the specified calibration name
            Dim calSetNames() As String = QueryString("SENS:CORR:CSET:CAT? NAME").Replace("""", "").Trim.Split(","c)
            ' If a calibration set already carries fileName, the GUID catalog is read and the
            ' entry at the same index is deleted before the new set takes the name. This relies on
            ' the GUID and NAME catalogs listing sets in the same order.
            For i = 0 To calSetNames.Length - 1
                If calSetNames(i) = fileName Then
                    Write("SENS:CORR:CSET:CAT? GUID")
                    Dim calSetGuids() As String = ReadString.Split(","c)
                    Write("SENS:CORR:CSET:DEL '" & calSetGuids(i) & "'")
                    Exit For
                End If
            Next

            ' Naming 
            Write("SENS:CORR:CSET:NAME '" & fileName & "'")

        Loop
        ' Reached only after every step was acquired and the set was saved and named.
        Return VNAErrors.NoError
    End Function


    Public Sub AbortECalibration()
        ' RunECalibration never calls this itself; the caller decides when to abort a guided
        ' calibration.
        Write("SENS:CORR:COLL:GUID:ABOR")
    End Sub

    Public Function ReadCalibrationCatalog() As String()
        ' Unlike LoadCalibration, the reply is split on commas without removing quotes or spaces,
        ' so any quotes or spaces stay in the returned names.
        Return QueryString("SENS:CORR:CSET:CAT? Name").Split(","c)
    End Function

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Gets and sets the default location on the VNA to save files/states/etc
    ''' </summary>
    Public Property DefaultSaveLocation As String
        Get
            Return mDefaultSaveLocation
        End Get
        Set(value As String)
            mDefaultSaveLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the firmware revision listed in the VNA identifier string.
    ''' </summary>
    Public ReadOnly Property FirmwareRevision As String
        Get
            ' NOTE:  WE will need to change this if the 
            ' instrument id string is changed/lengthened
            ' Returns the fourth comma field of the *IDN? reply; a reply with fewer than four
            ' fields throws IndexOutOfRangeException.
            Return VNAIdentification.Split(","c)(3)
        End Get
    End Property

    ''' <summary>
    ''' Returns a value indicating whether self-calibration is enabled.
    ''' </summary>
    Public ReadOnly Property CorrectionEnabled As Boolean
        Get
            ' CBool converts the reply text, so numeric replies such as 1 or 0 map to True or
            ' False.
            Return CBool(QueryString("SENS:CORR:STAT?"))
        End Get
    End Property

    ''' <summary>
    ''' Set/Get on balanced-balanced, single-single balanced or single ended balanced mode of the measurement
    ''' </summary>
    Public Property CurrentTopologyMode As BalancedMode
        Get
            ' The reply is tested with Contains in the order BBAL, SBAL, SSB; any other reply
            ' returns 0 cast to BalancedMode.
            Dim currentTopology As String = QueryString("CALC:FSIM:BAL:DEV?")
            If currentTopology.Contains("BBAL") Then
                Return BalancedMode.BalancedBalanced
            ElseIf currentTopology.Contains("SBAL") Then
                Return BalancedMode.SingleEndedBalanced
            ElseIf currentTopology.Contains("SSB") Then
                Return BalancedMode.SingleSingleBalanced
            Else
                Return 0
            End If
        End Get
        Set(value As BalancedMode)
            ' Values other than the three modes send no command.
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

    ''' <summary>
    ''' Gets and sets the start frequency of the VNA.
    ''' </summary>
    Public Property StartFrequency As Double Implements IAgilentVNA.StartFrequency
        Get
            Return QueryDouble("SENS:FREQ:STAR?")
        End Get
        Set(value As Double)
            Write("SENS:FREQ:STAR " & value)
        End Set
    End Property

    ''' <summary>
    ''' Gets and sets the stop frequency of the VNA
    ''' </summary>
    Public Property StopFrequency As Double Implements IAgilentVNA.StopFrequency
        Get
            Return QueryDouble("SENS:FREQ:STOP?")
        End Get
        Set(value As Double)
            Write("SENS:FREQ:STOP " & value)
        End Set
    End Property

    ''' <summary>
    ''' Gets and sets the number of points to measure
    ''' </summary>
    Public Property NumberOfPoints As Integer Implements IAgilentVNA.NumberOfPoints
        Get
            Return CInt(QueryString("SENS:SWE:POIN?"))
        End Get
        Set(value As Integer)
            'Check limits on points between 1 and 32001
            If value < 1 Then
                value = 1
            ElseIf value > 32001 Then
                value = 32001
            End If
            ' Requests are clamped first, so 0 is sent as 1 and 50000 as 32001.
            Write("SENS:SWE:POIN " & value)
        End Set
    End Property

    ''' <summary>
    ''' Gets and sets the IF bandwidth of the VNA
    ''' </summary>
    Public Property IFBandwidth As Integer Implements IAgilentVNA.IFBandwidth
        Get
            Return CInt(QueryString("SENS:BWID?"))
        End Get
        Set(value As Integer)
            ' Requests are clamped to 10..100000 and sent through CDbl, so 5 goes out as 10 and
            ' 250000 as 100000.
            If value < 10 Then
                value = 10
            ElseIf value > 100000 Then
                value = 100000
            End If
            Write("SENS:BWID " & CDbl(value))
        End Set
    End Property

    ''' <summary>
    ''' Gets the X data of the selected trace. Reading 'SELectedData' data format corresponds the X stimuls data of active data, which means the active measurement data in the selected trace.
    ''' </summary>
    Public ReadOnly Property SelectedTraceXData As Double()
        Get
            ' The reply is read as 32-bit binary values, so FORM:DATA REAL,32 must already be in
            ' effect, as GetSParameters and the binary path of GetTraceData leave it.
            Return QueryBinary("CALC:X?", Ivi.Visa.Interop.IEEEBinaryType.BinaryType_R4)
        End Get
    End Property

    ''' <summary>
    ''' Gets the Y data of the selected trace.
    ''' </summary>
    Public ReadOnly Property SelectedTraceYData As Double()
        Get
            ' Reads channel 1's formatted data and has the same binary-format requirement as the X
            ' data.
            Return QueryBinary("CALC1:DATA? FDATA", Ivi.Visa.Interop.IEEEBinaryType.BinaryType_R4)
        End Get
    End Property

    ''' <summary>
    ''' Gets the name of the presently loaded calibration on the VNA
    ''' </summary>
    Public ReadOnly Property LoadedCalibration As String
        Get
            Return QueryString("SENS:CORR:CSET:ACT? NAME")
        End Get
    End Property

    ''' <summary>
    ''' Gets the name of the selected trace on the VNA
    ''' </summary>
    Public ReadOnly Property SelectedTraceName As String
        Get
            Return QueryString("CALC:PAR:SEL?")
        End Get
    End Property

    ''' <summary>
    ''' Sets and gets the presently selected trace format type
    ''' </summary>
    Public Property SelectedTraceDisplayFormat As DisplayFormat
        Get
            ' The reply is tested with Contains in a fixed order and the first hit wins; an
            ' unrecognised format code is reported as LinMag.
            Dim x As String = QueryString("CALC:FORM?")
            If x.Contains("MLOG") Then
                Return DisplayFormat.LogMag
            ElseIf x.Contains("MLIN") Then
                Return DisplayFormat.LinMag
            ElseIf x.Contains("GDEL") Then
                Return DisplayFormat.GroupDelay
            ElseIf x.Contains("IMAG") Then
                Return DisplayFormat.Imaginary
            ElseIf x.Contains("PHAS") Then
                Return DisplayFormat.Phase
            ElseIf x.Contains("POL") Then
                Return DisplayFormat.Polar
            ElseIf x.Contains("REAL") Then
                Return DisplayFormat.Real
            ElseIf x.Contains("SMIT") Then
                Return DisplayFormat.Smith
            ElseIf x.Contains("SADM") Then
                Return DisplayFormat.SmithAdmittance
            ElseIf x.Contains("SWR") Then
                Return DisplayFormat.SWR
            ElseIf x.Contains("UPH") Then
                Return DisplayFormat.UnwrappedPhase
            ElseIf x.Contains("CELS") Then
                Return DisplayFormat.Celsius
            ElseIf x.Contains("FAHR") Then
                Return DisplayFormat.Fahrenheit
            ElseIf x.Contains("KELV") Then
                Return DisplayFormat.Kelvin
            Else
                Return DisplayFormat.LinMag
            End If
        End Get
        Set(value As DisplayFormat)
            ' Each DisplayFormat maps to one CALC:FORM code, the same codes the getter searches
            ' for; any other value sends no command.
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

    ''' <summary>
    ''' Turns averaging on or off
    ''' </summary>
    Public Property Averaging As Boolean
        Get
            Return CBool(QueryString("SENS:AVER:STATE?"))
        End Get
        Set(value As Boolean)
            Write("SENS:AVER:STAT " & If(value, "ON", "OFF"))
        End Set
    End Property

    ''' <summary>
    ''' Gets and sets the current number of averages
    ''' </summary>
    Public Property NumberAverages As Integer
        Get
            Return CInt(QueryDouble("SENS:AVER:COUNT?"))
        End Get
        Set(value As Integer)
            ' Counts are clamped to 1..65536, so 0 is sent as 1.
            If value < 1 Then
                value = 1
            ElseIf value > 65536 Then
                value = 65536
            End If
            Write("SENS:AVER:COUNT " & value)
        End Set
    End Property

    ''' <summary>
    ''' This function queries the VNA for an identification.
    ''' </summary>
    ''' <value>
    ''' The identification is read into the instrumentID string.  Ask for the ID before for requiring.
    ''' </value>
    ''' <returns>Instrument identification</returns>
    Public ReadOnly Property VNAIdentification As String Implements IAgilentVNA.VNAIdentification
        Get
            ' Every read sends *IDN? again, and FirmwareRevision parses this reply.
            Return QueryString("*IDN?")
        End Get
    End Property

    ''' <summary>
    ''' Turns the trace display on the VNA on/off
    ''' </summary>
    Public Property TraceDisplay As Boolean
        Get
            Return CBool(QueryString("DISP:ENAB?"))
        End Get
        Set(value As Boolean)
            Write("DISP:ENAB " & If(value, "ON", "OFF"))
        End Set
    End Property

    ''' <summary>
    ''' Gets and assigns the coupling parameters
    ''' </summary>
    Public Property CouplingParameters() As Integer
        Get
            Return CInt(QueryString("CALC:TRAN:COUP:PAR?"))
        End Get
        Set(value As Integer)
            ' Only the upper bound is enforced: values above 32 are sent as 32, while smaller or
            ' negative values go out unchanged.
            If value > 32 Then value = 32
            Write("CALC:TRAN:COUP:PAR " & value)
        End Set
    End Property

    ' Public Methods - ILNSweep Package
    Public Overrides Function QueryString(command As String) As String Implements IAgilentVNA.QueryString
        ' This and the overrides below forward straight to the VISA base class, so the same calls
        ' also satisfy IAgilentVNA.
        Return MyBase.QueryString(command)
    End Function

    ' Public Methods - ILNSweep Package
    Public Overrides Function QueryList(command As String, Optional separator As String = ",") As Double() Implements IAgilentVNA.QueryList
        Return MyBase.QueryList(command, separator)
    End Function

    Public WriteOnly Property EnableDisplay As Boolean
        Set(value As Boolean)
            ' Switches the instrument's screen updates on or off; EnableVNADisplay and
            ' DisableVNADisplay below only set this property.
            If value Then
                Write("SYST:DISP:UPD ON")
            Else
                Write("SYST:DISP:UPD OFF")
            End If
        End Set
    End Property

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
#End Region


    Public Sub EnableVNADisplay()
        Me.EnableDisplay = True
    End Sub

    Public Sub DisableVNADisplay()
        Me.EnableDisplay = False
    End Sub

    Public Sub Local()
        Write("@LOC")
    End Sub

    Public Function SweepTime() As Double

        ' The reply is trimmed and converted with CDbl, so a non-numeric reply throws
        ' InvalidCastException.
        Return CDbl(QueryString("SWEep:TIME?").Trim)
    End Function

End Class
