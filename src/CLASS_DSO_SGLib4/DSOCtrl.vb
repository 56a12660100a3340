Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Text

Namespace Global.CLASS_DSO_SGLib4

    ''' <summary>
    ''' One capture: samples in volts (Wf) and raw (Wi); Wfs and Wis are kept for the callers.
    ''' </summary>
    Public Structure DSOWaves
        Public Wf() As Single
        Public Wi() As Short
        Public Wfs() As Single
        Public Wis() As Short
    End Structure

    ''' <summary>
    ''' The oscilloscope link: text commands ending in LF, replies one line each, and a waveform as
    ''' a block "#", a digit n, n digits of byte count, then signed 8-bit samples, 25 to a division.
    ''' </summary>
    Public Class DSOCtrl
        Public idn As String
        Public TimepDiv As Double
        Public TrigDelay As String
        Public WaveLength As Integer
        Public DeltaX As Double
        ''' <summary>
        ''' Volts per division, offset and trace state of CH1-CH8, indexed 0-7.
        ''' </summary>
        Public vdiv(7) As Double
        Public voffset(7) As Double
        Public traonoff(7) As String

        Private ReadOnly serial As SerialPort
        Private client As TcpClient
        Private link As Stream
        Private failure As Exception

        ''' <summary>
        ''' Over TCP to address:port when an address is given, else over serialPort as COM&lt;port&gt;
        ''' at baud. A connection that fails shows on the first command.
        ''' </summary>
        Public Sub New(ByVal serialPort As SerialPort, ByVal address As String, ByVal port As Integer, ByVal baud As Integer)
            serial = serialPort
            Try
                If address <> "" Then
                    client = New TcpClient()
                    If Not client.ConnectAsync(address, port).Wait(3000) Then Throw New TimeoutException(address)
                    client.ReceiveTimeout = 5000
                    link = client.GetStream()
                Else
                    If serial.IsOpen Then serial.Close()
                    serial.PortName = "COM" & port
                    serial.BaudRate = baud
                    serial.ReadTimeout = 5000
                    serial.Open()
                    link = serial.BaseStream
                End If
            Catch ex As Exception
                failure = ex
            End Try
        End Sub

        Public Sub SendToDSO(ByVal command As String)
            If failure IsNot Nothing Then Throw New IOException("No connection to the oscilloscope.", failure)
            Dim data As Byte() = Encoding.ASCII.GetBytes(command & vbLf)
            link.Write(data, 0, data.Length)
        End Sub

        ''' <summary>
        ''' The reply to command, at most maxLength characters.
        ''' </summary>
        Public Function GetResp(ByVal command As String, ByVal maxLength As Integer) As String
            SendToDSO(command)
            Dim reply As String = ReadLine()
            Return If(reply.Length > maxLength, reply.Substring(0, maxLength), reply)
        End Function

        ''' <summary>
        ''' Reads channel ch's volts per division, offset and samples (in volts into wave.Wf); model
        ''' 0 is the DS54/55/56** entry (channels CH1..), 1 the DS8*000 entry (channels C1..).
        ''' Returns how many samples were read, at most max.
        ''' </summary>
        Public Function Get_Wave(ByVal model As Integer, ByVal ch As Integer, ByRef wave As DSOWaves, ByVal max As Integer) As Integer
            Dim channel As String = If(model = 0, "CH", "C") & (ch + 1)
            vdiv(ch) = Val(GetResp(channel & ":VDIV?", 256))
            voffset(ch) = Val(GetResp(channel & ":OFST?", 256))
            SendToDSO(channel & ":WF?")
            Do
            Loop Until ReadByte() = AscW("#")
            Dim digits As Integer = ReadByte() - AscW("0")
            Dim samples As Byte() = ReadBytes(CInt(Encoding.ASCII.GetString(ReadBytes(digits))))
            ReadLine()
            Dim count As Integer = Math.Min(samples.Length, Math.Min(max, wave.Wf.Length))
            For i As Integer = 0 To count - 1
                Dim raw As Integer = samples(i)
                If raw > 127 Then raw -= 256
                wave.Wf(i) = CSng(raw / 25 * vdiv(ch) - voffset(ch))
            Next
            Return count
        End Function

        Public Sub Close()
            If client IsNot Nothing Then client.Close()
            If serial.IsOpen Then serial.Close()
        End Sub

        Private Function ReadByte() As Integer
            Dim b As Integer = link.ReadByte()
            If b < 0 Then Throw New IOException("The oscilloscope closed the connection.")
            Return b
        End Function

        Private Function ReadBytes(ByVal count As Integer) As Byte()
            Dim data(count - 1) As Byte
            Dim done As Integer = 0
            While done < count
                Dim n As Integer = link.Read(data, done, count - done)
                If n = 0 Then Throw New IOException("The oscilloscope closed the connection.")
                done += n
            End While
            Return data
        End Function

        Private Function ReadLine() As String
            Dim text As New StringBuilder()
            Do
                Dim b As Integer = ReadByte()
                If b = 10 Then Exit Do
                If b <> 13 Then text.Append(ChrW(b))
            Loop
            Return text.ToString()
        End Function
    End Class

End Namespace
