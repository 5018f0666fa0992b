''' <summary>
''' Holds the time-domain transform settings of a trace and, as a Structure, is copied by value like
''' Trace.
''' </summary>
Public Structure Transform

    Sub New(startTime As Double, stopTime As Double, stimulus As StimulusType, parameter As Double,
            distanceUnit As MeasurementUnit, Optional coupling As Integer = 0)
        mStartTime = startTime
        mStopTime = stopTime
        mCoupling = coupling
        mParameter = parameter
        ' The stimulus is kept as the text of its integer value, so a member whose value is 2 is
        ' stored as "2".
        mStimulus = CStr(CInt(stimulus))
        mDistanceUnit = distanceUnit
    End Sub

    Private mStartTime As Double
    Public Property StartTime As Double
        Get
            Return mStartTime
        End Get
        Set(value As Double)
            mStartTime = value
        End Set
    End Property

    Private mStopTime As Double
    Public Property StopTime As Double
        Get
            Return mStopTime
        End Get
        Set(value As Double)
            mStopTime = value
        End Set
    End Property

    Private mCoupling As Integer
    Public Property Coupling As Integer
        Get
            Return mCoupling
        End Get
        Set(value As Integer)
            mCoupling = value
        End Set
    End Property

    Private mParameter As Double
    Public Property Parameter As Double
        Get
            Return mParameter
        End Get
        Set(value As Double)
            mParameter = value
        End Set
    End Property

    Private mDistanceUnit As MeasurementUnit
    Public Property DistanceUnit As MeasurementUnit
        Get
            Return mDistanceUnit
        End Get
        Set(value As MeasurementUnit)
            mDistanceUnit = value
        End Set
    End Property

    Private mStimulus As String
    ''' <summary>
    ''' Converts in both directions, text to StimulusType through CInt and CType on reading, and
    ''' StimulusType to text on writing.
    ''' </summary>
    Public Property Stimulus As StimulusType
        Get
            Return CType(CInt(mStimulus), StimulusType)
        End Get
        Set(value As StimulusType)
            mStimulus = CStr(CInt(value))
        End Set
    End Property


End Structure
