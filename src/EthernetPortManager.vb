''' <summary>
''' Talks to a network-connected base in both directions through one shared Payload object. Commands
''' fill Payload's type code and bytes, and SendMessage hands the result of FormatForSending to
''' EthernetComm. Incoming bytes arrive in ParseMessage and are appended to ParsingBuffer, then
''' ProcessBuffer feeds them one at a time to Payload.LoadNextByte. On a complete message,
''' RaiseMessageReceivedEvent reads bytes at PayloadByte positions and raises a keypad-response,
''' acknowledge or base-properties event. Because sending and parsing share Payload, the type code
''' set by a send sits in the same object that incoming bytes fill.
''' </summary>
Friend Class EthernetPortManager

#Region " Delegates "

    ''' <summary>
    ''' responseSlideIndex receives Config.SessionID, and the Long parameters receive payload bytes
    ''' or values built by BytesToLong.
    ''' </summary>
    Public Delegate Sub OnKeypadResponseEventHandler(ByVal responseSlideIndex As String, ByVal baseID As Long, ByVal baseAddress As Long, ByVal keypadAddress As Long, ByVal keypadSerialNumber As Long, ByVal timeStamp As Long, ByVal batteryLevel As Long, ByVal firmwareVersionMajor As Long, ByVal firmwareVersionMinor As Long, ByVal selectedOption As Long)
    Public Delegate Sub OnBaseAcknowledgeEventHandler()
    Public Delegate Sub OnBasePropertiesEventHandler(ByVal baseID As Long, ByVal baseAddress As Long, ByVal baseFirmwareMajor As Long, ByVal baseFirmwareMinor As Long, ByVal baseSerialNumber As Long, ByVal PollingMode As Long, ByVal pollingGroups As Long)

#End Region

#Region " Declerations "

    Private objParsingState As Enums.ParsingState

    Private objEthernetComm As EthernetComm

    ''' <summary>
    ''' Elements run from 0 to 100000, but data lives from index 1 between ParsingFirst and
    ''' ParsingLast, so index 0 is never written; the array also serves as the SyncLock object.
    ''' </summary>
    Private ParsingBuffer(100000) As Byte
    ''' <summary>
    ''' ParsingFirst marks the first byte of the message not yet consumed, ParsingCurrent the next
    ''' byte to feed to Payload, and ParsingLast the last byte stored; ParsingLast below
    ''' ParsingFirst means nothing is stored.
    ''' </summary>
    Private ParsingFirst As Integer
    Private ParsingCurrent As Integer
    Private ParsingLast As Integer

    ''' <summary>
    ''' Counts MessageInvalid results, and SendClosePollingMessage resets it to 0.
    ''' </summary>
    Private _invalidVotes As Integer = 0

    Private objPayload As Payload

#End Region

#Region " Public Events "
    Public Event OnKeypadResponse As OnKeypadResponseEventHandler
    Public Event OnBaseAcknowledge As OnBaseAcknowledgeEventHandler
    Public Event OnBaseProperties As OnBasePropertiesEventHandler
#End Region

#Region " Properties "
    Public ReadOnly Property InvalidVotes() As Integer
        Get
            Return _invalidVotes
        End Get
    End Property
#End Region

#Region " Constructor "
    Public Sub New(ByVal objDTOBaseProps As DTOEthernetBaseProperties)

        objEthernetComm = New EthernetComm(Me, objDTOBaseProps.IPAddress, objDTOBaseProps.PortNumber, objDTOBaseProps.Interval)
        objPayload = New Payload

        ParsingFirst = 1
        ParsingCurrent = 1
        ParsingLast = 0

    End Sub
#End Region

#Region " Receive data "
    Public Sub ParseMessage(ByVal stream As System.Net.Sockets.NetworkStream, ByVal bytesTotal As Long)

        ' incomingBytes holds at most bytesTotal bytes and is copied from ParsingLast + 1, so the
        ' minus 1 keeps the last write at or below the top index. With ParsingLast 0:
        ' 100000 asked, written to 1..100000.
        Dim available As Long = ParsingBuffer.Length - ParsingLast - 1
        If bytesTotal > available Then bytesTotal = available
        If bytesTotal < 0 Then bytesTotal = 0
        ' When bytesTotal is 0 the upper bound is -1, which makes an empty array.
        Dim incomingBytes(bytesTotal - 1) As Byte

        If objParsingState = Enums.ParsingState.IDLE Then
            objParsingState = Enums.ParsingState.IDLE
            ' A read may return fewer bytes than asked for; only those are parsed.
            ReDim Preserve incomingBytes(stream.Read(incomingBytes, 0, bytesTotal) - 1)
            SyncLock ParsingBuffer
                If incomingBytes.Length > 0 Then
                    ' Appending after ParsingLast keeps any partial message left by the previous
                    ' ProcessBuffer, at indices 1 to ParsingLast, ahead of the new bytes.
                    incomingBytes.CopyTo(ParsingBuffer, ParsingLast + 1)
                    ParsingLast = ParsingLast + incomingBytes.Length
                End If
            End SyncLock
            objParsingState = Enums.ParsingState.IDLE
            ProcessBuffer()
        End If

    End Sub
#End Region

#Region " Connect to Base "
    Public Sub Connect()
        objEthernetComm.Connect()
        ' The base information request goes out right after the link opens, and its code shares
        ' the letter Q with SessionCancel.
        SendMessage(Enums.MessageTypeCodes.RequestBaseInformation)

    End Sub
#End Region

#Region " DisConnect from Base "
    Public Sub DisConnect()
        objEthernetComm.Disconnect()
    End Sub
#End Region

#Region " Set Base Identification Properties "

    ''' <summary>
    ''' CByte converts the numeric strings, so a value outside 0 to 255 throws OverflowException and
    ''' non-numeric text throws InvalidCastException, in both cases before anything is sent.
    ''' </summary>
    Public Sub SetBaseIdentificationProperties(ByVal messageType As Enums.MessageTypeCodes, ByVal baseID As String, ByVal baseAddress As String)
        objPayload.MessageTypeCode = messageType
        objPayload.Item(Enums.PayloadByte.BaseIdentificationProperties_BaseID) = CByte(baseID)
        objPayload.Item(Enums.PayloadByte.BaseIdentificationProperties_BaseAddress) = CByte(baseAddress)
        SendMessage(messageType)
    End Sub

#End Region

#Region " Set polling groups"
    Public Sub SetPollingGroups(ByVal messageType As Enums.MessageTypeCodes, ByVal objPollingGroup As PollingGroup)
        objPayload.MessageTypeCode = messageType
        ' Each range of one hundred keypads sets one bit, from bit 0 for 1 to 100 up to bit 4 for
        ' 401 to 500, so choosing the first and third ranges gives 1 + 4 = 5. The keypad masks and
        ' the options byte are cleared.
        Dim pollingGroups As Long = 0
        If objPollingGroup.OneToHundred Then pollingGroups += 1
        If objPollingGroup.HundredOneToTwoHundred Then pollingGroups += 2
        If objPollingGroup.TwoHundredOneToThreeHundred Then pollingGroups += 4
        If objPollingGroup.ThreeHundredOneToFourHundred Then pollingGroups += 8
        If objPollingGroup.FourHundredOneToFiveHundred Then pollingGroups += 16

        objPayload.Item(Enums.PayloadByte.SessionKeypadOptions_PollingGroups) = CByte(pollingGroups)
        objPayload.Item(Enums.PayloadByte.SessionKeypadOptions_KeypadMaskA) = 0
        objPayload.Item(Enums.PayloadByte.SessionKeypadOptions_KeypadMaskB) = 0
        objPayload.Item(Enums.PayloadByte.SessionKeypadOptions_ConfigurationOptions1) = 0
        SendMessage(messageType)
    End Sub
#End Region

#Region " Send Session Polling Control "
    Public Sub SendSessionPollingControl(ByVal messageType As Enums.MessageTypeCodes)

        objPayload.MessageTypeCode = messageType
        objPayload.Item(Enums.PayloadByte.SessionPollingControl_PollingMode) = 0 'always
        objPayload.Item(Enums.PayloadByte.SessionPollingControl_MaximumKeypadAddress) = 4 'up to 31.
        objPayload.Item(Enums.PayloadByte.SessionPollingControl_Timers) = 0 'for init confirmation period = 0 sec, and for init poll period = 30 min
        objPayload.Item(Enums.PayloadByte.SessionPollingControl_LinkTimeout) = 1
        SendMessage(messageType)

    End Sub
#End Region

    Public Sub SendClosePollingMessage()
        ' The close message is produced by EthernetComm itself and does not pass through Payload
        ' or SendMessage.
        objEthernetComm.SendClosePollingMessageToBase()
        _invalidVotes = 0
    End Sub

#Region " Set Session Keypad Options "
    Public Sub SetSessionKeypadOptions(ByVal PollingGroups As Integer)
        ' Stores the byte without sending it; SendSessionKeypadOptions and SetPollingGroups
        ' overwrite this same position.
        objPayload.Item(Enums.PayloadByte.SessionKeypadOptions_PollingGroups) = CByte(PollingGroups)
    End Sub

    ''' <summary>
    ''' tempBitmask enters as the polling-groups byte and is then reused for each mask, so its input
    ''' value reaches only the first byte, and it must lie in 0 to 255 or CByte throws
    ''' OverflowException.
    ''' </summary>
    Public Sub SendSessionKeypadOptions(ByVal messageType As Enums.MessageTypeCodes, ByVal maxValidAnswerNumber As Integer, ByVal tempBitmask As Long)

        objPayload.MessageTypeCode = messageType
        objPayload.Item(Enums.PayloadByte.SessionKeypadOptions_PollingGroups) = CByte(tempBitmask)
        ' Mask A clears one low bit per allowed answer, up to eight; for example, 3 answers gives
        ' 248, binary 1111 1000, with bits 0 to 2 clear. Counts 9 and 10 fall to Case Else and
        ' clear all eight bits.
        Select Case maxValidAnswerNumber
            Case 1
                tempBitmask = 254 '1111 1110
            Case 2
                tempBitmask = 252 '1111 1100
            Case 3
                tempBitmask = 248 '1111 1000
            Case 4
                tempBitmask = 240 '1111 0000
            Case 5
                tempBitmask = 224 '1110 0000
            Case 6
                tempBitmask = 192 '1100 0000
            Case 7
                tempBitmask = 128 '1000 0000
            Case 8
                tempBitmask = 0 '0000 0000
            Case Else
                tempBitmask = 0
        End Select
        objPayload.Item(Enums.PayloadByte.SessionKeypadOptions_KeypadMaskA) = CByte(tempBitmask) 'Valid Answer Count
        ' Mask B continues the count into bits 0 to 2: 9 answers clears bit 0 (6) and 10 clears
        ' bits 0 and 1 (4). Any count of 8 or less leaves 7, and a count of 0 or above 10 gives A
        ' 0 and B 7.
        Select Case maxValidAnswerNumber
            Case 9
                tempBitmask = 6 '0000 0110
            Case 10
                tempBitmask = 4 '0000 0100
            Case Else
                tempBitmask = 7 '0000 0111
        End Select
        objPayload.Item(Enums.PayloadByte.SessionKeypadOptions_KeypadMaskB) = CByte(tempBitmask)
        tempBitmask = 192 '1100 0000 'Enable options errors and status request
        objPayload.Item(Enums.PayloadByte.SessionKeypadOptions_ConfigurationOptions1) = CByte(tempBitmask)
        SendMessage(messageType)

    End Sub

    Public Sub SetInfo(ByVal messageType As Enums.MessageTypeCodes)
        ' Sets the type code only and sends nothing.
        objPayload.MessageTypeCode = messageType
    End Sub
