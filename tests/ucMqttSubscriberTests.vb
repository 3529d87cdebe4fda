' Needs an MQTT broker on localhost:1883 and a display (xvfb-run).
Imports System.Threading
Imports MQTTnet
Imports MQTTnet.Client
Imports Xunit

Public Class ucMqttSubscriberTests
    Implements IDisposable

    Private ReadOnly _form As New Form
    Private ReadOnly _subscriber As New ucMqttSubscriber
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own topic and cannot
    ''' receive messages left over from another test.
    ''' </summary>
    Private ReadOnly _topic As String = "tests/" & Guid.NewGuid.ToString
    ''' <summary>
    ''' Written only by the handler in the constructor, and polled by WaitFor on the same thread.
    ''' </summary>
    Private _indicator As Color

    Public Sub New()
        MQTT.MQTT_BROKER_ADDRESS = "localhost"
        ' The indicator as shown: a change made off the UI thread does not count.
        AddHandler _subscriber.Controls("LabelConnected").BackColorChanged, Sub(label, e) If Not label.InvokeRequired Then _indicator = label.BackColor
        _form.Controls.Add(_subscriber)
        ' Showing the form creates the window handles, which the subscriber's cross-thread updates
        ' need.
        _form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _form.Dispose()
    End Sub

    ' Pumps the form's messages until the condition holds, for some seconds at most.
    Private Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        ' The test thread is the form's thread, so DoEvents is what lets marshalled label and
        ' event updates run while waiting.
        While Not condition() AndAlso Now < deadline
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        ' The condition is checked once more at the deadline, so a change that lands during the
        ' last sleep still counts as success.
        Return condition()
    End Function

    Private Function ConnectPeer() As IMqttClient
        ' Task.Run keeps the client's continuations off this thread, which now has a Windows Forms
        ' synchronization context, so blocking on Result cannot wait on itself.
        Dim peer As IMqttClient = Task.Run(Function() MQTT.CreateClient("tests", "peer", _topic)).Result
        Assert.NotNull(peer)
        Return peer
    End Function

    <Fact>
    Public Sub Konfiguriere_Connects()
        _subscriber.Konfiguriere("tests", "1", _topic)
        Assert.True(WaitFor(Function() _indicator = Color.LightGreen))
        Assert.True(_subscriber.Status())
    End Sub

    <Fact>
    Public Sub PublishedMessage_RaisesNewCommandDetected()
        Dim received As String = Nothing
        AddHandler _subscriber.NewCommandDetected, Sub(topic, command) received = topic & " " & command
        _subscriber.Konfiguriere("tests", "1", _topic)
        Assert.True(WaitFor(Function() _indicator = Color.LightGreen))

        ' The peer publishes to the very topic the subscriber listens on, so the event should fire
        ' with that topic and the payload.
        ConnectPeer().PublishAsync(New MqttApplicationMessageBuilder().WithTopic(_topic).WithPayload("hello").Build(), CancellationToken.None)
        Assert.True(WaitFor(Function() received IsNot Nothing))
        Assert.Equal(_topic & " hello", received)
        ' Besides raising the event, the subscriber shows the last payload in LabelMessage.
        Assert.Equal("hello", _subscriber.Controls("LabelMessage").Text)
    End Sub

    <Fact>
    Public Sub SendMessage_ReachesOtherSubscriber()
        Dim peer As IMqttClient = ConnectPeer()
        Dim received As String = Nothing
        ' This handler runs on the peer's receive thread, and WaitFor below polls the variable it
        ' sets.
        AddHandler peer.ApplicationMessageReceivedAsync, Sub(e) received = Text.Encoding.UTF8.GetString(e.ApplicationMessage.Payload)
        _subscriber.Konfiguriere("tests", "1", _topic)
        ' Status is used here rather than the indicator, so the test only depends on the
        ' connection being up.
        Assert.True(WaitFor(Function() _subscriber.Status()))

        ' The umlaut and ß check that the text crosses the broker as UTF-8 both ways.
        _subscriber.SendMessage(_topic, "größer")
        Assert.True(WaitFor(Function() received IsNot Nothing))
        Assert.Equal("größer", received)
    End Sub

    <Fact>
    Public Sub CheckConnection_ConnectsOnceBrokerIsReachable()
        ' A .invalid name never resolves, so the first connection attempt must fail.
        MQTT.MQTT_BROKER_ADDRESS = "nohost.invalid"
        _subscriber.Konfiguriere("tests", "1", _topic)
        ' The condition is always False, so this only pumps messages for two seconds to let the
        ' failed attempt finish.
        WaitFor(Function() False, 2)
        Assert.False(_subscriber.Status())
        Assert.NotEqual(Color.LightGreen, _indicator)

        MQTT.MQTT_BROKER_ADDRESS = "localhost"
        ' The address is reachable again, so CheckConnection alone must bring the indicator to
        ' green.
        _subscriber.CheckConnection()
        Assert.True(WaitFor(Function() _indicator = Color.LightGreen))
    End Sub

    <Fact>
    Public Sub CreateClient_ReturnsNothingForMissingArgumentOrUnreachableBroker()
        ' The three missing-argument cases read Result on this thread directly, so they must
        ' complete without resuming here. Only the unreachable case goes through Task.Run.
        Assert.Null(MQTT.CreateClient(Nothing, "1", _topic).Result)
        Assert.Null(MQTT.CreateClient("tests", Nothing, _topic).Result)
        Assert.Null(MQTT.CreateClient("tests", "1", Nothing).Result)
        MQTT.MQTT_BROKER_ADDRESS = "nohost.invalid"
        Assert.Null(Task.Run(Function() MQTT.CreateClient("tests", "1", _topic)).Result)
    End Sub
End Class
