' Stand-in for the MQTTnet 4 client library, which is not served for net48 here: a small MQTT 3.1.1
' client over TCP (port 1883) with only the members this project calls. Connect, subscribe, publish
' and receive at QoS 0, disconnect; no TLS, no QoS 1/2 flows.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports MQTTnet.Client
Imports MQTTnet.Protocol

Namespace MQTTnet
    Public Class MqttFactory
        Public Function CreateMqttClient() As IMqttClient
            Return New MqttClient()
        End Function
    End Class

    Public Class MqttApplicationMessage
        Public Property Topic As String
        Public Property Payload As Byte()
    End Class

    Public Class MqttApplicationMessageBuilder
        Private ReadOnly _message As New MqttApplicationMessage

        Public Function WithTopic(topic As String) As MqttApplicationMessageBuilder
            _message.Topic = topic
            Return Me
        End Function

        Public Function WithPayload(payload As String) As MqttApplicationMessageBuilder
            _message.Payload = Encoding.UTF8.GetBytes(payload)
            Return Me
        End Function

        Public Function Build() As MqttApplicationMessage
            Return _message
        End Function
    End Class
End Namespace

Namespace MQTTnet.Protocol
    Public Enum MqttQualityOfServiceLevel
        ''' <summary>
        ''' Only AtMostOnce exists in this stub, while MQTTnet's enum also has AtLeastOnce and
        ''' ExactlyOnce.
        ''' </summary>
        AtMostOnce
    End Enum
End Namespace

