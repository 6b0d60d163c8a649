Imports Xunit

''' <summary>
''' The wire format: Payload's verdicts, and the serial port manager's parsing of chunks.
''' </summary>
Public Class PayloadTests

    ''' <summary>
    ''' A base's properties frame: base 4, address 2, firmware 1.3, serial 5A0102, groups 1.
    ''' </summary>
    Private Shared Function PropertiesFrame() As Byte()
        Dim payload As New Payload
        payload.MessageTypeCode = Enums.MessageTypeCodes.BasePropertiesAndDefaultOperation
        Dim data As Byte() = {4, 2, 1, 3, &H5A, 1, 2, 0, 1}
        For index As Integer = 0 To data.Length - 1
            payload(index) = data(index)
        Next
        Return payload.FormatForSending()
    End Function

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
        Assert.Equal(New Byte() {AscW("D"c), 9, &H30, 4, 2, 1, 3, &H5A, 1, 2, 0, 1, &H81}, frame)
        Assert.Equal(Enums.MessageStatusCodes.MessageComplete, Verdict(frame))

        Dim badCRC As Byte() = CType(frame.Clone(), Byte())
        badCRC(12) = badCRC(12) Xor 1
        Assert.Equal(Enums.MessageStatusCodes.MessageInvalid, Verdict(badCRC))
        Dim badControl As Byte() = CType(frame.Clone(), Byte())
        badControl(2) = 0
        Assert.Equal(Enums.MessageStatusCodes.MessageInvalid, Verdict(badControl))
        Assert.Equal(Enums.MessageStatusCodes.MessageInvalid, Verdict({CByte(AscW("K"c))}))
        Assert.Equal(Enums.MessageStatusCodes.MessageInvalid, Verdict({CByte(AscW("D"c)), 8}))
        Assert.Equal(Enums.MessageStatusCodes.MessagePending, Verdict(frame.Take(12).ToArray()))
    End Sub

    <Fact>
    Public Sub The_manager_joins_a_frame_split_across_chunks_and_finds_a_frame_after_garbage()
        Dim manager As New SerialPortManager(New DTOSerialBaseProperties)
        Dim serials As New List(Of Long)
        AddHandler manager.OnBaseProperties, Sub(baseID As Long, baseAddress As Long, major As Long, minor As Long, serial As Long, mode As Long, groups As Long) serials.Add(serial)

        Dim frame As Byte() = PropertiesFrame()
        manager.AddToList(frame.Take(5).ToArray())
        Threading.Thread.Sleep(100)
        manager.AddToList(frame.Skip(5).ToArray())
        Assert.True(WaitUntil(Function() serials.Count = 1))

        manager.AddToList(New Byte() {AscW("D"c), 9, 0, 7}.Concat(frame).ToArray())
        Assert.True(WaitUntil(Function() serials.Count = 2))
        Assert.Equal({&H5A0102L, &H5A0102L}, serials)
        Assert.True(manager.InvalidVotes > 0)
    End Sub

End Class
