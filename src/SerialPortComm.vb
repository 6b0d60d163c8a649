Imports System.IO.Ports
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Opens the serial port a DTOSerialBaseProperties describes and hands every chunk that arrives to
''' its SerialPortManager. Mono never raises SerialPort.DataReceived, so the port is read on a
''' thread of its own.
''' </summary>
Friend Class SerialPortComm

    Private objDTOBaseProps As DTOSerialBaseProperties
    Private objPortManager As SerialPortManager
    Private objSerialPort As SerialPort

    Public Sub New(ByVal objDTOBaseProps As DTOSerialBaseProperties, ByVal objPortManager As SerialPortManager)
        Me.objDTOBaseProps = objDTOBaseProps
        Me.objPortManager = objPortManager
    End Sub

    ''' <summary>
    ''' Throws when the port can't be opened, so that the caller sees it.
    ''' </summary>
    Public Sub Connect()
        objSerialPort = New SerialPort(objDTOBaseProps.PortName, objDTOBaseProps.BaudRate, CType(objDTOBaseProps.Parity, Parity), objDTOBaseProps.DataBits, CType(objDTOBaseProps.StopBits, StopBits))
        objSerialPort.Handshake = CType(objDTOBaseProps.Handshake, Handshake)
        objSerialPort.ReadBufferSize = objDTOBaseProps.ReadBufferSize
        objSerialPort.ReadTimeout = objDTOBaseProps.ReadTimeout
        objSerialPort.WriteTimeout = objDTOBaseProps.WriteTimeout
        objSerialPort.Open()
        objDTOBaseProps.Status = Enums.BaseStatus.Connected

        Dim tReadPort As New Thread(AddressOf ReadPort)
        tReadPort.IsBackground = True
        tReadPort.Start(objSerialPort)
    End Sub

    ''' <summary>
    ''' Runs until its port is closed.
    ''' </summary>
    Private Sub ReadPort(ByVal port As Object)
        Dim serialPort As SerialPort = CType(port, SerialPort)
        Try
            While serialPort.IsOpen
                Dim count As Integer = serialPort.BytesToRead
                If count > 0 Then
                    Dim inputStream(count - 1) As Byte
                    count = serialPort.Read(inputStream, 0, count)
                    ReDim Preserve inputStream(count - 1)
                    objPortManager.AddToList(inputStream)
                Else
                    Thread.Sleep(10)
                End If
            End While
        Catch ex As Exception
            If serialPort.IsOpen Then
                Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " + ex.Message, "Details: " + ex.StackTrace, Enums.LogType.Errors)
            End If
        End Try
    End Sub

    Public Sub Disconnect()
        If objSerialPort IsNot Nothing Then objSerialPort.Close()
        objDTOBaseProps.Status = Enums.BaseStatus.Disconnected
    End Sub

    Public Sub Write(ByVal message() As Byte)
        objSerialPort.Write(message, 0, message.Length)
    End Sub

    Public Sub DiscardInBuffer()
        If objSerialPort IsNot Nothing AndAlso objSerialPort.IsOpen Then objSerialPort.DiscardInBuffer()
    End Sub

End Class
