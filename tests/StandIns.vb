Imports System.IO
Imports System.Threading
Imports Xunit

' Tests that go through BaseController share its Shared state and the stand-ins' environment, so
' they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-ins the tests run against and waits for what they report.
''' </summary>
Friend Module StandIns

    ''' <summary>
    ''' Polls the condition until it holds or the timeout passes; returns whether it held.
    ''' </summary>
    Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal timeoutMilliseconds As Integer = 5000) As Boolean
        Dim deadline As Date = Date.Now.AddMilliseconds(timeoutMilliseconds)
        While Not condition()
            If Date.Now > deadline Then Return False
            Thread.Sleep(20)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Collects "port=serial" for each base the controller reports, as it reports them.
    ''' </summary>
    Function PropertiesReported(ByVal controller As BaseController) As List(Of String)
        Dim reported As New List(Of String)
        AddHandler controller.OnBaseProperties,
            Sub(portName As String, baseID As Long, baseAddress As Long, firmwareMajor As Long, firmwareMinor As Long, serial As String, pollingMode As Long, ByRef groups As PollingGroup)
                SyncLock reported
                    reported.Add(portName & "=" & serial)
                End SyncLock
            End Sub
        Return reported
    End Function

    ''' <summary>
    ''' A controller with MyVote bases 1 and 3 connected; licensing is off.
    ''' </summary>
    Function MyVoteController(Optional ByVal keys As String = "1:12:A,1:13:B,3:7:C") As BaseController
        Environment.SetEnvironmentVariable("SUNVOTE_BASES", "1=5A0001,3=5A0003")
        Environment.SetEnvironmentVariable("SUNVOTE_KEYS", keys)
        Dim controller As New BaseController()
        controller.EnforceLicensing = False
        controller.Connect("1,3")
        Assert.Equal(2, controller.GetBases(False).Count)
        Return controller
    End Function

    ''' <summary>
    ''' Starts the base stand-in program with the given arguments.
    ''' </summary>
    Function StartBase(ByVal arguments As String) As Process
        Dim standIn As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BaseStandIn.exe")
        Return Process.Start(New ProcessStartInfo("mono", """" & standIn & """ " & arguments) With {.UseShellExecute = False})
    End Function

    ''' <summary>
    ''' Links a pseudo-terminal pair: the library opens libraryEnd, the stand-in deviceEnd.
    ''' </summary>
    Function StartSerialLink(ByVal libraryEnd As String, ByVal deviceEnd As String) As Process
        Dim link As Process = Process.Start(New ProcessStartInfo("socat", String.Format("pty,link={0},raw,echo=0 pty,link={1},raw,echo=0", libraryEnd, deviceEnd)) With {.UseShellExecute = False})
        Assert.True(WaitUntil(Function() File.Exists(libraryEnd) AndAlso File.Exists(deviceEnd)))
        Return link
    End Function

    ''' <summary>
    ''' Ends the processes with SIGTERM, on which socat removes the links it made.
    ''' </summary>
    Sub [Stop](ByVal ParamArray processes As Process())
        For Each running As Process In processes
            If Not running.HasExited Then Process.Start("kill", running.Id.ToString()).WaitForExit()
            running.WaitForExit()
        Next
    End Sub

End Module
