Imports System.Net.Sockets

Namespace InstrumentClassLibrary
Public Class InstrumentConnection

    ''' <summary>
    ''' Holds the connection made by whichever of Initialize or Intialize ran last; until one of
    ''' them runs it is Nothing, so Close, Status and DeviceName depend on that call coming first.
    ''' </summary>
    Private myDevice As VISA

    Sub New()
    End Sub

    ''' <summary>
    ''' Opens the instrument by VISA resource name, with the I/O timeout given in seconds, and
    ''' returns 0 when the connection opened and -1 when it did not; the object is kept in either
    ''' case.
    ''' </summary>
    Public Function Initialize(ByVal deviceName As String, ByVal timeout As Integer) As Integer
        myDevice = New VISA(deviceName, timeout)
        If myDevice.Connected = False Then
            Return -1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Gives the same result codes as Initialize, but builds the resource from GPIB board and
    ''' address and fixes the I/O timeout at 10 seconds.
    ''' </summary>
    Public Function Intialize(ByVal gpibBoardId As Integer, ByVal gpibAddress As Integer) As Integer
        myDevice = New VISA(gpibBoardId, gpibAddress, 10)
        If myDevice.Connected = False Then
            Return -1
        Else
            Return 0
        End If
    End Function

    Public Sub Close()
        '* make it back to local control
        '-----------------------------
        Try
            myDevice.Clear()
        Catch ex As Exception
            MsgBox(ex)
        End Try
    End Sub

    Public ReadOnly Property Status As String
        Get
            ' Sends the IEEE 488.2 identification query; a failed read comes back as an empty
            ' string, while a failed write throws.
            Return myDevice.QueryString("*IDN?")
        End Get
    End Property

    Public ReadOnly Property DeviceName As VISA
        Get
            Return myDevice
        End Get
    End Property

    Public Function LoadInstrument(InstrumentName As String, timeOut As Int32) As String
        If InstrumentName = "Instrument" Then
            Dim instrument As Object = New VISA(InstrumentName, timeOut)
        End If
        Return "NoError"
    End Function

End Class
End Namespace
