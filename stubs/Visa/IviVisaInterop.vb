' Stands in for the VISA COM library Ivi.Visa.Interop (ResourceManager, FormattedIO488 and its
' enums), which is not served here. TCPIP[n]::<host>::<port>::SOCKET resources are real TCP
' connections carrying LF-terminated messages; GPIB and every other bus fail to open, as they do
' with no instrument attached.

Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Ivi.Visa.Interop

    Public Enum AccessMode
        NO_LOCK = 0
    End Enum

    Public Enum IEEEASCIIType
        ASCIIType_Any = 0
    End Enum

    Public Enum IEEEBinaryType
        BinaryType_I4 = 3
        BinaryType_R4 = 4
        BinaryType_R8 = 5
    End Enum

    ''' <summary>
    ''' An open session: Timeout (ms) bounds every read, Clear discards what has been received and
    ''' not yet read.
    ''' </summary>
    Public Interface IMessage
        Property Timeout As Integer
        Sub Clear()
    End Interface

    Public Class ResourceManager

        ''' <summary>
        ''' Connects to a TCPIP SOCKET resource within openTimeout milliseconds; any other
        ''' resource, or a connection that cannot be made in time, throws.
        ''' </summary>
        Public Function Open(resourceName As String, mode As AccessMode, openTimeout As Integer, optionString As String) As IMessage
            Dim match = Regex.Match(resourceName.Trim(), "^TCPIP\d*::([^:]+)::(\d+)::SOCKET$", RegexOptions.IgnoreCase)
            If Not match.Success Then
                Throw New COMException("VI_ERROR_RSRC_NFOUND: " & resourceName)
            End If
            Dim client As New TcpClient()
            Try
                Dim connecting = client.ConnectAsync(match.Groups(1).Value, CInt(match.Groups(2).Value))
                If Not connecting.Wait(openTimeout) Then Throw New TimeoutException()
            Catch ex As Exception
                client.Close()
                Throw New COMException("VI_ERROR_RSRC_NFOUND: " & resourceName & " " & ex.Message)
            End Try
            client.NoDelay = True
            Return New SocketSession(client)
        End Function

    End Class

    ''' <summary>
    ''' One TCP connection with its own buffer of received bytes.
    ''' </summary>
    Friend Class SocketSession
        Implements IMessage

        Private ReadOnly client As TcpClient
        Private ReadOnly received As New List(Of Byte)
        Private position As Integer

        Public Property Timeout As Integer = 2000 Implements IMessage.Timeout

        Sub New(client As TcpClient)
            Me.client = client
        End Sub

        Public Sub Clear() Implements IMessage.Clear
            Discard()
            Dim buffer(4095) As Byte
            While client.Client.Available > 0
                client.Client.Receive(buffer)
            End While
        End Sub

        Public Sub Discard()
            received.Clear()
            position = 0
        End Sub

        Public Sub Send(data As String)
            client.Client.Send(Encoding.GetEncoding(28591).GetBytes(data))
        End Sub

        ''' <summary>
        ''' Next received byte, waiting at most Timeout ms for it.
        ''' </summary>
        Public Function ReadByte() As Byte
            If position >= received.Count Then
                Discard()
                If Not client.Client.Poll(Math.Max(Timeout, 1) * 1000, SelectMode.SelectRead) Then
                    Throw New COMException("VI_ERROR_TMO: Timeout expired before operation completed.")
                End If
                Dim buffer(65535) As Byte
                Dim count = client.Client.Receive(buffer)
                If count = 0 Then Throw New COMException("VI_ERROR_CONN_LOST: The connection was closed.")
                received.AddRange(buffer.Take(count))
            End If
            position += 1
            Return received(position - 1)
        End Function

        ''' <summary>
        ''' Reads up to and including the next LF.
        ''' </summary>
        Public Function ReadLine() As String
            Dim text As New StringBuilder()
            Dim c As Char
            Do
                c = ChrW(ReadByte())
                text.Append(c)
            Loop Until c = vbLf
            Return text.ToString()
        End Function

    End Class

    ''' <summary>
    ''' Formatted I/O on the session set in IO: messages go out at once (so FlushWrite has nothing
    ''' left to send), replies are read from the session's buffer.
    ''' </summary>
    Public Class FormattedIO488

        Public Property IO As IMessage

        Private ReadOnly Property Session As SocketSession
            Get
                Return DirectCast(IO, SocketSession)
            End Get
        End Property

        Public Sub WriteString(data As String, Optional flushAndEND As Boolean = True)
            If flushAndEND AndAlso Not data.EndsWith(vbLf) Then data &= vbLf
            Session.Send(data)
        End Sub

        ''' <summary>
        ''' One reply line with its LF kept.
        ''' </summary>
        Public Function ReadString() As String
            Return Session.ReadLine()
        End Function

        ''' <summary>
        ''' One reply line split at any of the separator characters, each field a Double.
        ''' </summary>
        Public Function ReadList(Optional type As IEEEASCIIType = IEEEASCIIType.ASCIIType_Any, Optional listSeparator As String = ",;") As Object
            Dim fields = Session.ReadLine().TrimEnd(vbLf(0), vbCr(0)).Split(listSeparator.ToCharArray())
            Return fields.Select(Function(f) CObj(Double.Parse(f, Globalization.CultureInfo.InvariantCulture))).ToArray()
        End Function

        Public Function ReadNumber(Optional type As IEEEASCIIType = IEEEASCIIType.ASCIIType_Any, Optional flushToEND As Boolean = True) As Object
            Dim field = Session.ReadLine().Split(","c, ";"c)(0)
            Return Double.Parse(field, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Reads a definite-length block #&lt;d&gt;&lt;length&gt;&lt;bytes&gt; of big-endian values
        ''' (Single, Double or Integer array by type), then the rest of the message up to its LF.
        ''' </summary>
        Public Function ReadIEEEBlock(type As IEEEBinaryType, Optional seekToBlock As Boolean = False, Optional flushToEND As Boolean = True) As Object
            Dim first = Session.ReadByte()
            While seekToBlock AndAlso first <> AscW("#"c)
                first = Session.ReadByte()
            End While
            If first <> AscW("#"c) Then Throw New COMException("VI_ERROR_NSUP_FMT: no IEEE 488.2 block")
            Dim digits = Session.ReadByte() - 48
            If digits < 1 OrElse digits > 9 Then Throw New COMException("VI_ERROR_NSUP_FMT: not a definite-length block")
            Dim length = 0
            For d = 1 To digits
                length = length * 10 + Session.ReadByte() - 48
            Next
            Dim bytes(length - 1) As Byte
            For b = 0 To length - 1
                bytes(b) = Session.ReadByte()
            Next
            If flushToEND Then
                While Session.ReadByte() <> 10
                End While
            End If
            Dim size = If(type = IEEEBinaryType.BinaryType_R8, 8, 4)
            Dim count = length \ size
            If BitConverter.IsLittleEndian Then
                For v = 0 To count - 1
                    Array.Reverse(bytes, v * size, size)
                Next
            End If
            Select Case type
                Case IEEEBinaryType.BinaryType_R8
                    Return Enumerable.Range(0, count).Select(Function(v) BitConverter.ToDouble(bytes, v * 8)).ToArray()
                Case IEEEBinaryType.BinaryType_R4
                    Return Enumerable.Range(0, count).Select(Function(v) BitConverter.ToSingle(bytes, v * 4)).ToArray()
                Case Else
                    Return Enumerable.Range(0, count).Select(Function(v) BitConverter.ToInt32(bytes, v * 4)).ToArray()
            End Select
        End Function

        Public Sub FlushRead()
            Session.Discard()
        End Sub

        Public Sub FlushWrite(Optional sendEND As Boolean = True)
        End Sub

    End Class

End Namespace
