Imports Microsoft.VisualBasic.CallType

Imports Ivi.Visa.Interop

''' <summary>
''' Wraps one IVI VISA session: the constructors open it, each query writes a command and then reads
''' the reply, read failures become empty or default results, and write failures are raised as
''' exceptions.
''' </summary>
Public Class VISA

    Private iviResourceManager As ResourceManager
    Private iviObj As FormattedIO488
    ''' <summary>
    ''' Set only by the constructors and exposed through Connected; nothing later in this class
    ''' resets it.
    ''' </summary>
    Private openConnection As Boolean = False

    Public ReadOnly Property Connected As Boolean
        '* tells if connection to the device is present
        '-------------------------------------------------------------------------------------------------------------------------------------
        Get
            Return openConnection
        End Get
    End Property

    ''' <summary>
    ''' Opens resourceName with a fixed 2-second open timeout, then sets the I/O timeout from
    ''' timeout given in seconds, so the default of 10 becomes 10000 ms.
    ''' </summary>
    Sub New(resourceName As String, Optional timeout As Integer = 10, Optional iviTimeout As Integer = 2)
        '* sets up a VISA connection to the device
        '-------------------------------------------------------------------------------------------------------------------------------------
        iviResourceManager = New ResourceManager
        iviObj = New FormattedIO488
        ' The open timeout is in milliseconds, so 2 * 1000 limits the wait for a missing device to
        ' 2 seconds, apart from the later I/O timeout.
        Dim openTimeout = 2 * 1000
        Dim deviceExists As Boolean = Open(resourceName, openTimeout)
        If deviceExists = True Then
            '* increase the visa default timeout from 2 seconds to 10 seconds in case of long setup times
            iviObj.IO.Timeout = timeout * 1000
            openConnection = True
        Else
            openConnection = False
        End If
    End Sub

    ''' <summary>
    ''' Builds a GPIB resource name, then follows the same open-and-set-timeout steps as the
    ''' resource-name constructor.
    ''' </summary>
    Sub New(GPIB_BoardID As Integer, GPIB_PrimaryAddress As Integer, Optional timeout As Integer = 10)
        '* sets up a GPIB connection to the device
        '-------------------------------------------------------------------------------------------------------------------------------------
        iviResourceManager = New ResourceManager
        iviObj = New FormattedIO488
        ' Board 0 and primary address 16 give "GPIB0::16::INSTR".
        Dim resourceName As String = "GPIB" & GPIB_BoardID & "::" & GPIB_PrimaryAddress & "::INSTR"
        Dim iviTimeOut = 2 * 1000
        Dim deviceExists As Boolean = Open(resourceName, iviTimeOut)
        If deviceExists = True Then
            '* Changed the command to open device from open-default to Open()
            '* Reason: Testing the code with two instruments, one of them in open state  
            '             and other in close state.
            '             Actual result: Open connecting with working device returns Connected as True
            '             Required Result: Open should return false if device is not connected.
            '              When it is OpenDefault() or Open(), was not able to see the difference because both were working.
            '              After calling Open(), able to see required results.
            '* increase the visa default timeout from 2 seconds to 10 seconds in case of long setup times
            '
            iviObj.IO.Timeout = timeout * 1000
            ' Connected is True only when Open succeeded, so callers can check it before sending
            ' anything.
            openConnection = True
        Else
            openConnection = False
        End If
    End Sub

    '* Object creation on IVI happens synchronously. So, the default time for timeout for ivi is reduced.
    Private Function Open(resourceName As String, Optional timeout As Integer = 2000) As Boolean
        '*It is required to separate the Obj and ResourceManager using Open method.
        '*Open() will throw an exception in case there is no device associated with address, it is required to catch and return the value.
        '----------------------------------------------------------------------------------------------------------------------------
        Try
            ' Any failure to open, including no device at the address, is caught here and reported
            ' as False, so no exception escapes the constructor.
            iviObj.IO = iviResourceManager.Open(resourceName, AccessMode.NO_LOCK, timeout, "")
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Any read error, including a timeout, yields String.Empty, so an empty reply and a failed
    ''' read look the same to callers.
    ''' </summary>
    Public Overridable Function ReadString() As String
        '* reads a single string which should terminate by LF
        '----------------------------------------------------------------------------------------
        Try
            Return iviObj.ReadString()
        Catch
            Return String.Empty
        End Try
    End Function

    Public Overridable Function ReadList(Optional separator As String = ",") As Double()
        '* reads a whole list until the newline character
        '----------------------------------------------------------------------------------------
        Try
            ' The driver parses the ASCII reply into an Object array, and each element is then
            ' converted to Double, so a reply "1.5,2,3" gives {1.5, 2.0, 3.0}.
            Dim trace As Object() = iviObj.ReadList(IEEEASCIIType.ASCIIType_Any, separator)
            Dim result = New Double(trace.Length - 1) {}
            For i As Integer = 0 To trace.Length - 1
                result(i) = CType(trace(i), Double)
            Next
            Return result
        Catch
            ' A read error or an element that cannot convert to Double returns Nothing, so callers
            ' must check for Nothing before using the array.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads an IEEE 488.2 binary block: 32-bit formats are read as Single or Integer, as the format
    ''' gives, and widened to Double, and any other format is read directly as Double; any failure
    ''' returns Nothing.
    ''' </summary>
    Public Overridable Function ReadBinary(Optional format As IEEEBinaryType = IEEEBinaryType.BinaryType_R4) As Double()
        '* format may be BinaryType_R4 or BinaryType_R8 for 32-bit or 64-bit floating point values
        '-------------------------------------------------------------------------------------------------
        Try
            If format = IEEEBinaryType.BinaryType_I4 OrElse format = IEEEBinaryType.BinaryType_R4 Then
                Dim trace As Object = iviObj.ReadIEEEBlock(format, False, True)
                Dim result = New Double(trace.Length - 1) {}
                For j As Integer = 0 To trace.Length - 1
                    result(j) = trace(j)
                Next j
                Return result
            Else
                Dim trace As Double() = iviObj.ReadIEEEBlock(format, True, True)
                Dim result = New Double(trace.Length - 1) {}
                For j As Integer = 0 To trace.Length - 1
                    result(j) = trace(j)
                Next j
                Return result
            End If
        Catch
            Return Nothing
        End Try
    End Function

    Public Overridable Function ReadDouble() As Double
        '* reads a single double value
        '-----------------------------------------------------------------------------------------------------------------------
        Try
            ' ReadNumber parses one ASCII number of any notation, the result is converted with
            ' CDbl, and any failure returns 0.0.
            Return CDbl(iviObj.ReadNumber(IEEEASCIIType.ASCIIType_Any, True))
        Catch
            Return 0.0
        End Try
    End Function

    '* Reason: Writing code was handled by IVI. If there is a failure to write
    '*             exception, Application should handle and communicate it to UI.
    '* Changelist: Error was handled and communicated to User
    Public Overridable Sub Write(command As String)
        '* writes a command to the calling device
        '-----------------------------------------------------------------------------------------------------------
        Try
            ' Passing True sends the command with the END flag, which ends the message.
            iviObj.WriteString(command, True)
        Catch exceptionInfo As Exception
            ' The new exception text carries the driver's message and the failing command, split
            ' by CR LF, so the user interface can show what was sent and why it failed.
            Throw New Exception("Unable to write to the instrument. " & vbCr & vbLf & exceptionInfo.Message & vbCr & vbLf & command)
        End Try
    End Sub

    ''' <summary>
    ''' Write runs first and throws on failure, so a read is attempted only after a successful send;
    ''' the read then applies ReadString's empty-string fallback.
    ''' </summary>
    Public Overridable Function QueryString(command As String) As String
        '* writes a command and reads back a string
        '-----------------------------------------------------------------------------------------------------------------------------
        Write(command)
        Return ReadString()
    End Function

    ''' <summary>
    ''' Follows the same write-then-read order as QueryString, with ReadList's Nothing fallback for
    ''' a failed or unparsable reply.
    ''' </summary>
    Public Overridable Function QueryList(command As String, Optional separator As String = ",") As Double()
        '* writes a command and reads back a list of values
        '---------------------------------------------------------------------------------------------------------------------------------------
        Write(command)
        Return ReadList(separator)
    End Function

    ''' <summary>
    ''' Follows the same write-then-read order, for a binary block whose element width is chosen by
    ''' format.
    ''' </summary>
    Public Overridable Function QueryBinary(command As String, Optional format As IEEEBinaryType = IEEEBinaryType.BinaryType_R4) As Double()
        '* writes a command and reads back a binary array of values
        '--------------------------------------------------------------------------------------------------------------------------------
        Write(command)
        Return ReadBinary(format)
    End Function

    ''' <summary>
    ''' Follows the same write-then-read order, with ReadDouble's 0.0 fallback.
    ''' </summary>
    Public Overridable Function QueryDouble(command As String) As Double
        '* writes a command and reads back a double value
        '-------------------------------------------------------------------------------------------------------------------------
        Write(command)
        Return ReadDouble()
    End Function

    Public Overridable Sub Clear()
        '* flushes the VISA connection
        '-------------------------------------------------------------------
        Try
            ' Buffered input is discarded and pending output flushed before the device clear, so
            ' no stale reply is left to read after it; any error in these three steps is ignored.
            iviObj.FlushRead()
            iviObj.FlushWrite(True)
            iviObj.IO.Clear()
        Catch
        End Try
    End Sub
End Class
