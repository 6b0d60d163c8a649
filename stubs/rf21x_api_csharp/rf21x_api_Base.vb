' Stand-in for the rf21x SDK, which can't be had here. It simulates the HID bases and keypads that
' the run names in the environment, never its own:
'   RF21X_BASES  HID serial numbers, for example "E1001,E1002"; a base's device instance ID is
'                "hid://" and its serial
'   RF21X_KEYS   base serial : keypad ID : value, for example "E1001:5:A"

Imports System.Text
Imports System.Threading

Public Class EnjoyEventArgs
    Inherits EventArgs
    Public Property DevicePID As String
    Public Property DeviceVID As String
    Public Property DeviceInstanceID As String
    Public Property DeviceInstancePath As String
End Class

Public Class EnjoyMessageEventArgs
    Inherits EventArgs
    Public Property HIDSN As String
    Public Property KeypadId As Integer
    Public Property KeyTime As Double
    Public Property Data As String
End Class

''' <summary>
''' The connection to the simulated bases that are plugged in.
''' </summary>
Public Class rf21x_api_Base

    Private Class SimulatedBase
        Public HidSerial As String
        Public DeviceSerial As String
        Public MinID As Integer = 1
        Public MaxID As Integer = 500
        Public IsConnected As Boolean = False
    End Class

    Private Shared liveConnections As New List(Of rf21x_api_Base)

    Private bases As New List(Of SimulatedBase)
    Private keys As New List(Of String())

    ''' <summary>
    ''' ThreadTask raises presses until this is True.
    ''' </summary>
    Public isPollingStopped As Boolean = True

    Public Event EnjoyConnectedEvent As EventHandler(Of EnjoyEventArgs)
    Public Event EnjoyDisconnectEvent As EventHandler(Of EnjoyEventArgs)
    Public Event EnjoyKeyStatus As EventHandler(Of EnjoyMessageEventArgs)

    Public Sub New()
        For Each serial As String In Split(Environment.GetEnvironmentVariable("RF21X_BASES"))
            bases.Add(New SimulatedBase With {.HidSerial = serial.Trim(), .DeviceSerial = serial.Trim()})
        Next
        For Each key As String In Split(Environment.GetEnvironmentVariable("RF21X_KEYS"))
            keys.Add(key.Split(":"c))
        Next
        SyncLock liveConnections
            liveConnections.Add(Me)
        End SyncLock
    End Sub

    Private Shared Function Split(ByVal list As String) As String()
        If list Is Nothing Then Return New String() {}
        Return list.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Function Find(ByVal port As String) As SimulatedBase
        Return bases.Find(Function(simulatedBase) "hid://" & simulatedBase.HidSerial = port)
    End Function

    ''' <summary>
    ''' Lists the plugged bases by index; False past the last.
    ''' </summary>
    Public Function GetHidSerialNumber(ByVal index As Integer, ByVal serialNumber As StringBuilder, ByVal length As Integer) As Boolean
        If index >= bases.Count Then Return False
        serialNumber.Append(bases(index).HidSerial)
        Return True
    End Function

    ''' <summary>
    ''' Connects a plugged base, which then answers for the keypads from minID to maxID.
    ''' </summary>
    Public Function connect(ByVal deviceType As String, ByVal port As String, ByVal minID As Integer, ByVal maxID As Integer) As Boolean
        Dim simulatedBase As SimulatedBase = Find(port)
        If simulatedBase Is Nothing Then Return False
        simulatedBase.MinID = minID
        simulatedBase.MaxID = maxID
        simulatedBase.IsConnected = True
        Return True
    End Function

    Public Sub Disconnect()
        For Each simulatedBase As SimulatedBase In bases
            simulatedBase.IsConnected = False
        Next
    End Sub

    Public Sub DisconnectSingleBase(ByVal port As String)
        Dim simulatedBase As SimulatedBase = Find(port)
        If simulatedBase IsNot Nothing Then simulatedBase.IsConnected = False
    End Sub

    Public Sub DisconnectSingleBaseByForce(ByVal port As String)
        DisconnectSingleBase(port)
    End Sub

    ''' <summary>
    ''' Gives the serial number last written, or with isDefault the one the base came with; False
    ''' when there is no such base.
    ''' </summary>
    Public Function ReadDeviceSerialNumber(ByVal port As String, ByRef serialNumber As String, ByVal isDefault As Boolean) As Boolean
        Dim simulatedBase As SimulatedBase = Find(port)
        If simulatedBase Is Nothing Then Return False
        serialNumber = If(isDefault, simulatedBase.HidSerial, simulatedBase.DeviceSerial)
        Return True
    End Function

    Public Function WriteDeviceSerialNumber(ByVal port As String, ByRef serialNumber As String) As Boolean
        Dim simulatedBase As SimulatedBase = Find(port)
        If simulatedBase Is Nothing Then Return False
        simulatedBase.DeviceSerial = serialNumber
        Return True
    End Function

    Public Function ResetDeviceSerialNumber(ByVal port As String) As Boolean
        Dim simulatedBase As SimulatedBase = Find(port)
        If simulatedBase Is Nothing Then Return False
        simulatedBase.DeviceSerial = simulatedBase.HidSerial
        Return True
    End Function

    ''' <summary>
    ''' Returns 1 when the base took the keypad ID, 0 when there is no such base.
    ''' </summary>
    Public Function SetKeypadId(ByVal port As String, ByVal keypadID As Integer) As Integer
        Return If(Find(port) IsNot Nothing, 1, 0)
    End Function

    Public Function CreateMessageBuffer() As Boolean
        Return True
    End Function

    Public Sub ClearMessageBuffer()
    End Sub

    ''' <summary>
    ''' On the caller's thread, raises EnjoyKeyStatus once for each press of a keypad in the range of
    ''' a connected base, then waits until polling is stopped.
    ''' </summary>
    Public Sub ThreadTask()
        Dim started As Date = Date.Now
        For Each key As String() In keys.ToArray()
            Dim simulatedBase As SimulatedBase = Find("hid://" & key(0))
            Dim keypadID As Integer = CInt(key(1))
            If simulatedBase IsNot Nothing AndAlso simulatedBase.IsConnected AndAlso keypadID >= simulatedBase.MinID AndAlso keypadID <= simulatedBase.MaxID Then
                Thread.Sleep(20)
                If isPollingStopped Then Return
                RaiseEvent EnjoyKeyStatus(Me, New EnjoyMessageEventArgs With {.HIDSN = "hid://" & key(0), .KeypadId = keypadID, .KeyTime = (Date.Now - started).TotalSeconds, .Data = key(2)})
            End If
        Next
        While Not isPollingStopped
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' Plugs a simulated base into every connection, as when it is put into a USB port.
    ''' </summary>
    Public Shared Sub PlugIn(ByVal hidSerial As String)
        For Each connection As rf21x_api_Base In Connections()
            If connection.Find("hid://" & hidSerial) Is Nothing Then
                connection.bases.Add(New SimulatedBase With {.HidSerial = hidSerial, .DeviceSerial = hidSerial})
            End If
            connection.Plugged(True, hidSerial)
        Next
    End Sub

    ''' <summary>
    ''' Unplugs a simulated base from every connection. The event comes before the base is gone, so
    ''' that its handler can still read the serial number.
    ''' </summary>
    Public Shared Sub Unplug(ByVal hidSerial As String)
        For Each connection As rf21x_api_Base In Connections()
            Dim simulatedBase As SimulatedBase = connection.Find("hid://" & hidSerial)
            If simulatedBase Is Nothing Then Continue For
            connection.Plugged(False, hidSerial)
            connection.bases.Remove(simulatedBase)
        Next
    End Sub

    Private Sub Plugged(ByVal isPluggedIn As Boolean, ByVal hidSerial As String)
        Dim e As New EnjoyEventArgs With {.DeviceInstanceID = "hid://" & hidSerial}
        If isPluggedIn Then
            RaiseEvent EnjoyConnectedEvent(Me, e)
        Else
            RaiseEvent EnjoyDisconnectEvent(Me, e)
        End If
    End Sub

    Private Shared Function Connections() As rf21x_api_Base()
        SyncLock liveConnections
            Return liveConnections.ToArray()
        End SyncLock
    End Function

End Class
