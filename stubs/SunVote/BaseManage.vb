' Stand-in for the SunVote SDK: base management over the simulated bases of a BaseConnection.

Public Delegate Sub IBaseManageEvents_BaseModelInfoEventHandler(ByVal BaseID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)
Public Delegate Sub IBaseManageEvents_BaseConfigEventHandler(ByVal BaseID As Long, ByVal BaseChannel As Long, ByVal KeyIDMin As Long, ByVal KeyIDMax As Long, ByVal RFPower As Long)
Public Delegate Sub IBaseManageEvents_BasicFeatureEventHandler(ByVal BaseID As Long, ByVal KeyReportMode As Long, ByVal KeyOffTime As Long, ByVal BackLightMode As Long, ByVal BuzzerMode As Long, ByVal CommitMode As Long)
Public Delegate Sub IBaseManageEvents_MatchStatusEventHandler(ByVal KeyID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)
Public Delegate Sub IBaseManageEvents_BaseAddConfigEventHandler(ByVal BaseID As Long, ByVal MatchMode As Long, ByVal BaseName As String)

''' <summary>
''' Each request about an on-line base is answered with its event; a base that is not on line
''' gets no answer.
''' </summary>
Public Class BaseManage

    ''' <summary>
    ''' The model and versions every simulated base and keypad reports.
    ''' </summary>
    Friend Const Model As Long = 1
    Friend Const Version As Long = 1

    Public Property BaseConnection As BaseConnection

    Public Event BaseModelInfo As IBaseManageEvents_BaseModelInfoEventHandler
    Public Event BaseConfig As IBaseManageEvents_BaseConfigEventHandler
    Public Event BasicFeature As IBaseManageEvents_BasicFeatureEventHandler
    Public Event MatchStatus As IBaseManageEvents_MatchStatusEventHandler
    Public Event BaseAddConfig As IBaseManageEvents_BaseAddConfigEventHandler

    Public Sub GetModelInfo(ByVal baseID As Long)
        Dim simulatedBase = BaseConnection.OnLineBase(baseID)
        If simulatedBase IsNot Nothing Then RaiseEvent BaseModelInfo(baseID, Model, Version, Version, simulatedBase.Serial)
    End Sub

    Public Sub GetConfig(ByVal baseID As Long)
        Dim simulatedBase = BaseConnection.OnLineBase(baseID)
        If simulatedBase IsNot Nothing Then
            RaiseEvent BaseConfig(baseID, simulatedBase.Channel, simulatedBase.KeyIDMin, simulatedBase.KeyIDMax, simulatedBase.RFPower)
        End If
    End Sub

    ''' <summary>
    ''' Stores the settings and moves the base, with its keypads, to its new ID.
    ''' </summary>
    Public Sub SetConfig(ByVal BaseID As Long, ByVal BaseNewID As Long, ByVal BaseChannel As Long, ByVal KeyIDMin As Long, ByVal KeyIDMax As Long, ByVal RFPower As Long)
        Dim simulatedBase = BaseConnection.OnLineBase(BaseID)
        If simulatedBase Is Nothing Then Return
        simulatedBase.Channel = BaseChannel
        simulatedBase.KeyIDMin = KeyIDMin
        simulatedBase.KeyIDMax = KeyIDMax
        simulatedBase.RFPower = RFPower
        With BaseConnection
            .Bases.Remove(CInt(BaseID))
            .OnLineIDs.Remove(CInt(BaseID))
            .Bases(CInt(BaseNewID)) = simulatedBase
            .OnLineIDs.Add(CInt(BaseNewID))
            For Each key In .Keys.FindAll(Function(k) k.BaseID = BaseID)
                key.BaseID = CInt(BaseNewID)
            Next
        End With
        GetConfig(BaseNewID)
    End Sub

    Public Sub GetBasicFeature(ByVal baseID As Long)
        Dim simulatedBase = BaseConnection.OnLineBase(baseID)
        If simulatedBase IsNot Nothing Then
            With simulatedBase
                RaiseEvent BasicFeature(baseID, .Feature(0), .Feature(1), .Feature(2), .Feature(3), .Feature(4))
            End With
        End If
    End Sub

    Public Sub SetBasicFeature(ByVal baseID As Long, ByVal KeyReportMode As Long, ByVal KeyOffTime As Long, ByVal BackLightMode As Long, ByVal BuzzerMode As Long, ByVal CommitMode As Long)
        Dim simulatedBase = BaseConnection.OnLineBase(baseID)
        If simulatedBase Is Nothing Then Return
        simulatedBase.Feature = New Long() {KeyReportMode, KeyOffTime, BackLightMode, BuzzerMode, CommitMode}
        GetBasicFeature(baseID)
    End Sub

    ''' <summary>
    ''' Each keypad of the base answers the match with its model and serial.
    ''' </summary>
    Public Function StartMatch(ByVal baseID As Long) As Boolean
        If BaseConnection.OnLineBase(baseID) Is Nothing Then Return False
        For Each key In BaseConnection.ActiveKeys().FindAll(Function(k) k.BaseID = baseID)
            RaiseEvent MatchStatus(key.KeyID, Model, Version, Version, Hex(key.KeyID))
        Next
        Return True
    End Function

    Public Function StopMatch() As Boolean
        Return True
    End Function

    Public Sub GetAddConfig(ByVal baseID As Long)
        Dim simulatedBase = BaseConnection.OnLineBase(baseID)
        If simulatedBase IsNot Nothing Then RaiseEvent BaseAddConfig(baseID, simulatedBase.MatchMode, simulatedBase.Name)
    End Sub

    Public Sub SetAddConfig(ByVal baseID As Long, ByVal matchMode As Long, ByVal baseName As String)
        Dim simulatedBase = BaseConnection.OnLineBase(baseID)
        If simulatedBase Is Nothing Then Return
        simulatedBase.MatchMode = matchMode
        simulatedBase.Name = baseName
        GetAddConfig(baseID)
    End Sub

    ' Called by the library but reached by none of its jobs; the simulated bases have no soft dog,
    ' channel survey or IP address.
    Public Sub GetSoftDog(ByVal baseID As Long, ByVal password As String)
    End Sub

    Public Sub SetSoftDog(ByVal baseID As Long, ByVal password As String, ByVal userPart1 As String, ByVal userPart2 As String)
    End Sub

    Public Function StartChannelEvaluate(ByVal baseID As Long) As Boolean
        Return False
    End Function

    Public Sub StopChannelEvaluate()
    End Sub

    Public Sub GetIPAddress(ByVal baseID As Long)
    End Sub

    Public Sub SetIPAddress(ByVal baseID As Long, ByVal newBaseIP As String)
    End Sub

End Class
