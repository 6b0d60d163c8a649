' Names the commands and states of a base; values skip order, so Enable is 7, Disable 3.
Partial Public Class Enums
Public Enum BaseStatus As Integer
    Created = 0
    Connect = 1
    Disconnect = 2
    Enable = 7
    Disable = 3
    SetProps = 4
    SetGroup = 5
    OpenPoll = 6
    ClosePoll = 8
    ReqInfo = 9
    Connected = 10
    Disconnected = 11
    Enabled = 12
    Disabled = 13
End Enum
End Class
