' Example host: one form with a ucMqttSubscriber. Command line: BROKER TOPIC
Module Program
    Sub Main(args As String())
        ' args(0) is the broker and args(1) the topic; with fewer than two arguments this line or
        ' the next throws before any window opens.
        MQTT.MQTT_BROKER_ADDRESS = args(0)
        Dim topic As String = args(1)
        Dim form As New Form With {.Text = "MQTT example", .Width = 400, .Height = 300}
        Dim subscriber As New ucMqttSubscriber With {.Dock = DockStyle.Top}
        Dim commands As New ListBox With {.Dock = DockStyle.Fill}
        Dim message As New TextBox With {.Dock = DockStyle.Bottom}
        Dim send As New Button With {.Dock = DockStyle.Bottom, .Text = "Send"}
        form.Controls.AddRange({commands, subscriber, message, send})
        ' The handler goes through form.Invoke, so the ListBox is changed only on the form's
        ' thread, whichever thread raises the event.
        AddHandler subscriber.NewCommandDetected, Sub(t, command) form.Invoke(Sub() commands.Items.Add(t & ": " & command))
        AddHandler send.Click, Sub() subscriber.SendMessage(topic, message.Text)
        ' Configuring in Load means the subscriber's window exists before it starts connecting and
        ' reporting.
        AddHandler form.Load, Sub() subscriber.Konfiguriere("Example", "1", topic)
        Application.Run(form)
    End Sub
End Module
