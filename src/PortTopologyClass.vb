''' <summary>
''' Records which port numbers form the positive and negative sides of two balanced ports; nothing
''' checks that the numbers differ or are in range, and New with no arguments leaves all four at 0.
''' </summary>
Public Structure BalBalPortTopology

    ''' <summary>
    ''' The arguments come as 1+, 1-, 2+, 2-, so New BalBalPortTopology(1, 3, 2, 4) gives
    ''' Port1Positive 1, Port1Negative 3, Port2Positive 2 and Port2Negative 4.
    ''' </summary>
    Sub New(Port1Positive As Integer, Port1Negative As Integer, Port2Positive As Integer, Port2Negative As Integer)
        mPort1Positive = Port1Positive
        mPort2Positive = Port2Positive
        mPort1Negative = Port1Negative
        mPort2Negative = Port2Negative

    End Sub

    Private mPort1Positive As Integer
    Public Property Port1Positive As Integer
        Get
            Return mPort1Positive
        End Get
        Set(value As Integer)
            mPort1Positive = value
        End Set
    End Property

    Private mPort2Positive As Integer
    Public Property Port2Positive As Integer
        Get
            Return mPort2Positive
        End Get
        Set(value As Integer)
            mPort2Positive = value
        End Set
    End Property

    Private mPort1Negative As Integer
    Public Property Port1Negative As Integer
        Get
            Return mPort1Negative
        End Get
        Set(value As Integer)
            mPort1Negative = value
        End Set
    End Property

    Private mPort2Negative As Integer
    Public Property Port2Negative As Integer
        Get
            Return mPort2Negative
        End Get
        Set(value As Integer)
            mPort2Negative = value
        End Set
    End Property


End Structure

''' <summary>
''' Records one single-ended port number plus the positive and negative port numbers of one balanced
''' port; like the other topology structures it is copied on assignment and checks nothing.
''' </summary>
Public Structure SEBalPortTopology

    ''' <summary>
    ''' New SEBalPortTopology(1, 2, 3) sets SinglePort1 to 1, BalPort2Positive to 2 and
    ''' BalPort2Negative to 3.
    ''' </summary>
    Sub New(SinglePort1 As Integer, BalPort2Positive As Integer, BalPort2Negative As Integer)
        mSinglePort1 = SinglePort1
        mBalPort2Positive = BalPort2Positive
        mBalPort2Negative = BalPort2Negative

    End Sub

    Private mSinglePort1 As Integer
    Public Property SinglePort1 As Integer
        Get
            Return mSinglePort1
        End Get
        Set(value As Integer)
            mSinglePort1 = value
        End Set
    End Property

    Private mBalPort2Positive As Integer
    Public Property BalPort2Positive As Integer
        Get
            Return mBalPort2Positive
        End Get
        Set(value As Integer)
            mBalPort2Positive = value
        End Set
    End Property

    Private mBalPort2Negative As Integer
    Public Property BalPort2Negative As Integer
        Get
            Return mBalPort2Negative
        End Get
        Set(value As Integer)
            mBalPort2Negative = value
        End Set
    End Property

End Structure

''' <summary>
''' Extends the single-ended-plus-balanced layout with a second single-ended port, with the balanced
''' pair held as port 3.
''' </summary>
Public Structure SESEBalPortTopology

    ''' <summary>
    ''' The arguments map in the order they are declared, so New SESEBalPortTopology(1, 2, 3, 4)
    ''' gives SinglePort1 1, SinglePort2 2, BalPort3Positive 3 and BalPort3Negative 4.
    ''' </summary>
    Sub New(SinglePort1 As Integer, SinglePort2 As Integer, BalPort3Positive As Integer, BalPort3Negative As Integer)
        mSinglePort1 = SinglePort1
        mSinglePort2 = SinglePort2
        mBalPort3Positive = BalPort3Positive
        mBalPort3Negative = BalPort3Negative

    End Sub

    Private mSinglePort1 As Integer
    Public Property SinglePort1 As Integer
        Get
            Return mSinglePort1
        End Get
        Set(value As Integer)
            mSinglePort1 = value
        End Set
    End Property

    Private mSinglePort2 As Integer
    Public Property SinglePort2 As Integer
        Get
            Return mSinglePort2
        End Get
        Set(value As Integer)
            mSinglePort2 = value
        End Set
    End Property

    Private mBalPort3Positive As Integer
    Public Property BalPort3Positive As Integer
        Get
            Return mBalPort3Positive
        End Get
        Set(value As Integer)
            mBalPort3Positive = value
        End Set
    End Property

    Private mBalPort3Negative As Integer
    Public Property BalPort3Negative As Integer
        Get
            Return mBalPort3Negative
        End Get
        Set(value As Integer)
            mBalPort3Negative = value
        End Set
    End Property

End Structure