Namespace MQTTnet.Client
    Public Interface IMqttClient
        Inherits IDisposable
        ReadOnly Property IsConnected As Boolean
        Event ApplicationMessageReceivedAsync(e As MqttApplicationMessageReceivedEventArgs)
        Function ConnectAsync(options As MqttClientOptions, cancellationToken As CancellationToken) As Task
        Function SubscribeAsync(options As MqttClientSubscribeOptions, cancellationToken As CancellationToken) As Task
        Function PublishAsync(message As MqttApplicationMessage, cancellationToken As CancellationToken) As Task
        Function DisconnectAsync() As Task
    End Interface

    Public Class MqttApplicationMessageReceivedEventArgs
        Public Property ApplicationMessage As MqttApplicationMessage
    End Class

    Public Class MqttClientOptions
        Public Property Server As String
        Public Property ClientId As String
    End Class

    Public Class MqttClientOptionsBuilder
        Private ReadOnly _options As New MqttClientOptions

        Public Function WithTcpServer(server As String) As MqttClientOptionsBuilder
            _options.Server = server
            Return Me
        End Function

        Public Function WithClientId(clientId As String) As MqttClientOptionsBuilder
            _options.ClientId = clientId
            Return Me
        End Function

        Public Function Build() As MqttClientOptions
            Return _options
        End Function
    End Class

    Public Class MqttClientSubscribeOptions
        Public Property Topic As String
        Public Property QualityOfServiceLevel As MqttQualityOfServiceLevel
    End Class

    Public Class MqttClientSubscribeOptionsBuilder
        Private ReadOnly _options As New MqttClientSubscribeOptions

        Public Function WithTopicFilter(topic As String, qualityOfServiceLevel As MqttQualityOfServiceLevel) As MqttClientSubscribeOptionsBuilder
            _options.Topic = topic
            _options.QualityOfServiceLevel = qualityOfServiceLevel
            Return Me
        End Function

        Public Function Build() As MqttClientSubscribeOptions
            Return _options
        End Function
    End Class

    Friend Class MqttClient
        Implements IMqttClient

        Private _tcp As TcpClient
        Private _stream As NetworkStream
        Private _subAck As TaskCompletionSource(Of Boolean)

        Public ReadOnly Property IsConnected As Boolean Implements IMqttClient.IsConnected
        Public Event ApplicationMessageReceivedAsync(e As MqttApplicationMessageReceivedEventArgs) Implements IMqttClient.ApplicationMessageReceivedAsync

        ''' <summary>
        ''' The cancellation token is ignored here, unlike MQTTnet, which honours it. The port is
        ''' always 1883.
        ''' </summary>
        Public Async Function ConnectAsync(options As MqttClientOptions, cancellationToken As CancellationToken) As Task Implements IMqttClient.ConnectAsync
            _tcp = New TcpClient()
            Await _tcp.ConnectAsync(options.Server, 1883)
            _stream = _tcp.GetStream()
            ' protocol name and level 4, clean session, no keep-alive
            Send(&H10, Utf8("MQTT"), {4, 2, 0, 0}, Utf8(options.ClientId))
            Dim connAck As Byte() = Await Task.Run(AddressOf ReadPacket)
            If connAck(0) <> &H20 OrElse connAck(2) <> 0 Then
                _tcp.Close()
                Throw New IOException("MQTT connection refused")
            End If
            _IsConnected = True
            Call New Thread(AddressOf Receive) With {.IsBackground = True}.Start()
        End Function

        Public Function SubscribeAsync(options As MqttClientSubscribeOptions, cancellationToken As CancellationToken) As Task Implements IMqttClient.SubscribeAsync
            _subAck = New TaskCompletionSource(Of Boolean)
            ' Every SUBSCRIBE carries packet identifier 1 in this stub. MQTTnet assigns a fresh
            ' identifier to each packet.
            Send(&H82, {0, 1}, Utf8(options.Topic), {CByte(options.QualityOfServiceLevel)})
            Return _subAck.Task
        End Function

        ''' <summary>
        ''' The task is already complete once the bytes are written, with no publish result.
        ''' MQTTnet's PublishAsync returns a Task(Of MqttClientPublishResult).
        ''' </summary>
        Public Function PublishAsync(message As MqttApplicationMessage, cancellationToken As CancellationToken) As Task Implements IMqttClient.PublishAsync
            Send(&H30, Utf8(message.Topic), message.Payload)
            Return Task.CompletedTask
        End Function

        Public Function DisconnectAsync() As Task Implements IMqttClient.DisconnectAsync
            Send(&HE0)
            _tcp.Close()
            Return Task.CompletedTask
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _tcp?.Close()
        End Sub

        Private Sub Receive()
            Try
                Do
                    Dim packet As Byte() = ReadPacket()
                    Select Case packet(0) And &HF0
                        Case &H30
                            Dim topicLength As Integer = packet(1) * 256 + packet(2)
                            Dim message As New MqttApplicationMessage With {
                                .Topic = Encoding.UTF8.GetString(packet, 3, topicLength),
                                .Payload = packet.Skip(3 + topicLength).ToArray()}
                            RaiseEvent ApplicationMessageReceivedAsync(New MqttApplicationMessageReceivedEventArgs With {.ApplicationMessage = message})
                        Case &H90
                            _subAck?.TrySetResult(True)
                    End Select
                Loop
            Catch ex As Exception
                _tcp.Close()
            Finally
                _IsConnected = False
                _subAck?.TrySetCanceled()
            End Try
        End Sub

        ' A packet: fixed header byte, remaining length (7 bits a byte), then the parts.
        Private Sub Send(header As Byte, ParamArray parts As Byte()())
            Dim body As Byte() = parts.SelectMany(Function(part) part).ToArray()
            Dim packet As New List(Of Byte) From {header}
            Dim length As Integer = body.Length
            Do
                packet.Add(CByte(length Mod 128 Or If(length >= 128, 128, 0)))
                length \= 128
            Loop While length > 0
            packet.AddRange(body)
            SyncLock _stream
                _stream.Write(packet.ToArray(), 0, packet.Count)
            End SyncLock
        End Sub

        ' The header byte followed by the rest of the packet.
        Private Function ReadPacket() As Byte()
            Dim header As Byte = ReadBytes(1)(0)
            Dim length As Integer = 0
            Dim factor As Integer = 1
            Dim digit As Byte
            Do
                digit = ReadBytes(1)(0)
                length += (digit And 127) * factor
                factor *= 128
            Loop While (digit And 128) <> 0
            Return {header}.Concat(ReadBytes(length)).ToArray()
        End Function

        Private Function ReadBytes(count As Integer) As Byte()
            Dim buffer(count - 1) As Byte
            Dim read As Integer = 0
            While read < count
                Dim n As Integer = _stream.Read(buffer, read, count - read)
                If n = 0 Then Throw New IOException("MQTT connection closed")
                read += n
            End While
            Return buffer
        End Function

        Private Shared Function Utf8(text As String) As Byte()
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
            Return New Byte() {CByte(bytes.Length \ 256), CByte(bytes.Length Mod 256)}.Concat(bytes).ToArray()
        End Function
    End Class
End Namespace
