''' <summary>
''' obj_MQTT through the MQTTnet stand-in against the mosquitto broker on 127.0.0.1:1883 (.ci/run starts it).
''' </summary>
Public Class MqttTests

    <Fact>
    Public Async Function Mqtt_SubscribesPublishesAtQos2AndReceives() As Task
        ' A fresh GUID in the topic keeps messages from other runs out of the wildcard
        ' subscription below.
        Dim topic = "lastsstudio/tests/" & Guid.NewGuid.ToString("N")
        Dim got As New List(Of String)
        Dim events As New List(Of String)
        ' Completes when the "/end" message arrives, so the test waits for that message and not
        ' for a fixed delay.
        Dim ended As New TaskCompletionSource(Of Boolean)()
        Using mqtt As New obj_MQTT()
            ' Received can be raised away from the test's flow, so every access to got goes
            ' through the same lock.
            AddHandler mqtt.Received, Sub(t, p)
                                          SyncLock got
                                              got.Add(t & "=" & p)
                                          End SyncLock
                                          ' TrySetResult does not throw if a second "/end" message
                                          ' completes the task again.
                                          If t.EndsWith("/end") Then ended.TrySetResult(True)
                                      End Sub
            AddHandler mqtt.Connected, Sub() events.Add("connected")
            AddHandler mqtt.Disconnected, Sub() events.Add("disconnected")
            AddHandler mqtt.[Error], Sub(m, task) events.Add(task.ToString & ": " & m)

            Await mqtt.ConnectAsync("127.0.0.1", 1883, "", "")
            Assert.True(mqtt.IsConnected(), String.Join("; ", events))
            Assert.Equal(MQTTnet.Protocol.MqttQualityOfServiceLevel.ExactlyOnce, mqtt.QOS)
            Await mqtt.Subscribe(topic & "/#")
            ' The payload has non-ASCII characters, and the final assertion checks that they come
            ' back unchanged.
            Await mqtt.Publish(topic & "/a", "Leisten größe 42")
            ' Once unsubscribed, "after" is not sent back; "end" comes after it on the same connection.
            Await mqtt.Unsubscribe({topic & "/#"})
            Await mqtt.Subscribe(topic & "/end")
            Await mqtt.Publish(topic & "/a", "after")
            Await mqtt.Publish(topic & "/end", "")
            ' If "/end" does not arrive within 10 s, WhenAny returns the delay task and
            ' Assert.Same fails.
            Assert.Same(ended.Task, Await Task.WhenAny(ended.Task, Task.Delay(10000)))
            Await mqtt.Disconnect()
            Assert.False(mqtt.IsConnected())
        End Using
        ' "after" must be missing because it was published while only "/end" was subscribed. The
        ' empty "/end" payload shows up as "topic/end=".
        Assert.Equal({topic & "/a=Leisten größe 42", topic & "/end="}, got)
        ' Any Error event would add an entry here and fail this equality.
        Assert.Equal({"connected", "disconnected"}, events)
    End Function

End Class