#End Region

#Region " Set Request Base Information "
    Public Sub RequestBaseInformation(ByVal messageType As Enums.MessageTypeCodes)
        ' No payload bytes are set here, so whatever earlier calls left in objPayload stays there.
        objPayload.MessageTypeCode = messageType
        SendMessage(messageType)

    End Sub
#End Region

#Region " Process Buffer "
    ''' <summary>
    ''' Walks ParsingBuffer from ParsingCurrent, feeding one byte at a time to Payload, and a True
    ''' return means Payload has a status to act on. When ParsingCurrent passes ParsingLast, the
    ''' bytes from ParsingFirst on are moved down to index 1, so the next ParseMessage appends after
    ''' them. ParsingCurrent ends past these bytes, so they are not fed again.
    ''' </summary>
    Private Sub ProcessBuffer()

        Try

            Dim bReturn As Boolean
            Dim index As Integer

            Dim buffersAtLeastOneMessage As Boolean = False

            If objParsingState = Enums.ParsingState.IDLE Then
                objParsingState = Enums.ParsingState.IDLE
                Dim bolLoopDone As Boolean = False
                While bolLoopDone = False
                    SyncLock ParsingBuffer
                        bReturn = objPayload.LoadNextByte(ParsingBuffer(ParsingCurrent))
                    End SyncLock
                    ParsingCurrent = ParsingCurrent + 1
                    If bReturn = True Then
                        Select Case objPayload.StatusCode
                            Case Enums.MessageStatusCodes.InternalError
                            Case Enums.MessageStatusCodes.MessageComplete
                                ' A finished message moves ParsingFirst past it, so the compaction
                                ' below keeps none of its bytes.
                                ParsingFirst = ParsingCurrent
                                ' Keypad responses are raised here, inside the loop, one event per
                                ' message, so several arriving in one read are all reported.
                                If objPayload._messageTypeCode = Enums.MessageTypeCodes.KeypadResponseData Then RaiseMessageReceivedEvent()
                                buffersAtLeastOneMessage = True
                            Case Enums.MessageStatusCodes.MessageInvalid
                                ' On an invalid message the start moves one byte forward and
                                ' feeding restarts there; for example, bytes 5 to 9 rejected as a
                                ' message are tried again from 6.
                                _invalidVotes = _invalidVotes + 1
                                ParsingFirst = ParsingFirst + 1
                                ParsingCurrent = ParsingFirst
                        End Select
                    End If

                    If ParsingCurrent > ParsingLast Then
                        ' Example: with ParsingFirst 8 and ParsingLast 10, three bytes move to 1
                        ' to 3 and the loop leaves index at 4, so ParsingLast becomes 3 and
                        ' ParsingCurrent 4. When everything was consumed, the loop runs zero
                        ' times, index stays 1 and ParsingLast becomes 0. Copying upward works
                        ' because each source index is at or after its target.
                        For index = 1 To ParsingLast - ParsingFirst + 1
                            SyncLock ParsingBuffer
                                ParsingBuffer(index) = ParsingBuffer(ParsingFirst + index - 1)
                            End SyncLock
                        Next
                        ParsingFirst = 1
                        ParsingLast = index - 1
                        ParsingCurrent = ParsingLast + 1
                        bolLoopDone = True
                    End If
                End While
                objParsingState = Enums.ParsingState.IDLE
            End If

            ' Other message types are raised at most once per call, after the loop, from whatever
            ' objPayload holds when the loop ends.
            If buffersAtLeastOneMessage = True AndAlso objPayload._messageTypeCode <> Enums.MessageTypeCodes.KeypadResponseData Then
                RaiseMessageReceivedEvent()
            End If

        Catch ex As Exception
            ' The exception is logged and thrown again to the ParseMessage caller, and the parsing
            ' indices stay where the failure left them.
            objParsingState = Enums.ParsingState.IDLE
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " + ex.Message, "Details: " + ex.StackTrace, Enums.LogType.Errors)
            Throw ex

        End Try

    End Sub
