' Stand-in for the SunVote SDK, which can't be had here. It simulates the bases and keypads that
' the run names in the environment, never its own:
'   SUNVOTE_BASES  base ID = base serial number, for example "1=5A0001,3=5A0003"
'   SUNVOTE_KEYS   base ID : keypad ID : value, for example "1:12:A,3:7:B"

Public Delegate Sub IBaseConnectionEvents_BaseOnLineEventHandler(ByVal baseID As Integer, ByVal baseState As Integer)

''' <summary>
''' The connection to the simulated bases. A base reports state 1 when on line, 0 when not.
''' </summary>
Public Class BaseConnection

    Public Const BaseOnLineState As Integer = 1
    Public Const BaseOffLineState As Integer = 0

    ''' <summary>
    ''' A simulated base: its serial number and the settings its managers read and write.
    ''' </summary>
    Friend Class SimulatedBase
        Public Serial As String
        Public Channel As Long = 1
        Public KeyIDMin As Long = 1
        Public KeyIDMax As Long = 200
        Public RFPower As Long = 0
        Public Feature As Long() = {0, 0, 0, 0, 0}
        Public MatchMode As Long = 0
        Public Name As String = String.Empty
    End Class

    ''' <summary>
    ''' A simulated keypad press: the keypad's base, its ID and the value it sends.
    ''' </summary>
    Friend Class SimulatedKey
        Public BaseID As Integer
        Public KeyID As Integer
        Public Value As String
        Public OffTime As Long = 0
        Public IsOff As Boolean = False
    End Class

    Private Shared openConnections As New List(Of BaseConnection)

    Friend Bases As New Dictionary(Of Integer, SimulatedBase)
    Friend Keys As New List(Of SimulatedKey)
    ''' <summary>
    ''' The bases the last Open reported on line.
    ''' </summary>
    Friend OnLineIDs As New List(Of Integer)

    Public Event BaseOnLine As IBaseConnectionEvents_BaseOnLineEventHandler

    Public Property BaseIP As String

    Public Sub New()
        For Each entry As String In Split(Environment.GetEnvironmentVariable("SUNVOTE_BASES"))
            Dim parts As String() = entry.Split("="c)
            Bases(CInt(parts(0))) = New SimulatedBase With {.Serial = parts(1).Trim()}
        Next
        For Each entry As String In Split(Environment.GetEnvironmentVariable("SUNVOTE_KEYS"))
            Dim parts As String() = entry.Split(":"c)
            Keys.Add(New SimulatedKey With {.BaseID = CInt(parts(0)), .KeyID = CInt(parts(1)), .Value = parts(2).Trim()})
        Next
    End Sub

    Private Shared Function Split(ByVal list As String) As String()
        If list Is Nothing Then Return New String() {}
        Return list.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Reports each base the list names ("1-8", "1,3"; 0 names none): on line when it is a
    ''' simulated base, off line otherwise.
    ''' </summary>
    Public Sub Open(ByVal mode As Integer, ByVal baseIDs As String)
        SyncLock openConnections
            If Not openConnections.Contains(Me) Then openConnections.Add(Me)
        End SyncLock
        For Each baseID As Integer In ParseIDs(baseIDs)
            Dim isOnLine As Boolean = Bases.ContainsKey(baseID)
            If isOnLine AndAlso Not OnLineIDs.Contains(baseID) Then OnLineIDs.Add(baseID)
            Report(baseID, If(isOnLine, BaseOnLineState, BaseOffLineState))
        Next
    End Sub

    Private Sub Report(ByVal baseID As Integer, ByVal baseState As Integer)
        RaiseEvent BaseOnLine(baseID, baseState)
    End Sub

    Public Sub Close()
        SyncLock openConnections
            openConnections.Remove(Me)
        End SyncLock
        OnLineIDs.Clear()
    End Sub

    ''' <summary>
    ''' Takes a simulated base off line on every open connection, as when it is unplugged.
    ''' </summary>
    Public Shared Sub SetBaseOffLine(ByVal baseID As Integer)
        Dim connections As BaseConnection()
        SyncLock openConnections
            connections = openConnections.ToArray()
        End SyncLock
        For Each connection As BaseConnection In connections
            If connection.OnLineIDs.Remove(baseID) Then
                connection.Bases.Remove(baseID)
                connection.Report(baseID, BaseOffLineState)
            End If
        Next
    End Sub

    Private Shared Function ParseIDs(ByVal baseIDs As String) As List(Of Integer)
        Dim result As New List(Of Integer)
        For Each part As String In Split(baseIDs)
            Dim range As String() = part.Split("-"c)
            For baseID As Integer = CInt(range(0)) To CInt(range(range.Length - 1))
                If baseID > 0 Then result.Add(baseID)
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' The on-line base with this ID, or Nothing.
    ''' </summary>
    Friend Function OnLineBase(ByVal baseID As Long) As SimulatedBase
        If OnLineIDs.Contains(CInt(baseID)) Then Return Bases(CInt(baseID))
        Return Nothing
    End Function

    ''' <summary>
    ''' The keypads of the on-line bases that are not turned off.
    ''' </summary>
    Friend Function ActiveKeys() As List(Of SimulatedKey)
        Return Keys.FindAll(Function(key) OnLineIDs.Contains(key.BaseID) AndAlso Not key.IsOff)
    End Function

End Class
