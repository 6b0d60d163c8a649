Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' The wire format: Payload's verdicts, the port managers' parsing of chunks, and the keypad
''' masks a poll sends.
''' </summary>
Public Class PayloadTests

    ''' <summary>
    ''' A base's properties frame: base 4, address 2, firmware 1.3, serial 5A0102, groups 1.
    ''' </summary>
    Private Shared Function PropertiesFrame() As Byte()
        ' The data bytes go in order: base 4, address 2, firmware 1 and 3, serial bytes &H5A, 1
        ' and 2, then 0 and groups 1. The manager tests expect the three serial bytes to come out
        ' as &H5A0102.
        Return Frame(Enums.MessageTypeCodes.BasePropertiesAndDefaultOperation, 4, 2, 1, 3, &H5A, 1, 2, 0, 1)
    End Function

    ''' <summary>
    ''' Each data byte is written at its index through Payload's default indexer. FormatForSending
    ''' then produces the whole frame, with header, length and check bytes around the data.
    ''' </summary>
    Private Shared Function Frame(ByVal messageType As Enums.MessageTypeCodes, ByVal ParamArray data As Byte()) As Byte()
        Dim payload As New Payload
        payload.MessageTypeCode = messageType
        For index As Integer = 0 To data.Length - 1
            payload(index) = data(index)
        Next
        Return payload.FormatForSending()
    End Function

    ''' <summary>
    ''' Bytes are fed one at a time. The first time LoadNextByte returns True, the payload has
    ''' reached a verdict, complete or invalid, and that status is returned. If the bytes run out
    ''' first, the current status is returned, which for a cut-off frame is MessagePending.
    ''' </summary>
    Private Shared Function Verdict(ByVal frame As Byte()) As Enums.MessageStatusCodes
        Dim payload As New Payload
        For Each value As Byte In frame
            If payload.LoadNextByte(value) Then Return payload.StatusCode
        Next
        Return payload.StatusCode
    End Function

    <Fact>
    Public Sub A_frame_is_complete_only_with_a_known_type_its_length_and_both_CRCs()
        Dim frame As Byte() = PropertiesFrame()
        ' The frame is 13 bytes: "D", the data count 9, the byte &H30, the nine data bytes, and a
        ' last byte &H81.
        Assert.Equal(New Byte() {AscW("D"c), 9, &H30, 4, 2, 1, 3, &H5A, 1, 2, 0, 1, &H81}, frame)
        Assert.Equal(Enums.MessageStatusCodes.MessageComplete, Verdict(frame))

        Dim badCRC As Byte() = CType(frame.Clone(), Byte())
        ' One flipped bit in the last byte makes the frame invalid, and so does clearing byte 2. A
        ' first byte other than "D" is refused at once. A length byte of 8 is refused before any
        ' further byte arrives.
        badCRC(12) = badCRC(12) Xor 1
        Assert.Equal(Enums.MessageStatusCodes.MessageInvalid, Verdict(badCRC))
        Dim badControl As Byte() = CType(frame.Clone(), Byte())
        badControl(2) = 0
        Assert.Equal(Enums.MessageStatusCodes.MessageInvalid, Verdict(badControl))
        Assert.Equal(Enums.MessageStatusCodes.MessageInvalid, Verdict({CByte(AscW("K"c))}))
        Assert.Equal(Enums.MessageStatusCodes.MessageInvalid, Verdict({CByte(AscW("D"c)), 8}))
        ' The first 12 of the 13 bytes are not yet a verdict.
        Assert.Equal(Enums.MessageStatusCodes.MessagePending, Verdict(frame.Take(12).ToArray()))
    End Sub

    <Fact>
    Public Sub The_manager_joins_a_frame_split_across_chunks_and_finds_a_frame_after_garbage()
        ' AddToList only queues a chunk and parsing runs apart from the caller, so results are
        ' awaited with WaitUntil. The 100 ms pause makes the second chunk arrive on its own, after
        ' the first five bytes have been consumed.
        Dim manager As New SerialPortManager(New DTOSerialBaseProperties)
        Dim serials As New List(Of Long)
        AddHandler manager.OnBaseProperties, Sub(baseID As Long, baseAddress As Long, major As Long, minor As Long, serial As Long, mode As Long, groups As Long) serials.Add(serial)

        Dim frame As Byte() = PropertiesFrame()
        manager.AddToList(frame.Take(5).ToArray())
        Threading.Thread.Sleep(100)
        manager.AddToList(frame.Skip(5).ToArray())
        Assert.True(WaitUntil(Function() serials.Count = 1))

        ' "D", 9, 0, 7 starts like a header but fails. The manager must then go on scanning and
        ' find the real frame that follows in the same chunk. The rejected start is why
        ' InvalidVotes rises above zero.
        manager.AddToList(New Byte() {AscW("D"c), 9, 0, 7}.Concat(frame).ToArray())
        Assert.True(WaitUntil(Function() serials.Count = 2))
        Assert.Equal({&H5A0102L, &H5A0102L}, serials)
        Assert.True(manager.InvalidVotes > 0)

        ' A false start that looks like a frame's first bytes, with the frame begun after it and
        ' ended in the next chunk.
        manager.AddToList(frame.Take(3).Concat(frame.Take(2)).ToArray())
        ' The pause keeps the false start plus the new frame's first two bytes in their own chunk.
        ' The frame's remaining eleven bytes arrive later.
        Threading.Thread.Sleep(100)
        manager.AddToList(frame.Skip(2).ToArray())
        Assert.True(WaitUntil(Function() serials.Count = 3))
    End Sub

    <Fact>
    Public Sub A_chunk_that_comes_as_the_parser_thread_ends_is_still_parsed()
        Dim manager As New SerialPortManager(New DTOSerialBaseProperties)
        Dim parsed As New Threading.AutoResetEvent(False)
        AddHandler manager.OnBaseProperties, Sub(baseID As Long, baseAddress As Long, major As Long, minor As Long, serial As Long, mode As Long, groups As Long) parsed.Set()
        ' Each chunk comes as the parse of the one before ends, after a short wait that varies.
        For count As Integer = 1 To 3000
            manager.AddToList(PropertiesFrame())
            Assert.True(parsed.WaitOne(1000))
            Threading.Thread.SpinWait(count * 7919 Mod 20000)
        Next
    End Sub

    <Fact>
    Public Sub The_Ethernet_manager_parses_only_the_bytes_read_and_finds_a_split_frame_after_a_false_start()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' NoDelay sends each small write at once instead of holding it to join the next one, so
        ' the reads below see the chunks as sent.
        Dim base As New TcpClient("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port) With {.NoDelay = True}
        Dim received As New NetworkStream(listener.AcceptSocket(), True)
        Dim manager As New EthernetPortManager(New DTOEthernetBaseProperties)
        Dim serials As New List(Of Long)
        AddHandler manager.OnBaseProperties, Sub(baseID As Long, baseAddress As Long, major As Long, minor As Long, serial As Long, mode As Long, groups As Long) serials.Add(serial)
        Dim frame As Byte() = PropertiesFrame()
        ' Each send writes its bytes and then calls ParseMessage with a byte count. The first call
        ' asks for all 13 bytes while only 5 have arrived. The parser must therefore work only on
        ' the bytes actually read and keep them until the remaining 8 come.
        Dim send = Sub(bytes As Byte(), asked As Integer)
                       base.GetStream().Write(bytes, 0, bytes.Length)
                       manager.ParseMessage(received, asked)
                   End Sub

        ' The first read returns fewer bytes than were asked for.
        send(frame.Take(5).ToArray(), frame.Length)
        send(frame.Skip(5).ToArray(), frame.Length - 5)
        Assert.Equal(1, serials.Count)
        ' Three bytes of a false start are followed by the first two bytes of a real frame. The
        ' next send supplies the frame's remaining 11 bytes, and the frame must be recovered
        ' across both reads.
        send(frame.Take(3).Concat(frame.Take(2)).ToArray(), 5)
        send(frame.Skip(2).ToArray(), frame.Length - 2)
        Assert.Equal(2, serials.Count)
        base.Close()
        listener.Stop()
    End Sub

    <Fact>
    Public Sub A_poll_of_ten_answers_masks_only_the_answers_past_ten_on_serial_and_Ethernet_bases()
        ' The test reads what the library sends, in place of the bases.
        Dim link As Process = StartSerialLink("/tmp/com7", "/tmp/dev7")
        ' The test takes port 2101 itself and opens /tmp/dev7, the other end of the serial link.
        ' It can then read exactly what the controller sends to each kind of base.
        Dim listener As New TcpListener(IPAddress.Loopback, 2101)
        listener.Start()
        Dim serialBase As New FileStream("/tmp/dev7", FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        Dim controller As New BaseController()
        Try
            controller.Connect("/tmp/com7")
            controller.Connect("127.0.0.1")
            Dim ethernetBase As TcpClient = listener.AcceptTcpClient()
            controller.OpenPolling()
            ' KeypadMasks skips every other frame. The serial and the Ethernet base must both
            ' receive mask A = 0 and mask B = 4 when the poll opens.
            Assert.Equal(New Byte() {0, 4}, KeypadMasks(serialBase))
            Assert.Equal(New Byte() {0, 4}, KeypadMasks(ethernetBase.GetStream()))
            controller.ClosePolling()
        Finally
            controller.DisconnectAllBases()
            serialBase.Close()
            listener.Stop()
            [Stop](link)
        End Try
    End Sub

    <Fact>
    Public Sub A_base_information_reply_that_comes_after_a_poll_opened_leaves_the_poll_collecting()
        ' The test answers in place of the base.
        Dim link As Process = StartSerialLink("/tmp/com7", "/tmp/dev7")
        ' The test writes to /tmp/dev7 to answer as the base on /tmp/com7 would.
        Dim base As New FileStream("/tmp/dev7", FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Dim controller As New BaseController()
        controller.EnforceLicensing = False
        Try
            controller.Connect("/tmp/com7")
            ' A first poll is opened and closed, base information is requested, and a second poll
            ' is opened. The base's properties reply then arrives while that poll is open. The
            ' poll must keep collecting, so the keypad answer sent afterwards is counted.
            controller.OpenPolling()
            controller.ClosePolling()
            controller.RequestBaseInformation("/tmp/com7")
            controller.OpenPolling()
            ' Keypad 101 answers 3.
            For Each sent As Byte() In {PropertiesFrame(), Frame(Enums.MessageTypeCodes.KeypadResponseData, 4, 2, 1, 1, 0, 0, 101, 0, 1, 100, 1, 0, 3)}
                base.Write(sent, 0, sent.Length)
                Threading.Thread.Sleep(100)
            Next
            Assert.True(WaitUntil(Function() controller.ResponseList.Count = 1))
            controller.ClosePolling()
        Finally
            controller.DisconnectAllBases()
            base.Close()
            [Stop](link)
        End Try
    End Sub

    ''' <summary>
    ''' Reads frames until the session keypad options, and returns its masks A and B.
    ''' </summary>
    Private Shared Function KeypadMasks(ByVal received As Stream) As Byte()
        ' Bytes are read one at a time until a complete SessionKeypadOptions frame turns up.
        ' Frames of any other type are skipped. Masks A and B are then read through the
        ' PayloadByte positions.
        Dim payload As New Payload
        Do
            If payload.LoadNextByte(CByte(received.ReadByte())) AndAlso payload.StatusCode = Enums.MessageStatusCodes.MessageComplete AndAlso payload.MessageTypeCode = Enums.MessageTypeCodes.SessionKeypadOptions Then
                Return {payload(Enums.PayloadByte.SessionKeypadOptions_KeypadMaskA), payload(Enums.PayloadByte.SessionKeypadOptions_KeypadMaskB)}
            End If
        Loop
    End Function

End Class
