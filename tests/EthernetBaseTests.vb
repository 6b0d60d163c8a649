Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Ethernet bases, through BaseController against the base stand-in on port 2101 of 127.0.0.1:
''' base 6, address 1, firmware 2.0, serial 00BEEF, polling keypads 1-100 and 201-300; keypad 12
''' answers 2 and keypad 250 answers 4.
''' </summary>
Public Class EthernetBaseTests

    Private Const Address As String = "127.0.0.1"

    <Fact>
    Public Sub An_Ethernet_base_reports_its_properties_answers_a_poll_and_follows_the_controller()
        ' The serial is given as BEEF and is expected back zero-padded to six digits as 00BEEF.
        ' Keypad 12 answers 2 and keypad 250 answers 4.
        Dim standIn As Process = StartBase("tcp:2101 6 1 2.0 BEEF 5 12:2,250:4")
        ' The probe connection is retried until the started process listens on 2101, then closed
        ' at once. Connecting the controller earlier could fail.
        Assert.True(WaitUntil(Function()
                                  Try
                                      Using probe As New TcpClient(Address, 2101)
                                      End Using
                                      Return True
                                  Catch
                                      Return False
                                  End Try
                              End Function))
        Dim controller As New BaseController()
        controller.EnforceLicensing = False
        Dim serials As List(Of String) = PropertiesReported(controller)
        Try
            controller.Connect(Address)
            Assert.True(WaitUntil(Function() serials.Count = 1))
            Assert.Equal("127.0.0.1=00BEEF", serials(0))
            ' The 201-300 group is on, which is why keypad 250 is polled alongside keypad 12.
            Assert.True(controller.GetPollingGroups(Address).TwoHundredOneToThreeHundred)

            Dim pollID As String = controller.OpenPolling()
            Assert.True(WaitUntil(Function() controller.ResponseList.Count = 2))
            controller.ClosePolling()
            Assert.Equal({12, 250}, controller.GetResponses(False, pollID).Select(Function(r) r.KeypadID))
            Assert.Equal({"2", "4"}, controller.GetResponses(False, pollID).Select(Function(r) r.ResponseValue))

            ' The new group reaches the controller's view only after RequestAllBasesInformation
            ' brings the base's reply back. So the wait checks both that 401-500 is now on and
            ' that 1-100 is off.
            controller.SetPollingGroups(Address, controller.CreatePollingGroup(False, False, False, False, True))
            controller.RequestAllBasesInformation()
            Assert.True(WaitUntil(Function() controller.GetPollingGroups(Address).FourHundredOneToFiveHundred AndAlso Not controller.GetPollingGroups(Address).OneToHundred))

            ' With the base disabled, a full second of polling must leave the count at the earlier
            ' 2. Once it is re-enabled, both keypads answer again, which brings the total to 4.
            controller.DisableAllEthernetBases()
            Assert.False(controller.GetBases(True).Single().IsEnabled)
            controller.OpenPolling()
            Threading.Thread.Sleep(1000)
            controller.ClosePolling()
            Assert.Equal(2, controller.ResponseList.Count)
            controller.EnableAllEthernetBases()
            controller.OpenPolling()
            Assert.True(WaitUntil(Function() controller.ResponseList.Count = 4))
            controller.ClosePolling()

            ' After DisconnectBase the base is still listed but not connected, and its polling
            ' groups read back as Nothing. The Finally block disconnects and stops the process
            ' even when an assert fails.
            controller.DisconnectBase(Address)
            Assert.False(controller.GetBases(True).Single().IsConnected)
            Assert.Null(controller.GetPollingGroups(Address))
        Finally
            controller.DisconnectAllBases()
            [Stop](standIn)
        End Try
    End Sub

End Class
