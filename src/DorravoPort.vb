Imports System.Reflection

''' <summary>
''' What a serial and an Ethernet base share as an IBase: the events, raised with the base's port
''' address, and its status, serial number, polling groups and collected responses. Each subclass
''' drives its own port manager and hands the manager's events to the handlers here.
''' </summary>
Friend MustInherit Class DorravoPort
    Implements IBase

    ''' <summary>
    ''' The handlers below raise these events. Each event carries _portAddress, so a listener on
    ''' many bases can tell which one spoke.
    ''' </summary>
    Public Event OnBaseProperties As IBase.OnBasePropertiesEventHandler Implements IBase.OnBaseProperties
    Public Event OnBaseAcknowledge As IBase.OnBaseAcknowledgeEventHandler Implements IBase.OnBaseAcknowledge
    Public Event OnKeypadResponse As IBase.OnKeypadResponseEventHandler Implements IBase.OnKeypadResponse

    ''' <summary>
    ''' Set by each subclass constructor, either a serial port name or an IP address. It appears in
    ''' every event and in the error log line.
    ''' </summary>
    Protected _portAddress As String
    ''' <summary>
    ''' Only Connect, DisConnect, Enable and Disable move this, and none of them checks the current
    ''' value. Enable, for instance, sets Enabled even on a disconnected base, and sends nothing to
    ''' it.
    ''' </summary>
    Private _status As Enums.BaseStatus = Enums.BaseStatus.Disconnected
    ''' <summary>
    ''' Becomes True only after OpenPolling returns without throwing. It becomes False on close and
    ''' on disconnect.
    ''' </summary>
    Private _isPollingOpened As Boolean = False
    ''' <summary>
    ''' Stays Nothing until the first base properties report arrives.
    ''' </summary>
    Private _serialNumber As String
    ''' <summary>
    ''' Replaced as a whole both by SetGroups and by each base properties report, whichever comes
    ''' last.
    ''' </summary>
    Private _keypadPollingGroups As New PollingGroup
    ''' <summary>
    ''' VoteList hands out this same list object, not a copy. Readers therefore share it with the
    ''' handler that appends under a lock on it.
    ''' </summary>
    Private _voteList As New List(Of Response)

    Public Property BaseStatus() As Enums.BaseStatus Implements IBase.BaseStatus
        Get
            Return _status
        End Get
        Set(ByVal value As Enums.BaseStatus)
            _status = value
        End Set
    End Property

    Public ReadOnly Property IsPollingOpened() As Boolean Implements IBase.IsPollingOpened
        Get
            Return _isPollingOpened
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As String Implements IBase.SerialNumber
        Get
            Return _serialNumber
        End Get
    End Property

    Public ReadOnly Property VoteList() As List(Of Response) Implements IBase.VoteList
        Get
            Return _voteList
        End Get
    End Property

    Public ReadOnly Property KeypadPollingGroups() As PollingGroup Implements IBase.KeypadPollingGroups
        Get
            Return _keypadPollingGroups
        End Get
    End Property

    ''' <summary>
    ''' Opens the connection and asks the base for its properties; throws when it can't.
    ''' </summary>
    Protected MustOverride Sub ConnectManager()
    Protected MustOverride Sub DisconnectManager()
    ''' <summary>
    ''' Sends the session keypad options and the polling control.
    ''' </summary>
    Protected MustOverride Sub OpenPolling(ByVal maxValidAnswerNumber As Integer, ByVal pollingGroups As Long)
    Protected MustOverride Sub ClosePolling()
    Protected MustOverride Sub SendPollingGroups(ByVal objPollingGroup As PollingGroup)
    Public MustOverride Sub RequestBaseInformation() Implements IBase.RequestBaseInformation
    Public MustOverride Sub SetBaseIdentificationProperties(ByVal baseID As String, ByVal baseAddress As String) Implements IBase.SetBaseIdentificationProperties

    ''' <summary>
    ''' Returns whether the connection opened.
    ''' </summary>
    Public Function Connect() As Boolean Implements IBase.Connect
        Try
            ' ConnectManager throws on failure. The status therefore becomes Connected only when
            ' it returns.
            ConnectManager()
            BaseStatus = Enums.BaseStatus.Connected
            Return True
        Catch ex As Exception
            ' The exception is logged with the port address and swallowed. The caller sees only
            ' False, and the status is left as it was.
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - " & _portAddress & " - Exception: " + ex.Message, "Details: " + ex.StackTrace, Enums.LogType.Errors)
            Return False
        End Try
    End Function

    Public Sub DisConnect() Implements IBase.DisConnect
        ' The manager is disconnected first. If that throws, the polling flag and the status keep
        ' their old values.
        DisconnectManager()
        _isPollingOpened = False
        BaseStatus = Enums.BaseStatus.Disconnected
    End Sub

    Public Sub Enable() Implements IBase.Enable
        BaseStatus = Enums.BaseStatus.Enabled
    End Sub

    Public Sub Disable() Implements IBase.Disable
        BaseStatus = Enums.BaseStatus.Disabled
    End Sub

    Public Sub SendOpenPollingMessageToBase(ByVal maxValidAnswerNumber As Integer, ByVal slideIndex As String) Implements IBase.SendOpenPollingMessageToBase
        ' This is a Shared field. Opening a poll on any base overwrites the session ID for every
        ' base in the process.
        Config.SessionID = slideIndex
        ' One bit for each block of 100 keypads, bit 0 for 1-100 up to bit 4 for 401-500.
        Dim pollingGroups As Long = 0
        ' For example, groups 1-100 and 301-400 give 1 + 8 = 9. Manager_OnBaseProperties decodes
        ' the same bits.
        If _keypadPollingGroups.OneToHundred Then pollingGroups += 1
        If _keypadPollingGroups.HundredOneToTwoHundred Then pollingGroups += 2
        If _keypadPollingGroups.TwoHundredOneToThreeHundred Then pollingGroups += 4
        If _keypadPollingGroups.ThreeHundredOneToFourHundred Then pollingGroups += 8
        If _keypadPollingGroups.FourHundredOneToFiveHundred Then pollingGroups += 16
        ' The flag is set after the send, so a throw from OpenPolling leaves IsPollingOpened
        ' False.
        OpenPolling(maxValidAnswerNumber, pollingGroups)
        _isPollingOpened = True
    End Sub

    Public Sub SendClosePollingMessageToBase() Implements IBase.SendClosePollingMessageToBase
        ClosePolling()
        _isPollingOpened = False
    End Sub

    Public Sub SetGroups(ByVal objPollingGroup As PollingGroup) Implements IBase.SetGroups
        ' The local copy changes before the send. If SendPollingGroups throws, KeypadPollingGroups
        ' already holds the new groups.
        _keypadPollingGroups = objPollingGroup
        SendPollingGroups(objPollingGroup)
    End Sub

    Protected Sub Manager_OnKeypadResponse(ByVal responseSlideIndex As String, ByVal baseID As Long, ByVal baseAddress As Long, ByVal keypadAddress As Long, ByVal keypadSerialNumber As Long, ByVal timeStamp As Long, ByVal batteryLevel As Long, ByVal firmwareVersionMajor As Long, ByVal firmwareVersionMinor As Long, ByVal selectedOption As Long)
        SyncLock _voteList
            ' Locked on the list object itself, because VoteList exposes that same list to
            ' readers.
            _voteList.Add(Utility.CreateVote(selectedOption.ToString(), keypadAddress, keypadSerialNumber.ToString(), timeStamp))
        End SyncLock
        ' Raised outside the lock, so a slow handler doesn't hold up other appends. The numeric
        ' option becomes a string to match the IBase signature.
        RaiseEvent OnKeypadResponse(responseSlideIndex, _portAddress, baseID, baseAddress, keypadAddress, keypadSerialNumber, timeStamp, batteryLevel, firmwareVersionMajor, firmwareVersionMinor, selectedOption.ToString())
    End Sub

    Protected Sub Manager_OnBaseAcknowledge()
        RaiseEvent OnBaseAcknowledge(_portAddress)
    End Sub

    ''' <summary>
    ''' The serial number is reported as six hex digits, as Response.KeypadSerial writes serials.
    ''' A handler may replace the polling groups; the replacement is kept.
    ''' </summary>
    Protected Sub Manager_OnBaseProperties(ByVal baseID As Long, ByVal baseAddress As Long, ByVal baseFirmwareMajor As Long, ByVal baseFirmwareMinor As Long, ByVal baseSerialNumber As Long, ByVal PollingMode As Long, ByVal pollingGroups As Long)
        ' For example, 2748 is hex ABC, which becomes "000ABC". PadLeft only pads, so longer
        ' serials keep all their digits.
        _serialNumber = Hex(baseSerialNumber).PadLeft(6, "0"c)
        ' The inverse of SendOpenPollingMessageToBase's encoding. Bits above 16 are ignored, so 9
        ' sets only OneToHundred and ThreeHundredOneToFourHundred.
        _keypadPollingGroups = New PollingGroup With {
            .OneToHundred = (pollingGroups And 1) <> 0,
            .HundredOneToTwoHundred = (pollingGroups And 2) <> 0,
            .TwoHundredOneToThreeHundred = (pollingGroups And 4) <> 0,
            .ThreeHundredOneToFourHundred = (pollingGroups And 8) <> 0,
            .FourHundredOneToFiveHundred = (pollingGroups And 16) <> 0}
        RaiseEvent OnBaseProperties(_portAddress, baseID, baseAddress, baseFirmwareMajor, baseFirmwareMinor, _serialNumber, PollingMode, _keypadPollingGroups)
    End Sub

End Class
