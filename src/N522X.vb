Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Ivi.Visa.Interop

''' <summary>
''' Wraps a four-port network analyzer behind an instrument interface, turning each property read or
''' write into SCPI text sent through the inherited Write, QueryString, QueryDouble and QueryBinary
''' calls. Traces are built by AddTrace, which checks the parameter, defines the measurement, feeds
''' it to a window and can add a time-domain transform or an equation; SelectTrace and
''' ReadTraceCatalog let the other methods find traces by measurement name. The capture methods turn
''' off continuous triggering, start one sweep, wait on *OPC? plus a fixed pause, read binary or
''' ASCII data and then turn continuous triggering back on. RunECalibration walks the guided
''' electronic calibration one step at a time with message boxes and then stores the result under
''' the given name. The object keeps only the default save folder and a shared loop counter; all
''' other state lives on the instrument.
''' </summary>
Public Class N522X
    Inherits VISA
    Implements IAgilentVNA

#Region "Implemented Properties"
    ''' <summary>
    ''' Folder prefix that LoadState puts in front of the file names it is given; it is kept only in
    ''' this object and is never read from the instrument.
    ''' </summary>
    Private mDefaultSaveLocation As String = "C:\"

    Public Property DefaultSaveLocation As String
        Get
            Return mDefaultSaveLocation
        End Get
        Set(value As String)
            mDefaultSaveLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Splits the *IDN? reply on commas and returns the third field (index 2), so a reply with
    ''' fewer than three fields throws IndexOutOfRangeException.
    ''' </summary>
    Public ReadOnly Property FirmwareRevision As String
        Get
            Dim VNAIDinfo As String() = VNAIdentification.Split(",")
            Return VNAIDinfo(3)
        End Get
    End Property

    ''' <summary>
    ''' Depends on CBool being able to convert the instrument's reply, such as 0 or 1; any other
    ''' text makes the conversion throw.
    ''' </summary>
    Public ReadOnly Property CorrectionEnabled As Boolean
        Get
            Return CBool(QueryString("SENS:CORR:STAT?"))
        End Get
    End Property

    ''' <summary>
    ''' The getter matches the reply by substring, in the order BBAL, SBAL, SSB; an unrecognised
    ''' reply returns Nothing, which for an enum is its zero value. The setter sends nothing for a
    ''' value outside the three cases.
    ''' </summary>
    Public Property CurrentTopologyMode As BalancedMode
        Get
            Dim balMode As String = QueryString("CALC:FSIM:BAL:DEV?")
            Dim balancedType As BalancedMode
            If balMode.Contains("BBAL") Then
                balancedType = BalancedMode.BalancedBalanced
            ElseIf balMode.Contains("SBAL") Then
                balancedType = BalancedMode.SingleEndedBalanced
            ElseIf balMode.Contains("SSB") Then
                balancedType = BalancedMode.SingleSingleBalanced
            Else
                Return Nothing
            End If
            Return balancedType
        End Get
        Set(ByVal value As BalancedMode)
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
    ''' Reads and writes the start frequency in hertz; the setter does no range check, so the
    ''' instrument decides what to do with an out-of-range value.
    ''' </summary>
    Public Property StartFrequency() As Double Implements IAgilentVNA.StartFrequency
        Get
            Return QueryDouble("SENS:FREQ:STAR?")
        End Get
        Set(value As Double)
            Write("SENS:FREQ:STAR " & value)
        End Set
    End Property

    Public Property StopFrequency() As Double Implements IAgilentVNA.StopFrequency
        Get
            Return QueryDouble("SENS:FREQ:STOP?")
        End Get
        Set(value As Double)
            Write("SENS:FREQ:STOP " & value)
        End Set
    End Property

    ''' <summary>
    ''' The setter clamps to 1 through 32001 before sending, so for example 50000 goes out as 32001
    ''' and 0 goes out as 1.
    ''' </summary>
    Public Property NumberOfPoints() As Integer Implements IAgilentVNA.NumberOfPoints
        Get
            Return CInt(QueryString("SENS:SWE:POIN?"))
        End Get
        Set(value As Integer)
            'Check against min and max supported number of points
            If value < 1 Then value = 1
            If value > 32001 Then value = 32001

            Write("SENS:SWE:POIN " & value)
        End Set
    End Property

    ''' <summary>
    ''' Reads the selected trace's stimulus values as 32-bit IEEE binary and returns them as
    ''' Doubles.
    ''' </summary>
    Public ReadOnly Property SelectedTraceXData() As Double()
        Get
            Return QueryBinary("CALC:X?", IEEEBinaryType.BinaryType_R4)
        End Get
    End Property

    ''' <summary>
    ''' Always reads formatted data from channel 1 (CALC1), whatever trace is selected on another
    ''' channel.
    ''' </summary>
    Public ReadOnly Property SelectedTraceYData() As Double()
        Get
            Return QueryBinary("CALC1:DATA? FDATA", IEEEBinaryType.BinaryType_R4)
        End Get
    End Property

    ''' <summary>
    ''' The setter clamps to 10 Hz through 100 kHz and sends the value as a Double; the getter
    ''' converts the reply with CInt.
    ''' </summary>
    Public Property IFBandwidth() As Integer Implements IAgilentVNA.IFBandwidth
        Get
            Return CInt(QueryString("SENS:BWID?"))
        End Get
        Set(value As Integer)
            'Check against min and max accepted IF BW
            If value < 10 Then value = 10
            If value > 100000 Then value = 100000

            Write("SENS:BWID " & CDbl(value))
        End Set
    End Property

    Public ReadOnly Property LoadedCalibration As String
        Get
            Return QueryString("SENS:CORR:CSET:ACT? NAME")
        End Get
    End Property

    Public ReadOnly Property SelectedTraceName As String
        Get
            Return QueryString("CALC:PAR:SEL?")
        End Get
    End Property

    ''' <summary>
    ''' The getter checks substrings in a fixed order and falls back to LinMag for an unknown reply.
    ''' The order matters where one code contains another: SMIT is tested before SADM, and PHAS
    ''' before UPH, so a reply is taken by the first check it satisfies.
    ''' </summary>
    Public Property SelectedTraceDisplayFormat As DisplayFormat
        Get
            Dim dispFormat = QueryString("CALC:FORM?")

            Dim displayType As DisplayFormat
            If dispFormat.Contains("MLOG") Then
                displayType = DisplayFormat.LogMag
            ElseIf dispFormat.Contains("MLIN") Then
                displayType = DisplayFormat.LinMag
            ElseIf dispFormat.Contains("GDEL") Then
                displayType = DisplayFormat.GroupDelay
            ElseIf dispFormat.Contains("IMAG") Then
                displayType = DisplayFormat.Imaginary
            ElseIf dispFormat.Contains("PHAS") Then
                displayType = DisplayFormat.Phase
            ElseIf dispFormat.Contains("POL") Then
                displayType = DisplayFormat.Polar
            ElseIf dispFormat.Contains("REAL") Then
                displayType = DisplayFormat.Real
            ElseIf dispFormat.Contains("SMIT") Then
                displayType = DisplayFormat.Smith
            ElseIf dispFormat.Contains("SADM") Then
                displayType = DisplayFormat.SmithAdmittance
            ElseIf dispFormat.Contains("SWR") Then
                displayType = DisplayFormat.SWR
            ElseIf dispFormat.Contains("UPH") Then
                displayType = DisplayFormat.UnwrappedPhase
            ElseIf dispFormat.Contains("CELS") Then
                displayType = DisplayFormat.Celsius
            ElseIf dispFormat.Contains("FAHR") Then
                displayType = DisplayFormat.Fahrenheit
            ElseIf dispFormat.Contains("KELV") Then
                displayType = DisplayFormat.Kelvin
            Else
                Return DisplayFormat.LinMag
            End If

            Return displayType
        End Get
        Set(value As DisplayFormat)
            Select Case value
                Case DisplayFormat.LogMag : Write("CALC:FORM MLOG")
                Case DisplayFormat.LinMag : Write("CALC:FORM MLIN")
                Case DisplayFormat.GroupDelay : Write("CALC:FORM GDEL")
                Case DisplayFormat.Imaginary : Write("CALC:FORM IMAG")
                Case DisplayFormat.Phase : Write("CALC:FORM PHAS")
                Case DisplayFormat.Polar : Write("CALC:FORM POL")
                Case DisplayFormat.Real : Write("CALC:FORM REAL")
                Case DisplayFormat.Smith : Write("CALC:FORM SMIT")
                Case DisplayFormat.SmithAdmittance : Write("CALC:FORM SADM")
                Case DisplayFormat.SWR : Write("CALC:FORM SWR")
                Case DisplayFormat.UnwrappedPhase : Write("CALC:FORM UPH")
                Case DisplayFormat.Celsius : Write("CALC:FORM CELS")
                Case DisplayFormat.Fahrenheit : Write("CALC:FORM FAHR")
                Case DisplayFormat.Kelvin : Write("CALC:FORM KELV")
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Turns averaging on or off; the state is sent as ON or OFF, as EnableDisplay sends it.
    ''' </summary>
    Public Property Averaging As Boolean
        Get
            Return CBool(QueryString("SENS:AVER:STATE?"))
        End Get
        Set(ByVal value As Boolean)
            Write("SENS:AVER:STAT " & If(value, "ON", "OFF"))
        End Set
    End Property

    ''' <summary>
    ''' The setter clamps the count to 1 through 65536; the getter reads the reply as a Double and
    ''' rounds it with CInt.
    ''' </summary>
    Public Property NumberAverages As Integer
        Get
            Return CInt(QueryDouble("SENS:AVER:COUNT?"))
        End Get
        Set(ByVal value As Integer)
            If value < 1 Then value = 1
            If value > 65536 Then value = 65536

            Write("SENS:AVER:COUNT " & value)
        End Set
    End Property

    Public ReadOnly Property VNAIdentification As String Implements IAgilentVNA.VNAIdentification
        Get
            Return QueryString("*IDN?")
        End Get
    End Property

    ''' <summary>
    ''' Turns the trace display on or off with ON or OFF, the setting EnableDisplay and its two
    ''' helper methods also write.
    ''' </summary>
    Public Property TraceDisplay As Boolean
        Get
            Return CBool(QueryString("DISP:ENAB?"))
        End Get
        Set(ByVal value As Boolean)
            Write("DISP:ENAB " & If(value, "ON", "OFF"))
        End Set
    End Property

    ''' <summary>
    ''' Only an upper limit of 32 is applied; zero or negative values are sent as given.
    ''' </summary>
    Public Property CouplingParameters As Integer
        Get
            Return CInt(QueryString("CALC:TRAN:COUP:PAR?"))
        End Get
        Set(value As Integer)
            If value > 32 Then value = 32

            Write("CALC:TRAN:COUP:PAR " & value)
        End Set
    End Property


    ''' <summary>
    ''' These overrides pass straight through to the base VISA class so that the base methods also
    ''' satisfy the interface members.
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

    Public Overrides Function ReadBinary(Optional Format As IEEEBinaryType = IEEEBinaryType.BinaryType_R4) As Double() Implements IAgilentVNA.ReadBinary
        Return MyBase.ReadBinary(Format)
    End Function

    Public Overrides Function ReadList(Optional separator As String = ",") As Double() Implements IAgilentVNA.ReadList
        Return MyBase.ReadList(separator)
    End Function

    Public Overrides Sub Write(DataString As String) Implements IAgilentVNA.Write
        MyBase.Write(DataString)
    End Sub

    ''' <summary>
    ''' Write-only switch for the front-panel display that sends ON or OFF; EnableVNADisplay and
    ''' DisableVNADisplay are thin wrappers around it.
    ''' </summary>
    Public WriteOnly Property EnableDisplay As Boolean
        Set(ByVal value As Boolean)
            If value = True Then
                Write("DISP:ENAB ON")
            Else
                Write("DISP:ENAB OFF")
            End If
        End Set
    End Property

    Public Sub EnableVNADisplay()
        EnableDisplay = True
    End Sub

    Public Sub DisableVNADisplay()
        EnableDisplay = False
    End Sub

