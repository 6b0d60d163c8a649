Imports System.IO
Imports System.Xml.Linq
Imports MelreTor.QuestionTypes
Imports Xunit

''' <summary>
''' Polls and their responses, through BaseController with MyVote bases 1 and 3 of the SunVote
''' stand-in: keypads 12 and 13 on base 1 answer A and B, keypad 7 on base 3 answers C.
''' </summary>
Public Class PollingTests

    <Fact>
    Public Sub OpenPolling_collects_the_presses_and_ClosePolling_records_them_as_the_poll()
        Dim controller As BaseController = MyVoteController()
        ' OpenPolling returns the poll's ID. While the poll is open, GetResponses(False) shows the
        ' presses so far. After ClosePolling, the same presses can be fetched by the poll ID.
        Dim pollID As String = controller.OpenPolling()
        Assert.True(WaitUntil(Function() controller.GetResponses(False).Count = 3))
        controller.ClosePolling()

        Dim responses As List(Of Response) = controller.GetResponses(False, pollID)
        Assert.Equal({"A", "B", "C"}, responses.Select(Function(r) r.ResponseValue).OrderBy(Function(v) v))
        Dim keypad12 As Response = responses.Single(Function(r) r.KeypadID = 12)
        ' The keypad serial is the keypad ID padded with zeros to six digits.
        Assert.Equal("000012", keypad12.KeypadSerial)
        ' ResponseList still holds the three presses after the poll closes.
        Assert.Equal(3, controller.ResponseList.Count)
    End Sub

    <Fact>
    Public Sub Opening_an_open_poll_closing_a_closed_one_or_reopening_an_unknown_ID_throws()
        Dim controller As BaseController = MyVoteController()
        ' Closing with no open poll and opening a second poll both throw MelreTorPolling.
        ' Reopening an ID that was never issued throws MelreTorPollID, with or without a question.
        Assert.Throws(Of MelreTorPolling)(Sub() controller.ClosePolling())
        controller.OpenPolling()
        Assert.Throws(Of MelreTorPolling)(Function() controller.OpenPolling())
        controller.ClosePolling()
        Assert.Throws(Of MelreTorPollID)(Sub() controller.OpenPolling("no such poll"))
        Assert.Throws(Of MelreTorPollID)(Sub() controller.OpenPolling(New Grade, "no such poll"))
    End Sub

    ''' <summary>
    ''' Each row gives the theory one question object, set up with the fields that type uses.
    ''' </summary>
    Public Shared Iterator Function Questions() As IEnumerable(Of Object())
        Yield New Object() {New Choice With {.Options = 4}}
        Yield New Object() {New Grade With {.NumericalGrade = 5}}
        Yield New Object() {New RushAnswer}
        Yield New Object() {New Sequence With {.OptionalN = 3, .OptionalCount = 12}}
        Yield New Object() {New SignIn}
        Yield New Object() {New Number With {.Min = 1, .Max = 9}}
        Yield New Object() {New TrueFalse}
        ' A message goes to every keypad, and each reports its send status.
        Yield New Object() {New Message With {.MessageTxt = "Hello"}}
    End Function

    <Theory>
    <MemberData(NameOf(Questions))>
    Public Sub Each_question_type_opens_collects_the_presses_and_closes(ByVal question As Question)
        Dim controller As BaseController = MyVoteController()
        ' The call is late-bound, so the OpenPolling overload is chosen by the question's run-time
        ' type. One theory then covers every question class.
        Dim pollID As String = CallByName(controller, "OpenPolling", CallType.Method, question)
        Assert.True(WaitUntil(Function() controller.GetResponses(False).Count = 3))
        controller.ClosePolling()
        Assert.Equal({7, 12, 13}, controller.GetResponses(False, pollID).Select(Function(r) r.KeypadID).OrderBy(Function(k) k))
    End Sub

    <Fact>
    Public Sub A_poll_reopened_by_its_ID_adds_each_session_to_the_poll()
        Dim controller As BaseController = MyVoteController()
        ' Each session adds one press per keypad, so ResponseList grows 3, 6, 9, 12 over the four
        ' sessions: the first poll, a plain reopen, a reopen with 4, and a reopen with a Grade.
        Dim pollID As String = controller.OpenPolling(New TrueFalse)
        Assert.True(WaitUntil(Function() controller.ResponseList.Count = 3))
        controller.ClosePolling()

        ' The stored TrueFalse question is replayed.
        controller.OpenPolling(pollID)
        Assert.True(WaitUntil(Function() controller.GetResponses(False, pollID).Count = 6))
        controller.ClosePolling()
        controller.OpenPolling(4, pollID)
        Assert.True(WaitUntil(Function() controller.ResponseList.Count = 9))
        controller.ClosePolling()
        controller.OpenPolling(New Grade, pollID)
        Assert.True(WaitUntil(Function() controller.ResponseList.Count = 12))
        controller.ClosePolling()

        ' Against the poll ID, False returns all 12 presses from the four sessions. True leaves
        ' one per keypad, which is 3.
        Assert.Equal(12, controller.GetResponsesAgainstPollID(False, pollID).Count)
        Assert.Equal(3, controller.GetResponsesAgainstPollID(True, pollID).Count)
    End Sub

    <Fact>
    Public Sub Response_queries_follow_the_markers_and_ClearAllResponses_forgets_every_poll()
        ' Keypad 12 answers twice.
        Dim controller As BaseController = MyVoteController("1:12:A,1:12:B,3:7:C")
        Dim firstPoll As String = controller.OpenPolling()
        Assert.True(WaitUntil(Function() controller.ResponseList.Count = 3))
        ' The first read with True returns the 3 presses. A second such read right after returns
        ' none. The marker query also returns none during this first poll.
        Assert.Equal(3, controller.GetResponses(False, True).Count)
        Assert.Empty(controller.GetResponses(False, True))
        Assert.Empty(controller.GetResponsesAfterMarker(False))
        controller.ClosePolling()
        ' With True, only each keypad's latest press is kept. Keypad 12's B replaces its A, so
        ' keypads 12 and 7 give 2 entries.
        Dim mostRecent As List(Of Response) = controller.GetAllResponses(True)
        Assert.Equal("B", mostRecent.Single(Function(r) r.KeypadID = 12).ResponseValue)
        Assert.Equal(2, mostRecent.Count)

        controller.OpenPolling()
        Assert.True(WaitUntil(Function() controller.ResponseList.Count = 6))
        ' During the second poll, GetResponses(False) returns only this poll's 3 presses, and True
        ' returns 2, one per keypad.
        Assert.Equal(3, controller.GetResponses(False).Count)
        Assert.Equal(2, controller.GetResponses(True).Count)
        ' The marker moves only with SetResponseMarker.
        Assert.Equal(3, controller.GetResponsesAfterMarker(False).Count)
        Assert.Equal(2, controller.GetResponsesAfterMarker(True).Count)
        controller.SetResponseMarker()
        Assert.Empty(controller.GetResponsesAfterMarker(False))
        controller.ClosePolling()
        ' GetAllResponses spans both closed polls, 3 + 3 = 6.
        Assert.Equal(6, controller.GetAllResponses(False).Count)

        ' ClearAllResponses removes the polls themselves, so the first poll's ID can no longer be
        ' reopened. A new poll then starts again from the first press.
        controller.ClearAllResponses()
        Assert.Empty(controller.GetAllResponses(False))
        Assert.Throws(Of MelreTorPollID)(Sub() controller.OpenPolling(firstPoll))
        Assert.Empty(controller.GetResponses(False, True))
        controller.OpenPolling()
        Assert.True(WaitUntil(Function() controller.ResponseList.Count = 3))
        Assert.Equal("B", controller.GetResponses(True, True).Single(Function(r) r.KeypadID = 12).ResponseValue)
        controller.ClosePolling()
    End Sub

    <Fact>
    Public Sub The_XML_writers_write_all_polls_one_poll_or_what_follows_the_marker()
        ' Keypad 7 answers "C&D", so the ampersand must survive XML escaping and read back
        ' unchanged.
        Dim controller As BaseController = MyVoteController("1:12:A,1:13:B,3:7:C&D")
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Dim file As String = Path.Combine(folder, "responses.xml")
        ' CanWriteXML returns -1 before any poll and -2 while a poll is open. It returns 0 once
        ' one is closed. The writer returns the same -2 while a poll is open and creates no file.
        Assert.Equal(-1, controller.CanWriteXML())

        Dim firstPoll As String = controller.OpenPolling()
        Assert.True(WaitUntil(Function() controller.ResponseList.Count = 3))
        Assert.Equal(-2, controller.CanWriteXML())
        Assert.Equal(-2, controller.WriteXMLAllResponses(file, False))
        Assert.False(IO.File.Exists(file))
        controller.ClosePolling()
        Assert.Equal(0, controller.CanWriteXML())
        ' Reading after the marker and then setting it places the marker after the first poll.
        ' WriteXMLAfterMarker therefore writes only the second poll.
        controller.GetResponsesAfterMarker(False)
        controller.SetResponseMarker()
        Dim secondPoll As String = controller.OpenPolling()
        Assert.True(WaitUntil(Function() controller.ResponseList.Count = 6))
        controller.ClosePolling()

        ' The file is loaded and each Session ID is mapped to its number of Response elements.
        ' Each writer replaces the file, so every check sees only the most recent write.
        Dim sessions = Function() XDocument.Load(file).Root.Elements("Session").ToDictionary(Function(s) s.Attribute("ID").Value, Function(s) s.Element("Responses").Elements("Response").Count())
        Assert.Equal(0, controller.WriteXMLAllResponses(file, False))
        Assert.Equal(New Dictionary(Of String, Integer) From {{firstPoll, 3}, {secondPoll, 3}}, sessions())
        Assert.Equal(0, controller.WriteXMLAgainstPollID(file, firstPoll, True))
        Assert.Equal(New Dictionary(Of String, Integer) From {{firstPoll, 3}}, sessions())
        Assert.Equal(0, controller.WriteXMLAfterMarker(file, False))
        Assert.Equal(New Dictionary(Of String, Integer) From {{secondPoll, 3}}, sessions())
        ' The escaped ampersand must read back as "C&D". The element name ReponseValue is used as
        ' the writer spells it.
        Assert.Equal("C&D", XDocument.Load(file).Descendants("Response").Single(Function(r) r.Element("KeypadID").Value = "7").Element("ReponseValue").Value)
        Directory.Delete(folder, True)
    End Sub

End Class
