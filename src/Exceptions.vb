''' <summary>
''' Thrown when a poll is opened while one is open, or closed while none is.
''' </summary>
Public Class MelreTorPolling
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Thrown when a poll is reopened under an ID that no closed poll has.
''' </summary>
Public Class MelreTorPollID
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
