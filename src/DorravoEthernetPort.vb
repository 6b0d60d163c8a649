''' <summary>
''' A base on a TCP connection, driven through an EthernetPortManager.
''' </summary>
Friend Class DorravoEthernetPort
    Inherits DorravoPort

    ''' <summary>
    ''' The TCP-side manager for this one base. It is created in the constructor, so every override
    ''' below can delegate to it.
    ''' </summary>
    Private objPortManager As EthernetPortManager

    Public Sub New(ByVal ipAddress As String)
        ' Set first, so every event DorravoPort re-raises and every error it logs names this base
        ' by its IP address.
        _portAddress = ipAddress
        Dim objDTOBaseProps As New DTOEthernetBaseProperties
        objDTOBaseProps.IPAddress = ipAddress
        objPortManager = New EthernetPortManager(objDTOBaseProps)
        ' The manager's three events go to DorravoPort's handlers, which add the port address and
        ' re-raise them as IBase events. They are wired here, before ConnectManager can run, so
        ' the first properties report already has a listener.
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
        ' The keypad options, carrying the highest valid answer and the polling-group bitmask, go
        ' before the polling control. Unlike the serial port, no separate open-polling message
        ' precedes them.
        objPortManager.SendSessionKeypadOptions(Enums.MessageTypeCodes.SessionKeypadOptions, maxValidAnswerNumber, pollingGroups)
        objPortManager.SendSessionPollingControl(Enums.MessageTypeCodes.SessionPollingControl)
    End Sub

    Protected Overrides Sub ClosePolling()
        objPortManager.SendClosePollingMessage()
    End Sub

    Protected Overrides Sub SendPollingGroups(ByVal objPollingGroup As PollingGroup)
        ' Groups go out under the same SessionKeypadOptions type code that OpenPolling uses for
        ' the options.
        objPortManager.SetPollingGroups(Enums.MessageTypeCodes.SessionKeypadOptions, objPollingGroup)
    End Sub

    Public Overrides Sub RequestBaseInformation()
        objPortManager.RequestBaseInformation(Enums.MessageTypeCodes.RequestBaseInformation)
    End Sub

    Public Overrides Sub SetBaseIdentificationProperties(ByVal baseID As String, ByVal baseAddress As String)
        objPortManager.SetBaseIdentificationProperties(Enums.MessageTypeCodes.BaseIdentificationProperties, baseID, baseAddress)
    End Sub

End Class
