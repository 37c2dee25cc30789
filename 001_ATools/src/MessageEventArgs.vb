Public Class MessageEventArgs
    Inherits EventArgs
    Public Enum MessageTypes
        information
        debug
        warning
    End Enum
    Public ReadOnly Property Message As String
    Public ReadOnly Property MessageType As MessageTypes
    ''' <summary>
    ''' This form leaves MessageType at information, the enum's zero value.
    ''' </summary>
    Public Sub New(ByVal aMessage As String)
        _Message = aMessage
    End Sub

    Public Sub New(ByVal aMessage As String, ByVal theType As MessageTypes)
        Call Me.New(aMessage)
        _MessageType = theType
    End Sub
End Class
