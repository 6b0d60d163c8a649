Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

''' <summary>
''' The TCP connection to an Ethernet base. Every interval milliseconds it hands what has arrived to
''' its EthernetPortManager.
''' </summary>
Friend Class EthernetComm

    Private objEthernetPortManager As EthernetPortManager
    Private _ipAddress As String
    Private _portNumber As Integer
    Private _interval As Integer
    Private objTcpClient As TcpClient

    Public Sub New(ByVal objEthernetPortManager As EthernetPortManager, ByVal ipAddress As String, ByVal portNumber As Integer, ByVal interval As Integer)
        Me.objEthernetPortManager = objEthernetPortManager
        _ipAddress = ipAddress
        _portNumber = portNumber
        _interval = interval
    End Sub

    ''' <summary>
    ''' Throws when the base can't be reached, so that the caller sees it.
    ''' </summary>
    Public Sub Connect()
        objTcpClient = New TcpClient()
        objTcpClient.Connect(_ipAddress, _portNumber)

        Dim tReadBase As New Thread(AddressOf ReadBase)
        tReadBase.IsBackground = True
        tReadBase.Start(objTcpClient)
    End Sub

    ''' <summary>
    ''' Runs until its connection is closed.
    ''' </summary>
    Private Sub ReadBase(ByVal client As Object)
        Dim tcpClient As TcpClient = CType(client, TcpClient)
        Try
            While tcpClient.Client IsNot Nothing AndAlso tcpClient.Connected
                Thread.Sleep(_interval)
                If tcpClient.Available > 0 Then
                    objEthernetPortManager.ParseMessage(tcpClient.GetStream(), tcpClient.Available)
                End If
            End While
        Catch ex As Exception When tcpClient.Client IsNot Nothing
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " + ex.Message, "Details: " + ex.StackTrace, Enums.LogType.Errors)
        Catch
        End Try
    End Sub

    Public Sub Disconnect()
        If objTcpClient IsNot Nothing Then objTcpClient.Close()
    End Sub

    Public Sub Write(ByVal message() As Byte)
        objTcpClient.GetStream().Write(message, 0, message.Length)
    End Sub

    ''' <summary>
    ''' Sends SessionCancel: the base stops polling its keypads and answers with its properties.
    ''' </summary>
    Public Sub SendClosePollingMessageToBase()
        Dim objPayload As New Payload
        objPayload.MessageTypeCode = Enums.MessageTypeCodes.SessionCancel
        Write(objPayload.FormatForSending())
    End Sub

End Class
