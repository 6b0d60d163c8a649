' Stand-in for a serial or Ethernet voting base, which can't be had here. It speaks the library's
' wire format (the library's own Payload) on the device end of a pseudo-terminal or on a TCP port
' of 127.0.0.1.
'
' Usage: BaseStandIn <pty device path | tcp:port> <base ID> <address> <firmware major.minor>
'                    <serial number, hex> <polling group bits> [keypad:option,...]
'
' It answers RequestBaseInformation (SessionCancel) by stopping its presses and sending its
' properties, acknowledges every other command, takes a new ID and address from
' BaseIdentificationProperties and new groups from SessionKeypadOptions, and after
' SessionPollingControl sends one KeypadResponseData for each press.

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Private baseID, baseAddress, firmwareMajor, firmwareMinor, pollingGroups As Byte
    Private serialNumber As Integer
    Private presses As New List(Of Integer())
    Private output As Stream
    Private pressesRun As Integer = 0
    Private ReadOnly writing As New Object

    Sub Main(ByVal args As String())
        baseID = CByte(args(1))
        baseAddress = CByte(args(2))
        Dim firmware As String() = args(3).Split("."c)
        firmwareMajor = CByte(firmware(0))
        firmwareMinor = CByte(firmware(1))
        serialNumber = Convert.ToInt32(args(4), 16)
        pollingGroups = CByte(args(5))
        If args.Length > 6 Then
            For Each press As String In args(6).Split(","c)
                presses.Add(Array.ConvertAll(press.Split(":"c), Function(part) CInt(part)))
            Next
        End If

        If args(0).StartsWith("tcp:") Then
            Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0).Substring(4)))
            listener.Start()
            Do
                Using client As TcpClient = listener.AcceptTcpClient()
                    Serve(client.GetStream(), client.GetStream())
                End Using
            Loop
        Else
            ' Reading and writing a pseudo-terminal through two streams keeps their buffers apart.
            Serve(New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1),
                  New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1))
        End If
    End Sub

    Private Sub Serve(ByVal input As Stream, ByVal outputStream As Stream)
        output = outputStream
        Dim received As New Payload
        Dim buffer(255) As Byte
        Do
            Dim count As Integer = input.Read(buffer, 0, buffer.Length)
            If count <= 0 Then Exit Do
            For index As Integer = 0 To count - 1
                If received.LoadNextByte(buffer(index)) AndAlso received.StatusCode = Enums.MessageStatusCodes.MessageComplete Then
                    Answer(received)
                End If
            Next
        Loop
        Interlocked.Increment(pressesRun)
    End Sub

    Private Sub Answer(ByVal received As Payload)
        Select Case received.MessageTypeCode
            Case Enums.MessageTypeCodes.RequestBaseInformation
                Interlocked.Increment(pressesRun)
                Send(Enums.MessageTypeCodes.BasePropertiesAndDefaultOperation, baseID, baseAddress, firmwareMajor, firmwareMinor,
                     CByte(serialNumber >> 16 And &HFF), CByte(serialNumber >> 8 And &HFF), CByte(serialNumber And &HFF), 0, pollingGroups)
                Return
            Case Enums.MessageTypeCodes.BaseIdentificationProperties
                baseID = received(Enums.PayloadByte.BaseIdentificationProperties_BaseID)
                baseAddress = received(Enums.PayloadByte.BaseIdentificationProperties_BaseAddress)
            Case Enums.MessageTypeCodes.SessionKeypadOptions
                pollingGroups = received(Enums.PayloadByte.SessionKeypadOptions_PollingGroups)
        End Select
        Send(Enums.MessageTypeCodes.BaseAcknowledge)
        If received.MessageTypeCode = Enums.MessageTypeCodes.SessionPollingControl Then
            Dim run As Integer = Interlocked.Increment(pressesRun)
            Dim sender As New Thread(Sub() SendPresses(run))
            sender.IsBackground = True
            sender.Start()
        End If
    End Sub

    ''' <summary>
    ''' Sends the presses until a newer run or a SessionCancel takes over.
    ''' </summary>
    Private Sub SendPresses(ByVal run As Integer)
        For index As Integer = 0 To presses.Count - 1
            Thread.Sleep(50)
            If run <> pressesRun Then Return
            Dim keypad As Integer = presses(index)(0)
            Send(Enums.MessageTypeCodes.KeypadResponseData, baseID, baseAddress, CByte(keypad \ 100), CByte(keypad Mod 100),
                 CByte(keypad >> 16 And &HFF), CByte(keypad >> 8 And &HFF), CByte(keypad And &HFF), 0, CByte(index + 1), 100, 1, 0, CByte(presses(index)(1)))
        Next
    End Sub

    Private Sub Send(ByVal messageType As Enums.MessageTypeCodes, ByVal ParamArray data As Byte())
        Dim message As New Payload
        message.MessageTypeCode = messageType
        For index As Integer = 0 To data.Length - 1
            message(index) = data(index)
        Next
        Dim frame As Byte() = message.FormatForSending()
        SyncLock writing
            output.Write(frame, 0, frame.Length)
            output.Flush()
        End SyncLock
    End Sub

End Module
