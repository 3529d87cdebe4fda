Imports MQTTnet.Client
Imports System.Threading
Imports IntraSell_DLL

''' <summary>
''' User control that keeps one MQTT subscription alive: Konfiguriere stores the settings and starts
''' the timer, each tick reconnects on a background thread when needed and recolors the status
''' label, and received messages are shown and passed on through NewCommandDetected.
''' </summary>
Public Class ucMqttSubscriber
    Private Property _AppName As String
    Private Property _Mandant As String
    Private Property _Topic As String
    ''' <summary>
    ''' Raised on a fresh background thread per message, not the UI thread, so handlers that touch
    ''' controls must marshal themselves.
    ''' </summary>
    Public Event NewCommandDetected(topic As String, command As String)


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        Try
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        Catch ex As System.Exception
            ModuleMessages.HandleAppError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Must run before any connection attempt, because OnTimerCheckConnection does nothing while
    ''' any of the three values is Nothing; the direct call starts the first attempt without waiting
    ''' for a timer tick.
    ''' </summary>
    Public Sub Konfiguriere(appname As String, mandant As String, topic As String)
        Try
            _AppName = appname
            _Mandant = mandant
            _Topic = topic
            TimerCheckConnection.Enabled = True
            LabelMessage.Text = "Topic:" & topic

            Me.OnTimerCheckConnection()
        Catch ex As System.Exception
            ModuleMessages.HandleAppError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Connect is an Async Sub, so this returns once Connect reaches its first Await, before the
    ''' connection is established.
    ''' </summary>
    Public Sub CheckConnection()
        Try
            If client Is Nothing Then
                Me.Connect()
            Else
                If Not client.IsConnected Then
                    Me.Connect()
                End If
            End If

        Catch ex As System.Exception
            ModuleMessages.HandleAppError(ex)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' BeginInvoke moves the call onto the UI thread, because Connect's Finally can run on a non-UI
    ''' thread. Gray means no client, green means connected and red means disconnected.
    ''' </summary>
    Public Sub StatusZeigen()
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(AddressOf StatusZeigen))
                Return
            End If
            If client Is Nothing Then
                LabelConnected.BackColor = Color.Gray
            Else
                If client.IsConnected Then
                    LabelConnected.BackColor = Color.LightGreen
                Else
                    LabelConnected.BackColor = Color.Red
                End If
            End If


        Catch ex As System.Exception
            ModuleMessages.HandleAppError(ex)
        End Try
    End Sub

    Public Function Status() As Boolean
        If Not client Is Nothing Then
            Return client.IsConnected
        End If
        Return False
    End Function


    ''' <summary>
    ''' Runs for every received message. Invoke blocks until the label and background are updated,
    ''' then the event is raised on its own thread so slow handlers do not hold up the client; the
    ''' returned task is already complete.
    ''' </summary>
    Private Function GotNewCommand(msg As MQTTnet.Client.MqttApplicationMessageReceivedEventArgs) As Task
        Try
            Dim strTopic As String = msg.ApplicationMessage.Topic
            ' The whole payload is decoded as UTF-8 text.
            Dim strMessage As String = System.Text.Encoding.UTF8.GetString(msg.ApplicationMessage.Payload, 0, msg.ApplicationMessage.Payload.Length)
            Me.Invoke(New MethodInvoker(Sub()
                                            LabelMessage.Text = strMessage
                                            Me.BackColor = Color.Green
                                        End Sub))

            Dim thread As New Thread(Sub()
                                         Try
                                             RaiseEvent NewCommandDetected(strTopic, strMessage)
                                         Catch ex As Exception
                                             ModuleMessages.HandleAppError(ex)
                                         End Try
                                     End Sub)
            thread.Start()

        Catch ex As System.Exception
            ModuleMessages.HandleAppError(ex)
        End Try
        Return Task.CompletedTask
    End Function


    Private Sub TimerCheckConnection_Tick(sender As Object, e As EventArgs) Handles TimerCheckConnection.Tick
        Try
            Me.OnTimerCheckConnection()
            ' The background check has only just started, so the color shown reflects the state
            ' before this tick's reconnect.
            StatusZeigen()
        Catch ex As System.Exception
            ModuleMessages.HandleAppError(ex)
        End Try
    End Sub

    Public Sub OnTimerCheckConnection()
        Try
            If Not _Mandant Is Nothing Then
                If Not _Topic Is Nothing Then
                    If Not _AppName Is Nothing Then
                        ' Connecting runs off the UI thread so that a timer tick does not freeze
                        ' the control.
                        Dim thread As New Thread(Sub()
                                                     Me.CheckConnection()
                                                 End Sub)
                        thread.Start()
                    End If
                End If
            End If
        Catch ex As System.Exception
            ModuleMessages.HandleAppError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when there is no client yet. As an Async Sub it cannot be awaited, and publish
    ''' errors are handled here rather than by the caller.
    ''' </summary>
    Public Async Sub SendMessage(topic As String, message As String)
        Try
            If Not client Is Nothing Then
                Dim mqttMessage As MQTTnet.MqttApplicationMessage = New MQTTnet.MqttApplicationMessageBuilder().WithTopic(topic).WithPayload(message).Build
                Await client.PublishAsync(mqttMessage, CancellationToken.None)
            End If
        Catch ex As System.Exception
            ModuleMessages.HandleAppError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaced on every Connect; Nothing before the first successful connect and after a failed
    ''' one.
    ''' </summary>
    Private client As IMqttClient

    Public Async Sub Connect()
        Try
            ModuleLog.WriteLog("MQTT Connect mandant " & _Mandant)
            ModuleLog.WriteLog("MQTT Connect topic " & _Topic)
            ' The old client is disposed before being replaced, so each control holds at most one
            ' connection, and the handler is added once to each new client.
            If Not client Is Nothing Then client.Dispose()
            client = Await MQTT.CreateClient(_AppName, _Mandant, _Topic)
            If Not client Is Nothing Then
                AddHandler client.ApplicationMessageReceivedAsync, AddressOf GotNewCommand
            End If
        Catch ex As System.Exception
            ModuleMessages.HandleAppError(ex)
        Finally
            ' Runs even when connecting fails, so the label turns gray when CreateClient returned
            ' Nothing.
            StatusZeigen()
        End Try
    End Sub


End Class
