''' <summary>
''' Stages of a POP3 session, from authorization through transaction to disconnection.
''' </summary>
Public Enum POP3ServerState As Integer
    Authorization
    Transaction
    Disconnected
End Enum
