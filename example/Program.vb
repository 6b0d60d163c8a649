Imports MelreTor

''' <summary>
''' Connects the bases named on the command line (or all bases), prints their properties and each
''' keypad response as they come, runs one poll for the given number of seconds and writes its
''' responses to an XML file.
''' Usage: Example licenceFolder appID seconds xmlFile [bases]
''' </summary>
Module Program

    Private WithEvents controller As New BaseController()

    Function Main(ByVal args As String()) As Integer
        If args.Length < 4 Then
            Console.WriteLine("Usage: Example licenceFolder appID seconds xmlFile [bases]")
            Return 1
        End If

        controller.LicenseFolderPath = args(0)
        controller.SetAppID(CInt(args(1)))
        If args.Length > 4 Then
            controller.Connect(args(4))
        Else
            controller.ConnectAllBases()
        End If
        Threading.Thread.Sleep(2000)
        For Each base As Base In controller.GetBases(True)
            Console.WriteLine("Base {0}: serial {1}, licensed {2}", base.BaseID, base.SerialNumber, base.Licensed)
        Next

        Dim pollID As String = controller.OpenPolling()
        Console.WriteLine("Poll {0} open", pollID)
        Threading.Thread.Sleep(CInt(args(2)) * 1000)
        controller.ClosePolling()

        Console.WriteLine("{0} responses, XML result {1}", controller.GetResponses(False, pollID).Count, controller.WriteXMLAgainstPollID(args(3), pollID, False))
        controller.DisconnectAllBases()
        Return 0
    End Function

    Private Sub controller_OnBaseProperties(ByVal portName As String, ByVal baseID As Long, ByVal baseAddress As Long, ByVal baseFirmwareMajor As Long, ByVal baseFirmwareMinor As Long, ByVal baseSerialNumber As String, ByVal pollingMode As Long, ByRef pollingGroups As PollingGroup) Handles controller.OnBaseProperties
        Console.WriteLine("Base properties: {0} ID {1} address {2} firmware {3}.{4} serial {5}", portName, baseID, baseAddress, baseFirmwareMajor, baseFirmwareMinor, baseSerialNumber)
    End Sub

    Private Sub controller_OnKeypadResponse(ByVal sessionID As String, ByVal portAddress As String, ByVal baseID As Long, ByVal baseAddress As Long, ByVal keypadAddress As Long, ByVal keypadSerialNumber As Long, ByVal timeStamp As Long, ByVal batteryLevel As Long, ByVal firmwareVersionMajor As Long, ByVal firmwareVersionMinor As Long, ByVal selectedOption As String) Handles controller.OnKeypadResponse
        Console.WriteLine("Response: keypad {0} on base {1} answered {2}", keypadAddress, baseID, selectedOption)
    End Sub

End Module
