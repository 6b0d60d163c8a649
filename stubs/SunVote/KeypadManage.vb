' Stand-in for the SunVote SDK: keypad management over the simulated keypads of a BaseConnection.

Public Delegate Sub IKeypadManageEvents_KeyConfigEventHandler(ByVal KeyID As Long, ByVal OffTime As Long)
Public Delegate Sub IKeypadManageEvents_KeyModelInfoEventHandler(ByVal KeyID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)

Public Class KeypadManage

    Public Property BaseConnection As BaseConnection

    Public Event KeyConfig As IKeypadManageEvents_KeyConfigEventHandler
    Public Event KeyModelInfo As IKeypadManageEvents_KeyModelInfoEventHandler

    Public Sub GetConfig()
        For Each key In BaseConnection.ActiveKeys()
            RaiseEvent KeyConfig(key.KeyID, key.OffTime)
        Next
    End Sub

    Public Sub SetConfig(ByVal KeyID As Long, ByVal OffTime As Long)
        For Each key In BaseConnection.ActiveKeys().FindAll(Function(k) k.KeyID = KeyID)
            key.OffTime = OffTime
            RaiseEvent KeyConfig(KeyID, OffTime)
        Next
    End Sub

    Public Sub GetModelInfo()
        For Each key In BaseConnection.ActiveKeys()
            RaiseEvent KeyModelInfo(key.KeyID, BaseManage.Model, BaseManage.Version, BaseManage.Version, Hex(key.KeyID))
        Next
    End Sub

    ''' <summary>
    ''' Turns the keypad off, so that it sends nothing more.
    ''' </summary>
    Public Sub RemoteOff(ByVal KeyID As Long)
        For Each key In BaseConnection.Keys.FindAll(Function(k) k.KeyID = KeyID)
            key.IsOff = True
        Next
    End Sub

    ' Called by the library but reached by none of its jobs.
    Public Function StartCommTest(ByVal KeyID As Long) As String
        Return String.Empty
    End Function

    Public Function StopCommTest() As String
        Return String.Empty
    End Function

End Class
