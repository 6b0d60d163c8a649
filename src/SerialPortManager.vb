Imports System.IO.Ports
Imports System.Threading
Imports System.Reflection

''' <summary>
''' Buffers raw serial chunks, parses them on a worker thread one byte at a time through a Payload,
''' and raises vote, acknowledgement and base-property events. Outgoing commands are built in that
''' same Payload object.
''' </summary>
Friend Class SerialPortManager

    'Creating Instance of SerialPortComm class which is used to Connect,Write, Close and set Base Properties
    Private objSerialPortComm As SerialPortComm
    Private tParseMessage As Thread
    Private parsingQueue As LinkedList(Of Byte())

    ''' <summary>
    ''' When False, incoming chunks are dropped, the queue is cleared and the parse buffer is reset,
    ''' so no votes are raised.
    ''' </summary>
    Private gRaiseVoteEventsFlag As Boolean = True

    'Creating ParsingBuffer
    Private ParsingBuffer(100000) As Byte

    ''' <summary>
    ''' These three form a window over ParsingBuffer. ParsingFirst is where the current message
    ''' began, ParsingCurrent is the next byte to feed, and ParsingLast is the last filled index.
    ''' Index 0 is never written.
    ''' </summary>
    Private ParsingFirst As Integer
    Private ParsingCurrent As Integer
    Private ParsingLast As Integer 'LastPosition contains Length of buffer

    'Changes in the version 1.1 Get a invalid vote count
    Private _invalidVotes As Integer = 0

    Public ReadOnly Property InvalidVotes() As Integer
        Get
            Return _invalidVotes
        End Get
    End Property

    'Creating Instance of Payload Class
    Private objPayload As Payload

    ''' <summary>
    ''' Holds the flag value that the base-properties reply restores: the one saved by
    ''' RequestBaseInformation, or the one a poll set by opening or closing since.
    ''' </summary>
    Private tempGRaiseVoteEventsFlag = True

    Public Sub New(ByVal objDTOBaseProps As DTOSerialBaseProperties)

        'Creating SerialPortComm Object

        objSerialPortComm = New SerialPortComm(objDTOBaseProps, Me)
        parsingQueue = New LinkedList(Of Byte())()
        'Creating new instance of Payload class

        objPayload = New Payload()

        'Initializing Parsing Window
        ParsingFirst = 1
        ParsingCurrent = 1
        ' The window starts empty: ParsingLast 0 lies before the first used index, 1.
        ParsingLast = 0

    End Sub

    ''' <summary>
    ''' Function to add received byte streams to List
    ''' </summary>
    ''' <param name="inputStream"></param>
    ''' <remarks></remarks>
    Public Sub AddToList(ByVal inputStream() As Byte)
        If inputStream IsNot Nothing Then
            SyncLock parsingQueue
                ' While vote events are off, incoming chunks are dropped here.
                ' RequestBaseInformation turns the flag on so its reply is kept.
                If gRaiseVoteEventsFlag Then
                    parsingQueue.AddLast(inputStream)
                End If
                ' A new parser thread is created only when none exists or the last one has ended,
                ' since a finished thread cannot be restarted. This runs under the queue's lock, as
                ' the parser's check for an empty queue does, so a chunk is never left unparsed.
                If (tParseMessage Is Nothing OrElse tParseMessage.ThreadState = Threading.ThreadState.Stopped OrElse tParseMessage.ThreadState = Threading.ThreadState.Aborted OrElse tParseMessage.ThreadState = Threading.ThreadState.AbortRequested) Then
                    tParseMessage = New Thread(New ThreadStart(AddressOf ThreadProcessBuffer))
                    tParseMessage.Start()
                End If
                If tParseMessage.ThreadState <> Threading.ThreadState.Running AndAlso tParseMessage.ThreadState <> Threading.ThreadState.WaitSleepJoin AndAlso tParseMessage.ThreadState <> Threading.ThreadState.Stopped Then
                    tParseMessage.Start()
                End If
            End SyncLock
        End If
    End Sub



    ''' <summary>
    ''' This function is used to set Connection and Send RequestBaseInformation
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Connect()
        objSerialPortComm.Connect()
        ' The reply is BasePropertiesAndDefaultOperation and is raised through OnBaseProperties.
        ' Unlike RequestBaseInformation, this path neither saves nor forces the vote-events flag.
        SendMessage(Enums.MessageTypeCodes.RequestBaseInformation)
    End Sub

    ''' <summary>
    ''' This function is used to call Disconnect Function of Serial Port Class
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DisConnect()

        objSerialPortComm.Disconnect()

    End Sub


    ''' <summary>
    ''' This function is used to set Properties of Base like BaseID,BaseAddress
    ''' </summary>
    ''' <param name="messageType"></param>
    ''' <param name="baseID"></param>
    ''' <param name="baseAddress"></param>
    ''' <remarks></remarks>
    Public Sub SetBaseIdentificationProperties(ByVal messageType As Enums.MessageTypeCodes, ByVal baseID As String, ByVal baseAddress As String)

        objPayload.MessageTypeCode = messageType
        objPayload(Enums.PayloadByte.BaseIdentificationProperties_BaseID) = baseID
        objPayload(Enums.PayloadByte.BaseIdentificationProperties_BaseAddress) = baseAddress
        SendMessage(messageType)
    End Sub

    ''' <summary>
    ''' This function set the Polling Groups Command 
    ''' </summary>
    ''' <param name="messageType"></param>
    ''' <param name="objPollingGroup"></param>
    ''' <remarks></remarks>
    Public Sub SetPollingGroups(ByVal messageType As Enums.MessageTypeCodes, ByVal objPollingGroup As PollingGroup)
        objPayload.MessageTypeCode = messageType

        'This variable hold the desired Polling Groups
        Dim tempKeypadConfig As Long = 0
        If objPollingGroup.OneToHundred Then
            'If OneToHundred = True Then add Decimal Value =1 to tempKeypadConfig variable
            tempKeypadConfig = tempKeypadConfig + 1
        End If
        If objPollingGroup.HundredOneToTwoHundred Then
            'If HundredOneToTwoHundred = True Then add Decimal Value =2 to tempKeypadConfig variable
            tempKeypadConfig = tempKeypadConfig + 2
        End If
        If objPollingGroup.TwoHundredOneToThreeHundred Then
            'If TwoHundredOneToThreeHundred = True Then add Decimal Value =4 to tempKeypadConfig variable
            tempKeypadConfig = tempKeypadConfig + 4
        End If
        If objPollingGroup.ThreeHundredOneToFourHundred Then
            'If ThreeHundredOneToFourHundred = True Then add Decimal Value =8 to tempKeypadConfig variable
            tempKeypadConfig = tempKeypadConfig + 8
        End If
        If objPollingGroup.FourHundredOneToFiveHundred Then
            'If FourHundredOneToFiveHundred = True Then add Decimal Value =16 to tempKeypadConfig variable
            tempKeypadConfig = tempKeypadConfig + 16
        End If

        ' Each 100-keypad range is one bit, so the sum is at most 31 and CByte cannot overflow.
        ' Example: 1-100 and 201-300 give 1 + 4 = 5.
        objPayload(Enums.PayloadByte.SessionKeypadOptions_PollingGroups) = CByte(tempKeypadConfig)
        ' Both keypad masks and the configuration options are cleared. Because the payload is
        ' shared, this undoes masks set by SendSessionKeypadOptions.
        objPayload(Enums.PayloadByte.SessionKeypadOptions_KeypadMaskA) = 0
        objPayload(Enums.PayloadByte.SessionKeypadOptions_KeypadMaskB) = 0
        objPayload(Enums.PayloadByte.SessionKeypadOptions_ConfigurationOptions1) = 0

        SendMessage(messageType)
    End Sub

    ''' <summary>
    ''' This function sets the SessionPolling Control like Polling Mode,MaximumKeypadAddress, LinkTimeout etc then send the Command to Base
    ''' </summary>
    ''' <param name="messageType"></param>
    ''' <remarks></remarks>
    Public Sub SendSessionPollingControl(ByVal messageType As Enums.MessageTypeCodes)

        objPayload.MessageTypeCode = messageType
        'Sets the Polling Mode as Endless
        objPayload(Enums.PayloadByte.SessionPollingControl_PollingMode) = 0

        'This function sets the MaximumKeypadAddress
        objPayload(Enums.PayloadByte.SessionPollingControl_MaximumKeypadAddress) = 4

        objPayload(Enums.PayloadByte.SessionPollingControl_Timers) = 0
        objPayload(Enums.PayloadByte.SessionPollingControl_LinkTimeout) = 1

        SendMessage(messageType)

    End Sub

    ''' <summary>
    ''' This function does the Parsing to generate Response Object.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ThreadProcessBuffer()
        ' This runs on its own thread and drains the queue one chunk at a time. It exits when the
        ' queue is empty, and AddToList starts a new thread for the next chunk.
        Try
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Thread to Process Messages Is Started", String.Empty, Enums.LogType.Information)
            Do
                Dim totalMessages As Integer = 0
                SyncLock parsingQueue
                    totalMessages = parsingQueue.Count
                    If totalMessages = 0 Then
                        ' AddToList starts a new thread for the next chunk.
                        tParseMessage = Nothing
                        Exit Do
                    End If
                End SyncLock
                ' When polling is closed, queued chunks are discarded instead of parsed, and so is a
                ' partial message in the parse buffer.
                If Not gRaiseVoteEventsFlag Then
                    SyncLock parsingQueue
                        parsingQueue.Clear()
                        ResetBase()
                        Exit Do
                    End SyncLock
                End If

                Dim inputStream() As Byte
                Try
                    SyncLock parsingQueue
                        inputStream = parsingQueue.First.Value
                        parsingQueue.RemoveFirst()
                    End SyncLock

                    If Not inputStream Is Nothing Then
                        SyncLock ParsingBuffer
                            'Checking length od Incoming Data as Buffer Size
                            If (inputStream.Length > ParsingBuffer.Length) Then
                                ReDim Preserve ParsingBuffer(inputStream.Length)
                            End If
                            'Checking Inputstream Length > 0
                            If inputStream.Length > 0 Then
                                'Copying Input Streams to Parsing Buffer
                                inputStream.CopyTo(ParsingBuffer, ParsingLast + 1)
                                ' Chunks are appended after ParsingLast, so a message split across
                                ' reads is parsed as one.
                                ParsingLast = ParsingLast + inputStream.Length
                            End If
                        End SyncLock
                        ' Parsing runs after every chunk, since a message may complete in any of
                        ' them.
                        If gRaiseVoteEventsFlag Then
                            ProcessBuffer()
                        Else
                            Exit Do
                        End If
                    Else
                        Continue Do
                    End If
                Catch ex As Exception
                    Throw ex
                End Try
            Loop
        Catch ex As Exception
            ' The exception ends this thread, which runs in the background, so it is logged and not
            ' rethrown; AddToList starts a new thread for the next chunk.
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " + ex.Message, "Details: " + ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub
    ''' <summary>
    ''' Method to Process the Byte Stream whether Acknowledge or Response
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ProcessBuffer()
        Dim returnPayload As Boolean
        Dim index As Integer
        Dim currentByte As Byte

        Dim isRecievedMessageComplete As Boolean = False
        Dim isMoveNextWindow As Boolean = False
        ' Each pass feeds one byte to the payload. The loop ends only when the buffered bytes run
        ' out or vote events are turned off.
        While Not isMoveNextWindow
            Try
                SyncLock ParsingBuffer
                    currentByte = ParsingBuffer(ParsingCurrent)
                End SyncLock

                If gRaiseVoteEventsFlag Then
                    returnPayload = objPayload.LoadNextByte(currentByte)
                Else
                    ' With vote events off, the window is dropped instead of parsed, so a partial
                    ' message from before the poll closed cannot join bytes from the next poll.
                    ResetBase()
                    Exit While
                End If

                ParsingCurrent = ParsingCurrent + 1

            Catch exi As Exception
                Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " + exi.Message, "Details: " + exi.StackTrace, Enums.LogType.Errors)
            End Try

            If returnPayload Then
                Select Case objPayload.StatusCode
                    Case Enums.MessageStatusCodes.MessageComplete
                        'If Message is Complete then Change the ParsingFirst as ParsingCurrent
                        ParsingFirst = ParsingCurrent
                        ' Votes are raised here, once per completed message, because one chunk may
                        ' hold many votes. Other message types wait until the loop ends.
                        If (gRaiseVoteEventsFlag AndAlso (objPayload._messageTypeCode = Enums.MessageTypeCodes.KeypadResponseData)) Then
                            'Raise Events
                            RaiseMessageReceivedEvent()
                        End If

                        isRecievedMessageComplete = True
                    Case Enums.MessageStatusCodes.MessageInvalid
                        ' Each MessageInvalid verdict adds to InvalidVotes.
                        _invalidVotes += 1
                        ' This only runs when the connection came through the BaseController
                        ' detection path. Clearing isPVCConnectCalled below makes the disconnect
                        ' happen at most once per such connect.
                        If BaseController.isPVCConnectCalled = True AndAlso Not String.IsNullOrEmpty(BaseController.portName) Then
                            Dim basecontrlObj As New BaseController()
                            basecontrlObj.DisconnectBase(BaseController.portName)
                            BaseController.isDetectedBasePVC = False
                            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Disconect Device from Port : " & BaseController.portName & "Invalid Responses : " & ParsingBuffer(ParsingCurrent - 1) & "," & ParsingBuffer(ParsingCurrent) & "," & ParsingBuffer(ParsingCurrent + 1) & "," & ParsingBuffer(ParsingCurrent + 2) & "," & ParsingBuffer(ParsingCurrent + 3) & "," & ParsingBuffer(ParsingCurrent + 4) & "," & ParsingBuffer(ParsingCurrent + 5) & "," & ParsingBuffer(ParsingCurrent + 6) & "," & ParsingBuffer(ParsingCurrent + 7) & "," & ParsingBuffer(ParsingCurrent + 8) & "," & ParsingBuffer(ParsingCurrent + 9) & "," & ParsingBuffer(ParsingCurrent + 10), String.Empty, Enums.LogType.Information)
                            BaseController.isPVCConnectCalled = False
                        End If
                        'If Message is Incomplete Move the ParsingFirst window to 1 position ahead
                        ParsingFirst = ParsingFirst + 1
                        ' An invalid message restarts parsing one byte after where that message
                        ' began, so the parser slides forward byte by byte until a valid frame
                        ' lines up. The bytes after the new start are fed to the payload again.
                        ParsingCurrent = ParsingFirst

                    ' An internal error disconnects the base like an invalid message does, but it
                    ' does not move the window, so parsing continues at the next byte.
                    Case Enums.MessageStatusCodes.InternalError
                        If BaseController.isPVCConnectCalled = True AndAlso Not String.IsNullOrEmpty(BaseController.portName) Then
                            Dim basecontrlObj1 As New BaseController()
                            basecontrlObj1.DisconnectBase(BaseController.portName)
                            BaseController.isDetectedBasePVC = False
                            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Disconect Device from Port : " & BaseController.portName & "Invalid Responses : " & ParsingBuffer(ParsingCurrent - 1) & "," & ParsingBuffer(ParsingCurrent) & "," & ParsingBuffer(ParsingCurrent + 1) & "," & ParsingBuffer(ParsingCurrent + 2) & "," & ParsingBuffer(ParsingCurrent + 3) & "," & ParsingBuffer(ParsingCurrent + 4) & "," & ParsingBuffer(ParsingCurrent + 5) & "," & ParsingBuffer(ParsingCurrent + 6) & "," & ParsingBuffer(ParsingCurrent + 7) & "," & ParsingBuffer(ParsingCurrent + 8) & "," & ParsingBuffer(ParsingCurrent + 9) & "," & ParsingBuffer(ParsingCurrent + 10), String.Empty, Enums.LogType.Information)
                            BaseController.isPVCConnectCalled = False
                        End If
                    Case Else
                End Select
            End If

            'Changes in the version 1.1 Moving the ParsingBuffer array to start so that buffer size minimizes

            If ParsingCurrent > ParsingLast Then
                ' Once every buffered byte has been fed, the unfinished message from ParsingFirst
                ' to ParsingLast is copied down to start at index 1, so the buffer does not grow
                ' from chunk to chunk. Example: with ParsingFirst 41 and ParsingLast 50, bytes 41
                ' to 50 move to 1 to 10. ParsingCurrent is then set past the copied bytes, so
                ' bytes already fed to the payload are not fed again, and the loop ends until the
                ' next chunk arrives.
                For index = 1 To ParsingLast - ParsingFirst + 1
                    SyncLock ParsingBuffer
                        ParsingBuffer(index) = ParsingBuffer(ParsingFirst + index - 1)
                    End SyncLock
                Next
                ParsingFirst = 1
                ' The For leaves index one past the last index copied.
                ParsingLast = index - 1
                ParsingCurrent = ParsingLast + 1
                isMoveNextWindow = True
            End If


        End While

        ' Only one non-vote event is raised per call, and it uses the payload's message type when
        ' the loop ends. Several acknowledgements in one chunk therefore produce a single event.
        If (isRecievedMessageComplete AndAlso objPayload._messageTypeCode <> Enums.MessageTypeCodes.KeypadResponseData) Then
            RaiseMessageReceivedEvent()
        End If
    End Sub

    ''' <summary>
    ''' Method that resets the Parsing Buffer object
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetBase()

        SyncLock ParsingBuffer
            ReDim ParsingBuffer(100000)
            ParsingFirst = 1
            ParsingCurrent = 1
            ParsingLast = 0
        End SyncLock

    End Sub


    ''' <summary>
    ''' This method genarates the Vote object on basis of GraiseVoteEventFlag and raises the VoteReceived event to the application.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RaiseMessageReceivedEvent() As Boolean

        Dim bMessageReceivedFlag As Boolean = True
        Dim keypadAddress As Integer
        Dim keypadGroup As Integer
        Dim keypadID As Integer
        Dim groupSize As Integer

        Select Case objPayload._messageTypeCode

            Case Enums.MessageTypeCodes.KeypadResponseData

                'Changes in the version 1.1 Corrected the Vote Response
                groupSize = 100
                ' In the event below, the keypad serial is built from three bytes, most
                ' significant first, and the timestamp from two. Example: serial bytes 1, 2, 3
                ' give 66051, and timestamp bytes 1, 44 give 300. The first event argument is
                ' Config.SessionID.
                keypadGroup = objPayload(Enums.PayloadByte.KeypadResponseData_KeypadGroup)
                keypadAddress = objPayload(Enums.PayloadByte.KeypadResponseData_KeypadAddress)
                ' Example: group 2 and address 15 give keypad 215.
                keypadID = keypadGroup * groupSize + keypadAddress

                'Raise Vote Receive event to Application
                RaiseEvent OnKeypadResponse(Config.SessionID, objPayload(Enums.PayloadByte.KeypadResponseData_BaseID), objPayload(Enums.PayloadByte.KeypadResponseData_BaseAddress), keypadID, BytesToLong(0, objPayload(Enums.PayloadByte.KeypadResponseData_SerialNumberMSB), objPayload(Enums.PayloadByte.KeypadResponseData_SerialNumber), objPayload(Enums.PayloadByte.KeypadResponseData_SerialNumberLSB)), BytesToLong(0, 0, objPayload(Enums.PayloadByte.KeypadResponseData_TimestampMSB), objPayload(Enums.PayloadByte.KeypadResponseData_TimestampLSB)), objPayload(Enums.PayloadByte.KeypadResponseData_BatteryLevel), objPayload(Enums.PayloadByte.KeypadResponseData_FirmwareVersionMajor), objPayload(Enums.PayloadByte.KeypadResponseData_FirmwareVersionMinor), objPayload(Enums.PayloadByte.KeypadResponseData_SelectedOption))
            Case Enums.MessageTypeCodes.BaseAcknowledge
                RaiseEvent OnBaseAcknowledge()

            Case Enums.MessageTypeCodes.BasePropertiesAndDefaultOperation
                ' Restores the flag that RequestBaseInformation saved, now that its reply has
                ' arrived. If no reply ever comes, the flag stays True.
                Me.gRaiseVoteEventsFlag = tempGRaiseVoteEventsFlag

                RaiseEvent OnBaseProperties(objPayload(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseID), objPayload(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseAddress), objPayload(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseFirmwareMajor), objPayload(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseFirmwareMinor), BytesToLong(0, objPayload(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseSerialNumberMSB), objPayload(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseSerialNumber), objPayload(Enums.PayloadByte.BasePropertiesAndDefaultOperation_BaseSerialNumberLSB)), objPayload(Enums.PayloadByte.BasePropertiesAndDefaultOperation_StartupPollingMode), objPayload(Enums.PayloadByte.BasePropertiesAndDefaultOperation_PollingGroups))
            Case Else
                ' Other message types raise nothing and return False.
                bMessageReceivedFlag = False
        End Select
        Return bMessageReceivedFlag
    End Function

    ''' <summary>
    ''' Method that translates four bytes into a Long value
    ''' </summary>
    ''' <param name="byte1"></param>
    ''' <param name="byte2"></param>
    ''' <param name="byte3"></param>
    ''' <param name="byte4"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BytesToLong(ByVal byte1 As Byte, ByVal byte2 As Byte, ByVal byte3 As Byte, ByVal byte4 As Byte) As Long
        ' byte1 is the most significant byte and keeps only its low 7 bits, so the result lies
        ' between 0 and 2147483647. Example: (0, 1, 2, 3) gives 65536 + 512 + 3 = 66051. The
        ' Double factors are exact for these powers of 256.
        Dim lngTranslated As Long = 0
        Dim factor As Double

        'First we translate byte1
        byte1 = byte1 And CByte(&H7F)
        factor = 256 ^ 3
        lngTranslated = lngTranslated + byte1 * factor

        'Then we translate byte2
        factor = 256 ^ 2
        lngTranslated = lngTranslated + byte2 * factor

        'Then we translate byte3
        factor = 256 ^ 1
        lngTranslated = lngTranslated + byte3 * factor

        'Then we translate byte4
        factor = 256 ^ 0
        lngTranslated = lngTranslated + byte4 * factor

        Return lngTranslated

    End Function


    ''' <summary>
    ''' Method to set gRaiseVoteEventsFlag which decides whether to Raise Voting Event or Discard all the Vote Responses 
    ''' </summary>
    ''' <param name="bRaiseVoteEventsFlag"></param>
    ''' <remarks></remarks>
    Private Sub RaiseVoteReceivedEvents(ByVal bRaiseVoteEventsFlag As Boolean)
        ' Opening or closing a poll zeroes the count, so InvalidVotes covers the current poll
        ' only.
        _invalidVotes = 0
        Me.gRaiseVoteEventsFlag = bRaiseVoteEventsFlag
        ' A base-properties reply that arrives later restores the flag of the poll as it is now.
        tempGRaiseVoteEventsFlag = bRaiseVoteEventsFlag
    End Sub

    ''' <summary>
    ''' No command is written to the port here. This only re-enables vote processing and zeroes the
    ''' invalid count.
    ''' </summary>
    Public Sub SendOpenPollingMessageToBase()
        RaiseVoteReceivedEvents(True)
    End Sub

    ''' <summary>
    ''' Method that add's Stop Poll Message to Baset's Queue
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SendClosePollingMessage()
        ' Serial input is discarded before the flag goes off. The flag then makes AddToList drop
        ' new chunks, and the parser clears its queue and resets its buffer.
        objSerialPortComm.DiscardInBuffer()

        RaiseVoteReceivedEvents(False)
    End Sub

    ''' <summary>
    ''' This function sets the KeypadMaskB parameter by calculation of Limit Answer.
    ''' </summary>
    ''' <param name="pollingGroups"></param>
    ''' <remarks></remarks>
    Public Sub SetSessionKeypadOptions(ByVal pollingGroups As Integer)
        ' This only stores the value in the shared payload, and it goes out with the next message
        ' sent. Values above 255 make CByte throw OverflowException.
        objPayload(Enums.PayloadByte.SessionKeypadOptions_PollingGroups) = CByte(pollingGroups)
    End Sub
    ''' <summary>
    ''' This Function prepare and send the SessionKeypadOptions Command.
    ''' </summary>
    ''' <param name="messageType"></param>
    ''' <param name="maxValidAnswerNumber"></param>
    ''' <param name="tempBitmask"></param>
    ''' <remarks></remarks>
    Public Sub SendSessionKeypadOptions(ByVal messageType As Enums.MessageTypeCodes, ByVal maxValidAnswerNumber As Integer, ByVal tempBitmask As Long)
        objPayload.MessageTypeCode = messageType
        ' tempBitmask carries the polling-group bits here and is then reused as scratch for the
        ' masks.
        objPayload(Enums.PayloadByte.SessionKeypadOptions_PollingGroups) = tempBitmask
        ' For N valid answers from 1 to 8, mask A is 256 - 2^N, so the low N bits are clear.
        ' Example: 3 answers give 248 (11111000).
        Select Case maxValidAnswerNumber
            Case 1
                tempBitmask = 254
            Case 2
                tempBitmask = 252
            Case 3
                tempBitmask = 248
            Case 4
                tempBitmask = 240
            Case 5
                tempBitmask = 224
            Case 6
                tempBitmask = 192
            Case 7
                tempBitmask = 128
            Case 8
                tempBitmask = 0
            Case Else
                tempBitmask = 0
        End Select

        objPayload(Enums.PayloadByte.SessionKeypadOptions_KeypadMaskA) = CByte(tempBitmask)
        ' Mask B is 6 for 9 answers, 4 for 10 and 7 otherwise. Any count outside 1 to 10,
        ' including 0, gives the same masks as 8: A is 0 and B is 7.
        Select Case maxValidAnswerNumber
            Case 9
                tempBitmask = 6
            Case 10
                tempBitmask = 4
            Case Else
                tempBitmask = 7
        End Select
        objPayload(Enums.PayloadByte.SessionKeypadOptions_KeypadMaskB) = CByte(tempBitmask)
        ' ConfigurationOptions1 is always 192 for this command.
        tempBitmask = 192
        objPayload(Enums.PayloadByte.SessionKeypadOptions_ConfigurationOptions1) = CByte(tempBitmask)

        SendMessage(messageType)

    End Sub

    ''' <summary>
    ''' This method used to get Base Information and Send the RequestBaseInformation Command to Base.
    ''' </summary>
    ''' <param name="messageType"></param>
    ''' <remarks></remarks>
    Public Sub RequestBaseInformation(ByVal messageType As Enums.MessageTypeCodes)
        objPayload.MessageTypeCode = messageType
        ' The current flag is saved and forced to True so the reply is not dropped while polling
        ' is closed. RaiseMessageReceivedEvent restores it when the base properties arrive.
        tempGRaiseVoteEventsFlag = gRaiseVoteEventsFlag
        gRaiseVoteEventsFlag = True
        SendMessage(messageType)
    End Sub

    ''' <summary>
    ''' Method to send SerialPort Messages
    ''' </summary>
    ''' <param name="messageType"></param>
    ''' <remarks></remarks>
    Private Sub SendMessage(ByVal messageType As Enums.MessageTypeCodes)
        Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Sending Message '" + messageType.ToString() + "'", String.Empty, Enums.LogType.Information)
        ' Each send carries whatever bytes earlier calls left in the shared payload. Only the
        ' message type is set here.
        objPayload.MessageTypeCode = messageType
        Dim inputStream() As Byte = objPayload.FormatForSending()
        objSerialPortComm.Write(inputStream)

    End Sub

    ''' <summary>
    ''' Event to handover the Vote Object to Application on Vote Receiving
    ''' </summary>
    ''' <param name="responseSlideIndex">SlideIndex</param>
    ''' <remarks></remarks>
    Public Event OnKeypadResponse(ByVal responseSlideIndex As String, ByVal baseID As Long, ByVal baseAddress As Long, ByVal keypadAddress As Long, ByVal keypadSerialNumber As Long, ByVal TimeStamp As Long, ByVal BatteryLevel As Long, ByVal FirmwareVersionMajor As Long, ByVal FirmwareVersionMinor As Long, ByVal selectedOption As Long)


    ''' <summary>
    ''' Method to handover the Base acknowledge event to Application
    ''' </summary>
    ''' <remarks></remarks>
    Public Event OnBaseAcknowledge()

    ''' <summary>
    ''' Event to handover the base properties to Application on Event Received
    ''' </summary>
    ''' <remarks></remarks>
    Public Event OnBaseProperties(ByVal baseID As Long, ByVal baseAddress As Long, ByVal baseFirmwareMajor As Long, ByVal baseFirmwareMinor As Long, ByVal baseSerialNumber As Long, ByVal PollingMode As Long, ByVal pollingGroups As Long)


End Class
