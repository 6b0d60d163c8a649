''' <summary>
''' One message of the bases' wire format. The same object parses incoming bytes and builds the
''' bytes to send. A frame is laid out the same way in both directions:
'''   byte 0       the message type code, the ASCII letter of Enums.MessageTypeCodes
'''   byte 1       N, the number of data bytes, fixed for each type (see DataLength)
'''   byte 2       the control CRC: CRC-8 (polynomial 0x07, initial value 0) of bytes 0 and 1
'''   bytes 3..    the N data bytes; data byte k is Item(k), at the offsets of Enums.PayloadByte
'''   byte 3+N     the data CRC: CRC-8 of the N data bytes
''' LoadNextByte takes one byte at a time and returns True once it has a verdict: MessageComplete,
''' with the type and data now in the payload, or MessageInvalid. The next byte starts a new frame.
''' </summary>
Friend Class Payload

    Public _messageTypeCode As Enums.MessageTypeCodes
    Private _data(12) As Byte
    Private _statusCode As Enums.MessageStatusCodes = Enums.MessageStatusCodes.MessagePending
    ''' <summary>
    ''' The bytes of the frame being parsed. They reach the type and data only when it completes.
    ''' </summary>
    Private _frame As New List(Of Byte)

    Public Property MessageTypeCode() As Enums.MessageTypeCodes
        Get
            Return _messageTypeCode
        End Get
        Set(ByVal value As Enums.MessageTypeCodes)
            _messageTypeCode = value
        End Set
    End Property

    Default Public Property Item(ByVal index As Enums.PayloadByte) As Byte
        Get
            Return _data(index)
        End Get
        Set(ByVal value As Byte)
            _data(index) = value
        End Set
    End Property

    ''' <summary>
    ''' The status of the last verdict, or MessagePending while a frame is incomplete.
    ''' </summary>
    Public ReadOnly Property StatusCode() As Enums.MessageStatusCodes
        Get
            Return _statusCode
        End Get
    End Property

    ''' <summary>
    ''' The number of data bytes a message type carries, or -1 for an unknown type code.
    ''' </summary>
    Public Shared Function DataLength(ByVal typeCode As Integer) As Integer
        Select Case typeCode
            Case Enums.MessageTypeCodes.KeypadResponseData
                Return 13
            Case Enums.MessageTypeCodes.BasePropertiesAndDefaultOperation
                Return 9
            Case Enums.MessageTypeCodes.SessionPollingControl, Enums.MessageTypeCodes.SessionKeypadOptions
                Return 4
            Case Enums.MessageTypeCodes.BaseIdentificationProperties
                Return 2
            Case Enums.MessageTypeCodes.Acknowledge, Enums.MessageTypeCodes.BaseAcknowledge, Enums.MessageTypeCodes.SessionCancel,
                 Enums.MessageTypeCodes.SleepCurrentDay, Enums.MessageTypeCodes.RequestStatusCurrentDay
                Return 0
            Case Else
                Return -1
        End Select
    End Function

    Public Function LoadNextByte(ByVal value As Byte) As Boolean
        _frame.Add(value)
        Dim length As Integer = DataLength(_frame(0))
        _statusCode = Enums.MessageStatusCodes.MessagePending

        If length < 0 OrElse (_frame.Count = 2 AndAlso value <> length) OrElse (_frame.Count = 3 AndAlso value <> CRC8(_frame, 0, 2)) Then
            _statusCode = Enums.MessageStatusCodes.MessageInvalid
        ElseIf _frame.Count = length + 4 Then
            If value <> CRC8(_frame, 3, length) Then
                _statusCode = Enums.MessageStatusCodes.MessageInvalid
            Else
                _messageTypeCode = _frame(0)
                _frame.CopyTo(3, _data, 0, length)
                _statusCode = Enums.MessageStatusCodes.MessageComplete
            End If
        End If

        If _statusCode = Enums.MessageStatusCodes.MessagePending Then Return False
        _frame.Clear()
        Return True
    End Function

    ''' <summary>
    ''' The frame for the current message type, with as many data bytes as the type carries.
    ''' </summary>
    Public Function FormatForSending() As Byte()
        Dim length As Integer = DataLength(_messageTypeCode)
        Dim frame As New List(Of Byte)
        frame.Add(CByte(_messageTypeCode))
        frame.Add(CByte(length))
        frame.Add(CRC8(frame, 0, 2))
        For index As Integer = 0 To length - 1
            frame.Add(_data(index))
        Next
        frame.Add(CRC8(frame, 3, length))
        Return frame.ToArray()
    End Function

    Private Shared Function CRC8(ByVal bytes As List(Of Byte), ByVal start As Integer, ByVal count As Integer) As Byte
        Dim crc As Integer = 0
        For index As Integer = start To start + count - 1
            crc = crc Xor bytes(index)
            For bit As Integer = 1 To 8
                crc = If((crc And &H80) <> 0, ((crc << 1) Xor &H7) And &HFF, (crc << 1) And &HFF)
            Next
        Next
        Return CByte(crc)
    End Function

End Class
