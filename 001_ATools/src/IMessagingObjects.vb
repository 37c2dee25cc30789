''' <summary>
''' Contracts for objects that report status text through a Message event, optionally tagged with a
''' message type.
''' </summary>
Public Interface IMessagingObject
    Event Message(sender As Object, args As MessageEventArgs)
    Sub OnMessage(theMessage As String)
End Interface

Public Interface ITypedMessagingObject
    Event Message(sender As Object, args As MessageEventArgs)
    Sub OnMessage(theMessage As String, theType As MessageEventArgs.MessageTypes)
End Interface
