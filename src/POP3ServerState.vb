Imports System.Text.Encoding
Imports ReadyPOP3.Message

Public Enum POP3ServerState As Integer
    Authorization
    Transaction
    Disconnected
End Enum