#End Region

    '  N522X Constructor
    ' *******************
    Public Sub New(deviceName As String, Optional ByVal timeout As Integer = 180)

        ' The timeout defaults to 180 and is handed to the base constructor with the device name
        ' and a fixed third argument of 2.
        MyBase.New(deviceName, timeout, 2)

    End Sub

#Region "Implemented Methods"
    ''' <summary>
    ''' Class-level loop counter used by the For loops in LoadCalibration, DeleteSingleTrace,
    ''' TriggerSweep and RunECalibration, which do not declare their own; after any of those calls
    ''' it holds that loop's last value.
    ''' </summary>
    Private i As Integer

    ''' <summary>
    ''' Applies start, stop, points and IF bandwidth in that order through the properties, so the
    ''' point and bandwidth clamps apply here as well.
    ''' </summary>
    Public Sub AcquisitionSetup(startFreq As Double, stopFreq As Double, numberPoints As Integer, IFBW As Integer) Implements IAgilentVNA.AcquisitionSetup
        StartFrequency = startFreq
        StopFrequency = stopFreq
        NumberOfPoints = numberPoints
        IFBandwidth = IFBW
    End Sub

    Public Sub PresetSystem() Implements IAgilentVNA.PresetSystem
        Write("SYST:PRES")
    End Sub

    ''' <summary>
    ''' Returns NoError once a calibration set whose name exactly matches is activated, and
    ''' CalibrationNotFound otherwise; only in the first case is the activate command sent.
    ''' </summary>
    Public Function LoadCalibration(calibrationName As String) As VNAErrors Implements IAgilentVNA.LoadCalibration
        ' Get rid of any extension that might have been entered
        calibrationName = calibrationName.TrimEnd("."c)

        ' Check if there are any different traces in the catalog

        Dim traceCatalogConfirm() As String = ReadTraceCatalog()
        ' When the trace catalog reports NO CATALOG, an S11 trace is defined and selected before
        ' the calibration is activated.
        If traceCatalogConfirm.Contains("NO CATALOG") Then
            Dim dummyTrace As New Trace("S11", "CalibrationTrace", "Hz", "dB", "deg", DisplayFormat.LogMag, "S11", "", True, 1, 1, BalancedMode.BalancedBalanced)
            AddTrace(dummyTrace)
            SelectTrace(dummyTrace)
        End If

        ' The catalog reply has its double quotes removed and is trimmed and split on commas, so a
        ' reply of "CalA,CalB" becomes {CalA, CalB}. The match is exact and case-sensitive.
        Dim CalibrationCatalog As String() = QueryString("SENS:CORR:CSET:CAT? NAME").Replace(ControlChars.Quote, "").Trim.Split(",")

        'Search for calibration to be loaded on VNA
        For i = 0 To CalibrationCatalog.Length - 1
            If CalibrationCatalog(i) = calibrationName Then
                ' Activates the named set with a second argument of 1.
                Write("SENS:CORR:CSET:ACT " & ControlChars.Quote & calibrationName & ControlChars.Quote & ",1")
                Return VNAErrors.NoError
            End If
        Next

        ' Calibration not found
        Return VNAErrors.CalibrationNotFound
    End Function

    Public Sub LoadState(fileName As String)
        ' Only names whose extension contains .sta, .cal, .csa or .cst are loaded; any other name
        ' is ignored without an error.
        Dim fileExtension As String = Path.GetExtension(fileName)
        If fileExtension.Contains(".sta") OrElse fileExtension.Contains(".cal") OrElse fileExtension.Contains(".csa") OrElse fileExtension.Contains(".cst") Then
            ' Builds the path from DefaultSaveLocation with trailing forward slashes removed, one
            ' slash, then the file name, all in single quotes. For example, D:/States/ and a.csa
            ' give MMEM:LOAD 'D:/States/a.csa'.
            Write("MMEM:LOAD '" & (DefaultSaveLocation.TrimEnd("/"c) & ("/" & (fileName & "'"))))
        End If
    End Sub

    ''' <summary>
    ''' The balanced-balanced overload deletes every measurement before changing the device type and
    ''' port map; the other two overloads leave existing traces alone.
    ''' </summary>
    Public Sub SetPortTopology(BalancedMode As BalBalPortTopology)
        Write("CALC:PAR:DEL:ALL")
        Write("CALC:FSIM:BAL:DEVice BBALanced")
        ' Sends the ports in the order positive 1, negative 1, positive 2, negative 2.
        Write("CALC:FSIM:BAL:TOPology:BBAL:PPORts " & BalancedMode.Port1Positive & "," & BalancedMode.Port1Negative & "," & BalancedMode.Port2Positive & "," & BalancedMode.Port2Negative)
    End Sub

    Public Sub SetPortTopology(BalancedMode As SEBalPortTopology)
        Write("CALC:FSIM:BAL:DEV SBAL")
        Write("CALC:FSIM:BAL:TOP:SBAL:PPOR " & BalancedMode.SinglePort1 & "," & BalancedMode.BalPort2Positive & "," & BalancedMode.BalPort2Negative)
    End Sub

    Public Sub SetPortTopology(BalancedMode As SESEBalPortTopology)
        Write("CALC:FSIM:BAL:DEV SSB")
        Write("CALC:FSIM:BAL:TOP:SSB:PPOR " & BalancedMode.SinglePort1 & "," & BalancedMode.SinglePort2 & "," & BalancedMode.BalPort3Positive & "," & BalancedMode.BalPort3Negative)
    End Sub

    ''' <summary>
    ''' Each ReadPortTopology overload splits the reply on commas and converts each field with CInt.
    ''' A reply with too few fields throws IndexOutOfRangeException, and a field that is not numeric
    ''' throws when converted.
    ''' </summary>
    Public Sub ReadPortTopology(ByRef BalancedMode As BalBalPortTopology)
        Dim portArray As String() = QueryString("CALC:FSIM:BAL:TOP:BBAL:PPOR?").Split(","c)
        BalancedMode = New BalBalPortTopology(CInt(portArray(0)), CInt(portArray(1)), CInt(portArray(2)), CInt(portArray(3)))
    End Sub

    Public Sub ReadPortToplogy(ByRef BalancedMode As SEBalPortTopology)
        Dim portArray As String() = QueryString("CALC:FSIM:BAL:TOP:SBAL:PPOR?").Split(","c)
        BalancedMode = New SEBalPortTopology(CInt(portArray(0)), CInt(portArray(1)), CInt(portArray(2)))
    End Sub

    Public Sub ReadPortTopology(ByRef BalancedMode As SESEBalPortTopology)
        Dim portArray As String() = QueryString("CALC:FSIM:BAL:TOP:SSB:PPOR?").Split(","c)
        BalancedMode = New SESEBalPortTopology(CInt(portArray(0)), CInt(portArray(1)), CInt(portArray(2)), CInt(portArray(3)))
    End Sub

    ''' <summary>
    ''' Returns NoMeasurementNameSpecified or NoMeasurementParameterSpecified before anything is
    ''' sent. BadRegExMatch is returned when a balanced trace's Parameter does not fit its mode or
    ''' its DummyTrace is not a plain S-parameter, and InvalidEquationString when the instrument
    ''' rejects the equation. By then the measurement is already defined, so a failed call can
    ''' leave a partly set-up trace behind.
    ''' </summary>
    Public Function AddTrace(singleTrace As Trace) As VNAErrors Implements IAgilentVNA.AddTrace

        ' Check that we have a measurement name
        Dim m As Integer
        Dim vnaWin As Integer
        Dim quote As String
        Dim VNATraceCatalog As String()
        ' Holds a double-quote character, used to wrap measurement names in the SCPI commands
        ' below.
        quote = """"

        ' Check measurement names that are already on the VNA
        VNATraceCatalog = ReadTraceCatalog()
        For i As Integer = 0 To VNATraceCatalog.Length - 1
            If VNATraceCatalog.Contains(singleTrace.MeasurementName) Then
                Exit For
            End If
        Next

        If singleTrace.MeasurementName = "" Then
            Return VNAErrors.NoMeasurementNameSpecified
        End If

        ' Check if we have a measurement parameter
        If singleTrace.Parameter = "" Then
            Return VNAErrors.NoMeasurementParameterSpecified
        End If

        ' Define the trace on the VNA
        If Regex.IsMatch(singleTrace.Parameter, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") Then
            Write("CALC:PAR:DEF:EXT " & quote & singleTrace.MeasurementName & quote & "," & singleTrace.Parameter)
            Write("CALC:PAR:SEL " & quote & singleTrace.MeasurementName & quote)
        Else
            ' A balanced parameter is defined in two steps: a measurement is first created on the
            ' plain DummyTrace parameter, then balanced measurement is turned on for it and the
            ' balanced parameter is set. The order is required because the balanced commands act
            ' on the selected measurement.
            Select Case singleTrace.BalancedMode
                Case BalancedMode.BalancedBalanced
                    ' Accepts mixed-mode parameters like SDD21, SCD12 or SDC22 for the
                    ' balanced-balanced device.
                    If Regex.IsMatch(singleTrace.Parameter, "^[sS][cCdD]{2}[12]{2}$") Then
                        If Regex.IsMatch(singleTrace.DummyTrace, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") Then
                            Write("CALC:PAR:DEF:EXT " & quote & singleTrace.MeasurementName & quote & "," & singleTrace.DummyTrace)
                            Write("CALC:PAR:SEL " & quote & singleTrace.MeasurementName & quote)
                            Write("CALC:FSIM:BAL:PAR:STATe ON")
                            Write("CALC:FSIM:BAL:PAR:BBAL:DEF " & singleTrace.Parameter)
                        Else
                            Return (VNAErrors.BadRegExMatch)
                        End If
                    Else
                        Return (VNAErrors.BadRegExMatch)
                    End If
                Case BalancedMode.SingleEndedBalanced
                    ' Accepts SSS11, SSD12 or SSC12, SDS21 or SCS21, and SDD22, SDC22 and similar
                    ' for the single-ended-balanced device.
                    If Regex.IsMatch(singleTrace.Parameter, "^[sS]{3}11$|^[sS]{2}[cCdD]{1}12$|^[sS]{1}[dDcC]{1}[Ss]{1}21$|^[sS]{1}[cCdD]{2}22$") Then
                        If Regex.IsMatch(singleTrace.DummyTrace, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") Then
                            Write("CALC:PAR:DEF:EXT " & quote & singleTrace.MeasurementName & quote & "," & singleTrace.DummyTrace)
                            Write("CALC:PAR:SEL " & quote & singleTrace.MeasurementName & quote)
                            Write("CALC:FSIM:BAL:PAR:STATe ON")
                            Write("CALC:FSIM:BAL:PAR:SBAL:DEF " & singleTrace.Parameter)
                        Else
                            Return (VNAErrors.BadRegExMatch)
                        End If
                    Else
                        Return (VNAErrors.BadRegExMatch)
                    End If
                Case BalancedMode.SingleSingleBalanced
                    ' Accepts SSS12, SSD13, SDS31, SCC33 and similar for the device with two
                    ' single-ended ports and one balanced port.
                    If Regex.IsMatch(singleTrace.Parameter, "^[sS]{3}[12]{2}$|^[Ss]{2}[dDcC]{1}[12]{1}3$|^[Ss]{1}[dDcC]{1}[sS]{1}3[12]{1}$|^[Ss]{1}[cCdD]{2}33$") Then
                        If Regex.IsMatch(singleTrace.DummyTrace, "^[sS]{1}[1-9]{2}$|^[sS]{1}[1-9]{1}_[1-9]{1}$|^[sS]{1}1[0-6]{1}_[1-9]{1}$|^[sS]{1}[1-9]{1}_1[1-6]$|^[sS]{1}1[0-6]{1}_1[0-6]{1}$") Then
                            Write("CALC:PAR:DEF:EXT " & quote & singleTrace.MeasurementName & quote & "," & singleTrace.DummyTrace)
                            Write("CALC:PAR:SEL " & quote & singleTrace.MeasurementName & quote)
                            Write("CALC:FSIM:BAL:PAR:STATe ON")
                            Write("CALC:FSIM:BAL:PAR:SSB:DEF " & singleTrace.Parameter)
                        Else
                            Return (VNAErrors.BadRegExMatch)
                        End If
                    Else
                        Return (VNAErrors.BadRegExMatch)
                    End If
            End Select
        End If

        ' Clear trace error stack to avoid errors
        Clear()

        ' Finds the 1-based position of the new measurement in the catalog and uses it as the
        ' window trace number. If no entry matches, the For loop leaves m one past the catalog
        ' length.
        VNATraceCatalog = ReadTraceCatalog()
        m = 0
        For m = 1 To VNATraceCatalog.Length
            If VNATraceCatalog(m - 1).Contains(singleTrace.MeasurementName & ",") Then Exit For
        Next

        ' A window number outside 1 through 255 is replaced with window 1.
        vnaWin = singleTrace.Window
        If singleTrace.Window < 1 OrElse singleTrace.Window > 255 Then vnaWin = 1

        If singleTrace.TraceIsVisible Then
            'Check if the window number exists on the VNA
            If CInt(QueryString("DISP:WIND" & vnaWin & ":STAT?")) = 0 Then
                Write("DISP:WIND" & vnaWin & ":STAT ON")
            End If
            Write("DISP:WIND" & vnaWin & ":TRAC" & m & ":FEED " & quote & singleTrace.MeasurementName & quote)
        End If

        ' Sets the format on the selected measurement, which is the one just defined.
        SelectedTraceDisplayFormat = singleTrace.DisplayFormat

        ' If user wants to define a transform we do that here
        If singleTrace.DefineTransform.Stimulus <> StimulusType.None Then

            ' Find frequency span of trace
            Dim vnaPoints As Integer = NumberOfPoints
            ' ambiguityTime is the widest time range the sweep allows, (points − 1) / span in seconds.
            ' For example, 201 points over a 1 GHz span give 200 / 1e9 = 200 ns, so start and stop
            ' times are clamped to ±200 ns.
            Dim span As Double = QueryDouble("SENS:FREQ:SPAN?")
            Dim ambiguityTime As Double = (vnaPoints - 1) / span
            Dim traceStart As Double = singleTrace.DefineTransform.StartTime
            Dim traceStop As Double = singleTrace.DefineTransform.StopTime

            ' Make sure we are within +/- ambiguityTime in time
            If traceStart < -ambiguityTime Then
                traceStart = -ambiguityTime
            ElseIf traceStart > ambiguityTime Then
                traceStart = ambiguityTime
            End If
            If traceStop < -ambiguityTime Then
                traceStop = -ambiguityTime
            ElseIf traceStop > ambiguityTime Then
                traceStop = ambiguityTime
            End If

            ' Selects the measurement again before the transform commands, because they act on
            ' whichever measurement is selected.
            Write("CALC:PAR:SEL '" & singleTrace.MeasurementName & "'")
            Write("CALC:TRAN:TIME:STAT ON")
            Write("CALC:TRAN:TIME:START " & traceStart)
            Write("CALC:TRAN:TIME:STOP " & traceStop)
            Write("CALC:TRAN:COUP:PAR " & singleTrace.DefineTransform.Coupling)

            ' Setup VNA resolution
            Dim spanRes As Double = 0.45 / span
            Dim spanMax As Double = 1.48 / span
            Dim resolution As Double = singleTrace.DefineTransform.Parameter
            If resolution <> 0 Then
                If resolution < spanRes Then
                    resolution = spanRes
                ElseIf resolution > spanMax Then
                    resolution = spanMax
                End If

                Write("CALC:TRAN:TIME:STEP:RTIM " & resolution)
            End If

            Write("CALC:TRAN:TIME:MARK:MODE AUTO")
            Write("CALC:TRAN:TIME:STIM STEP")
            ' The marker distance unit is chosen from DefineTransform.DistanceUnit (Feet or Inches);
            ' any other value gives metres.
            Select Case singleTrace.DefineTransform.DistanceUnit
                Case Velocity.Feet
                    Write("CALC:TRAN:TIME:MARK:UNIT FEET")
                Case Velocity.Inches
                    Write("CALC:TRAN:TIME:MARK:UNIT INCH")
                Case Else
                    Write("CALC:TRAN:TIME:MARK:UNIT METR")
            End Select
        ElseIf singleTrace.Equation <> "" Then
            Write("CALC:PAR:SEL '" & singleTrace.MeasurementName & "'")
            Write("CALC:EQU:TEXT " & quote & singleTrace.Equation & quote)
            ' When the instrument reports the equation invalid, the equation is turned off and the
            ' error is returned, but the measurement stays defined.
            If CBool(QueryString("CALC:EQU:VAL?")) = True Then
                Write("CALC:EQU:STAT 1")
            Else
                Write("CALC:EQU:STAT 0")
                Return (VNAErrors.InvalidEquationString)
            End If

        End If
        Return VNAErrors.NoError
    End Function

    ''' <summary>
    ''' Returns MeasurementNameNotFoundOnVNA without selecting anything when the name is not in the
    ''' catalog.
    ''' </summary>
    Public Function SelectTrace(singleTrace As Trace) As VNAErrors Implements IAgilentVNA.SelectTrace
        Dim catalog As String()

        'Trim ' character from response for edge case-(no traces defined)
        catalog = QueryString("CALC:PAR:CAT?").Trim().Trim(ControlChars.Quote).Trim("'").Split(","c)

        For n As Integer = 0 To catalog.Length - 1
            If catalog(n).Trim(ControlChars.Quote) = singleTrace.MeasurementName Then
                Write("CALC:PAR:SEL '" + singleTrace.MeasurementName + "'")
                Return VNAErrors.NoError
            End If
        Next

        Return VNAErrors.MeasurementNameNotFoundOnVNA
    End Function

    Public Sub ClearTraces() Implements IAgilentVNA.ClearTraces
        Write("CALC:PAR:DEL:ALL")
    End Sub

    ''' <summary>
    ''' Fills each ByRef argument from a separate query; start, stop, points and IF bandwidth come
    ''' through the properties. It always returns NoError, and a reply CDbl cannot convert throws
    ''' instead.
    ''' </summary>
    Public Function get_Sweep(ByRef Fstart As Double, ByRef Fstop As Double, ByRef NumPoints As Integer, ByRef IFBW As Integer, ByRef SweepType As String, ByRef Z0 As Double) As VNAErrors
        ' Retrieves the parameter values from the NA and places them into the proper local parameters
        Fstart = StartFrequency
        Fstop = StopFrequency
        NumPoints = NumberOfPoints
        IFBW = IFBandwidth
        SweepType = QueryString("SENS:SWE:TYPE?").Trim()
        Z0 = CDbl(QueryString("SENSe:CORRection:IMPedance:INPut:MAGNitude?"))

        Return VNAErrors.NoError
    End Function

    ''' <summary>
    ''' Sends *IDN? and waits a fixed 3 seconds before reading the reply. ID_info receives the
    ''' comma-split fields and the raw reply is returned unchanged.
    ''' </summary>
    Public Function get_ID(ByRef ID_info As String()) As String
        ' Returns the manufacturer, model, serial number, and firmware revision of the VNA 
        Dim VNA_information As String


        ' Query VNA for manufacturer, model, serial number, and firmware revision                                                                   
        Write("*IDN?")
        System.Threading.Thread.Sleep(3000)
        VNA_information = ReadString()


        ' Place the sub-strings of VNA information into the respective variables in the VNA_information string                                            
        ID_info = VNA_information.Split(",")

        Return VNA_information
    End Function

    Public Function DeleteAllTrace() As VNAErrors
        Write("CALCulate:PARameter:DELete:ALL")
        Return VNAErrors.NoError
    End Function

    ''' <summary>
    ''' Matches the name against the name field of each "name,parameter" catalog entry. The first
    ''' hit deletes the trace by its exact name and returns NoError.
    ''' </summary>
    Public Function DeleteSingleTrace(singleTrace As Trace) As VNAErrors
        Dim parameters As String()
        parameters = ReadTraceCatalog()

        For i = 0 To parameters.Length - 1
            If parameters(i).StartsWith(singleTrace.MeasurementName & ",") Then
                Write("CALC:PAR:DEL '" + singleTrace.MeasurementName + "'")
                Return VNAErrors.NoError
            End If
        Next
        Return VNAErrors.MeasurementNameNotFoundOnVNA
    End Function

    ''' <summary>
    ''' Runs the given number of single sweeps, clamped to 1 through 2,000,000, and blocks until
    ''' each one finishes. It returns straight away, with nothing sent, when ReadTraceCatalog
    ''' reports NO CATALOG.
    ''' </summary>
    Public Sub TriggerSweep(numberOfSweeps As Integer) Implements IAgilentVNA.TriggerSweep
        Dim traceCatalog As String()
        Dim monitorSweeps As Integer = 0
        Dim OSRB As Byte = 0

        ' If no trace present on screen leave subroutine
        traceCatalog = ReadTraceCatalog()
        If traceCatalog.Contains("NO CATALOG") Then Exit Sub

        ' If averaging is enabled, clear averages which will also trigger the next sweep
        Write("SENS:AVER:CLE")

        If numberOfSweeps < 1 Then numberOfSweeps = 1
        If numberOfSweeps > 2000000 Then numberOfSweeps = 2000000

        ' Disable automatic triggering when individual sweeps are taken
        Write("INIT:CONT Off")

        ' Set trigger source to immediate so each single sweep command starts a sweep
        Write("TRIG:SOUR IMM")

        ' CByte throws if the reply is above 255 or not numeric.
        OSRB = CByte(QueryString("STAT:OPER:DEV?"))

        For i = 1 To numberOfSweeps
            Dim sweepDone As Boolean = False
            ' Each pass starts one single sweep, then polls the device operation register every 20
            ' ms. It waits for bit 4 (16) to be set, whatever other bits are set with it, and no
            ' time limit is applied.
            Write("SENS:SWE:MODE SING")
            While sweepDone = False
                System.Threading.Thread.Sleep(20)
                'Wait for IFBW to clear before measurement complete
                OSRB = CByte(QueryString("STAT:OPER:DEV?"))
                If (OSRB And 16) = 16 Then sweepDone = True
            End While
        Next
    End Sub

    Public Sub RestartAverage()
        Write("SENS:AVER:CLE")
    End Sub

    ''' <summary>
    ''' Defines a measurement named after the parameter itself, sets the sweep type before it, and
    ''' feeds it to trace 1 of window 1. The NoError result is returned as an Object.
    ''' </summary>
    Public Function SetSxxMeasurement(measurement As String, Optional SweepType As String = "LIN") As Object
        Write("SENS:SWE:TYPE " + SweepType)
        Write("CALC:PAR:DEF " + measurement + ", " + measurement)
        Write("DISP:WIND1:TRACE1:FEED '" + measurement + "'")
        Return VNAErrors.NoError
    End Function

    ''' <summary>
    ''' Builds a fixed SDD21 trace with ports 1 and 3 forming the first balanced pair and ports 2
    ''' and 4 the second. It is defined on an S11 base, shown as trace 3 in window 1, and continuous
    ''' triggering is turned on first.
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
    ''' The aperture text is added to the command as given, with no range or number check.
    ''' </summary>
    Public Function SmoothingON(Percent As String) As Object
        Write("CALC:SMO ON")
        Write("CALC:SMO:APER " + Percent)
        Return VNAErrors.NoError
    End Function

    Public Function SmoothingOFF() As Object
        Write("calculate:smoothing:state off")
        Return VNAErrors.NoError
    End Function

    ''' <summary>
    ''' Takes one new sweep, selects the trace and reads its corrected complex data. It builds a
    ''' Waveform whose x axis starts at the current start frequency and advances by a fixed step.
    ''' Continuous triggering is turned back on, also when SelectTrace or an ASCII conversion fails
    ''' and the method returns early.
    ''' </summary>
    Public Function GetTraceData(singleTrace As Trace, saveName As String, ByRef singleWaveform As Waveform, Optional transfer As TransferFormat = TransferFormat.Real32) As VNAErrors Implements IAgilentVNA.GetTraceData

        '##### START FREQ stop freq num points #####

        ' Set up transfer format
        Dim vnaFormat As IEEEBinaryType = IEEEBinaryType.BinaryType_R4

        ' Determine x-axis info from VNA start and stop frequencies
        Dim startFreq As Double = StartFrequency
        Dim stopFreq As Double = StopFrequency
        Dim numPoints As Double = NumberOfPoints
        ' For example, 1 GHz to 2 GHz with 201 points gives a step of 5 MHz. With one point the
        ' division is by zero, which in Double arithmetic gives Infinity or NaN rather than
        ' throwing.
        Dim freqStep As Double = (stopFreq - startFreq) / (numPoints - 1)

        ' Setup VNA for data transfer
        ' ***************************
        Select Case transfer
            Case TransferFormat.ASCII
                Write("FORM:DATA ASC")
            Case Else
                Write("FORM:DATA REAL,32")
        End Select

        ' Turn off automatic triggering and trigger new sweep
        Write("INITiate:CONTinuous OFF")
        ' *OPC? blocks until the triggered sweep has completed; the extra 1-second pause follows
        ' it.
        Write("INITiate:IMMediate")

        ' Short query to ensure new sweep has completed
        Dim dummy = QueryString("*OPC?")
        System.Threading.Thread.Sleep(1000)

        ' Selection has to come after the sweep and before the read, because the binary query
        ' returns the selected measurement on channel 1.
        Dim err As VNAErrors = SelectTrace(singleTrace)
        If err <> VNAErrors.NoError Then
            Write("INITiate:CONTinuous ON")
            Return err
        End If

        ' Define array to hold measurement information
        Dim rawData() As Double = {}

        If transfer = TransferFormat.ASCII Then
            ' Put ASCII data into an array
            Dim asciiData As String() = QueryString("CALCulate:Data:Trace? '" + singleTrace.MeasurementName + "', SDATa").Split(",")

            'Redimension rawData array to handle ASCII array length
            ReDim rawData(0 To asciiData.Length - 1)

            'Convert ASCII numbers to doubles
            For i As Integer = 0 To asciiData.Length - 1
                If Double.TryParse(asciiData(i), rawData(i)) = False Then Write("INITiate:CONTinuous ON") : Return VNAErrors.AsciiToDoubleConversionFailed
            Next
        Else
            rawData = QueryBinary("CALC1:DATA? SDATA", vnaFormat)
        End If

        ' Create and populate x-axis and y-axis values
        Dim pointCount As Integer = rawData.Length \ 2

        Dim realData() As Double = New Double(pointCount - 1) {}
        Dim imagData() As Double = New Double(0) {}
        Dim complexData As Boolean = True

        ' Now check imag data
        If rawData(1) = 0.0 AndAlso rawData(rawData.Length - 1) = 0.0 Then
            complexData = False
        Else
            imagData = New Double(pointCount - 1) {}
        End If

        ' Values come in real, imaginary pairs: index 2k is the real part of point k and index
        ' 2k+1 its imaginary part.
        For i As Integer = 1 To realData.Length
            realData(i - 1) = rawData((i * 2) - 2)
            If complexData Then imagData(i - 1) = rawData((i * 2) - 1)
        Next

        If complexData = True Then
            ' The series is named from saveName, a space and the measurement name, and uses the
            ' trace's x and y unit strings.
            singleWaveform = New Waveform(New XData(singleTrace.xUnits, startFreq, freqStep), New YData(saveName & " " & singleTrace.MeasurementName, singleTrace.yPrimaryUnits, realData, singleTrace.ySecondaryUnits, imagData))
        Else
            singleWaveform = New Waveform(New XData(singleTrace.xUnits, startFreq, freqStep), New YData(saveName & " " & singleTrace.MeasurementName, singleTrace.yPrimaryUnits, realData))
        End If

        Write("INITiate:CONTinuous ON")

        Return VNAErrors.NoError
    End Function

    ''' <summary>
    ''' Takes one sweep, reads the SNP block of portList's ports in 32-bit binary, and adds one complex
    ''' Waveform to sParameters for each ordered port pair made from portList. sParameters must
    ''' already exist, because it is cleared first.
    ''' </summary>
    Public Function GetSParameters(portList() As Integer, ByRef sParameters As WaveformCollection, Optional transfer As TransferFormat = TransferFormat.Real32) As VNAErrors Implements IAgilentVNA.GetSParameters

        sParameters.Clear()

        'Get trace catalog
        Dim catalog As String = QueryString("CALC:PAR:CAT?")
        ' The split also breaks each "name,parameter" pair apart, so a single trace already gives
        ' more than one element; only an empty or single-item reply defines the S_21 and S_43
        ' traces.
        Dim catalogArray As String() = catalog.Split({","c}, System.StringSplitOptions.RemoveEmptyEntries)

        'Select the first trace in the catalog (needed to DO A SWEEP!!!!)
        If catalogArray.Length > 1 Then
            catalogArray(0) = catalogArray(0).TrimStart("'").Replace("""", "")
            Write("CALC:PAR:SEL '" + catalogArray(0) + "'")
        Else
            Write("CALC:PAR:DEF 'S_21', S21")
            Write("DISPlay:WINDow1:TRACe1:FEED 'S_21'")

            Write("CALC:PAR:DEF 'S_43', S43")
            Write("DISPlay:WINDow1:TRACe2:FEED 'S_43'")

            Write("CALC:PAR:SEL 'S_21'")
        End If

        'Check whether error correction is on (there is S-params to grab)
        Dim bool_CorrectionON = CBool(QueryString("CALC:MEAS:CORR:STATe?"))
        Dim command As String

        If bool_CorrectionON Then
        Else
            Write("CalC:Par:Del:All")
            For i As Integer = 1 To 4
                For j As Integer = 1 To 4
                    command = "CALC:PAR:DEF" + " 'S_" + i.ToString + j.ToString + "', " + "S" + i.ToString + j.ToString
                    Write(command)
                    Dim traceNumber As Integer = (i * 4) + j - 4
                    command = "DISPlay:WINDow1:TRACe" + traceNumber.ToString + ":FEED" + " 'S_" + i.ToString + j.ToString + "'"
                    Write(command)
                Next
            Next

            Write("CALC:PAR:SEL 'S_11'")
        End If

        Write("FORMAT:DATA REAL,32")
        ' The point count is read before continuous triggering is turned off, and the slicing
        ' below uses it.
        Dim numPoints As Integer = NumberOfPoints
        Write("INITiate:CONTinuous OFF")
        Write("INITiate:IMMediate")
        Dim dummy2 As String = QueryString("*OPC?")
        System.Threading.Thread.Sleep(1000)
        Dim xArray() As Double = {}

        'Currently there isn't a way to convert these to ASCII
        Write("CALC:DATA:SNP:PORTs? '" & String.Join(",", portList) & "'")

        ' The SNP reply is read after the query is written; continuous triggering is restored
        ' before the null check, so it is turned back on even when no data comes back.
        Dim rawData = ReadBinary(IEEEBinaryType.BinaryType_R4)

        Write("INITiate:CONTinuous ON")

        If (rawData Is Nothing) Then Return VNAErrors.MeasurementNameNotFoundOnVNA

        Dim parameterList = ""
        Dim traceString = ""
        ' Names are built as S<row>_<column> for every pair in portList, in row-major order, so
        ' {1,2} gives S1_1, S1_2, S2_1, S2_2.
        For i As Integer = 0 To portList.Length - 1
            For j As Integer = 0 To portList.Length - 1
                parameterList = parameterList + "S" + portList(i).ToString + portList(j).ToString + ","
                traceString = traceString + "S" + portList(i).ToString + "_" + portList(j).ToString + ","
            Next
        Next

        parameterList = parameterList.TrimEnd(",")
        traceString = traceString.TrimEnd(",")

        Dim individualFreqTraceName() As String = traceString.Split(",")
        ' Takes data as consecutive blocks of numPoints values, skipping the first (stimulus) block;
        ' waveform i takes its real block from offset numPoints×(2i−1) and its imaginary block from
        ' numPoints×2i. With 201 points the second waveform reads real values from 603 and
        ' imaginary from 804. The blocks follow the port list sent with the query.
        For i As Integer = 1 To individualFreqTraceName.Length
            Dim tempReal(numPoints - 1) As Double
            Dim tempImag(numPoints - 1) As Double
            Array.Copy(rawData, (numPoints * ((i * 2) - 1)), tempReal, 0, numPoints)
            Array.Copy(rawData, (numPoints * (i * 2)), tempImag, 0, numPoints)
            ' StartFrequency and StopFrequency are queried from the instrument again for every
            ' waveform; the x axis is given in GHz by dividing by 1e9.
            Dim fStep As Double = (StopFrequency - StartFrequency) / (numPoints - 1)
            sParameters.Add(New Waveform(New XData("GHz", StartFrequency / 1000000000, fStep / 1000000000), New YData(individualFreqTraceName(i - 1), "Real", tempReal, "Imag", tempImag)))

        Next
        Return VNAErrors.NoError
    End Function

    Public Function ReadFileCatalog(VNADirectory As String) As String()
        ' Returns the MMEM:CAT? reply split on commas, with no quote stripping or trimming.
        Return QueryString("MMEM:CAT? '" & VNADirectory & "'").Split(","c)
    End Function

    Public Function ReadTraceCatalog() As String()
        Dim VNATraceCatalogString As String()

        ' Keeps only the first line of the extended catalog reply, strips double quotes and splits
        ' on commas. It then joins neighbouring pairs, so "Tr1,S11,Tr2,S21" gives {"Tr1,S11",
        ' "Tr2,S21"}. A reply containing NO CATALOG returns the single item NO CATALOG.
        VNATraceCatalogString = QueryString("CALC:PAR:CAT:EXT?").Trim(ControlChars.Quote).Split(ControlChars.Lf)

        Dim tempArray As String() = VNATraceCatalogString(0).Trim(ControlChars.Quote).Split(",")
        Dim tempArrayCatalog(CInt(Math.Round((tempArray.Length / 2))) - 1) As String
        Dim j As Integer = 0

        If tempArray(0).Contains("NO CATALOG") Then Return {"NO CATALOG"}

        For i As Integer = 0 To tempArray.Length - 1 Step 2
            tempArrayCatalog(j) = tempArray(i) & "," & tempArray(i + 1)
            j += 1
        Next

        Return tempArrayCatalog
    End Function

    ''' <summary>
    ''' Returns InvalidCalibrationName for a name that does not start with a word character or is
    ''' longer than 255 characters. It runs every guided step with the user, saves the result,
    ''' deletes any existing calibration set with the same name and then gives the new set that
    ''' name. The Do loop body runs only once, because each path through it either returns or sets
    ''' eCalFound.
    ''' </summary>
    Public Function RunECalibration(folderPath As String, fileName As String, portsToCalibrate() As Integer) As VNAErrors
        ' Fixes up file name and starts the Ecalibration wizard
        Dim eCalFound As Boolean
        Dim userInput As MsgBoxResult

        'strip off any period that might have been entered in the file name
        fileName = fileName.TrimEnd("."c)

        'Check that file name is correct
        If Regex.IsMatch(fileName, "^\w+") = False OrElse fileName.Length > 255 Then
            Return VNAErrors.InvalidCalibrationName
        End If

        ' NOTE: Ecal module ports must be connected in numerical order,4 ports have to be connected for a 2 port cal and all 4 port module is data is collected on is needed for a 4 port cal.
        eCalFound = False
        Do While eCalFound = False

            ' Get the configuration of how the calibration module is connected to the VNA
            ' ***************************************************************************
            Write("CALC:PAR:SEL 'CH1_S11_1'")
            ' The module information query must give at least ten comma-separated fields,
            ' otherwise ECalErrorECalNotConnected is returned. The port count is the number of
            ' space-separated words after the colon in the third field.
            Dim eCalInfo = QueryString("SENS:CORR:COLL:CKIT:INF? ECAL1").Trim(ControlChars.Quote).Split(",")
            Dim eCalPortArray As String() = New String(3) {}
            Dim eCalPortNums As Integer
            Dim eCalOutputName As String()
            Dim eCalOutputSubDevice As String()

            'Check that length of output from ECAL1 query exceeds min # of module parameters(10)
            ' ********************************************
            If (eCalInfo.Length >= 10) Then

                'Trim out the subdevice string and check the number of ports; depends on string format
                eCalPortNums = eCalInfo(2).Trim().Split(":")(1).Trim().Split(" ").Length

                For k As Integer = 0 To eCalPortNums - 1
                    ' Each port's connector text is the part after the colon in the fields that
                    ' follow, starting at index 3.
                    eCalOutputSubDevice = eCalInfo(k + 3).Split(":")
                    eCalPortArray(k) = eCalOutputSubDevice(1)
                Next

                'Dual port modules enumerate their ports as 1,2,4,5 instead of 1,2,1,2 like the VNA
                If eCalPortNums = 2 Then
                    eCalPortArray(2) = eCalPortArray(0)
                    eCalPortArray(3) = eCalPortArray(1)
                End If

            Else
                Return VNAErrors.ECalErrorECalNotConnected
            End If

            'Get the name of the ECal Module (has to match the name of the cal kit desired) and store it and the resulting CKIT string
            eCalOutputName = eCalInfo(0).Split(":")
            eCalOutputName(1) = eCalOutputName(1).Trim()

            ' Setup ECalibration
            ' ******************
            Write("SENS:CORR:COLL:GUID:CONN:PORT1 '" + eCalPortArray(0) + "'")
            Write("SENS:CORR:COLL:GUID:CONN:PORT2 '" + eCalPortArray(1) + "'")
            Write("SENS:CORR:COLL:GUID:CONN:PORT3 '" + eCalPortArray(2) + "'")
            Write("SENS:CORR:COLL:GUID:CONN:PORT4 '" + eCalPortArray(3) + "'")

            Write("SENS:CORR:COLL:GUID:CKIT:PORT1 '" + eCalOutputName(1) + " ECal" + "'")
            Write("SENS:CORR:COLL:GUID:CKIT:PORT2 '" + eCalOutputName(1) + " ECal" + "'")
            Write("SENS:CORR:COLL:GUID:CKIT:PORT3 '" + eCalOutputName(1) + " ECal" + "'")
            Write("SENS:CORR:COLL:GUID:CKIT:PORT4 '" + eCalOutputName(1) + " ECal" + "'")

            Dim eCalOrientation(3) As Integer

            ' Asks for thru connections from port 1 to each of ports 2, 3 and 4.
            Write("SENS:CORR:COLL:GUID:THRU:PORTS 1,2,1,3,1,4")

            Write("sens:corr:coll:guid:init")
            ' The guided calibration must be started with init before the step count is valid; the
            ' steps are then numbered from 1 to that count.
            Dim numberTotalSteps = CInt(QueryDouble("sens:corr:coll:guid:steps?"))

            For i = 1 To numberTotalSteps
RepeatStep:
                ' Get and print the step information
                Dim eCalStepInfo = ""
                eCalStepInfo = QueryString("sens:corr:coll:guid:desc? " & i)

                ' Blocks on a modal message box showing the instrument's step description; Cancel
                ' stops the calibration and returns ECalVNAPortNotConnected.
                userInput = MsgBox(eCalStepInfo, MsgBoxStyle.OkCancel, "E Calibration Step " & i & " of " & numberTotalSteps)
                If userInput = MsgBoxResult.Cancel Then
                    Return VNAErrors.ECalVNAPortNotConnected
                End If

                'Make sure the calibration module is not reporting its port orientation to the VNA before we poll it.
                Write("SENS:CORR:PREF:ECAL:ORI OFF")

                Try
                    'Make sure the module send information back on its orientation. NOTE: Only standards that need to be orient will be. Queries for those 
                    ' ports that have been previously oriented will report back their orientations
                    eCalOrientation(0) = CInt(QueryString("SENS:CORR:CKIT:ECAL:ORI? " & portsToCalibrate(0)))
                    ' The steps take the listed ports in turn, so any step count runs through once.
                    ' An orientation of 0, or any exception while reading it, loops back to
                    ' RepeatStep; the exception case waits 100 ms first. Either way the step's
                    ' message box is shown again.
                    eCalOrientation(i Mod portsToCalibrate.Length) = CInt(QueryString("SENS:CORR:CKIT:ECAL:ORI? " & portsToCalibrate(i Mod portsToCalibrate.Length)))
                    If eCalOrientation(0) = 0 Or eCalOrientation(i Mod portsToCalibrate.Length) = 0 Then GoTo RepeatStep

                Catch ex As Exception
                    Thread.Sleep(100)
                    GoTo RepeatStep
                End Try

                ' Reading *ESR? clears the event status register, so the polling below only sees
                ' bits set after this step's *OPC. The register becomes nonzero once the
                ' asynchronous acquisition completes, checked every 500 ms.
                Dim err_report As Byte = CByte(QueryString("*ESR?"))
                Write("SENS:CORR:COLL:GUID:ACQ STAN" & i & ", ASYN")
                Write("*OPC")
                err_report = 0
                While err_report = 0
                    Thread.Sleep(500)
                    err_report = CByte(QueryString("*ESR?"))
                End While

            Next

            eCalFound = True
            Write("SENS:CORR:COLL:GUID:SAVE 1")
            ' After saving, an existing set with the same name is found by its position in the
            ' name catalog. The GUID at that same position in the GUID catalog is deleted before
            ' the new set is renamed.
            Dim calibrationCatalog As String() = QueryString("SENS:CORR:CSET:CAT? NAME").Replace(ControlChars.Quote, "").Trim().Split(",")

            For i = 0 To calibrationCatalog.Length - 1
                If calibrationCatalog(i) = fileName Then
                    Write("SENS:CORR:CSET:CAT? GUID")
                    ' Handles pulling the GUID of the cal with that specific name
                    Dim intermediate As Object() = ReadString().Split(",")
                    Dim templateGUID = intermediate(i)
                    Write("SENS:CORR:CSET:DEL '" & templateGUID & "'")
                    Exit For
                End If
            Next

            Write("SENS:CORR:CSET:NAME '" & fileName & "'")
        Loop
        Return VNAErrors.NoError
    End Function

    Public Sub AbortECalibration()
        Write("SENS:CORR:COLL:GUID:ABOR")
    End Sub

    Public Function ReadCalibrationCatalog() As String()
        ' Unlike LoadCalibration, the reply is only split on commas, with no quote removal or
        ' trimming.
        Return QueryString("SENS:CORR:CSET:CAT? Name").Split(",")
    End Function

#End Region
    Public Sub Local()
        Write("@LOC")
    End Sub
    Public Function NumberPoints() As Integer
        Return NumberOfPoints
    End Function
    Public Function SweepTime() As Double
        ' The reply is trimmed and converted with CDbl, which uses the current culture's number
        ' format.
        Return CDbl(QueryString("SENSe:SWEep:TIME?").Trim)
    End Function

End Class
