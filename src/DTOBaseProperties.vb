' Holds connection settings for a base as two plain property bags, one for a serial link and one
' for a network link. Each property reads or writes its backing field with no checks on the value.
' EthernetPortManager's constructor reads IPAddress, PortNumber and Interval from the network bag
' and passes them unchanged into EthernetComm, so whatever a caller stores there is what the
' connection is built with.
Imports System.IO.Ports
Friend Class DTOSerialBaseProperties

#Region " Decleration "

    ''' <summary>
    ''' Starts as Nothing; there is no default port name.
    ''' </summary>
    Private _portName As String
    ''' <summary>
    ''' Together the defaults describe 115200 baud, 8 data bits, one stop bit, no parity and RTS
    ''' handshake, with a 1024-byte read buffer.
    ''' </summary>
    Private _readBufferSize As Integer = 1024
    Private _baudRate As Integer = 115200
    Private _dataBits As Integer = 8
    ''' <summary>
    ''' SerialPort.InfiniteTimeout lets a read wait with no time limit until a caller sets another
    ''' value, while writes default to 500.
    ''' </summary>
    Private _readTimeout As Integer = SerialPort.InfiniteTimeout
    Private _writeTimeout As Integer = 500
    ''' <summary>
    ''' Starts Disconnected, and only the Status setter changes it.
    ''' </summary>
    Private _status As Enums.BaseStatus = Enums.BaseStatus.Disconnected
    Private _stopBits As Enums.StopBits = Enums.StopBits.[One]
    Private _handshake As Enums.HandShake = Enums.HandShake.RequestToSend
    Private _parity As Enums.Parity = Enums.Parity.None

#End Region

#Region " Properties "

    Public Property PortName() As String
        Get
            Return Me._portName
        End Get
        Set(ByVal value As String)
            Me._portName = value
        End Set
    End Property

    Public Property ReadTimeout() As Integer
        Get
            Return Me._readTimeout
        End Get
        Set(ByVal value As Integer)
            Me._readTimeout = value
        End Set
    End Property

    Public Property WriteTimeout() As Integer
        Get
            Return Me._writeTimeout
        End Get
        Set(ByVal value As Integer)
            Me._writeTimeout = value
        End Set
    End Property

    Public Property ReadBufferSize() As Integer
        Get
            Return Me._readBufferSize
        End Get
        Set(ByVal value As Integer)
            Me._readBufferSize = value
        End Set
    End Property

    Public Property BaudRate() As Integer
        Get
            Return Me._baudRate
        End Get
        Set(ByVal value As Integer)
            Me._baudRate = value
        End Set
    End Property

    Public Property DataBits() As Integer
        Get
            Return Me._dataBits
        End Get
        Set(ByVal value As Integer)
            Me._dataBits = value
        End Set
    End Property

    Public Property StopBits() As Enums.StopBits
        Get
            Return Me._stopBits
        End Get
        Set(ByVal value As Enums.StopBits)
            Me._stopBits = value
        End Set
    End Property

    Public Property Parity() As Enums.Parity
        Get
            Return Me._parity
        End Get
        Set(ByVal value As Enums.Parity)
            Me._parity = value
        End Set
    End Property

    Public Property Handshake() As Enums.HandShake
        Get
            Return Me._handshake
        End Get
        Set(ByVal value As Enums.HandShake)
            Me._handshake = value
        End Set
    End Property

    Public Property Status() As Enums.BaseStatus
        Get
            Return Me._status
        End Get
        Set(ByVal value As Enums.BaseStatus)
            Me._status = value
        End Set
    End Property

#End Region

End Class
Friend Class DTOEthernetBaseProperties

#Region " Decleration "

    ''' <summary>
    ''' Port 2101 and interval 500 are the values EthernetPortManager passes to EthernetComm unless
    ''' a caller replaces them first.
    ''' </summary>
    Private _portNumber As Integer = 2101
    Private _interval As Integer = 500
    ''' <summary>
    ''' Starts as Nothing, and unless it is set before an EthernetPortManager is built, Nothing is
    ''' what EthernetComm receives as the address.
    ''' </summary>
    Private _ipAddress As String

#End Region

#Region " Properties "

    Public Property IPAddress() As String
        Get
            Return Me._ipAddress
        End Get
        Set(ByVal value As String)
            Me._ipAddress = value
        End Set
    End Property

    Public Property PortNumber() As Integer
        Get
            Return Me._portNumber
        End Get
        Set(ByVal value As Integer)
            Me._portNumber = value
        End Set
    End Property

    Public Property Interval() As Integer
        Get
            Return Me._interval
        End Get
        Set(ByVal value As Integer)
            Me._interval = value
        End Set
    End Property
#End Region

End Class