#End Region

#Region " Receive messages "
    ''' <summary>
    ''' Returns True for the three handled types and False otherwise, and ProcessBuffer ignores the
    ''' result.
    ''' </summary>
    Private Function RaiseMessageReceivedEvent() As Boolean

        RaiseMessageReceivedEvent = True


        Select Case objPayload._messageTypeCode
            Case Enums.MessageTypeCodes.KeypadResponseData

                Dim groupNum As Integer
                Dim keypadAddr As Integer
                Dim keypadAddress As Integer


                Dim groupSize As Integer = 100
                groupNum = CInt(objPayload.Item(Enums.PayloadByte.KeypadResponseData_KeypadGroup))
                keypadAddr = CInt(objPayload.Item(Enums.PayloadByte.KeypadResponseData_KeypadAddress))
                ' Groups hold 100 keypads each, so group 2, address 17 becomes keypad 217.
                keypadAddress = (groupNum * groupSize) + keypadAddr

                ' BytesToLong joins three payload bytes for the serial number and two for the
                ' timestamp, most significant first.
                RaiseEvent OnKeypadResponse(Config.SessionID,
                                           objPayload.Item(Enums.PayloadByte.KeypadResponseData_BaseID),
                                           objPayload.Item(Enums.PayloadByte.KeypadResponseData_BaseAddress),
                                           keypadAddress,
                                           BytesToLong(0, objPayload.Item(Enums.PayloadByte.KeypadResponseData_SerialNumberMSB), objPayload.Item(Enums.PayloadByte.KeypadResponseData_SerialNumber), objPayload.Item(Enums.PayloadByte.KeypadResponseData_SerialNumberLSB)),
                                           BytesToLong(0, 0, objPayload.Item(Enums.PayloadByte.KeypadResponseData_TimestampMSB), objPayload.Item(Enums.PayloadByte.KeypadResponseData_TimestampLSB)),
                                           objPayload.Item(Enums.PayloadByte.KeypadResponseData_BatteryLevel),
                                           objPayload.Item(Enums.PayloadByte.KeypadResponseData_FirmwareVersionMajor),
                                           objPayload.Item(Enums.PayloadByte.KeypadResponseData_FirmwareVersionMinor),
                                           objPayload.Item(Enums.PayloadByte.KeypadResponseData_SelectedOption))
            Case Enums.MessageTypeCodes.BaseAcknowledge
                RaiseEvent OnBaseAcknowledge()

            Case Enums.MessageTypeCodes.BasePropertiesAndDefaultOperation
                RaiseEvent OnBaseProperties(objPayload.Item(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseID),
                                           objPayload.Item(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseAddress),
                                           objPayload.Item(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseFirmwareMajor),
                                           objPayload.Item(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseFirmwareMinor),
                                           BytesToLong(0, objPayload.Item(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseSerialNumberMSB), objPayload.Item(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseSerialNumber), objPayload.Item(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseSerialNumberLSB)),
                                           objPayload.Item(Enums.PayloadByte.BasePropertiesAndDefaultOperation_StartupPollingMode),
                                           objPayload.Item(Enums.PayloadByte.BasePropertiesAndDefaultOperation_PollingGroups))

            Case Else
                RaiseMessageReceivedEvent = False
        End Select

    End Function
