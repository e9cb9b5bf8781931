Imports System.Reflection
Imports System.Text
Imports RabbitMQ.Client

Public Class ListenerTests
    ''' <summary>
    ''' The default otherData adds an empty other_data object; passing "" leaves the key out, which
    ''' is the case that must not be stored.
    ''' </summary>
    Private Shared Function Message(id As Integer, Optional otherData As String = ",""other_data"":{}") As String
        Return "{""type"":""NOTE"",""title"":""Hello"",""body"":""Welcome"",""content_type"":""none"",""notification_id"":" & id & otherData & "}"
    End Function

    <Fact>
    Public Sub StartBindsTheKeysAndAPushedMessageIsStoredDistributedAndShown()
        Reset()
        ' main binds the shop's keys on the real broker and starts consuming; every test that
        ' starts it calls Stop in Finally, so no consumer carries over to the next test.
        Call New classReceiveMessage().main()
        Try
            Using channel = Broker()
                ' Delivery happens on the broker client's own thread, so the checks below poll
                ' with WaitFor for up to ten seconds.
                channel.BasicPublish("direct_logs", "/customers/42/users/admin", Nothing, Encoding.UTF8.GetBytes(Message(101)))
            End Using
            WaitFor(Function() CLng(Scalar("select count(*) from push_notify_list_userwise where pnlu_userid=1 and pnlu_shown_sts='Y'")) = 1)
            Assert.Equal("/customers/42/users/admin", Scalar("select pnl_routing_key from push_notify_list where pnl_serial=101 and pnl_manipulate_state='Y'"))
            ' A user key reaches exactly one employee, so there is exactly one userwise row.
            Assert.Equal(1L, Scalar("select count(*) from push_notify_list_userwise"))
        Finally
            MessageListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub StopLeavesTheDurableQueueWithoutConsumer()
        Reset()
        Call New classReceiveMessage().main()
        Using channel = Broker()
            ' QueueDeclarePassive throws when the queue is missing, so the second call also shows
            ' that Stop keeps the queue and only removes its consumer.
            Assert.Equal(1UI, channel.QueueDeclarePassive("42_Queue").ConsumerCount)
            Dim logged As New log4net.Appender.MemoryAppender()
            ' Logging is sent to memory first, so any error logged during or just after Stop can
            ' be found.
            log4net.Config.BasicConfigurator.Configure(logged)
            MessageListener.Stop()
            Assert.Equal(0UI, channel.QueueDeclarePassive("42_Queue").ConsumerCount)
            ' No reconnect wait follows the application's own close.
            Threading.Thread.Sleep(500)
            Assert.DoesNotContain(logged.GetEvents(), Function(e) e.Level >= log4net.Core.Level.Error)
        End Using
    End Sub

    <Fact>
    Public Sub ChatMessageIsPublishedAndArrivesThroughTheListener()
        Reset()
        Dim chat As New classChat()
        chat.main()
        Try
            ' "/customers/42" is one of the keys that main bound, so the published chat comes back
            ' through the listener as a stored row.
            Assert.True(chat.sendChatMessage(Message(202), "/customers/42"))
            WaitFor(Function() CLng(Scalar("select count(*) from push_notify_list where pnl_serial=202")) = 1)
        Finally
            MessageListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ReceivedMessageIsStoredOnceAndNotWithoutOtherData()
        Reset()
        ' insert_received_msg is private and shared, so it is reached through reflection and
        ' called with the message text and its routing key.
        Dim receive = GetType(MessageListener).GetMethod("insert_received_msg", BindingFlags.NonPublic Or BindingFlags.Static)
        receive.Invoke(Nothing, {Message(303), "/all"})
        ' The same notification_id is sent twice but must give only one row.
        receive.Invoke(Nothing, {Message(303), "/all"})
        receive.Invoke(Nothing, {Message(304, ""), "/all"})
        Assert.Equal(1L, Scalar("select count(*) from push_notify_list where pnl_serial=303"))
        Assert.Equal(0L, Scalar("select count(*) from push_notify_list where pnl_serial=304"))
    End Sub
End Class
