Imports System.Runtime.InteropServices
Imports ILNumerics

''' <summary>
''' Assembly-internal contract for the analyzer, pairing high-level sweep and trace operations with
''' raw ReadString, Write and Query calls.
''' </summary>
Friend Interface IAgilentVNA
    Function LoadCalibration(ByVal calName As String) As VNAErrors
    ''' <summary>
    ''' Frequencies are Double and point count and bandwidth Integer, the same types as the matching
    ''' properties below.
    ''' </summary>
    Sub AcquisitionSetup(ByVal startFreq As Double,
                         ByVal stopFreq As Double,
                         ByVal numberPoints As Integer,
                         ByVal IFBW As Integer)
    Sub PresetSystem()
    Sub TriggerSweep(ByVal numberOfSweeps As Integer)
    Sub ClearTraces()
    ''' <summary>
    ''' The waveforms come back through the ByRef collection so the return value can carry a
    ''' VNAErrors code.
    ''' </summary>
    Function GetSParameters(ByVal portList() As Integer,
                            ByRef sParameters As WaveformCollection,
                            Optional transfer As TransferFormat = TransferFormat.Real32) _
        As VNAErrors
    Function AddTrace(ByVal singleTrace As Trace) As VNAErrors
    Function SelectTrace(ByVal singleTrace As Trace) As VNAErrors

    ''' <summary>
    ''' Fills one ByRef waveform for the given trace and pairName.
    ''' </summary>
    Function GetTraceData(ByVal singleTrace As Trace,
                          ByVal pairName As String,
                          ByRef singleWaveform As Waveform,
                          Optional transfer As TransferFormat = TransferFormat.Real32) _
        As VNAErrors

    ReadOnly Property VNAIdentification As String
    Property StartFrequency As Double
    Property StopFrequency As Double

    Property NumberOfPoints As Integer
    Property IFBandwidth As Integer
    Function ReadString() As String

    ''' <summary>
    ''' Splits a delimited reply into doubles; comma is the default, as in QueryList.
    ''' </summary>
    Function ReadList(Optional ByVal separator As String = ",") As Double()

    ''' <summary>
    ''' BinaryType_R4 means 4-byte IEEE floats, in step with the Real32 default of the trace
    ''' methods.
    ''' </summary>
    Function ReadBinary(
        Optional ByVal Format As Ivi.Visa.Interop.IEEEBinaryType = Ivi.Visa.Interop.IEEEBinaryType.BinaryType_R4
    ) As Double()

    Sub Write(ByVal DataString As String)


    Function QueryString(ByVal Command As String) As String

    Function QueryList(ByVal Command As String,
                       Optional ByVal separator As String = ",") As Double()
End Interface
