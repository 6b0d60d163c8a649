' Collects the enumerations the program shares: base protocol message types, parser status and
' state, serial framing options, logging levels and targets, base families, question settings and
' byte positions within a message payload. Message type codes are the Unicode values of single
' letters, so KeypadResponseData is AscW("P"c), which is 80.
Partial Public Class Enums

#Region " Serial Base Properties Enums "

    ''' <summary>
    ''' SessionCancel and RequestBaseInformation are both AscW("Q"c), so they are one value:
    ''' comparisons and Select Case cannot tell them apart, and ToString on that value gives only
    ''' one of the two names.
    ''' </summary>
    Enum MessageTypeCodes

        KeypadResponseData = AscW("P"c)
        Acknowledge = AscW("A"c)
        BaseAcknowledge = AscW("B"c)
        BasePropertiesAndDefaultOperation = AscW("D"c)
        SessionPollingControl = AscW("S"c)
        SessionKeypadOptions = AscW("O"c)
        SessionCancel = AscW("Q"c)
        SleepCurrentDay = AscW("Z"c)
        RequestStatusCurrentDay = AscW("X"c)
        RequestBaseInformation = AscW("Q"c)
        BaseIdentificationProperties = AscW("I"c)
    End Enum

    ''' <summary>
    ''' Numbered 0 to 6 in declaration order; ProcessBuffer has cases for InternalError (which does
    ''' nothing), MessageComplete and MessageInvalid, and other codes match no case there.
    ''' </summary>
    Enum MessageStatusCodes

        InternalError
        [Overrun]
        MessageComplete
        MessageOverflow
        DataReceived
        MessageInvalid
        MessagePending

    End Enum

    Enum MarkerCodes
        CRCControlStart
        CRCControlEnd
        CRCDataStart
        CRCDataEnd
    End Enum

    ''' <summary>
    ''' Values match System.IO.Ports.Parity number for number, so a cast by number between the two
    ''' keeps the setting; StopBits and HandShake below match System.IO.Ports.StopBits and Handshake
    ''' the same way.
    ''' </summary>
    Enum Parity

        None = 0
        Odd = 1
        Even = 2
        Mark = 3
        Space = 4

    End Enum

    Enum StopBits

        None = 0
        One = 1
        Two = 2
        OnePointFive = 3

    End Enum

    Enum HandShake

        None = 0
        XOnXOff = 1
        RequestToSend = 2
        RequestToSendXOnXOff = 3

    End Enum

#End Region

#Region " Logging "

    ''' <summary>
    ''' Numbered like EventLogEntryType, since WriteEventLog casts these by number to it.
    ''' </summary>
    Enum LogType
        Information = 4
        Warning = 2
        Errors = 1
        ''' <summary>
        ''' WriteTextLog has no case for Enhanced, so with a text target these messages are dropped;
        ''' in the event log, 8 becomes a success audit entry.
        ''' </summary>
        Enhanced = 8
    End Enum

    ''' <summary>
    ''' Logging.Log returns early on None, and WriteLog writes only for Logging and Text, while XML
    ''' and Database select a case that writes nothing.
    ''' </summary>
    Enum Target
        None
        Logging
        Text
        XML
        Database
    End Enum

#End Region

#Region " Base Families "

    Enum BaseType
        ProVotePort
        Ethernet
        MyVote
        Enjoy
    End Enum

    Enum MyVoteBaseType
        USB
        TCPIP
    End Enum

    ''' <summary>
    ''' The state a MyVote base reports through BaseOnLine.
    ''' </summary>
    Enum MyVoteBaseState
        Disconnected = 0
        OnLine = 1
    End Enum

    Enum EnjoyBaseType
        HID
    End Enum

    Enum EnjoyDeviceType
        rf217
        rf218
        rf219
    End Enum

    Enum RFPower
        RF_Default
        RF_Low
        RF_High
    End Enum

    Enum BaseMatchMode
        Off
        [On]
    End Enum

#End Region

#Region " Question Types "

    Enum QuestionType
        None
        Choices
        TrueFalse
        Grade
        Sequence
        Number
        RushAnswer
        Message
        SignIn
    End Enum

    ' The SDKs take the modes below as numbers.
    Enum StartMode
        ''' <summary>
        ''' Each two-member mode enum here starts at 0 in declaration order, so swapping members
        ''' changes the number passed on.
        ''' </summary>
        Immediate
        Delayed
    End Enum

    Enum LessEnabled
        No
        Yes
    End Enum

    Enum ModifyMode
        NotAllowed
        Allowed
    End Enum

    Enum OptionsMode
        Letters
        Digits
    End Enum

    Enum SecrecyMode
        Open
        Secret
    End Enum

    Enum SignInMode
        KeypadID
        Code
    End Enum

    Enum TrueFalseMode
        TrueFalse
        YesNo
    End Enum

    Enum NumberMode
        [Integer]
        [Decimal]
    End Enum

#End Region

    ''' <summary>
    ''' IDLE is the only member and is 0, so a field of this type defaults to IDLE and every IDLE
    ''' check in EthernetPortManager succeeds.
    ''' </summary>
    Enum ParsingState

        IDLE

    End Enum


    ''' <summary>
    ''' Positions restart at 0 for each message type, so names from different types share values;
    ''' for example, KeypadResponseData_BaseID and BasePropertiesAndDefaultOperation_BaseID are both
    ''' 0. A position has meaning only together with the message type, and KeypadResponseData spans
    ''' thirteen bytes, 0 to 12.
    ''' </summary>
    Enum PayloadByte

        KeypadResponseData_BaseID = 0
        KeypadResponseData_BaseAddress = 1
        KeypadResponseData_KeypadGroup = 2
        KeypadResponseData_KeypadAddress = 3
        KeypadResponseData_SerialNumberMSB = 4
        KeypadResponseData_SerialNumber = 5
        KeypadResponseData_SerialNumberLSB = 6
        KeypadResponseData_TimestampMSB = 7
        KeypadResponseData_TimestampLSB = 8
        KeypadResponseData_BatteryLevel = 9
        KeypadResponseData_FirmwareVersionMajor = 10
        KeypadResponseData_FirmwareVersionMinor = 11
        KeypadResponseData_SelectedOption = 12
        BasePropertiesAndDefaultOperation_BaseID = 0
        BasePropertiesAndDefaultOperation_BaseAddress = 1
        BasePropertiesAndDefaultOperation_BaseFirmwareMajor = 2
        BasePropertiesAndDefaultOperation_BaseFirmwareMinor = 3
        BasePropertiesAndDefaultOperation_BaseSerialNumberMSB = 4
        BasePropertiesAndDefaultOperation_BaseSerialNumber = 5
        BasePropertiesAndDefaultOperation_BaseSerialNumberLSB = 6
        BasePropertiesAndDefaultOperation_StartupPollingMode = 7
        BasePropertiesAndDefaultOperation_PollingGroups = 8
        SessionPollingControl_PollingMode = 0
        SessionPollingControl_MaximumKeypadAddress = 1
        SessionPollingControl_Timers = 2
        SessionPollingControl_LinkTimeout = 3
        SessionKeypadOptions_PollingGroups = 0
        SessionKeypadOptions_KeypadMaskA = 1
        SessionKeypadOptions_KeypadMaskB = 2
        SessionKeypadOptions_ConfigurationOptions1 = 3
        BaseIdentificationProperties_BaseID = 0
        BaseIdentificationProperties_BaseAddress = 1
    End Enum
End Class
