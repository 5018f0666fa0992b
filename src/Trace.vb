''' <summary>
''' Holds the settings of one measurement trace; as a Structure it is copied on assignment, so
''' changing a copy leaves the stored trace as it was.
''' </summary>
Public Structure Trace

    ''' <summary>
    ''' Copies each argument into its field, with simulatedTempTrace defaulting to "S11", an empty
    ''' equation, a visible trace, window 1, TransEquation 1 and balanced-balanced mode; a Trace
    ''' made with New Trace() and no arguments instead leaves strings Nothing and numbers zero.
    ''' </summary>
    Sub New(parameter As String, measurementName As String, XUnits As String, yPrimaryUnits As String, ySecondaryUnits As String, displayFormat As DisplayFormat,
            Optional ByVal simulatedTempTrace As String = "S11", Optional ByVal equation As String = "", Optional traceIsVisible As Boolean = True, Optional window As Int32 = 1, Optional TransEquation As Int32 = 1, Optional BalancedMode As BalancedMode = CybeRia.BalancedMode.BalancedBalanced)
        mParameter = parameter
        mMeasurementName = measurementName
        mSimulatedTempTrace = simulatedTempTrace
        mXUnits = XUnits
        mYPrimaryUnits = yPrimaryUnits
        mYSecondaryUnits = ySecondaryUnits
        mDisplayFormat = displayFormat
        mWindow = window
        mTraceIsVisible = traceIsVisible
        mEquation = equation
        ' Every trace built by this constructor starts with a transform from 0.0 to a stop time of
        ' 1.5 * (10 ^ -10), that is 1.5E-10, with parameter 0.0, Meters as the distance unit and
        ' coupling 0.
        mDefineTransform = New Transform(0.0, 1.5 * (10 ^ -10), CybeRia.StimulusType.ConversionOrPlacement, 0.0, CybeRia.MeasurementUnit.Meters, 0)
        mBalancedMode = BalancedMode
        mTransEquation = TransEquation
    End Sub

    Private mParameter As String
    Public Property Parameter As String
        Get
            Return mParameter
        End Get
        Set(ByVal value As String)
            mParameter = value
        End Set
    End Property

    Private mMeasurementName As String
    Public Property MeasurementName As String
        Get
            Return mMeasurementName
        End Get
        Set(ByVal value As String)
            mMeasurementName = value
        End Set
    End Property

    Private mSimulatedTempTrace As String
    ''' <summary>
    ''' The public name DummyTrace reads and writes mSimulatedTempTrace, the field filled from the
    ''' simulatedTempTrace constructor argument.
    ''' </summary>
    Public Property DummyTrace As String
        Get
            Return mSimulatedTempTrace
        End Get
        Set(ByVal value As String)
            mSimulatedTempTrace = value
        End Set
    End Property

    Private mDisplayFormat As DisplayFormat
    Public Property DisplayFormat As DisplayFormat
        Get
            Return mDisplayFormat
        End Get
        Set(ByVal value As DisplayFormat)
            mDisplayFormat = value
        End Set
    End Property

    Private mWindow As Int32
    Public Property Window As Int32
        Get
            Return mWindow
        End Get
        Set(ByVal value As Int32)
            mWindow = value
        End Set
    End Property

    Private mTransEquation As Int32
    Public Property TransEquation As Int32
        Get
            Return mTransEquation
        End Get
        Set(value As Int32)
            mTransEquation = value
        End Set
    End Property

    Private mXUnits As String
    Public Property xUnits As String
        Get
            Return mXUnits
        End Get
        Set(ByVal value As String)
            mXUnits = value
        End Set
    End Property

#Region "Vertical Properties"

    Private mYPrimaryUnits As String
    Public Property yPrimaryUnits As String
        Get
            Return mYPrimaryUnits
        End Get
        Set(ByVal value As String)
            mYPrimaryUnits = value
        End Set
    End Property

    Private mYSecondaryUnits As String
    Public Property ySecondaryUnits As String
        Get
            Return mYSecondaryUnits
        End Get
        Set(ByVal value As String)
            mYSecondaryUnits = value
        End Set
    End Property

    Private mTraceIsVisible As Boolean
    Public Property TraceIsVisible As Boolean
        Get
            Return mTraceIsVisible
        End Get
        Set(ByVal value As Boolean)
            mTraceIsVisible = value
        End Set
    End Property

    Private mEquation As String
    Public Property Equation As String
        Get
            Return mEquation
        End Get
        Set(ByVal value As String)
            mEquation = value
        End Set
    End Property

#End Region

#Region "Transform Properties"

    Private mDefineTransform As Transform
    ''' <summary>
    ''' Transform is also a Structure, so this getter returns a copy; to change one transform
    ''' setting, read it into a variable, change that variable and assign it back here, since a
    ''' member of the returned copy cannot change this field.
    ''' </summary>
    Public Property DefineTransform As Transform
        Get
            Return mDefineTransform
        End Get
        Set(ByVal value As Transform)
            mDefineTransform = value
        End Set
    End Property

    Private mBalancedMode As BalancedMode
    ''' <summary>
    ''' Holds BalancedBalanced when the constructor's BalancedMode argument is omitted.
    ''' </summary>
    Public Property BalancedMode As BalancedMode
        Get
            Return mBalancedMode
        End Get
        Set(value As BalancedMode)
            mBalancedMode = value
        End Set
    End Property

#End Region
End Structure
