''' <summary>
''' A uniform X axis: the first value and the step between points, in the given units.
''' </summary>
Public Class XData

    Private mUnits As String
    Private mStart As Double
    Private mDelta As Double

    Public Sub New(units As String, start As Double, delta As Double)
        mUnits = units
        mStart = start
        mDelta = delta
    End Sub

    Public ReadOnly Property Start As Double
        Get
            Return mStart
        End Get
    End Property

    Public ReadOnly Property Delta As Double
        Get
            Return mDelta
        End Get
    End Property

End Class

''' <summary>
''' Named Y values: a primary array and, for complex data, a secondary array. The arrays are kept
''' by reference, so writing into primaryData or secondaryData changes the waveform.
''' </summary>
Public Class YData

    Private mName As String
    Private mPrimaryUnits As String
    Private mPrimaryData As Double()
    Private mSecondaryUnits As String
    Private mSecondaryData As Double()

    ''' <summary>
    ''' Without secondary data the waveform is real; secondaryData is then Nothing.
    ''' </summary>
    Public Sub New(name As String, primaryUnits As String, primaryData As Double(), Optional secondaryUnits As String = "", Optional secondaryData As Double() = Nothing)
        mName = name
        mPrimaryUnits = primaryUnits
        mPrimaryData = primaryData
        mSecondaryUnits = secondaryUnits
        mSecondaryData = secondaryData
    End Sub

    Friend ReadOnly Property Name As String
        Get
            Return mName
        End Get
    End Property

    Friend ReadOnly Property PrimaryUnits As String
        Get
            Return mPrimaryUnits
        End Get
    End Property

    Friend ReadOnly Property SecondaryUnits As String
        Get
            Return mSecondaryUnits
        End Get
    End Property

    Public ReadOnly Property primaryData As Double()
        Get
            Return mPrimaryData
        End Get
    End Property

    Public ReadOnly Property secondaryData As Double()
        Get
            Return mSecondaryData
        End Get
    End Property

End Class

''' <summary>
''' Y data over a uniform X axis. A waveform made with New() has neither and no points.
''' </summary>
Public Class Waveform

    Private mX As XData
    Private mY As YData

    Public Sub New()
    End Sub

    Public Sub New(x As XData, y As YData)
        mX = x
        mY = y
    End Sub

    Public ReadOnly Property X As XData
        Get
            Return mX
        End Get
    End Property

    Public ReadOnly Property Y As YData
        Get
            Return mY
        End Get
    End Property

    Public ReadOnly Property NumberPoints As Integer
        Get
            If mY Is Nothing OrElse mY.primaryData Is Nothing Then Return 0
            Return mY.primaryData.Length
        End Get
    End Property

    ''' <summary>
    ''' The primary value at a point.
    ''' </summary>
    Default Public ReadOnly Property Item(index As Integer) As Double
        Get
            Return mY.primaryData(index)
        End Get
    End Property

    ''' <summary>
    ''' Point by point difference of both data arrays, on the X axis of a; the secondary array is
    ''' kept only when both have one.
    ''' </summary>
    Public Shared Operator -(a As Waveform, b As Waveform) As Waveform
        Return Combine(a, b.Y.primaryData, b.Y.secondaryData, -1)
    End Operator

    ''' <summary>
    ''' Both data arrays multiplied by a number, on the same X axis.
    ''' </summary>
    Public Shared Operator *(a As Waveform, factor As Double) As Waveform
        Return Combine(a, Nothing, Nothing, factor)
    End Operator

    ''' <summary>
    ''' With other arrays: a + factor * other; without: factor * a.
    ''' </summary>
    Private Shared Function Combine(a As Waveform, otherPrimary As Double(), otherSecondary As Double(), factor As Double) As Waveform
        Dim primary = Apply(a.Y.primaryData, otherPrimary, factor)
        Dim secondary As Double() = Nothing
        If a.Y.secondaryData IsNot Nothing AndAlso (otherPrimary Is Nothing OrElse otherSecondary IsNot Nothing) Then
            secondary = Apply(a.Y.secondaryData, otherSecondary, factor)
        End If
        Return New Waveform(a.X, New YData(a.Y.Name, a.Y.PrimaryUnits, primary, a.Y.SecondaryUnits, secondary))
    End Function

    Private Shared Function Apply(values As Double(), other As Double(), factor As Double) As Double()
        Dim output(values.Length - 1) As Double
        For i As Integer = 0 To values.Length - 1
            If other Is Nothing Then output(i) = factor * values(i) Else output(i) = values(i) + factor * other(i)
        Next
        Return output
    End Function

End Class
