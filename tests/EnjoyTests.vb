Imports System.IO
Imports rf21x_api_csharp
Imports Xunit

''' <summary>
''' Enjoy bases, through BaseController against the rf21x stand-in: bases E1001 and E1002; keypads
''' 5 and 20 on E1001, keypad 7 on E1002.
''' </summary>
Public Class EnjoyTests

    ''' <summary>
    ''' Path of the keypad-range file. ConnectEnjoy writes one line per base here, and a later
    ''' ConnectAllEnjoyBases reads it back. Tests that count keypads delete it first, so that a
    ''' range left by an earlier run cannot filter out keypads.
    ''' </summary>
    Private Shared ReadOnly RangeFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dorravo", "EnjoyKeypadIDMinMaxRanges")

    Private Shared Function EnjoyController() As BaseController
        ' Both variables must be set before the BaseController is built. They place keypads 5 and
        ' 20 on E1001 and keypad 7 on E1002. Licensing is turned off, so the bases are used
        ' without any licence folder.
        Environment.SetEnvironmentVariable("RF21X_BASES", "E1001,E1002")
        Environment.SetEnvironmentVariable("RF21X_KEYS", "E1001:5:A,E1001:20:B,E1002:7:C")
        Dim controller As New BaseController()
        controller.EnforceLicensing = False
        Return controller
    End Function

    <Fact>
    Public Sub ConnectAllEnjoyBases_reports_each_base_and_a_poll_collects_from_enabled_bases_only()
        If File.Exists(RangeFile) Then File.Delete(RangeFile)
        Dim controller As BaseController = EnjoyController()
        Dim reported As List(Of String) = PropertiesReported(controller)
        controller.ConnectAllEnjoyBases()
        ' ConnectAllEnjoyBases reports each base once, E1001 before E1002, before it returns. No
        ' wait is needed.
        Assert.Equal({"hid://E1001=E1001", "hid://E1002=E1002"}, reported)

        ' Only E1002 is disabled, so only keypads 5 and 20 on E1001 may answer. The 200 ms pause
        ' after the count reaches 2 gives keypad 7 time to appear if the disable had no effect.
        controller.DisableBase("hid://E1002")
        controller.OpenPolling()
        Assert.True(WaitUntil(Function() controller.ResponseList.Count = 2))
        Threading.Thread.Sleep(200)
        controller.ClosePolling()
        Assert.Equal({5, 20}, controller.ResponseList.Select(Function(r) r.KeypadID))
        controller.DisconnectAllEnjoyBases()
    End Sub

    <Fact>
    Public Sub ConnectAllBases_reports_the_Enjoy_bases_without_scanning_MyVote()
        Environment.SetEnvironmentVariable("SUNVOTE_BASES", "1=5A0001")
        Dim controller As BaseController = EnjoyController()
        Dim reported As List(Of String) = PropertiesReported(controller)
        Dim counts As String = Nothing
        ' HardwareInitializationComplete passes the enabled and detected counts, and "2/2" means
        ' both Enjoy bases. SUNVOTE_BASES also names MyVote base 1, but the test expects it never
        ' to be reported once Enjoy bases answer. The 20 s limit covers the whole start-up.
        AddHandler controller.HardwareInitializationComplete, Sub(enabled As Integer, detected As Integer) counts = enabled & "/" & detected
        controller.ConnectAllBases()
        Assert.True(WaitUntil(Function() counts IsNot Nothing, 20000))
        Assert.Equal("2/2", counts)
        Assert.DoesNotContain("1=5A0001", reported)
        controller.DisconnectAllBases()
    End Sub

    <Fact>
    Public Sub ConnectEnjoy_stores_the_keypad_range_that_a_later_scan_reads()
        If File.Exists(RangeFile) Then File.Delete(RangeFile)
        Dim controller As BaseController = EnjoyController()
        ' Each ConnectEnjoy replaces the file's line for that base rather than adding another: the
        ' second call turns MaxID 10 into 30. A base that does not exist returns False and leaves
        ' the file alone.
        Assert.True(controller.ConnectEnjoy(Enums.EnjoyDeviceType.rf219, "hid://E1001", 1, 10))
        Assert.Equal({"EnjoyBaseHid=hid://E1001,MinID=1,MaxID=10"}, File.ReadAllLines(RangeFile))
        Assert.True(controller.ConnectEnjoy(Enums.EnjoyDeviceType.rf217, "hid://E1001", 1, 30))
        Assert.Equal({"EnjoyBaseHid=hid://E1001,MinID=1,MaxID=30"}, File.ReadAllLines(RangeFile))
        Assert.False(controller.ConnectEnjoy(Enums.EnjoyDeviceType.rf219, "hid://E9999", 1, 10))
        ' Resetting the range to 1..10 means that, in the fresh controller's scan, keypad 20 on
        ' E1001 lies outside it. Only keypad 5 answers there. E1002 has no line in the file, so
        ' its keypad 7 still answers, which gives {5, 7}.
        controller.ConnectEnjoy(Enums.EnjoyDeviceType.rf219, "hid://E1001", 1, 10)

        Dim scanning As BaseController = EnjoyController()
        scanning.ConnectAllEnjoyBases()
        scanning.OpenPolling()
        Assert.True(WaitUntil(Function() scanning.ResponseList.Count = 2))
        Threading.Thread.Sleep(200)
        scanning.ClosePolling()
        Assert.Equal({5, 7}, scanning.ResponseList.Select(Function(r) r.KeypadID))
        scanning.DisconnectAllEnjoyBases()
        ' The file is removed so that the range does not leak into other tests.
        File.Delete(RangeFile)
    End Sub

    <Fact>
    Public Sub The_serial_number_written_is_read_back_until_reset_and_KeypadSetConfig_sets_a_keypad()
        Dim controller As BaseController = EnjoyController()
        controller.ConnectAllEnjoyBases()
        ' On an Enjoy base, SetBaseProperties writes a new serial. ReadDeviceSerialNumber hands it
        ' back through its ByRef argument. After ResetDeviceSerialNumber, the read gives the
        ' base's own name E1001 again.
        Assert.True(controller.SetBaseProperties("hid://E1001", "ABC123"))
        Dim serial As String = Nothing
        Assert.True(controller.ReadDeviceSerialNumber("hid://E1001", serial, False))
        Assert.Equal("ABC123", serial)
        Assert.True(controller.ResetDeviceSerialNumber("hid://E1001"))
        controller.ReadDeviceSerialNumber("hid://E1001", serial, False)
        Assert.Equal("E1001", serial)

        ' KeypadSetConfig aimed at a base address returns False when that base is not connected,
        ' as with E9999.
        Assert.True(controller.KeypadSetConfig(25, 0, "hid://E1001"))
        Assert.False(controller.KeypadSetConfig(25, 0, "hid://E9999"))
        controller.DisconnectAllEnjoyBases()
    End Sub

    <Fact>
    Public Sub Unplugging_a_base_raises_OnBaseDisconnect_and_plugging_it_in_reports_it_again()
        Dim controller As BaseController = EnjoyController()
        Dim reported As List(Of String) = PropertiesReported(controller)
        Dim disconnected As New List(Of String)
        AddHandler controller.OnBaseDisconnect, Sub(baseID As Long, serial As String) disconnected.Add(serial)
        controller.ConnectAllEnjoyBases()
        ' Clearing here leaves only reports raised after start-up, so the replug below must
        ' produce exactly one.
        reported.Clear()

        ' The test expects OnBaseDisconnect to be raised before Unplug returns, carrying the
        ' base's serial. The base stays in the list, marked not connected. PlugIn must report the
        ' base again with no new connect call from the test.
        rf21x_api_Base.Unplug("E1002")
        Assert.Equal({"E1002"}, disconnected)
        Assert.False(controller.GetBases(True).Single(Function(b) b.BaseID = "hid://E1002").IsConnected)
        rf21x_api_Base.PlugIn("E1002")
        Assert.Equal({"hid://E1002=E1002"}, reported)
        Assert.True(controller.GetBases(True).Single(Function(b) b.BaseID = "hid://E1002").IsConnected)

        ' DisconnectAllEnjoyBases keeps every base listed but marks each one not connected.
        controller.DisconnectAllEnjoyBases()
        Assert.All(controller.GetBases(True), Sub(b) Assert.False(b.IsConnected))
    End Sub

End Class
