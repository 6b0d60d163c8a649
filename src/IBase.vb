''' <summary>
''' Defines the contract for a base device: commands to connect, enable, configure groups, and open
''' or close polling, plus events reporting base properties, acknowledgements and keypad answers.
''' Callers read results back through the status, vote list, serial number and polling-group
''' properties.
''' </summary>
Public Interface IBase

    ''' <summary>
    ''' PollingGroups is passed ByRef, so a handler may assign a different PollingGroup back to the
    ''' raiser.
    ''' </summary>
    Event OnBaseProperties(ByVal portName As String, _
           ByVal BaseID As Long, ByVal BaseAddress As Long, ByVal BaseFirmwareMajor As Long, _
           ByVal BaseFirmwareMinor As Long, ByVal BaseSerialNumber As String, ByVal PollingMode As Long, ByRef PollingGroups As PollingGroup)

    Event OnBaseAcknowledge(ByVal portName As String)

    Event OnKeypadResponse(
                  ByVal sessionID As String,
                  ByVal portAddress As String,
                  ByVal baseID As Long, ByVal baseAddress As Long,
                  ByVal keypadAddress As Long, ByVal keypadSerialNumber As Long,
                  ByVal timeStamp As Long, ByVal batteryLevel As Long,
                  ByVal firmwareVersionMajor As Long, ByVal firmwareVersionMinor As Long, ByVal selectedOption As String)


    Property BaseStatus As Enums.BaseStatus

    Function Connect() As Boolean
    Sub DisConnect()
    Sub Enable()
    Sub Disable()
    ''' <summary>
    ''' Takes the ID and address as strings, whereas OnBaseProperties reports them as Long values.
    ''' </summary>
    Sub SetBaseIdentificationProperties(ByVal baseID As String, ByVal baseAddress As String)

    Sub SetGroups(ByVal objPollingGroup As PollingGroup)

    Sub SendOpenPollingMessageToBase(ByVal maxValidAnswerNumber As Integer, ByVal slideIndex As String)

    Sub SendClosePollingMessageToBase()

    Sub RequestBaseInformation()

    ReadOnly Property IsPollingOpened As Boolean

    ReadOnly Property SerialNumber() As String

    ReadOnly Property VoteList() As List(Of Response)

    ReadOnly Property KeypadPollingGroups() As PollingGroup

End Interface
