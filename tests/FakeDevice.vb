Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' A small telnet device on 127.0.0.1: it reads the client's opening 3 bytes, sends its option
''' requests and waits for replyLength more bytes, then sends each prompt once the client has sent
''' one more line, and records every byte it receives until the client closes.
''' </summary>
Public Class FakeDevice
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly Data As New MemoryStream
    Private ReadOnly Worker As Task

    Public Sub New(ByVal negotiation As Byte(), ByVal replyLength As Integer, ByVal ParamArray prompts As String())
        Listener.Start()
        Worker = Task.Run(Sub() Serve(negotiation, replyLength, prompts))
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Every byte the client sent, once it has closed the connection.</summary>
    Public Function ReceivedText() As String
        Worker.Wait(20000)
        Listener.Stop()
        Return Encoding.Latin1.GetString(Data.ToArray())
    End Function

    Private Sub Serve(ByVal negotiation As Byte(), ByVal replyLength As Integer, ByVal prompts As String())
        Using client As TcpClient = Listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
            stream.ReadTimeout = 15000
            ReadUntil(stream, Function() Data.Length >= 3)
            stream.Write(negotiation, 0, negotiation.Length)
            ReadUntil(stream, Function() Data.Length >= 3 + replyLength)
            For i As Integer = 0 To prompts.Length - 1
                Dim lines As Integer = i
                ReadUntil(stream, Function() Encoding.Latin1.GetString(Data.ToArray()).Split(vbCrLf).Length > lines)
                Dim bytes As Byte() = Encoding.ASCII.GetBytes(prompts(i))
                stream.Write(bytes, 0, bytes.Length)
            Next
            ReadUntil(stream, Function() False)
        End Using
    End Sub

    Private Sub ReadUntil(ByVal stream As NetworkStream, ByVal done As Func(Of Boolean))
        Dim buffer(1023) As Byte
        While Not done()
            Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
            If count = 0 Then Return
            Data.Write(buffer, 0, count)
        End While
    End Sub
End Class
