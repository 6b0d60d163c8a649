''' <summary>
''' One base that reported its serial number, as GetBases lists it. BaseID is the key the base is
''' addressed by: a port name, an IP address, a MyVote base ID or an Enjoy device ID.
''' </summary>
Public Class Base
    Public Property BaseID As String
    Public Property SerialNumber As String
    Public Property Licensed As Boolean
    Public Property IsConnected As Boolean
    Public Property IsEnabled As Boolean
End Class
