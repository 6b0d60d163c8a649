''' <summary>
''' A base on a serial port, driven through a SerialPortManager.
''' </summary>
Friend Class DorravoSerialPort
    Inherits DorravoPort

    ''' <summary>
    ''' The serial-side manager for this one base. It is created in the constructor, so the
    ''' overrides never see Nothing.
    ''' </summary>
    Private objPortManager As SerialPortManager

    Public Sub New(ByVal portAddress As String)
        ' The port name is the key this base is known by in events and log lines.
        _portAddress = portAddress
        Dim objDTOBaseProps As New DTOSerialBaseProperties
        objDTOBaseProps.PortName = portAddress
        objPortManager = New SerialPortManager(objDTOBaseProps)
        ' Wired in the constructor, so DorravoPort's handlers already listen before ConnectManager
        ' opens the port.
        AddHandler objPortManager.OnKeypadResponse, AddressOf Manager_OnKeypadResponse
        AddHandler objPortManager.OnBaseAcknowledge, AddressOf Manager_OnBaseAcknowledge
        AddHandler objPortManager.OnBaseProperties, AddressOf Manager_OnBaseProperties
    End Sub

    Protected Overrides Sub ConnectManager()
        objPortManager.Connect()
    End Sub

    Protected Overrides Sub DisconnectManager()
        objPortManager.DisConnect()
    End Sub

    Protected Overrides Sub OpenPolling(ByVal maxValidAnswerNumber As Integer, ByVal pollingGroups As Long)
        ' Vote processing is turned on before the base is told to poll.
        objPortManager.SendOpenPollingMessageToBase()
        ' Three steps in order: the open-polling message, then the keypad options with the highest
        ' valid answer and the group bitmask, then the polling control. The Ethernet port sends
        ' only the last two.
        objPortManager.SendSessionKeypadOptions(Enums.MessageTypeCodes.SessionKeypadOptions, maxValidAnswerNumber, pollingGroups)
        objPortManager.SendSessionPollingControl(Enums.MessageTypeCodes.SessionPollingControl)
    End Sub

    Protected Overrides Sub ClosePolling()
        ' After this returns, DorravoPort clears its polling flag. A throw here leaves the flag
        ' set.
        objPortManager.SendClosePollingMessage()
    End Sub

    Protected Overrides Sub SendPollingGroups(ByVal objPollingGroup As PollingGroup)
        ' Groups are sent under SessionKeypadOptions, the same type code OpenPolling uses for the
        ' options.
        objPortManager.SetPollingGroups(Enums.MessageTypeCodes.SessionKeypadOptions, objPollingGroup)
    End Sub

    Public Overrides Sub RequestBaseInformation()
        objPortManager.RequestBaseInformation(Enums.MessageTypeCodes.RequestBaseInformation)
    End Sub

    Public Overrides Sub SetBaseIdentificationProperties(ByVal baseID As String, ByVal baseAddress As String)
        objPortManager.SetBaseIdentificationProperties(Enums.MessageTypeCodes.BaseIdentificationProperties, baseID, baseAddress)
    End Sub

End Class
