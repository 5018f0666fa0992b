Imports System.Numerics
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Each driver as the program holds it (As Object, bound at run time) against the stand-in VNA
''' started as that model.
''' </summary>
Public Class VnaDriverTests

    ''' <summary>
    ''' These are all six models that Driver maps. The two lists below leave out only E5071, whose
    ''' trace naming, calibration and state files are exercised by its own Fact tests.
    ''' </summary>
    Public Shared ReadOnly Property AllModels As New TheoryData(Of String) From {"ZNA", "ZNB", "N5227B", "N5230", "E5071", "C3672"}

    ''' <summary>The models whose drivers keep named traces and run the guided ECal.</summary>
    Public Shared ReadOnly Property NamedTraceModels As New TheoryData(Of String) From {"ZNA", "ZNB", "N5227B", "N5230", "C3672"}

    Public Shared ReadOnly Property StateFileModels As New TheoryData(Of String) From {"ZNA", "ZNB", "N5227B", "N5230", "C3672"}

    ''' <summary>Creates the driver as the program's VNA menu does, with a shorter I/O timeout.</summary>
    Private Shared Function Driver(model As String, resource As String) As Object
        ' Any name not matched here, including a misspelt one, builds a C3672 driver, so the model
        ' lists must spell every name exactly.
        Select Case model
            Case "ZNA" : Return New ZNA(resource, 20)
            Case "ZNB" : Return New ZNB(resource, 20)
            Case "N5227B" : Return New N522X(resource, 20)
            Case "N5230" : Return New N5230(resource, 20)
            Case "E5071" : Return New E5071(resource, 20)
            Case Else : Return New C3672(resource, 20)
        End Select
    End Function

    ''' <summary>A trace without time-domain transform.</summary>
    Private Shared Function Plain(name As String, parameter As String) As Trace
        Dim t As New Trace(parameter, name, "Hz", "Real", "Imag", DisplayFormat.LogMag)
        ' A zero span with StimulusType.None requests no time-domain transform for the trace.
        t.DefineTransform = New Transform(0, 0, StimulusType.None, -1, MeasurementUnit.Meters)
        Return t
    End Function

    ''' <summary>
    ''' S(i,j) of the stand-in's network at f GHz: matched lines 1-2 of 1 ns and 3-4 of 1.01 ns with
    ''' 0.2 dB loss at 1 GHz growing with the square root of f.
    ''' </summary>
    Private Shared Function Expected(i As Integer, j As Integer, f As Double) As Complex
        ' 10^(−0.01·√f) is the magnitude for a loss of 0.2·√f dB. At f = 4 GHz it is 10^(−0.02) ≈
        ' 0.955, that is 0.4 dB.
        Dim loss = Math.Pow(10, -0.01 * Math.Sqrt(f))
        ' With i ≠ j, a sum of 3 selects only (1,2) and (2,1), and a sum of 7 selects only (3,4)
        ' and (4,3). Phase −2πf with f in GHz is a 1 ns delay.
        If i <> j AndAlso i + j = 3 Then Return Complex.FromPolarCoordinates(loss, -2 * Math.PI * f)
        If i <> j AndAlso i + j = 7 Then Return Complex.FromPolarCoordinates(loss, -2 * Math.PI * f * 1.01)
        ' Reflections and all cross-line terms are zero, because both lines are matched and
        ' uncoupled.
        Return Complex.Zero
    End Function

    Private Shared Sub AssertNear(e As Complex, wf As Waveform, k As Integer)
        Dim read As New Complex(wf.Y.primaryData(k), wf.Y.secondaryData(k))
        ' Reading and expectation are compared as complex values, so the 0.001 limit bounds
        ' magnitude and phase error together.
        Assert.True((read - e).Magnitude < 0.001, $"point {k}: {read} is not {e}")
    End Sub

    <Theory, MemberData(NameOf(AllModels))>
    Public Sub IdentifyAndPreset(model As String)
        Using sim As New VnaStandInProcess(model)
            Dim vna = Driver(model, sim.Resource)
            Dim info() As String = Nothing
            vna.get_ID(info)
            ' get_ID fills the array with the model at index 1 and the firmware revision at index
            ' 3.
            Assert.Equal(model, info(1))
            Assert.Equal(info(3), CStr(vna.FirmwareRevision))
            Dim start As Double = vna.StartFrequency
            vna.StartFrequency = start + 1.0E9
            ' The start frequency is first moved 1 GHz away, so the check after PresetSystem
            ' proves that the preset restored the original value.
            vna.PresetSystem()
            Assert.Equal(start, CDbl(vna.StartFrequency))
        End Using
    End Sub

    <Theory, MemberData(NameOf(AllModels))>
    Public Sub SweepSetupReadsBack(model As String)
        Using sim As New VnaStandInProcess(model)
            Dim vna = Driver(model, sim.Resource)
            ' The requested 500 kHz IF bandwidth reads back as 100 kHz on every model.
            vna.AcquisitionSetup(1.0E7, 2.0E10, 401, 500000)
            Assert.Equal(1.0E7, CDbl(vna.StartFrequency))
            Assert.Equal(2.0E10, CDbl(vna.StopFrequency))
            Assert.Equal(401, CInt(vna.NumberOfPoints))
            Assert.Equal(100000, CInt(vna.IFBandwidth))
            vna.SetSxxMeasurement("S21", "LOG")
            Dim fStart, fStop, z0 As Double, ifbw As Integer, sweepType As String = ""
            ' Calls are bound at run time by argument count, so E5071 and C3672 must be called
            ' with the five-argument get_Sweep, which has no points output.
            If model = "E5071" OrElse model = "C3672" Then
                vna.get_Sweep(fStart, fStop, ifbw, sweepType, z0)
            Else
                Dim points As Integer
                vna.get_Sweep(fStart, fStop, points, ifbw, sweepType, z0)
                Assert.Equal(401, points)
            End If
            Assert.Equal({1.0E7, 2.0E10, 100000, 50}, {fStart, fStop, ifbw, z0})
            Assert.Equal("LOG", sweepType)
            ' Catalog entries read back as "name,parameter". SetSxxMeasurement uses the parameter
            ' as the name, which gives "S21,S21".
            If model <> "E5071" Then Assert.Contains("S21,S21", CType(vna.ReadTraceCatalog(), String()))
        End Using
    End Sub

    <Fact>
    Public Sub ZnaSetupChecksEverySettingItWrites()
        Using sim As New VnaStandInProcess("ZNA")
            Dim vna As New ZNA(sim.Resource, 20)
            ' VNASetup returns NoError only if every setting it writes reads back, and the check
            ' is repeated here for the point count and averaging.
            Assert.Equal(ZNA.VNA_SettingError.NoError, vna.VNASetup(1.0E7, 2.0E10, "LIN", 201, -5, 1000, 100, 25, "ON", "OFF"))
            Assert.Equal(201, vna.NumberOfPoints)
            Assert.True(vna.Averaging)
        End Using
    End Sub

    <Theory, MemberData(NameOf(AllModels))>
    Public Sub AveragingAndSmoothing(model As String)
        Using sim As New VnaStandInProcess(model)
            Dim vna = Driver(model, sim.Resource)
            If model <> "E5071" Then
                vna.Averaging = True
                vna.NumberAverages = 0
                ' Asking for zero averages reads back as 1.
                Assert.Equal(1, CInt(vna.NumberAverages))
                vna.NumberAverages = 16
                vna.RestartAverage()
                Assert.True(CBool(vna.Averaging))
                Assert.Equal(16, CInt(vna.NumberAverages))
                vna.Averaging = False
                Assert.False(CBool(vna.Averaging))
            End If
            vna.SmoothingON("5")
            ' Smoothing state is queried directly, so the check does not depend on any driver
            ' getter.
            Assert.Equal(1, CInt(vna.QueryString("CALC:SMO:STAT?")))
            vna.SmoothingOFF()
            Assert.Equal(0, CInt(vna.QueryString("CALC:SMO:STAT?")))
        End Using
    End Sub

    <Theory, MemberData(NameOf(AllModels))>
    Public Sub PortTopologiesReadBack(model As String)
        Using sim As New VnaStandInProcess(model)
            Dim vna = Driver(model, sim.Resource)
            Dim bb As BalBalPortTopology, se As SEBalPortTopology, sse As SESEBalPortTopology
            vna.SetPortTopology(New BalBalPortTopology(1, 3, 2, 4))
            vna.ReadPortTopology(bb)
            Assert.Equal(New BalBalPortTopology(1, 3, 2, 4), bb)
            Assert.Equal(BalancedMode.BalancedBalanced, CType(vna.CurrentTopologyMode, BalancedMode))
            vna.SetPortTopology(New SEBalPortTopology(4, 1, 2))
            ' Because of run-time binding, the method name must match each driver exactly: E5071
            ' has ReadPortTopology, the others ReadPortToplogy.
            If model = "E5071" Then vna.ReadPortTopology(se) Else vna.ReadPortToplogy(se)
            Assert.Equal(New SEBalPortTopology(4, 1, 2), se)
            Assert.Equal(BalancedMode.SingleEndedBalanced, CType(vna.CurrentTopologyMode, BalancedMode))
            vna.SetPortTopology(New SESEBalPortTopology(1, 2, 3, 4))
            vna.ReadPortTopology(sse)
            Assert.Equal(New SESEBalPortTopology(1, 2, 3, 4), sse)
            ' Setting CurrentTopologyMode directly, without a new topology, must also read back.
            vna.CurrentTopologyMode = BalancedMode.BalancedBalanced
            Assert.Equal(BalancedMode.BalancedBalanced, CType(vna.CurrentTopologyMode, BalancedMode))
            If model <> "E5071" AndAlso model <> "C3672" Then
                vna.SetPortTopology(New BalBalPortTopology(1, 2, 3, 4))
                Assert.Equal(VNAErrors.NoError, CType(vna.SetSDD(), VNAErrors))
                vna.ReadPortTopology(bb)
                ' SetSDD changes the topology to (1,3,2,4) even though (1,2,3,4) was set just
                ' before, and it adds an SDD21 trace.
                Assert.Equal(New BalBalPortTopology(1, 3, 2, 4), bb)
                Assert.Contains("SDD21,SDD21", CType(vna.ReadTraceCatalog(), String()))
            End If
        End Using
    End Sub

    <Theory, MemberData(NameOf(NamedTraceModels))>
    Public Sub TracesAddSelectFormatAndDelete(model As String)
        Using sim As New VnaStandInProcess(model)
            Dim vna = Driver(model, sim.Resource)
            Dim thru As New Trace("S21", "Thru", "Hz", "dB", "deg", DisplayFormat.LogMag)
            Dim sdd As New Trace("SDD21", "Sdd21", "Hz", "dB", "deg", DisplayFormat.Phase, "S11")
            ' The thru trace carries a transform with a 50 ps rise time in feet with stimulus and
            ' window coupling, and its read-back is checked below.
            thru.DefineTransform = New Transform(0, 1.5E-10, StimulusType.ConversionOrPlacement, 5.0E-11, MeasurementUnit.Feet, TransformCoupling.Stimulus Or TransformCoupling.Window)
            vna.SetPortTopology(New BalBalPortTopology(1, 3, 2, 4))
            Assert.Equal(VNAErrors.NoError, CType(vna.AddTrace(thru), VNAErrors))
            ' The three queries are joined so that one assertion covers rise time, coupling and
            ' marker unit. Trim removes each reply's line ending.
            If model <> "C3672" Then Assert.Equal("5E-11,5,FEET", String.Join(",", {"CALC:TRAN:TIME:STEP:RTIM?", "CALC:TRAN:COUP:PAR?", "CALC:TRAN:TIME:MARK:UNIT?"}.Select(Function(q) CStr(vna.QueryString(q)).Trim())))
            Assert.Equal(VNAErrors.NoError, CType(vna.AddTrace(sdd), VNAErrors))
            ' An empty name is rejected before the parameter is looked at.
            Assert.Equal(VNAErrors.NoMeasurementNameSpecified, CType(vna.AddTrace(Plain("", "S21")), VNAErrors))
            ' SDD33 does not match the accepted parameter pattern, so it is refused with
            ' BadRegExMatch.
            If model <> "C3672" Then Assert.Equal(VNAErrors.BadRegExMatch, CType(vna.AddTrace(Plain("Bad", "SDD33")), VNAErrors))
            Assert.Equal({"Thru,S21", "Sdd21,SDD21"}, CType(vna.ReadTraceCatalog(), String()))
            ' The trace added last is the selected one, so the format reads back as sdd's Phase.
            Assert.Equal(DisplayFormat.Phase, CType(vna.SelectedTraceDisplayFormat, DisplayFormat))
            Dim wf As Waveform = Nothing
            Assert.Equal(VNAErrors.NoError, CType(vna.GetTraceData(sdd, "Run", wf), VNAErrors))
            ' With ports paired (1,3) and (2,4), SDD21 = (S21 − S23 − S41 + S43)/2. The cross
            ' terms are zero, leaving the mean of the two lines, checked at index 100, 10.005 GHz.
            AssertNear((Expected(2, 1, 10.005) + Expected(4, 3, 10.005)) / 2, wf, 100)
            Assert.Equal(VNAErrors.NoError, CType(vna.SelectTrace(thru), VNAErrors))
            Assert.Contains("Thru", CStr(vna.SelectedTraceName))
            vna.SelectedTraceDisplayFormat = DisplayFormat.Smith
            Assert.Equal(DisplayFormat.Smith, CType(vna.SelectedTraceDisplayFormat, DisplayFormat))
            vna.TraceDisplay = True
            Assert.True(CBool(vna.TraceDisplay))
            vna.TraceDisplay = False
            Assert.False(CBool(vna.TraceDisplay))
            vna.EnableDisplay = True
            Assert.True(CBool(vna.QueryString(If(model.StartsWith("ZN"), "SYST:DISP:UPD?", "DISP:ENAB?"))))
            Assert.Equal(VNAErrors.NoError, CType(vna.DeleteSingleTrace(thru), VNAErrors))
            ' Once deleted, the trace can no longer be selected, and its name reports not found.
            Assert.Equal(VNAErrors.MeasurementNameNotFoundOnVNA, CType(vna.SelectTrace(thru), VNAErrors))
            Assert.Equal(VNAErrors.NoError, CType(vna.DeleteAllTrace(), VNAErrors))
            ' An empty catalog reads back as the single entry "NO CATALOG". ClearTraces must
            ' produce the same result below.
            Assert.Equal({"NO CATALOG"}, CType(vna.ReadTraceCatalog(), String()))
            vna.AddTrace(thru)
            vna.ClearTraces()
            Assert.Equal({"NO CATALOG"}, CType(vna.ReadTraceCatalog(), String()))
        End Using
    End Sub

    <Fact>
    Public Sub E5071TracesByNumberAndName()
        Using sim As New VnaStandInProcess("E5071")
            Dim vna As New E5071(sim.Resource, 20)
            Dim sdd = Plain("Sdd21", "SDD21")
            vna.SetPortTopology(New BalBalPortTopology(1, 3, 2, 4))
            vna.ClearTraces()
            Assert.Equal(VNAErrors.NoError, vna.AddTrace(Plain("Thru", "S21")))
            Assert.Equal(VNAErrors.NoError, vna.AddTrace(sdd))
            ' Adding a second trace with an existing name is refused.
            Assert.Equal(VNAErrors.MeasurementNameNotUnique, vna.AddTrace(sdd))
            Dim names() As String = Nothing
            vna.TraceCatalog(names)
            ' TraceCatalog on E5071 returns trace names only, in the order they were added.
            Assert.Equal({"Thru", "Sdd21"}, names)
            Dim wf As Waveform = Nothing
            Assert.Equal(VNAErrors.NoError, vna.GetTraceData(sdd, "Run", wf))
            AssertNear((Expected(2, 1, 10.005) + Expected(4, 3, 10.005)) / 2, wf, 100)
            Assert.Equal(VNAErrors.NoError, vna.SelectTrace(Plain("Thru", "S21")))
            ' Selecting by number fails for trace 4 when only two traces exist.
            Assert.Equal(VNAErrors.TraceDoesNotExist, vna.SelectTrace(4))
            vna.ClearTraces()
            vna.TraceCatalog(names)
            ' After ClearTraces the E5071 keeps one trace named TemporaryName, and that trace is
            ' the selected one.
            Assert.Equal({"TemporaryName"}, names)
            Assert.Contains("TemporaryName", vna.SelectedTraceName)
            vna.EnableDisplay = False
            Assert.Equal(0, CInt(vna.QueryString("DISP:ENAB?")))
        End Using
    End Sub

    <Theory, MemberData(NameOf(AllModels))>
    Public Sub TriggerSweepWaitsForTheSweeps(model As String)
        Using sim As New VnaStandInProcess(model)
            Dim vna = Driver(model, sim.Resource)
            If model <> "E5071" Then
                vna.ClearTraces()
                vna.TriggerSweep(1)
                ' A single triggered sweep must leave the trigger source on something other than
                ' EXT.
                Assert.NotEqual("EXT", CStr(vna.QueryString("TRIG:SOUR?")).Trim())
                vna.SetSxxMeasurement("S21")
            End If
            ' *SRE 32 enables the IEEE 488.2 service request on the standard event status summary
            ' bit before the three sweeps are triggered.
            vna.Write("*SRE 32")
            ' TriggerSweep runs on a worker thread with a 20 s limit, so a sweep that never ends
            ' fails the test instead of hanging it.
            Assert.True(Task.Run(Sub() vna.TriggerSweep(3)).Wait(20000), "the sweeps did not end")
            ' Afterwards the trigger source must be BUS on E5071 and IMM on every other model.
            Assert.Equal(If(model = "E5071", "BUS", "IMM"), CStr(vna.QueryString("TRIG:SOUR?")).Trim())
            If model = "ZNA" Then
                Assert.Equal(VNAErrors.NoError, CType(vna.WaitUntilSweepComplete(), VNAErrors))
                ' On ZNA, waiting for the sweep must also leave continuous sweeping switched on.
                Assert.Equal(1, CInt(vna.QueryString("INIT:CONT?")))
            End If
        End Using
    End Sub

    <Theory, MemberData(NameOf(AllModels))>
    Public Sub SParametersAndTraceDataMatchTheNetwork(model As String)
        Using sim As New VnaStandInProcess(model)
            Dim vna = Driver(model, sim.Resource)
            ' For 201 points from 10 MHz to 20 GHz the step is (2e10 − 1e7)/200 = 99.95 MHz.
            ' GetSParameters reports X in GHz, as 0.01 and 0.09995.
            vna.AcquisitionSetup(1.0E7, 2.0E10, 201, 1000)
            Dim s21 = Plain("S21", "S21")
            ' E5071 needs a named trace added before data can be read, while the other drivers
            ' define one with SetSxxMeasurement.
            If model = "E5071" Then vna.ClearTraces() : vna.AddTrace(s21) Else vna.SetSxxMeasurement("S21")
            Dim s As New WaveformCollection
            Assert.Equal(VNAErrors.NoError, CType(vna.GetSParameters(New Integer() {1, 2, 3, 4}, s), VNAErrors))
            ' Waveforms are named and ordered row by row, receive port first.
            Assert.Equal("S1_1,S1_2,S1_3,S1_4,S2_1,S2_2,S2_3,S2_4,S3_1,S3_2,S3_3,S3_4,S4_1,S4_2,S4_3,S4_4", String.Join(",", s.WaveformNames))
            Assert.Equal(0.01, s(0).X.Start, 9)
            Assert.Equal(0.09995, s(0).X.Delta, 9)
            For n = 0 To 15
                For k = 0 To 200 Step 50
                    ' n\4+1 is the receive port and n Mod 4+1 the source port. The points k = 0,
                    ' 50 … 200 fall at 0.01 + k·0.09995 GHz, so k = 200 is 20 GHz.
                    AssertNear(Expected(n \ 4 + 1, n Mod 4 + 1, 0.01 + k * 0.09995), s(n), k)
                Next
            Next
            Dim ports = {1, 3, 4}
            Assert.Equal(VNAErrors.NoError, CType(vna.GetSParameters(ports, s), VNAErrors))
            Assert.Equal("S1_1,S1_3,S1_4,S3_1,S3_3,S3_4,S4_1,S4_3,S4_4", String.Join(",", s.WaveformNames))
            For n = 0 To 8
                ' For a port subset, the 3×3 result maps index n to ports(n\3) and ports(n Mod 3).
                ' Index 100 is 10.005 GHz.
                AssertNear(Expected(ports(n \ 3), ports(n Mod 3), 0.01 + 100 * 0.09995), s(n), 100)
            Next
            For Each transfer In {TransferFormat.Real32, TransferFormat.ASCII}
                Dim wf As Waveform = Nothing
                Assert.Equal(VNAErrors.NoError, CType(vna.GetTraceData(s21, "Run", wf, transfer), VNAErrors))
                Assert.Equal(201, wf.NumberPoints)
                ' Trace data is checked in Hz, unlike GetSParameters, which reports GHz.
                Assert.Equal(1.0E7, wf.X.Start)
                ' Index 50 is 0.01 + 50·0.09995 = 5.0075 GHz, and both transfer formats must
                ' decode to the same S21.
                AssertNear(Expected(2, 1, 5.0075), wf, 50)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Runs the call while a timer on this thread answers each message box with OK, and with Cancel
    ''' after ten boxes so that a step shown again and again ends.
    ''' </summary>
    Private Shared Function AnsweringMessageBoxes(Of T)(action As Func(Of T), ByRef answered As Integer) As T
        Dim count = 0
        ' A Windows Forms timer ticks on this thread only while a message loop runs, here the
        ' modal message boxes shown during the action.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each box In Application.OpenForms.Cast(Of Form)().ToList()
                                       ' Setting DialogResult closes each open modal form. Boxes
                                       ' after the tenth are cancelled, so a prompt that keeps
                                       ' reappearing ends.
                                       box.DialogResult = If(count < 10, DialogResult.OK, DialogResult.Cancel)
                                       count += 1
                                   Next
                               End Sub
        timer.Start()
        Try
            Return action()
        Finally
            timer.Dispose()
            ' answered is set in Finally, so the count is reported even when the action throws.
            answered = count
        End Try
    End Function

    <Theory, MemberData(NameOf(NamedTraceModels))>
    Public Sub ECalibrationSavesASetThatLoads(model As String)
        Using sim As New VnaStandInProcess(model)
            Dim vna = Driver(model, sim.Resource)
            Dim boxes As Integer
            For run = 1 To 2
                Dim ports = If(run = 1, New Integer() {1, 2, 3, 4}, New Integer() {1})
                Assert.Equal(VNAErrors.NoError, AnsweringMessageBoxes(Function() CType(vna.RunECalibration("", "MyCal", ports), VNAErrors), boxes))
                ' Each guided calibration, whether four ports or one, must show between one and
                ' three prompts.
                Assert.InRange(boxes, 1, 3)
            Next
            ' Catalog entries are trimmed before comparison, so padding in the replies does not
            ' matter.
            Assert.Equal({"CalSet_1", "MyCal"}, CType(vna.ReadCalibrationCatalog(), String()).Select(Function(n) n.Trim()))
            Assert.Equal(VNAErrors.CalibrationNotFound, CType(vna.LoadCalibration("Other"), VNAErrors))
            Assert.Equal(VNAErrors.NoError, CType(vna.LoadCalibration("CalSet_1"), VNAErrors))
            vna.ClearTraces()
            ' A trailing dot on the name is accepted and still loads MyCal, even after the traces
            ' were cleared.
            Assert.Equal(VNAErrors.NoError, CType(vna.LoadCalibration("MyCal."), VNAErrors))
            Assert.Contains("MyCal", CStr(vna.LoadedCalibration))
            Assert.True(CBool(vna.CorrectionEnabled))
            ' A name starting with '-' is rejected before any calibration runs.
            Assert.Equal(VNAErrors.InvalidCalibrationName, CType(vna.RunECalibration("", "-x", New Integer() {1, 2}), VNAErrors))
        End Using
    End Sub

    <Fact>
    Public Sub E5071ECalibrationStoresAStateThatLoads()
        Using sim As New VnaStandInProcess("E5071")
            Dim vna As New E5071(sim.Resource, 20)
            Assert.Equal(VNAErrors.InvalidPortSpecified, vna.RunECalibration("D:\CAL\", "bench", {1, 5}))
            ' A directory written with forward slashes makes the whole name invalid.
            Assert.Equal(VNAErrors.InvalidCalibrationName, vna.RunECalibration("D:/CAL/", "bench", {1, 2}))
            ' Ports may be given in any order, and a trailing dot on the name is accepted.
            Assert.Equal(VNAErrors.NoError, vna.RunECalibration("D:\CAL\", "bench.", {2, 1}))
            Assert.Equal(VNAErrors.NoError, vna.RunECalibration("D:\CAL\", "bench", {1, 2, 3, 4}))
            Dim catalog() As String = Nothing
            Assert.Equal(VNAErrors.NoError, vna.ReadFileCatalog("D:\CAL\", True, catalog))
            ' Both calibrations named bench leave a single upper-case state file, BENCH.STA.
            Assert.Equal({"BENCH.STA"}, catalog)
            Assert.Equal(VNAErrors.CalibrationNotFound, vna.LoadCalibration("D:\CAL\other.sta"))
            ' E5071 loads a calibration by its full state-file path.
            Assert.Equal(VNAErrors.NoError, vna.LoadCalibration("D:\CAL\bench.sta"))
            Assert.True(vna.CorrectionEnabled)
        End Using
    End Sub

    <Theory, MemberData(NameOf(StateFileModels))>
    Public Sub LoadStateRecallsAStoredSetup(model As String)
        Using sim As New VnaStandInProcess(model)
            Dim vna = Driver(model, sim.Resource)
            vna.StartFrequency = 1.0E9
            ' The state is stored with the raw command while the start is 1 GHz. The start is then
            ' moved to 2 GHz, so only a real recall can bring 1 GHz back.
            vna.Write("MMEM:STOR:STAT 'D:\Setups\bench.sta'")
            vna.StartFrequency = 2.0E9
            vna.DefaultSaveLocation = "D:\Setups"
            ' A name ending in .txt does not recall the state, so the start stays at 2 GHz.
            vna.LoadState("bench.txt")
            Assert.Equal(2.0E9, CDbl(vna.StartFrequency))
            vna.LoadState("bench.sta")
            Assert.Equal(1.0E9, CDbl(vna.StartFrequency))
            ' The stored file appears as the third catalog entry of the save location, in upper
            ' case.
            Assert.Equal("BENCH.STA", CType(vna.ReadFileCatalog("D:\Setups"), String())(2))
        End Using
    End Sub

End Class
