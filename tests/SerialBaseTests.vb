Imports Xunit

''' <summary>
''' Serial bases, through BaseController against the base stand-in on a pseudo-terminal: base 4,
''' address 2, firmware 1.3, serial 5A0102, polling keypads 1-100; keypad 101 answers 3 and keypad
''' 215 answers 1.
''' </summary>
Public Class SerialBaseTests

    Private Const Port As String = "/tmp/com7"
    Private Const Device As String = "/tmp/dev7"

    ''' <summary>
    ''' Holds one OnBaseProperties report. Firmware joins major and minor with a dot, so a report of
    ''' 1 and 3 compares equal to "1.3".
    ''' </summary>
    Private Class Properties
        Public Port As String
        Public BaseID As Long
        Public Address As Long
        Public Firmware As String
        Public Serial As String
        Public Groups As PollingGroup
    End Class

    ''' <summary>
    ''' Runs the test against a connected stand-in base, collecting the properties it reports.
    ''' </summary>
    Private Sub WithSerialBase(ByVal presses As String, ByVal enforceLicensing As Boolean, ByVal test As Action(Of BaseController, List(Of Properties)))
        Dim link As Process = StartSerialLink(Port, Device)
        ' The arguments are the device end, base ID 4, address 2, firmware 1.3, serial 5A0102,
        ' then 1 and the presses, given as comma-separated keypad:value pairs.
        Dim standIn As Process = StartBase(Device & " 4 2 1.3 5A0102 1 " & presses)
        Dim controller As New BaseController()
        controller.EnforceLicensing = enforceLicensing
        Dim reported As New List(Of Properties)
        AddHandler controller.OnBaseProperties,
            Sub(portName As String, baseID As Long, baseAddress As Long, firmwareMajor As Long, firmwareMinor As Long, serial As String, pollingMode As Long, ByRef groups As PollingGroup)
                SyncLock reported
                    reported.Add(New Properties With {.Port = portName, .BaseID = baseID, .Address = baseAddress, .Firmware = firmwareMajor & "." & firmwareMinor, .Serial = serial, .Groups = groups})
                End SyncLock
            End Sub
        Try
            Threading.Thread.Sleep(500)
            controller.Connect(Port)
            test(controller, reported)
        Finally
            ' The controller releases its ports before the processes end, since on SIGTERM socat
            ' removes the link files under it.
            controller.DisconnectAllBases()
            [Stop](standIn, link)
        End Try
    End Sub

    <Fact>
    Public Sub Connect_reports_the_base_and_a_poll_collects_its_presses_until_it_closes()
        ' Seven presses are queued so that the poll can be closed before all of them arrive.
        WithSerialBase("101:3,215:1,302:2,303:2,304:2,305:2,306:2", False,
            Sub(controller, reported)
                Assert.True(WaitUntil(Function() reported.Count = 1))
                Dim base As Properties = reported(0)
                Assert.Equal({Port, "4", "2", "1.3", "5A0102"}, {base.Port, base.BaseID.ToString(), base.Address.ToString(), base.Firmware, base.Serial})
                Assert.True(base.Groups.OneToHundred AndAlso Not base.Groups.HundredOneToTwoHundred)

                ' The returned ID names this poll and is passed to GetResponses to fetch its
                ' presses.
                Dim pollID As String = controller.OpenPolling(4)
                Assert.True(controller.IsPollingOpened(Port))
                Assert.True(WaitUntil(Function() controller.ResponseList.Count >= 2))
                controller.ClosePolling()
                Assert.False(controller.IsPollingOpened(Port))
                ' Waits briefly, takes a count, then waits longer; an unchanged count shows that
                ' ClosePolling stopped collection rather than the queue running out.
                Threading.Thread.Sleep(100)
                Dim collected As Integer = controller.ResponseList.Count
                Threading.Thread.Sleep(600)
                Assert.Equal(collected, controller.ResponseList.Count)
                ' At least the two awaited presses are present, and at most six of the seven, so
                ' at least one was cut off by the close.
                Assert.InRange(collected, 2, 6)

                Dim responses As List(Of Response) = controller.GetResponses(False, pollID)
                Assert.Equal({101L, 215L}, responses.Take(2).Select(Function(r) CLng(r.KeypadID)))
                Assert.Equal({"3", "1"}, responses.Take(2).Select(Function(r) r.ResponseValue))
                ' The keypad serial is the keypad ID as six hex digits: 101 is 65 hex and 215 is
                ' D7 hex.
                Assert.Equal({"000065", "0000D7"}, responses.Take(2).Select(Function(r) r.KeypadSerial))
            End Sub)
    End Sub

    <Fact>
    Public Sub SetBaseProperties_and_SetPollingGroups_reach_the_base_and_RequestBaseInformation_reports_them()
        WithSerialBase("", False,
            Sub(controller, reported)
                Assert.True(WaitUntil(Function() reported.Count = 1))
                Assert.True(controller.SetBaseProperties(Port, "9", "3"))
                Dim groups As PollingGroup = controller.CreatePollingGroup(False, True, False, True, False)
                controller.SetPollingGroups(Port, groups)
                ' The controller keeps the very object passed in, not a copy.
                Assert.Same(groups, controller.GetPollingGroups(Port))

                controller.RequestBaseInformation(Port)
                Assert.True(WaitUntil(Function() reported.Count = 2))
                Assert.Equal({9L, 3L}, {reported(1).BaseID, reported(1).Address})
                Dim reportedGroups As PollingGroup = controller.GetPollingGroups(Port)
                ' The flags follow the order given to CreatePollingGroup, one per block of a
                ' hundred keypads.
                Assert.Equal({False, True, False, True, False}, {reportedGroups.OneToHundred, reportedGroups.HundredOneToTwoHundred, reportedGroups.TwoHundredOneToThreeHundred, reportedGroups.ThreeHundredOneToFourHundred, reportedGroups.FourHundredOneToFiveHundred})
            End Sub)
    End Sub

    <Fact>
    Public Sub A_disabled_base_answers_nothing_until_enabled_and_DisconnectBase_drops_it()
        WithSerialBase("101:3", False,
            Sub(controller, reported)
                Assert.True(WaitUntil(Function() reported.Count = 1))
                controller.DisableBase(Port)
                Assert.False(controller.GetBases(True).Single().IsEnabled)
                controller.OpenPolling()
                ' Keypad 101 has a press queued, so an empty list after a full poll shows that the
                ' disabled base was not read.
                Threading.Thread.Sleep(600)
                controller.ClosePolling()
                Assert.Empty(controller.ResponseList)

                Assert.True(controller.EnableBase(Port))
                controller.OpenPolling()
                ' Exactly one response arrives, the same queued press, once the base is enabled.
                Assert.True(WaitUntil(Function() controller.ResponseList.Count = 1))
                controller.ClosePolling()

                controller.DisconnectBase(Port)
                ' GetBases(True) still lists the dropped base, now marked not connected, and its
                ' polling groups are cleared.
                Assert.False(controller.GetBases(True).Single().IsConnected)
                Assert.Null(controller.GetPollingGroups(Port))
            End Sub)
    End Sub

    <Fact>
    Public Sub An_unlicensed_base_is_not_reported_and_is_disconnected()
        WithSerialBase("", True,
            Sub(controller, reported)
                ' GetBases(True) includes bases that are unlicensed or disconnected, while
                ' GetBases(False) leaves them out, as the next lines check.
                Assert.True(WaitUntil(Function() controller.GetBases(True).Count = 1))
                Dim base As Base = controller.GetBases(True).Single()
                Assert.Equal({"5A0102", "False", "False"}, {base.SerialNumber, base.Licensed.ToString(), base.IsConnected.ToString()})
                Assert.Empty(reported)
                Assert.Empty(controller.GetBases(False))
                Assert.Null(controller.GetPollingGroups(Port))
            End Sub)
    End Sub

    <Fact>
    Public Sub Two_unlicensed_bases_connected_together_are_both_listed_and_a_poll_collects_nothing()
        Dim links As Process() = {StartSerialLink(Port, Device), StartSerialLink("/tmp/com8", "/tmp/dev8")}
        Dim standIns As Process() = {StartBase(Device & " 4 2 1.3 5A0102 1 101:3,215:1"), StartBase("/tmp/dev8 5 3 1.3 5A0999 1 33:2")}
        Dim controller As New BaseController()
        ' A new, empty folder under the temp path, so both bases end unlicensed.
        controller.LicenseFolderPath = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        controller.SetAppID(1)
        Try
            Threading.Thread.Sleep(500)
            ' Connect takes several ports in one comma-separated string.
            controller.Connect(Port & ",/tmp/com8")
            Assert.True(WaitUntil(Function() controller.GetBases(True).Count = 2))
            ' Serials are sorted before comparing, so the order in which the two bases connect
            ' does not matter.
            Assert.True(WaitUntil(Function() controller.GetBases(True).Where(Function(b) Not b.Licensed).Select(Function(b) b.SerialNumber).OrderBy(Function(s) s).SequenceEqual({"5A0102", "5A0999"})))
            controller.OpenPolling()
            Threading.Thread.Sleep(600)
            controller.ClosePolling()
            Assert.Empty(controller.ResponseList)
        Finally
            controller.DisconnectAllBases()
            [Stop](standIns.Concat(links).ToArray())
        End Try
    End Sub

    <Fact>
    Public Sub ConnectAllProVoteBases_and_ConnectAllBases_when_asked_probe_every_serial_port_and_connect_the_base()
        ' Serial port names on this machine start with /dev/tty; the base's holds "com" too. A
        ' listed port that can't be opened is passed over.
        Const probedPort As String = "/dev/ttyUSBcom9"
        ' The symlink points nowhere, so this port is listed by name but fails to open.
        Const deadPort As String = "/dev/ttyUSBcom8"
        ' The -f flag replaces a link left behind by an earlier run.
        Process.Start("ln", "-sf /nonexistent " & deadPort).WaitForExit()
        ' A "1" written to this file is what lets ConnectAllBases probe the ports itself; the file
        ' is written only before the second connect.
        Dim askFile As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dorravo", "ProvoteClicked.txt")
        Dim link As Process = StartSerialLink(probedPort, Device)
        Dim standIn As Process = StartBase(Device & " 4 2 1.3 5A0102 1")
        Dim controller As New BaseController()
        controller.EnforceLicensing = False
        ' For these bases BaseID is matched against the port name, so only the base on probedPort
        ' counts.
        Dim baseConnected = Function() controller.GetBases(True).Any(Function(b) b.BaseID = probedPort AndAlso b.SerialNumber = "5A0102" AndAlso b.IsConnected)
        Try
            Threading.Thread.Sleep(500)
            controller.ConnectAllProVoteBases()
            Assert.True(WaitUntil(baseConnected))

            ' Dropping the base first means the next check can pass only if ConnectAllBases finds
            ' the base again by itself.
            controller.DisconnectAllBases()
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(askFile))
            IO.File.WriteAllText(askFile, "1")
            controller.ConnectAllBases()
            Assert.True(WaitUntil(baseConnected))
        Finally
            If IO.File.Exists(askFile) Then IO.File.Delete(askFile)
            ' This removes the symlink made above, so later runs do not see a port that cannot be
            ' opened.
            IO.File.Delete(deadPort)
            controller.DisconnectAllBases()
            [Stop](standIn, link)
        End Try
    End Sub

End Class
