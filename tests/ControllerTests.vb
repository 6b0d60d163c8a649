Imports System.IO
Imports Xunit

''' <summary>
''' The rules BaseController's jobs rest on: base families, MyVote base lists, licensing and the
''' log file.
''' </summary>
Public Class ControllerTests

    <Fact>
    Public Sub GetBaseType_tries_com_then_an_IPv4_address_then_hid_and_takes_the_rest_for_MyVote()
        Dim controller As New BaseController()
        Assert.Equal(Enums.BaseType.ProVotePort, controller.GetBaseType("/tmp/COM5"))
        ' Lower-case "com" still counts as a COM port, and the com check runs before the hid
        ' check.
        Assert.Equal(Enums.BaseType.ProVotePort, controller.GetBaseType("hid://com"))
        Assert.Equal(Enums.BaseType.Ethernet, controller.GetBaseType("127.0.0.1"))
        Assert.Equal(Enums.BaseType.Enjoy, controller.GetBaseType("hid://E1001"))
        ' 256 is past 255, so this is no IPv4 address and it falls through to MyVote.
        Assert.Equal(Enums.BaseType.MyVote, controller.GetBaseType("127.0.0.256"))
        Assert.Equal(Enums.BaseType.MyVote, controller.GetBaseType("1.2.3"))
        Assert.Equal(Enums.BaseType.MyVote, controller.GetBaseType("3"))
    End Sub

    <Fact>
    Public Sub SplitString_expands_ranges_in_a_MyVote_base_list()
        ' "1-3" expands to 1, 2 and 3, and then 5 follows.
        Assert.Equal({"1", "2", "3", "5"}, Utility.SplitString("1-3,5"))
        Assert.Equal({"4"}, Utility.SplitString("4"))
    End Sub

    <Fact>
    Public Sub A_base_whose_serial_no_licence_lists_is_refused()
        ' Base 1 has serial 5A0001, and keypad 12 on base 1 presses A.
        Environment.SetEnvironmentVariable("SUNVOTE_BASES", "1=5A0001")
        Environment.SetEnvironmentVariable("SUNVOTE_KEYS", "1:12:A")
        Dim controller As New BaseController()
        ' A fresh empty folder, so no licence lists 5A0001.
        controller.LicenseFolderPath = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        controller.SetAppID(3, 5)
        Dim reported As Integer = 0
        AddHandler controller.OnBaseProperties, Sub() reported += 1
        controller.Connect("1")

        ' GetBases(True) still lists the refused base, while GetBases(False) leaves it out.
        Dim base As Base = controller.GetBases(True).Single()
        Assert.Equal({"5A0001", "False"}, {base.SerialNumber, base.Licensed.ToString()})
        Assert.Equal(0, reported)
        Assert.Empty(controller.GetBases(False))
        Assert.Equal(0, controller.HigherAppID)
        ' The keypad press is given 300 ms to arrive; the refused base must yield no response.
        controller.OpenPolling()
        Threading.Thread.Sleep(300)
        controller.ClosePolling()
        Assert.Empty(controller.ResponseList)
    End Sub

    <Fact>
    Public Sub With_LogTarget_Text_the_day's_log_file_is_written()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Config.LogDirectoryPath = folder
        Config.LogTarget = Enums.Target.Text
        Try
            ' Call is needed in VB to invoke a method on a new object as a statement.
            Call New BaseController().RequestBaseInformation("7")
        Finally
            Config.LogTarget = Enums.Target.None
        End Try
        Dim today As Date = Date.Now
        ' Month and day carry no leading zero, so month 3 gives "3".
        Dim logFile As String = Path.Combine(folder, "MelreTorLog", String.Format("MelreTorLog_{0}-{1}-{2}.txt", today.Year, today.Month, today.Day))
        Assert.Contains("Requesting base info of 7", File.ReadAllText(logFile))
    End Sub

    <Fact>
    Public Sub With_LogTarget_Logging_the_event_log_gets_an_entry_of_the_message's_type()
        ' A unique address lets First find this run's entry rather than an older one.
        Dim baseAddress As String = Guid.NewGuid().ToString()
        Config.LogTarget = Enums.Target.Logging
        Try
            Call New BaseController().RequestBaseInformation(baseAddress)
        Finally
            Config.LogTarget = Enums.Target.None
        End Try
        Dim entries As IEnumerable(Of EventLogEntry) = New EventLog("Application").Entries.Cast(Of EventLogEntry)()
        Dim entry As EventLogEntry = entries.First(Function(e) e.Message.Contains("Requesting base info of " & baseAddress))
        Assert.Equal({"MelreTor", "Information"}, {entry.Source, entry.EntryType.ToString()})
    End Sub

End Class
