' Stand-in for the VISA COM library Ivi.Visa.Interop, which no registry here serves and which needs
' COM: only the members SG42ArbEditorS calls. A session is a TCP connection to port 5025 of the
' instrument; each write and each reply travels as one message (a 4-byte big-endian length, then
' its bytes), so a binary block such as WVDT's passes intact without a length of its own.
Imports System.Net.Sockets
Imports System.Text

Namespace Ivi.Visa.Interop

    Public Enum AccessMode
        NO_LOCK = 0
    End Enum

    Public Interface IMessage
        Property SendEndEnabled As Boolean
        Property TerminationCharacterEnabled As Boolean
        Property Timeout As Integer
        Sub WriteString(data As String)
        Function ReadString(count As Integer) As String
        Sub Write(data As Byte(), count As Integer)
        Function Read(count As Integer) As Byte()
        Sub Close()
    End Interface

    Public Class ResourceManager
        Public Const Port As Integer = 5025

        ''' <summary>
        ''' TCPIP0::address::INSTR connects to that address; USB and GPIB resources, buses this
        ''' machine lacks, reach the instrument stand-in on the loopback. An instrument that cannot
        ''' be reached within openTimeout (ms) raises an error.
        ''' </summary>
        Public Function Open(resourceName As String, mode As AccessMode, openTimeout As Integer, optionString As String) As IMessage
            Dim parts As String() = resourceName.Split(New String() {"::"}, StringSplitOptions.None)
            Dim bus As String = parts(0).ToUpperInvariant()
            If bus.StartsWith("TCPIP") AndAlso parts.Length > 1 Then
                Return New MessageSession(parts(1), openTimeout)
            ElseIf bus.StartsWith("USB") OrElse bus.StartsWith("GPIB") Then
                Return New MessageSession("127.0.0.1", openTimeout)
            End If
            Throw New ArgumentException("VISA resource not found: " & resourceName)
        End Function
    End Class

    Friend Class MessageSession
        Implements IMessage

        Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
        Private ReadOnly client As New TcpClient()
        Private ReadOnly stream As NetworkStream
        Private pending As Byte() = {}

        Public Property SendEndEnabled As Boolean Implements IMessage.SendEndEnabled
        Public Property TerminationCharacterEnabled As Boolean = True Implements IMessage.TerminationCharacterEnabled

        Public Sub New(host As String, openTimeout As Integer)
            If Not client.ConnectAsync(host, ResourceManager.Port).Wait(openTimeout) Then
                client.Close()
                Throw New TimeoutException("VISA open timed out: " & host)
            End If
            stream = client.GetStream()
            Timeout = 2000
        End Sub

        Public Property Timeout As Integer Implements IMessage.Timeout
            Get
                Return client.ReceiveTimeout
            End Get
            Set(value As Integer)
                client.ReceiveTimeout = value
                client.SendTimeout = value
            End Set
        End Property

        Public Sub WriteString(data As String) Implements IMessage.WriteString
            Dim bytes As Byte() = Latin1.GetBytes(data)
            Write(bytes, bytes.Length)
        End Sub

        Public Sub Write(data As Byte(), count As Integer) Implements IMessage.Write
            Dim header As Byte() = BitConverter.GetBytes(Net.IPAddress.HostToNetworkOrder(count))
            stream.Write(header, 0, 4)
            stream.Write(data, 0, count)
        End Sub

        Public Function ReadString(count As Integer) As String Implements IMessage.ReadString
            Return Latin1.GetString(Read(count))
        End Function

        ''' <summary>
        ''' Up to count bytes of the instrument's reply; what is left stays for the next read.
        ''' </summary>
        Public Function Read(count As Integer) As Byte() Implements IMessage.Read
            If pending.Length = 0 Then pending = Receive(Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt32(Receive(4), 0)))
            Dim part(Math.Min(count, pending.Length) - 1) As Byte
            Array.Copy(pending, part, part.Length)
            Dim rest(pending.Length - part.Length - 1) As Byte
            Array.Copy(pending, part.Length, rest, 0, rest.Length)
            pending = rest
            Return part
        End Function

        Private Function Receive(count As Integer) As Byte()
            Dim data(count - 1) As Byte
            Dim done As Integer = 0
            While done < count
                Dim n As Integer = stream.Read(data, done, count - done)
                If n = 0 Then Throw New IO.IOException("The instrument closed the connection.")
                done += n
            End While
            Return data
        End Function

        Public Sub Close() Implements IMessage.Close
            client.Close()
        End Sub
    End Class

End Namespace
