Imports MQTTnet
Imports MQTTnet.Client
Imports MQTTnet.Protocol
Imports System.Threading
Imports IntraSell_DLL

Public Module MQTT
    ''' <summary>
    ''' Broker host for every client CreateClient builds; because it is a public field read at
    ''' connect time, changing it only affects clients created afterwards.
    ''' </summary>
    Public MQTT_BROKER_ADDRESS As String = "www.mqtt-broker.example"

    ''' <summary>
    ''' Connects a new client to the broker and subscribes it to one topic filter at QoS 0 (at most
    ''' once); a Nothing argument or any exception during connect or subscribe yields Nothing
    ''' instead of a thrown error, so callers must test the result.
    ''' </summary>
    Public Async Function CreateClient(appName As String, mandant As String, topic As String) As Task(Of IMqttClient)
        Dim client As IMqttClient = Nothing
        Try
            ModuleLog.WriteLog("MQTT CreateClient " & MQTT_BROKER_ADDRESS & ", Topic " & topic)
            If IsNothing(appName) Then Return Nothing
            If IsNothing(mandant) Then Return Nothing
            If IsNothing(topic) Then Return Nothing

            Dim factory As MqttFactory = New MqttFactory()
            client = factory.CreateMqttClient()
            ' The GUID suffix gives each call a distinct client id (for example "App_M1_" plus a
            ' new GUID), so two instances with the same app and mandant do not make the broker
            ' drop each other's session.
            Dim strClientId As String = appName & "_" & mandant & "_" & Guid.NewGuid.ToString
            Dim options As MqttClientOptions = New MqttClientOptionsBuilder().WithTcpServer(MQTT_BROKER_ADDRESS).WithClientId(strClientId).Build()

            Await client.ConnectAsync(options, CancellationToken.None)


            Dim opts As MqttClientSubscribeOptions = New MqttClientSubscribeOptionsBuilder().
                                             WithTopicFilter(topic,
                                             MqttQualityOfServiceLevel.AtMostOnce).Build()
            Await client.SubscribeAsync(opts, CancellationToken.None)

            Return client
        Catch ex As Exception
            Debug.WriteLine("Error in CreateClient " & ex.ToString)
            ModuleLog.WriteLog(ex)
            ' A client that was created but failed to connect or subscribe is disposed here so it
            ' is not left open.
            If Not client Is Nothing Then client.Dispose()
        End Try
        Return Nothing
    End Function


End Module