#End Region

#Region " Supporting Methods "
    ''' <summary>
    ''' Joins four bytes, most significant first; for example, (0, 1, 2, 3) gives 65536 + 512 + 3 =
    ''' 66051.
    ''' </summary>
    Private Function BytesToLong(ByVal byte1 As Byte, ByVal byte2 As Byte, ByVal byte3 As Byte, ByVal byte4 As Byte) As Long
        Dim lngReturnValue As Long = 0

        ' Masking the top byte to seven bits keeps byte1 * &H1000000, computed as Integer, at most
        ' 127 * 16777216 = 2130706432, inside the Integer range; 255 would overflow it.
        byte1 = byte1 And &H7F

        lngReturnValue = lngReturnValue + (byte1 * &H1000000)
        lngReturnValue = lngReturnValue + (byte2 * &H10000)
        lngReturnValue = lngReturnValue + (byte3 * &H100)
        lngReturnValue = lngReturnValue + (byte4 * &H1)

        Return lngReturnValue

    End Function
#End Region

#Region " send message to base "
    ''' <summary>
    ''' Every command except the close message passes through here: it logs the type, stores it in
    ''' objPayload and writes the bytes from FormatForSending to EthernetComm.
    ''' </summary>
    Private Sub SendMessage(ByVal messageType As Enums.MessageTypeCodes)
        Dim message() As Byte

        Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name, " - Sending Message '" & messageType.ToString & "'", String.Empty, Enums.LogType.Information)

        objPayload.MessageTypeCode = messageType

        message = objPayload.FormatForSending
        objEthernetComm.Write(message)

    End Sub
#End Region

End Class
