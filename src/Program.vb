''' <summary>
''' The program's start: binds the shop's routing keys and consumes them, while the broker
''' client's background threads deliver the messages.
''' </summary>
Module Program
    Sub Main()
        Dim receiver As New wns_communication.classReceiveMessage
        receiver.main()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
