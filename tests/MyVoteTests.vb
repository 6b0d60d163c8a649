Imports Xunit

''' <summary>
''' MyVote bases, through BaseController against the SunVote stand-in: bases 1 (serial 5A0001) and
''' 3 (serial 5A0003); keypads 12 and 13 on base 1, keypad 7 on base 3.
''' </summary>
Public Class MyVoteTests

    <Fact>
    Public Sub ConnectAllMyVoteBases_and_Connect_report_each_simulated_base()
        Dim controller As BaseController = MyVoteController()
        Dim reported As List(Of String) = PropertiesReported(controller)
        controller.ConnectAllMyVoteBases()
        ' A base may be reported more than once during the scan, so duplicates are dropped and the
        ' list is sorted before comparing.
        Assert.Equal({"1=5A0001", "3=5A0003"}, reported.Distinct().OrderBy(Function(r) r))

        ' A second controller reaches base 3 by its ID through Connect alone, with no scan first.
        Dim secondController As New BaseController()
        secondController.EnforceLicensing = False
        Dim connected As List(Of String) = PropertiesReported(secondController)
        secondController.Connect("3")
        Assert.Equal({"3=5A0003"}, connected.Distinct())
    End Sub

    <Fact>
    Public Sub ConnectAllBases_reports_the_MyVote_bases_when_no_Enjoy_base_answers()
        ' Environment variables are process-wide. Clearing RF21X_BASES means no Enjoy base
        ' answers, so ConnectAllBases goes on to scan MyVote. It then finds bases 1 and 3 and
        ' reports 2 enabled of 2 detected.
        Environment.SetEnvironmentVariable("RF21X_BASES", Nothing)
        Environment.SetEnvironmentVariable("SUNVOTE_BASES", "1=5A0001,3=5A0003")
        Dim controller As New BaseController()
        controller.EnforceLicensing = False
        Dim counts As String = Nothing
        AddHandler controller.HardwareInitializationComplete, Sub(enabled As Integer, detected As Integer) counts = enabled & "/" & detected
        controller.ConnectAllBases()
        Assert.True(WaitUntil(Function() counts IsNot Nothing, 20000))
        Assert.Equal("2/2", counts)
        Assert.Equal({"1", "3"}, controller.GetBases(True).Select(Function(b) b.BaseID).OrderBy(Function(id) id))
    End Sub

    <Fact>
    Public Sub A_disabled_base_or_a_keypad_turned_off_answers_nothing()
        Dim controller As BaseController = MyVoteController()
        ' Base 3 is disabled and keypad 13 is turned off, which leaves keypad 12 as the only
        ' answer. The 300 ms pause gives any wrong late answer time to arrive before closing.
        controller.DisableBase("3")
        controller.KeypadRemoteOff(13)
        controller.OpenPolling()
        Assert.True(WaitUntil(Function() controller.ResponseList.Count = 1))
        Threading.Thread.Sleep(300)
        controller.ClosePolling()
        Assert.Equal(12, controller.ResponseList.Single().KeypadID)

        ' Base 3 is enabled again, but keypad 13 stays off. The second poll adds keypads 12 and 7,
        ' so ResponseList holds 1 + 2 = 3 across both polls, and its last entry is keypad 7.
        controller.EnableBase("3")
        controller.OpenPolling()
        Assert.True(WaitUntil(Function() controller.ResponseList.Count = 3))
        controller.ClosePolling()
        Assert.Equal(7, controller.ResponseList.Last().KeypadID)
    End Sub

    <Fact>
    Public Sub SetBaseProperties_moves_a_base_to_a_new_ID()
        Dim controller As BaseController = MyVoteController()
        Dim configs As New List(Of String)
        AddHandler controller.BaseConfig, Sub(baseID As Long, channel As Long, keyIDMin As Long, keyIDMax As Long, rfPower As Long) configs.Add(baseID & " " & channel & " " & keyIDMin & "-" & keyIDMax)
        ' Base 3 moves to ID 5 on channel 2. BaseConfig reports the new ID and channel with keypad
        ' range 1-200. ID 3 leaves the list, and a rescan reports serial 5A0003 under ID 5.
        Assert.True(controller.SetBaseProperties("3", "5", "2"))
        Assert.Equal({"5 2 1-200"}, configs)
        Assert.DoesNotContain(controller.GetBases(True), Function(b) b.BaseID = "3")

        Dim reported As List(Of String) = PropertiesReported(controller)
        controller.ConnectAllMyVoteBases()
        Assert.Contains("5=5A0003", reported)
    End Sub

    <Fact>
    Public Sub The_management_calls_raise_their_events()
        Dim controller As BaseController = MyVoteController()
        Dim events As New List(Of String)
        AddHandler controller.BaseConfig, Sub(baseID As Long, channel As Long, keyIDMin As Long, keyIDMax As Long, rfPower As Long) events.Add("config " & baseID & " " & channel)
        AddHandler controller.BasicFeature, Sub(baseID As Long, reportMode As Long, offTime As Long, backLight As Long, buzzer As Long, commit As Long) events.Add("feature " & baseID & " " & reportMode & offTime & backLight & buzzer & commit)
        AddHandler controller.MatchStatus, Sub(keyID As Long, model As Long, hardware As Long, software As Long, serial As String) events.Add("match " & keyID)
        AddHandler controller.KeyConfig, Sub(keyID As Long, offTime As Long) events.Add("key config " & keyID & " " & offTime)
        AddHandler controller.KeyModelInfo, Sub(keyID As Long, model As Long, hardware As Long, software As Long, serial As String) events.Add("key model " & keyID)
        AddHandler controller.BaseAddConfig, Sub(baseID As Long, mode As Enums.BaseMatchMode, name As String) events.Add("match mode " & baseID & " " & mode.ToString() & " " & name)

        ' The list is compared right after these calls with no wait, so each event must be raised
        ' before its call returns. GetConfig on base 1 reports channel 1. The feature values 1 to
        ' 5 come back joined as "12345", while base 3 reports zeros. StartMatch on base 1 gives
        ' MatchStatus for its keypads 12 and 13 only. KeypadGetModelInfo covers all three keypads.
        ' The match mode is echoed by both the set and the get.
        controller.GetConfig("1")
        controller.SetBasicFeature("1", 1, 2, 3, 4, 5)
        controller.GetBasicFeature("3")
        Assert.True(controller.StartMatch("1"))
        Assert.True(controller.StopMatch())
        controller.KeypadSetConfig(12, 30)
        controller.KeypadGetModelInfo()
        controller.SetBaseMatchMode(3, Enums.BaseMatchMode.On, "Front")
        controller.GetBaseMatchMode(3)

        Assert.Equal({"config 1 1", "feature 1 12345", "feature 3 00000", "match 12", "match 13", "key config 12 30",
                      "key model 12", "key model 13", "key model 7", "match mode 3 On Front", "match mode 3 On Front"}, events)
    End Sub

    <Fact>
    Public Sub A_base_going_off_line_raises_OnBaseDisconnect_and_DisconnectAllMyVoteBases_drops_them_all()
        Dim controller As BaseController = MyVoteController()
        Dim disconnected As New List(Of String)
        AddHandler controller.OnBaseDisconnect, Sub(baseID As Long, serial As String) disconnected.Add(baseID & "=" & serial)
        ' SetBaseOffLine must raise OnBaseDisconnect before it returns, carrying base 3's ID and
        ' serial.
        SunVote.BaseConnection.SetBaseOffLine(3)
        Assert.Equal({"3=5A0003"}, disconnected)
        Assert.False(controller.GetBases(True).Single(Function(b) b.BaseID = "3").IsConnected)

        ' Once every MyVote base is dropped, a 300 ms poll has no base to collect from and
        ' ResponseList stays empty.
        controller.DisconnectAllMyVoteBases()
        Assert.All(controller.GetBases(True), Sub(b) Assert.False(b.IsConnected))
        controller.OpenPolling()
        Threading.Thread.Sleep(300)
        controller.ClosePolling()
        Assert.Empty(controller.ResponseList)
    End Sub

End Class
