' Entry classes that prepare the application, build the routing keys and start MessageListener in
' the order it needs. classChat also sends messages through the listener's shared channel.
Imports log4net

Namespace wns_communication
Public Class classReceiveMessage
    Public Sub main()
        MessageGeneration()
    End Sub

    Private Sub MessageGeneration()
        InitApplicationPrep(_solbenia_prductName)
        MessageListener.generateRoutingKeys()
        MessageListener.Start()

    End Sub

End Class
Public Class classChat

    Public Sub main()
        MessageGeneration()
    End Sub

    Private Sub MessageGeneration()
        InitApplicationPrep(_solbenia_prductName)
        MessageListener.generateRoutingKeys()
        MessageListener.Start()

    End Sub

    ''' <summary>
    ''' Returns False when the channel is missing or publishing fails, so Start must have connected
    ''' first.
    ''' </summary>
    Public Function sendChatMessage(message As String, routingkey As String) As Boolean
        Return MessageListener.publishMessage(message, routingkey)
    End Function

End Class

End Namespace
